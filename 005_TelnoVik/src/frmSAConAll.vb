' Lets the user pick an input layer and an output name, then passes the form to an input
' processor. Init stores the form parameters, processor and program manager, and reads the help
' settings and window title from the parameters. The output box follows the chosen input with "3D"
' appended, both before display and on each selection change. OK validates the output names, runs
' the processor, and hides the form with bOk True only when the processor returns 0. Cancel clears
' the processor's error text and hides the form with bOk False.
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Catalog
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Framework


Public Class frmSAConAll
    Inherits ApForm

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String


    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' The form is hidden rather than closed, so it can be shown again.
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
        Catch ex As Exception
            ' On an exception the type name and full exception text are shown.
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the default False without any checks.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'frmSAConAll
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' For example, an input named "dem" gives the default output name "dem3D".
        txtApOutput1.Text = cboApInput1.Text & "3D"
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        ' Any output name the user typed is overwritten when the input changes.
        txtApOutput1.Text = cboApInput1.Text & "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim lstart As Long = Now().Ticks
        Try
            'check user's output names from the form
            Dim bOutOK As Boolean = pProcessor.OutputNamesOK(TxtOutputs)
            ' If validation fails, the dialog stays open and bOk is unchanged.
            If Not bOutOK Then Exit Sub

            ' The processor reads the form's own controls. Any nonzero result keeps the dialog
            ' open.
            Dim iReturn As Integer = pProcessor.InputProcessor(Me)
            If iReturn = 0 Then
                bOk = True
                Me.Hide()
            Else
                bOk = False
                Exit Sub
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try

    End Sub

    ''' <summary>
    ''' A help file whose name holds .HLP goes to WinHelp with the topic as the search key, any other
    ''' file is opened by the shell, and with no file the topic text is shown.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' Errors from the help calls are ignored without a message.
        Try
            If m_sHelpFileName <> "" Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        'this is optional function when user wants to change user forms
        'set the self process and data class for the user form
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If pApProgMgr IsNot Nothing Then
            ' Logs only when bit 4 of the debug level is set: level 5 logs, level 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString + ", in Init()")
            End If
        End If
        ' Missing keys fall back to empty strings.
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")


        ' The returned point is (0, 0).
        Init = New System.Drawing.Point

        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty title is replaced by the default prompt.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

    End Function


End Class
