' Builds velocity rasters for flood profiles in ArcMap from an exported RAS XML file, using an
' external interpolator program. OnClick checks the document, the shared configuration and the
' export's velocity data, and opens a log; VelInterpol then opens the output geodatabase and hands
' off to CreateVelSurface for a single terrain grid or to CreateVelSurface4Tile for tiled terrain.
' Both routines list the delineated profiles and show the profile dialog, whose SelectedProfiles
' event fills m_pSelectedProfiles. They then write Floodplains.xml and a Parameters.xml per
' profile, run the interpolator, turn its .flt output into grids or raster catalog entries, and
' add them to the map. The workspace, log stream, message form, dialog and error text are fields
' shared across these steps, so OnClick must set them up before the other routines run.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports System.Reflection
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' The three identifiers come from the constants in the UID region; RegisterFunction keys the
''' registry entries by the class GUID, so changing ClassId after registration leaves the old
''' entries orphaned.
''' </summary>
<ComClass(clsMFloodVelInterp.ClassId, clsMFloodVelInterp.InterfaceId, clsMFloodVelInterp.EventsId), _
ProgId("TelnoVik.clsMFloodVelInterp")> _
Public NotInheritable Class clsMFloodVelInterp
    Inherits BaseCommand


#Region "UID"
    Public Const ClassId As String = "f545f559-ce8c-489d-a7a1-aa2a858c9ed4"
    Public Const InterfaceId As String = "46a78465-653f-440b-80a0-c0768948f556"
    Public Const EventsId As String = "ca1522cb-0b34-4ccc-ae30-ee8dd23924f5"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by the COM registration tool for this type; it adds the class to ArcMap's command
    ''' category so the command appears in the customize list, and ComVisible False keeps the helper
    ''' itself off the COM surface.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    ''' <summary>
    ''' Mirror of RegisterFunction, run on unregistration, so the command leaves the ArcMap command
    ''' category along with its COM entries.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so a GUID g becomes HKEY_CLASSES_ROOT\CLSID\{g},
        ' the key form MxCommands.Register expects for the component category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as the registration helper, so that unregistration removes exactly
        ' the entry registration added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private Const sGRIDPREFIX As String = "GRD"
    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    Private m_pMap As IMap
    ''' <summary>
    ''' Declared WithEvents so that m_pFrmProfileSelect_SelectedProfiles receives the form's
    ''' SelectedProfiles event; OnClick creates and configures the form, the surface routines show
    ''' it modally, and OnClick's Finally disposes it.
    ''' </summary>
    Private WithEvents m_pFrmProfileSelect As frmProfileSelect
    ''' <summary>
    ''' Holds the profiles picked in the dialog and is assigned only by the SelectedProfiles
    ''' handler; its values are profile names that are prefixed with b, v, d or vel to build feature
    ''' class, grid, catalog and file names.
    ''' </summary>
    Private m_pSelectedProfiles As Hashtable
    ''' <summary>
    ''' Set by the dialog event and then overwritten with the form's UserOK after ShowDialog
    ''' returns, so the later value is the one that decides whether processing goes on.
    ''' </summary>
    Private m_bDlgOK As Boolean
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Name of the ProfileDefinition field holding each profile's display text; GetWaterGRIDAlias
    ''' reads it to name velocity layers as "v " plus that text.
    ''' </summary>
    Private Const ccAliasField As String = "Description"
    ''' <summary>
    ''' Name of the ProfileDefinition field holding the profile identifier that is combined with
    ''' prefixes to form dataset and file names.
    ''' </summary>
    Private Const ccProfile As String = "Profile"
    ''' <summary>
    ''' Output geodatabase as a feature workspace, set in VelInterpol; WriteXML and the parameter
    ''' writers fill it from a known feature class when it is Nothing, and OnClick's Finally clears
    ''' it after each run.
    ''' </summary>
    Private m_pGDBWS As IFeatureWorkspace
    Private m_pWS As IWorkspace
    Private Const m_sTitle As String = "Velocity Mapping"
    ''' <summary>
    ''' Terrain raster fetched in VelInterpol; WriteParametersXML reads its extent and pixel size to
    ''' describe the grid the interpolator must fill.
    ''' </summary>
    Private m_pTerrainGrid As IGeoDataset
    Private pSbar As IStatusBar
    Private Const ccVelocity As String = "Velocity"
    ''' <summary>
    ''' Recorded in OnClick after the log is created; the start and end messages in VelInterpol and
    ''' the catalog-add messages check it before writing, while most other log calls write without
    ''' checking.
    ''' </summary>
    Private bLogFileExists As Boolean
    Private m_pTable As ITable
    ''' <summary>
    ''' Log writer opened in OnClick and closed in its Finally block; every MiscUtil.WriteLine call
    ''' here passes it together with the message form's grid.
    ''' </summary>
    Private TStream As StreamWriter
    Private fSys As FileInfo
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pUtils As ApUtilsGen
    ''' <summary>
    ''' Prefix shared by the interpolator's output names (vel&lt;profile&gt;.flt) and the GridAbr
    ''' attribute written into Parameters.xml, so both places must keep the same text.
    ''' </summary>
    Const ccVel As String = "vel"
    ''' <summary>
    ''' Passed as Shell's timeout in InterpolateData, where -1 means wait with no time limit.
    ''' </summary>
    Const INFINITE As Long = -1


    ''' <summary>
    ''' Win32 wait on a handle for a number of milliseconds, where -1 means wait with no time limit.
    ''' </summary>
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Int32, _
                            ByVal dwMilliseconds As Int32) As Int32
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Int32, _
                        ByVal bInheritHandle As Int32, _
                        ByVal dwProcessId As Int32) As Int32

    ''' <summary>
    ''' Every display text of the command is the same title, and the category groups it with the
    ''' other GeoRasNet commands in ArcMap's customize dialog.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = "GeoRasNet"
        m_caption = m_sTitle
        m_message = m_sTitle
        m_toolTip = m_sTitle
        m_name = m_sTitle
    End Sub

    Private m_application As IApplication
    Private m_bDrawLayers As Boolean
    Private m_bAddLayers As Boolean
    Private m_Error As String
    Private frmMsg As frmMessageBox

    ''' <summary>
    ''' The hook is the hosting application; the command is enabled only when that host is ArcMap.
    ''' If the hook is Nothing, m_application stays Nothing and OnClick exits at its first check.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)
            m_pApp = m_application
            'Disable if it is not ArcMap
            If (TypeOf hook Is IMxApplication) Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Drives a whole run: it checks the document and configuration, validates the export, prepares
    ''' the dialog and log, calls VelInterpol and reports the result; the Finally block tears down
    ''' the per-run state whatever path is taken.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' Raised for the whole run and lowered in Finally, so shared configuration readers see
            ' it only while this command is active.
            GeoRasNetConfig.g_velIceProfiles = True
            m_pApp = m_application
            'Get a reference to the Map Document
            If m_pApp Is Nothing Then Exit Sub
            m_pMxDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMxDoc.FocusMap

            ' Loads the shared configuration first; the call at 153 repeats it only if this one
            ' did not set g_bXmlLoaded.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pUtils = New ApUtilsGen
            ' Nothing is written unless the map document has been saved; the user sees the given
            ' prompt and the run stops.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", _
                                                                   Me.m_toolTip, False) Then Exit Sub

            If Not GeoRasNetConfig.g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            ' An empty analysis name means the post-processing setup has not been run, so the
            ' output folder and geodatabase names would be missing.
            If Len(GeoRasNetConfig.g_sAnalysisName) = 0 Then
                MsgBox("Please setup analysis for post-processing first!", MsgBoxStyle.OkOnly, "RAS Postprocessing")
                Exit Sub
            End If

            ' Checks before the dialog opens that the export holds CrossSection Velocities nodes;
            ' IsVelocityDataInXML puts the reason for a failure into m_Error, which is shown here.
            If Not IsVelocityDataInXML(GeoRasNetConfig.g_sRASOFileFullName) Then
                MsgBox(m_Error, MsgBoxStyle.OkOnly, "TelnoVik")
                Exit Sub
            End If

            m_pFrmProfileSelect = New frmProfileSelect
            m_pFrmProfileSelect.MyApp = m_pApp
            m_pFrmProfileSelect.FormCaption = "Velocity Interpolation"
            ' Reads the help topic for VelocityInterpolation from the configuration; the next line
            ' falls back to the command caption when the lookup returns an empty string.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "VelocityInterpolation", _
                                ApConfigWork.pApProgMgr.GetResString(CType(102, ApConfigWork.ApKeyConstants)), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            m_pFrmProfileSelect.FormHelpFilename = GeoRasNetConfig.g_sHelpFileName
            m_pFrmProfileSelect.FormHelpTopic = m_sHelpTopic
            'log file
            Dim sLogFile As String
            ' Now converts to the current locale's date and time text; replacing slashes and
            ' colons removes characters that Windows forbids in file names, while spaces stay in
            ' the name.
            sLogFile = Now()
            sLogFile = Replace(sLogFile, "/", "-")
            sLogFile = Replace(sLogFile, ":", "-")
            sLogFile = "Velocity " & sLogFile & ".log"
            Dim sLogPath As String
            sLogPath = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sLogFile)
            ' Whether the file is really on disk after CreateLogFile decides bLogFileExists, which
            ' guards part of the logging.
            TStream = MiscUtil.CreateLogFile(sLogPath)
            If File.Exists(sLogPath) Then
                bLogFileExists = True
            Else
                bLogFileExists = False
            End If

            ' Created before VelInterpol because every log line is also added to its message grid;
            ' it becomes visible only after the user accepts the profile dialog.
            frmMsg = New frmMessageBox
            frmMsg.Text = m_sTitle
            Dim ret As Boolean = VelInterpol()
            ' Result messages appear only when the dialog reported OK, so a cancel ends quietly;
            ' m_Error takes priority over the generic failure text because it carries the specific
            ' reason set during the run.
            If m_pFrmProfileSelect.UserOK Then
                If ret Then
                    MsgBox("Velocity mapping completed successfully!", MsgBoxStyle.OkOnly, "TelnoVik")
                Else
                    If Len(m_Error) > 0 Then
                        MsgBox(m_Error, MsgBoxStyle.OkOnly, "TelnoVik")
                    Else
                        MsgBox("Failed to complete velocity mapping successfully!", MsgBoxStyle.OkOnly, "TelnoVik")
                    End If

                End If
            End If
            fSys = Nothing

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "TelnoVik")
        Finally
            ' Runs on every exit, including the early Exit Sub paths, so the log is flushed and
            ' closed, the workspace reference dropped and the dialog disposed before the next
            ' click.
            GeoRasNetConfig.g_velIceProfiles = False
            If Not TStream Is Nothing Then
                TStream.Close()
                TStream = Nothing
            End If
            m_pGDBWS = Nothing
            If Not m_pFrmProfileSelect Is Nothing Then
                m_pFrmProfileSelect.Dispose()
                m_pFrmProfileSelect = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the chosen surface routine returns True; a runtime error anywhere
    ''' jumps to ErrHandler and returns False without a message of its own.
    ''' </summary>
    Public Function VelInterpol() As Boolean
        On Error GoTo ErrHandler
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = m_pApp
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_pMxDoc
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim hr As Integer
        Dim min As Integer
        Dim sec As Integer

        ' The wait cursor is set only when debugging is off, and the same test at 282 restores it,
        ' so the two checks must stay paired.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)
        End If
        Dim lStartTime As Date = Now
        If bLogFileExists Then
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Velocity Interpolation started...")
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Reference to ArcMap document and focus map obtained.")
        End If
        GeoRasNetConfig.g_bProfileProcessed = True
        ' The geodatabase short name comes from the post setup; without it there is no output
        ' geodatabase to open, so the run stops before any work.
        If Len(GeoRasNetConfig.g_sGDBShortName) = 0 Then
            MsgBox("Please run RAS post setup first!", MsgBoxStyle.Critical)
            Return False
        End If
        ' Must run before the surface routines because WriteParametersXML reads the terrain extent
        ' and dimensions from this field.
        m_pTerrainGrid = MiscUtil.GetTerrainGrid(m_pApp)

        If bLogFileExists Then
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Terrain grid obtained")
        End If
        pSbar = pApp.StatusBar
        pSbar.Visible = True
        'open output geodatabase
        m_pWS = CType(MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, True, GeoRasNetConfig.g_sOutDirFullName), IWorkspace)
        ' A missing workspace is reported and logged, and False goes back to OnClick, which then
        ' shows the generic failure text since m_Error is empty.
        If m_pWS Is Nothing Then
            MsgBox("Failed to get workspace at location of floodplain layers")
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to obtain valid workspace at: " + GeoRasNetConfig.g_sOutDirFullName + " with GDB name: " + GeoRasNetConfig.g_sGDBShortName)

            Return False
        Else
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Workspace obtained at: " + m_pWS.PathName)
        End If
        ' The feature workspace view of the same geodatabase is what the surface routines and XML
        ' writers read through m_pGDBWS.
        m_pGDBWS = CType(m_pWS, IFeatureWorkspace)

        Dim lEndTime As Date
        Dim bRet As Boolean
        ' The tiling flag from the configuration picks the path: one grid per profile, or one
        ' raster catalog per profile holding a raster for each tile.
        If Not GeoRasNetConfig.g_bIsTiled Then
            bRet = CreateVelSurface()
        Else
            bRet = CreateVelSurface4Tile()
        End If
        ' The table of contents is refreshed only on success, so the new or renamed velocity
        ' layers appear there.
        If bRet Then
            Dim pView As IContentsView
            pView = m_pMxDoc.CurrentContentsView
            pView.Refresh(m_pMap)
        End If
        VelInterpol = bRet
        lEndTime = Now
        ' Fills hr, min and sec by reference from the start and end times for the closing log
        ' line.
        Call MiscUtil.GetHrMinSec(lStartTime, lEndTime, hr, min, sec)
        If bLogFileExists Then
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Velocity interpolation completed for all profiles")
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Execution time: " & hr & " hr " & min & " min " & sec & " s")
        End If
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(0)
            pMouseCursor = Nothing
        End If

        Exit Function
