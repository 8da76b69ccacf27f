' Adds an ArcMap command that delineates floodplains for chosen water-surface profiles, using
' Spatial Analyst and 3D Analyst. OnCreate stores the host application and loads the shared XML
' configuration. OnClick checks the analysis setup, the terrain and both licenses, opens a log
' file named after the current time, and then hands control to FloodDelineationNoAPFrameWk. That
' routine opens the geodatabase inputs once per session and lets the user pick profiles. It builds
' a floodplain for each profile on the single-terrain or tiled-terrain path, marks each finished
' profile in the ProfileDefinition table and applies a stretch renderer. The steps share state
' through the GeoRasNetConfig settings and through the fields that hold the map, the message form
' and the log stream.
Option Explicit On

Imports System.Collections
Imports System.IO
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.GeoAnalyst
<ComClass(clsMFloodGRIDIntersection.ClassId, clsMFloodGRIDIntersection.InterfaceId, clsMFloodGRIDIntersection.EventsId)> _
Partial Public Class clsMFloodGRIDIntersection
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration to add the class to the ArcMap commands component category,
    ''' so ArcMap can list the command.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Reverses Reg when the assembly is unregistered, removing the class from the ArcMap commands
    ''' category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Constants"
    ''' <summary>
    ''' COM identities passed to the ComClass attribute on the class; changing any of them registers
    ''' a different COM component.
    ''' </summary>
    Public Const ClassId As String = "ED67C0C3-C9E9-4FD7-9F76-DA833781D8DB"
    Public Const InterfaceId As String = "052F5A1A-5408-476B-B1FD-39756E5E5C3F"
    Public Const EventsId As String = "AA3651EA-59B1-44C4-8E7C-AEA9EC67367D"
