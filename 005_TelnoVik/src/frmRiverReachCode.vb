'********************************************************************************************************
'File Name: frmRiverReachCode.vb
'Description: UI dialog to assign river and reach names
'See Notes tab for more History and notes 
'-------------------------------------------------------------------------------
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile

''' <summary>
''' Dialog that collects a river code from a combo box and a reach code from a text box, and reports
''' the user's choice through the FormOK and FormCancelled flags rather than a dialog result. Init
''' must run before the form is shown: it stores the parameter collection, processor and program
''' manager, and sets the caption and help details from those parameters. The OK and Cancel handlers
''' set the flags and hide the form instead of closing it, so the control values and flags stay
''' readable afterwards. The help button uses WinHelp or the shell, depending on the help file's
''' extension.
''' </summary>
Public Class frmRiverReachCode
    Inherits ApForm
#Region "Class Members"
    Private m_sHelpTopic As String
    Private m_sHelpFileName As String
    ''' <summary>
    ''' Set only by cmdCancel, cmdOK or the FormCancelled property; the caller reads it after the
    ''' form hides.
    ''' </summary>
    Private m_bCancelled As Boolean
    Private m_bOK As Boolean

#End Region


#Region " Win32 Declares "

    'Win32 Declares
    Private Declare Function SendMessage Lib "user32" _
           Alias "SendMessageA" _
           (ByVal hWnd As Integer, _
           ByVal wMsg As Integer, _
           ByVal wParam As Integer, _
           ByVal lParam As Integer) As Integer
#End Region


#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Hides instead of closing, so the caller can still read FormCancelled once the dialog is
    ''' gone.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            m_bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Has no body, so it returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    ''' <summary>
    ''' Gives a fixed-size dialog centered over its parent form.
    ''' </summary>
    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Icon = MiscUtil.GetRASIcon()

        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean
        Return True
    End Function

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sTitle, sMsg As String

        Try
            ' Both flags are set before validation, so a rejected entry leaves FormOK True while
            ' the dialog stays open.
            m_bOK = True
            m_bCancelled = False

            sTitle = "Assign RiverCode/ReachCode"

            ' The entry is rejected only when both fields are empty, so filling either one is
            ' enough to pass.
            If cboRiverCode.Text = "" And txtReachCode.Text = "" Then
                sMsg = "Invalid RiverCode/ReachCode value!"
                MsgBox(sMsg, MsgBoxStyle.Exclamation, sTitle)
                Exit Sub
            End If

            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString())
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
        Set(ByVal value As Boolean)
            m_bCancelled = value
        End Set
    End Property


    Public Property FormOK() As Boolean
        Get
            Return m_bOK
        End Get
        Set(ByVal value As Boolean)
            m_bOK = value
        End Set
    End Property

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

        Try
            ' An empty help file name falls back to showing the topic text itself in a message
            ' box.
            If m_sHelpFileName <> "" Then

                ' The extension check ignores case, so "x.hlp" and "X.HLP" both go to WinHelp with
                ' the topic as a partial keyword; any other file opens through its associated
                ' program.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim result As Integer
                    result = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As ESRI.APWR.ApFramework.dCollection, ByVal pApProgMgrIn As ESRI.APWR.ApFramework.ApProgworkMgr, ByVal pProcessorIn As ESRI.APWR.ApFramework.ApInputProcessor) As System.Drawing.Point

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' The bitwise And tests whether the fVBMethod bit is set within the current debug
            ' level.
            If (ApConfigBasic.ProgDebugLevel And enuDebugLevel.fVBMethod) = enuDebugLevel.fVBMethod Then
                ApConfigBasic.write2Log(Me.GetType.ToString + ", in Init()")
            End If
        End If


        Me.sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        Me.sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim location As System.Drawing.Point

        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default caption.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)

        Me.Text = sTitle

        ' The location is never assigned, so the caller receives the default Point, (0, 0).
        Return location
    End Function

End Class
