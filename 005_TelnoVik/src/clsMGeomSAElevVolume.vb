' Builds elevation-area-volume rows for storage-area polygons from a terrain surface and stores
' them in an elevation-volume table. OnClick prepares the session and calls CalcElevationVolumeWp,
' which describes the needed layers and fields, shows frmEAVolume and passes the chosen layers to
' CalcElevationVolumeWk for one DEM or TIN, or to CalcElevationVolumeWk4TerrainTiles for a tile
' index. For each storage area the workers get slice elevations from SAElevVol, delete the area's
' old rows and store one row per slice. The values come from TIN partial volumes or from a masked
' DEM read by GetAreaAndVolume1. Failures return through m_err and the return value, and all table
' edits share one editor session that is saved only at the end.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>
''' The three GUID constants below are the COM identities of the class, its interface and its
''' events. ArcMap finds the registered command by the class ID, so changing one registers a
''' different component.
''' </summary>
<ComClass(clsMGeomSAElevVolume.ClassId, clsMGeomSAElevVolume.InterfaceId, clsMGeomSAElevVolume.EventsId)> _
Public Class clsMGeomSAElevVolume
    Inherits BaseCommand

#Region "GUID"
    Public Const ClassId As String = "391C2CE2-4992-4B2B-B615-3478753679F7"
    Public Const InterfaceId As String = "425E0690-50F0-483E-A9FD-C452852A7569"
    Public Const EventsId As String = "757A8A40-C063-4035-91AF-93CF594B0B37"
#End Region

#Region "Class Data"
    ''' <summary>
    ''' Application handle, taken from the hook in OnCreate or in Init. The document, status bar and
    ''' extensions are all reached through it, so it must be set before OnClick, Enabled or a worker
    ''' runs.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from ApConfigWork.Editor. The workers start an edit session with it on the
    ''' elevation-volume table's workspace. They end that session saving on success, or discarding
    ''' in their error handlers.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Text of the last worker failure. CalcElevationVolumeWp shows it in non-silent mode when a
    ''' worker returns a code other than 0 and 20000.
    ''' </summary>
    Private m_err As String
    ''' <summary>
    ''' Per-slice area and volume holders. The raster branches of the workers copy each slice's list
    ''' entries here before writing the row, and GetAreaAndVolume and GetAreaAndVolume1 reset them
    ''' to zero.
    ''' </summary>
    Private m_dSliceArea As Double
    Private m_dSliceVolume As Double
    ''' <summary>
    ''' Input form, created anew on every CalcElevationVolumeWp call and given the help file, help
    ''' topic and slice count before it is shown.
    ''' </summary>
    Private oFormInput As frmEAVolume
    ''' <summary>
    ''' Status bar and its step progressor as used by CalcElevationVolumeWk. The tile worker
    ''' declares locals with the same names and leaves these fields untouched.
    ''' </summary>
    Private pSbar As IStatusBar
    Private pPro As IStepProgressor
#End Region

#Region "COM Registration"
    ' Register ArcMap COM Category
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ' Adds the class to the ArcMap commands component category during COM registration, so the
        ' command can be placed on ArcMap toolbars and menus. Unreg below removes it again.
        MxCommands.Register(regKey)
    End Sub

    ' Unregister ArcMap COM Category
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' The caption, category, tooltip and help ID set here are what ArcMap shows for the command. A
    ''' failure is reported in a message box instead of being thrown, so the COM object is still
    ''' created.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_caption = "Elevation-Volume Data"
            MyBase.m_category = "GeoRasNet"
            MyBase.m_message = "Elevation-Volume Data"
            MyBase.m_toolTip = "Elevation-Volume Data"
            MyBase.m_name = "Elevation-Volume Data"
            MyBase.m_helpID = 43

            m_helpFile = GeoRasNetConfig.g_sHelpFileName

        Catch e As Exception
            MsgBox("ApCommand construction failure: " & e.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally

        End Try

    End Sub

    'An interop application handle is automatically provided by the ArcObjects Managed Runtime.
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap hook sets m_pApp. In any other host it stays Nothing, and Enabled
            ' then fails into its error handler and returns False.
            If (TypeOf hook Is IMxApplication) Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                ' Loads the TelnoVik.xml configuration as soon as the command is created. OnClick
                ' loads it again every time, and Init loads it only while g_bXmlLoaded is False.
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch e As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & e.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1L)
        Finally

        End Try

    End Sub

    ' Called when the user clicks on the command in the user interface
    Public Overrides Sub OnClick()
        ' The order matters. Configuration is reloaded, then the document and focus map are read
        ' again because either can change after OnCreate. Next the command stops if the document
        ' is unsaved, resolves the help topic, closes any open edit session and runs the
        ' calculation with messages shown. The Finally block still runs after Exit Sub or an
        ' error.
        Dim iValue As Integer
        Try
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            'make sure that the base map is saved
            Dim bReturn As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", MyBase.m_toolTip, False)
            If bReturn = False Then Exit Sub
            m_pEditor = ApConfigWork.Editor
            If GeoRasNetConfig.g_bXmlLoaded = False Then Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' Reads the help topic for the StorageAreasElevationVolumeData function from the
            ' configuration, passing the framework's default help-topic resource string as the
            ' fallback argument. An empty result is replaced by the caption on the next step.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "StorageAreasElevationVolumeData", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyDefaultHelpTopic), "", "")
            'Name of the accompanying layer to bring up the Help Topic
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", Me.m_caption, m_sHelpTopic))

            ' The workers call StartEditing on the elevation-volume table's workspace, so an edit
            ' session the user left open is closed first. Its edits are saved or discarded as the
            ' user answers.
            If (m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Storage Area Elevation-Volume") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else

                    m_pEditor.StopEditing(False)

                End If
            End If

            ' isilent 0 makes CalcElevationVolumeWp show the success or failure box itself. Its
            ' return code is not used here.
            iValue = CalcElevationVolumeWp(0, m_pApp)

        Catch e As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & e.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1L)
        Finally
            ' Because this runs in Finally, temporary rasters are cleared after success, after
            ' failure and after the early exits above, as long as the framework is loaded.
            If Not ApConfigWork.pApProgMgr Is Nothing Then ApConfigWork.pApProgMgr.pUtils.Try2RemoveTempRasters(Nothing, "")

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when ArcMap finds the 3D Analyst extension, or otherwise when it finds Spatial
    ''' Analyst. With neither, bReturn is still False, and any error, such as m_pApp being Nothing,
    ''' also gives False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            On Error GoTo errHandler

            'Check required extensions
            Dim bReturn As Boolean

            Dim pExtConfig As IExtensionConfig
            m_enabled = False
            'try 3-D extension
            If pExtConfig Is Nothing Then
                pExtConfig = CType(m_pApp.FindExtensionByName("3D Analyst"), IExtensionConfig)
            End If

            If Not pExtConfig Is Nothing Then       'it's 3D
                'make sure the 3D extension is enabled
                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    Return True
                Else
                    ' A found but disabled extension is switched on here, so the command enabling
                    ' itself also turns the extension on for the user.
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    Return True
                End If
            End If

            pExtConfig = Nothing
            If pExtConfig Is Nothing Then
                pExtConfig = CType(m_pApp.FindExtensionByName("Spatial Analyst"), IExtensionConfig)
            End If
            If Not pExtConfig Is Nothing Then       'it's SA
                'make sure the SA extension is enabled
                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    Return True
                Else
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    Return True
                End If
            End If
            Return bReturn

errHandler:
            Return False

        End Get

    End Property

    ''' <summary>
    ''' Sets m_pApp, the document, the focus map and the editor from a hook, and loads the
    ''' configuration if it is not loaded. The silent entry point and both workers call it so they
    ''' work without OnClick having run. Errors are shown as number and description and then
    ''' ignored.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo errHandler
        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        Exit Sub
