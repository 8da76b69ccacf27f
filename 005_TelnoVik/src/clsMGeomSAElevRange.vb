' Implements an ArcMap command that finds the lowest and highest terrain elevation for each
' storage-area polygon and writes them to the MinElev and MaxElev fields. OnClick prepares the
' session by loading configuration, requiring a saved document, closing any open edit session and
' clearing temporary rasters. It then calls CalcElevationRangeWp, which builds layer and field
' descriptors, resolves the layers through the framework, and hands off to CalcElevationRangeWk
' for a single TIN or DEM, or to CalcElevationRangeWk4TerrainTiles for tiled terrain. Both workers
' call Init to refresh the shared application, document, map and editor fields. They store results
' inside one edit session that is committed at the end or discarded on error, and they leave
' failure text in m_err for the dispatcher to show.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Analyst3D

Imports ESRI.APWR.ApFramework

''' <summary>
''' ComClass exposes the command to COM under the three identifiers declared below, which lets the
''' framework create it as a command object.
''' </summary>
<ComClass(clsMGeomSAElevRange.ClassId, clsMGeomSAElevRange.InterfaceId, clsMGeomSAElevRange.EventsId)> _
Public Class clsMGeomSAElevRange
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration"
    ''' <summary>
    ''' These identifiers are the command's COM identity; changing them makes COM treat it as a
    ''' different class.
    ''' </summary>
    Public Const ClassId As String = "88006E40-FD8C-4BF5-9563-A513B130C6C1"
    Public Const InterfaceId As String = "BCC1D90F-F6B1-4B6D-83B2-2543D1C01A45"
    Public Const EventsId As String = "CB96B702-6C43-422D-903B-54F9A9B57E59"

    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap commands
    ''' category, so it can be placed on toolbars and menus.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Counterpart of Reg, run on unregistration, which removes the class from the ArcMap commands
    ''' category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Application, document, map and editor references shared by every method here. Init refreshes
    ''' them, and the workers use m_pApp and m_pEditor without checking them for Nothing.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig

    ''' <summary>
    ''' Help topic read from configuration in OnClick and passed to the layer-selection parameters
    ''' in CalcElevationRangeWp.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Failure text written by a worker's error path or by the tile-coverage check.
    ''' CalcElevationRangeWp shows it when a worker returns a nonzero code other than 20000.
    ''' </summary>
    Private m_err As String
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor


    ''' <summary>
    ''' Sets the caption, category, tooltip and help link. Any exception is shown in a message box
    ''' and not rethrown, so the command object is still created.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Elevation Range"
            m_category = "GeoRasNet"
            m_message = "Elevation Range"
            m_toolTip = "Elevation Range"
            m_name = "Elevation Range"

            m_helpID = 42 'HelpContextID
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub


#Region "Overridden Class Methods"

    ''' <summary>
    ''' The references and configuration are kept only when the hook is an ArcMap application
    ''' (IMxApplication); under any other host m_pApp stays Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: configuration, document and map come first, then the saved-document
    ''' check, then the editor, help topic and edit-session handling, and only then the calculation.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' Init
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' Init
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) = False Then Exit Sub

            'use the base editor from framework
            m_pEditor = ApConfigWork.Editor

            ' Validation: xml was loaded
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' Without the framework manager, the click ends silently because the later steps all
            ' go through it.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' The help topic is looked up under the "StorageAreasElevationRange" function entry of
            ' the configuration node.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "StorageAreasElevationRange", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.INDEX_HELPTOPIC), "", "")
            ' An empty configured topic falls back to the caption, so "Elevation Range" is used.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)


            ' save or not save
            If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ' An edit session already in progress is ended here, with the user choosing
                ' whether to keep its edits, before the worker opens its own session on the
                ' storage-area workspace.
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Storage Area Elevation Range") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If
            ' Temporary rasters are cleared before the run; the Finally block clears them again
            ' whether the run succeeded or failed.
            ApConfigWork.pApProgMgr.pUtils.Try2RemoveTempRasters(Nothing, "")

            ' isilent 0 means success and failure messages are shown. The returned code is not
            ' used further, because the messages already report the outcome.
            Dim ierr As Integer = Me.CalcElevationRangeWp(0, m_pApp)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
            If Not ApConfigWork.pApProgMgr Is Nothing Then ApConfigWork.pApProgMgr.pUtils.Try2RemoveTempRasters(Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Enabling the command also switches on the first analyst extension found. If 3D Analyst
    ''' exists it is turned on when off and True is returned; Spatial Analyst is tried only when 3D
    ''' Analyst is not found at all.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            On Error GoTo err
            m_enabled = False
            Dim pExtConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then Return True Else pExtConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled : Return True
            End If

            ' Cleared so the second lookup runs for Spatial Analyst.
            pExtConfig = Nothing
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("Spatial Analyst")
            End If
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then Return True Else pExtConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled : Return True
            End If


            ' When neither extension is found, the property returns the Boolean default, False. An
            ' error jumps to err, which also ends without a value and gives False as well.
            Exit Property

            'Error handler
err:

        End Get
    End Property

#End Region

    ''' <summary>
    ''' Loads the application, document, focus map and framework editor into the shared fields, and
    ''' loads the XML configuration if it is not loaded yet. Errors are only reported in a message
    ''' box, so callers continue with whatever fields were set.
    ''' </summary>
    Private Sub Init(hook As Object)
        On Error GoTo err
        ' set app and docs globals
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap

        ' retain an instance of the editor
        m_pEditor = ApConfigWork.Editor

        'Load configuration from XML
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        Exit Sub
err:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub


