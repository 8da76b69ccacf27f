' Builds elevation points for storage area polygons as an ArcMap command. For each polygon it
' writes one point per vertex of its boundary draped onto a terrain surface, and then points for
' the terrain's interior nodes or cells inside the polygon. OnClick confirms with the user,
' requires a saved document, closes any open edit session and calls TINPointExtractionWp. That
' wrapper resolves the input layers and fields through the framework and hands them to
' TINPointExtractionWk for a single TIN or grid, or to TINPointExtractionWk4TerrainTiles for tiled
' terrain. Init refreshes the shared fields for the application, document and editor, and a worker
' that fails leaves its error text in m_err for the wrapper to show.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.GeoProcessing
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Output

Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.Utils
Imports System.IO

''' <summary>
''' COM-visible so ArcMap can create the command; the three constants below are handed to ComClass
''' as its class, interface and events identities, so changing any of them makes it register as a
''' different component.
''' </summary>
<ComClass(clsMGeomSATINPts.ClassId, clsMGeomSATINPts.InterfaceId, clsMGeomSATINPts.EventsId)> _
Public Class clsMGeomSATINPts
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "5E94BDC1-EB75-40A5-B575-6E0FC0EDF5BE"
    Public Const InterfaceId As String = "46514117-E54C-46A6-A4F6-EAEB6B99B2D1"
    Public Const EventsId As String = "5FAA7FF4-C142-4F82-B105-87DF53E04A8C"

    ''' <summary>
    ''' Host application, set in OnCreate only when the hook is ArcMap, and again by Init; OnClick,
    ''' Enabled and the workers all read it, so they fail into their error handlers if it was never
    ''' set.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Current ArcMap document, reread in OnClick and Init so each run uses the document open at
    ''' that moment.
    ''' </summary>
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from the framework; OnClick closes any session already open on it, and the
    ''' workers then open and close their own session on it around all point writes.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' Help topic passed to the layer selection step; read from configuration in OnClick and
    ''' replaced by the caption when the configured value is empty.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Error text left by a worker routine on failure; TINPointExtractionWp shows it when a worker
    ''' returns anything other than 0 or 20000 in interactive mode.
    ''' </summary>
    Private m_err As String

    ''' <summary>
    ''' Runs during COM registration of the assembly and adds the class to the ArcMap command
    ''' category, so ArcMap can list and create it.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Counterpart of Reg, run on COM unregistration to remove the class from the ArcMap command
    ''' category.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Fills the caption, category, tooltip, name and help reference that ArcMap shows for the
    ''' command; an exception while reading the help file name is reported in a message box instead
    ''' of failing construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Terrain Point Extraction"
            m_category = "GeoRasNet"
            m_message = "Terrain Point Extraction"
            m_toolTip = "Terrain Point Extraction"
            m_name = "Terrain Point Extraction"
            m_helpID = 61
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch e As Exception
            MsgBox("ApCommand construction failure: " & e.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the hook only when it is an ArcMap application, then reads its document and loads the
    ''' TelnoVik.xml configuration; under any other host m_pApp stays Nothing, and any failure is
    ''' reported through ShowMsg.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_pMXDoc = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the extraction interactively; every exception lands in one message, and Finally clears
    ''' temporary rasters whether the run finished or not.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            Dim bSaved As Boolean
            Dim iAnswer As MsgBoxResult
            ' The user has to confirm first; answering No leaves before the document, editor or
            ' any data is touched.
            iAnswer = MsgBox("This is not required for PELBEVO.  Would you like to extract the Elevations with" & vbLf & "the storage area anyway? (This is time consuming!)", MsgBoxStyle.YesNo, "Warning")
            If iAnswer = MsgBoxResult.No Then Exit Sub
            m_pMXDoc = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            ' Stops unless the ArcMap document is saved, with the prompt text passed to the
            ' framework check.
            bSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If Not bSaved Then Exit Sub
            m_pEditor = ApConfigWork.Editor
            ' The configuration is loaded again only if the XML flag says it is not yet loaded.
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' Without the framework's program manager none of the later steps can run, so the
            ' click ends here quietly.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' Help topic from the StorageAreasTerrainPointExtraction entry of the configuration
            ' node, with a resource string as its default.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "StorageAreasTerrainPointExtraction", ApConfigWork.pApProgMgr.GetResString(102), "", "")
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))
            ' An open edit session is closed here, saved or discarded as the user chooses, because
            ' the worker starts its own session on the storage area workspace and ends it with
            ' save or discard.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Storage Area Terrain Points") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If
            ' Temporary rasters are removed before the run and again in Finally, so leftovers from
            ' an earlier run and from this one are both cleared.
            ApConfigWork.pApProgMgr.pUtils.Try2RemoveTempRasters()
            ' Passing 0 selects interactive mode, in which the wrapper itself shows the success or
            ' failure message; the returned code is not used here.
            Dim iResult As Integer = TINPointExtractionWp(0, m_pApp)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
            If Not ApConfigWork.pApProgMgr Is Nothing Then ApConfigWork.pApProgMgr.pUtils.Try2RemoveTempRasters()
        End Try
    End Sub

    ''' <summary>
    ''' Enables the command only when the 3D Analyst extension can be found; if it exists but is
    ''' turned off, the property turns it on and still returns True.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim pExtConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig
            On Error GoTo ErrHandler
            m_enabled = False
            ' pExtConfig is a fresh local on each call, so the extension is looked up every time
            ' ArcMap queries the property.
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    Return True
                End If
                ' Turning the extension on here is what lets a disabled 3D Analyst still enable
                ' the command; if the extension is not found, Exit Property returns the default
                ' False, and any error returns False too.
                pExtConfig.State = esriExtensionState.esriESEnabled
                Return True
            End If
            Exit Property
ErrHandler:
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the application, document, focus map and editor fields from a hook and loads the
    ''' configuration if it is not yet loaded; used for silent runs and at the start of each worker.
    ''' Errors are shown as number and description.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrHandler
        m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        m_pMXDoc = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        Exit Sub
ErrHandler:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)
    End Sub

#Region "Terrain Point Extraction for SA"

    ''' <summary>
    ''' Drives one extraction run: selects the layer set for the terrain kind, asks the framework to
    ''' resolve layers and fields, calls the matching worker, and reports the outcome. isilent 1
    ''' means no prior OnClick, so Init is run here and success or failure messages are skipped.
    ''' Returns 0 on success and the error number otherwise.
    ''' </summary>
    Public Function TINPointExtractionWp( _
                        ByVal isilent As Integer, _
                        ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer

        On Error GoTo ExitOperation
        Dim aLayersList As ArrayList
        Dim sErrMsg As String

        ' A silent run has not gone through OnClick, so Init supplies the application, document
        ' and editor fields the workers read.
        If isilent = 1 Then Init(pApp)
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Called before the tiled and TIN flags are tested; those flags choose the layer list
        ' below, the extra tile fields and which worker runs.
        Call MiscUtil.GetPreProTerrainOptions()

        ' Three layer sets: tiled terrain asks for a TerrainTiles index layer, otherwise a
        ' TerrainTin or a TerrainDEM layer; each set pairs it with StorArea and StorageAreaPts,
        ' and every comma list carries one value per layer in that same order.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                ' Layers TIN
                aLayersList = MiscUtil.Layers2ArrayList( _
                "StorArea,StorageAreaPts,TerrainTin", _
                "1,0,1", _
                "0,2,0", _
                "0,0,4", _
                "4,1,7", _
                "", _
                "False,False,False", _
                "StorArea,StoragePts,TerrainTin", _
                "Storage Area, Storage Area Points, Terrain Tin", _
                "StorArea,StorageAreaPts,TerrainTin")
            Else
                ' Layers GRID
                aLayersList = MiscUtil.Layers2ArrayList( _
                "StorArea,StorageAreaPts,TerrainDEM", _
                "1,0,1", _
                "0,2,0", _
                "0,0,1", _
                "4,1,7", _
                "", _
                "False,False,False", _
                "StorArea,StoragePts,TerrainDEM", _
                "Storage Area, Storage Area Points, Terrain GRID", _
                "StorArea,StorageAreaPts,TerrainDEM")
            End If
        Else
            ' Layers terrain tiles
            aLayersList = MiscUtil.Layers2ArrayList( _
            "StorArea,StorageAreaPts,TerrainTiles", _
            "1,0,1", _
            "0,2,0", _
            "0,0,0", _
            "4,1,4", _
            "", _
            "False,False,False", _
            "StorArea,StoragePts,TerrainTiles", _
            "Storage Area, Storage Area Points, Terrain Tiles", _
            "StorArea,StorageAreaPts,TerrainTiles")
        End If

        ' Needed for the point extraction operation
        ' table StorArea: 
        ' -HydroID (IP)
        ' table StorageAreaPts
        ' -SAID (1 - n relationship with respect to field HydroID)
        ' -Elevation (DATA input field)
        ' table TerrainTiles (tiled option)
        ' -TerrainType
        ' -TileName
        ' -TileDirectory
        Dim cApFields As Collection

        ' Title shared by the layer dialog and by every message box of this run.
        Dim sTitle As String
        sTitle = "Storage Area Point Extraction"

        Dim aParamsList As ArrayList
        ' Bundles the title, help file, help topic and focus map name with the configuration node
        ' for the layer resolution call.
        aParamsList = MiscUtil.Params2ArrayList( _
                                         sTitle, _
                                         GeoRasNetConfig.g_sHelpFileName, _
                                         m_sHelpTopic, _
                                         CStr(0), _
                                         ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), _
                                         ApConfig.ConfigNodeName)

        ' Each entry names a layer tag and a field tag followed by that field's settings; the four
        ' tile fields are requested only for tiled terrain, the one case in which the tile worker
        ' reads them.
        cApFields = New Collection
        With cApFields
            .Add("StorArea, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("StorageAreaPts, SAID, 0, 1, 8, 0, 0, SAID, SAID, SAID")
            .Add("StorageAreaPts, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")
            If GeoRasNetConfig.g_bIsTiledPrePro = True Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With
        '---------------------------------------------------------

        Dim vApLayers As dCollection

        Dim sErrDescription As String
        Dim iResult As Integer

        ' The result collection carries the resolved ApLayers under key "0" and an ApError under
        ' key "1"; getting Nothing back at all is handled as a layer problem.
        vApLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aLayersList, aParamsList, cApFields, Nothing, Nothing)
        If vApLayers Is Nothing Then
            sErrMsg = "Problem with input themes.  Operation cancelled!"
            GoTo ErrHandler
        End If

        Dim cApLayers As ApLayers
        ' Nothing under key "0" means resolution failed or was cancelled, and the reason is looked
        ' for under key "1".
        cApLayers = CType(vApLayers.GetValue(CStr(0)), ApLayers)
        If cApLayers Is Nothing Then
            sErrMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = CType(vApLayers.GetValue(CStr(1)), ApError)
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' Error message 20000 is handled as a silent stop throughout this class, so no box
                ' is shown for it here, in the result check below, or in the error paths.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sErrDescription = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErrDescription & " " & sErrMsg, , sTitle) ' "ApLayers collection could not be returned."
                End If
            End If
        Else
            ' The tiled flag alone picks the worker; the TIN or grid choice for untiled terrain is
            ' made inside TINPointExtractionWk.
            If GeoRasNetConfig.g_bIsTiledPrePro = False Then
                iResult = TINPointExtractionWk(ApConfigWork.pApProgMgr, cApLayers, sTitle)
            Else
                iResult = TINPointExtractionWk4TerrainTiles(ApConfigWork.pApProgMgr, cApLayers, sTitle)
            End If

            ' 0 shows the success box, 20000 shows nothing, and any other code shows m_err as set
            ' by the worker. For example, the tiled worker returns -99 when some storage areas lay
            ' in no single tile, and its m_err explains that.
            Select Case iResult
                Case 20000
                Case Else
                    If isilent = 0 Then
                        If iResult = 0 Then
                            MsgBox("Terrain points successfully extracted!", , sTitle)
                        Else
                            MsgBox(m_err, , sTitle)
                        End If
                    End If
            End Select
        End If
        ' Reaching here means no runtime error jumped to ExitOperation, so the function returns 0
        ' even when a worker reported a failure of its own.
        TINPointExtractionWp = Err.Number

        Call ApConfigWork.pApProgMgr.pUtils.Try2RemoveTempRasters()

        Exit Function
' Reached only by the explicit jump for a missing layer collection; the message is passed to
' ApErrorHandler with code 20001, and control then falls through into ExitOperation.
ErrHandler:
        Call GeoRasNetConfig.ApErrorHandler(20001, "Terrain Point Extraction", sErrMsg)
' Target of every runtime error in this function, and of the fall-through from ErrHandler; the
' error number becomes the return value.
ExitOperation:
        TINPointExtractionWp = Err.Number
        ' With a recorded application error other than 20000 only the description is shown; with
        ' none recorded, number and description are shown together.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErrDescription = Err.Description
                MsgBox(sErrDescription, , sTitle) ' "ApLayers collection could not be returned."
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, , sTitle) ' "ApLayers collection could not be returned."
        End If
        ' Temporary rasters are cleared on the error path as well as on the normal one.
        Call ApConfigWork.pApProgMgr.pUtils.Try2RemoveTempRasters()

    End Function

    ''' <summary>
    ''' Writes the points for a single TIN or grid surface. It loops over the selected storage
    ''' areas, or over all of them when none are selected. For each one it deletes that area's old
    ''' points, drapes its boundary on the surface and stores one point per vertex, then adds
    ''' interior TIN nodes or grid cells. All writes share one edit session that is saved at the end
    ''' or discarded on any failure. It returns 0 on success, and otherwise the error number with
    ''' the text left in m_err.
    ''' </summary>
    Public Function TINPointExtractionWk( _
                        ByVal pApProgMgr As ApFramework.ApProgworkMgr, _
                        ByVal cApLayers As ApFramework.ApLayers, _
                        ByVal sTitle As String) As Integer

        Dim sErrDescription As String

        ' Runtime errors from here on jump straight to CloseandResetSA; checked failures set
        ' sErrDescription and go to CloseAndExit, which reports and then falls through into the
        ' same cleanup.
        On Error GoTo CloseandResetSA
        Init(ApConfigWork.pApProgMgr.pApp)


        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        ' The busy cursor object is created only when debugging is off, and the same test guards
        ' its later SetCursor call.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        End If

        Dim oApLayer As ApLayer
        Dim oApLayer1 As ApLayer
        Dim oApLayer2 As ApLayer

        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureLayer1 As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pTinLayer As ESRI.ArcGIS.Carto.ITinLayer
        Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
        Dim pSurface As ESRI.ArcGIS.Geodatabase.ISurface
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
        Dim pRasterSurface As ESRI.ArcGIS.Analyst3D.IRasterSurface
        Dim pBandColl As IRasterBandCollection
        Dim pTinAdv2 As ESRI.ArcGIS.Geodatabase.ITinAdvanced2
        Dim AttIndex As Integer
        Dim AttIndex1 As Integer
        Dim AttIndex3 As Integer
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureClass1 As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Dim pFields As ApField
        Dim pFieldsElev As ApField
        Dim pFieldsElevLayer As ApField

        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pMxApp As ESRI.ArcGIS.ArcMapUI.IMxApplication
        Dim pCurve As ESRI.ArcGIS.Geometry.IPolycurve
        Dim pCurve1 As ESRI.ArcGIS.Geometry.IPolycurve
        Dim featLoop As Integer
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim pNewFeature As ESRI.ArcGIS.Geodatabase.IFeature

        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim i As Integer
        Dim pNewPointCollection As ESRI.ArcGIS.Geometry.IPointCollection

        Dim pGeomPoly As ESRI.ArcGIS.Geometry.IPolygon

        Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pWS As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset

        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pGeoDS2 As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pEnv1 As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pUt As ApFramework.ApUtilsGen
        Dim pTINSel As ESRI.ArcGIS.Geodatabase.ITinSelection
        Dim pTinNodes As ESRI.ArcGIS.Geodatabase.IEnumTinNode
        Dim pTinNode As ESRI.ArcGIS.Geodatabase.ITinNode

        Dim pStatusbar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor

        ' An empty or missing layer collection stops the run before any layer is read.
        If cApLayers Is Nothing Then
            sErrDescription = "Problem with the input layers,Operation cancelled!"
            GoTo CloseAndExit
        ElseIf cApLayers.Count = 0 Then
            sErrDescription = "Problem with input layers,Operation cancelled!"
            GoTo CloseAndExit
        End If

        'Get Layers
        '---------
        oApLayer1 = cApLayers.GetApLayerByTagName("StorArea")
        oApLayer2 = cApLayers.GetApLayerByTagName("StorageAreaPts")

        pFeatureLayer = oApLayer1.pLayer
        ' An invalid storage area layer or one with no features stops the run before an edit
        ' session is opened, so nothing needs to be rolled back.
        If pFeatureLayer.Valid = False Then
            sErrDescription = "River layer is invalid."
            GoTo CloseAndExit
        Else
            pFeatureClass = pFeatureLayer.FeatureClass
            If pFeatureClass.FeatureCount(Nothing) = 0 Then
                sErrDescription = "No features found in storage area layer."
                GoTo CloseAndExit
            End If

            Dim pField As ApField
            pField = oApLayer1.Fields.GetApFieldByTagName("HydroID")
            AttIndex = pFeatureClass.FindField(pField.Name)
            Dim pHIDCheckigResult As Integer
            ' CheckHydroID returns 0 when every ID passes, -99 for an invalid set, and otherwise
            ' an OID that is named in the message; a result of 12, for example, reports storage
            ' area feature OID 12 as having a null HydroID.
            pHIDCheckigResult = MiscUtil.CheckHydroID(pFeatureClass, AttIndex)
            If pHIDCheckigResult <> 0 Then
                If pHIDCheckigResult = -99 Then
                    sErrDescription = "HydroID for storage area features are invalid."
                Else
                    sErrDescription = "HydroID for storage area feature OID " & CStr(pHIDCheckigResult) & " is null."
                End If
                GoTo CloseAndExit
            End If

        End If

        pFeatureLayer1 = oApLayer2.pLayer
        pFeatureClass1 = pFeatureLayer1.FeatureClass

        ' The TIN flag picks the surface: a TIN layer supplies both the ISurface used for draping
        ' and the advanced interface used later to select nodes.
        If GeoRasNetConfig.g_bIsTINPrePro = True Then

            ' get tin
            oApLayer = cApLayers.GetApLayerByTagName("TerrainTin")
            pTinLayer = oApLayer.pLayer
            pSurface = pTinLayer.Dataset
            pTinAdv2 = pTinLayer.Dataset

        Else
            ' get grid
            oApLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
            pRasterLayer = oApLayer.pLayer
            pRaster = pRasterLayer.Raster
            ' A grid is wrapped in a RasterSurface over its first band, so both cases give the
            ' same ISurface to InterpolateShape.
            pRasterSurface = New ESRI.ArcGIS.Analyst3D.RasterSurface
            pBandColl = pRaster
            pRasterSurface.RasterBand = pBandColl.Item(0)
            pSurface = pRasterSurface

        End If

        ' Field names come from the framework's mapping of tags, so the layers may use other
        ' names; SAID and Elevation are located in the point class and HydroID in the storage area
        ' class.
        pFields = oApLayer1.Fields.GetApFieldByTagName("HydroID")
        pFieldsElev = oApLayer2.Fields.GetApFieldByTagName("SAID")
        pFieldsElevLayer = oApLayer2.Fields.GetApFieldByTagName("Elevation")
        AttIndex = pFeatureClass.FindField(pFields.Name)
        AttIndex1 = pFeatureClass1.FindField(pFieldsElev.Name)
        AttIndex3 = pFeatureClass1.FindField(pFieldsElevLayer.Name)

        pStatusbar = m_pApp.StatusBar
        pStepProgressor = pStatusbar.ProgressBar

        ' When the storage area layer has a selection, only the selected features are processed;
        ' otherwise the whole class is read.
        pFeatureSelection = pFeatureLayer
        pSelectionSet = pFeatureSelection.SelectionSet
        Dim selnum As Integer

        If pSelectionSet.Count > 0 Then
            pSelectionSet.Search(Nothing, False, pFeatureCursor)
            selnum = pSelectionSet.Count
        Else
            pFeatureCursor = pFeatureClass.Search(Nothing, False)
            selnum = pFeatureClass.FeatureCount(Nothing)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If
        pStepProgressor.Show()
        m_pApp.StatusBar.Message(0) = "Extracting points from Storage Area..."

        ' The edit session is opened on the storage area class's workspace and covers every
        ' deletion and new point of the run.
        pDS = CType(pFeatureClass, IDataset)
        pWS = pDS.Workspace
        m_pEditor.StartEditing(pWS)
        pMxApp = CType(m_pApp, ESRI.ArcGIS.ArcMapUI.IMxApplication)
        ' The cancel tracker is checked once per storage area, so Esc takes effect only between
        ' areas, not within the point loops.
        pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

        i = 0
        pFeature = pFeatureCursor.NextFeature()
        While Not pFeature Is Nothing
            If pTrackCancel.Continue = False Then
                sErrDescription = "Operation cancelled by the user!"
                GoTo CloseAndExit
            End If
            i = i + 1
            pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' The old points of this area are removed first, so a rerun replaces them rather than
            ' adding more; for a HydroID of 17 the filter reads SAID = 17, the value joined
            ' without quotes as a numeric literal.
            pQueryFilter.WhereClause = pFieldsElev.Name & " = " & pFeature.Value(AttIndex)
            pUt = pApProgMgr.pUtils
            pTable = pFeatureClass1
            pUt.Try2RemoveRecords(pTable, pQueryFilter)
            pFeatureClass1 = pTable
            pCurve1 = pFeature.Shape
            ' The boundary is draped onto the surface to gain Z values; a failed interpolation
            ' ends the whole run and discards the session.
            pCurve = MiscUtil.InterpolateShape(pSurface, pCurve1)

            If Not pCurve Is Nothing Then
                ' The draped curve is passed with the original shape to CheckDirectionOnGeometry,
                ' and the curve it returns replaces the draped one.
                pCurve = MiscUtil.CheckDirectionOnGeometry(pCurve1, pCurve, m_pMXDoc)
            Else
                sErrDescription = "Failed to interpolate elevations for storage area feature OID " & CStr(pFeature.OID)
                GoTo CloseAndExit
            End If

            pNewPointCollection = pCurve
            ' The progress bar is reset per area to count boundary vertices, then reset again for
            ' the interior pass.
            pStepProgressor.MaxRange = pNewPointCollection.PointCount
            pStepProgressor.MinRange = 0
            pStepProgressor.Message = "Extracting points at boundary of Storage Area OID " & CStr(pFeature.OID) & " ... Hit Esc to Cancel"
            pStepProgressor.StepValue = 1
            pStepProgressor.Position = 0
            Dim pUt1 As New ApFramework.ApUtilsGen
            ' Boundary points
            For featLoop = 0 To pNewPointCollection.PointCount - 1
                pStepProgressor.Step()
                ' Each vertex of the draped boundary becomes a 2D point whose Z goes to the
                ' Elevation field, while the area's HydroID goes to SAID, the link back to its
                ' storage area.
                pPoint = New ESRI.ArcGIS.Geometry.Point
                pPoint.PutCoords(pNewPointCollection.Point(featLoop).X, pNewPointCollection.Point(featLoop).Y)
                pNewFeature = pFeatureClass1.CreateFeature
                pNewFeature.Shape = pPoint
                pNewFeature.Value(AttIndex3) = pNewPointCollection.Point(featLoop).Z
                pNewFeature.Value(AttIndex1) = pFeature.Value(AttIndex)
                pNewFeature.Store()
            Next featLoop


            ' Interior points come from the TIN's own nodes when the terrain is a TIN and from the
            ' grid's cells otherwise.
            If GeoRasNetConfig.g_bIsTINPrePro = True Then

                pTINSel = pTinAdv2
                ' Selects the TIN nodes that lie within the storage area polygon; the selection
                ' holds only nodes, so the enumeration below yields nothing else.
                pTINSel.SelectByArea(esriTinElementType.esriTinNode, CType(pFeature.Shape, IPolygon))
                pTinNodes = pTINSel.GetSelection(esriTinElementType.esriTinNode)
                pTinNode = New TinNode
                ' QueryNext refills the same node object each time; an empty node marks the end,
                ' which is what stops the loop below.
                pTinNodes.QueryNext(pTinNode)

                pStepProgressor.MaxRange = pTINSel.SelectedElementCount(esriTinElementType.esriTinNode)
                pStepProgressor.MinRange = 0
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
                pStepProgressor.Message = "Extracting points inside Storage Area OID " & CStr(pFeature.OID) & " ... Hit Esc to Cancel"
                While Not pTinNode.IsEmpty
                    pStepProgressor.Step()
                    pNewFeature = pFeatureClass1.CreateFeature
                    pPoint = New ESRI.ArcGIS.Geometry.Point
                    pPoint.X = pTinNode.X
                    pPoint.Y = pTinNode.Y
                    With pNewFeature
                        .Value(AttIndex3) = pTinNode.Z
                        .Value(AttIndex1) = pFeature.Value(AttIndex)
                        .Shape = pPoint
                    End With
                    pNewFeature.Store()
                    pTinNodes.QueryNext(pTinNode)
                End While
            Else

                ' The grid branch clips the terrain layer to the polygon through a geoprocessing
                ' helper and scans only the clipped raster's cells.
                pGeoDS2 = pRaster
                pGeomPoly = pFeature.Shape
                pEnv1 = pGeomPoly.Envelope
                pGeoDS = MiscUtil.ExtractUsingGP(pRasterLayer, pGeomPoly, pFeatureClass)
                Dim pRBC As IRasterBandCollection
                pRBC = pGeoDS
                Dim pRB As IRasterBand
                pRB = pRBC.Item(0)

                Dim pRaProps As IRasterProps
                Dim pRawPix As IRawPixels
                pRaProps = pGeoDS
                pRawPix = pRB
                Dim pPtnt As IPnt
                pPtnt = New DblPnt
                ' The pixel block spans the clip's full width and height and is read from origin
                ' (0,0), so the whole clip is held at once; a 40 by 25 clip, for example, gives
                ' 1000 cells.
                pPtnt.SetCoords(pRaProps.Width, pRaProps.Height)
                Dim pPixelBlock As IPixelBlock
                pPixelBlock = pRawPix.CreatePixelBlock(pPtnt)
                pPtnt.X = 0.0
                pPtnt.Y = 0.0
                pRawPix.Read(pPtnt, pPixelBlock)
                ' pPtnt is reused to hold the mean cell size, its X being cell width and its Y
                ' cell height, for the coordinate formula below.
                pPtnt = pRaProps.MeanCellSize
                Dim pExtEnv As IEnvelope
                pExtEnv = pRaProps.Extent
                Dim xi, yi As Integer
                With pRaProps
                    ' Only double, float, long and short pixel types are accepted; any other type
                    ' ends the run with its type code in the message.
                    If .PixelType = rstPixelType.PT_DOUBLE Or .PixelType = rstPixelType.PT_FLOAT Or _
                        .PixelType = rstPixelType.PT_LONG Or .PixelType = rstPixelType.PT_SHORT Then
                    Else
                        sErrDescription = "Pixel data type incompatible: " & CStr(.PixelType)
                        GoTo CloseAndExit
                    End If
                End With

                ' One progress step per cell, so the bar's range is width times height.
                pStepProgressor.MaxRange = pRaProps.Width * pRaProps.Height
                pStepProgressor.MinRange = 0
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
                pStepProgressor.Message = "Extracting points inside Storage Area OID " & CStr(pFeature.OID) & " ... Hit Esc to Cancel"
                Dim vNoDataValue As Object
                For xi = 0 To pRaProps.Width - 1
                    For yi = 0 To pRaProps.Height - 1
                        pStepProgressor.Step()
                        ' NoData is compared on its first element, that of band 0, the band being
                        ' read.
                        vNoDataValue = pRaProps.NoDataValue
                        If CDbl(pPixelBlock.GetVal(0, xi, yi)) <> CDbl(vNoDataValue(0)) Then
                            ' Only cells above zero become points, so zero and negative values are
                            ' dropped along with NoData.
                            If pPixelBlock.GetVal(0, xi, yi) > 0 Then
                                pNewFeature = pFeatureClass1.CreateFeature
                                pPoint = New ESRI.ArcGIS.Geometry.Point
                                ' Points sit at cell centres, with rows counted down from the top:
                                ' for XMin 1000, YMax 2000, cells of 10 and column 3, row 2, X is
                                ' 1000+5+30 = 1035 and Y is 2000-5-20 = 1975.
                                pPoint.X = (pExtEnv.XMin + (pPtnt.X * 0.5)) + (xi * pPtnt.X)
                                pPoint.Y = (pExtEnv.YMax - (pPtnt.Y * 0.5)) - (yi * pPtnt.Y)
                                With pNewFeature
                                    .Value(AttIndex3) = pPixelBlock.GetVal(0, xi, yi)
                                    .Value(AttIndex1) = pFeature.Value(AttIndex)
                                    .Shape = pPoint
                                End With
                                pNewFeature.Store()
                            End If
                        End If
                    Next yi
                Next xi
            End If
            pFeature = pFeatureCursor.NextFeature
        End While
        ' The cursor is released explicitly once all areas are done, rather than left for garbage
        ' collection.
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If

        ' Saving here commits every deletion and new point of the run together; the map selection
        ' is then reset through the helper.
        m_pEditor.StopEditing(True)
        Call MiscUtil.ResetMapSelection(pSelectionSet, pFeatureLayer, m_pMXDoc)
        ' No error reached a handler on this path, so the function returns 0.
        TINPointExtractionWk = Err.Number
        pStepProgressor.Hide()
        Exit Function


' Checked failures land here: the message is passed to ApErrorHandler with code 20001, and control
' then falls through into CloseandResetSA.
CloseAndExit:
        Call GeoRasNetConfig.ApErrorHandler(20001, "TINPointExtractionWk", sErrDescription)

' Shared cleanup for checked failures and runtime errors alike.
CloseandResetSA:
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        ' Discarding the session rolls back every point written in this run, including those of
        ' storage areas already finished and the deletions made before them.
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)
        TINPointExtractionWk = Err.Number
        If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()

        ' A recorded application error other than 20000 leaves only the description in m_err; with
        ' none recorded, m_err gets number and description, which the wrapper then shows.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErrDescription = Err.Description
                m_err = sErrDescription
            End If
        Else
            m_err = CStr(Err.Number) & ", " & Err.Description
        End If

    End Function

    ''' <summary>
    ''' Does the same per storage area work as TINPointExtractionWk, but reads the terrain tile by
    ''' tile from an index layer. For each tile it opens a grid (type 0) or a TIN, then searches the
    ''' storage areas against that tile's shape and processes each match. The OIDs handled are
    ''' tracked so that areas matched by no tile can be reported once the loop ends. Edits,
    ''' cancellation and error handling follow the single-surface routine.
    ''' </summary>
    Public Function TINPointExtractionWk4TerrainTiles( _
                        ByVal pApProgMgr As ApFramework.ApProgworkMgr, _
                        ByVal cApLayers As ApFramework.ApLayers, _
                        ByVal sTitle As String) As Integer

        Dim sErrDescription As String

        On Error GoTo CloseandResetSA
        Init(ApConfigWork.pApProgMgr.pApp)


        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        End If

        Dim oApLayer1 As ApLayer
        Dim oApLayer2 As ApLayer

        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureLayer1 As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pSurface As ESRI.ArcGIS.Geodatabase.ISurface
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
        Dim pRasterSurface As ESRI.ArcGIS.Analyst3D.IRasterSurface
        Dim pBandColl As IRasterBandCollection
        Dim pTinAdv2 As ESRI.ArcGIS.Geodatabase.ITinAdvanced2
        Dim AttIndex As Integer
        Dim AttIndex1 As Integer
        Dim AttIndex3 As Integer
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureClass1 As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Dim pFields As ApField
        Dim pFieldsElev As ApField
        Dim pFieldsElevLayer As ApField

        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pMxApp As ESRI.ArcGIS.ArcMapUI.IMxApplication
        Dim pCurve As ESRI.ArcGIS.Geometry.IPolycurve
        Dim pCurve1 As ESRI.ArcGIS.Geometry.IPolycurve
        Dim featLoop As Integer
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim pNewFeature As ESRI.ArcGIS.Geodatabase.IFeature

        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim i As Integer
        Dim pNewPointCollection As ESRI.ArcGIS.Geometry.IPointCollection

        Dim pGeomPoly As ESRI.ArcGIS.Geometry.IPolygon

        Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pWS As ESRI.ArcGIS.Geodatabase.IWorkspace

        Dim lNumFeats As Integer
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pGeoDS2 As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pEnv1 As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pUt As ApFramework.ApUtilsGen
        Dim pTINSel As ESRI.ArcGIS.Geodatabase.ITinSelection
        Dim pTinNodes As ESRI.ArcGIS.Geodatabase.IEnumTinNode
        Dim pTinNode As ESRI.ArcGIS.Geodatabase.ITinNode

        Dim pStatusbar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor

        ' An empty or missing layer collection stops the run before any layer is read.
        If cApLayers Is Nothing Then
            sErrDescription = "Problem with the input layers,Operation cancelled!"
            GoTo CloseAndExit
        ElseIf cApLayers.Count = 0 Then
            sErrDescription = "Problem with input layers,Operation cancelled!"
            GoTo CloseAndExit
        End If

        'Get Layers
        '---------
        oApLayer1 = cApLayers.GetApLayerByTagName("StorArea")
        oApLayer2 = cApLayers.GetApLayerByTagName("StorageAreaPts")

        pFeatureLayer = oApLayer1.pLayer
        ' The storage area layer is validated and its HydroIDs checked exactly as in the
        ' single-surface routine, before any edit session starts.
        If pFeatureLayer.Valid = False Then
            sErrDescription = "River layer is invalid."
            GoTo CloseAndExit
        Else
            pFeatureClass = pFeatureLayer.FeatureClass
            If pFeatureClass.FeatureCount(Nothing) = 0 Then
                sErrDescription = "No features found in storage area layer."
                GoTo CloseAndExit
            End If

            Dim pField As ApField
            pField = oApLayer1.Fields.GetApFieldByTagName("HydroID")
            AttIndex = pFeatureClass.FindField(pField.Name)
            Dim pHIDCheckigResult As Integer
            pHIDCheckigResult = MiscUtil.CheckHydroID(pFeatureClass, AttIndex)
            If pHIDCheckigResult <> 0 Then
                If pHIDCheckigResult = -99 Then
                    sErrDescription = "HydroID for storage area features are invalid."
                Else
                    sErrDescription = "HydroID for storage area feature OID " & CStr(pHIDCheckigResult) & " is null."
                End If
                GoTo CloseAndExit
            End If

        End If

        pFeatureLayer1 = oApLayer2.pLayer
        pFeatureClass1 = pFeatureLayer1.FeatureClass

        ' Field names come from the framework's mapping of tags; SAID and Elevation are located in
        ' the point class and HydroID in the storage area class.
        pFields = oApLayer1.Fields.GetApFieldByTagName("HydroID")
        pFieldsElev = oApLayer2.Fields.GetApFieldByTagName("SAID")
        pFieldsElevLayer = oApLayer2.Fields.GetApFieldByTagName("Elevation")
        AttIndex = pFeatureClass.FindField(pFields.Name)
        AttIndex1 = pFeatureClass1.FindField(pFieldsElev.Name)
        AttIndex3 = pFeatureClass1.FindField(pFieldsElevLayer.Name)

        pStatusbar = m_pApp.StatusBar
        pStepProgressor = pStatusbar.ProgressBar

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If
        pStepProgressor.Show()
        m_pApp.StatusBar.Message(0) = "Extracting points from Storage Area..."
        Dim Terraintypefield As ApField
        Dim Tilesdirectoryfield As ApField
        Dim Tilesnamefield As ApField
        Dim pFieldsTileLayer As ApLayer
        Dim TerraintypeindexTiles As Integer
        Dim TilesdirectoryindexTiles As Integer
        Dim TilesnameindexTiles As Integer
        Dim pTileFeatureLayer As IFeatureLayer
        Dim pFCTiles As IFeatureClass
        Dim pTileGeodataset As IDataset
        Dim pTilecursor As IFeatureCursor
        Dim pTile As IFeature
        Dim pTilePath As String
        Dim pTileName As String
        Dim pTileType As Integer

        ' With tiled terrain, the tile index layer must be valid and non-empty; its directory,
        ' name and terrain type fields are located once, and one cursor walks all tiles.
        If GeoRasNetConfig.g_bIsTiledPrePro = True Then
            pFieldsTileLayer = cApLayers.GetApLayerByTagName("TerrainTiles")

            pTileFeatureLayer = pFieldsTileLayer.pLayer
            If pTileFeatureLayer.Valid = False Then
                sErrDescription = "Terrain Tile feature layer invalid."
                GoTo CloseAndExit
            End If

            pFCTiles = pTileFeatureLayer.FeatureClass
            If pFCTiles.FeatureCount(Nothing) = 0 Then
                sErrDescription = "No features found in terrain tile layer."
                GoTo CloseAndExit
            End If

            pTilecursor = pFCTiles.Search(Nothing, False)
            Tilesdirectoryfield = pFieldsTileLayer.Fields.GetApFieldByTagName("TileDirectory")
            TilesdirectoryindexTiles = pFCTiles.FindField(Tilesdirectoryfield.Name)

            Tilesnamefield = pFieldsTileLayer.Fields.GetApFieldByTagName("TileName")
            TilesnameindexTiles = pFCTiles.FindField(Tilesnamefield.Name)

            Terraintypefield = pFieldsTileLayer.Fields.GetApFieldByTagName("TerrainType")
            TerraintypeindexTiles = pFCTiles.FindField(Terraintypefield.Name)

            lNumFeats = pFCTiles.FeatureCount(Nothing)
        Else
            lNumFeats = 1
        End If

        ' The edit session is opened on the storage area class's workspace and covers all tiles,
        ' so a failure in a later tile also discards points written for earlier ones.
        pTileGeodataset = CType(pFeatureClass, IDataset)
        pWS = pTileGeodataset.Workspace
        m_pEditor.StartEditing(pWS)
        pMxApp = CType(m_pApp, ESRI.ArcGIS.ArcMapUI.IMxApplication)
        pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

        ' cDone collects the OIDs of storage areas that were processed, keyed by their text form,
        ' for the completeness check after all tiles.
        Dim i2 As Integer = 0
        Dim cDone As New Collection

        pTile = pTilecursor.NextFeature()
        While Not pTile Is Nothing

            ' Each tile row gives the directory and name of its surface and a type code that picks
            ' how the surface is opened.
            pTilePath = CStr(pTile.Value(TilesdirectoryindexTiles))
            pTileName = CStr(pTile.Value(TilesnameindexTiles))
            pTileType = CInt(pTile.Value(TerraintypeindexTiles))

            ' Type 0 is opened as a grid and wrapped in a RasterSurface on its first band; any
            ' other type is opened as a TIN and used as the surface directly.
            If pTileType = 0 Then
                pRaster = MiscUtil.GetRaster(pTilePath, pTileName)
                If pRaster Is Nothing Then
                    sErrDescription = "Failed to open GRID at following location:" & vbLf & "Directory: " & pTilePath & vbLf & "Name: " & pTileName
                    GoTo CloseAndExit
                End If
                pRasterSurface = New ESRI.ArcGIS.Analyst3D.RasterSurface
                pBandColl = pRaster
                pRasterSurface.RasterBand = pBandColl.Item(0)
                pSurface = pRasterSurface
            Else
                pTinAdv2 = dbUtil.OpenTin(pTilePath, pTileName)
                pGeoDS = CType(pTinAdv2, IGeoDataset)
                pSurface = CType(pGeoDS, ISurface)
            End If

            ' A new spatial filter is built for each tile, with the tile's own shape as the filter
            ' geometry.
            Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With pSpatialFilter
                .Geometry = pTile.Shape
                .GeometryField = UCase(pFeatureClass.ShapeFieldName)
                ' The tile is the filter geometry, so only storage areas lying wholly inside this
                ' tile are returned. An area that crosses a tile edge matches no tile, gets no
                ' points and is counted as not converted after the loop (cDone holds the OIDs
                ' done). An area inside two overlapping tiles is processed once per tile, and
                ' each pass deletes the points the earlier pass wrote.
                .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelContains
            End With
            ' The storage area class is searched again for each tile, so the number of searches
            ' equals the number of tiles.
            pFeatureCursor = pFeatureClass.Search(pSpatialFilter, False)

            i = 0
            pFeature = pFeatureCursor.NextFeature()
            While Not pFeature Is Nothing
                ' Cancellation is checked once per storage area, between areas only.
                If pTrackCancel.Continue = False Then
                    sErrDescription = "Operation cancelled by the user!"
                    GoTo CloseAndExit
                End If
                i = i + 1
                ' The OID is added only once, so an area returned by several tiles is counted a
                ' single time in the check after the loop.
                If Not cDone.Contains(CStr(pFeature.OID)) Then cDone.Add(pFeature.OID, CStr(pFeature.OID))
                pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                ' The area's old points are deleted before new ones are written; for HydroID 17
                ' the filter reads SAID = 17.
                pQueryFilter.WhereClause = pFieldsElev.Name & " = " & pFeature.Value(AttIndex)
                pUt = pApProgMgr.pUtils
                pTable = pFeatureClass1
                pUt.Try2RemoveRecords(pTable, pQueryFilter)
                pFeatureClass1 = pTable
                pCurve1 = pFeature.Shape
                ' The boundary is draped on this tile's surface, and the curve returned by
                ' CheckDirectionOnGeometry replaces it.
                pCurve = MiscUtil.InterpolateShape(pSurface, pCurve1)

                If Not pCurve Is Nothing Then
                    pCurve = MiscUtil.CheckDirectionOnGeometry(pCurve1, pCurve, m_pMXDoc)
                End If

                pNewPointCollection = pCurve
                ' The progress bar is reset per area for the boundary vertices, then again for the
                ' interior pass.
                pStepProgressor.MaxRange = pNewPointCollection.PointCount
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Extracting points at boundary of Storage Area OID " & CStr(pFeature.OID) & " ... Hit Esc to Cancel"
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
                Dim pUt1 As New ApFramework.ApUtilsGen
                ' Boundary points
                For featLoop = 0 To pNewPointCollection.PointCount - 1
                    ' Each draped vertex becomes a 2D point carrying its Z in Elevation and the
                    ' area's HydroID in SAID.
                    pStepProgressor.Step()
                    pPoint = New ESRI.ArcGIS.Geometry.Point
                    pPoint.PutCoords(pNewPointCollection.Point(featLoop).X, pNewPointCollection.Point(featLoop).Y)
                    pNewFeature = pFeatureClass1.CreateFeature
                    pNewFeature.Shape = pPoint
                    pNewFeature.Value(AttIndex3) = pNewPointCollection.Point(featLoop).Z
                    pNewFeature.Value(AttIndex1) = pFeature.Value(AttIndex)
                    pNewFeature.Store()
                Next featLoop


                ' Type 1 takes the TIN's nodes inside the polygon; any other type clips the grid
                ' stored at the tile's directory and name.
                If pTileType = 1 Then

                    pTINSel = pTinAdv2
                    ' Only TIN nodes within the polygon are selected and then walked until
                    ' QueryNext returns an empty node.
                    pTINSel.SelectByArea(esriTinElementType.esriTinNode, CType(pFeature.Shape, IPolygon))
                    pTinNodes = pTINSel.GetSelection(esriTinElementType.esriTinNode)
                    pTinNode = New TinNode
                    pTinNodes.QueryNext(pTinNode)

                    pStepProgressor.MaxRange = pTINSel.SelectedElementCount(esriTinElementType.esriTinNode)
                    pStepProgressor.MinRange = 0
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Position = 0
                    pStepProgressor.Message = "Extracting points inside Storage Area OID " & CStr(pFeature.OID) & " ... Hit Esc to Cancel"
                    While Not pTinNode.IsEmpty
                        pStepProgressor.Step()
                        pNewFeature = pFeatureClass1.CreateFeature
                        pPoint = New ESRI.ArcGIS.Geometry.Point
                        pPoint.X = pTinNode.X
                        pPoint.Y = pTinNode.Y
                        With pNewFeature
                            .Value(AttIndex3) = pTinNode.Z
                            .Value(AttIndex1) = pFeature.Value(AttIndex)
                            .Shape = pPoint
                        End With
                        pNewFeature.Store()
                        pTinNodes.QueryNext(pTinNode)
                    End While
                Else

                    pGeoDS2 = pRaster
                    pGeomPoly = pFeature.Shape
                    pEnv1 = pGeomPoly.Envelope
                    ' The clip is made from the grid's file path, the tile directory joined with
                    ' the tile name, rather than from a map layer.
                    pGeoDS = MiscUtil.ExtractUsingGP(IO.Path.Combine(pTilePath, pTileName), pGeomPoly, pFeatureClass)
                    Dim pRBC As IRasterBandCollection
                    pRBC = pGeoDS
                    Dim pRB As IRasterBand
                    pRB = pRBC.Item(0)
                    Dim pRaProps As IRasterProps
                    Dim pRawPix As IRawPixels
                    pRaProps = pGeoDS
                    pRawPix = pRB
                    Dim pPtnt As IPnt
                    pPtnt = New DblPnt
                    pPtnt.SetCoords(pRaProps.Width, pRaProps.Height)
                    Dim pPixelBlock As IPixelBlock
                    ' The whole clip is read as one block from origin (0,0), and pPtnt is then
                    ' reused for the cell size.
                    pPixelBlock = pRawPix.CreatePixelBlock(pPtnt)
                    pPtnt.X = 0.0
                    pPtnt.Y = 0.0
                    pRawPix.Read(pPtnt, pPixelBlock)
                    pPtnt = pRaProps.MeanCellSize
                    Dim pExtEnv As IEnvelope
                    pExtEnv = pRaProps.Extent
                    Dim xi, yi As Integer

                    With pRaProps
                        ' Only double, float, long and short pixel types are accepted; any other
                        ' type ends the run and discards the session.
                        If .PixelType = rstPixelType.PT_DOUBLE Or .PixelType = rstPixelType.PT_FLOAT Or _
                            .PixelType = rstPixelType.PT_LONG Or .PixelType = rstPixelType.PT_SHORT Then
                        Else
                            sErrDescription = "Pixel data type incompatible: " & CStr(.PixelType)
                            GoTo CloseAndExit
                        End If
                    End With

                    ' One progress step per cell, so the range is width times height.
                    pStepProgressor.MaxRange = pRaProps.Width * pRaProps.Height
                    pStepProgressor.MinRange = 0
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Position = 0
                    pStepProgressor.Message = "Extracting points inside Storage Area OID " & CStr(pFeature.OID) & " ... Hit Esc to Cancel"
                    Dim vNoDataValue As Object
                    For xi = 0 To pRaProps.Width - 1
                        For yi = 0 To pRaProps.Height - 1
                            pStepProgressor.Step()
                            vNoDataValue = pRaProps.NoDataValue
                            ' Every cell that is not NoData becomes a point here, zero and
                            ' negative values included, whereas the single-surface routine keeps
                            ' only values above zero.
                            If CDbl(pPixelBlock.GetVal(0, xi, yi)) <> CDbl(vNoDataValue(0)) Then
                                pNewFeature = pFeatureClass1.CreateFeature
                                pPoint = New ESRI.ArcGIS.Geometry.Point
                                ' Cell centres as in the single-surface routine: for XMin 1000,
                                ' YMax 2000, cells of 10, column 3 and row 2, the point is (1035,
                                ' 1975).
                                pPoint.X = (pExtEnv.XMin + (pPtnt.X * 0.5)) + (xi * pPtnt.X)
                                pPoint.Y = (pExtEnv.YMax - (pPtnt.Y * 0.5)) - (yi * pPtnt.Y)
                                With pNewFeature
                                    .Value(AttIndex3) = pPixelBlock.GetVal(0, xi, yi)
                                    .Value(AttIndex1) = pFeature.Value(AttIndex)
                                    .Shape = pPoint
                                End With
                                pNewFeature.Store()
                            End If
                        Next yi
                    Next xi
                End If
                pFeature = pFeatureCursor.NextFeature
            End While
            ' The storage area cursor is released after each tile, since a new one is opened for
            ' the next tile.
            If Not pFeatureCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            pTile = pTilecursor.NextFeature
        End While

        If Not pTilecursor Is Nothing Then
            MiscUtil.ReleaseComObject(pTilecursor)
            pTilecursor = Nothing
        End If

        ' Saving commits the points from all tiles together, after which the map selection is
        ' reset.
        m_pEditor.StopEditing(True)
        Call MiscUtil.ResetMapSelection(pSelectionSet, pFeatureLayer, m_pMXDoc)
        TINPointExtractionWk4TerrainTiles = Err.Number
        ' Storage areas matched by no tile were never processed; with 12 features and 9 processed,
        ' the result becomes -99 and m_err reads "Failed to convert 3 storage area features",
        ' which the wrapper shows.
        If cDone.Count < pFeatureClass.FeatureCount(Nothing) Then
            TINPointExtractionWk4TerrainTiles = -99
            m_err = "Failed to convert " & CStr(pFeatureClass.FeatureCount(Nothing) - cDone.Count) & " storage area features" & vbLf & _
                "You may have storage areas intersecting multiple tiles." & vbLf & _
                "TelnoVik requires that each storage area be completely contained in single tile."
        End If
        pStepProgressor.Hide()
        Exit Function


' Checked failures report through ApErrorHandler with code 20001 and then fall through into the
' shared cleanup below.
CloseAndExit:
        Call GeoRasNetConfig.ApErrorHandler(20001, "TINPointExtractionWk4terraintiles", sErrDescription)

CloseandResetSA:
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        ' Discarding the session rolls back every point and deletion made in this run, across all
        ' tiles already done.
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)
        TINPointExtractionWk4TerrainTiles = Err.Number
        If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()

        ' A recorded application error other than 20000 leaves its description in m_err; with none
        ' recorded, m_err holds number and description for the wrapper to show.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErrDescription = Err.Description
                m_err = sErrDescription
            End If
        Else
            m_err = CStr(Err.Number) & ", " & Err.Description
        End If


    End Function
#End Region

End Class