errHandler:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)

    End Sub

    ''' <summary>
    ''' Entry point shared by OnClick, which passes isilent 0, and other callers, which pass 1. With
    ''' 1, Init is called with pApp first and the final success or failure box is not shown. Returns
    ''' 0 when the framework is not loaded, Err.Number at the end of the normal path, or the error
    ''' number from errHandler.
    ''' </summary>
    Public Function CalcElevationVolumeWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        Dim iValue As Integer
        Dim pApReturnDic As dCollection
        On Error GoTo errHandler
        If isilent = 1 Then
            Init(pApp)
        End If
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Return iValue
        End If

        ' Runs before g_bIsTiledPrePro and g_bIsTINPrePro are read below; those flags choose the
        ' terrain tag for the whole call.
        Call MiscUtil.GetPreProTerrainOptions()
        Dim resList As String
        Dim pApLayersDic As dCollection
        Dim pApLayers As ApLayers
        Dim idxErr As Integer
        Dim sTitle, sRasterDirectory, sRasterName, sLayerDefaultValues, sInLayers2Create, sLayerTemplates As String
        ' Tiled preprocessing wins and gives TerrainTiles. Otherwise g_bIsTINPrePro gives
        ' TerrainTin, and else TerrainDEM is used. Each list holds three comma-separated entries
        ' in the order storage area, terrain, elevation-volume table, and the lists below keep
        ' that order.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sInLayers2Create = "StorArea,TerrainTin,EV"
                sLayerDefaultValues = "1,1,0"
                sLayerTemplates = "0,0,2"
            Else
                sInLayers2Create = "StorArea,TerrainDEM,EV"
                sLayerDefaultValues = "1,1,0"
                sLayerTemplates = "0,0,2"
            End If
        Else
            sInLayers2Create = "StorArea,TerrainTiles,EV"
            sLayerDefaultValues = "1,1,0"
            sLayerTemplates = "0,0,2"
        End If
        'set the names of the output feature classes
        Dim sLayerTypes, sInLayers2Create2, sLayerDefaultValues2, sLayerPresentAndRequired, sLayerNames, sOutLayerNames As String
        ' Only the terrain entry differs between these branches, in its type code, layer names and
        ' tag. The storage-area and elevation-volume entries stay the same in all three.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sLayerTypes = "0,4,10"
                sInLayers2Create2 = "4,7,7"
                sLayerDefaultValues2 = ""  'storage area, Terrain tin, and ElevVolout layer names
                sLayerPresentAndRequired = "False,False,False"
                sOutLayerNames = "StorArea,TerrainTin,ElevVol"
                sLayerNames = "Storage Area, Terrain Tin, Elevation Volume Table"
                sRasterName = "StorArea,TerrainTin,ElevVol"

            Else
                sLayerTypes = "0,1,10"
                sInLayers2Create2 = "4,7,7"
                sLayerDefaultValues2 = ""  'storage area, Terrain DEM, and ElevVolout layer names
                sLayerPresentAndRequired = "False,False,False"
                sOutLayerNames = "StorArea,TerrainDEM,ElevVol"
                sLayerNames = "Storage Area, Terrain DEM, Elevation Volume Table"
                sRasterName = "StorArea,TerrainDEM,ElevVol"

            End If
        Else
            sLayerTypes = "0,0,10"
            sInLayers2Create2 = "4,4,7"
            sLayerDefaultValues2 = ""  'storage area, Terrain tiles, and ElevVolout layer names
            sLayerPresentAndRequired = "False,False,False"
            sOutLayerNames = "StorArea,TerrainTiles,ElevVol"
            sLayerNames = "Storage Area, Terrain Tiles, Elevation Volume Table"
            sRasterName = "StorArea,TerrainTiles,ElevVol"

        End If

        ' Packs the parallel layer lists into one ArrayList. The tags StorArea, TerrainTin,
        ' TerrainDEM, TerrainTiles and EV used here are the same strings the workers pass to
        ' GetApLayerByTagName.
        Dim cArlParams As ArrayList = MiscUtil.Layers2ArrayList(sInLayers2Create, sLayerDefaultValues, sLayerTemplates, sLayerTypes, sInLayers2Create2, sLayerDefaultValues2, sLayerPresentAndRequired, sOutLayerNames, sLayerNames, sRasterName)
        'Set parameter values
        sTitle = "Elevation-Volume Data"
        sRasterDirectory = GeoRasNetConfig.g_sHelpFileName
        idxErr = 0
        ' General parameters: dialog title, directory string, help topic, the error index as text
        ' ("0"), the focus map's element name and the configuration node name.
        Dim cArlParams2 As ArrayList = MiscUtil.Params2ArrayList(sTitle, sRasterDirectory, m_sHelpTopic, CStr(idxErr), ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))
        'layers 2 create parameters

        Dim cVblInputFNAliases2 As New Collection
        ' One string per field, beginning with the layer tag and then the field tag that the
        ' workers later pass to GetApFieldByTagName. StorArea needs HydroID, MinElev, MaxElev and
        ' UserElev, and EV needs SAID, Elevation, Volume and Area. The TerrainTiles fields are
        ' added only in tiled mode, because only then is that layer in the list.
        With cVblInputFNAliases2

            'Define layers 2 create
            'Storage area
            'Add hydroid field
            .Add("StorArea, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            'add min and max elevation
            .Add("StorArea, MinElev, 1, 2, 8, 3, 0, MinElev, MinElev, Minimum Elevation")
            .Add("StorArea, MaxElev, 1, 2, 8, 3, 0, MaxElev, MaxElev, Maximum Elevation")
            .Add("StorArea, UserElev, 0, 2, 8, 3, 0, UserElev, UserElev, User Elevation")

            'EV table
            .Add("EV, SAID, 0, 1, 8, 0, 0, SAID, SAID, SAID")
            .Add("EV, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")
            .Add("EV, Volume, 0, 2, 11, 1, 0, Volume, Volume,Volume")
            .Add("EV, Area, 0, 2, 11, 1, 0, Area, Area, Area")

            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If

        End With

        'Set the form properties
        oFormInput = New frmEAVolume
        oFormInput.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        oFormInput.m_sHelpTopic = m_sHelpTopic
        ' The slice count goes into the shared g_iSliceCount and into the form's SliceFactor. The
        ' workers call GetSliceCount again for each storage area instead of reading this value.
        GeoRasNetConfig.g_iSliceCount = GetSliceCount()
        oFormInput.SliceFactor = GeoRasNetConfig.g_iSliceCount
        'Call the modal wrapper
        pApLayersDic = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, cArlParams, cArlParams2, cVblInputFNAliases2, oFormInput, pApReturnDic)

        ' A Nothing dictionary is treated as a cancelled form. After ApErrorHandler, execution
        ' passes the End If and reaches errHandler, which shows a box unless g_oAppErr carries the
        ' user-cancel message "20000".
        If pApLayersDic Is Nothing Then
            'Cancelled form
            resList = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "Elevation-Volume", resList)
        Else
            'Retrieving layers to process
            pApLayers = CType(pApLayersDic.GetValue(CStr(0)), ApLayers)
            If pApLayers Is Nothing Then
                resList = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = CType(pApLayersDic.GetValue(CStr(1)), ApError)
                If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim sErrDiscrip As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrDiscrip & " " & resList, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
            Else
                'Call the function with the parameters and apLayers to perform the function
                If GeoRasNetConfig.g_bIsTiledPrePro = False Then
                    idxErr = CalcElevationVolumeWk(ApConfigWork.pApProgMgr, pApLayers, sTitle)
                Else
                    idxErr = CalcElevationVolumeWk4TerrainTiles(ApConfigWork.pApProgMgr, pApLayers, sTitle)

                End If

                ' A result of 20000 shows nothing. In non-silent mode, 0 shows the success box,
                ' and any other value, including -99 from the tile worker, shows m_err.
                If idxErr <> 20000 Then
                    If isilent = 0 Then
                        If idxErr = 0 Then

                            MsgBox("Elevation-Volume data calculated successfully!", MsgBoxStyle.OkOnly, sTitle)
                        Else
                            MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)

                        End If
                    End If
                End If
            End If

            ' Normal exit. Returning here keeps the errHandler block below from running after a
            ' completed run.
            Return Err.Number
        End If

