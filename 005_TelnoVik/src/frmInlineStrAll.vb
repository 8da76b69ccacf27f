' A dialog form, hosted by the ApFramework, that collects input layers and an output name for an
' input processor. Init stores the form parameters, the processor and the program manager, and
' sets the help values and the title. BeforeDisplay and the combo box handler fill the output name
' with the selected input plus "3D". OK checks the output names and then runs the processor. OK
' and Cancel both record the outcome in bOk and hide the form instead of closing it.
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.APWR.ApFramework
Public Class frmInlineStrAll
    Inherits ESRI.APWR.ApFramework.ApForm
    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Cancel clears the processor's error message and sets bOk to False, so the result
            ' reads as not accepted.
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString() & ", " & ex.ToString, MsgBoxStyle.ApplicationModal + MsgBoxStyle.OkOnly, "", False)
        End Try
    End Sub


    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Icon = MiscUtil.GetRASIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = Windows.Forms.FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' The output name is derived from the input text, so an input of "dem" gives "dem3D".
        txtApOutput1.Text = cboApInput1.Text + "3D"

        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        txtApOutput1.Text = cboApInput1.Text + "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lProcessorStatus As Integer
        Dim lStartTicks As Long
        Dim bOutputNamesOK As Boolean
        lStartTicks = System.DateTime.Now.Ticks

        Try
            ' If the processor rejects the output names, the handler returns early and the dialog
            ' stays open.
            bOutputNamesOK = pProcessor.OutputNamesOK(TxtOutputs)
            If Not bOutputNamesOK = True Then
                Exit Sub
            End If

            lProcessorStatus = pProcessor.InputProcessor(Me)

            ' Only a status of 0 counts as success. Any other value leaves the dialog open with
            ' bOk False.
            If lProcessorStatus = 0 Then
                bOk = True
                Me.Hide()
            Else
                bOk = False
                Exit Sub
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString() & ", " & ex.ToString, MsgBoxStyle.ApplicationModal + MsgBoxStyle.OkOnly, "", False)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim intSuccess As Integer
        Try
            If m_sHelpFileName <> "" Then
                ' UCase makes the extension test case-insensitive, so "Guide.hlp" goes to WinHelp.
                ' Any other file is opened by ShellExecute.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    intSuccess = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file set, the topic text itself is shown in a message box.
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        Dim sTitle As String

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not (pApProgMgr Is Nothing) Then
            ' Bit 4 of the debug level turns on logging of this call.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString() & ", in Init()")
            End If
        End If


        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim pt As New Point

        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty configured title falls back to a default caption.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
        ' The returned Point is never set, so its value is (0,0).
        Return pt
    End Function

End Class
