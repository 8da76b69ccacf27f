' A modal input dialog that collects input layers and output names, then hands itself to the
' shared input processor when OK is pressed. Init stores the parameters, processor and manager and
' sets the title before the form is shown, and BeforeDisplay and the first input's selection
' handler keep the suggested output name in step with that input. OK and Cancel set bOk and hide
' the form instead of closing it, so the caller reads the result afterwards.
Imports ESRI.APWR.ApFramework

Public Class frmStreamAll
    Inherits ESRI.APWR.ApFramework.ApForm

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTicks As Long = System.DateTime.Now.Ticks
        Dim nResult As Integer
        Dim bCheckOutputs As Boolean

        ' Output names are checked before any processing, so a rejected name leaves the dialog
        ' open with nothing run.
        Try
            bCheckOutputs = pProcessor.OutputNamesOK(TxtOutputs)
            If Not bCheckOutputs Then
                Exit Sub
            End If
            nResult = pProcessor.InputProcessor(Me)
            ' A zero result from InputProcessor means success; any other value keeps the form
            ' visible with bOk False.
            If nResult = 0 Then
                bOk = True 'will be reset by parent
                Me.Hide()
            Else
                bOk = False
                Exit Sub
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clearing the processor's error message stops a cancelled run from reporting an
            ' earlier failure.
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try

    End Sub

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
        'if you want the form not unloaded, return false to stop it.
    End Function

    ''' <summary>
    ''' Returning True lets the form be shown.
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        'Set graphics and load input params here

        txtApOutput1.Text = cboApInput1.Text & "3D"

        Return True 'if not true, does not show up.
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        ' This repeats the BeforeDisplay rule whenever a different first input is picked.
        txtApOutput1.Text = cboApInput1.Text & "3D"
    End Sub

    Private Sub cboApInput1_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged

    End Sub

    Private Sub cboApInput2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput2.SelectedIndexChanged

    End Sub

    Private Sub txtApOutput1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtApOutput1.TextChanged

    End Sub

    Private Sub frmStreamAll_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFileName <> "" Then
                ' The match ignores case, so any name containing ".hlp" opens WinHelp with a
                ' partial-key search on the topic; other files are opened with the shell's default
                ' handler.
                If InStr(UCase$(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim hwnd As Integer = Me.Handle.ToInt64
                    Dim ret As Integer = GeoRasNetConfig.ShellExecute(hwnd, "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file, the topic text itself is shown as the help.
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
            'no error report on help finding
        End Try

    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As Point
        'set graphics and load input params here

        dFormParams = dUserFormParams 'class property
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not pApProgMgr Is Nothing Then
            ' Bit value 4 of the debug level turns on entry logging; other bits have no effect
            ' here.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString + ", in Init()")
            End If
        End If

        'process this form specific params
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "") 'no output file names

        ' Returning an unset point yields (0,0).
        Dim pt As System.Drawing.Point = Nothing

        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        Return pt
    End Function
End Class
