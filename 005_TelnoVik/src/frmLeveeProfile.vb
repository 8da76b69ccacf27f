' Collects the layer choices for a levee profile run and passes them to the framework's input
' processor. Init must run first: it stores the form parameters, processor and manager that cmdOK
' later relies on, and it sets the help values and the title. The output name follows the first
' input with a "3D" suffix, and the Yes/No options enable or disable the second input. OK and
' Cancel hide the form rather than close it, so the caller can read bOK and the control values
' afterward.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections

Imports ESRI.APWR.ApFramework

Public Class frmLeveeProfile
    Inherits ESRI.APWR.ApFramework.ApForm

    ''' <summary>
    ''' Set from the form parameters in Init; it is shown in a message box when no help file is set,
    ''' or used as the search key for a WinHelp file.
    ''' </summary>
    Public m_sHelpTopic As String
    Public m_sHelpFileName As String

    ''' <summary>
    ''' The checks run in order: the point layer only when Yes is chosen, then the output names,
    ''' then InputProcessor with the whole form. Only a zero result sets bOK and hides the form; any
    ''' other outcome leaves the form open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lTimer As Long = DateTime.Now.Ticks
        Dim iRes As Integer
        Dim bCheck As Boolean
        Try
            ' Form-specific input check !!!
            If optYes.Checked() = True Then
                ' A trimmed entry of "Null" or an empty one counts as no layer selected.
                If Trim(cboApInput2.Text) = "Null" Or Trim(cboApInput2.Text) = "" Then
                    MsgBox("LeveePoints layer is invalid.", MsgBoxStyle.Information, "Levees Profile")
                    Exit Sub
                End If
            End If

            ' Generic check. Outputs Check !!!
            bCheck = Me.pProcessor.OutputNamesOK(Me.TxtOutputs)
            If bCheck Then
                iRes = Me.pProcessor.InputProcessor(Me)
                If iRes = 0 Then
                    Me.bOK = True
                    Me.Hide()

                Else
                    Me.bOK = False
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, , , False)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the processor's error message so a cancelled run leaves no old message behind.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            Me.pProcessor.sErrMsg = ""
            Me.bOk = False
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, , , False)
        End Try
    End Sub
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean
    
    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        ' Starting on No fires optNo_CheckedChanged, which disables cboApInput2 until Yes is
        ' chosen.
        Me.optNo.Checked = True

    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' The output name is built from the first input; for example, "Levees" gives "Levees3D".
        ' The same rule in cboApInput1_SelectedIndexChanged keeps the name in step with the
        ' selection.
        Me.txtApOutput1.Text = Me.cboApInput1.Text & "3D"
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        Me.txtApOutput1.Text = Me.cboApInput1.Text & "3D"

    End Sub

    Private Sub optYes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optYes.CheckedChanged
        cboApInput2.Enabled = True
    End Sub

    Private Sub optNo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optNo.CheckedChanged
        cboApInput2.Enabled = False
    End Sub
    Public Property FormHelpFile() As String
        Get
            Return Me.m_sHelpFileName
        End Get
        Set(ByVal Value As String)
            Me.m_sHelpFileName = Value
        End Set
    End Property

    Public Property FormHelpTopic() As String
        Get
            Return Me.m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            Me.m_sHelpTopic = Value
        End Set
    End Property

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If (Me.m_sHelpFileName <> "") Then
                ' A case-insensitive ".HLP" anywhere in the file name selects a WinHelp
                ' partial-key search on the topic. Any other file is handed to the shell to open
                ' with its associated program.
                If (InStr(UCase(Me.m_sHelpFileName), ".HLP") > 0) Then
                    Call GeoRasNetConfig.WinHelpSearch(CType(Me.Handle.ToInt64, Integer), Me.m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, Me.m_sHelpTopic)

                Else

                    Call GeoRasNetConfig.ShellExecute(CType(Me.Handle.ToInt64, Integer), "open", Me.m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(Me.m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The help values are written to both the inherited fields and this form's own fields, so the
    ''' properties and cmdHelp see the same data.
    ''' </summary>
    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As Point
        Me.dFormParams = dUserFormParams
        Me.m_pProcessor = pProcessorIn
        Me.m_pApProgMgr = pApProgMgrIn
        If Not Me.pApProgMgr Is Nothing Then
            ' Bit value 4 of the debug level turns on this log entry.
            If (ApConfigBasic.ProgDebugLevel() And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", " & "in Init()")
            End If
        End If
        Me.sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        Me.sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        Me.m_sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        Me.m_sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        Dim sTitle As String
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' A blank title falls back to the default text.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        Return Nothing
    End Function
End Class
