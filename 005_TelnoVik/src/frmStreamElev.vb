' Shows a dialog that takes an input layer and an output name and passes the run to an input
' processor. Init must be called first: it stores the form parameters, processor and program
' manager, and reads the help settings and the title. BeforeDisplay and the combo box handler both
' suggest an output name from the selected input. OK checks the output names and then runs the
' processor. The form hides only when the run returns 0; otherwise it stays open for another try.
' Cancel and Help work on the state that Init set up.
#Region "Imports"
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoDatabaseExtensions

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.SpatialAnalystTools

Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.ApFramework
#End Region

Partial Public Class frmStreamElev
    Inherits ESRI.APWR.ApFramework.ApForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim StartTicks As Long = DateTime.Now.Ticks
        Dim rc As Integer
        Dim bNamesOK As Boolean
        Try
            ' If the processor rejects the output names, the form stays open so the user can edit
            ' them.
            bNamesOK = pProcessor.OutputNamesOK(TxtOutputs)
            If bNamesOK = False Then
                Exit Sub
            End If

            'Run processing function
            rc = pProcessor.InputProcessor(Me)
            ' Any nonzero code sets bOk to False and leaves the dialog visible.
            If rc = 0 Then '0=OK, 2=GP failed
                bOk = True
                ' The form is hidden, not closed, so the instance and its bOk flag remain
                ' available after the run.
                Me.Hide()
            Else
                bOk = False
                Exit Sub
            End If
        Catch ex As Exception
            ' Errors are shown in a message prefixed with the form's type name and are not
            ' rethrown.
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clearing the processor's error text means no earlier message is left on it after
            ' cancelling.
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()   'hide it, because lstErr may be opened and user want to check messages
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Sub

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean
        ' The suggested output is the input name plus "3D", e.g. "Streams" becomes "Streams3D".
        txtApOutput1.Text = cboApInput1.Text & "3D"
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        ' Picking another input overwrites any output name the user typed.
        txtApOutput1.Text = cboApInput1.Text & "3D"
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim iRtn As Integer
        Try
            If m_sHelpFileName <> "" Then
                ' The match ignores case, so "Guide.hlp" opens WinHelp with a partial-key search
                ' on the topic.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    ' Any other file type is opened with its associated application through the
                    ' shell "open" verb.
                    iRtn = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file set, the topic text itself is shown.
                MsgBox(m_sHelpTopic)
            End If

        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As ESRI.APWR.ApFramework.dCollection, ByVal pApProgMgrIn As ESRI.APWR.ApFramework.ApProgworkMgr, ByVal pProcessorIn As ESRI.APWR.ApFramework.ApInputProcessor) As System.Drawing.Point
        Dim sTitle As String
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not pApProgMgr Is Nothing Then
            ' Logging depends on bit 4 of the debug level: 5 (4+1) logs, 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If
        ' Missing keys give empty strings, which switch Help to the message box branch.
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        m_sHelpTopic = sHelpTopic
        m_sHelpFileName = sHelpFileName

        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
    End Function
End Class