#Region "GeoRAS Geometric Functions"

    ''' <summary>
    ''' Entry point for the calculation. isilent 1 suppresses the result messages and calls Init
    ''' with pApp, because OnClick has not filled the fields in that case. The function returns
    ''' Err.Number, which is 0 when no error was raised.
    ''' </summary>
    Public Function CalcElevationRangeWp(Optional ByVal isilent As Integer = 0, Optional ByVal pApp As IApplication = Nothing) As Integer
        On Error GoTo err1

        If isilent = 1 Then Init(pApp)

        ' Without the framework manager nothing can be resolved, so the function returns at once
        ' with its default of 0.
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Called before the tiled and TIN flags are read below, since those flags pick which
        ' terrain layer is requested.
        MiscUtil.GetPreProTerrainOptions()

        Dim errmsg As String
        Dim pApLayers As ApLayers
        Dim pColl As dCollection
        Dim nodeLayers As String
        Dim nodeOperations As String
        Dim nodeParams As String
        Dim nodeDefaultValues As String
        Dim nodeFields As Collection
        Dim nodeCalcFields As String
        Dim nodeTempLayers As String
        Dim nodeTempCalcFields As String
        Dim nodeExports As String
        Dim nodeLayerNames As String
        Dim sDbgLayers As String


        ' Three setups are possible. Tiled terrain is checked first and wins regardless of the TIN
        ' flag; otherwise the TIN flag chooses between "TerrainTin" and "TerrainDEM". The
        ' storage-area layer tag is always first.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                nodeLayers = "StorArea,TerrainTin"
            Else
                nodeLayers = "StorArea,TerrainDEM"
            End If
            ' Every node string is a comma list matched by position with nodeLayers. The first
            ' entry belongs to StorArea and the second to the terrain layer, so each list must
            ' keep two entries in that order.
            nodeOperations = "1,1"
            nodeParams = "0,0"
        Else
            nodeLayers = "StorArea,TerrainTiles"
            nodeOperations = "1,1"
            nodeParams = "0,0"
        End If

        ' The per-layer default values and calculation flags differ between the TIN, DEM and tiled
        ' setups. The entries keep the same two-position order as nodeLayers.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                nodeDefaultValues = "0,4"
                nodeCalcFields = "4,7"
                nodeTempLayers = ""
                nodeTempCalcFields = "False,False"
                nodeExports = "StorArea,TerrainTin"
                nodeLayerNames = "Storage Area, Terrain Tin"
                sDbgLayers = "StorArea,TerrainTin"
            Else
                nodeDefaultValues = "0,1"
                nodeCalcFields = "4,7"
                nodeTempLayers = ""
                nodeTempCalcFields = "False,False"
                nodeExports = "StorArea,TerrainDEM"
                nodeLayerNames = "Storage Area, Terrain DEM"
                sDbgLayers = "StorArea,TerrainDEM"
            End If
        Else
            nodeDefaultValues = "0,0"
            nodeCalcFields = "4,4"
            nodeTempLayers = ""
            nodeTempCalcFields = "False,False"
            nodeExports = "StorArea,TerrainTiles"
            nodeLayerNames = "Storage Area, Terrain Tiles"
            sDbgLayers = "StorArea,TerrainTiles"
        End If

        Dim pTempArraylist As ArrayList
        ' Combines the parallel comma lists into one descriptor per layer. For example, in DEM
        ' mode the first descriptor pairs "StorArea" with "Storage Area", and the second pairs
        ' "TerrainDEM" with "Terrain DEM".
        Dim pArrlayers As ArrayList = MiscUtil.Layers2ArrayList(nodeLayers, nodeOperations, nodeParams, nodeDefaultValues, nodeCalcFields, nodeTempLayers, nodeTempCalcFields, nodeExports, nodeLayerNames, sDbgLayers)

        Dim sTitle As String = "Elevation Range for Storage Areas"
        ' The focus map's name is passed as the model path in the selection parameters.
        Dim sModelPath As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sFldr As String = 0

        ' Dialog-level parameters: title, help file and topic, folder, model path and
        ' configuration node.
        pTempArraylist = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sFldr, sModelPath, ApConfig.ConfigNodeName(""))

        'Fields
        nodeFields = New Collection 'Collection
        ' Each entry is a comma-separated field descriptor: layer tag, field tag, five numeric
        ' settings consumed by GetApLayersByWrapper, then three names. The workers later find
        ' fields by these tags (HydroID, MinElev, MaxElev, UserElev).
        With nodeFields
            .Add("StorArea, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID", Nothing, Nothing, Nothing)
            .Add("StorArea, MinElev, 0, 2, 8, 3, 0, MinElev, MinElev, Minimum Elevation", Nothing, Nothing, Nothing)
            .Add("StorArea, MaxElev, 0, 2, 8, 3, 0, MaxElev, MaxElev, Maximum Elevation", Nothing, Nothing, Nothing)
            .Add("StorArea, UserElev, 0, 2, 8, 3, 0, UserElev, UserElev, User Elevation", Nothing, Nothing, Nothing)

            ' The tile fields are requested only in tiled mode, because only
            ' CalcElevationRangeWk4TerrainTiles reads TileDirectory, TileName and TerrainType.
            If GeoRasNetConfig.g_bIsTiledPrePro = True Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID", Nothing, Nothing, Nothing)
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType", Nothing, Nothing, Nothing)
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName", Nothing, Nothing, Nothing)
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory", Nothing, Nothing, Nothing)
            End If

        End With

        ' Resolves the described layers and fields through the framework. A result of Nothing
        ' sends control to err with a generic message.
        pColl = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, pArrlayers, pTempArraylist, nodeFields, Nothing, Nothing)

        If pColl Is Nothing Then
            errmsg = "Problem with input themes.  Operation cancelled!"
            GoTo err
        End If

        ' The returned collection holds the resolved layers under key "0" and, when resolution
        ' failed, an error object under key "1".
        pApLayers = pColl.GetValue(CStr(0))

        If pApLayers Is Nothing Then
            errmsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = pColl.GetValue(CStr(1)) 'again try to get possible errors
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' An error whose message is "20000" is not shown, which is the same code the
                ' workers use for a user cancel.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    Dim errdesc As String = GeoRasNetConfig.g_oAppErr.ToString() : MsgBox(errdesc & " " & errmsg, vbOKOnly, sTitle)
                End If
            End If
        Else
            Dim ierr As Integer
            ' The tiled flag routes the work. A single TIN or DEM goes to CalcElevationRangeWk,
            ' and tiled terrain goes to the tile worker.
            If GeoRasNetConfig.g_bIsTiledPrePro = False Then
                ierr = CalcElevationRangeWk(ApConfigWork.pApProgMgr, pApLayers, sTitle)
            Else
                ierr = CalcElevationRangeWk4TerrainTiles(ApConfigWork.pApProgMgr, pApLayers, sTitle)
            End If

            ' Code 20000 skips every message. The workers return it after a cancel or a missing
            ' HydroID, where the error handler has already been involved.
            If ierr = 20000 Then GoTo EndSub
            If isilent = 0 Then
                ' Any other nonzero code shows m_err. For example, the tile worker returns -99
                ' with a "Failed to convert ..." text when some areas lay in no tile.
                If ierr = 0 Then MsgBox("Elevation range successfully calculated!", vbOKOnly, sTitle) Else MsgBox(m_err, vbOKOnly, sTitle)
            End If

EndSub:
        End If


        ' Normal exit: 0 when nothing raised an error, so the error labels below are not reached.
        Return Err.Number

err:
        ' Reached only by GoTo err with errmsg set. It reports through ApErrorHandler and then
        ' falls through into err1, which holds the same reporting path used for raised errors.
        GeoRasNetConfig.ApErrorHandler(20001, "Elevation Range", errmsg)
err1:
        CalcElevationRangeWp = Err.Number

        ' When the framework recorded an error, its description is shown unless its message is
        ' "20000". Otherwise the raw error number and description are shown.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then 'there was an error dcl in the called function
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim errdesc As String = Err.Description : MsgBox(errdesc, vbOKOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sTitle)
        End If
        Exit Function
    End Function


    ''' <summary>
    ''' Computes and stores the elevation range for storage areas against one surface (TIN or DEM).
    ''' It works on the selected features if any are selected, or on all features otherwise. It
    ''' returns 0 on success, and on error it returns the error number with the text left in m_err.
    ''' </summary>
    Public Function CalcElevationRangeWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMouseCursor As IMouseCursor
        Dim pTinLayer As ITinLayer
        Dim pSurface As ISurface
        Dim pMap As IMap
        Dim pRaster As IRaster
        Dim pFeatSelection As IFeatureSelection
        Dim pFeatureCursor As IFeatureCursor
        Dim pSelSet As ISelectionSet
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel

        On Error GoTo err1

        ' Refreshes the shared fields. m_pApp supplies the status bar and m_pEditor the edit
        ' session used below.
        Init(ApConfigWork.pApProgMgr.pApp)

        'Common: set feature layer and check whether fcls are loaded
        Dim iRetVal As Integer
        ' errmsg carries the text handed to ApErrorHandler at the err label.
        Dim errmsg As String

        ' The wait cursor object is created only when debugging is off. The SetCursor call further
        ' down uses the same test, so it never runs on an object that was not created.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New MouseCursor

        ' Nothing and an empty layer set are both rejected before any layer is looked up.
        If cApLayers Is Nothing Then
            iRetVal = 20003
            errmsg = "Problem with the input layers,Operation cancelled!" : GoTo err
        Else
            If cApLayers.Count = 0 Then
                iRetVal = 20003
                errmsg = "Problem with input layers,Operation cancelled!" : GoTo err
            End If
        End If

        ' The storage-area layer is found by its "StorArea" tag from the field and layer
        ' descriptors, not by its display name.
        Dim pSALayer As ApLayer = cApLayers.GetApLayerByTagName("StorArea")
        Dim pFtrLayer As IFeatureLayer
        Dim pFtrClass As IFeatureClass

        pFtrLayer = pSALayer.pLayer
        If Not pFtrLayer.Valid Then
            iRetVal = 20003
            errmsg = "River layer is invalid." : GoTo err
        End If

        pFtrClass = pFtrLayer.FeatureClass
        ' An empty storage-area feature class stops the run before any edit session starts.
        If pFtrClass.FeatureCount(Nothing) = 0 Then
            iRetVal = 20003
            errmsg = "No features found in storage area layer." : GoTo err
        End If

        'Check HydroID
        Dim pField As ApField
        Dim fieldIndex As Integer

        pField = pSALayer.Fields.GetApFieldByTagName("HydroID")
        fieldIndex = pFtrClass.FindField(pField.Name)

        ' The checks below read the result this way: 0 means all HydroIDs are usable, -99 means
        ' they are invalid, and any other value is the OID of a feature whose HydroID is null.
        Dim errIDs As Integer = MiscUtil.CheckHydroID(pFtrClass, fieldIndex)

        If errIDs <> 0 Then
            iRetVal = 20003
            If errIDs = -99 Then
                errmsg = "HydroID for storage area features are invalid." : GoTo err
            Else
                errmsg = "HydroID for storage area feature OID " & errIDs & " is null." : GoTo err
            End If
        End If


        'Get surface (TIN or GRID)
        Dim pTerrain As ApLayer
        ' Both branches end with pSurface set. A TIN dataset is used as the surface directly,
        ' while a raster must first be wrapped in a RasterSurface.
        If GeoRasNetConfig.g_bIsTINPrePro = True Then
            pTerrain = cApLayers.GetApLayerByTagName("TerrainTin")

            pTinLayer = pTerrain.pLayer
            pSurface = pTinLayer.Dataset
        Else
            pTerrain = cApLayers.GetApLayerByTagName("TerrainDEM")
            Dim pRasterLayer As IRasterLayer

            pRasterLayer = pTerrain.pLayer

            pRaster = pRasterLayer.Raster
            pRaster = pRasterLayer.Raster
            Dim pRasSurf As IRasterSurface
            Dim pRastBandCol As IRasterBandCollection

            ' The RasterSurface is built on the first raster band, so only band 0 of a multiband
            ' DEM supplies elevations.
            pRasSurf = New RasterSurface
            pRastBandCol = pRaster
            pRasSurf.RasterBand = pRastBandCol.Item(0)
            pSurface = pRasSurf
        End If


        ' get the fields ---------------------------------------------------------------------------------
        Dim pHydroField As ApField = pSALayer.Fields.GetApFieldByTagName("HydroID")
        ' Fields are resolved by tag and then indexed in the feature class. The MinElev and
        ' MaxElev indexes are the only ones written.
        Dim pMaxElevField As ApField = pSALayer.Fields.GetApFieldByTagName("MaxElev")
        Dim pMinElevField As ApField = pSALayer.Fields.GetApFieldByTagName("MinElev")
        Dim pUserElevField As ApField = pSALayer.Fields.GetApFieldByTagName("UserElev")

        Dim iHydroFd As Integer = pFtrClass.FindField(pHydroField.Name)
        Dim iMaxElevFd As Integer = pFtrClass.FindField(pMaxElevField.Name)
        Dim iMinElevFd As Integer = pFtrClass.FindField(pMinElevField.Name)
        Dim iUserElevFd As Integer = pFtrClass.FindField(pUserElevField.Name)

        'setup the feature cursor ----------------------------------------------------------------------------
        Dim pFeature As IFeature
        ' pFeatCount sets the progress range and j counts features processed, for the progress
        ' message.
        Dim pFeatCount As Integer
        Dim j As Integer

        Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar = m_pApp.StatusBar

        Dim pProgressB As ESRI.ArcGIS.esriSystem.IStepProgressor = pStatusBar.ProgressBar
        pProgressB.Show()

        ' A non-empty selection limits the run to the selected areas. For example, 3 selected out
        ' of 50 gives a progress range of 3; with no selection all 50 are processed.
        pFeatSelection = pFtrLayer
        pSelSet = pFeatSelection.SelectionSet
        If pSelSet.Count > 0 Then
            pSelSet.Search(Nothing, False, pFeatureCursor)
            pFeatCount = pSelSet.Count
        Else
            pFeatureCursor = pFtrClass.Search(Nothing, False)
            pFeatCount = pFtrClass.FeatureCount(Nothing)
        End If

        If pFeatCount > 0 Then
            pProgressB.MaxRange = pFeatCount
            pProgressB.MinRange = 0
            pProgressB.Message = "Calculating Elevation Range for Storage Area... "
            pProgressB.StepValue = 1
            pProgressB.Position = 0
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)

        m_pApp.StatusBar.Message(0) = "Calculating Elevation Range for Storage Area..."


        ' The edit session opens on the workspace that owns the storage-area class, so each Store
        ' below is part of one session that is committed or discarded as a whole.
        pDataset = pFtrClass
        pWorkspace = pDataset.Workspace
        m_pEditor.StartEditing(pWorkspace)

        Dim pApp As IMxApplication = m_pApp
        ' The cancel tracker is polled once per feature. As the progress text says, Esc makes
        ' Continue return False.
        pTrackCancel = New CancelTracker

        j = 0

        ' Each pass reads one feature, computes its range, stores it and moves on. The loop ends
        ' when the cursor returns Nothing.
        pFeature = pFeatureCursor.NextFeature
        Do Until pFeature Is Nothing

            ' A cancel jumps to err with code 20000. err1 then discards the whole edit session, so
            ' no feature keeps a new range.
            If Not pTrackCancel.Continue Then
                iRetVal = 20000
                errmsg = "Operation cancelled by the user!" : GoTo err
            End If
            j = j + 1
            pProgressB.Step()
            pProgressB.Message = "Processing Storage Areas " & j & " ... Hit Esc to Cancel"

            ' One feature with a null HydroID stops the whole run, and the edits already stored
            ' are discarded by err1.
            If MiscUtil.IsDataNull(pFeature, iHydroFd) Then
                iRetVal = 20000
                errmsg = vbCrLf + "HydroID attribute is not defined" + vbCrLf + "for Storage Area OID = " + CStr(pFeature.OID) : GoTo err
            End If

            Dim pSrcPolyline As IPolycurve = pFeature.Shape
            ' The polygon's boundary is draped on the surface so that its vertices carry surface Z
            ' values.
            Dim pIntPolyline As IPolycurve = MiscUtil.InterpolateShape(pSurface, pSrcPolyline)

            If Not pIntPolyline Is Nothing Then pIntPolyline = MiscUtil.CheckDirectionOnGeometry(pSrcPolyline, pIntPolyline, m_pMXDoc)

            Dim pPointColl As IPointCollection = pIntPolyline

            Dim dZ As Double
            Dim maxElev, minElev As Double
            Dim iPt As Integer

            ' The range starts from the first draped vertex and widens with the rest. For example,
            ' Z values 101.2, 99.8 and 100.5 give min 99.8 and max 101.2.
            maxElev = pPointColl.Point(0).Z
            minElev = pPointColl.Point(0).Z

            For iPt = 1 To pPointColl.PointCount - 1
                dZ = pPointColl.Point(iPt).Z
                If dZ > maxElev Then maxElev = dZ
                If dZ < minElev Then minElev = dZ
            Next iPt

            ' The boundary alone misses highs and lows inside the polygon. TIN nodes selected by
            ' the polygon area can widen the range further.
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                Dim pTinSel As ITinSelection
                Dim pEnumNode As IEnumTinNode
                Dim iSelectedElementCnt As Integer
                Dim pNode2 As ITinNode
                Dim pTin2 As ITinAdvanced2
                Dim pGeoDataset As IGeoDataset

                pGeoDataset = pTinLayer.Dataset
                pTin2 = pGeoDataset
                pTinSel = pTin2
                ' Each call starts a new node selection limited to this feature's shape, so nodes
                ' from the previous feature are not carried over.
                pTinSel.SelectByArea(esriTinElementType.esriTinNode, pFeature.Shape, False, True, esriTinSelectionType.esriTinSelectionNew)
                pEnumNode = pTinSel.GetSelection(esriTinElementType.esriTinNode)
                iSelectedElementCnt = pTinSel.SelectedElementCount(esriTinElementType.esriTinNode)

                If iSelectedElementCnt > 0 Then
                    pNode2 = New TinNode
                    pEnumNode.QueryNext(pNode2)
                    ' QueryNext fills the same node object each time. An empty node marks the end
                    ' of the enumeration.
                    Do Until pNode2.IsEmpty
                        dZ = pNode2.Z
                        If dZ > maxElev Then maxElev = dZ
                        If dZ < minElev Then minElev = dZ
                        pEnumNode.QueryNext(pNode2)
                    Loop
                End If
            Else
                Dim pExtractionOp As IExtractionOp
                Dim pGeoDataset As IGeoDataset
                Dim pGeoDataset2 As IGeoDataset
                ' For a DEM, the cells inside the polygon are extracted and their band statistics
                ' widen the range.
                pGeoDataset = pRaster

                Dim pPolygon As IPolygon = pFeature.Shape
                Dim pEnvelope As IEnvelope = pPolygon.Envelope

                Dim pRasAnViron As IRasterAnalysisEnvironment = New RasterAnalysis
                ' The analysis extent is set to this polygon's envelope and made the default
                ' environment, which scopes the extraction that follows to the current feature.
                pRasAnViron.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pEnvelope)
                pRasAnViron.SetAsNewDefaultEnvironment()

                pExtractionOp = New RasterExtractionOp

                Dim methods As New ApUtilsGen
                ' Extracts the raster cells covered by the polygon through the framework helper.
                pGeoDataset2 = methods.ExtractByPolygon(pGeoDataset, pPolygon, 6, 0)
                Dim pRastBandColEx As IRasterBandCollection = pGeoDataset2
                Dim pRastBandEx As IRasterBand = pRastBandColEx.Item(0)
                ' The maximum and minimum of the extracted cells are compared with the boundary
                ' range. For example, a boundary range of 99.8–101.2 with cell statistics
                ' 98.7–104.0 is stored as 98.7 and 104.0.
                Dim pRastStats As IRasterStatistics = pRastBandEx.Statistics
                dZ = pRastStats.Maximum
                If dZ > maxElev Then maxElev = dZ
                dZ = pRastStats.Minimum
                If dZ < minElev Then minElev = dZ


            End If
            ' Only MinElev and MaxElev are written. UserElev is resolved above but left unchanged.
            With pFeature
                .Value(iMinElevFd) = minElev
                .Value(iMaxElevFd) = maxElev
            End With

            ' Store writes the values within the open edit session. Persistence depends on the
            ' commit at the end.
            pFeature.Store()

            pFeature = pFeatureCursor.NextFeature

        Loop

        ' The cursor is released before the edit session stops.
        If Not pFeatureCursor Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCursor) : pFeatureCursor = Nothing
        ' True commits every stored range. It is reached only when no feature failed or was
        ' cancelled.
        m_pEditor.StopEditing(True)

        ' Restores the map selection from pSelSet, which was captured before the run.
        MiscUtil.ResetMapSelection(pSelSet, pFtrLayer, m_pMXDoc)
        ' Returns 0 here, since reaching this point means no error was raised.
        CalcElevationRangeWk = Err.Number

        pProgressB.Hide()


        Exit Function

