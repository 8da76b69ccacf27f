' Dialog that gathers an input layer and derived output name for a processing step. Init stores
' the form parameters, processor and program manager and sets the title and help values.
' BeforeDisplay and the combo box handler keep the output name equal to the selected input plus
' "3D". OK checks the output names, runs the processor and hides the form with bOk showing
' success, while Cancel hides it with bOk False.
Option Explicit On

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgr

Partial Public Class frmBridgesAll
    Inherits ESRI.APWR.ApFramework.ApForm

    ''' <summary>
    ''' Help path: a name containing ".HLP" opens through WinHelp, any other non-empty name opens
    ''' through the shell, and an empty name shows m_sHelpTopic in a message box.
    ''' </summary>
    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            ' The caller reads bOk after the form hides, so False marks a cancel.
            bOk = False
            Me.Hide()
        Catch ex As Exception
            ESRI.APWR.ApFramework.ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean
    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean
        ' For an input "Terrain" the output box shows "Terrain3D".
        txtApOutput1.Text = cboApInput1.Text & "3D"
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        txtApOutput1.Text = cboApInput1.Text & "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim tStart As Long = System.DateTime.Now.Ticks
        Dim iRet As Integer
        Try
            ' If the output names fail the check, the form stays open and nothing is processed.
            Dim bFilesOK As Boolean = pProcessor.OutputNamesOK(Me.TxtOutputs)
            If Not bFilesOK Then Exit Sub

            ' A return of 0 means success, and only then is the form hidden; any other value keeps
            ' it open with bOk False.
            iRet = pProcessor.InputProcessor(Me)
            If iRet = 0 Then
                Me.bOk = True
                Me.Hide()
            Else
                Me.bOk = False
                Exit Sub
            End If
        Catch ex As Exception
            ESRI.APWR.ApFramework.ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFileName <> "" Then
                ' Uppercasing before InStr makes the extension match case-insensitive.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64(), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim iRet As Integer = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64(), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As ESRI.APWR.ApFramework.dCollection, ByVal pApProgMgrIn As ESRI.APWR.ApFramework.ApProgworkMgr, ByVal pProcessorIn As ESRI.APWR.ApFramework.ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not pApProgMgr Is Nothing Then
            ' Bit 4 of the debug level turns on the Init trace message.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        Dim xy As New System.Drawing.Point
        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty configured title falls back to the default prompt.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
        ' The returned point is never set, so it stays (0,0).
        Return xy
    End Function
End Class
