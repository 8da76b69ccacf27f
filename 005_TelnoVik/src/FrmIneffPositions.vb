' A dialog built on the ApFramework form base for choosing input layers. Init takes the form
' parameters, processor and program manager, then sets the help source and window title. OK checks
' output names and runs the processor's input step, and only a zero result sets bOK True and hides
' the form. Cancel clears the processor's error message and hides the form with bOK False. Help
' picks WinHelp, the shell or a message box depending on the configured file.
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports System.Drawing

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor

Imports ESRI.APWR.ApFramework

Public Class frmIneffPositions
    Inherits ESRI.APWR.ApFramework.ApForm

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTicks As Long = Date.Now.Ticks
        Dim iRet As Integer
        Dim bRet As Boolean
        Try
            ' When the output names are rejected, the dialog stays open and bOK is left as it was,
            ' so the user can edit TxtOutputs and retry.
            bRet = pProcessor.OutputNamesOK(TxtOutputs)

            If Not bRet Then

                Exit Sub
            End If
            ' The processor reads its inputs from this form's controls. Any nonzero return keeps
            ' the dialog open with bOK False.
            iRet = pProcessor.InputProcessor(Me)

            If iRet = 0 Then
                bOK = True
                Me.Hide()
            Else
                bOK = False

                Exit Sub
            End If

        Catch ex As Exception
            ' An exception leaves bOK unchanged and reports the form's type name with the
            ' exception text.
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clearing sErrMsg stops a message left by an earlier failed OK from staying on the
            ' processor after a cancel.
            pProcessor.sErrMsg = ""
            bOK = False
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The body is empty, so this returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Any error while setting the icon or window options is swallowed so loading still
            ' completes.
            Me.Icon = MiscUtil.GetRASIcon
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.StartPosition = Windows.Forms.FormStartPosition.CenterParent
        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged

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

    Private Sub chkElevation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkElevation.CheckedChanged

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            Dim res As Integer
            If m_sHelpFileName <> "" Then
                ' The match ignores case and can fall anywhere in the path. For example,
                ' "Tool.hlp" goes to WinHelp with the topic as a partial keyword, while "Tool.chm"
                ' is opened by the shell.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, _
                    WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    res = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file set, the topic text itself is shown.
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, _
                        ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams

        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Logging happens only when bit 4 of the debug level is set. Level 6 logs, but level 3
            ' does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        ' Missing keys become empty strings, which sends Help to the message-box branch.
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        m_sHelpTopic = sHelpTopic
        m_sHelpFileName = sHelpFileName

        ' Init returns an empty Point.
        Init = Nothing

        Dim sUserTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")

        ' A missing or empty title falls back to "Select input layers".
        sUserTitle = IIf(sUserTitle = "", "Select input layers", sUserTitle)

        Me.Text = sUserTitle


    End Function


End Class
