' A dialog that takes an input choice, derives an output name by appending "3D" to it, and hands
' itself to the shared input processor when OK is pressed. Init stores the parameter collection,
' processor and program manager and reads the title and help settings. BeforeDisplay then seeds
' the output name, and the combo's selection handler keeps it in step. OK checks the output names
' and runs the processor, setting bOk True and hiding the form only on a zero return. Cancel sets
' bOk False and hides.
Imports ESRI.APWR.ApFramework

Public Class frmBridgesElev
    Inherits ApForm

    ' Both m_sHelpFileName and m_sHelpTopic need to be set in Inherited forms
    ' m_sHelpFileName can have the help file name with the calling path
    ' or with the help shortcut key, like CTRL+A
    Public m_sHelpFileName As String
    Public m_sHelpTopic As String


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            ' bOk False tells the caller the dialog was dismissed without running.
            bOk = False

            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try

    End Sub

    ' This is called when BACK button is clicked in the WorkFlow Dialog (frmTools)
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function


    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'This code removes both window buttons
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Me.StartPosition = FormStartPosition.CenterParent

    End Sub

    ' This is called before the form is to be visible
    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' For example, input "Bridges" gives output "Bridges3D".
        txtApOutput1.Text = cboApInput1.Text + "3D"

        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        txtApOutput1.Text = cboApInput1.Text + "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTicks As Long = DateTime.Now.Ticks
        Dim rtn As Integer
        Dim bRes As Boolean

        Try
            ' A failed name check leaves the form open and bOk unchanged.
            bRes = pProcessor.OutputNamesOK(TxtOutputs)
            If Not bRes Then Exit Sub

            rtn = pProcessor.InputProcessor(Me)

            ' Any non-zero return keeps the dialog open with bOk False, so the user can adjust
            ' inputs and retry.
            If rtn <> 0 Then
                bOk = False
                Exit Sub
            End If

            bOk = True
            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim res As Integer

        Try
            If m_sHelpFileName <> "" Then
                ' The match is case-insensitive and anywhere in the path, so "Guide.hlp" goes to
                ' WinHelp partial-key search for the topic, while any other file, such as a .chm,
                ' is shell-opened.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then

                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else ' Connect to CHM file
                    res = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file set, the topic string itself is shown as the help.
                MsgBox(m_sHelpTopic)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        Dim pt As Point
        Dim sTitle As String

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        ' This is for the HELP button
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        m_sHelpTopic = sHelpTopic
        m_sHelpFileName = sHelpFileName

        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default text.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        ' pt is never assigned, so the returned Point is its default (0, 0).
        Return pt ' (X, Y)

    End Function


End Class
