' Runs a small dialog for picking a flowpath line type from a combo box, with OK, Cancel and Help
' buttons. Init takes the help topic, help file and window title from the framework's parameter
' collection before the form is shown. The OK and Cancel buttons hide the form instead of closing
' it, so the caller can then read FormCancelled, FormOK and LineTypeIndex from the same instance.
Imports ESRI.APWR.ApFramework
Imports System.Windows.Forms
Public Class frmFlowpath
    Inherits ApForm
    Private m_sHelpTopic As String
    Private m_sHelpFileName As String
    ''' <summary>
    ''' Cancel sets this to True and OK sets it to False, so after the form hides it shows which
    ''' button was used.
    ''' </summary>
    Private m_bCancelled As Boolean
    ''' <summary>
    ''' Holds the zero-based position of the chosen combo item and is reset to 0 each time the form
    ''' loads.
    ''' </summary>
    Private m_iLineType As Integer
    Private m_bOK As Boolean

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
           (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, _
           ByVal lParam As Integer) As Integer


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try

            m_bCancelled = True

            ' Hiding keeps the instance and its fields alive, so the caller can still read
            ' FormCancelled after the dialog closes.
            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try

    End Sub


    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean
        Return False
    End Function
    Public Property FormOK() As Boolean
        Get
            Return m_bOK

        End Get
        Set(ByVal Value As Boolean)
            m_bOK = Value
        End Set
    End Property


    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

        ' This reset runs on Load, so a LineTypeIndex assigned before the form is first shown is
        ' replaced by 0, the first item.
        m_iLineType = 0

    End Sub
    
    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean
        Return True
    End Function


    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sMsg As String
        Dim sTitle As String

        Try

            m_bCancelled = False
            m_bOK = True

            sTitle = "Assign LineType to Flowpath"
            
            ' If the combo text is empty, the stored index keeps whatever value
            ' SelectedIndexChanged last wrote, and the form still hides.
            If cboLineType.Text = "" Then
                sMsg = "Invalid LineType value!"
            Else
                ' For example, choosing the third entry stores 2.
                m_iLineType = cboLineType.SelectedIndex
            End If

            Me.Hide()


        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Sub


    Public Property FormHelpFile() As String
        Get
            Return m_sHelpFileName
        End Get
        Set(ByVal Value As String)
            m_sHelpFileName = Value
        End Set
    End Property

    Public Property FormHelpTopic() As String
        Get
            Return m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            m_sHelpTopic = Value
        End Set
    End Property

    Public Property FormCancelled() As Boolean
        Get
            Return m_bCancelled
        End Get
        Set(ByVal Value As Boolean)
            m_bCancelled = Value
        End Set
    End Property


    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim iRes As Integer

        Try

            ' Help is routed by file name: a name containing ".HLP" in any case, such as
            ' "flow.hlp", opens WinHelp with a partial-key search on the topic. Any other name is
            ' opened by the shell. With no file name, the topic text is shown in a message box.
            If m_sHelpFileName <> "" Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    iRes = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), _
                                        "open", m_sHelpFileName, 1, 1, ShowWindow.ShowNormal)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If

        Catch ex As Exception
        End Try
    End Sub


    Private Sub cboLineType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLineType.SelectedIndexChanged
        ' The stored index follows every change of selection, so LineTypeIndex is already current
        ' before OK is pressed.
        m_iLineType = cboLineType.SelectedIndex
    End Sub

    Public Property LineTypeIndex() As Integer
        Get
            Return m_iLineType
        End Get
        Set(ByVal Value As Integer)
            m_iLineType = Value
        End Set
    End Property
    
    Public Overrides Function Init(ByVal dUserFormParams As ESRI.APWR.ApFramework.dCollection, ByVal pApProgMgrIn As ESRI.APWR.ApFramework.ApProgworkMgr, ByVal pProcessorIn As ESRI.APWR.ApFramework.ApInputProcessor) As System.Drawing.Point
        Dim pt As System.Drawing.Point
        Dim sTitle As String

        Me.dFormParams = dUserFormParams
        Me.m_pProcessor = pProcessorIn
        Me.m_pApProgMgr = pApProgMgrIn

        If Me.pApProgMgr IsNot Nothing Then
            ' The log line is written only when bit value 4 is set in the debug level. Level 5
            ' logs, while level 2 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If
        Me.sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        Me.sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to "Select input layers".
        sTitle = CStr(IIf(sTitle = "", "Select input layers", sTitle))
        Me.Text = sTitle
        Return pt
    End Function
End Class