ErrHandler:
        VelInterpol = False
    End Function

    ''' <summary>
    ''' Non-tiled path: lists the delineated profiles, asks the user which to process, writes
    ''' Floodplains.xml, then for each selected profile writes Parameters.xml, runs the
    ''' interpolator, converts vel&lt;profile&gt;.flt to a grid and adds it to the map before a
    ''' stretch renderer is applied to all of them.
    ''' </summary>
    Private Function CreateVelSurface() As Boolean
        On Error GoTo ErrHandler
        Dim pWS As IWorkspace = m_pGDBWS
        Dim pGDBWS As IFeatureWorkspace = m_pGDBWS
        Dim pFC As IFeatureClass
        Dim i As Integer
        Dim sLayerName As String
        ' Processed = 2 picks the profiles whose floodplains have been delineated, as the message
        ' at 305 states.
        Dim WhereClause As String = "Processed = 2"
        Dim pFCollection As Collection = GetProfileCollection(pGDBWS, WhereClause)
        ' GetProfileCollection returns Nothing when the table or a field is missing or an error
        ' occurs, after it has shown its own message.
        If pFCollection Is Nothing Then
            Return False
        End If
        If pFCollection.Count = 0 Then
            MsgBox("No flow profile found with floodplain delineated", MsgBoxStyle.OkOnly, m_sTitle)
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "No flow profile found with floodplain delineated")
            Return False
        End If
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Flow profiles obtained with floodplains delineated")
        Dim pFCollectionSelectedLayers As Collection
        pFCollectionSelectedLayers = New Collection
        Dim dHashEnumerator As Collections.IDictionaryEnumerator

        ' Collects the b<profile> floodplain feature classes that exist; the collection is used
        ' only for the count logged below.
        For i = 1 To pFCollection.Count
            sLayerName = pFCollection(i)
            sLayerName = "b" & sLayerName
            pFC = m_pUtils.GetpFeatureClassInWorkspace(pGDBWS, sLayerName)
            If Not pFC Is Nothing Then
                pFCollectionSelectedLayers.Add(pFC)
            End If
        Next
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of floodplain layers obtained. Total layers: " & pFCollectionSelectedLayers.Count)
        Dim FPXMLFile As String
        Dim TransXMLFile As String
        Dim ParamsXMLFile As String

        m_bDlgOK = False
        GeoRasNetConfig.g_bProfileProcessed = True
        ' The form height is fixed before the modal show; ShowDialog blocks until the user closes
        ' it, during which the SelectedProfiles event stores the chosen profiles.
        m_pFrmProfileSelect.Height = 277
        m_pFrmProfileSelect.ShowDialog()
        m_bDlgOK = m_pFrmProfileSelect.UserOK
        If Not m_bDlgOK Then
            Return False
        End If
        frmMsg.Show()
        ' The checkbox states are copied now because OnClick disposes the form once the run ends.
        m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked
        m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked
        If Not m_bDlgOK Then Exit Function
        pFCollection = Nothing
        pFCollection = New Collection
        ' Hashtable enumeration does not follow insertion order, so profiles are processed in the
        ' table's hash order, not the order shown in the dialog.
        dHashEnumerator = m_pSelectedProfiles.GetEnumerator()
        If m_bDlgOK Then
            Do While dHashEnumerator.MoveNext() = True
                sLayerName = dHashEnumerator.Value
                sLayerName = "b" & sLayerName
                pFC = m_pUtils.GetpFeatureClassInWorkspace(pGDBWS, sLayerName)
                If Not pFC Is Nothing Then
                    pFCollection.Add(pFC)
                End If
            Loop
        End If
        ' None of the selected profiles has a b<profile> feature class; m_Error carries the reason
        ' for OnClick to show.
        If pFCollection.Count = 0 Then
            m_Error = "No floodplain layer found for selected profile, exiting!"
            Return False
        End If
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of selected profiles obtained. Number of profiles: " & pFCollection.Count)
        pSbar.Message(0) = "Collection of selected profiles obtained. Number of profiles: " & pFCollection.Count
        ' The three XML paths sit in the output folder; Parameters.xml is rewritten for every
        ' profile, and TransXMLFile is passed along to the writers.
        FPXMLFile = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Floodplains.xml"
        TransXMLFile = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Transitions.xml"
        ParamsXMLFile = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Parameters.xml"

        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to write floodplain XML at: " & FPXMLFile)
        pSbar.Message(0) = "Starting to write floodplain XML"

        ' WriteXML's return value is not checked; whether the output file exists is the only test
        ' that the floodplain XML was written.
        WriteXML(GeoRasNetConfig.g_sRASOFileFullName, FPXMLFile)
        If Not File.Exists(FPXMLFile) Then
            MsgBox("Error! Floodplain XML not created at following location: " & vbLf & FPXMLFile, MsgBoxStyle.OkOnly, m_sTitle)
            Return False
        End If
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Completed writing floodplain XML at: " & FPXMLFile)
        pSbar.Message(0) = "Completed writing floodplain XML"
        Dim pWSF As IWorkspaceFactory
        Dim pRWS As IRasterWorkspace

        pWSF = New RasterWorkspaceFactoryClass
        pRWS = CType(pWSF.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0), IRasterWorkspace)
        Dim pVelOutputList As Collection
        pVelOutputList = New Collection
        Dim waterGridNameVel As String
        Dim pRD As IRasterDataset, pLayer As ILayer, sFileName As String
        Dim velFloatPointGridPath As String, WaterGRIDNameWithNewAlias As String

        'Copy RASEXPORT.sdf file into output location
        Dim sImportSDFFileName As String
        ' Parameters.xml records the export only by its file name, so a copy is placed in the
        ' output folder beside Floodplains.xml, overwriting any copy from an earlier run.
        sImportSDFFileName = System.IO.Path.GetFileName(GeoRasNetConfig.g_sRASOFileFullName)
        sImportSDFFileName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) + sImportSDFFileName
        File.Copy(GeoRasNetConfig.g_sRASOFileFullName, sImportSDFFileName, True)
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "RAS Export file copied at: " & sImportSDFFileName)
        pSbar.Message(0) = "RAS Export file copied at output location"

        dHashEnumerator = m_pSelectedProfiles.GetEnumerator()
        Dim bRet As Boolean
        ' Each profile goes through the same steps in order: parameters, interpolation, finding
        ' the .flt, grid conversion and map layer. The first failure returns False and leaves the
        ' later profiles untouched.
        Do While dHashEnumerator.MoveNext() = True
            sLayerName = dHashEnumerator.Value
            If Not GeoRasNetConfig.g_bIsTiled Then
                ' Only VelInterpol calls this routine, and it does so when g_bIsTiled is False, so
                ' the first branch is the one taken here.
                bRet = WriteParametersXML(True, GeoRasNetConfig.g_sRASOFileFullName, FPXMLFile, TransXMLFile, ParamsXMLFile, sLayerName)
            Else
                bRet = WriteParametersXML4Tile(True, GeoRasNetConfig.g_sRASOFileFullName, FPXMLFile, TransXMLFile, ParamsXMLFile, sLayerName)
            End If
            If Not bRet Then Return False
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters XML created for profile " & sLayerName)
            pSbar.Message(0) = "Parameters XML created for profile " & sLayerName
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Calling velocity interpolator for profile " & sLayerName)
            pSbar.Message(0) = "Calling velocity interpolator for profile " & sLayerName
            ' The parameters path is wrapped in quotes so that spaces in the output folder do not
            ' split it into several command-line arguments.
            bRet = InterpolateData("""" + ParamsXMLFile + """")
            If Not bRet Then Return False

            pSbar.Message(0) = "Velocity interpolation for profile " & sLayerName & " completed..."
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Velocity interpolation for profile " & sLayerName & " completed...")

            ' The interpolator's output name is the prefix plus the profile; for profile PF1 the
            ' expected file is velPF1.flt in the output folder.
            velFloatPointGridPath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & ccVel & sLayerName & ".flt"
            If File.Exists(velFloatPointGridPath) Then
                pSbar.Message(0) = "Velocity grid in float point format obtained from " & velFloatPointGridPath
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Velocity grid in float point format obtained from " & velFloatPointGridPath)
            Else
                pSbar.Message(0) = "Float point velocity raster found for profile " & sLayerName & "..."
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find velocity grid in float point format for profile " & sLayerName & "...")
                Return False
            End If
            ' Grids are stored as folders, so an existing v<profile> folder makes
            ' GetUniqueFileName choose another name rather than overwrite it; the layer is renamed
            ' to the alias later, so the name on disk may differ from what the map shows.
            waterGridNameVel = "v" & sLayerName
            sFileName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & waterGridNameVel
            If System.IO.Directory.Exists(sFileName) Then
                waterGridNameVel = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "v" & sLayerName)
                sFileName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & waterGridNameVel
            End If

            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to convert float point data to ESRI grid for profile " & sLayerName & "...")
            ' A Nothing result means the conversion failed, which stops the whole run, including
            ' the profiles not yet processed.
            pRD = MiscUtil.Float2GridGP(m_pApp, velFloatPointGridPath, waterGridNameVel, GeoRasNetConfig.g_sOutDirFullName)
            If Not pRD Is Nothing Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully converted float point data to ESRI grid for profile " & sLayerName & "...")
                pSbar.Message(0) = "Successfully converted float point data to ESRI grid for profile " & sLayerName
            Else
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to convert float point data to ESRI grid for profile " & sLayerName & "...")
                pSbar.Message(0) = "Failed to convert float point data to ESRI grid for profile " & sLayerName
                Return False
            End If
            ' The display name is "v " plus the profile's Description text; when no row matches,
            ' the alias is empty and the name is just "v ".
            WaterGRIDNameWithNewAlias = GetWaterGRIDAlias(sLayerName)
            pVelOutputList.Add("v " + WaterGRIDNameWithNewAlias)

            ' Any layer with the same display name from an earlier run is removed first, so a
            ' rerun replaces the layer instead of adding a duplicate.
            pLayer = m_pUtils.GetpLayerByName(m_pMap, "v " + WaterGRIDNameWithNewAlias, False)
            If Not pLayer Is Nothing Then
                pSbar.Message(0) = "Removing velocity layer from map..."
                m_pMap.DeleteLayer(pLayer)
                pLayer = Nothing
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed velocity grid layer for profile " & sLayerName & "to replace it with new layer")
            End If
            ' The grid is reopened from disk under the name actually written, which may be the
            ' unique name chosen above.
            If m_bAddLayers Then
                pRD = m_pUtils.OpenRasterDataset(waterGridNameVel, GeoRasNetConfig.g_sOutDirFullName, Nothing)
                If Not pRD Is Nothing Then
                    Dim pRaster As IRaster
                    Dim pRasterLayer As IRasterLayer
                    pRaster = pRD.CreateDefaultRaster
                    m_pUtils.AddRasterLayer(m_pApp, pRaster, waterGridNameVel, m_bDrawLayers, True)
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Velocity GRID named " & waterGridNameVel & " added to map for profile " & sLayerName)
                    pSbar.Message(0) = "Velocity GRID added to map for profile " & sLayerName
                    ' The new layer is found by its file name, so this lookup must come before the
                    ' rename to the alias.
                    pRasterLayer = MiscUtil.GetRasterLayer(m_pMap, waterGridNameVel)
                    If Not pRasterLayer Is Nothing Then
                        pRasterLayer.Name = "v " + WaterGRIDNameWithNewAlias
                    Else
                        MsgBox("Failed to open raster at " & sFileName)
                        Return False
                    End If
                    If Not pRasterLayer Is Nothing Then
                        tinUtil.ExpandLayer(pRasterLayer, False)
                        pRasterLayer.Visible = m_bDrawLayers
                    End If
                End If
            End If

        Loop
        ' The stretch runs from RGB 255,200,0 to pure red and is applied once after the loop to
        ' every layer named in pVelOutputList.
        Dim RGColor As IRgbColor = New RgbColor
        RGColor.RGB = RGB(255, 200, 0)
        Dim rqColor As IRgbColor = New RgbColor
        rqColor.RGB = RGB(255, 0, 0)
        If m_bAddLayers Then
            ' Inside this routine g_bIsTiled is False, so the grid renderer branch is the one used
            ' here.
            If Not GeoRasNetConfig.g_bIsTiled Then
                MiscUtil.ApplyStretchRenderer2VelGrids(m_pMap, m_pMxDoc, pVelOutputList, RGColor, rqColor)
            Else
                MiscUtil.ApplyStretchRenderer2VelRasterCatalog(m_pMap, m_pMxDoc, pVelOutputList, RGColor, rqColor, ccVelocity)
            End If
        End If

        pSbar.Message(0) = "Symbology applied to velocity GRIDs "
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Symbology applied to velocity GRIDs")
        CreateVelSurface = True
        fSys = Nothing
        pFCollection = Nothing
        pVelOutputList = Nothing
        pFCollectionSelectedLayers = Nothing
        RGColor = Nothing
        rqColor = Nothing
        Exit Function