err:
        ' Reached only by GoTo err. It reports through ApErrorHandler and falls through into the
        ' shared cleanup.
        GeoRasNetConfig.ApErrorHandler(20001, "CalcElevationRangeWk", errmsg)
err1:
        If Not pFeatureCursor Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCursor) : pFeatureCursor = Nothing
        ' Any edit session still open is stopped without saving, so a failure leaves no partial
        ' ranges behind.
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)

        CalcElevationRangeWk = Err.Number

        If Not pProgressB Is Nothing Then pProgressB.Hide()

        ' m_err receives the error description, unless the framework error message is "20000". In
        ' that case m_err is left as it was.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then 'there was an error dcl in the called function
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim errdesc As String = Err.Description : m_err = errdesc

            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
        Exit Function
    End Function


    ''' <summary>
    ''' Tiled variant. For each terrain tile it opens the tile's raster or TIN, finds the storage
    ''' areas completely inside that tile, and stores their elevation range. Areas found in no tile
    ''' are reported through m_err with a return of -99.
    ''' </summary>
    Public Function CalcElevationRangeWk4TerrainTiles(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMouseCursor As IMouseCursor
        Dim pTinLayer As ITinLayer
        Dim pSurface As ISurface
        Dim pMap As IMap
        Dim pRaster As IRaster
        Dim pFeatSelection As IFeatureSelection
        Dim pFeatureCursor As IFeatureCursor
        Dim pSelSet As ISelectionSet
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel

        On Error GoTo err1

        ' Refreshes the shared application, document, map and editor fields before the checks.
        Init(ApConfigWork.pApProgMgr.pApp)

        'set feature layer and check whether fcls are loaded
        Dim iRetVal As Integer
        Dim errmsg As String

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New MouseCursor

        If cApLayers Is Nothing Then
            iRetVal = 20003
            errmsg = "Problem with the input layers,Operation cancelled!" : GoTo err
        Else
            If cApLayers.Count = 0 Then
                iRetVal = 20003
                errmsg = "Problem with input layers,Operation cancelled!" : GoTo err
            End If
        End If

        Dim pSALayer As ApLayer = cApLayers.GetApLayerByTagName("StorArea")
        Dim pFtrLayer As IFeatureLayer
        Dim pFtrClass As IFeatureClass

        pFtrLayer = pSALayer.pLayer
        If Not pFtrLayer.Valid Then
            iRetVal = 20003
            errmsg = "River layer is invalid." : GoTo err
        End If

        pFtrClass = pFtrLayer.FeatureClass
        If pFtrClass.FeatureCount(Nothing) = 0 Then
            iRetVal = 20003
            errmsg = "No features found in storage area layer." : GoTo err
        End If

        'Check HydroID
        Dim pField As ApField
        Dim fieldIndex As Integer

        pField = pSALayer.Fields.GetApFieldByTagName("HydroID")
        fieldIndex = pFtrClass.FindField(pField.Name)

        Dim errIDs As Integer = MiscUtil.CheckHydroID(pFtrClass, fieldIndex)

        If errIDs <> 0 Then
            iRetVal = 20003
            If errIDs = -99 Then
                errmsg = "HydroID for storage area features are invalid." : GoTo err
            Else
                errmsg = "HydroID for storage area feature OID " & errIDs & " is null." : GoTo err
            End If
        End If


        ' get the fields ---------------------------------------------------------------------------------
        Dim pHydroField As ApField = pSALayer.Fields.GetApFieldByTagName("HydroID")
        Dim pMaxElevField As ApField = pSALayer.Fields.GetApFieldByTagName("MaxElev")
        Dim pMinElevField As ApField = pSALayer.Fields.GetApFieldByTagName("MinElev")
        Dim pUserElevField As ApField = pSALayer.Fields.GetApFieldByTagName("UserElev")

        Dim iHydroFd As Integer = pFtrClass.FindField(pHydroField.Name)
        Dim iMaxElevFd As Integer = pFtrClass.FindField(pMaxElevField.Name)
        Dim iMinElevFd As Integer = pFtrClass.FindField(pMinElevField.Name)
        Dim iUserElevFd As Integer = pFtrClass.FindField(pUserElevField.Name)

        'setup the feature cursor ----------------------------------------------------------------------------
        Dim pFeature As IFeature
        Dim pFeatCount As Integer
        Dim j As Integer

        Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar = m_pApp.StatusBar

        Dim pProgressB As ESRI.ArcGIS.esriSystem.IStepProgressor = pStatusBar.ProgressBar
        pProgressB.Show()

        pFeatSelection = pFtrLayer
        pSelSet = pFeatSelection.SelectionSet
        ' The full feature count is used regardless of selection, because the coverage check at
        ' the end compares it with the OIDs processed. pSelSet is captured only so the map
        ' selection can be restored afterwards.
        pFeatCount = pFtrClass.FeatureCount(Nothing)

        If pFeatCount > 0 Then
            pProgressB.MaxRange = pFeatCount
            pProgressB.MinRange = 0
            pProgressB.Message = "Calculating Elevation Range for Storage Area... "
            pProgressB.StepValue = 1
            pProgressB.Position = 0
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)

        m_pApp.StatusBar.Message(0) = "Calculating Elevation Range for Storage Area..."

        'Open terrain tile layer
        Dim pTilesFtrClass As IFeatureClass
        Dim pTilesFtrCursor As IFeatureCursor
        Dim pTileDirField As ApField
        Dim pTileNameField As ApField
        Dim pTileTypeField As ApField
        Dim fiTileDir As Integer
        Dim fiTileName As Integer
        Dim fiTileType As Integer
        Dim pTiles2 As ApLayer
        Dim iTileCnt As Integer

        ' Only the tiled branch of CalcElevationRangeWp calls this function. If the flag were
        ' false, iTileCnt would stay 0, no tile would be visited, and every area would be reported
        ' as not converted.
        If GeoRasNetConfig.g_bIsTiledPrePro = True Then
            pTiles2 = cApLayers.GetApLayerByTagName("TerrainTiles")
            Dim pTilesLayer As IFeatureLayer = pTiles2.pLayer
            If Not pTilesLayer.Valid Then
                errmsg = "Terrain Tile feature layer invalid." : iRetVal = 20003 : GoTo err
            End If
            pTilesFtrClass = pTilesLayer.FeatureClass
            If pTilesFtrClass.FeatureCount(Nothing) = 0 Then
                iRetVal = 20003
                errmsg = "No features found in terrain tile layer." : GoTo err
            End If
            ' The tile cursor reads every tile feature. The loop below calls NextFeature once per
            ' counted tile.
            pTilesFtrCursor = pTilesFtrClass.Search(Nothing, False)
            pTileDirField = pTiles2.Fields.GetApFieldByTagName("TileDirectory")
            fiTileDir = pTilesFtrClass.FindField(pTileDirField.Name)
            pTileNameField = pTiles2.Fields.GetApFieldByTagName("TileName")
            fiTileName = pTilesFtrClass.FindField(pTileNameField.Name)
            pTileTypeField = pTiles2.Fields.GetApFieldByTagName("TerrainType")
            fiTileType = pTilesFtrClass.FindField(pTileTypeField.Name)

            iTileCnt = pTilesFtrClass.FeatureCount(Nothing)
        End If

        Dim dZ As Double = 0
        Dim maxElev, minElev As Double
        Dim pFeature1 As IFeature
        Dim pTileDir, pTileName As String
        Dim iTerrainType As Integer
        Dim pSurface2 As ISurface
        Dim pTin2 As ITin
        Dim ii As Integer
        ' OIDs of processed areas, keyed by the OID as text, so an area found in two tiles is
        ' counted once.
        Dim cDone As New Collection

        Dim pDataset3 As IDataset
        pDataset3 = pFtrClass
        Dim pWorkspace2 As IWorkspace = pDataset3.Workspace
        ' One edit session covers all tiles, and the final commit or discard applies to every
        ' tile's stores together.
        m_pEditor.StartEditing(pWorkspace2)

        Dim pApp As IMxApplication = m_pApp
        pTrackCancel = New CancelTracker

        ii = 0
        Dim pSpatFilter As ISpatialFilter
        ' Each tile is handled on its own: open its terrain, search the areas it contains, process
        ' them, and release that search cursor.
        For ii = 0 To iTileCnt - 1
            'Get next queried (selected) feature
            pFeature1 = pTilesFtrCursor.NextFeature

            'Selected tile and open terrain tile:
            pTileDir = pFeature1.Value(fiTileDir)
            pTileName = pFeature1.Value(fiTileName)
            iTerrainType = pFeature1.Value(fiTileType)
            ' TerrainType 0 opens a raster from TileDirectory and TileName. Any other value opens
            ' a TIN from the same directory and name.
            If iTerrainType = 0 Then 'It's a raster
                pRaster = MiscUtil.GetRaster(pTileDir, pTileName)
                If pRaster Is Nothing Then
                    ' A tile raster that cannot be opened stops the whole run with code 20000, and
                    ' all stored edits are discarded.
                    iRetVal = 20000 : errmsg = "Failed to open GRID at following location:" + vbLf + "Directory: " + pTileDir + vbLf + "Name: " + pTileName : GoTo err
                End If
                Dim pRastSurf As IRasterSurface = New RasterSurface
                Dim pRastBandCol As IRasterBandCollection = pRaster
                pRastSurf.RasterBand = pRastBandCol.Item(0)
                pSurface2 = pRastSurf
            Else
                pTin2 = dbUtil.OpenTin(pTileDir, pTileName)
                pSurface2 = pTin2
            End If
            ' The Contains relation returns only areas lying completely inside the tile polygon.
            ' An area crossing a tile edge is never returned by any tile.
            pSpatFilter = New SpatialFilter
            With pSpatFilter
                .Geometry = pFeature1.Shape
                ' The filter names the storage-area shape field, because the filter is applied to
                ' that class.
                .GeometryField = UCase(pFtrClass.ShapeFieldName)
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
            End With
            pFeatureCursor = pFtrClass.Search(pSpatFilter, False)

            ' The counter restarts for each tile, so the progress message counts features
            ' within the current tile only. cDone holds the OIDs done in any tile: an area in
            ' no tile (one crossing a tile edge) is counted as not converted after the loop. An
            ' area in two overlapping tiles is done again, which stores its range once more.
            j = 0
            'For each queried (from curr tile) feature
            pFeature = pFeatureCursor.NextFeature
            Do Until pFeature Is Nothing
                If Not pTrackCancel.Continue Then
                    iRetVal = 20000
                    errmsg = "Operation cancelled by the user!" : GoTo err
                End If
                j = j + 1
                ' Recording the OID is what the coverage check after the loop relies on.
                If Not cDone.Contains(CStr(pFeature.OID)) Then cDone.Add(pFeature.OID, CStr(pFeature.OID))
                pProgressB.Step()
                pProgressB.Message = "Processing Storage Areas " & j & " ... Hit Esc to Cancel"

                If MiscUtil.IsDataNull(pFeature, iHydroFd) Then
                    iRetVal = 20000
                    errmsg = vbCrLf + "HydroID attribute is not defined" + vbCrLf + "for Storage Area OID = " + CStr(pFeature.OID) : GoTo err
                End If

                Dim pSrcPolyline As IPolycurve = pFeature.Shape
                ' The boundary is draped on the current tile's surface, not on a single terrain
                ' for the whole map.
                Dim pIntPolyline As IPolycurve = MiscUtil.InterpolateShape(pSurface2, pSrcPolyline)

                If Not pIntPolyline Is Nothing Then pIntPolyline = MiscUtil.CheckDirectionOnGeometry(pSrcPolyline, pIntPolyline, m_pMXDoc)

                Dim pPointColl As IPointCollection = pIntPolyline
                ' The range starts from the first draped vertex and widens with the others, as in
                ' the single-surface worker.
                maxElev = pPointColl.Point(0).Z
                minElev = pPointColl.Point(0).Z
                Dim iPt As Integer
                For iPt = 1 To pPointColl.PointCount - 1
                    dZ = pPointColl.Point(iPt).Z
                    If dZ > maxElev Then maxElev = dZ
                    If dZ < minElev Then minElev = dZ
                Next iPt

                ' Interior widening depends on the tile type. Type 1 uses TIN nodes and type 0
                ' uses raster statistics; any other type keeps only the boundary range.
                If iTerrainType = 1 Then 'for Tin
                    Dim pTinSel As ITinSelection
                    Dim pEnumNode As IEnumTinNode
                    Dim iSelectedElementCnt As Integer
                    Dim pNode2 As ITinNode

                    ' pTin2 holds the TIN opened for this tile. It is set only on the TIN branch
                    ' above, which matches this type-1 test.
                    pTinSel = pTin2
                    pTinSel.SelectByArea(esriTinElementType.esriTinNode, pFeature.Shape, False, True, esriTinSelectionType.esriTinSelectionNew)
                    pEnumNode = pTinSel.GetSelection(esriTinElementType.esriTinNode)
                    iSelectedElementCnt = pTinSel.SelectedElementCount(esriTinElementType.esriTinNode)

                    If iSelectedElementCnt > 0 Then
                        pNode2 = New TinNode
                        pEnumNode.QueryNext(pNode2)
                        Do Until pNode2.IsEmpty
                            dZ = pNode2.Z
                            If dZ > maxElev Then maxElev = dZ
                            If dZ < minElev Then minElev = dZ
                            pEnumNode.QueryNext(pNode2)
                        Loop
                    End If
                ElseIf iTerrainType = 0 Then
                    Dim pExtractionOp As IExtractionOp
                    Dim pGeoDataset As IGeoDataset
                    Dim pGeoDataset2 As IGeoDataset
                    ' pRaster is the raster opened for this tile, so the extraction reads only
                    ' that tile's cells.
                    pGeoDataset = pRaster

                    Dim pPolygon As IPolygon = pFeature.Shape
                    Dim pEnvelope As IEnvelope = pPolygon.Envelope

                    Dim pRasAnViron As IRasterAnalysisEnvironment = New RasterAnalysis
                    pRasAnViron.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pEnvelope)
                    pRasAnViron.SetAsNewDefaultEnvironment()

                    pExtractionOp = New RasterExtractionOp

                    Dim methods As New ApUtilsGen
                    pGeoDataset2 = methods.ExtractByPolygon(pGeoDataset, pPolygon, 6, 0)
                    Dim pRastBandColEx As IRasterBandCollection = pGeoDataset2
                    Dim pRastBandEx As IRasterBand = pRastBandColEx.Item(0)
                    Dim pRastStats As IRasterStatistics = pRastBandEx.Statistics
                    dZ = pRastStats.Maximum
                    If dZ > maxElev Then maxElev = dZ
                    dZ = pRastStats.Minimum
                    If dZ < minElev Then minElev = dZ
                End If

                ' Only MinElev and MaxElev are written. An area in two overlapping tiles ends with
                ' the values from the last tile that processed it.
                With pFeature
                    .Value(iMinElevFd) = minElev
                    .Value(iMaxElevFd) = maxElev
                End With

                pFeature.Store()

                pFeature = pFeatureCursor.NextFeature

            Loop

            ' The per-tile search cursor is released before the next tile's search is opened.
            If Not pFeatureCursor Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCursor) : pFeatureCursor = Nothing

        Next ii

        ' Released after all tiles, and before the edit session is committed.
        If Not pTilesFtrCursor Is Nothing Then MiscUtil.ReleaseComObject(pTilesFtrCursor) : pTilesFtrCursor = Nothing
        ' Commits the ranges stored for every tile in one step.
        m_pEditor.StopEditing(True)


        MiscUtil.ResetMapSelection(pSelSet, pFtrLayer, m_pMXDoc)
        CalcElevationRangeWk4TerrainTiles = Err.Number
        ' Coverage check. For example, 40 areas with 37 recorded OIDs gives -99 and "Failed to
        ' convert 3 storage area features"; the 37 stored ranges stay committed.
        If cDone.Count < pFeatCount Then
            CalcElevationRangeWk4TerrainTiles = -99
            m_err = "Failed to convert " & (pFeatCount - cDone.Count) & " storage area features" & vbLf & _
                "You may have storage areas intersecting multiple tiles." & vbLf & _
                "TelnoVik requires that each storage area be completely contained in single tile."
        End If

        pProgressB.Hide()


        Exit Function

err:
        ' Reached only by GoTo err. It reports through ApErrorHandler and falls through into the
        ' shared cleanup.
        GeoRasNetConfig.ApErrorHandler(20001, "CalcElevationRangeWk4TerrainTiles", errmsg)
err1:
        If Not pFeatureCursor Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCursor) : pFeatureCursor = Nothing
        ' Stops any open edit session without saving, which drops the ranges stored for every tile
        ' so far.
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)

        CalcElevationRangeWk4TerrainTiles = Err.Number

        If Not pProgressB Is Nothing Then pProgressB.Hide()

        ' m_err receives the error description, unless the framework error message is "20000".
        ' Otherwise the raw error number and description are used.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then 'there was an error dcl in the called function
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim errdesc As String = Err.Description : m_err = errdesc

            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
        Exit Function
    End Function

#End Region

#Region "GeoRAS Geometric Private Methods"
    Private Sub SelectTrianglesInPoly(ByVal pTin As ITinAdvanced, ByVal pPoly As IPolygon)
    End Sub

    ''' <summary>
    ''' Returns the largest of three values by comparing the first two and then the third. For
    ''' example, 3, 7 and 5 give 7.
    ''' </summary>
    Private Function GetMax(ByVal d1 As Double, ByVal d2 As Double, ByVal d3 As Double) As Double
        Dim dRet As Double
        On Error GoTo Exitthis
        If d1 > d2 Then dRet = d1 Else dRet = d2
        If d3 > dRet Then dRet = d3
        GetMax = dRet
        Exit Function
Exitthis:
        MsgBox(Err.Number & ", " & Err.Description, , "GetMax")
    End Function
    ''' <summary>
    ''' Returns the smallest of three values in the same way. For example, 3, 7 and 5 give 3; on an
    ''' error it shows a message and returns 0.
    ''' </summary>
    Private Function GetMin(ByVal d1 As Double, ByVal d2 As Double, ByVal d3 As Double) As Double
        Dim dRet As Double
        On Error GoTo Exitthis
        If d1 < d2 Then dRet = d1 Else dRet = d2
        If d3 < dRet Then dRet = d3
        GetMin = dRet
        Exit Function

Exitthis:
        MsgBox(Err.Number & ", " & Err.Description, , "GetMin")

    End Function

#End Region

End Class