errHandler:

        ' Reached by a runtime error or by the cancelled-form path above. It returns Err.Number
        ' and shows Err.Description unless g_oAppErr records a user cancel; without a g_oAppErr it
        ' shows the number and the description.
        iValue = Err.Number

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then ' Not user cancelled.
                Dim sErrDiscrip As String = Err.Description
                MsgBox(sErrDiscrip, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            'other errors
            MsgBox(CStr(Err.Number) + ", " + Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If

        Return iValue

    End Function

    ''' <summary>
    ''' Single-terrain worker. It checks the storage-area layer, builds one surface from the TIN or
    ''' DEM layer and resolves the field indexes. Then, for each selected storage area, or for all
    ''' of them when nothing is selected, it replaces that area's rows in the elevation-volume
    ''' table. Returns Err.Number, which is 0 when the loop completes, and leaves the failure text
    ''' in m_err.
    ''' </summary>
    Public Function CalcElevationVolumeWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        Dim pMouseCursor As IMouseCursor
        Dim idxErr As Integer

        'start error control
        Dim err_discrip As String
        Dim pCursor As IFeatureCursor
        Dim pTopoRaster As IRaster
        Dim pRasterLayer As IRasterLayer
        Dim pTinLayer As ITinLayer
        Dim pTinAd As ITinAdvanced2
        Dim pTinEdit As ITinEdit
        On Error GoTo errHandler
        'set the application for central error handler
        Init(ApConfigWork.pApProgMgr.pApp)
        ' The wait-cursor object is created only when debugging is off. The later SetCursor call
        ' checks the same flag, because the object is Nothing otherwise.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then

            pMouseCursor = New MouseCursor

        End If

        ' Each validation failure sets idxErr to 20003 and jumps to errReport. From there,
        ' execution reaches errHandler, which closes the cursor, discards edits and fills m_err.
        If cApLayers Is Nothing Then
            idxErr = 20003
            err_discrip = "Problem with the input layers,Operation cancelled!"
            GoTo errReport
        End If
        If cApLayers.Count = 0 Then
            idxErr = 20003
            err_discrip = "Problem with input layers,Operation cancelled!"
            GoTo errReport
        End If
        Dim pApStorAreaLayer, pApElevVolLayer As ApLayer

        pApStorAreaLayer = cApLayers.GetApLayerByTagName("StorArea")
        pApElevVolLayer = cApLayers.GetApLayerByTagName("EV")

        Dim pStorAreaFLayer As IFeatureLayer
        Dim pStorAreaFC As IFeatureClass
        Dim lngIndx As Integer
        Dim pApField As ApField
        pStorAreaFLayer = CType(pApStorAreaLayer.pLayer, IFeatureLayer)
        If pStorAreaFLayer.Valid = False Then
            idxErr = 20003
            err_discrip = "River layer is invalid."
            GoTo errReport
        End If
        pStorAreaFC = pStorAreaFLayer.FeatureClass

        If pStorAreaFC.FeatureCount(Nothing) = 0 Then
            idxErr = 20003
            err_discrip = "No features found in storage area layer."
            GoTo errReport
        End If

        pApField = pApStorAreaLayer.Fields.GetApFieldByTagName("HydroID")
        lngIndx = pStorAreaFC.FindField(pApField.Name)
        Dim iOID, iHydroId As Integer
        ' CheckHydroID result: 0 means processing continues, and -99 is reported as invalid
        ' HydroIDs. Any other value is the OID of a feature whose HydroID is null, and that OID is
        ' quoted in the message.
        iOID = MiscUtil.CheckHydroID(pStorAreaFC, lngIndx)

        If iOID = 0 Then
        ElseIf iOID = -99 Then
            idxErr = 20003
            err_discrip = "HydroID for storage area features are invalid."
            GoTo errReport
        Else
            idxErr = 20003
            err_discrip = "HydroID for storage area feature OID " + CStr(iOID) + " is null."
            GoTo errReport
        End If

        Dim pElevVolTable As ITable
        pElevVolTable = CType(pApElevVolLayer.pTable, ITable)
        Dim pSurface As ISurface
        Dim pApTerrainLayer As ApLayer

        'Verify which terrain representation is used.
        If GeoRasNetConfig.g_bIsTINPrePro Then
            pApTerrainLayer = cApLayers.GetApLayerByTagName("TerrainTin")
            pTinLayer = CType(pApTerrainLayer.pLayer, ITinLayer)
            pSurface = CType(pTinLayer.Dataset, ISurface)
        Else
            pApTerrainLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
            pRasterLayer = CType(pApTerrainLayer.pLayer, IRasterLayer)
            pTopoRaster = pRasterLayer.Raster
            pTopoRaster = pRasterLayer.Raster
            Dim pRasterSurface As New RasterSurface
            Dim pRasterBandCol As IRasterBandCollection
            pRasterBandCol = CType(pTopoRaster, IRasterBandCollection)
            pRasterSurface.RasterBand = pRasterBandCol.Item(0)
            pSurface = pRasterSurface
        End If

        Dim pApField1, pApField2, pApField3, pApField4 As ApField
        pApField1 = pApStorAreaLayer.Fields.GetApFieldByTagName("HydroID")
        pApField2 = pApStorAreaLayer.Fields.GetApFieldByTagName("MaxElev")
        pApField3 = pApStorAreaLayer.Fields.GetApFieldByTagName("MinElev")
        pApField4 = pApElevVolLayer.Fields.GetApFieldByTagName("SAID")
        Dim pApField5 As ApField
        pApField5 = pApElevVolLayer.Fields.GetApFieldByTagName("Elevation")
        Dim pApField6, pApField7 As ApField
        pApField6 = pApElevVolLayer.Fields.GetApFieldByTagName("Area")
        pApField7 = pApElevVolLayer.Fields.GetApFieldByTagName("Volume")

        Dim pApField8b As ApField
        pApField8b = pApStorAreaLayer.Fields.GetApFieldByTagName("UserElev")

        Dim iUserElevId, iSAID, iMaxElevId, iMinElevId, iElevId, iAreaId, iVolumeId As Integer
        ' FindField returns -1 when the name is not in the feature class or table, so these
        ' indexes rely on the field names that the framework resolves for each tag.
        iUserElevId = pStorAreaFC.FindField(pApField8b.Name)
        iHydroId = pStorAreaFC.FindField(pApField1.Name)
        iMaxElevId = pStorAreaFC.FindField(pApField2.Name)
        iMinElevId = pStorAreaFC.FindField(pApField3.Name)
        iSAID = pElevVolTable.FindField(pApField4.Name)
        iElevId = pElevVolTable.FindField(pApField5.Name)
        iAreaId = pElevVolTable.FindField(pApField6.Name)
        iVolumeId = pElevVolTable.FindField(pApField7.Name)

        Dim iMaxFeatures As Integer

        'Collect selected features in sa layer
        Dim pSAFSel As IFeatureSelection
        Dim pSelectionSet As ISelectionSet

        pSAFSel = CType(pStorAreaFLayer, IFeatureSelection)
        pSelectionSet = pSAFSel.SelectionSet
        Dim pStorAreaFeature As IFeature

        'If no SA is selected, then proess all features.
        'Otherwise, process only selected features.
        If pSelectionSet.Count > 0 Then
            pSelectionSet.Search(Nothing, False, pCursor)
            iMaxFeatures = pSelectionSet.Count
        Else
            pCursor = pStorAreaFC.Search(Nothing, False)
            iMaxFeatures = pStorAreaFC.FeatureCount(Nothing)
        End If
        pSbar = m_pApp.StatusBar()
        pPro = pSbar.ProgressBar
        pPro.Show()
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then

            pMouseCursor.SetCursor(2)

        End If

        m_pApp.StatusBar.Message(0) = "Calculating Elevation Range for Storage Area..."

        Dim pDataSet As IDataset = CType(pElevVolTable, IDataset)
        Dim pWorkspace As IWorkspace = pDataSet.Workspace
        ' One edit session on the elevation-volume table's workspace covers every delete and every
        ' row insert below. StopEditing(True) after the loop saves it, and errHandler discards it,
        ' so a failure or cancel part-way leaves the table as it was before the run.
        m_pEditor.StartEditing(pWorkspace)

        Dim pMxApp As IMxApplication = CType(m_pApp, IMxApplication)
        'Set up a cancel tracker.
        Dim pTrackCancel As ITrackCancel = New CancelTracker()
        Dim pApMisc As New ApUtilsGen 'general simple functions
        Dim dZUser, dZMin, dZMax As Double

        ' StartInMemoryEditing lets AddShape below change the TIN in memory only. The same
        ' in-memory TIN collects the outlines of every storage area processed in this run.
        If GeoRasNetConfig.g_bIsTINPrePro Then

            'if it is a tin, then we need to do add features in memory to do the selection 
            Dim pGDS As IGeoDataset = CType(pTinLayer.Dataset, IGeoDataset)
            pTinAd = CType(pGDS, ITinAdvanced2)
            Dim pTinFeatureEdit As ITinFeatureEdit = CType(pTinAd, ITinFeatureEdit)
            pTinFeatureEdit.StartInMemoryEditing()
            pTinEdit = CType(pTinFeatureEdit, ITinEdit)
        End If

        ' A value of 0 makes SAElevVol space the slice elevations evenly; any other value spaces
        ' them geometrically.
        Dim _sliceFactor As Double = modGlobals.g_sliceFactor4StorageArea

        iMaxFeatures = 0

        pStorAreaFeature = pCursor.NextFeature()
        Do While Not pStorAreaFeature Is Nothing
            If pTrackCancel.Continue = False Then
                idxErr = 20000
                err_discrip = "Operation cancelled by the user!"
                GoTo errReport
            End If

            iMaxFeatures = iMaxFeatures + 1

            pPro.Message = "Calculating Elevation-Volume data for storage area OID " + CStr(pStorAreaFeature.OID) + " ... Hit Esc to Cancel"
            'Check if area id field is null
            If MiscUtil.IsDataNull(pStorAreaFeature, iHydroId) Then
                idxErr = 20000
                err_discrip = vbNewLine + "HydroID attribute is not defined" + vbNewLine + "for Storage Area OID = " + CStr(pStorAreaFeature.OID)
                GoTo errReport
            End If

            'First, delete all records in elev vol table having same sa id
            Dim pQueryFilter As IQueryFilter = New QueryFilter
            ' The rows of a storage area are keyed by SAID equal to its HydroID. The value is
            ' concatenated without quotes, so the clause expects a numeric field.
            pQueryFilter.WhereClause = pApField4.Name & " = " & pStorAreaFeature.Value(iHydroId)
            ' Removing the earlier rows first makes a rerun replace a storage area's curve instead
            ' of adding a second set of rows.
            pElevVolTable.DeleteSearchedRows(pQueryFilter)

            ' MinElev and MaxElev of the storage-area feature bound every slice, so both must be
            ' non-null.
            If MiscUtil.IsDataNull(pStorAreaFeature, iMinElevId) Or MiscUtil.IsDataNull(pStorAreaFeature, iMaxElevId) Then
                idxErr = 20000
                err_discrip = vbLf + "You must calculate maximum and minimum elevation" + vbLf + "before you use this tool!"
                GoTo errReport
            End If
            dZMin = CDbl(pStorAreaFeature.Value(iMinElevId))
            dZMax = CDbl(pStorAreaFeature.Value(iMaxElevId))

            'modify the zmax based on the User's input
            If modGlobals.g_StorageAreaElevCheckbox Then
                'Check if the user elevation is null
                If MiscUtil.IsDataNull(pStorAreaFeature, iUserElevId) Then
                    idxErr = 20000
                    err_discrip = vbLf + "User elevation for storage area OID " + CStr(pStorAreaFeature.OID) + " is invalid!"
                    GoTo errReport
                Else
                    dZUser = CDbl(pStorAreaFeature.Value(iUserElevId))
                    If dZUser > dZMin And dZUser < dZMax Then
                        dZMax = dZUser

                    Else
                        idxErr = 20000
                        err_discrip = vbLf + "User elevation for storage area OID " + CStr(pStorAreaFeature.OID) + " is invalid!"
                        GoTo errReport
                    End If

                End If
            End If

            'set up the progressor before processing the storage area
            Dim iSteps2Do As Double, iCount As Integer
            ' n slices give n + 1 rows, for slice indexes 0 to n, so the progressor range runs
            ' from 0 to n.
            iSteps2Do = GetSliceCount()
            pPro.MaxRange = CInt(iSteps2Do)
            pPro.MinRange = 0
            pPro.StepValue = 1
            pPro.Position = 0

            If GeoRasNetConfig.g_bIsTINPrePro Then
                ' Adds the storage-area outline to the TIN as mass points, so the triangulation
                ' gains nodes on the boundary before the selection step.
                pTinEdit.AddShape(pStorAreaFeature.Shape, ESRI.ArcGIS.Geodatabase.esriTinSurfaceType.esriTinMassPoint, 0)
                Dim pTinSel As ITinSelection
                pTinSel = CType(pTinAd, ITinSelection)
                pTinSel.ClearSelection(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinTriangle)
                ' Triangles that cross the polygon boundary are not selected, which is why the
                ' outline is inserted first. Only the selected triangles enter the partial volume
                ' and area below.
                pTinSel.SelectByArea(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinTriangle, CType(pStorAreaFeature.ShapeCopy, IPolygon), True, True, ESRI.ArcGIS.Geodatabase.esriTinSelectionType.esriTinCompletelyWithin)
                Dim pEnumTr As IEnumTinTriangle
                pEnumTr = CType(pTinSel.GetSelection(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinTriangle), IEnumTinTriangle)
                'Extract the storage area polygon
                Dim pTinSurface As ITinSurface
                pTinSurface = CType(pSurface, ITinSurface)
                Dim alElevList As ArrayList
                ' Gives one elevation per row, from MinElev at index 0 to the top elevation at
                ' index n, read in order by the loop.
                alElevList = SAElevVol(dZMin, dZMax, CInt(iSteps2Do), _sliceFactor)

                Dim dInterval As Double = (dZMax - dZMin) / iSteps2Do, dZVal As Double
                dZVal = dZMin
                For iCount = 0 To CInt(iSteps2Do)
                    'create new rows in the layer
                    dZVal = CDbl(alElevList(iCount))
                    pPro.Message = "Slice " + CStr(iCount) + ": Calculating Elevation-Volume data for storage area OID " + CStr(pStorAreaFeature.OID) + " ... Hit Esc to Cancel"
                    pPro.Step()
                    Dim dA1, dV1, dV2 As Double
                    dA1 = 0
                    dV1 = 0
                    dV2 = 0

                    ' Takes the volume and area of the selected triangles below the plane at
                    ' dZVal. dV1 and dA1 go into the row, and dV2 is not stored.
                    pTinSurface.GetPartialVolumeAndArea(dZVal, ESRI.ArcGIS.Geodatabase.esriPlaneReferenceType.esriPlaneReferenceBelow, pEnumTr, dV1, dV2, dA1)

                    ' The first row sits at MinElev. Its volume is written as 0 whatever the
                    ' surface returns, while its area is kept.
                    If iCount = 0 Then dV1 = 0 'top part of the slice is set to zero for the first row.
                    Dim pElevVolRow As IRow
                    pElevVolRow = pElevVolTable.CreateRow()
                    pElevVolRow.Value(iSAID) = pStorAreaFeature.Value(iHydroId)
                    pElevVolRow.Value(iElevId) = dZVal
                    pElevVolRow.Value(iVolumeId) = dV1
                    pElevVolRow.Value(iAreaId) = dA1
                    'Store the row
                    pElevVolRow.Store()
                Next

                'clear selection
                pTinSel.ClearSelection(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinTriangle)
            Else

                'Extract the storage area polygon
                Dim pTopoGDS As IGeoDataset
                pTopoGDS = CType(pTopoRaster, IGeoDataset)
                Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon
                pPolygon = CType(pStorAreaFeature.Shape, ESRI.ArcGIS.Geometry.IPolygon)
                Dim pRasterClip As IGeoDataset, pEnvelope As IEnvelope, pRasterAnalysisEnv As IRasterAnalysisEnvironment

                ' The polygon's envelope becomes the analysis extent, and it is made the default
                ' environment for later raster operations.
                pEnvelope = pPolygon.Envelope

                'Set analysis environment extents
                pRasterAnalysisEnv = Nothing
                pRasterAnalysisEnv = New RasterAnalysis
                pRasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pEnvelope)
                'Set the analysis environment workspace
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                Dim pExOp As IExtractionOp
                pExOp = New RasterExtractionOp

                pPro.Message = "Extracting raster for storage area OID " + CStr(pStorAreaFeature.OID)
                ' The DEM is clipped to the exact polygon, so cells outside the storage area
                ' but inside its envelope are NoData and are skipped by GetAreaAndVolume1. A
                ' failed clip raises its error and goes to errHandler.
                pRasterClip = ExtractUsingGP(CType(pRasterLayer, ILayer), pPolygon, pStorAreaFC)
                Dim pRasterBandCol As IRasterBandCollection
                pRasterBandCol = CType(pRasterClip, IRasterBandCollection)

                Dim pRasBand As IRasterBand = pRasterBandCol.Item(0)

                Dim pRasSurface As ISurface
                Dim pRasterSurface As New RasterSurface
                pRasterSurface.RasterBand = pRasBand
                'Set variable to the surface interface
                pRasSurface = CType(pRasterSurface, ISurface)

                Dim alElevList As ArrayList
                alElevList = SAElevVol(dZMin, dZMax, CInt(iSteps2Do), _sliceFactor)

                Dim dInterval As Double = (dZMax - dZMin) / iSteps2Do, dZVal As Double
                dZVal = dZMin
                Dim areaList As New ArrayList, volList As New ArrayList

                ' Reads the clipped DEM once and fills areaList and volList with one value per
                ' entry of alElevList, in the same order, so item iCount matches elevation iCount.
                ' The Boolean result is not checked; if the lists come back short, the Item call
                ' raises and errHandler takes over.
                GetAreaAndVolume1(pRasterClip, dZVal, 1, alElevList, areaList, volList)
                For iCount = 0 To CInt(iSteps2Do)
                    pPro.Message = "Slice " + CStr(iCount) + ": Calculating Elevation-Volume data for storage area OID " + CStr(pStorAreaFeature.OID) + " ... Hit Esc to Cancel"
                    dZVal = CDbl(alElevList(iCount))
                    pPro.Step()
                    Dim dA1, dV1, dV2 As Double
                    dA1 = 0
                    dV1 = 0
                    dV2 = 0

                    ' The list values are already multiplied by the cell area. The first slice
                    ' keeps its area, but its volume is written as 0 below.
                    m_dSliceArea = CDbl(areaList.Item(iCount))
                    m_dSliceVolume = CDbl(volList.Item(iCount))

                    If iCount = 0 Then
                        dV1 = 0 'top part of the slice is set to zero for the first row.
                    Else
                        dV1 = m_dSliceVolume
                    End If
                    dA1 = m_dSliceArea
                    Dim pElevVolRow As IRow
                    pElevVolRow = pElevVolTable.CreateRow()
                    pElevVolRow.Value(iSAID) = pStorAreaFeature.Value(iHydroId)
                    pElevVolRow.Value(iElevId) = dZVal
                    pElevVolRow.Value(iVolumeId) = dV1
                    pElevVolRow.Value(iAreaId) = dA1
                    'Store the row
                    pElevVolRow.Store()
                Next
            End If
            pStorAreaFeature = pCursor.NextFeature()

        Loop

        'Release the cursor
        If Not (pCursor Is Nothing) Then
            ' Releasing the COM cursor frees the read cursor on the storage-area class before the
            ' edit session is saved.
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        'Stop editing
        m_pEditor.StopEditing(True)

        ' Restores the layer's original selection on the map once all rows are written.
        MiscUtil.ResetMapSelection(pSelectionSet, pStorAreaFLayer, m_pMXDoc)

        CalcElevationVolumeWk = Err.Number
        pPro.Hide()

        ' Skips the error labels on success.
        Exit Function

errReport:
        ' The validation and cancel paths arrive here, and execution then reaches errHandler.
        GeoRasNetConfig.ApErrorHandler(20001, "CalcElevationVolumeWk", err_discrip)

errHandler:

        'Release the cursor
        If Not (pCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        ' Any pending edits are discarded, so the table keeps its state from before this run.
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        CalcElevationVolumeWk = Err.Number
        pPro.Hide()

        ' A g_oAppErr whose message is "20000" marks a user cancel and leaves m_err unchanged.
        ' Otherwise m_err receives Err.Description, or the number and the description when there
        ' is no g_oAppErr.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then 'Not user cancelled.
                err_discrip = Err.Description
                m_err = err_discrip
            End If
        Else
            'other errors
            m_err = CStr(Err.Number) + ", " + Err.Description

        End If

        Exit Function
    End Function

    ''' <summary>
    ''' Tiled worker. It walks every tile of the TerrainTiles layer and opens the tile's DEM or TIN
    ''' from its TileDirectory and TileName. It then processes each storage area that the tile
    ''' contains. The map selection is restored at the end but does not limit which storage areas
    ''' are processed. cDone collects the OIDs handled, so storage areas that no tile contains make
    ''' the function return -99 with a count in m_err.
    ''' </summary>
    Public Function CalcElevationVolumeWk4TerrainTiles(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        Dim pRaster As IRaster
        Dim pFeatureCursor As IFeatureCursor
        ' The local progressor, and the local status bar declared later, shadow the class fields.
        ' This worker's progress display therefore never touches the fields used by
        ' CalcElevationVolumeWk.
        Dim pPro As IStepProgressor
        Dim iTerrainTypeId, iBuild, iTopoName As Integer
        Dim pTerrainTileFC As IFeatureClass
        Dim pTileCursor As IFeatureCursor
        Dim pTin As ITin
        Dim pTinEdit As ITinEdit
        Dim err_discrip As String
        Dim pMouseCursor As IMouseCursor = Nothing
        Dim idxErr, iCount As Integer

        'start error control
        On Error GoTo errHandler
        'set the application for central error handler
        Init(ApConfigWork.pApProgMgr.pApp)
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then

            pMouseCursor = New MouseCursor

        End If

        If cApLayers Is Nothing Then
            idxErr = 20003
            err_discrip = "Problem with the input layers,Operation cancelled!"
            GoTo errReport
        End If
        If cApLayers.Count = 0 Then
            idxErr = 20003
            err_discrip = "Problem with input layers,Operation cancelled!"
            GoTo errReport
        End If
        Dim pApStorAreaLayer, pApElevVolLayer As ApLayer

        pApStorAreaLayer = cApLayers.GetApLayerByTagName("StorArea")
        pApElevVolLayer = cApLayers.GetApLayerByTagName("EV")
        Dim pStorAreaFLayer As IFeatureLayer
        Dim pStorAreaFC As IFeatureClass
        Dim lngIndx As Integer
        Dim pApField As ApField
        pStorAreaFLayer = CType(pApStorAreaLayer.pLayer, IFeatureLayer)
        If pStorAreaFLayer.Valid = False Then
            idxErr = 20003
            err_discrip = "River layer is invalid."
            GoTo errReport
        End If
        pStorAreaFC = pStorAreaFLayer.FeatureClass

        If pStorAreaFC.FeatureCount(Nothing) = 0 Then
            idxErr = 20003
            err_discrip = "No features found in storage area layer."
            GoTo errReport
        End If

        pApField = pApStorAreaLayer.Fields.GetApFieldByTagName("HydroID")
        lngIndx = pStorAreaFC.FindField(pApField.Name)
        Dim iOID, iHydroId As Integer
        iOID = MiscUtil.CheckHydroID(pStorAreaFC, lngIndx)

        If iOID = 0 Then
        ElseIf iOID = -99 Then
            idxErr = 20003
            err_discrip = "HydroID for storage area features are invalid."
            GoTo errReport
        Else
            idxErr = 20003
            err_discrip = "HydroID for storage area feature OID " + CStr(iOID) + " is null."
            GoTo errReport
        End If

        Dim pElevVolTable As ITable
        pElevVolTable = CType(pApElevVolLayer.pTable, ITable)

        Dim pSurface As ISurface

        Dim pApField1, pApField2, pApField8, pApField9 As ApField
        pApField1 = pApStorAreaLayer.Fields.GetApFieldByTagName("HydroID")
        pApField2 = pApStorAreaLayer.Fields.GetApFieldByTagName("MaxElev")
        pApField8 = pApStorAreaLayer.Fields.GetApFieldByTagName("MinElev")
        pApField9 = pApElevVolLayer.Fields.GetApFieldByTagName("SAID")
        Dim pApField5 As ApField
        pApField5 = pApElevVolLayer.Fields.GetApFieldByTagName("Elevation")
        Dim pApField6, pApField7 As ApField
        pApField6 = pApElevVolLayer.Fields.GetApFieldByTagName("Area")
        pApField7 = pApElevVolLayer.Fields.GetApFieldByTagName("Volume")
        Dim pApField8b As ApField
        pApField8b = pApStorAreaLayer.Fields.GetApFieldByTagName("UserElev")

        Dim iUserElevId, iSAID, iMaxElevId, iMinElevId, iElevId, iAreaId, iVolumeId As Integer
        iUserElevId = pStorAreaFC.FindField(pApField8b.Name)
        iHydroId = pStorAreaFC.FindField(pApField1.Name)
        iMaxElevId = pStorAreaFC.FindField(pApField2.Name)
        iMinElevId = pStorAreaFC.FindField(pApField8.Name)
        iSAID = pElevVolTable.FindField(pApField9.Name)
        iElevId = pElevVolTable.FindField(pApField5.Name)
        iAreaId = pElevVolTable.FindField(pApField6.Name)
        iVolumeId = pElevVolTable.FindField(pApField7.Name)

        Dim iMaxFeatures As Integer

        'Collect selected features in sa layer
        Dim pSAFSel As IFeatureSelection
        Dim pSelectionSet As ISelectionSet

        pSAFSel = CType(pStorAreaFLayer, IFeatureSelection)
        pSelectionSet = pSAFSel.SelectionSet

        Dim pSbar As IStatusBar = m_pApp.StatusBar
        pPro = pSbar.ProgressBar
        pPro.Show()

        Dim pApField3 As ApField, pApField4 As ApField, pApTerrainLayer As ApLayer
        Dim pTerrainTilesLayer As IFeatureLayer
        Dim pTileFeature As IFeature
        Dim sRasterDirectory, sRasterName As String
        Dim iTerrainType, iTileCount As Integer

        ' The dispatcher calls this worker only in tiled mode. In that mode the tile feature
        ' class, its cursor and the three tile field indexes are set up here.
        If GeoRasNetConfig.g_bIsTiledPrePro Then
            'get the topo layer
            pApTerrainLayer = cApLayers.GetApLayerByTagName("TerrainTiles")
            pTerrainTilesLayer = CType(pApTerrainLayer.pLayer, IFeatureLayer)
            If pTerrainTilesLayer.Valid = False Then
                err_discrip = "Terrain Tile feature layer invalid."
                idxErr = 20003
                GoTo errReport
            End If

            pTerrainTileFC = pTerrainTilesLayer.FeatureClass
            If pTerrainTileFC.FeatureCount(Nothing) = 0 Then
                idxErr = 20003
                err_discrip = "No features found in terrain tile layer."
                GoTo errReport
            End If
            ' Non-recycling cursor over all tiles. The loop below reads exactly FeatureCount
            ' features from it, one per pass.
            pTileCursor = pTerrainTileFC.Search(Nothing, False)
            pApField4 = pApTerrainLayer.Fields.GetApFieldByTagName("TileDirectory")
            iBuild = pTerrainTileFC.FindField(pApField4.Name)
            pApField3 = pApTerrainLayer.Fields.GetApFieldByTagName("TileName")
            iTopoName = pTerrainTileFC.FindField(pApField3.Name)
            pApField = pApTerrainLayer.Fields.GetApFieldByTagName("TerrainType")
            iTerrainTypeId = pTerrainTileFC.FindField(pApField.Name)

            iTileCount = pTerrainTileFC.FeatureCount(Nothing)
        Else
            iTileCount = 1
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then

            pMouseCursor.SetCursor(2)

        End If

        m_pApp.StatusBar.Message(0) = "Calculating Elevation Range for Storage Area..."

        Dim pGDS As IGeoDataset
        Dim pStorAreaFeature As IFeature
        Dim pDataSet As IDataset = CType(pElevVolTable, IDataset)
        Dim pWorkspace As IWorkspace = pDataSet.Workspace
        m_pEditor.StartEditing(pWorkspace)

        Dim dZMax, dZMin, dZVal As Double
        Dim pMxApp As IMxApplication = CType(m_pApp, IMxApplication)
        'Set up a cancel tracker.
        Dim pTrackCancel As ITrackCancel = New CancelTracker()
        Dim pApMisc As New ApUtilsGen()
        Dim pTinFeatureEdit As ITinFeatureEdit

        Dim alElevList As ArrayList = Nothing
        Dim iProfilePtDone As Integer = 0
        Dim pSpatialFilter As ISpatialFilter
        Dim cDone As New Collection
        ' One pass per tile. Each pass replaces pSurface, and for a TIN it starts in-memory
        ' editing on that tile's TIN.
        For iProfilePtDone = 0 To iTileCount - 1

            pTileFeature = pTileCursor.NextFeature()

            'give the information needed to open the raster
            sRasterDirectory = CStr(pTileFeature.Value(iBuild))
            sRasterName = CStr(pTileFeature.Value(iTopoName))

            ' TerrainType 0 opens a raster with GetRaster, and any other value goes through
            ' OpenTin. The per-area step below, however, treats only 1 as a TIN.
            iTerrainType = CInt(pTileFeature.Value(iTerrainTypeId))

            If iTerrainType = 0 Then
                ' A tile raster that cannot be opened stops the whole run, with its directory and
                ' name in the message.
                pRaster = MiscUtil.GetRaster(sRasterDirectory, sRasterName)
                If pRaster Is Nothing Then
                    idxErr = 20000
                    err_discrip = "Failed to open GRID at following location:" + vbLf + "Directory: " + sRasterDirectory + vbLf + "Name: " + sRasterName
                    GoTo errReport
                End If
                Dim pRasterSurface As New RasterSurface
                Dim pRasterBandCol As IRasterBandCollection
                pRasterBandCol = CType(pRaster, IRasterBandCollection)
                pRasterSurface.RasterBand = pRasterBandCol.Item(0)
                pSurface = pRasterSurface

            Else 'if the terrain format is TIN

                'Open the tin
                pTin = dbUtil.OpenTin(sRasterDirectory, sRasterName)
                pGDS = CType(pTin, IGeoDataset)
                pSurface = CType(pGDS, ISurface)

                pTinFeatureEdit = CType(pTin, ITinFeatureEdit)
                pTinFeatureEdit.StartInMemoryEditing()
                pTinEdit = CType(pTinFeatureEdit, ITinEdit)
            End If

            'Use a spatial filter to select the storage areas contained in the tile
            pSpatialFilter = New SpatialFilter
            ' Contains keeps only storage areas that lie wholly inside this tile. An area that
            ' crosses a tile edge is processed by no tile and is counted as not converted after
            ' the loop (cDone holds the OIDs done). An area inside two overlapping tiles is
            ' written twice, and the delete before writing leaves the rows from the later tile.
            With pSpatialFilter
                .Geometry = pTileFeature.Shape
                .GeometryField = UCase(pStorAreaFC.ShapeFieldName)
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains

            End With

            pFeatureCursor = pStorAreaFC.Search(pSpatialFilter, False)

            Dim _sliceFactor As Double = modGlobals.g_sliceFactor4StorageArea

            Dim pRasSurface As ISurface
            Dim pPolygon1 As ESRI.ArcGIS.Geometry.IPolygon, pGDS1 As IGeoDataset
            Dim pRasterClip As IGeoDataset, pEnvelope As IEnvelope, pRasterAnalysisEnv As IRasterAnalysisEnvironment
            Dim pTinSurface As ITinSurface, pTinSel As ITinSelection
            Dim pEnumTr As IEnumTinTriangle, iSteps2Do, dInterval As Double
            Dim dA1, dV1, dV2 As Double

            iMaxFeatures = 0
            pStorAreaFeature = pFeatureCursor.NextFeature()
            Do While Not pStorAreaFeature Is Nothing
                If pTrackCancel.Continue = False Then
                    idxErr = 20000
                    err_discrip = "Operation cancelled by the user!"
                    GoTo errReport
                End If

                iMaxFeatures = iMaxFeatures + 1
                ' OIDs go into cDone keyed by their text. The Contains check avoids the
                ' duplicate-key error that Collection.Add raises when two overlapping tiles both
                ' contain the same storage area.
                If Not cDone.Contains(CStr(pStorAreaFeature.OID)) Then cDone.Add(pStorAreaFeature.OID, CStr(pStorAreaFeature.OID))

                pPro.Message = "Calculating Elevation-Volume data for storage area OID " + CStr(pStorAreaFeature.OID) + " ... Hit Esc to Cancel"
                'Check if area id field is null
                If MiscUtil.IsDataNull(pStorAreaFeature, iHydroId) Then
                    idxErr = 20000
                    err_discrip = vbNewLine + "HydroID attribute is not defined" + vbNewLine + "for Storage Area OID = " + CStr(pStorAreaFeature.OID)
                    GoTo errReport
                End If

                'First, delete all records in elev vol table having same sa id
                Dim pQueryFilter As IQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = pApField9.Name & " = " & pStorAreaFeature.Value(iHydroId)
                ' Same delete-before-write rule as the single-terrain worker, done here through
                ' the framework's Try2RemoveRecords.
                pApProgMgr.pUtils.Try2RemoveRecords(pElevVolTable, pQueryFilter)

                If MiscUtil.IsDataNull(pStorAreaFeature, iMinElevId) Or MiscUtil.IsDataNull(pStorAreaFeature, iMaxElevId) Then
                    idxErr = 20000
                    err_discrip = vbLf + "You must calculate maximum and minimum elevation" + vbLf + "before you use this tool!"
                    GoTo errReport
                End If
                dZMin = CDbl(pStorAreaFeature.Value(iMinElevId))
                dZMax = CDbl(pStorAreaFeature.Value(iMaxElevId))

                'modify the zmax based on the User's input
                Dim dZUser As Double
                If modGlobals.g_StorageAreaElevCheckbox Then
                    'Check if the user elevation is null
                    If MiscUtil.IsDataNull(pStorAreaFeature, iUserElevId) Then
                        idxErr = 20000
                        err_discrip = vbLf + "User elevation for storage area OID " + CStr(pStorAreaFeature.OID) + " is invalid!"
                        GoTo errReport
                    Else
                        dZUser = CDbl(pStorAreaFeature.Value(iUserElevId))
                        If dZUser > dZMin And dZUser < dZMax Then
                            dZMax = dZUser
                        Else
                            idxErr = 20000
                            err_discrip = vbLf + "User elevation for storage area OID " + CStr(pStorAreaFeature.OID) + " is invalid!"
                            GoTo errReport
                        End If

                    End If
                End If

                ' The slice count and progressor are reset for each storage area, as in the
                ' single-terrain worker.
                iSteps2Do = GetSliceCount()
                pPro.MaxRange = CInt(iSteps2Do)
                pPro.MinRange = 0
                pPro.StepValue = 1
                pPro.Position = 0

                If iTerrainType = 1 Then 'if it is a tin, then we need to do add features in memory to do the selection 

                    pTinEdit.AddShape(pStorAreaFeature.Shape, ESRI.ArcGIS.Geodatabase.esriTinSurfaceType.esriTinMassPoint, 0)
                    ' Same boundary insertion and completely-within triangle selection as the
                    ' single-terrain worker, applied through SelectTrianglesInPoly to the current
                    ' tile's TIN.
                    SelectTrianglesInPoly(CType(pTin, ITinAdvanced), CType(pStorAreaFeature.Shape, IPolygon))
                    pTinSel = CType(pTin, ITinSelection)

                    pEnumTr = CType(pTinSel.GetSelection(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinTriangle), IEnumTinTriangle)
                    pTinSurface = CType(pSurface, ITinSurface)

                    alElevList = SAElevVol(dZMin, dZMax, CInt(iSteps2Do), _sliceFactor)

                    dInterval = (dZMax - dZMin) / iSteps2Do
                    dZVal = dZMin
                    For iCount = 0 To CInt(iSteps2Do)
                        'create new rows in the layer
                        dZVal = CDbl(alElevList(iCount))
                        pPro.Step()
                        dA1 = 0
                        dV1 = 0
                        dV2 = 0

                        pTinSurface.GetPartialVolumeAndArea(dZVal, ESRI.ArcGIS.Geodatabase.esriPlaneReferenceType.esriPlaneReferenceBelow, pEnumTr, dV1, dV2, dA1)

                        If iCount = 0 Then dV1 = 0 'top part of the slice is set to zero for the first row.
                        Dim pElevVolRow As IRow
                        pElevVolRow = pElevVolTable.CreateRow()
                        pElevVolRow.Value(iSAID) = pStorAreaFeature.Value(iHydroId)
                        pElevVolRow.Value(iElevId) = dZVal
                        pElevVolRow.Value(iVolumeId) = dV1
                        pElevVolRow.Value(iAreaId) = dA1
                        'Store the row
                        pElevVolRow.Store()
                    Next

                    'clear selection
                    pTinSel.ClearSelection(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinTriangle)

                Else

                    pGDS1 = CType(pRaster, IGeoDataset)
                    pPolygon1 = CType(pStorAreaFeature.Shape, ESRI.ArcGIS.Geometry.IPolygon)
                    pEnvelope = pPolygon1.Envelope

                    'Set analysis environment extents
                    pRasterAnalysisEnv = New RasterAnalysis
                    pRasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pEnvelope)
                    'Set the analysis environment workspace
                    pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                    Dim pExOp As IExtractionOp
                    pExOp = New RasterExtractionOp

                    ' The tile's raster is clipped by its path on disk, not by a map layer, using
                    ' the ExtractUsingGP overload that takes a string.
                    pRasterClip = ExtractUsingGP(System.IO.Path.Combine(sRasterDirectory, sRasterName), pPolygon1, pStorAreaFC)
                    Dim pRasterBandCol1 As IRasterBandCollection
                    pRasterBandCol1 = CType(pRasterClip, IRasterBandCollection)

                    Dim pRasBand1 As IRasterBand = pRasterBandCol1.Item(0)

                    Dim pRasterSurface As New RasterSurface
                    pRasterSurface.RasterBand = pRasBand1
                    pRasSurface = CType(pRasterSurface, ISurface)

                    alElevList = SAElevVol(dZMin, dZMax, CInt(iSteps2Do), _sliceFactor)

                    dInterval = (dZMax - dZMin) / iSteps2Do
                    dZVal = dZMin
                    Dim areaList As New ArrayList, volList As New ArrayList
                    GetAreaAndVolume1(pRasterClip, dZVal, 1, alElevList, areaList, volList)
                    For iCount = 0 To CInt(iSteps2Do)
                        pPro.Message = "Slice " + CStr(iCount) + ": Calculating Elevation-Volume data for storage area OID " + CStr(pStorAreaFeature.OID) + " ... Hit Esc to Cancel"
                        dZVal = CDbl(alElevList(iCount))
                        pPro.Step()
                        dA1 = 0
                        dV1 = 0
                        dV2 = 0

                        m_dSliceArea = CDbl(areaList.Item(iCount))
                        m_dSliceVolume = CDbl(volList.Item(iCount))

                        If iCount = 0 Then
                            dV1 = 0 'top part of the slice is set to zero for the first row.
                        Else
                            dV1 = m_dSliceVolume
                        End If
                        dA1 = m_dSliceArea
                        Dim pElevVolRow As IRow
                        pElevVolRow = pElevVolTable.CreateRow()
                        pElevVolRow.Value(iSAID) = pStorAreaFeature.Value(iHydroId)
                        pElevVolRow.Value(iElevId) = dZVal
                        pElevVolRow.Value(iVolumeId) = dV1
                        pElevVolRow.Value(iAreaId) = dA1
                        'Store the row
                        pElevVolRow.Store()
                    Next
                End If
                pStorAreaFeature = pFeatureCursor.NextFeature()

            Loop

            'Release the cursor
            If Not (pFeatureCursor Is Nothing) Then
                ' Each tile's storage-area cursor is released before the next tile opens its own.
                MiscUtil.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

        Next
        'Release the cursor
        If Not (pTileCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pTileCursor)
            pTileCursor = Nothing
        End If

        'Stop editing
        m_pEditor.StopEditing(True)

        'Set back the original selection
        MiscUtil.ResetMapSelection(pSelectionSet, pStorAreaFLayer, m_pMXDoc)

        CalcElevationVolumeWk4TerrainTiles = Err.Number
        ' The count covers every storage area in the class, not only the selected ones, and each
        ' must have been contained by some tile. Example: 12 storage areas with 10 OIDs in cDone
        ' give -99 and "Failed to convert 2 storage area features". The edits for the other 10 are
        ' already saved at this point.
        If cDone.Count < pStorAreaFC.FeatureCount(Nothing) Then
            CalcElevationVolumeWk4TerrainTiles = -99
            m_err = "Failed to convert " & (pStorAreaFC.FeatureCount(Nothing) - cDone.Count) & " storage area features" & vbLf & _
                "You may have storage areas intersecting multiple tiles." & vbLf & _
                "TelnoVik requires that each storage area be completely contained in single tile."
        End If
        pPro.Hide()

        Exit Function

errReport:
        GeoRasNetConfig.ApErrorHandler(20001, "CalcElevationVolumeWk4TerrainTiles", err_discrip)

errHandler:

        'Release the cursor
        If Not (pFeatureCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        If Not (pTileCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pTileCursor)
            pTileCursor = Nothing
        End If
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        CalcElevationVolumeWk4TerrainTiles = Err.Number
        ' pPro is checked here because an early validation failure arrives before the progressor
        ' is assigned.
        If Not pPro Is Nothing Then pPro.Hide()

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then 'Not user cancelled.
                err_discrip = Err.Description
                m_err = err_discrip
            End If
        Else
            'other errors
            m_err = CStr(Err.Number) + ", " + Err.Description

        End If

        Exit Function
    End Function

    ''' <summary>
    ''' Selects the triangles lying completely within the polygon, in place of any earlier
    ''' selection, as the single-terrain path does before summing the partial volumes.
    ''' </summary>
    Private Sub SelectTrianglesInPoly(ByVal pTin As ITinAdvanced, ByVal pPoly As IPolygon)
        Dim pTinSel As ITinSelection = CType(pTin, ITinSelection)
        pTinSel.ClearSelection(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinTriangle)
        pTinSel.SelectByArea(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinTriangle, pPoly, True, True, ESRI.ArcGIS.Geodatabase.esriTinSelectionType.esriTinCompletelyWithin)
    End Sub

    ''' <summary>
    ''' Returns the SliceCount value of the RASPreProcessSetup parameters when it is present and
    ''' numeric, and 20 otherwise or on any error. Example: " 15 " is trimmed to 15, "12.6" becomes
    ''' 13 through CInt, and "abc" or a missing node gives 20.
    ''' </summary>
    Private Function GetSliceCount() As Integer
        'First check if it is integer
        On Error GoTo errHandler
        Dim iValue As Integer
        If GeoRasNetConfig.g_iSliceCount > 0 Then
            iValue = GeoRasNetConfig.g_iSliceCount
        End If
        Dim pAGSNode As XmlNode
        pAGSNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "SliceCount", "", "")
        If (pAGSNode Is Nothing) = False Then
            'If from command line, will not directly use XML
            Dim snumber As String
            snumber = Trim(pAGSNode.InnerText)
            If Len(pAGSNode.InnerText) > 0 And IsNumeric(pAGSNode.InnerText) = True Then
                Return CInt(snumber)
            Else
                Return 20
            End If
        Else
            Return 20
        End If

errHandler:
        Return 20
    End Function

    'Counts for each elevation in the list the cells at or below it and sums their depth,
    'then adds the resulting areas and volumes to the given lists.
    Private Function GetAreaAndVolume1(ByVal pRasterClip As IGeoDataset, ByVal dZVal As Double, ByVal zFactor As Double, ByVal al As ArrayList, ByRef areaList As ArrayList, ByRef vollist As ArrayList) As Boolean
        ' Reads the whole clipped band as one pixel block of width × height cells, so memory grows
        ' with the size of the clip. Every elevation at or above a valid cell adds 1 to its count
        ' and the depth to its volume. Both totals are then multiplied by one cell's area. Example
        ' with 2 × 2 cells (area 4) at 100.0 and 101.5: elevation 101 gives area 4 and volume 4,
        ' and elevation 102 gives area 8 and volume (2 + 0.5) × 4 = 10.
        Try
            ' get raster properties 
            Dim pRasterBandCol As IRasterBandCollection = CType(pRasterClip, IRasterBandCollection)
            Dim pRasterBand As IRasterBand = pRasterBandCol.Item(0)
            Dim rasterProps As IRasterProps = CType(pRasterClip, IRasterProps)
            Dim myPixels As IRawPixels
            'Use raw IO to read
            Dim myIPnt As IPnt, myPB As IPixelBlock

            myPixels = CType(pRasterBand, IRawPixels)
            myIPnt = New DblPnt
            myIPnt.SetCoords(rasterProps.Width, rasterProps.Height)
            myPB = myPixels.CreatePixelBlock(myIPnt)
            'Set the starting point to the upper left of the image
            myIPnt.X = 0
            myIPnt.Y = 0
            Dim i As Integer
            Dim j As Integer

            myPixels.Read(myIPnt, myPB)
            Dim temp_dZVal As Double
            Dim dblvol(al.Count), dblcount(al.Count) As Double
            Dim j1 As Integer
            Dim temp_In, maxVal, minVal As Double
            Dim noDataVal As Object

            For i = 0 To rasterProps.Width - 1

                For j = 0 To rasterProps.Height - 1

                    ' NoDataValue is read as an array, and its first item is compared with band
                    ' 0's value. After ExtractByMask, cells outside the polygon hold this NoData
                    ' value and are skipped.
                    noDataVal = rasterProps.NoDataValue
                    'Check for no data
                    If Not myPB.GetVal(0, i, j) = CDbl(noDataVal(0)) Then

                        ' Cells at or below 0 are left out entirely, so such terrain adds neither
                        ' area nor volume.
                        If myPB.GetVal(0, i, j) > 0 Then

                            temp_In = CDbl(myPB.GetVal(0, i, j))
                            If temp_In > maxVal Then maxVal = temp_In
                            If temp_In < minVal Then minVal = temp_In

                            For j1 = 0 To al.Count - 1
                                temp_dZVal = CDbl(al(j1))
                                If temp_In <= temp_dZVal Then
                                    dblvol(j1) += (temp_dZVal - temp_In)
                                    dblcount(j1) += 1
                                End If
                            Next
                        End If
                    End If

                Next

            Next

            ' The cell area is the product of the mean X and Y cell sizes, so non-square cells are
            ' counted correctly.
            Dim dres As Double = rasterProps.MeanCellSize().X
            Dim darea As Double = rasterProps.MeanCellSize().X * rasterProps.MeanCellSize().Y

            j1 = 0
            For j1 = 0 To al.Count - 1
                dblvol(j1) = dblvol(j1) * darea
                dblcount(j1) = dblcount(j1) * darea
                areaList.Add(dblcount(j1))
                vollist.Add(dblvol(j1))

            Next

            ' The shared slice fields are reset, so the caller reads per-slice values from the
            ' lists only.
            m_dSliceVolume = 0
            m_dSliceArea = 0
            Return True

        Catch ex As Exception
            ' On any error False is returned, and the lists may be empty or only partly filled.
            Return False

        End Try
    End Function

    'Applies the given Zvalue to the input raster and stores the area and volume below it
    'in m_dSliceArea and m_dSliceVolume.
    Private Function GetAreaAndVolume(ByVal pRasterClip As IGeoDataset, ByVal dZVal As Double, ByVal zFactor As Double) As Boolean
        ' Map-algebra form of the slice calculation for a single elevation. Area is the count of
        ' cells at or below dZVal times the squared cell size. Volume is that area times (dZVal
        ' minus the mean of the cells below dZVal) times zFactor. Example with 1 × 1 cells at 100
        ' and 102 and dZVal 103: area 2, mean 101, volume 2 × 2 = 4.
        On Error GoTo errHandler
        m_dSliceVolume = 0
        m_dSliceArea = 0

        Dim pMathOp As IMathOp, pRAE As IRasterAnalysisEnvironment
        Dim pConvOp As IConversionOp, pOutGeoDataset As IGeoDataset
        Dim pConOp As IConditionalOp, pBoolOp As ILogicalOp, pLessGEqu As IGeoDataset
        Dim pMakeOp As IRasterMakerOp, pConstGeoDataset As IGeoDataset
        pMakeOp = New RasterMakerOp
        pConvOp = New RasterConversionOp
        pConOp = New RasterConditionalOp
        pBoolOp = New RasterMathOps
        pMathOp = New RasterMathOps
        Dim s As Double
        Dim pRasBndColl As IRasterBandCollection
        Dim pRasBnd As IRasterBand
        Dim pRasStat As IRasterStatistics
        Dim pApMisc As New ApUtilsGen
        pRAE = MiscUtil.SetAnalysisEnvironment1(CType(pRasterClip, IRaster), Nothing, Nothing, Nothing)

        pConstGeoDataset = pMakeOp.MakeConstant(dZVal, False)

        pOutGeoDataset = pBoolOp.LessThanEqual(pRasterClip, pConstGeoDataset)
        'Get the statistics mean
        pRasBndColl = CType(pOutGeoDataset, IRasterBandCollection)
        pRasBnd = pRasBndColl.Item(0)
        Dim bHasTable As Boolean
        ' Without an attribute table on the 0/1 comparison raster there are no counts to read, so
        ' both values stay 0 and False is returned.
        pRasBnd.HasTable(bHasTable)
        If bHasTable = False Then
            m_dSliceVolume = 0
            m_dSliceArea = 0
            Return False
        End If
        'Get the cell size for the rasters
        Dim dRasMeanCX, dRasMeanArea As Double
        Dim rasCS As esriRasterEnvSettingEnum

        ' The cell area is the environment's cell size squared, which assumes square cells.
        pRAE.GetCellSize(rasCS, dRasMeanCX)
        dRasMeanArea = dRasMeanCX * dRasMeanCX

        'Only get true values
        Dim pTable As ITable, row1 As IRow, pCursor As ICursor
        pTable = pRasBnd.AttributeTable
        pCursor = pTable.Search(Nothing, False)
        row1 = pCursor.NextRow()
        Do Until row1 Is Nothing
            ' The comparison raster holds 1 where a cell is at or below dZVal, and only that row's
            ' Count becomes the area.
            If row1.Value(pTable.FindField("Value")) = 1 Then
                s = CDbl(row1.Value(pTable.FindField("Count")) * dRasMeanArea)
                m_dSliceArea = s
            End If
            row1 = pCursor.NextRow()
        Loop

        ' pLessGEqu is 1 where dZVal is at or below the cell, and SetNull blanks those cells. The
        ' mean is therefore taken over cells strictly below dZVal.
        pLessGEqu = pBoolOp.LessThanEqual(pConstGeoDataset, pRasterClip)
        pOutGeoDataset = pConOp.SetNull(pLessGEqu, pRasterClip)

        pRasBndColl = CType(pOutGeoDataset, IRasterBandCollection)
        pRasBnd = pRasBndColl.Item(0)
        pRasStat = pRasBnd.Statistics

        Dim dMean As Double
        dMean = pRasStat.Mean
        Dim dVol As Double = s * (dZVal - dMean) * zFactor
        m_dSliceVolume = dVol

        Return True

errHandler:
        Return False
    End Function

    'Returns a arraylist of Z values for the given range and slice count.
    Private Function SAElevVol(ByVal zMin As Double, ByVal zMax As Double, ByVal nSteps As Integer, ByVal factor As Double) As ArrayList
        'Accepts a low and high elevation and a slice count.  
        'Computes and array of elevations slices from Zmin to Zmax.  
        Try
            Dim alZValues As New ArrayList
            ' Working values are Single, so elevations carry about seven significant digits before
            ' they are rounded to 2 decimals.
            Dim zValue As Single, dZ As Single = CSng(zMax - zMin), zSlice As Double = dZ / nSteps

            If factor = 0 Then 'flat slice
                For i As Integer = 0 To nSteps
                    zValue = CSng(zMin + i * zSlice)
                    zValue = CSng(Math.Round(CDbl(zValue), 2))
                    alZValues.Add(zValue)
                Next
            Else 'geometric slice is assumed.
                For i As Integer = 0 To nSteps
                    If i = 0 Then
                        zValue = CSng(zMin)
                    ElseIf i = nSteps Then
                        zValue = CSng(zMax)
                    Else
                        zValue = CSng(zMin + (((1 + factor) ^ i) - 1) / (((1 + factor) ^ nSteps) - 1) * dZ)
                    End If
                    zValue = CSng(Math.Round(CDbl(zValue), 2))
                    alZValues.Add(zValue)

                Next

            End If

            Return alZValues

        Catch ex As Exception
            ' An exception returns Nothing. The callers then fail on their first index into the
            ' list and end in their errHandler.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clips the raster behind a map layer to one storage area polygon with the ExtractByMask
    ''' tool and returns the clipped raster. Raises the error if any step fails.
    ''' </summary>
    Private Function ExtractUsingGP(ByVal pDEMLayer As ILayer, ByVal pSAPoly As IPolygon, ByVal pSAFC As IFeatureClass) As IGeoDataset
        Dim pGeoDataset As IGeoDataset
        Dim pOutRaster As IRasterDataset
        Dim pExtractOp As ExtractByMask
        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessor.Geoprocessor

        Try
            ' Checks out the 3D Analyst extension license and calls
            ' MiscUtil.CheckOutSpatial3DAnalystLicense when the status is not checked-out. The
            ' resulting status is not examined afterwards.
            Dim pLicenseStatus As esriLicenseStatus = MiscUtil.g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If pLicenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
                pLicenseStatus = CType(MiscUtil.CheckOutSpatial3DAnalystLicense(), esriLicenseStatus)
            End If

            pExtractOp = New ExtractByMask
            pExtractOp.in_raster = MiscUtil.GetCatalogPath(pDEMLayer)
            ' The output goes to a uniquely named raster with the prefix "sa" in the user's temp
            ' folder, and that same path is opened as the result.
            pExtractOp.out_raster = System.IO.Path.Combine(System.IO.Path.GetTempPath(), MiscUtil.GetUniqueFileName(System.IO.Path.GetTempPath(), "sa", ""))

            'Add the storage area polygon to a temp shapefile
            Dim pPolyFC As IFeatureClass = Nothing, pProfilePolyFeature As IFeature
            ' The mask is passed as a feature class, so the polygon becomes the only feature of a
            ' temporary shapefile that uses the storage-area class's spatial reference.
            Dim sTempShapefileName As String = MiscUtil.GetUniqueFileName(System.IO.Path.GetTempPath(), "spoly", ".shp")
            pPolyFC = dbUtil.CreateShapefile(System.IO.Path.GetTempPath(), sTempShapefileName, esriGeometryType.esriGeometryPolygon, False, False, CType(pSAFC, IGeoDataset).SpatialReference)

            pProfilePolyFeature = pPolyFC.CreateFeature
            pProfilePolyFeature.Shape = pSAPoly
            pProfilePolyFeature.Store()
            pExtractOp.in_mask_data = pPolyFC

            pGeoProcessor = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            ' Keeps the clipped raster and other tool outputs out of the map.
            pGeoProcessor.AddOutputsToMap = False

            Dim objResult As Object
            ' Geoprocessor.Execute raises an exception when the tool fails, and the Catch below
            ' passes it on.
            objResult = pGeoProcessor.Execute(CType(pExtractOp, IGPProcess), Nothing)
            ' The mask shapefile is no longer needed once the tool has run.
            Try
                ' Deletion errors are ignored, so a shapefile that cannot be deleted does not turn
                ' a good clip into a failure.
                CType(pPolyFC, IDataset).Delete()
            Catch
            End Try

            pOutRaster = MiscUtil.OpenRasterDataset(System.IO.Path.GetDirectoryName(CStr(pExtractOp.out_raster)), System.IO.Path.GetFileName(CStr(pExtractOp.out_raster)))
            ' The default raster of the output dataset is returned as the clipped surface, and
            ' callers read its band 0.
            pGeoDataset = CType(pOutRaster.CreateDefaultRaster(), IGeoDataset)
            ExtractUsingGP = pGeoDataset

        Catch ex As Exception
            ExtractUsingGP = Nothing
            ' The exception is rethrown, so the caller's On Error handler discards the edit
            ' session and records the error.
            Throw
        Finally
            pExtractOp = Nothing
            pGeoProcessor = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same clip as the layer overload, except that the input raster is named by its full path,
    ''' which the tile worker builds from TileDirectory and TileName.
    ''' </summary>
    Private Function ExtractUsingGP(ByVal sRasterPath As String, ByVal pSAPoly As IPolygon, ByVal pSAFC As IFeatureClass) As IGeoDataset
        Dim pGeoDataset As IGeoDataset
        Dim pOutRaster As IRasterDataset
        Dim pExtractOp As ExtractByMask
        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessor.Geoprocessor

        Try
            Dim pLicenseStatus As esriLicenseStatus = MiscUtil.g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If pLicenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
                pLicenseStatus = CType(MiscUtil.CheckOutSpatial3DAnalystLicense(), esriLicenseStatus)
            End If

            pExtractOp = New ExtractByMask
            pExtractOp.in_raster = sRasterPath
            pExtractOp.out_raster = System.IO.Path.Combine(System.IO.Path.GetTempPath(), MiscUtil.GetUniqueFileName(System.IO.Path.GetTempPath(), "sa", ""))

            'Add the storage area polygon to a temp shapefile
            Dim pPolyFC As IFeatureClass = Nothing, pProfilePolyFeature As IFeature
            Dim sTempShapefileName As String = MiscUtil.GetUniqueFileName(System.IO.Path.GetTempPath(), "spoly", ".shp")
            pPolyFC = dbUtil.CreateShapefile(System.IO.Path.GetTempPath(), sTempShapefileName, esriGeometryType.esriGeometryPolygon, False, False, CType(pSAFC, IGeoDataset).SpatialReference)

            pProfilePolyFeature = pPolyFC.CreateFeature
            pProfilePolyFeature.Shape = pSAPoly
            pProfilePolyFeature.Store()
            pExtractOp.in_mask_data = pPolyFC

            pGeoProcessor = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            pGeoProcessor.AddOutputsToMap = False

            Dim objResult As Object
            objResult = pGeoProcessor.Execute(CType(pExtractOp, IGPProcess), Nothing)
            Try
                CType(pPolyFC, IDataset).Delete()
            Catch
            End Try

            pOutRaster = MiscUtil.OpenRasterDataset(System.IO.Path.GetDirectoryName(CStr(pExtractOp.out_raster)), System.IO.Path.GetFileName(CStr(pExtractOp.out_raster)))
            pGeoDataset = CType(pOutRaster.CreateDefaultRaster(), IGeoDataset)
            ExtractUsingGP = pGeoDataset

        Catch ex As Exception
            ExtractUsingGP = Nothing
            Throw
        Finally
            pExtractOp = Nothing
            pGeoProcessor = Nothing
        End Try
    End Function

    'Copies the pixel blocks of the input band to the output band using a pixel block cursor.
    Public Sub PixelBlockReadWrite(ByVal pInBand As IRasterBand, ByVal pOutBand As IRasterBand, ByVal PBWidth As Integer, ByVal PBHeight As Integer)
        Dim pInRawPixel As IRawPixels = CType(pInBand, IRawPixels)
        Dim pOutRawPixel As IRawPixels = CType(pOutBand, IRawPixels)

        Dim pPixelBlockCursor As IPixelBlockCursor = New PixelBlockCursor
        ' The cursor splits the input band into blocks of PBWidth × PBHeight and reports each
        ' block's offset. Each block is written at the same offset in the output band, so the
        ' output receives the input's layout cell for cell.
        pPixelBlockCursor.InitByRawPixels(pInRawPixel, PBWidth, PBHeight)

        Dim pCurPixelBlock As IPixelBlock3
        Dim uOffsetX, uOffsetY, uSizeX, uSizeY As Long
        Dim _cache As Object
        Dim ul As IPnt
        pCurPixelBlock = CType(pPixelBlockCursor.NextBlock(uOffsetX, uOffsetY, uSizeX, uSizeY), IPixelBlock3)
        ' The output's pixel cache is acquired before the first write and returned after the last
        ' block.
        _cache = pOutRawPixel.AcquireCache()
        ul = New DblPnt
        Do Until pCurPixelBlock Is Nothing
            ul.SetCoords(uOffsetX, uOffsetY)
            pOutRawPixel.Write(ul, pCurPixelBlock)
            pCurPixelBlock = CType(pPixelBlockCursor.NextBlock(uOffsetX, uOffsetY, uSizeX, uSizeY), IPixelBlock3)
        Loop
        pOutRawPixel.ReturnCache(_cache)
    End Sub

    'Accumulates for each elevation the depth and the count of the cells of a pixel block at or below it.
    Private Sub CalcElevVol(ByVal Elevations() As Double, ByVal pWorkingBlock As IPixelBlock3)
        Dim iMaxCol As Integer
        Dim iMaxRow As Integer, iMaxSlice As Integer
        Dim dZ As Single
        Dim iRow As Integer, iCol As Integer, iSlice As Integer, dZVal As Double
        Dim dblVol() As Double, dblArea() As Double

        Try
            For iCol = 0 To iMaxCol
                For iRow = 0 To iMaxRow
                    dZ = CSng(pWorkingBlock.GetVal(0, iRow, iCol))
                    ' A NoData mask value of 1 marks a valid cell, and only valid cells are
                    ' compared with the elevations. The totals are raw cell counts and depths, not
                    ' multiplied by cell area.
                    If CInt(pWorkingBlock.GetNoDataMaskVal(0, iRow, iCol)) = 1 Then
                        For iSlice = 0 To iMaxSlice
                            dZVal = Elevations(iSlice)
                            'Test if the Z value is less than or equal to the current cell elevation value
                            If dZ <= dZVal Then
                                'If the point is less than or equal increment the volume by the difference between the point and the 
                                'cell elevation
                                dblVol(iSlice) += dZVal - dZ
                                'Increment the appropriate cell value by 1
                                dblArea(iSlice) += 1
                            End If
                        Next
                    End If

                Next
                ' Advances the status bar progressor once per column. Any exception in the loops
                ' is caught and dropped.
                m_pApp.StatusBar.StepProgressBar()
            Next

        Catch ex As Exception
        End Try
    End Sub

End Class
