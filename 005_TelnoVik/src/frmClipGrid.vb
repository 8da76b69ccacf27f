' A dialog that collects input settings for a processor and reports through bOk whether the user
' confirmed. Init stores the parameter collection, processor and program manager, reads the help
' keys and sets the caption. OK first checks output names, then passes the form to the processor,
' and hides the form only when processing returns zero. Cancel clears the processor's error text,
' sets bOk to False and hides the form.
Imports ESRI.APWR.ApFramework
Imports System.Windows.Forms

Public Class frmClipGRID
    Inherits ApForm

#Region "ApUserForm"

    ''' <summary>
    ''' Clearing sErrMsg keeps an earlier error message from being reported after a cancel.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' The body is empty, so this always returns the default False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

#End Region

    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' No checks are made here, so display is always allowed.
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        Return True
    End Function

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTicks As Long = Date.Now.Ticks
        Try

            'Check output names
            Dim bNamesOK As Boolean = pProcessor.OutputNamesOK(TxtOutputs)
            ' When the names are rejected, bOk is left unchanged and the form stays open for
            ' editing.
            If bNamesOK = False Then
                Return
            End If

            ' A nonzero result keeps the form open with bOk False.
            Dim iret As Integer = pProcessor.InputProcessor(Me)
            If iret = 0 Then
                bOk = True
                Me.Hide()
            Else
                bOk = False
                Return
            End If
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
    End Sub

#Region "Init()"
    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not pApProgMgr Is Nothing Then
            ' Bit 4 of the debug level enables tracing, so level 5 logs but level 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        'Get instruct
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        'Form caption
        Dim pos As New Point()
        Dim sCaption As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default caption.
        sCaption = CStr(IIf(sCaption = "", "Select input layers", sCaption))
        Me.Text = sCaption

        ' The point is never set, so (0,0) is returned.
        Return pos
    End Function
#End Region

End Class
