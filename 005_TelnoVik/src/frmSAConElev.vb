' Dialog that collects an input layer choice and proposes an output name by appending "3D" to the
' chosen text. Init stores the form parameters, processor and program manager, then sets the help
' values and window title from the parameters. On OK, the output names are validated before the
' processor runs, and a zero result sets bOk and hides the form. Cancel clears the processor's
' error message and sets bOk False before hiding.
Imports ESRI.APWR.ApFramework

Partial Public Class frmSAConElev
    Inherits ApForm


    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Hiding rather than closing keeps the form instance alive, so the caller can read bOk after
    ''' the dialog returns.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Try
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString())
        End Try

    End Sub

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Me.Icon = ESRI.APWR.GISXDE.Utils.MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean

        ' Seeds the output name from the current combo text: "Elev" gives "Elev3D". The
        ' SelectedIndexChanged handler keeps this in step when the selection changes.
        Me.txtApOutput1.Text = Me.cboApInput1.Text & "3D"

        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        Me.txtApOutput1.Text = Me.cboApInput1.Text & "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim lStartTicks As Long
        lStartTicks = Now.Ticks
        Try
            Dim bOutputsOK As Boolean
            bOutputsOK = pProcessor.OutputNamesOK(TxtOutputs)
            ' On invalid names the handler leaves without hiding, so the dialog stays open for
            ' correction.
            If Not bOutputsOK Then Exit Sub

            Dim nResult As Integer
            nResult = pProcessor.InputProcessor(Me)

            ' Only a zero result from InputProcessor counts as success. Any other value keeps the
            ' dialog open with bOk False.
            If nResult = 0 Then
                bOk = True
                Me.Hide()
            Else
                bOk = False
                Return
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString())
        End Try

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If pApProgMgr IsNot Nothing Then
            ' Bit value 4 of ProgDebugLevel turns on tracing. For example, level 5 (4+1) logs this
            ' line, while level 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        ' A missing key yields an empty string.
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim mLocation As Point

        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
        Return mLocation
    End Function


End Class
