' Dialog that collects a from and to river station range. Init stores the framework parameters and
' reads the title and help settings. The OK and Cancel handlers set the FormOK and FormCancelled
' flags and hide the form rather than close it, so the caller can read the flags and the text
' boxes afterwards. OK hides the form only when both stations are filled in and the from value
' does not exceed the to value. The help button opens a WinHelp file or passes any other help file
' to the shell.
Option Explicit On 

Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices

Public Class frmRiverStations
    Inherits ApForm

    Private m_sHelpTopic As String 'help file topic
    Private m_sHelpFileName As String 'help file name
    ''' <summary>
    ''' Only Cancel sets this True and OK resets it; callers read it through FormCancelled.
    ''' </summary>
    Private m_bCancelled As Boolean 'state of the cancel button
    ''' <summary>
    ''' OK sets this True before validating, so it stays True even when a check then keeps the form
    ''' open.
    ''' </summary>
    Private m_bOK As Boolean

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Try
            m_bCancelled = True
            m_bOK = False
            ' Hiding rather than closing keeps the instance alive so its flags and values stay
            ' readable.
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' The body is empty, so this returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean
    End Function
    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Assign River Stations"
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean
        Return True
    End Function
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            Dim strMsg As String
            Dim strMsgTitle As String

            m_bCancelled = False 'reset
            m_bOK = True

            strMsgTitle = "Assign RiverCode/ReachCode"

            ' If either box is empty the handler stops here and the form stays visible.
            If (Me.txtFromStation.Text = "" Or Me.txtToStation.Text = "") Then
                strMsg = "Invalid station values!"
                MsgBox(strMsg, , "River Stations")
                Return
            End If

            ' CDbl throws on non-numeric text, which lands in the Catch and shows the error
            ' message. Equal values pass: from 5 to 5 is accepted, while from 10 to 5 is rejected.
            If (CDbl(Me.txtFromStation.Text) > CDbl(Me.txtToStation.Text)) Then
                strMsg = "FromStation value is greater than the ToStation value!"
                MsgBox(strMsg, , "River Stations")
                Return
            End If

            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString() + ", " + ex.ToString(), MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub


    Public Property FormHelpFile() As String
        Get
            FormHelpFile = m_sHelpFileName
        End Get
        Set(ByVal Value As String)
            m_sHelpFileName = Value
        End Set
    End Property
    Public Property FormHelpTopic() As String
        Get
            FormHelpTopic = m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            m_sHelpTopic = Value
        End Set
    End Property
    Public Property FormCancelled() As Boolean
        Get
            FormCancelled = m_bCancelled
        End Get
        Set(ByVal Value As Boolean)
            m_bCancelled = Value
        End Set
    End Property
    Public Property FormOK() As Boolean
        Get
            FormOK = m_bOK
        End Get
        Set(ByVal Value As Boolean)
            m_bOK = Value
        End Set
    End Property

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' Exceptions from either help route are swallowed without any message.
        Try
            If m_sHelpFileName <> "" Then
                ' The match can fall anywhere in the upper-cased name, so "Guide.hlp" gets a
                ' WinHelp partial-key search on the topic. Any other file, such as a .chm, is
                ' opened through ShellExecute with the "open" verb.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, GeoRasNetConfig.Constants.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim lResult As Integer
                    lResult = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFileName, 1, 1, GeoRasNetConfig.Constants.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file configured, the topic text itself is shown.
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, pApProgMgrIn As ApProgworkMgr, pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams

        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not (pApProgMgr Is Nothing) Then
            ' The bitwise And tests only the debug bit, so logging happens whenever that bit is
            ' set, whatever other level bits are also set.
            If (ApConfigBasic.ProgDebugLevel And ApConfigClass.E_ProgLogLevel.E_ProgLogLevel_Debug) = ApConfigClass.E_ProgLogLevel.E_ProgLogLevel_Debug Then
                ApConfigBasic.write2Log(Me.GetType.ToString() & ", in Init()")
            End If
        End If

        sHelpTopic = dUserFormParams.GetValueString(ESRI.APWR.ApFramework.ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ESRI.APWR.ApFramework.ApConfigWork.K_HelpFileName, "")

        Dim p As System.Drawing.Point
        Dim pTitle As String = dUserFormParams.GetValueString(ESRI.APWR.ApFramework.ApConfigWork.K_Title, "")

        ' An empty title falls back to "Select input layers". Load also sets Text, so whichever of
        ' the two runs later decides the caption.
        pTitle = CStr(IIf(pTitle = "", "Select input layers", pTitle))
        Text = pTitle

        ' p is never assigned, so this returns the default Point (0, 0).
        Return p
    End Function
End Class