' Any runtime error ends the run with False and shows the routine name with the error description.
ErrHandler:
        CreateVelSurface = False
        MsgBox("CreateVelSurface " & vbLf & Err.Description)
        Exit Function
    End Function
    ''' <summary>
    ''' Tiled path: same profile selection and XML steps as CreateVelSurface, but the interpolator
    ''' writes one .flt per tile under a folder named for the profile. Each tile is converted and
    ''' added to a raster catalog v&lt;profile&gt; in the geodatabase, and that catalog is added to
    ''' the map per profile.
    ''' </summary>
    Private Function CreateVelSurface4Tile() As Boolean
        Try
            Dim pGDBWS As IFeatureWorkspace = m_pGDBWS
            Dim pWS As IWorkspace = m_pWS

            Dim pFC As IFeatureClass
            Dim i As Integer
            Dim sLayerName As String
            Dim profileID As String
            Dim WhereClause As String = "Processed = 2"
            Dim bret As Boolean
            ' The workspace comes from VelInterpol; without it nothing can be listed, so the
            ' routine logs the location and returns False.
            If pGDBWS Is Nothing Then
                MsgBox("Failed to get workspace at location of floodplain layers")
                CreateVelSurface4Tile = False
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to obtain valid workspace at: " + GeoRasNetConfig.g_sOutDirFullName + " with GDB name: " + GeoRasNetConfig.g_sGDBShortName)
                Exit Function
            Else
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Workspace obtained at: " + pWS.PathName)
            End If
            ' The tile polygon feature class is required because the routine reads the tile list
            ' and each tile's number from it; leaving here returns False, the function's default
            ' value.
            If GeoRasNetConfig.g_bIsTiled Then
                If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                    MsgBox("Failed to find tile polygon layer, exiting", MsgBoxStyle.OkOnly, m_sTitle)
                    Exit Function
                End If

            End If
            Dim pFCollection As Collection

            pFCollection = GetProfileCollection(pGDBWS, WhereClause)
            If pFCollection Is Nothing Then
                CreateVelSurface4Tile = False
                Exit Function
            End If
            If pFCollection.Count = 0 Then
                MsgBox("No flow profile found with floodplain delineated", MsgBoxStyle.OkOnly, m_sTitle)
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "No flow profile found with floodplain delineated")
                CreateVelSurface4Tile = False
                Exit Function
            End If
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Flow profiles obtained with floodplains delineated")

            Dim pFCollectionSelectedLayers As Collection
            pFCollectionSelectedLayers = New Collection
            Dim dHashEnumerator As Collections.IDictionaryEnumerator

            For i = 1 To pFCollection.Count
                sLayerName = pFCollection(i)
                sLayerName = "b" & sLayerName
                pFC = m_pUtils.GetpFeatureClassInWorkspace(pGDBWS, sLayerName)
                If Not pFC Is Nothing Then
                    pFCollectionSelectedLayers.Add(pFC)
                End If
            Next
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of floodplain layers obtained. Total layers: " & pFCollectionSelectedLayers.Count)
            Dim FPXMLFile As String
            Dim TransXMLFile As String
            Dim ParamsXMLFile As String

            m_bDlgOK = False
            GeoRasNetConfig.g_bProfileProcessed = True
            m_pFrmProfileSelect.Height = 277
            m_pFrmProfileSelect.ShowDialog()
            m_bDlgOK = m_pFrmProfileSelect.UserOK
            If Not m_bDlgOK Then
                CreateVelSurface4Tile = False
                Exit Function
            End If
            frmMsg.Show()
            m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked
            m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked
            If Not m_bDlgOK Then Exit Function
            pFCollection = Nothing
            pFCollection = New Collection
            dHashEnumerator = m_pSelectedProfiles.GetEnumerator()
            If m_bDlgOK Then
                Do While dHashEnumerator.MoveNext() = True
                    sLayerName = dHashEnumerator.Value
                    ' After this loop profileID holds the last enumerated profile, and that is the
                    ' value used at 656 to name the TIN.
                    profileID = sLayerName
                    sLayerName = "b" & sLayerName
                    pFC = m_pUtils.GetpFeatureClassInWorkspace(pGDBWS, sLayerName)
                    If Not pFC Is Nothing Then
                        pFCollection.Add(pFC)
                    End If
                Loop
            End If
            If pFCollection.Count = 0 Then
                m_Error = "No floodplain layer found for selected profile, exiting!"
                CreateVelSurface4Tile = False
                Exit Function
            End If
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of selected profiles obtained. Number of profiles: " & pFCollection.Count)
            pSbar.Message(0) = "Collection of selected profiles obtained. Number of profiles: " & pFCollection.Count
            FPXMLFile = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Floodplains.xml"
            TransXMLFile = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Transitions.xml"
            ParamsXMLFile = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Parameters.xml"

            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to write floodplain XML at: " & FPXMLFile)
            pSbar.Message(0) = "Starting to write floodplain XML"

            WriteXML(GeoRasNetConfig.g_sRASOFileFullName, FPXMLFile)
            If Not File.Exists(FPXMLFile) Then
                MsgBox("Error! Floodplain XML not created at following location: " & vbLf & FPXMLFile, MsgBoxStyle.OkOnly, m_sTitle)
                Exit Function
            End If
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Completed writing floodplain XML at: " & FPXMLFile)
            pSbar.Message(0) = "Completed writing floodplain XML"

            Dim pWSF As IWorkspaceFactory
            Dim pRWS As IRasterWorkspace

            pWSF = New RasterWorkspaceFactoryClass
            pRWS = CType(pWSF.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0), IRasterWorkspace)

            Dim pVelOutputList As Collection
            pVelOutputList = New Collection

            Dim waterGridNameVel As String
            Dim pRD As IRasterDataset
            Dim pLayer As ILayer
            Dim sFileName As String
            Dim pRL As ILayer
            Dim pSR As ISpatialReference
            Dim pRasCat As IRasterCatalog
            Dim pIDF2 As IDataset
            Dim pVelGridFC As IFeatureClass
            Dim ptable2 As ITable
            Dim pFeatCur As IFeatureCursor
            Dim pFeat As IFeature
            Dim rasCatPath As String
            Dim pGDS As IGeoDataset
            Dim pTin As ITin
            Dim catName As String
            Dim dirName As String
            Dim rc As Integer
            Dim pDS As IRasterCatalog
            Dim pGDSFeat As IGeoDataset
            Dim velGridPos As Integer
            Dim tilePos As Integer
            Dim tileGridPos As Integer
            Dim waterGridPos As Integer
            Dim tileVal As Integer
            Dim velGridTilePath As String

            'Copy RASEXPORT.sdf file into output location
            Dim sImportSDFFileName As String
            sImportSDFFileName = System.IO.Path.GetFileName(GeoRasNetConfig.g_sRASOFileFullName)
            sImportSDFFileName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) + sImportSDFFileName
            File.Copy(GeoRasNetConfig.g_sRASOFileFullName, sImportSDFFileName, True)
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "RAS Export file copied at: " & sImportSDFFileName)
            pSbar.Message(0) = "RAS Export file copied at output location"


            ' Fills field positions by reference. The first is used at 717 as the tile number, and
            ' WriteParametersXML4Tile takes the same first position as its tile value for each
            ' Raster Name, which keeps the parameter entries and the .flt names in step.
            MiscUtil.GetFieldIndexes4TileLayer(GeoRasNetConfig.g_pTerrainTileFC, velGridPos, tilePos, tileGridPos, waterGridPos)

            'added to handle tiled terrain
            Try

                Dim sVel4TileWS As String
                sVel4TileWS = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "t" + profileID
                pTin = dbUtil.OpenTin(GeoRasNetConfig.g_sOutDirFullName, "t" + profileID)
                pGDSFeat = pTin
                pSR = pGDSFeat.SpatialReference
            Catch ex As Exception

            End Try
            dHashEnumerator = m_pSelectedProfiles.GetEnumerator()
            Do While dHashEnumerator.MoveNext() = True
                sLayerName = dHashEnumerator.Value

                If Not GeoRasNetConfig.g_bIsTiled Then
                    WriteParametersXML(True, GeoRasNetConfig.g_sRASOFileFullName, FPXMLFile, TransXMLFile, ParamsXMLFile, sLayerName)
                Else
                    bRet = WriteParametersXML4Tile(True, GeoRasNetConfig.g_sRASOFileFullName, FPXMLFile, TransXMLFile, ParamsXMLFile, sLayerName)
                End If

                If Not bRet Then
                    CreateVelSurface4Tile = False
                    Exit Function
                End If
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters XML created for profile " & sLayerName)
                pSbar.Message(0) = "Parameters XML created for profile " & sLayerName
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Calling velocity interpolator for profile " & sLayerName)

                pSbar.Message(0) = "Calling velocity interpolator for profile " & sLayerName
                bRet = InterpolateData("""" + ParamsXMLFile + """")
                If Not bRet Then
                    CreateVelSurface4Tile = False
                    Exit Function
                End If
                pSbar.Message(0) = "Velocity interpolation for profile " & sLayerName & " completed..."
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Velocity interpolation for profile " & sLayerName & " completed...")

                ' For profile PF1 this opens the dPF1 catalog and the vPF1 catalog; the latter is
                ' created with the tile feature dataset's spatial reference when it does not exist
                ' yet.
                dirName = "d" + sLayerName
                pDS = MiscUtil.OpenRasterCatalog(MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, dirName)
                catName = "v" + sLayerName
                pRasCat = MiscUtil.OpenRasterCatalog(MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, catName)
                If pRasCat Is Nothing Then
                    pIDF2 = GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset
                    pGDS = CType(pIDF2, IGeoDataset)
                    pRasCat = MiscUtil.CreateRasterCatalog(catName, MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, pGDS.SpatialReference, Nothing, Nothing)
                Else
                    ' An existing catalog is emptied, since a Nothing filter matches every row, so
                    ' a rerun does not stack new tile rasters on top of old ones.
                    pVelGridFC = CType(pRasCat, IFeatureClass)
                    ptable2 = CType(pVelGridFC, ITable)
                    'Empty RasterCatalog 
                    ptable2.DeleteSearchedRows(Nothing)
                    ptable2.DeleteSearchedRows(Nothing)
                End If

                ' Creation failed, so the routine ends with the default False after telling the
                ' user.
                If pRasCat Is Nothing Then
                    MsgBox("Failed to create raster catalog for velocity profile " & sLayerName, MsgBoxStyle.OkOnly, m_sTitle)
                    Exit Function
                End If

                dirName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sLayerName
                ' A non-recycling cursor gives each tile its own feature object, which matters
                ' because the feature is handed to AddRaster2RasterCatalogUpdated with the raster.
                pFeatCur = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)
                rc = 0
                pFeat = pFeatCur.NextFeature
                Do While Not pFeat Is Nothing
                    ' Tiles whose tile-number field is null are skipped, so they add no raster to
                    ' the catalog.
                    If Not MiscUtil.IsDataNull(pFeat, velGridPos) Then
                        tileVal = pFeat.Value(velGridPos)
                        ' For profile PF1 and tile 7 the expected file is
                        ' <output>\PF1\velPF1_7.flt, the per-tile name the interpolator writes for
                        ' that tile.
                        velGridTilePath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sLayerName & "\vel" & sLayerName & "_" & tileVal & ".flt"

                        ' A missing tile file stops the whole run; the cursor is released before
                        ' returning so the tile feature class is not left locked.
                        If File.Exists(velGridTilePath) Then
                            pSbar.Message(0) = "Velocity grid in float point format obtained from " & velGridTilePath
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Velocity grid in float point format obtained from " & velGridTilePath)
                        Else
                            pSbar.Message(0) = "Float point velocity raster found for profile " & sLayerName & "..."
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find velocity grid in float point format for profile " & sLayerName & "...")
                            CreateVelSurface4Tile = False
                            If Not pFeatCur Is Nothing Then
                                MiscUtil.ReleaseComObject(pFeatCur)
                                pFeatCur = Nothing
                            End If
                            Exit Function
                        End If

                        ' The grid name is v<profile>_<tile>, for example vPF1_7. On a clash the
                        ' unique name is built from v<profile> without the tile number.
                        waterGridNameVel = "v" + sLayerName + "_" & tileVal
                        sFileName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & waterGridNameVel
                        If System.IO.Directory.Exists(sFileName) Then
                            waterGridNameVel = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "v" & sLayerName)
                            sFileName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & waterGridNameVel
                        End If

                        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to convert float point data to ESRI grid for profile " & sLayerName & "...")
                        Dim pWorkspace As IWorkspace = ApConfigWork.apProgMgr.pUtils.OpenRasterWorkspace(GeoRasNetConfig.g_sOutDirFullName & sLayerName)
                        Dim rasname2 As String = ccVel + sLayerName & "_" & tileVal & ".flt"
                        Dim dir2 As String = "d" & sLayerName & "_" & tileVal
                        ' The catalog receives pRaster1, which is opened straight from the .flt
                        ' file; the converted grid is written to the output folder, but a failed
                        ' conversion is only logged and does not stop the loop.
                        Dim pRD1 As IRasterDataset = ApConfigWork.apProgMgr.pUtils.OpenRasterDataset(rasname2, MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sLayerName, Nothing)
                        Dim pGDS3 As IGeoDataset = CType(pRD1, IGeoDataset)
                        Dim pRaster1 As IRaster = pRD1.CreateDefaultRaster()
                        pRD = MiscUtil.Float2GridGP(m_pApp, velGridTilePath, waterGridNameVel, GeoRasNetConfig.g_sOutDirFullName)

                        If Not pRD Is Nothing Then
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully converted float point data to ESRI grid for profile " & sLayerName & "...")
                            pSbar.Message(0) = "Successfully converted float point data to ESRI grid for profile " & sLayerName
                        Else
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to convert float point data to ESRI grid for profile " & sLayerName & "...")
                            pSbar.Message(0) = "Failed to convert float point data to ESRI grid for profile " & sLayerName

                        End If

                        Dim sVelTileRasName As String
                        sVelTileRasName = "v" + sLayerName & "_" & tileVal

                        rasCatPath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName + "\" + catName
                        velGridTilePath = MiscUtil.FixDirectoryName(dirName) & "v" & sLayerName & "_" & tileVal
                        pSbar.Message(0) = "Adding raster dataset to raster catalog: v" & sLayerName & "_" & tileVal & " -> " & catName
                        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, pSbar.Message(0))
                        ' Adds the tile's raster to the catalog under the name v<profile>_<tile>,
                        ' passing the tile feature along with it.
                        MiscUtil.AddRaster2RasterCatalogUpdated(sVelTileRasName, pRaster1, pFeat, pRasCat)

                        pVelGridFC = CType(pRasCat, IFeatureClass)
                        ptable2 = CType(pVelGridFC, ITable)
                    End If

                    pFeat = pFeatCur.NextFeature()
                Loop
                If Not pFeatCur Is Nothing Then
                    MiscUtil.ReleaseComObject(pFeatCur)
                    pFeatCur = Nothing
                End If

                Dim sGenericWaterGridAlias As String
                ' The alias is looked up once per profile after all its tiles are in the catalog
                ' and names the single catalog layer.
                sGenericWaterGridAlias = GetWaterGRIDAlias(sLayerName)
                pVelOutputList.Add("v " + sGenericWaterGridAlias)

                pLayer = m_pUtils.GetpLayerByName(m_pMap, "v " + sGenericWaterGridAlias, False)
                If Not pLayer Is Nothing Then
                    pSbar.Message(0) = "Removing velocity layer from map..."
                    m_pMap.DeleteLayer(pLayer)
                    pLayer = Nothing
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed velocity grid layer for profile " & sLayerName & " to replace it with new layer")
                End If

                ' A second lookup removes a layer named v<profile> without the space, the other
                ' name a velocity layer can carry, so neither form is left in the map.
                pLayer = m_pUtils.GetpLayerByName(m_pMap, "v" + sLayerName, False)
                If Not pLayer Is Nothing Then
                    pSbar.Message(0) = "Removing velocity layer from map..."
                    m_pMap.DeleteLayer(pLayer)
                    pLayer = Nothing
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed velocity grid layer for profile " & sLayerName & " to replace it with new layer")
                End If

                If m_bAddLayers Then
                    pSbar.Message(0) = "Adding velocity raster catalog to map for profile " & sLayerName & "..."
                    ' The catalog layer is added with the velocity field name for its symbology,
                    ' and its name is set again to the alias form afterwards.
                    pRL = MiscUtil.AddRasterCatalog(m_pMxDoc, m_pMap, pRasCat, "v " + sGenericWaterGridAlias, True, ccVelocity, m_bDrawLayers)
                    If Not pRL Is Nothing Then pRL.Name = "v " + sGenericWaterGridAlias
                    If bLogFileExists Then
                        If Not pRL Is Nothing Then
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Velocity raster catalog added to map.")
                        Else
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to add velocity raster catalog to map.")
                        End If
                    End If

                End If

            Loop

            Dim RGColor As IRgbColor = New RgbColor
            RGColor.RGB = RGB(255, 200, 0)
            Dim rqColor As IRgbColor = New RgbColor
            rqColor.RGB = RGB(255, 0, 0)
            If m_bAddLayers Then
                ' The renderer is applied by display name to every catalog layer collected in
                ' pVelOutputList.
                MiscUtil.ApplyStretchRenderer2VelRasterCatalog(m_pMap, m_pMxDoc, pVelOutputList, RGColor, rqColor, ccVelocity)
                pSbar.Message(0) = "Symbology applied to velocity GRIDs "
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Symbology applied to velocity GRIDs")
            End If
            CreateVelSurface4Tile = True
            fSys = Nothing
            pFCollection = Nothing
            pVelOutputList = Nothing
            pFCollectionSelectedLayers = Nothing
        Catch ex As Exception
            CreateVelSurface4Tile = False
            MsgBox("CreateVelSurface " & vbLf & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Copies the export to sOutFilename and appends a FloodplainBoundaries node to its root,
    ''' holding one FloodplainBoundary per delineated profile that has a b&lt;profile&gt; feature
    ''' class. The Integer result is 0 on every path, so callers check that the output file exists
    ''' instead.
    ''' </summary>
    Private Function WriteXML(ByVal sFilename As String, ByVal sOutFilename As String) As Integer
        Dim pXDoc As XmlDocument
        Dim pElement As XmlElement
        Dim pNode As XmlNode
        Dim pMainNode As XmlNode
        Dim pChildNode As XmlNode
        Dim pFeatClass As IFeatureClass
        Dim pCursor As ICursor
        Dim pFeatWorkspace As IFeatureWorkspace
        Dim sXSectionPath As String
        Dim pFeatDS As IFeatureDataset
        Dim profileName As String
        On Error GoTo ErrHandler
        ' The copy is loaded and saved in place, so the original export file is never modified.
        File.Copy(sFilename, sOutFilename, True)
        pXDoc = New XmlDocument
        pXDoc.Load(sOutFilename)
        pElement = pXDoc.DocumentElement()
        pNode = pXDoc.CreateElement("FloodplainBoundaries")
        pMainNode = pElement.AppendChild(pNode)
        pChildNode = pNode
        ' Without a workspace the geodatabase is found through the XSCutlines feature class under
        ' RasResults, and it is kept in m_pGDBWS for the later calls.
        If m_pGDBWS Is Nothing Then
            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                sXSectionPath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\RasResults\XSCutlines"
                GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClassFromPath(sXSectionPath)
                If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                    MsgBox("XSCutLines layer at following path not found :" + vbLf + sXSectionPath, vbOKOnly, "RAS Postprocessing")
                    Return False
                End If
            End If
            pFeatDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset()
            pFeatWorkspace = CType(GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace, IFeatureWorkspace)
            m_pGDBWS = pFeatWorkspace
        Else
            pFeatWorkspace = m_pGDBWS
        End If
        ' The profile table is cached in the shared configuration and opened here only when no
        ' earlier call has set it.
        If GeoRasNetConfig.g_pProfileTable Is Nothing Then
            GeoRasNetConfig.g_pProfileTable = m_pGDBWS.OpenTable("ProfileDefinition")
        End If
        If GeoRasNetConfig.g_pProfileTable Is Nothing Then
            MsgBox("Profile Definition table not found in the geodatabase", MsgBoxStyle.OkOnly, "RAS Postprocessing")
            Return False
        End If

        Dim ProfID As Integer = GeoRasNetConfig.g_pProfileTable.FindField(ccAliasField)
        If ProfID < 0 Then
            MsgBox("Failed to find Description field in ProfileDefinition table", MsgBoxStyle.OkOnly, ccVelocity)
            Return False
        End If
        Dim Profile As Integer = GeoRasNetConfig.g_pProfileTable.FindField(ccProfile)
        If Profile < 0 Then
            MsgBox("Failed to find Profile field in ProfileDefinition table", MsgBoxStyle.OkOnly, ccVelocity)
            Return False
        End If
        Dim CrossSectionLayerName As String
        Dim pQFilt2 As IQueryFilter
        Dim pRow As IRow
        Dim sLayerName As String

        pQFilt2 = New QueryFilter
        pQFilt2.WhereClause = "Processed = 2"
        ' Uses the same Processed = 2 filter as GetProfileCollection, so the floodplain XML covers
        ' every delineated profile, not only those chosen in the dialog.
        pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQFilt2, False)
        pRow = pCursor.NextRow
        Do While Not pRow Is Nothing
            CrossSectionLayerName = pRow.Value(ProfID)
            profileName = pRow.Value(Profile)
            sLayerName = "b" & profileName
            pFeatClass = m_pUtils.GetpFeatureClassInWorkspace(pFeatWorkspace, sLayerName)
            If Not pFeatClass Is Nothing Then
                ' The ProfileID attribute written is the Profile field value, the same identifier
                ' the Transition elements carry.
                Floodplain2XML(pXDoc, pMainNode, profileName, pFeatClass)
            End If
            pRow = pCursor.NextRow
        Loop
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        pXDoc.Save(sOutFilename)
        Exit Function