#End Region
#Region "Class Member Variables"
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pBitmap As Image
    ''' <summary>
    ''' Profile-picking dialog, built anew on each click and disposed in OnClick's Finally block;
    ''' WithEvents lets this class handle the events it raises.
    ''' </summary>
    Private WithEvents m_pFrmProfileSelect As frmProfileSelect
    ''' <summary>
    ''' Its keys are read as profile names and processed in enumeration order, which for a Hashtable
    ''' need not match the order of selection.
    ''' </summary>
    Private m_pSelectedProfiles As Hashtable
    Private m_bDlgOK As Boolean 'Did user press OK button on the dialog
    Private m_sHelpTopic As String

    Private m_bWaterTinGenerated As Boolean
    Private Const ccAlias As String = "Description"
    Private m_errMsg As String
    Private m_sTitle As String = "Floodplain Delineation"
    Private m_pDEMRasDS As IRasterDataset
    Private Const sTILEHYDROID As String = "HydroID"
    Private Const sTileName As String = "TileName"
    Private Const sTileDir As String = "TileDirectory"
    Private Const sTERRAINTYPE As String = "TerrainType"
    Private Const sGRIDPREFIX As String = "GRD"
    Private Const sWSTilePREFIX As String = "w"

    Private m_sProfileName As String
    Private m_sDir As String ' water surface tile directory 2 
    Private Const c_sModuleFileName As String = "\\devbox.example\Programs\TelnoVik\Src\ArcMap\GeoRASTools\clsMFloodDelineation.cls"
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pUtils As ApUtilsGen
    Private Const ccProfile As String = "Profile"
    Private Const ccProfileValue As String = "Delete"
    Private Const ccMask As String = "Mask"
    Private Const ccFilename As String = "Floods"
    ''' <summary>
    ''' True only when the log file was really created; every log write is guarded by it, so a
    ''' failed log creation does not stop the run.
    ''' </summary>
    Private bLogFileExists As Boolean
    Private m_pMaskFC As IFeatureClass
    Private m_pAnalEnv As IRasterAnalysisEnvironment
    Private m_pBP As IFeatureClass
    Private m_pSA As IFeatureClass

    Private m_pTerrainGDS As IGeoDataset
    ''' <summary>
    ''' Reset to an empty collection at the start of each delineation run.
    ''' </summary>
    Private m_pFloodLayerNames As Collection
    Private m_bGeneralize As Boolean
    Private m_bDrawLayers As Boolean
    Private m_bAddLayers As Boolean
    Private pSbar As IStatusBar
    ''' <summary>
    ''' Log stream opened in OnClick and closed in that method's Finally block, whatever path leaves
    ''' the method.
    ''' </summary>
    Private TStream As StreamWriter
    Private fSys As FileInfo
    ' add support for tiled RAS-terrain data
    Private m_sWSGridName As String
    Private m_sWSGridFullname As String
    Private m_sWSGridDir As String
    Private m_sRasterCatalogName As String
    Private m_pRasterCatalog As IRasterCatalog
    Private m_RWS As IRasterWorkspace
    Private m_pRWSEx As IRasterWorkspaceEx
    Private m_sWSGridNameHT As Hashtable
    Private m_sWSGridDirHT As Hashtable
    Private m_sWSGridFullnameHT As Hashtable
    Private m_pFeatureWorkspace As IFeatureWorkspace
    ''' <summary>
    ''' Message window whose grid receives progress lines; created on each click and shown only
    ''' after the user accepts the profile dialog.
    ''' </summary>
    Private frmMsg As frmMessageBox
#End Region
#Region "Class Constructor"
    ''' <summary>
    ''' Sets the texts ArcMap shows for the command; the category groups it with the other GeoRasNet
    ''' commands.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Floodplain Delineation Using Rasters"
            m_category = "GeoRasNet"
            m_message = "Floodplain Delineation Using Rasters"
            m_toolTip = "Floodplain Delineation Using Rasters"
            m_name = "Floodplain Delineation Using Rasters"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Runs once when ArcMap creates the command; the application, the document and the
    ''' configuration are captured only when the hook is an IMxApplication, so m_pApp stays Nothing
    ''' under any other host.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
                m_pApp = CType(hook, IApplication)

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally


        End Try
    End Sub

    ''' <summary>
    ''' Entry point when the user clicks the command; each early Exit Sub still passes through the
    ''' Finally block, which disposes the profile dialog and closes the log.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.g_velIceProfiles = False 'set this to false temporarily for now for toolbox
            ' The configuration is initialized again on each click instead of relying on what
            ' OnCreate left behind.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pUtils = New ApUtilsGen
            Dim startTime As Date = System.DateTime.Now

            ' An empty analysis name stops the tool before any log file or form is created.
            If Len(GeoRasNetConfig.g_sAnalysisName) = 0 Then
                MsgBox("Please setup analysis for post-processing first!", MsgBoxStyle.OkOnly, "RAS Postprocessing")
                Exit Sub
            End If

            ' The terrain counts as present if either a TIN path is set or a terrain tile feature
            ' class is loaded; the tool stops only when both are missing.
            If Trim(GeoRasNetConfig.g_sTINFullName) = "" And GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                MsgBox("This tool can not work without the terrain." & ControlChars.Lf & "If needed, use the ArcGIS interface to delineate floodplains.", MsgBoxStyle.OkOnly, "Floodplain Delineation")
                Exit Sub
            End If

            Dim sLogfileName As String
            ' Slashes and colons in the current date-time text become hyphens, because Windows
            ' forbids both in file names; the log is placed in the configured output directory.
            sLogfileName = CStr(Now)
            sLogfileName = Replace(sLogfileName, "/", "-")
            sLogfileName = Replace(sLogfileName, ":", "-")
            sLogfileName = "Floods " & sLogfileName & ".log"
            sLogfileName = IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sLogfileName)
            TStream = MiscUtil.CreateLogFile(sLogfileName)
            ' Logging is optional: if the file was not created, the run goes on without writing to
            ' it.
            If File.Exists(sLogfileName) Then
                bLogFileExists = True
            Else
                bLogFileExists = False
            End If
            frmMsg = New frmMessageBox
            frmMsg.Text = "Floodplain Delineation Using Grids"
            ' The focus map is read again on each click, so the data frame active at click time
            ' receives the results.
            If Not m_pApp Is Nothing Then
                m_pMXDoc = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                m_pMap = m_pMXDoc.FocusMap
            End If
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain delineation started...")
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Reference to ArcMap document and focus map obtained.")
            End If
            ' A fresh profile dialog gets the application and a caption; its help file and help
            ' topic are set a few lines below.
            m_pFrmProfileSelect = New frmProfileSelect
            m_pFrmProfileSelect.MyApp = m_pApp
            m_pFrmProfileSelect.FormCaption = "Floodplain Delineation"
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Configuration XML obtained.")
            End If
            ' The help topic comes from the FloodDelineation function entry in the program
            ' configuration; an empty value falls back to the command caption.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "FloodDelineation", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApCh_GnKyFunction_GnKyHelpTopic), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            m_pFrmProfileSelect.FormHelpFilename = GeoRasNetConfig.g_sHelpFileName
            m_pFrmProfileSelect.FormHelpTopic = m_sHelpTopic

            ' check out spatial analyst license
            Dim pExtConfig As IExtensionConfig
            ' Spatial Analyst is checked first: a disabled extension is switched on and its state
            ' is read again, and only esriESUnavailable or a missing extension ends the run.
            pExtConfig = m_pApp.FindExtensionByName("Spatial Analyst")
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = esriExtensionState.esriESDisabled Then
                    pExtConfig.State = esriExtensionState.esriESEnabled
                End If
                If pExtConfig.State = esriExtensionState.esriESUnavailable Then
                    MsgBox("Spatial Analyst license not available." & ControlChars.Lf & _
                           "Process terminated.", MsgBoxStyle.Critical, _
                           "Floodplain Delineation Using GRID")
                    If bLogFileExists Then
                        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Spatial Analyst license not available. Process terminated.")

                    End If
                    Exit Sub
                End If
            Else
                MsgBox("Problems encountered activating Spatial Analyst license.", MsgBoxStyle.Critical, "Floodplain Delineation Using GRID")
                Exit Sub
            End If
            ' 3D Analyst  
            pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            ' 3D Analyst gets the same check and must also be usable before delineation starts.
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = esriExtensionState.esriESDisabled Then
                    pExtConfig.State = esriExtensionState.esriESEnabled
                End If
                If pExtConfig.State = esriExtensionState.esriESUnavailable Then
                    MsgBox("3D Analyst license not available." & ControlChars.Lf & _
                           "Process terminated.", MsgBoxStyle.Critical, _
                           "Floodplain Delineation Using GRID")
                    If bLogFileExists Then
                        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "3D Analyst license not available. Process terminated.")

                    End If
                    Exit Sub
                End If
            Else
                MsgBox("Problems encountered activating 3D Analyst license.", MsgBoxStyle.Critical, "Floodplain Delineation Using GRID")
                Exit Sub
            End If
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Spatial Analyst and 3D Analyst licenses validated.")
            End If
            Dim bSuccess As Boolean
            ' FloodDelineationNoAPFrameWk returns False both on failure and when the user cancels
            ' the dialog, so UserOK decides whether any result message is shown at all.
            bSuccess = FloodDelineationNoAPFrameWk()
            If m_pFrmProfileSelect.UserOK Then
                If bSuccess Then
                    MsgBox("Floodplain mapping completed successfully!", MsgBoxStyle.OkOnly, "TelnoVik")
                Else
                    MsgBox("Failed to complete floodplain mapping!", MsgBoxStyle.OkOnly, "TelnoVik")
                End If
            End If

            Dim endTime As Date = System.DateTime.Now
            Dim iHr As Integer
            Dim iMin As Integer
            Dim iSec As Integer
            ' The elapsed time is split into hours, minutes and seconds; it is logged even when
            ' the user cancelled.
            MiscUtil.GetHrMinSec(startTime, endTime, iHr, iMin, iSec)
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Total execution time for all profiles: " & iHr & " hr " & iMin & " min " & iSec & " s")
            End If
        Catch ex As Exception
            ' Any unexpected error ends with a generic message box; the exception details are not
            ' written to the log here.
            MsgBox("Floodplain delineation failed!", MsgBoxStyle.OkOnly, m_sTitle)
        Finally
            ' Clean-up runs on every exit path, including the early Exit Sub branches for a
            ' missing setup, missing terrain or missing licenses.
            If Not (m_pFrmProfileSelect Is Nothing) Then
                m_pFrmProfileSelect.Dispose()
                m_pFrmProfileSelect = Nothing
            End If
            If Not TStream Is Nothing Then
                TStream.Close()
                TStream.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' ArcMap queries this to decide whether the button is active. It looks up 3D Analyst and
    ''' switches it on if it is not already enabled, then reports the command as available. Spatial
    ''' Analyst is consulted only when 3D Analyst cannot be found, and in that case a message box
    ''' appears first.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' m_enabled is the base-class field; the value this getter returns is set by the
            ' assignments to Enabled below.
            m_enabled = False
            Dim pExtConfig As IExtensionConfig
            'Turn on 3D analyst first
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    Enabled = True
                Else
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    Enabled = True
                End If
            Else
                MsgBox("Problems encountered activating 3D Analyst license.", MsgBoxStyle.Critical, "Floodplain Delineation Using GRID")
                pExtConfig = m_pApp.FindExtensionByName("Spatial Analyst")
                If Not pExtConfig Is Nothing Then
                    If pExtConfig.State = esriExtensionState.esriESEnabled Then
                        Enabled = True
                    ElseIf pExtConfig.State = esriExtensionState.esriESDisabled Then
                        pExtConfig.State = esriExtensionState.esriESEnabled
                        Enabled = True
                    ElseIf pExtConfig.State = esriExtensionState.esriESUnavailable Then
                        MsgBox("Spatial Analyst license not available." & ControlChars.Lf & _
                                "Process terminated.", MsgBoxStyle.Critical, _
                                "Floodplain Delineation Using GRID")
                        Enabled = False
                    End If
                Else
                    MsgBox("Problems encountered activating Spatial Analyst license.", MsgBoxStyle.Critical, "Floodplain Delineation Using GRID")
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Core workflow: opens the RAS geodatabase inputs on first use, asks for profiles, builds one
    ''' floodplain for each selected profile and styles the results. It returns True only when every
    ''' profile succeeded and the renderer step ran; processing stops at the first failing profile.
    ''' </summary>
    Private Function FloodDelineationNoAPFrameWk() As Boolean
        Dim pMxCursor As IMouseCursor = Nothing
        Try
            Dim sMsg As String = "Starting floodplain delineation ..."
            MiscUtil.AddMessage(sMsg, "Information", frmMsg.GxDEMsgsDGV)
            ' The mouse cursor is changed only when debugging is off; the Finally block restores
            ' it with SetCursor(0) on every exit.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                pMxCursor = New ESRI.ArcGIS.Framework.MouseCursorClass
                pMxCursor.SetCursor(2)
            End If

            m_pFloodLayerNames = New Collection

            ' Without a geodatabase name none of the inputs can be opened, so the run stops here.
            If Len(GeoRasNetConfig.g_sGDBShortName) = 0 Then
                MsgBox("Please run RAS post setup first!", MsgBoxStyle.Critical)
                Return False
            End If
            sMsg = "Verify if the RAS export file has already been read"
            MiscUtil.AddMessage(sMsg, "Information", frmMsg.GxDEMsgsDGV)
            ' The geodatabase inputs are opened once per session; g_bImported is set at the end of
            ' this block, so later runs reuse the feature classes cached in the shared
            ' configuration.
            If GeoRasNetConfig.g_bImported = False Then
                Dim pGeodatabase As IFeatureWorkspace = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, False, GeoRasNetConfig.g_sOutDirFullName)
                If pGeodatabase Is Nothing Then
                    MsgBox("Failed to get workspace for geodatabase " & GeoRasNetConfig.g_sGDBShortName & " at location:" & ControlChars.Lf & _
                    GeoRasNetConfig.g_sOutDirFullName & ControlChars.Lf & _
                    "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                    sMsg = "Failed to get workspace for geodatabase " & GeoRasNetConfig.g_sGDBShortName & " at location:" & _
                    GeoRasNetConfig.g_sOutDirFullName
                    MiscUtil.AddMessage(sMsg, "Information", frmMsg.GxDEMsgsDGV)
                    Return False
                End If
                m_pFeatureWorkspace = pGeodatabase
                ' XSCutlines and BoundingPolygons must both exist; if either is missing the run
                ' ends with a message box and a line in the message grid.
                GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClass(pGeodatabase, "XSCutlines")
                If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                    MsgBox("Failed to find XS Cut lines layer in geodatabase " & GeoRasNetConfig.g_sGDBShortName & " at location:" & ControlChars.Lf & _
                    GeoRasNetConfig.g_sOutDirFullName & ControlChars.Lf & _
                    "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                    sMsg = "Failed to find XS Cut lines layer in geodatabase " & GeoRasNetConfig.g_sGDBShortName & " at location:" & _
                    GeoRasNetConfig.g_sOutDirFullName
                    MiscUtil.AddMessage(sMsg, "Information", frmMsg.GxDEMsgsDGV)
                    Return False
                End If
                GeoRasNetConfig.g_pBoundaryFC = MiscUtil.GetFeatureClass(pGeodatabase, "BoundingPolygons")
                If GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
                    MsgBox("Failed to find bounding polygon layer in geodatabase " & GeoRasNetConfig.g_sGDBShortName & " at location:" & ControlChars.Lf & _
                    GeoRasNetConfig.g_sOutDirFullName & ControlChars.Lf & _
                    "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                    sMsg = "Failed to find bounding polygon layer in geodatabase " & GeoRasNetConfig.g_sGDBShortName & " at location:" & _
                    GeoRasNetConfig.g_sOutDirFullName
                    MiscUtil.AddMessage(sMsg, "Information", frmMsg.GxDEMsgsDGV)
                    Return False
                End If
                ' A working copy of the bounding polygons named HOLDER is made inside the
                ' RasResults feature dataset only when it is not already there, so repeated
                ' imports do not duplicate it.
                Dim FDomain As IFeatureDataset = m_pUtils.GetDatasetByName(ApGxDatasetWorkType.esriGxFeatureDatasets, "", "", "RasResults", esriDatasetType.esriDTFeatureDataset, pGeodatabase)
                If Not MiscUtil.IsFeatureClassInDataset("HOLDER", FDomain) Then
                    GeoRasNetConfig.g_pWorkBoundaryFC = m_pUtils.CopyFeatureClass2Dataset(FDomain, GeoRasNetConfig.g_pBoundaryFC, "HOLDER", Nothing)
                End If
                FDomain = Nothing
                pGeodatabase = Nothing
                GeoRasNetConfig.g_bImported = True
            End If
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "XS cutline and bounding polygon feature classes obtained.")
            End If

            ' Because this flag is set to True just before the test below, the filter selects rows
            ' with Processed >= 1.
            GeoRasNetConfig.g_bProfileProcessed = True
            m_bDlgOK = False
            ' The profile table is opened on first need from the workspace that holds the
            ' cross-section feature class, and then cached in the shared configuration.
            Dim pFWks As IFeatureWorkspace = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            If GeoRasNetConfig.g_pProfileTable Is Nothing Then
                GeoRasNetConfig.g_pProfileTable = pFWks.OpenTable("ProfileDefinition")
            End If
            If GeoRasNetConfig.g_pProfileTable Is Nothing Then
                MsgBox("Failed to find Profile table", MsgBoxStyle.OkOnly, m_sTitle)
                Return False
            Else
                Dim pQFilter As IQueryFilter = New QueryFilterClass
                If GeoRasNetConfig.g_bProfileProcessed Then
                    pQFilter.WhereClause = "Processed >= 1"
                Else
                    pQFilter.WhereClause = "Processed = 0"
                End If
                ' If no row matches the filter, the user is told there is nothing to process and
                ' the dialog is never shown.
                If GeoRasNetConfig.g_pProfileTable.RowCount(pQFilter) = 0 Then
                    MsgBox("No profile available for processing", MsgBoxStyle.Information, m_sTitle)
                    Return False
                End If
                ' Modal dialog; on cancel, Exit Function returns the Boolean default False and
                ' drops the message form reference.
                m_pFrmProfileSelect.ShowDialog()
                If Not m_pFrmProfileSelect.UserOK Then
                    frmMsg = Nothing
                    Exit Function
                Else
                    frmMsg.Show()
                End If
                ' The dialog's choices are copied into fields, because OnClick disposes the dialog
                ' afterwards.
                m_bGeneralize = m_pFrmProfileSelect.Generalize
                m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked
                m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked
                GeoRasNetConfig.g_bIsTiledAndTin = False
                Dim iterator As IDictionaryEnumerator
                Dim bResult As Boolean
                ' Each selected profile is processed in turn: tiled terrain takes the
                ' multiple-terrain path, and otherwise the single terrain is used.
                iterator = m_pSelectedProfiles.GetEnumerator

                If m_bDlgOK Then
                    Dim stProfileName As String
                    Do While iterator.MoveNext
                        stProfileName = CStr(iterator.Key)
                        If GeoRasNetConfig.g_bIsTiled = False Then
                            bResult = CreateFloodplain4SingleTerrain(stProfileName)
                        Else
                            bResult = CreateFloodplain4MultipleTerrain(stProfileName)

                        End If
                        ' A successful profile is marked as processed in the table; the first
                        ' failure returns False at once, leaving later profiles unprocessed and no
                        ' renderer applied.
                        If bResult Then
                            If Not GeoRasNetConfig.g_pProfileTable Is Nothing Then
                                AssignProcessedFlag(GeoRasNetConfig.g_pProfileTable, stProfileName)
                            End If
                        Else
                            Return False
                        End If
                    Loop
                End If

                ' The stretch renderer goes to the individual flood rasters for a single terrain
                ' and to the flood raster catalog for tiled terrain.
                If bResult Then
                    Dim iHk As Integer = 5
                    If GeoRasNetConfig.g_bIsTiled = False Then
                        MiscUtil.ApplyStretchRenderer(m_pMap, m_pMXDoc)
                    Else
                        MiscUtil.ApplyStretchRenderer2FloodRasterCatalog(m_pMap, m_pMXDoc)
                    End If
                Else
                    Return False
                End If

                ' The cursor is restored here, and setting the variable to Nothing keeps the
                ' Finally block from restoring it a second time.
                If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                    pMxCursor.SetCursor(0)
                    pMxCursor = Nothing
                End If
                Return bResult
            End If
        Catch ex As Exception
            ' Exceptions show their full text, including the stack trace, and the run reports
            ' failure.
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
            Return False
        Finally
            If Not (pMxCursor Is Nothing) Then
                pMxCursor.SetCursor(0)
                pMxCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Marks a profile as done by writing 2 into the Processed field of the row whose Description
    ''' matches. Returns False when the table is Nothing, no row matches or an error occurs, and
    ''' True otherwise, even if the Processed field is absent.
    ''' </summary>
    Private Function AssignProcessedFlag(ByVal profileTable As ITable, ByVal profileDescription As String) As Boolean
        Dim pCurs As ICursor = Nothing
        Try
            If profileTable Is Nothing Then
                Return False
            End If
            Dim pQF As IQueryFilter = New QueryFilterClass
            ' Single quotes are doubled for SQL, so a description Q'100 becomes the clause
            ' Description = 'Q''100'.
            pQF.WhereClause = "Description = '" & Replace(profileDescription, "'", "''") & "'"
            If profileTable.RowCount(pQF) = 0 Then
                Return False
            Else
                pCurs = profileTable.Search(pQF, False)
                Dim pRow As IRow
                ' Only the first matching row is updated; any later rows with the same description
                ' keep their value.
                pRow = pCurs.NextRow
                Dim fieldProcessed As Integer
                fieldProcessed = profileTable.Fields.FindField("Processed")
                ' FindField returns -1 when the field is missing; this test also skips a field
                ' found at index 0.
                If fieldProcessed > 0 Then
                    pRow.Value(fieldProcessed) = 2
                    pRow.Store()
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' The search cursor is released explicitly, so the COM object does not hold the table
            ' until garbage collection.
            If Not pCurs Is Nothing Then
                MiscUtil.ReleaseComObject(pCurs)
                pCurs = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Converts a TIN to a raster with the given cell size through tinUtil, then removes the map
    ''' layer with the grid's name, so the intermediate raster is not left in the map. Errors show a
    ''' message and yield Nothing.
    ''' </summary>
    Private Function ConvertTINtoGrid(ByVal sTINName As String, ByVal sGridDir As String, _
                                      ByVal sGridName As String, _
                                      ByVal iGridSize As Double, Optional ByVal bPersistent As Boolean = False) As IRasterDataset
        Try
            ConvertTINtoGrid = tinUtil.ConvertTINtoGrid1(m_pApp, sTINName, sGridDir, sGridName, iGridSize, bPersistent, "", Nothing, Nothing)
            'remove grid layer from map
            Dim pRasterLayerTmp As ILayer
            ' The lookup uses the focus map captured in OnClick and matches on the grid name only.
            pRasterLayerTmp = m_pUtils.GetpLayerByName(m_pMap, sGridName, False)
            If Not pRasterLayerTmp Is Nothing Then
                m_pMap.DeleteLayer(pRasterLayerTmp)
                pRasterLayerTmp = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a TIN from its path through ITinAdvanced.Init and returns it as ITin; any failure,
    ''' such as a missing path, returns Nothing instead of throwing.
    ''' </summary>
    Private Function GetTINFromName(ByVal sName As String) As ITin
        Try
            Dim tinAdvanced As ITinAdvanced = New TinClass
            tinAdvanced.Init(sName)
            Return tinAdvanced
        Catch ex As Exception
            Return Nothing
        End Try
    End Function



End Class
