Imports ESRI.APWR.ApFramework
Public Class frmInlineStrElev

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String


    ''' <summary>
    ''' Clears the processor's error text and sets bOk to False, then hides the form instead of
    ''' closing it, so the caller can still read bOk afterwards.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The body is empty, so the function returns the default False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' Suggests an output name from the chosen input plus "3D". For example, the input "dem"
        ' gives "dem3D". This is set before the form is shown.
        txtApOutput1.Text = cboApInput1.Text & "3D"
        Return True
    End Function


    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        ' Keeps the suggested output name in step with each new input selection.
        txtApOutput1.Text = cboApInput1.Text & "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTicks As Long = DateTime.Now.Ticks
        Dim iRet As Integer
        Dim bRet As Boolean
        Try
            ' If the output names fail the check, the form stays open and bOk is left as it was.
            bRet = pProcessor.OutputNamesOK(TxtOutputs)
            If Not bRet Then Exit Sub

            ' A return of 0 accepts the form and hides it. Any other value keeps the form open
            ' with bOk set to False.
            iRet = pProcessor.InputProcessor(Me)
            If iRet = 0 Then
                bOk = True
                Me.Hide()
            Else
                bOk = False
                Exit Sub
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFileName <> "" Then
                ' The match ignores case and finds ".HLP" anywhere in the name, so such files open
                ' through WinHelp at the topic keyword. Other files are handed to the shell to
                ' open.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then 'Windows Help file
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, CStr(1), CStr(1), WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file set, the topic text is shown in a message box.
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Tests bit 4 of the debug level. A level of 5 logs, but a level of 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim ipt As System.Drawing.Point
        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty title falls back to "Select input layers".
        sTitle = CStr(IIf(sTitle = "", "Select input layers", sTitle))
        Me.Text = sTitle
        ' ipt is never assigned, so the returned point is the default (0,0).
        Return ipt
    End Function

End Class
