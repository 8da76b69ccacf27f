Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Input dialog for the blocked obstructions step. OK hands the whole form to the processor, which
''' checks the inputs and runs the tool.
''' </summary>
Public Class frmBlockedObs
    Inherits ESRI.APWR.ApFramework.ApForm

    Private m_sHelpTopic As String
    Private m_sHelpFileName As String

#Region "Menu Event Handlers"

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTicks = DateTime.Now.Ticks
        Dim iRet As Integer

        ' now process the input
        Try
            ' first check the output: Does file/coverage/shape already exist?
            Dim bOutputOK As Boolean
            ' Output names are checked before any input is read. A rejected name returns with the
            ' form still open and bOk unchanged.
            bOutputOK = Me.pProcessor.OutputNamesOK(Me.TxtOutputs)
            If bOutputOK = False Then Exit Sub

            ' 1. check the input
            ' 2. if OK, assign values to dFormParams
            ' 3. run tool
            iRet = Me.pProcessor.InputProcessor(Me)

            ' success? if so, hide the form and release any memory taken by the form 
            If iRet = 0 Then
                ' Zero from InputProcessor means the tool ran. The form is hidden rather than
                ' closed, so the caller can still read bOk afterwards.
                bOk = True
                Me.Hide()
            Else
                ' Any nonzero result leaves the form shown so the user can correct the inputs and
                ' press OK again.
                bOk = False
                Exit Sub
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = "" 'script will not call the error logging function
            bOk = False
            Me.Hide()        'hide the form
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
        ' form specific unload code including collecting input from form controls into the 
        ' dFormParams parameter collection
    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' override to handle any form specific display issues
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged

    End Sub
#End Region

#Region "Properties"
    Public Property FormHelpFile() As String
        ' assign a help file and topic on the [Init] event
        Get
            FormHelpFile = Me.m_sHelpFileName
        End Get
        Set(ByVal Value As String)
            Me.m_sHelpFileName = Value
        End Set
    End Property
    Public Property FormHelpTopic() As String
        ' assign a help file and topic on the [Init] event
        Get
            FormHelpTopic = Me.m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            Me.m_sHelpTopic = Value
        End Set
    End Property
#End Region

    Private Sub chkElevation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkElevation.CheckedChanged

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim iRet As Integer
        ' open the help file at particular form
        Try
            ' Any failure while opening help is swallowed without a message.
            If m_sHelpFileName <> "" Then
                ' The match ignores case and finds ".HLP" anywhere in the name. Only such names go
                ' to WinHelp, and all others go to the shell's default handler.
                If InStr(UCase(Me.m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    iRet = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file set, the topic text itself is shown instead.
                MsgBox(Me.m_sHelpTopic)
            End If
            Exit Sub
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The returned point is never assigned, so it is always (0,0).
    ''' </summary>
    Public Overrides Function Init(ByVal dUserFormParams As dCollection, _
                         ByVal pApProgMgrIn As ApProgworkMgr, _
                         ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not Me.pApProgMgr Is Nothing Then
            ' Logs only when a manager was passed and bit value 4 of ProgDebugLevel is set.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
        End If

        'store any params u would need for output evaluation here in class variables
        Me.sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        Me.sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim ptFormLocation As System.Drawing.Point

        Dim sTitle As String
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default caption.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        Return ptFormLocation
    End Function
End Class
