' Dialog for choosing whether cross-section bank positions come from a bank-lines layer or a
' bank-points layer. Init stores the form parameters, the processor and the help settings, and
' sets the window title. OK validates the selected layer and the output names, then runs the
' processor's input step. OK and Cancel both record the result in bOk and hide the form rather
' than closing it.
Imports ESRI.APWR.ApFramework

Public Class frmBankPoints
    Inherits ESRI.APWR.ApFramework.ApForm

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStart As Long = DateTime.Now.Ticks
        Try
            Dim iReturn As Integer

            ' Only the layer for the currently selected source is checked. A blank entry or the
            ' text "Null" counts as no layer, and the dialog stays open so the user can correct
            ' it.
            If optBankLines.Checked Then
                If (Trim(Me.CboInputs(1).Text) = "Null") Or (Trim(Me.CboInputs(1).Text) = "") Then
                    MsgBox("BankLines layer is invalid.", MsgBoxStyle.Information, "XS CutLines - Bank Positions")
                    Exit Sub
                End If
            Else
                If (Trim(Me.CboInputs(2).Text) = "Null") Or (Trim(Me.CboInputs(2).Text) = "") Then
                    MsgBox("BankPoints layer is invalid.", MsgBoxStyle.Information, "XS CutLines - Bank Positions")
                    Exit Sub
                End If

            End If

            ' Stores the chosen source in a shared flag that later processing can read.
            g_bUseBankPoints = Me.optBankPoints.Checked

            ' Output names are checked before the inputs are processed. On failure the dialog
            ' stays open and bOk is left unchanged.
            Dim bIsValid As Boolean = pProcessor.OutputNamesOK(Me.TxtOutputs)
            If bIsValid = False Then
                Exit Sub
            End If
            iReturn = pProcessor.InputProcessor(Me)

            ' A return value of zero means success. Hiding keeps the form alive, so the caller can
            ' still read its controls after bOk is set.
            If iReturn = 0 Then
                bOk = True
                Me.Hide()

            Else
                bOk = False  'raise the flag that user pressed cancel
                Exit Sub
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clears any earlier error message so it is not reported after a cancel.
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

        ' If this changes the checked state, the CheckedChanged handler sets which combo is
        ' enabled when the form opens.
        optBankLines.Checked = True

    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Each option enables only its own layer combo and disables the other.
    ''' </summary>
    Private Sub optBankLines_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBankLines.CheckedChanged
        cboApInput3.Enabled = False
        cboApInput2.Enabled = True
    End Sub

    Private Sub optBankPoints_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBankPoints.CheckedChanged
        cboApInput3.Enabled = True
        cboApInput2.Enabled = False
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            ' A file name containing ".HLP" in any case opens a WinHelp partial-key search on the
            ' topic; any other file is shell-opened. With no file, the topic text is shown
            ' instead. Errors are ignored.
            If m_sHelpFileName <> "" Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim returnValue As Integer = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), _
                        "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If pApProgMgr IsNot Nothing Then
            ' Logging needs bit 4 of the debug level, e.g. level 5 (4+1) logs but level 3 does
            ' not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        'help info
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")  'this is the html topic
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")  'this is the html file to launch
        m_sHelpTopic = sHelpTopic
        ' cmdHelp reads these public copies of the help settings.
        m_sHelpFileName = sHelpFileName

        Dim pt As Point

        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty configured title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        Return pt
    End Function

End Class