ErrHandler:
        ' The error path releases the cursor as well, so a failure part way through does not keep
        ' the table locked.
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        MsgBox(Err.Description)
        Exit Function
    End Function

    ''' <summary>
    ''' Appends FloodplainBoundary (ProfileID) &gt; Polygons &gt; one Polygon per feature &gt; one
    ''' Part per ring &gt; Point elements with X and Y. The Boolean result is not assigned, and
    ''' callers ignore it.
    ''' </summary>
    Private Function Floodplain2XML(ByRef oDoc As XmlDocument, _
                                    ByRef oRoot As XmlNode, _
                                    sProfileID As String, _
                                    pFClass As IFeatureClass) As Boolean
        Dim oElement As XmlElement
        Dim oMainNode As XmlNode
        Dim oChildNode As XmlNode
        Dim oGrandChildNode As XmlNode

        On Error GoTo ErrHandler

        Dim pElement As XmlElement
        Dim pMainNode As XmlNode
        Dim pChildNode As XmlNode
        Dim pGrandChildNode As XmlNode

        pChildNode = oDoc.CreateElement("FloodplainBoundary")
        oElement = pChildNode
        oElement.SetAttribute("ProfileID", sProfileID)
        oRoot.AppendChild(pChildNode)
        pMainNode = pChildNode

        pChildNode = oDoc.CreateElement("Polygons")
        pMainNode.AppendChild(pChildNode)
        pMainNode = pChildNode

        Dim pFCursor As IFeatureCursor
        Dim pFeat As IFeature
        Dim dX As Double, dY As Double
        Dim pPtColl As IPointCollection
        Dim pGeomColl As IGeometryCollection
        Dim pSegColl As ISegmentCollection
        Dim pPoint As IPoint
        Dim iPart As Integer, iPoint As Integer
        Dim pMAw As IZAware
        Dim pPart As XmlNode

        pFCursor = pFClass.Search(Nothing, False)
        pFeat = pFCursor.NextFeature
        Do While Not pFeat Is Nothing
            pChildNode = oDoc.CreateElement("Polygon")
            pMainNode.AppendChild(pChildNode)
            pGrandChildNode = pChildNode

            ' The shape copy is read as a geometry collection of rings, and each ring as a point
            ' collection; rings are closed, so a square part writes five points, the last
            ' repeating the first.
            pGeomColl = pFeat.ShapeCopy
            For iPart = 0 To pGeomColl.GeometryCount - 1
                pChildNode = oDoc.CreateElement("Part")
                pGrandChildNode.AppendChild(pChildNode)
                pPart = pChildNode

                pPtColl = pGeomColl.Geometry(iPart)
                For iPoint = 0 To pPtColl.PointCount - 1
                    pPoint = pPtColl.Point(iPoint)
                    dX = pPoint.X
                    dY = pPoint.Y
                    pChildNode = oDoc.CreateElement("Point")
                    pElement = pChildNode
                    ' With Option Strict Off the Double is turned into text using the current
                    ' culture, so the decimal separator in the file follows the machine's regional
                    ' settings.
                    pElement.SetAttribute("X", dX)
                    pElement.SetAttribute("Y", dY)
                    pPart.AppendChild(pChildNode)
                Next
            Next
            pFeat = pFCursor.NextFeature
        Loop
' Normal completion also falls into this label, so the Err.Number test keeps the message to real
' errors while the cursor is released on both paths.
ErrHandler:
        If Err.Number <> 0 Then
            MsgBox("Floodplain2XML " & vbLf & Err.Description, MsgBoxStyle.OkOnly, m_sTitle)
        End If
        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        pElement = Nothing
        pChildNode = Nothing
        oChildNode = Nothing
        oGrandChildNode = Nothing
        pMainNode = Nothing
        oMainNode = Nothing
        pGrandChildNode = Nothing
        pPart = Nothing
        pFCursor = Nothing
        pFeat = Nothing
        pGeomColl = Nothing
        pSegColl = Nothing
        pPoint = Nothing
        pMAw = Nothing
        pPtColl = Nothing
    End Function

    ''' <summary>
    ''' Creates an element with the given name under pParentNode and returns it; on any error the
    ''' result is Nothing.
    ''' </summary>
    Private Function AddChildNode(ByVal xmldoc As XmlDocument, sChildNodeName As String, _
                            pParentNode As XmlNode) As XmlNode
        Dim pElement As XmlElement
        On Error GoTo ErrHandler
        pElement = xmldoc.CreateElement(sChildNodeName)
        AddChildNode = pParentNode.AppendChild(pElement)
        Exit Function
ErrHandler:
    End Function
    Private Function Interpolate() As Boolean
        Dim bRet As Boolean
        Dim sWaterGridDescrIdx As String
        Dim sVelGridDescrIdx As String
        Dim sIceGridDescrIdx As String
        On Error GoTo ErrHandler
        Interpolate = True
        Exit Function
ErrHandler:
        Interpolate = False
    End Function
    ''' <summary>
    ''' Formats a number left aligned in a width of 15 and rounded to iRounding decimals, so 3.14159
    ''' with iRounding 2 rounds to 3.14. On error it returns an empty string.
    ''' </summary>
    Private Function FormatNumber(dValue As Double, iRounding As Integer) As String
        On Error GoTo ErrHandler
        Dim pNumFormat As INumericFormat = New NumericFormat
        Dim pNumFormat2 As INumberFormat
        With pNumFormat
            .AlignmentOption = esriNumericAlignmentEnum.esriAlignLeft
            .RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals
            .AlignmentWidth = 15
            .RoundingValue = iRounding
            .ShowPlusSign = False
            .UseSeparator = False
            .ZeroPad = False
        End With
        pNumFormat2 = pNumFormat
        FormatNumber = pNumFormat2.ValueToString(dValue)
        Exit Function
ErrHandler:
        FormatNumber = ""
    End Function
    ''' <summary>
    ''' Writes the interpolator's control file: Rasters describes the terrain grid to fill, Files
    ''' names the export and Floodplains.xml, and Transitions names the quantity for sProfile. The
    ''' file is saved to ParametersXML and copied to a per-profile name; any exception returns
    ''' False.
    ''' </summary>
    Private Function WriteParametersXML(ByVal bVelocity As Boolean, _
                                        ByVal RASExportXML As String, _
                                        ByVal FloodXML As String, _
                                        ByVal TransitionsXML As String,
                                        ByVal ParametersXML As String, _
                                        ByVal sProfile As String) As Boolean
        Dim oDOM As XmlDocument
        Dim oNode As XmlNode
        Dim oElement As XmlElement
        Dim oMainNode As XmlNode, fSys As FileInfo
        Dim pFileNode As XmlNode
        Dim sFileName As String
        Dim pTransitionsNode As XmlNode
        Dim pRastersNode As XmlNode
        Dim pProcInstNode As XmlNode
        Dim sProfileID As String
        Dim sParameter As String
        Dim sValuesID As String
        Dim sValue As String
        Dim pChildNode As XmlNode
        Dim dRatio As Double
        Dim dX As Double, dY As Double
        Dim dVelFactor As Double
        Dim dVelocity As Double
        Dim w1 As Double
        Dim w2 As Double
        Dim j As Integer
        Dim i As Integer
        Dim pFeatDS As IFeatureDataset
        Dim pGDBWS As IFeatureWorkspace
        Dim pQFilt As IQueryFilter
        Dim pCursor As ICursor
        Dim pTable As ITable
        Dim pFC As IFeatureClass
        Dim sGeomTable As String
        Dim bRet As Boolean
        Try
            sFileName = System.IO.Path.GetFileName(RASExportXML)

            oDOM = New XmlDocument
            ' The new document has no children yet, so Item(0) is Nothing and InsertBefore with a
            ' Nothing reference appends the declaration as the first node; the Parameters root
            ' then follows it.
            pProcInstNode = oDOM.CreateProcessingInstruction("xml", "version='1.0'")
            pProcInstNode = oDOM.InsertBefore(pProcInstNode, oDOM.ChildNodes.Item(0))
            oElement = oDOM.CreateElement("Parameters")
            oDOM.InsertAfter(oElement, pProcInstNode)
            Dim pParamNode As XmlNode
            pParamNode = oElement

            Dim dLLX As Double
            Dim dLLY As Double

            ' The lower-left corner of the output raster is the terrain extent's minimum X and Y,
            ' so the interpolated grid lines up with the terrain cells.
            If Not m_pTerrainGrid Is Nothing Then
                dLLX = m_pTerrainGrid.Extent.XMin
                dLLY = m_pTerrainGrid.Extent.YMin
            Else
                MsgBox("Failed to get terrain/tile layer", MsgBoxStyle.OkOnly, m_sTitle)
                Exit Function
            End If
            Dim pRT As IRaster
            Dim pRDSExistGrid As IRasterDataset
            Dim pRas2 As IRaster
            Dim pRP2 As IRasterProps
            Dim lXDim2 As Integer
            Dim lYDim2 As Integer
            Dim pDatasetEdit As ITableWrite2
            'open existing grid

            pRDSExistGrid = m_pTerrainGrid
            ' Rows are the raster height and columns its width; a grid of 500 rows and 800 columns
            ' with cell size 10 spans 8000 by 5000 map units from the lower-left corner.
            pRas2 = pRDSExistGrid.CreateDefaultRaster
            pRP2 = pRas2
            lYDim2 = pRP2.Height
            lXDim2 = pRP2.Width

            oNode = oDOM.CreateElement("Rasters")
            pRastersNode = pParamNode.AppendChild(oNode)
            oNode = oDOM.CreateElement("Raster")
            oElement = oNode
            oElement.SetAttribute("Name", sProfile)
            oElement.SetAttribute("LowerLeftX", dLLX)
            oElement.SetAttribute("LowerLeftY", dLLY)
            oElement.SetAttribute("NumberRows", lYDim2)
            oElement.SetAttribute("NumberColumns", lXDim2)
            ' The cell size is taken from the shared configuration, not from pRP2, so it must
            ' match the terrain grid for the extent to work out.
            oElement.SetAttribute("CellSize", GeoRasNetConfig.g_cellSize)
            oElement.SetAttribute("NoDataValue", "-9999")
            pRastersNode.AppendChild(oNode)
            pRastersNode.AppendChild(oNode)
            oNode = oDOM.CreateElement("Files")
            pFileNode = pParamNode.AppendChild(oNode)
            oNode = oDOM.CreateElement("Transitions")
            pTransitionsNode = pParamNode.AppendChild(oNode)
            oNode = oDOM.CreateElement("File")
            oElement = oNode
            oElement.SetAttribute("Type", "RASExports")
            ' Only the file name is written, which is why the surface routines copy the export
            ' into the output folder first.
            oElement.SetAttribute("Name", sFileName)
            pFileNode.AppendChild(oNode)
            oNode = oDOM.CreateElement("File")
            oElement = oNode
            oElement.SetAttribute("Type", "Floodplains")
            oElement.SetAttribute("Name", "Floodplains.xml")
            pFileNode.AppendChild(oNode)

            ' Same workspace fallback as WriteXML: the geodatabase is located through the
            ' XSCutlines feature class when no workspace is set yet.
            If m_pGDBWS Is Nothing Then
                If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                    sFileName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) + GeoRasNetConfig.g_sGDBShortName + "\RasResults\XSCutlines"
                    GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClassFromPath(sFileName)
                    If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                        MsgBox("XSCutLines layer at following path not found :" + vbLf + sFileName, vbOKOnly, "RAS Postprocessing")
                        Exit Function
                    End If
                End If
                pFeatDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
                pGDBWS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
                m_pGDBWS = pGDBWS
            Else
                pGDBWS = m_pGDBWS
            End If

            ' For velocity the Transition names the Velocities data, and its GridAbr vel is the
            ' prefix of the .flt files that the surface routines later look for.
            If bVelocity Then

                oNode = oDOM.CreateElement("Transition")
                oElement = oNode
                oElement.SetAttribute("ProfileID", sProfile)
                oElement.SetAttribute("Parameter", "Velocities")
                oElement.SetAttribute("Values", "VelocityValues")
                oElement.SetAttribute("Value", ccVelocity)
                oElement.SetAttribute("GridAbr", ccVel)
                pTransitionsNode.AppendChild(oNode)
            End If
            ' The ice-thickness variant writes GridAbr ice; both surface routines call with
            ' bVelocity True, so they never take this branch.
            If Not bVelocity Then

                oNode = oDOM.CreateElement("Transition")
                oElement = oNode
                oElement.SetAttribute("ProfileID", sProfile)
                oElement.SetAttribute("Parameter", "IceThicknessData")
                oElement.SetAttribute("Values", "IceThicknessValues")
                oElement.SetAttribute("Value", "IceThickness")
                oElement.SetAttribute("GridAbr", "ice")
                pTransitionsNode.AppendChild(oNode)
            End If

            oDOM.Save(ParametersXML)
            Dim ProfileXMLFile As String
            ' Drops the last four characters, the .xml extension, so Parameters.xml for profile
            ' PF1 is also copied to Parameters_PF1.xml, keeping each profile's settings after the
            ' next profile overwrites the working file.
            ProfileXMLFile = ParametersXML.Substring(0, ParametersXML.Length - 4)
            ProfileXMLFile = ProfileXMLFile & "_" & sProfile & ".xml"
            File.Copy(ParametersXML, ProfileXMLFile, True)
            WriteParametersXML = True
        Catch ex As Exception
            WriteParametersXML = False
        Finally
            oDOM = Nothing
            oElement = Nothing
            oElement = Nothing
            oNode = Nothing
            oMainNode = Nothing

            pFeatDS = Nothing
            pQFilt = Nothing
            pCursor = Nothing
            pTable = Nothing
            pFC = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tiled version of WriteParametersXML: the Rasters node gets one Raster element per tile
    ''' feature, named by tile number and sized from that tile's grid. Files and Transitions are
    ''' written the same way, and the same per-profile copy is made.
    ''' </summary>
    Private Function WriteParametersXML4Tile(ByVal bVelocity As Boolean, _
                                        ByVal RASExportXML As String, _
                                        ByVal FloodXML As String, _
                                        ByVal TransitionsXML As String,
                                        ByVal ParametersXML As String, _
                                        ByVal sProfile As String) As Boolean
        Dim oDOM As XmlDocument
        Dim oNode As XmlNode
        Dim oElement As XmlElement
        Dim oMainNode As XmlNode, fSys As FileInfo
        Dim pFileNode As XmlNode
        Dim sFileName As String
        Dim pTransitionsNode As XmlNode
        Dim pRastersNode As XmlNode
        Dim pProcInstNode As XmlNode
        Dim sProfileID As String
        Dim sParameter As String
        Dim sValuesID As String
        Dim sValue As String
        Dim pChildNode As XmlNode
        Dim dRatio As Double
        Dim dX As Double, dY As Double
        Dim dVelFactor As Double
        Dim dVelocity As Double
        Dim w1 As Double
        Dim w2 As Double
        Dim j As Integer
        Dim i As Integer
        Dim pFeatDS As IFeatureDataset
        Dim pGDBWS As IFeatureWorkspace
        Dim pQFilt As IQueryFilter
        Dim pCursor As ICursor
        Dim pTable As ITable
        Dim pFC As IFeatureClass
        Dim sGeomTable As String
        Dim bRet As Boolean

        Try
            Dim rc As Integer
            Dim record As Integer
            Dim tilePos As Integer
            Dim tileDirPos As Integer
            Dim tileGridPos As Integer
            Dim tileTypePos As Integer
            Dim tileVal As Integer
            Dim dirVal As String
            Dim gridVal As String
            Dim pFeatCur As IFeatureCursor
            Dim pFeat As IFeature
            Dim pGDS As IGeoDataset
            Dim pEnv As IEnvelope
            Dim dirName As String
            Dim dLLX As Double, dLLY As Double
            Dim pRDS2 As IRasterDataset
            Dim pRas2 As IRaster
            Dim pRP2 As IRasterProps
            Dim lXDim2 As Integer
            Dim lYDim2 As Integer

            ' Without a workspace the tile feature class is loaded from g_sTileLayerFullName when
            ' needed, and its feature dataset's workspace becomes m_pGDBWS.
            If m_pGDBWS Is Nothing Then
                If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                    Dim FileName As String
                    FileName = GeoRasNetConfig.g_sTileLayerFullName
                    GeoRasNetConfig.g_pTerrainTileFC = MiscUtil.GetFeatureClassFromPath(FileName)
                    If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                        MsgBox("Tile layer at following path not found :" + vbLf + FileName, vbOKOnly, "RAS Postprocessing")
                        Exit Function
                    End If
                End If
                pFeatDS = GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset()
                pGDBWS = CType(GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset.Workspace, IFeatureWorkspace)
                m_pGDBWS = pGDBWS
            Else
                pGDBWS = m_pGDBWS
            End If

            Dim sImportSDFFileName As String
            sImportSDFFileName = System.IO.Path.GetFileName(RASExportXML)
            oDOM = New XmlDocument
            pProcInstNode = oDOM.CreateProcessingInstruction("xml", "version='1.0'")
            pProcInstNode = oDOM.InsertBefore(pProcInstNode, oDOM.ChildNodes.Item(0))
            oElement = oDOM.CreateElement("Parameters")
            oDOM.InsertAfter(oElement, pProcInstNode)
            Dim pParamNode As XmlNode

            pParamNode = oElement
            oNode = oDOM.CreateElement("Rasters")
            Dim pRasterNode As XmlNode
            pRasterNode = pParamNode.AppendChild(oNode)

            ' Fills, by reference, the positions of the tile number, grid name, directory and tile
            ' type fields of the tile layer.
            MiscUtil.GetFieldIndexes4TileLayer(GeoRasNetConfig.g_pTerrainTileFC, tilePos, tileGridPos, tileDirPos, _
                                      tileTypePos)

            pFeatCur = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)
            rc = 0
            pFeat = pFeatCur.NextFeature
            Do While Not pFeat Is Nothing
                rc = rc + 1
                tileVal = pFeat.Value(tilePos)
                dirVal = pFeat.Value(tileDirPos)
                gridVal = pFeat.Value(tileGridPos)
                dirName = MiscUtil.FixDirectoryName(dirVal) & gridVal
                ' Tile type 1 aborts with the request to convert TINs to grids, and 0 opens the
                ' grid gridVal from folder dirVal. For any other value pRDS2 keeps what the
                ' previous tile opened, or Nothing on the first tile, which then ends at 1328.
                record = pFeat.Value(tileTypePos)
                If record = 1 Then
                    Call MsgBox("Velocity interpolation requires tiled grids." + vbLf + "Convert TINs to grids and try again!", MsgBoxStyle.OkOnly, m_sTitle)
                    WriteParametersXML4Tile = False
                    MiscUtil.ReleaseComObject(pFeatCur)
                    pFeatCur = Nothing
                    Exit Function
                End If

                If record = 0 Then
                    pRDS2 = m_pUtils.OpenRasterDataset(gridVal, dirVal, Nothing)
                End If

                pGDS = pRDS2
                If Not pGDS Is Nothing Then
                    dLLX = pGDS.Extent.XMin
                    dLLY = pGDS.Extent.YMin
                Else
                    MsgBox("Failed to get terrain tile layer at:" + vbLf + dirVal, vbOKOnly, m_sTitle)
                    MiscUtil.ReleaseComObject(pFeatCur)
                    pFeatCur = Nothing
                    Exit Function

                End If
                pRas2 = pRDS2.CreateDefaultRaster
                pRP2 = pRas2
                lYDim2 = pRP2.Height
                lXDim2 = pRP2.Width

                oNode = oDOM.CreateElement("Raster")
                oElement = oNode
                ' The Raster Name is the tile number, for example 7, matching the _7 suffix of the
                ' velPF1_7.flt file that CreateVelSurface4Tile expects for profile PF1.
                oElement.SetAttribute("Name", tileVal)
                oElement.SetAttribute("LowerLeftX", dLLX)
                oElement.SetAttribute("LowerLeftY", dLLY)
                oElement.SetAttribute("NumberRows", lYDim2)
                oElement.SetAttribute("NumberColumns", lXDim2)
                oElement.SetAttribute("CellSize", GeoRasNetConfig.g_cellSize)
                oElement.SetAttribute("NoDataValue", "-9999")
                pRasterNode.AppendChild(oNode)
                pFeat = pFeatCur.NextFeature
            Loop
            ' The cursor is released once the tile list is read, before the rest of the document
            ' is built.
            If Not pFeatCur Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
            oNode = oDOM.CreateElement("Files")
            pFileNode = pParamNode.AppendChild(oNode)
            oNode = oDOM.CreateElement("Transitions")
            pTransitionsNode = pParamNode.AppendChild(oNode)
            oNode = oDOM.CreateElement("File")
            oElement = oNode
            oElement.SetAttribute("Type", "RASExports")
            oElement.SetAttribute("Name", sImportSDFFileName)
            pFileNode.AppendChild(oNode)
            oNode = oDOM.CreateElement("File")
            oElement = oNode
            oElement.SetAttribute("Type", "Floodplains")
            oElement.SetAttribute("Name", "Floodplains.xml")
            pFileNode.AppendChild(oNode)

            If bVelocity Then

                oNode = oDOM.CreateElement("Transition")
                oElement = oNode
                oElement.SetAttribute("ProfileID", sProfile)
                oElement.SetAttribute("Parameter", "Velocities")
                oElement.SetAttribute("Values", "VelocityValues")
                oElement.SetAttribute("Value", ccVelocity)
                oElement.SetAttribute("GridAbr", ccVel)
                pTransitionsNode.AppendChild(oNode)
            End If

            If Not bVelocity Then

                oNode = oDOM.CreateElement("Transition")
                oElement = oNode
                oElement.SetAttribute("ProfileID", sProfile)
                oElement.SetAttribute("Parameter", "IceThicknessData")
                oElement.SetAttribute("Values", "IceThicknessValues")
                oElement.SetAttribute("Value", "IceThickness")
                oElement.SetAttribute("GridAbr", "ice")
                pTransitionsNode.AppendChild(oNode)
            End If

            oDOM.Save(ParametersXML)
            Dim ProfileXMLFile As String
            ' Same naming as the non-tiled writer: Parameters.xml becomes Parameters_<profile>.xml
            ' for the kept copy.
            ProfileXMLFile = ParametersXML.Substring(0, ParametersXML.Length - 4)
            ProfileXMLFile = ProfileXMLFile & "_" & sProfile & ".xml"
            File.Copy(ParametersXML, ProfileXMLFile, True)
            WriteParametersXML4Tile = True
        Catch ex As Exception
            WriteParametersXML4Tile = False
        Finally
            oDOM = Nothing
            oElement = Nothing
            oElement = Nothing
            oNode = Nothing
            oMainNode = Nothing

            pFeatDS = Nothing
            pQFilt = Nothing
            pCursor = Nothing
            pTable = Nothing
            pFC = Nothing
        End Try
    End Function

    Private Sub CreateVelIceGDB(sTransXML As String, sTransXSLT As String, sGenericXML As String)

    End Sub
    ''' <summary>
    ''' Reopens ProfileDefinition, replacing the cached table in the shared configuration, and
    ''' returns a Collection of the Profile values for the rows matching whereClause. A missing
    ''' table or field, or any error, gives Nothing after a message.
    ''' </summary>
    Private Function GetProfileCollection(ByVal pGDBWS As IFeatureWorkspace, whereClause As String) As Collection
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim i As Integer
        Dim sProfileName As String

        On Error GoTo ErrHandler
        GeoRasNetConfig.g_pProfileTable = pGDBWS.OpenTable("ProfileDefinition")
        If GeoRasNetConfig.g_pProfileTable Is Nothing Then
            MsgBox("ProfileDefinition table not found in the geodatabase", MsgBoxStyle.OkOnly, "RAS Postprocessing")
            Exit Function
        End If
        Dim ProfID As Integer

        ProfID = GeoRasNetConfig.g_pProfileTable.FindField(ccAliasField)
        If ProfID < 0 Then
            MsgBox("Failed to find Description field in ProfileDefinition table", MsgBoxStyle.OkOnly, ccVelocity)
            Exit Function
        End If
        Dim Profile As Integer
        Profile = GeoRasNetConfig.g_pProfileTable.FindField(ccProfile)
        If Profile < 0 Then
            MsgBox("Failed to find Profile field in ProfileDefinition table", MsgBoxStyle.OkOnly, ccVelocity)
            Exit Function
        End If
        Dim CrossSectionLayerName As String
        Dim pQFilt2 As IQueryFilter
        Dim slayername As String
        Dim pFCollection As Collection

        pQFilt2 = New QueryFilter
        pQFilt2.WhereClause = whereClause
        pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQFilt2, False)
        pFCollection = New Collection
        pRow = pCursor.NextRow
        Do While Not pRow Is Nothing
            CrossSectionLayerName = pRow.Value(ProfID)
            slayername = pRow.Value(Profile)
            ' Only the Profile value is collected; the Description value read on the line before
            ' is not kept.
            pFCollection.Add(slayername)
            pRow = pCursor.NextRow
        Loop
        GetProfileCollection = pFCollection
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        pRow = Nothing
        pQFilt2 = Nothing
        Exit Function
ErrHandler:
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        GetProfileCollection = Nothing
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "TelnoVik")
    End Function
    ''' <summary>
    ''' Returns the Description value of the first ProfileDefinition row whose Profile equals
    ''' sProfileName, or an empty string when there is no match or an error occurs. It reads the
    ''' table cached by GetProfileCollection, so that routine must have run first.
    ''' </summary>
    Private Function GetWaterGRIDAlias(sProfileName As String) As String
        Dim pQFilt As IQueryFilter
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim ProfId As Integer
        On Error GoTo ErrHandler
        ProfId = GeoRasNetConfig.g_pProfileTable.FindField(ccAliasField)
        If ProfId < 0 Then
            Return ""
        End If

        pQFilt = New QueryFilter
        ' Single quotes are doubled for the SQL literal, so a profile named PF'1 becomes the
        ' clause Profile = 'PF''1'.
        pQFilt.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"
        If Not GeoRasNetConfig.g_pProfileTable Is Nothing Then
            pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQFilt, False)
            pRow = pCursor.NextRow
            If Not pRow Is Nothing Then
                GetWaterGRIDAlias = pRow.Value(ProfId)
            Else
                GetWaterGRIDAlias = ""
            End If

        End If
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        Exit Function
ErrHandler:
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        GetWaterGRIDAlias = ""
    End Function

    ''' <summary>
    ''' Runs XSTransitionEXE.exe from the folder of this assembly with the quoted parameters path as
    ''' its only argument. It returns False with m_Error set when the program is missing, and also
    ''' when Shell raises an error.
    ''' </summary>
    Private Function InterpolateData(sParamsXML As String) As Boolean
        Dim iRet As Integer

        On Error GoTo ErrHandler
        Dim sInterpolator As String = MiscUtil.FixDirectoryName(System.IO.Path.GetDirectoryName _
                                       (System.Reflection.Assembly.GetExecutingAssembly.Location)) & "XSTransitionEXE.exe"
        If File.Exists(sInterpolator) = True Then
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Interpolator program is located at: " + sInterpolator)
        Else
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find Interpolator program at: " + sInterpolator)
            m_Error = "Failed to find Interpolator program at: " + sInterpolator
            Return False
        End If

        ' The program path is quoted and followed by a space and the already quoted parameters
        ' path, so paths with spaces stay as single arguments.
        sInterpolator = """" & sInterpolator & """ " & sParamsXML
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters file being used is located at: " & sParamsXML)
        ' Shell with Wait set to True and a timeout of -1 blocks until the interpolator exits. Its
        ' return value is only a process ID, so success here means the process ran and finished.
        ' Whether it produced output is judged afterwards by checking for the expected .flt files.
        ' The command line goes to the system as it is: its paths take the platform's separator.
        iRet = Shell(sInterpolator.Replace("\", IO.Path.DirectorySeparatorChar), AppWinStyle.NormalFocus, True, INFINITE)
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Interpolation completed...")
        InterpolateData = True
        Exit Function
ErrHandler:
        InterpolateData = False
    End Function

    ''' <summary>
    ''' Stores the dialog's hashtable itself, not a copy; the surface routines enumerate it after
    ''' ShowDialog returns.
    ''' </summary>
    Private Sub m_pFrmProfileSelect_SelectedProfiles(ByRef pDict As Hashtable) Handles m_pFrmProfileSelect.SelectedProfiles
        m_pSelectedProfiles = pDict
        m_bDlgOK = True
    End Sub
    ''' <summary>
    ''' Loads the export and checks for at least one Velocities node under
    ''' RAS2GIS/CrossSections/CrossSection; a load or parse failure puts the exception message into
    ''' m_Error and returns False.
    ''' </summary>
    Private Function IsVelocityDataInXML(RasXMLFile As String) As Boolean
        Dim xMLDoc As XmlDocument
        Try
            xMLDoc = New XmlDocument
            xMLDoc.Load(RasXMLFile)
            Dim XMLXpath As String = "/RAS2GIS/CrossSections/CrossSection/Velocities"
            Dim pNodes As XmlNodeList = xMLDoc.SelectNodes(XMLXpath)
            ' Zero matches, whether from a different root element or no velocity data, sets the
            ' message OnClick shows before stopping.
            If pNodes.Count = 0 Then
                m_Error = "No velocity data found in XML, exiting!"
                Return False
            End If
            Return True

        Catch ex As Exception
            m_Error = ex.Message
            Return False
        End Try
    End Function
End Class
