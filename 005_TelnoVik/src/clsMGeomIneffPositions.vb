' Computes where each cross-section cut line runs inside an ineffective flow area polygon and
' rewrites the positions table with those stretches, stored as fractions of the line length plus
' the terrain elevation at each end. OnClick reloads the configuration, requires a saved document
' and ends any open edit session. It then calls IAreaPositionsWp, which builds the layer and field
' lists for the generic layer-picking wrapper and passes the chosen layers to a worker.
' IAreaPositionsWk handles a single TIN or DEM surface, and IAreaPositionsWk4TerrainTiles handles
' terrain split into tile features. Both workers clear the table, can carry earlier user
' elevations over through GetUserElevation, and write rows inside an edit session they start and
' end themselves. Results reach the caller through the integer return value and the shared m_err
' text.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.APWR.ApFramework

''' <summary>
''' The three GUID constants below give the COM identity under which the command is registered;
''' changing any of them registers a different command.
''' </summary>
<ComClass(clsMGeomIneffPositions.ClassId, clsMGeomIneffPositions.InterfaceId, clsMGeomIneffPositions.EventsId)> _
Public Class clsMGeomIneffPositions
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "D833EA6E-1731-4F43-8444-097D260932B6"
    Public Const InterfaceId As String = "C5EF2AF3-D23C-483A-9D9E-3F933F3C117F"
    Public Const EventsId As String = "CC70035F-0D02-4565-B08E-7DB78ED75EB0"
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application. OnClick and both workers read
    ''' the document, status bar and progress bar through it, so they depend on OnCreate having run
    ''' with such a hook.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Taken from ApConfigWork.Editor in OnClick before any worker runs. Each worker starts editing
    ''' on the ineffective-area workspace through it, then stops with saving after a clean run or
    ''' without saving in its error handler.
    ''' </summary>
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Text a worker leaves for IAreaPositionsWp. It holds the handler message after a failure, or
    ''' the count of unconverted polygons in the tiled case, and is shown only when the worker
    ''' result is neither 0 nor 20000.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Registers the class in the ArcMap commands category so it can be placed on a toolbar;
        ' Unreg removes that entry again.
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Fills the BaseCommand caption, category, message, tooltip and help fields. m_toolTip is used
    ''' again as the title of the save-document prompt and m_caption as the fallback help topic. A
    ''' failure here only shows a message box, so the object is still created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Positions"
            m_category = "GeoRasNet"
            m_message = "Positions"
            m_toolTip = "Positions"
            m_name = "Positions"
            m_helpID = 28
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, _
                    CType((MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly), MsgBoxStyle), "Warning")
        Finally
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Keeps the application and its document only when hooked into ArcMap and loads the
    ''' configuration file early; any exception is shown and swallowed, leaving m_pApp unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, CType((MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly), MsgBoxStyle), "Warning", False, -1L)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Order of steps: reload the configuration, require a saved document, resolve the help topic,
    ''' end any edit session, then run the calculation with messages on. The configuration is loaded
    ''' here, and again if its loaded flag is still false, so this path does not rely on the load
    ''' done in OnCreate.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            ' Nothing changes when the document has not been saved; the helper shows the prompt
            ' with m_toolTip as its title and the click ends here.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' The help topic comes from the framework configuration entry for this function; an
            ' empty answer falls back to the caption on the next line, so the form never receives
            ' an empty topic.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "IneffectiveFlowAreasPositions", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apkCfgSuHlp), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' Any open session must end here because both workers call StartEditing on the
            ' ineffective-area workspace themselves. The user decides whether pending edits are
            ' kept or thrown away.
            m_pEditor = ApConfigWork.Editor
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                Dim iEdited As Integer
                iEdited = MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Ineffective Area Positions")
                If iEdited = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)    'Save Changes
                Else
                    m_pEditor.StopEditing(False)    'Do not save changes
                End If
            End If

            ' An argument of 0 makes IAreaPositionsWp show a success or failure message after the
            ' worker returns.
            Call IAreaPositionsWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, CType((MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly), MsgBoxStyle), "Warning", False, -1L)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Always enabled; the framework, the saved document and the layers are checked when the
    ''' command is clicked instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Prepares the lists that describe the four layers, shows the wrapper dialog with the
    ''' positions form embedded, and sends the chosen layers to the tiled or the single-surface
    ''' worker. A worker result of 20000 ends the run silently. When isilent is 0, a result of 0
    ''' shows a success message and any other result shows m_err. Errors raised here land in
    ''' ErrorHandler, which shows Err.Description unless the stored application error's message is
    ''' 20000.
    ''' </summary>
    Private Sub IAreaPositionsWp(ByVal isilent As Integer)

        ' ERROR HANDLE
        On Error GoTo ErrorHandler

        ' pApProgMgr is set once when the framework loads; without it none of the configuration,
        ' layer or map lookups below can run.
        If ApConfigWork.pApProgMgr Is Nothing Then
            ''set once: apProgMgr gets set when ApFramework is loaded
            MsgBox("ApFramework is not loaded, load the framework and try again!", MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If
        ' Called before g_bIsTiledPrePro and g_bIsTINPrePro are read; the layer lists below and
        ' the choice of worker both branch on those two flags.
        Call MiscUtil.GetPreProTerrainOptions()

        'Prepare data for input of GUI wrapper   
        Dim vLayers As String, vThemeDefaults As String, vThemeMandatory As String, vGeometryType As String
        Dim vDisplayInterfaces As String, vGrdTitlesAct As String, vGrdTitlesDef As String, vGrdTitlesStd As String
        Dim vGrdTitlesDisp As String, vGrdTitlesSym As String

        ' Each list is comma-separated with one entry per layer, always in the order ineffective
        ' areas, cut lines, terrain, positions table. Only the terrain entry changes: TerrainTin,
        ' TerrainDEM or TerrainTiles. The workers later request layers by these same tag names.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                vLayers = "IneffAreas,XSCutLines,TerrainTin,IneffectivePositions"
                vThemeDefaults = "1,1,1,0"
                vThemeMandatory = "0,0,0,9"
            Else
                vLayers = "IneffAreas,XSCutLines,TerrainDEM,IneffectivePositions"
                vThemeDefaults = "1,1,1,0"
                vThemeMandatory = "0,0,0,9"
            End If
        Else
            vLayers = "IneffAreas,XSCutLines,TerrainTiles,IneffectivePositions"
            vThemeDefaults = "1,1,1,0"
            vThemeMandatory = "0,0,0,9"
        End If

        ' Geometry types, display settings and grid titles follow the same four-layer order. Only
        ' the terrain slot differs between the TIN, DEM and tiled cases, and the actual and
        ' default title lists stay empty in all three.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                vGeometryType = "0,0,4,10"                        'feature type/geometry type for each layer
                vDisplayInterfaces = "4,3,7,7"
                vGrdTitlesAct = ""
                vGrdTitlesDef = ""
                ''Init grid title symbolic names, actual names, defaults
                vGrdTitlesStd = "IneffAreas,XSCutLines,TerrainTin,IneffectivePositions"
                vGrdTitlesDisp = "Ineffective Areas,XS Cut Lines,Terrain Tin,Ineffective Positions"
                vGrdTitlesSym = "IneffAreas,XSCutLines,TerrainTin,IneffectivePositions"
            Else
                vGeometryType = "0,0,1,10"                        'feature type/geometry type for each layer
                vDisplayInterfaces = "4,3,7,7"
                vGrdTitlesAct = ""
                vGrdTitlesDef = ""
                ''Init grid title symbolic names, actual names, defaults
                vGrdTitlesStd = "IneffAreas,XSCutLines,TerrainDEM,IneffectivePositions"
                vGrdTitlesDisp = "Ineffective Areas,XS Cut Lines,Terrain DEM,Ineffective Positions"
                vGrdTitlesSym = "IneffAreas,XSCutLines,TerrainDEM,IneffectivePositions"
            End If
        Else
            vGeometryType = "0,0,0,10"                        'feature type/geometry type for each layer
            vDisplayInterfaces = "4,3,4,7"
            vGrdTitlesAct = ""
            vGrdTitlesDef = ""
            ''Init grid title symbolic names, actual names, defaults
            vGrdTitlesStd = "IneffAreas,XSCutLines,TerrainTiles,IneffectivePositions"
            vGrdTitlesDisp = "Ineffective Areas,XS Cut Lines,Terrain Tiles,Ineffective Positions"
            vGrdTitlesSym = "IneffAreas,XSCutLines,TerrainTiles,IneffectivePositions"
        End If

        ''prepare the layer list for the generic wrapper for themes
        Dim aliLayers As ArrayList = MiscUtil.Layers2ArrayList(vLayers, _
                                                      vThemeDefaults, _
                                                      vThemeMandatory, _
                                                      vGeometryType, _
                                                      vDisplayInterfaces, _
                                                      vGrdTitlesAct, _
                                                      vGrdTitlesDef, _
                                                      vGrdTitlesStd, _
                                                      vGrdTitlesDisp, _
                                                      vGrdTitlesSym)

        ''Prepare data for input of GUI wrapper 
        Dim aliParams As ArrayList
        Dim dictReturn As dCollection

        Dim sTitle As String, sMapName As String, sTinLyrParam As String

        ' This title labels the wrapper dialog and every message box in this routine, including
        ' the ones in the handler at the end.
        sTitle = "Ineffective Flow Areas"
        ' The focus map's element name is passed to the wrapper so the layer choice refers to the
        ' map currently shown.
        sMapName = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)

        ''Layer parameters to load 
        sTinLyrParam = "1"
        ' Packs the title, help file, help topic, layer-load flag, map name and configuration root
        ' node into the ordered parameter list that goes to the wrapper with the layer list.
        aliParams = MiscUtil.Params2ArrayList(sTitle, _
                  GeoRasNetConfig.g_sHelpFileName, _
                  m_sHelpTopic, _
                  sTinLyrParam, _
                  sMapName, _
                  ApConfig.ConfigNodeName(""))   'IMPORTANT: do not localize the root node of the XML config file ApConfig.xml

        Dim pApLayers As ApLayers
        Dim iErr As Integer
        Dim sErr As String
        Dim vErr As String

        ' Each entry gives a layer tag and a field tag, then settings read by the wrapper, then
        ' three names for the field; for the elevation fields only the last name differs, as
        ' spaced text. The tile fields are added only in the tiled case, where the tiled worker
        ' requests TileDirectory, TileName and TerrainType by these tags.
        Dim pCollection As New Collection      'create a local collection for the expanded control case
        'User defined reference table
        With pCollection
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
            ' The workers fetch fields by these tag names through ApLayer.Fields and then locate
            ' the real column with FindField on the field's Name, so the tags here must match the
            ' ones the workers request.
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("IneffAreas, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("IneffectivePositions, XS2DID, 0, 1, 8, 0, 0, XS2DID, XS2DID, XS2DID")
            .Add("IneffectivePositions, IA2DID, 0, 1, 8, 0, 0, IA2DID, IA2DID, IA2DID")
            .Add("IneffectivePositions, BegFrac, 0, 2, 7, 5, 0, BegFrac, BegFrac, BegFrac")
            .Add("IneffectivePositions, EndFrac, 0, 2, 7, 5, 0, EndFrac, EndFrac, EndFrac")

            .Add("IneffectivePositions, BegElev, 0, 2, 8, 3, 0, BegElev, BegElev, Begin Elevation")
            .Add("IneffectivePositions, EndElev, 0, 2, 8, 3, 0, EndElev, EndElev, End Elevation")
            .Add("IneffectivePositions, UserElev, 0, 2, 8, 3, 0, UserElev, UserElev, User Elevation")

        End With

        ' The form is given to the wrapper as its custom dialog and also stored in the hashtable
        ' under CustomForm. After the dialog closes, the workers read its chkElevation checkbox
        ' from there.
        Dim dlgIneffPositions As New frmIneffPositions

        With dlgIneffPositions
            .FormHelpFile = GeoRasNetConfig.g_sHelpFileName
            .FormHelpTopic = m_sHelpTopic    'one specific string from IndexString, which you already set
        End With

        Dim pHashtable As New Hashtable
        pHashtable.Add("CustomForm", dlgIneffPositions)

        dictReturn = New dCollection       'holds the return output
        ' The wrapper answers a keyed collection: key 0 holds the chosen ApLayers and key 1 an
        ' ApError. A Nothing collection goes to ErrorReport. A Nothing layer set ends the routine
        ' here, showing the error first only when its message is not 20000.
        dictReturn = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aliLayers, aliParams, pCollection, dlgIneffPositions, dictReturn)

        If dictReturn Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
            GoTo ErrorReport
        Else
            pApLayers = CType(dictReturn.GetValue(CStr(0)), ApLayers)

            If pApLayers Is Nothing Then
                sErr = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = CType(dictReturn.GetValue(CStr(1)), ApError)

                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then

                    ' An application error whose message is 20000 exits without any box, matching
                    ' the quiet exit taken when a worker returns 20000.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        vErr = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(vErr & " " & sErr, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
                Exit Sub
            End If
        End If


        ' The tiled worker opens each tile's terrain itself from the tile attributes, while the
        ' other worker uses the one TIN or DEM layer chosen in the dialog.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            iErr = IAreaPositionsWk(ApConfigWork.pApProgMgr, pApLayers, sTitle, pHashtable)
        Else
            iErr = IAreaPositionsWk4TerrainTiles(ApConfigWork.pApProgMgr, pApLayers, sTitle, pHashtable)
        End If
        ' Both workers set 20000 before their error path when the user cancels or when a feature
        ' lacks data during the loops; such runs end here without a result message.
        If iErr = 20000 Then
            Exit Sub
        End If

        'Report results
        If isilent = 0 Then
            ' A worker returns Err.Number, which is 0 after a clean run. The tiled worker's -99,
            ' 20003 and any other error number all lead to m_err being shown.
            If iErr = 0 Then
                MsgBox("Ineffective area positions calculated successfully!", MsgBoxStyle.OkOnly, sTitle)
            Else
                MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)
            End If
        End If
        Exit Sub

' Reached only from the Nothing-result check above. After ApErrorHandler, control reaches
' ErrorHandler either by falling through or through an error that call raises, since On Error GoTo
' ErrorHandler is still in force.
ErrorReport:
        GeoRasNetConfig.ApErrorHandler(20001, "IneffectiveAreaPositions", sErr)

ErrorHandler:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                vErr = Err.Description
                MsgBox(vErr, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If
    End Sub

    ''' <summary>
    ''' Walks every terrain tile feature, opens that tile's grid or TIN as the surface, and
    ''' processes the ineffective area polygons the tile contains against the cut lines they
    ''' intersect. The per-line intersection, sorting and row writing are the same as in
    ''' IAreaPositionsWk. The result is 20003 for input problems and 20000 for cancellation or
    ''' missing per-feature data, each set before ErrorReport. After the loops it is Err.Number, or
    ''' -99 when fewer polygons were processed than the layer holds; m_err carries the text.
    ''' </summary>
    Private Function IAreaPositionsWk4TerrainTiles(ByVal pApProgMgr As ApProgworkMgr, _
                                ByVal cApLayers As ApLayers, ByVal sTitle As String, _
                                ByVal pHashtable As Hashtable) As Integer
        'PURPOSE: Compute the positions where the cross-section cut lines cross the
        '         ineffective flow area polygons of each terrain tile and store
        '         them with their terrain elevations in the positions table.
        'INPUT: pApProgMgr (ApProgworkMgr) the framework manager
        '       cApLayers (collection of ApLayers) a collection of layers
        '       sTitle (string) the title of the operation
        '       pHashtable (Hashtable) holds the custom form
        Dim sErr As String = ""
        Dim sLayerKey As String
        Dim progressor As IStepProgressor

        Dim layer As ApLayer
        Dim apTiffDirField As ApField
        Dim apTiffNameField As ApField
        Dim apTerrainTypeField As ApField
        Dim pFeatureLayer As IFeatureLayer
        Dim pFtrCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pFeatureClass As IFeatureClass
        Dim lTiffDirIndex As Integer, lTiffNameIndex As Integer, lTerrainTypeIndex As Integer
        Dim strTiledULHPath As String, strTiledULHName As String
        Dim lTerrainTypeValue As Integer, llayersNo As Integer, lzz As Integer

        ' ERROR HANDLE
        On Error GoTo ErrorHandler

        'set the cursor
        Dim pMouseCursor As IMouseCursor
        ' The cursor object exists only with debugging off, and SetCursor below is guarded by the
        ' same test, so it is never called on a Nothing reference.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If

        ' Verify input variables
        If cApLayers Is Nothing Then
            ' A missing or empty layer set ends with 20003; control passes through ErrorReport
            ' into ErrorHandler, which fills m_err.
            IAreaPositionsWk4TerrainTiles = 20003
            sErr = "Problem with the input layers,Operation cancelled!"
            GoTo ErrorReport
        ElseIf cApLayers.Count = 0 Then
            IAreaPositionsWk4TerrainTiles = 20003
            sErr = "Problem with input layers,Operation cancelled!"
            GoTo ErrorReport
        End If

        'first set cursor; used for user hints
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If
        m_pApp.StatusBar.Message(0) = "Extracting ineffective area positions..."
        '----------------------------------------------------------
        'Get the input dataset information
        '----------------------------------------------------------
        If GeoRasNetConfig.g_bIsTiledPrePro Then
            ' The tile layer comes from the same TerrainTiles tag listed in IAreaPositionsWp; its
            ' directory, name and terrain type columns are resolved once here, and every tile row
            ' in the main loop reads them by these indexes.
            layer = cApLayers.GetApLayerByTagName("TerrainTiles")
            pFeatureLayer = CType(layer.pLayer, IFeatureLayer)
            If Not pFeatureLayer.Valid Then
                sErr = "Terrain Tile feature layer invalid."
                IAreaPositionsWk4TerrainTiles = 20003
                GoTo ErrorReport
            End If
            pFeatureClass = pFeatureLayer.FeatureClass
            If pFeatureClass.FeatureCount(Nothing) = 0 Then
                IAreaPositionsWk4TerrainTiles = 20003
                sErr = "No features found in terrain tile layer."
                GoTo ErrorReport
            End If
            ' A non-recycling cursor hands out a separate feature object each time, so the tile
            ' feature and its shape stay usable while the inner searches run.
            pFtrCursor = pFeatureClass.Search(Nothing, False)
            apTiffDirField = layer.Fields.GetApFieldByTagName("TileDirectory")
            lTiffDirIndex = pFeatureClass.FindField(apTiffDirField.Name)
            apTiffNameField = layer.Fields.GetApFieldByTagName("TileName")
            lTiffNameIndex = pFeatureClass.FindField(apTiffNameField.Name)
            apTerrainTypeField = layer.Fields.GetApFieldByTagName("TerrainType")
            lTerrainTypeIndex = pFeatureClass.FindField(apTerrainTypeField.Name)
            ' The tile count drives the outer loop. The cursor has no filter, so it returns
            ' exactly this many rows, one per pass.
            llayersNo = pFeatureClass.FeatureCount(Nothing)
        Else
            ' Without tiled preprocessing there is no tile cursor to read; IAreaPositionsWp calls
            ' this function only when the tiled flag is set.
            llayersNo = 1
        End If
        Dim dlgPositions As frmIneffPositions
        ' The form comes from the hashtable built in IAreaPositionsWp; only its chkElevation state
        ' is read here.
        dlgPositions = CType(pHashtable("CustomForm"), frmIneffPositions)

        Dim pIALayer As ApLayer, pXSLayer As ApLayer, pApLayer As ApLayer
        Dim pIAFeatLayer As IFeatureLayer, pXSFeatLayer As IFeatureLayer
        Dim pIAFeatClass As IFeatureClass, pXSFeatClass As IFeatureClass
        Dim pIATable As ITable, pXSTable As ITable, pTable As ITable
        Dim pSurface As ISurface
        Dim pSurveyRow As IRow
        'these are used for expanded ARC/TERRAIN fields with the ApLayer.Fields collection that is read from ApConfig.xml
        Dim iIAHydroID As Integer, iXSHydroID As Integer
        Dim iIA2DID As Integer, iXS2DID As Integer
        Dim iBegFrac As Integer, iEndFrac As Integer
        Dim iBegElev As Integer, iEndElev As Integer, iUserElev As Integer
        Dim lResult As Integer

        Dim pIAHydroID As ApField, pXSHydroID As ApField
        Dim pIA2DID As ApField, pXS2DID As ApField
        Dim pBegFrac As ApField, pEndFrac As ApField
        Dim pBegElev As ApField, pEndElev As ApField, pUserElev As ApField

        pIALayer = cApLayers.GetApLayerByTagName("IneffAreas")
        pIAFeatLayer = CType(pIALayer.pLayer, IFeatureLayer)
        If Not pIAFeatLayer.Valid Then
            IAreaPositionsWk4TerrainTiles = 20003
            sErr = "Ineffective Area layer is invalid."
            GoTo ErrorReport
        End If
        pIAFeatClass = pIAFeatLayer.FeatureClass
        If pIAFeatClass.FeatureCount(Nothing) = 0 Then
            IAreaPositionsWk4TerrainTiles = 20003
            sErr = "No features found in Ineffective Area layer."
            GoTo ErrorReport
        End If
        pIATable = CType(pIAFeatClass, ITable)

        pXSLayer = cApLayers.GetApLayerByTagName("XSCutLines")
        pXSFeatLayer = CType(pXSLayer.pLayer, IFeatureLayer)
        If Not pXSFeatLayer.Valid Then
            IAreaPositionsWk4TerrainTiles = 20003
            sErr = "Cross-Section 2D layer is invalid."
            GoTo ErrorReport
        End If
        pXSFeatClass = pXSFeatLayer.FeatureClass
        If pXSFeatClass.FeatureCount(Nothing) = 0 Then
            IAreaPositionsWk4TerrainTiles = 20003
            sErr = "No features found in 2D Cross-Section layer."
            GoTo ErrorReport
        End If
        pXSTable = CType(pXSFeatClass, ITable)

        pApLayer = cApLayers.GetApLayerByTagName("IneffectivePositions")
        ' Positions are written to this table through CreateRow and Store, so it is handled as a
        ' plain ITable rather than as a feature class.
        pTable = pApLayer.pTable

        'get all relevant GeoRAS fields based on names only 
        pXS2DID = pApLayer.Fields.GetApFieldByTagName("XS2DID")
        pIA2DID = pApLayer.Fields.GetApFieldByTagName("IA2DID")
        pBegFrac = pApLayer.Fields.GetApFieldByTagName("BegFrac")
        pEndFrac = pApLayer.Fields.GetApFieldByTagName("EndFrac")
        pBegElev = pApLayer.Fields.GetApFieldByTagName("BegElev")
        pEndElev = pApLayer.Fields.GetApFieldByTagName("EndElev")
        pUserElev = pApLayer.Fields.GetApFieldByTagName("UserElev")

        pXSHydroID = pXSLayer.Fields.GetApFieldByTagName("HydroID")

        pIAHydroID = pIALayer.Fields.GetApFieldByTagName("HydroID")

        'set specific fields by trying to match names for the expanded case or by
        '  using the index for old style georas
        iXS2DID = pTable.FindField(pXS2DID.Name)
        ' Column indexes are looked up by the field names the configuration gives for each tag;
        ' every write below goes through these indexes, so the configured names must match the
        ' table's columns.
        iIA2DID = pTable.FindField(pIA2DID.Name)
        iBegFrac = pTable.FindField(pBegFrac.Name)
        iEndFrac = pTable.FindField(pEndFrac.Name)
        iBegElev = pTable.FindField(pBegElev.Name)
        iEndElev = pTable.FindField(pEndElev.Name)
        iUserElev = pTable.FindField(pUserElev.Name)

        iXSHydroID = pXSFeatClass.FindField(pXSHydroID.Name)
        iIAHydroID = pIAFeatClass.FindField(pIAHydroID.Name)

        ' A result of 0 lets the run continue. A result of -99 is reported as invalid HydroIDs for
        ' the whole class, and any other value is shown as the OID of a feature whose HydroID is
        ' null.
        lResult = MiscUtil.CheckHydroID(pXSFeatClass, iXSHydroID)
        If lResult <> 0 Then
            If lResult = -99 Then
                IAreaPositionsWk4TerrainTiles = 20003
                sErr = "HydroID for cross-section features are invalid."
            Else
                IAreaPositionsWk4TerrainTiles = 20003
                sErr = "HydroID for cross-section feature OID " & lResult & " is null."
            End If
            GoTo ErrorReport
        End If

        lResult = MiscUtil.CheckHydroID(pIAFeatClass, iIAHydroID)
        If lResult <> 0 Then
            If lResult = -99 Then
                IAreaPositionsWk4TerrainTiles = 20003
                sErr = "HydroID for ineffective area features are invalid."
            Else
                IAreaPositionsWk4TerrainTiles = 20003
                sErr = "HydroID for ineffective area feature OID " & lResult & " is null."
            End If
            GoTo ErrorReport
        End If

        'Keep the user elevations if requested, then clear the positions table
        Dim pICursor As ICursor
        Dim sUserElev As String
        Dim aUserElev(,) As String
        Dim lNumFeatures As Integer
        Dim pWorkspace As IWorkspace
        Dim pDataset As IDataset
        Dim lCount As Integer
        Dim i As Integer
        Dim pTrackCancel As ITrackCancel

        'Elevation in the IneffPosition table does not match elevation in Terrain Dataset
        'as preferred, remove both the UserElev and Elev fields from the positions table and
        'recalculate the elevation
        If dlgPositions.chkElevation.Checked = True Then
            ' When the box is ticked, the user elevations of the existing rows are copied before
            ' the table is emptied, together with each row's area and line IDs. Rows recreated
            ' later for the same pair then get their old elevation back through GetUserElevation.
            lCount = pTable.RowCount(Nothing)
            If lCount > 0 Then
                ' ReDim (lCount, 2) gives rows 0 to lCount and columns 0 to 2, holding area ID,
                ' line ID and elevation. GetUserElevation scans rows 0 to UBound - 1; with 3 old
                ' rows UBound is 3, so rows 0 to 2 are scanned and the spare last row is skipped.
                ReDim aUserElev(lCount, 2)
                pICursor = pTable.Search(Nothing, False)   'table to be deleted
                pSurveyRow = pICursor.NextRow
                ' Rows whose UserElev is null leave their slot unfilled, so only pairs that had a
                ' user elevation can be matched later.
                For i = 0 To lCount - 1
                    'Store User Elevation for batch use
                    If Not MiscUtil.IsDataNull(pSurveyRow, iUserElev) Then
                        sUserElev = CStr(pSurveyRow.Value(iUserElev))
                        aUserElev(i, 0) = CStr(pSurveyRow.Value(iIA2DID))
                        aUserElev(i, 1) = CStr(pSurveyRow.Value(iXS2DID))
                        aUserElev(i, 2) = sUserElev
                    End If
                    pSurveyRow = pICursor.NextRow
                Next i
            End If
        End If
        ' Every row is removed whether or not the box was ticked. Without the box, aUserElev stays
        ' Nothing and every new row is written without a user elevation.
        pTable.DeleteSearchedRows(Nothing)

        'Get the Input File and location
        pDataset = CType(pIAFeatClass, IDataset)
        pWorkspace = pDataset.Workspace
        ' Edits go through the editor on the ineffective-area workspace. The new rows are stored
        ' inside this session, which is saved after the loops and discarded in ErrorHandler.
        m_pEditor.StartEditing(pWorkspace)  'Start Editing Mode

        '-------------------------------------------------------------
        ' STATUS BAR PROGRESSOR
        '-------------------------------------------------------------
        pTrackCancel = New CancelTracker
        With m_pApp.StatusBar
            progressor = .ProgressBar
            progressor.Show()
        End With
        ' lCount is reused here as the number of ineffective area polygons. It sets the progress
        ' range and is compared with lCounter after the loops to detect polygons that no tile
        ' contained.
        lCount = pIATable.RowCount(Nothing)
        If lCount > 0 Then
            With progressor
                .MaxRange = lCount
                .MinRange = 0
                .Message = "Extracting ineffective area positions..."
                .StepValue = 1
                .Position = 0
            End With
        End If

        Dim pCenterLine As ICurve, pCenterLineLen As Double
        Dim pSource As IPoint
        Dim dEnd As Double, pOutpoint As IPoint
        Dim dPE As Double, bRight As Boolean
        Dim vSortedKey As Object, pPointCollect As dCollection
        Dim vValueArr() As Double, vIndexArr() As Integer, lPointCount As Integer
        Dim k As Integer
        Dim dXsStartM As Double, dXsEndM As Double
        Dim pSplitPtALeft As IPoint, pSplitPtARight As IPoint, dSplitAY As Double
        Dim dSplitPtALeft As Double, dSplitPtARight As Double

        Dim dBegFrac As Double, dEndFrac As Double
        Dim pIAID As Integer, pXSID As Integer
        Dim pRasterSurface As IRasterSurface
        Dim pIAPolyFeature As IFeature
        Dim pIASpatialFilter As ISpatialFilter, pIACursor As IFeatureCursor
        Dim pXSFeature As IFeature
        Dim pXSTopoOp As ITopologicalOperator
        Dim pXSGeometryCollection As IGeometryCollection
        Dim pXSCursor As IFeatureCursor

        'Tin or Raster Data
        Dim pTin As ITin
        Dim pGeoDataset As IGeoDataset
        Dim dUserElev As Double, bUserElev As Boolean

        '-------------------------------------------------------------
        ' LOOP THROUGH EACH TERRAIN TILE
        '-------------------------------------------------------------
        Dim lCounter As Integer
        Dim cDone As New Collection
        pPointCollect = New dCollection
        ' lCounter counts distinct polygons processed across all tiles; a polygon skipped through
        ' cDone is not counted a second time.
        lzz = 0
        lCounter = 0

        ' One pass per tile row; each pass advances the tile cursor once and replaces pSurface
        ' with that tile's terrain before any polygon in the tile is processed.
        For lzz = 0 To llayersNo - 1
            pFeature = pFtrCursor.NextFeature
            strTiledULHPath = CStr(pFeature.Value(lTiffDirIndex))
            strTiledULHName = CStr(pFeature.Value(lTiffNameIndex))
            lTerrainTypeValue = CInt(pFeature.Value(lTerrainTypeIndex))

            ' A terrain type of 0 opens the tile as a grid raster wrapped in a RasterSurface over
            ' its first band; any other value opens a TIN from the same directory and name.
            If lTerrainTypeValue = 0 Then
                'Open DEM as Raster Surface
                Dim pMYRaster As IRaster
                pMYRaster = MiscUtil.GetRaster(strTiledULHPath, strTiledULHName)
                ' A grid that cannot be opened stops the whole run with 20000, and the message
                ' names the directory and tile so the missing data can be found.
                If pMYRaster Is Nothing Then
                    IAreaPositionsWk4TerrainTiles = 20000
                    sErr = "Failed to open GRID at following location:" & vbLf & "Directory: " & strTiledULHPath & vbLf & "Name: " & strTiledULHName
                    GoTo ErrorReport
                Else
                    pRasterSurface = New RasterSurface
                    Dim pRasterBandCol As IRasterBandCollection
                    pRasterBandCol = CType(pMYRaster, IRasterBandCollection)
                    pRasterSurface.RasterBand = pRasterBandCol.Item(0)
                    pSurface = CType(pRasterSurface, ISurface)     'define terrain data
                End If
            Else
                'Open TIN as Terrain Dataset
                pTin = dbUtil.OpenTin(strTiledULHPath, strTiledULHName)
                pGeoDataset = CType(pTin, IGeoDataset)
                pSurface = CType(pGeoDataset, ISurface)   'define terrain data
            End If

            'Create a spatial filter to select out the Ineffective Area Polygons that lie within the current tile.
            'One crossing a tile edge is in no tile and is counted as not converted after the loop; one in two
            'overlapping tiles is done for the first only (cDone holds the OIDs done).
            pIASpatialFilter = New SpatialFilter
            With pIASpatialFilter
                .Geometry = pFeature.Shape
                .GeometryField = UCase(pIAFeatClass.ShapeFieldName)
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
            End With
            'A set of Ineffective Area Polygons within the current tile.
            pIACursor = pIAFeatClass.Search(pIASpatialFilter, False)
            pIAPolyFeature = pIACursor.NextFeature

            While Not pIAPolyFeature Is Nothing
                If Not pTrackCancel.Continue Then
                    IAreaPositionsWk4TerrainTiles = 20000
                    sErr = "Operation cancelled by the user!"
                    GoTo ErrorReport
                End If
                ' The OID is stored both as item and as string key, so Contains on the key finds a
                ' polygon already processed in an earlier tile and moves straight on to the next
                ' feature.
                If cDone.Contains(CStr(pIAPolyFeature.OID)) Then pIAPolyFeature = pIACursor.NextFeature : Continue While
                cDone.Add(pIAPolyFeature.OID, CStr(pIAPolyFeature.OID))
                If MiscUtil.IsDataNull(pIAPolyFeature, iIAHydroID) Then
                    IAreaPositionsWk4TerrainTiles = 20000
                    sErr = vbNewLine & "HydroID attribute is not populated " & _
                                vbNewLine & "for Ineffective Area feature " & _
                                "OID = " & pIAPolyFeature.OID
                    GoTo ErrorReport
                End If

                ' The progress bar steps once per distinct polygon, up to lCount set earlier; the
                ' message shows the running count and the Esc hint that the cancel tracker checks.
                lCounter = lCounter + 1
                progressor.Step()
                progressor.Message = "Adding row to IA table " & lCounter & " ... Hit Esc to Cancel"

                '--------------------------------------------------------
                'Loop through XS CutLine intersects with current IA feature
                '--------------------------------------------------------
                'Intersect the current Ineffective Area Polygon with Cross-Section Centerline.
                pIASpatialFilter = New SpatialFilter
                With pIASpatialFilter
                    .Geometry = pIAPolyFeature.Shape
                    .GeometryField = "SHAPE"
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With
                'A set of Cross-Sections that intersect with current Ineffective Area Polygons.
                pXSCursor = pXSFeatClass.Search(pIASpatialFilter, False)
                lNumFeatures = pXSFeatClass.FeatureCount(pIASpatialFilter)

                'Extract Cross-Section Centerline which intersects with Ineffective Area Polygon.
                pXSFeature = pXSCursor.NextFeature
                ' The polygon's topological operator is taken once per polygon and reused to
                ' intersect it with each cut line in the inner loop.
                pXSTopoOp = CType(pIAPolyFeature.Shape, ITopologicalOperator)
                While Not pXSFeature Is Nothing
                    If MiscUtil.IsDataNull(pXSFeature, iXSHydroID) Then
                        IAreaPositionsWk4TerrainTiles = 20000
                        sErr = vbNewLine & "HydroID attribute is not populated " & _
                            vbNewLine & "for XS CutLine feature " & _
                            "OID = " & pXSFeature.OID
                        GoTo ErrorReport
                    End If

                    ' Each cut line gets a fresh keyed collection of points, keyed by distance
                    ' along the line as text: its start at 0, its end at the full length, and
                    ' every boundary crossing in between.
                    pCenterLine = CType(pXSFeature.Shape, ICurve)
                    pCenterLineLen = pCenterLine.Length
                    ' get collection
                    pPointCollect = New dCollection
                    pSource = New ESRI.ArcGIS.Geometry.Point  ' extract from centerline

                    pCenterLine.QueryFromPoint(pSource)

                    dEnd = 0   ' get the M of the starting point
                    pPointCollect.Add(pSource, CStr(dEnd))  ' add the startpoint to the collection; dEnd is used as the sort index
                    pSource = New ESRI.ArcGIS.Geometry.Point   ' reset
                    pCenterLine.QueryToPoint(pSource)   ' create a point on the centerline that represents the endpoint
                    dEnd = pCenterLineLen
                    pPointCollect.Add(pSource, CStr(dEnd))  ' add the endpoint to the collection; dEnd is used as the sort index

                    'Intersect the current Ineffective Area Polygon boundary with current XS centerline to get intersection points.
                    pXSGeometryCollection = CType(pXSTopoOp.Intersect(pXSFeature.Shape, esriGeometryDimension.esriGeometry0Dimension), IGeometryCollection)

                    ' QueryPointAndDistance with asRatio False puts into dEnd the distance from
                    ' the line start to the nearest point on it, so crossings share the scale of
                    ' the start and end keys. For example, a 100-unit line crossed at 30 and 70
                    ' yields keys 0, 100, 30 and 70.
                    For k = 0 To pXSGeometryCollection.GeometryCount - 1
                        pSource = CType(pXSGeometryCollection.Geometry(k), IPoint)
                        pCenterLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                            pSource, False, pOutpoint, dEnd, dPE, bRight)
                        pPointCollect.Add(pSource, CStr(dEnd)) ' add the X-section/IAreaPolygon intersect(s) to the collection; dEnd is the sort index
                    Next

                    ' sort and add to a collection
                    lPointCount = pPointCollect.Count
                    ReDim vValueArr(lPointCount - 1)
                    ReDim vIndexArr(lPointCount - 1)
                    k = 0
                    dEnd = -1

                    ' vValueArr takes the keys converted back to Double, and vIndexArr the 1-based
                    ' insertion position of each point. After sorting, vIndexArr(k) therefore
                    ' tells which stored point belongs at sorted place k.
                    For Each vSortedKey In pPointCollect.ReturnKeys
                        vValueArr(k) = vSortedKey
                        vIndexArr(k) = k + 1
                        k = k + 1
                    Next

                    ' Sorting carries the indexes along: distances 0, 100, 30, 70 with indexes 1,
                    ' 2, 3, 4 become 0, 30, 70, 100 with indexes 1, 3, 4, 2.
                    SortAsc(vValueArr, vIndexArr, lPointCount)

                    ' Get the sorted point array and save into a collection
                    Dim colSortedPoints As Collection
                    colSortedPoints = New Collection

                    ' colSortedPoints is a 1-based Collection, so its Item(k + 1) is the point
                    ' whose distance is vValueArr(k).
                    For k = 0 To lPointCount - 1  ' for each part
                        colSortedPoints.Add(pPointCollect.ReturnValues.Item(vIndexArr(k)))
                    Next k

                    'Find left and right XS centerline intersect with Ineffective Area Polygon from all the intersects.
                    For k = 1 To colSortedPoints.Count - 1
                        ' Each pass looks at one stretch between consecutive sorted points and
                        ' tests its midpoint; only stretches whose midpoint lies inside the
                        ' polygon become rows. With 0, 30, 70, 100 the midpoints are 15, 50 and
                        ' 85, so a polygon spanning 30 to 70 yields one row. A line wholly inside,
                        ' with no crossings, yields its single stretch from 0 to the full length.
                        dXsStartM = vValueArr(k - 1)
                        dXsEndM = vValueArr(k)
                        dSplitAY = (vValueArr(k - 1) + vValueArr(k)) / 2
                        pSource = New ESRI.ArcGIS.Geometry.Point
                        pCenterLine.QueryPoint(esriSegmentExtension.esriNoExtension, dSplitAY, False, pSource)
                        'This code checks whether the Mid-point of consecutive Intersect Points lie inside the IA polygon.                  
                        If IsWithin(pSource, pIAPolyFeature) Then

                            ' Item(k) and Item(k + 1) are the points at the stretch's start and
                            ' end distances; their elevations become BegElev and EndElev.
                            pSplitPtARight = CType(colSortedPoints.Item(k), IPoint)
                            dSplitPtARight = pSurface.GetElevation(pSplitPtARight)
                            pSplitPtALeft = CType(colSortedPoints.Item(k + 1), IPoint)
                            dSplitPtALeft = pSurface.GetElevation(pSplitPtALeft)

                            'Terrain surface might not cover the complete IA range. This will result in void Z values
                            If pSurface.IsVoidZ(dSplitPtARight) Or pSurface.IsVoidZ(dSplitPtALeft) Then
                                ' A void elevation at either end stops the whole run with 20003,
                                ' naming both the polygon and the cut line OID.
                                IAreaPositionsWk4TerrainTiles = 20003
                                sErr = "The intersection point is not located on terrain surface!" & vbNewLine & _
                                       "Ineffective Area OID = " & pIAPolyFeature.OID & vbNewLine & _
                                       "XS CutLine OID = " & vbNewLine & _
                                       pXSFeature.OID
                                GoTo ErrorReport
                            End If

                            'XS2DID and IA2DID are stored as integer numbers
                            If Not MiscUtil.IsDataNull(pXSFeature, iXSHydroID) Then
                                ' Both HydroIDs were already checked for null earlier in the
                                ' loops, so these guards always take the value, converted with
                                ' CInt to the integer form the IDs are stored in.
                                pXSID = CInt(pXSFeature.Value(iXSHydroID))
                            End If
                            If Not MiscUtil.IsDataNull(pIAPolyFeature, iIAHydroID) Then
                                pIAID = CInt(pIAPolyFeature.Value(iIAHydroID))
                            End If

                            'Convert start and end point to fraction
                            dBegFrac = dXsStartM / pCenterLineLen
                            ' Fractions run from 0 at the line start to 1 at its end; the stretch
                            ' 30 to 70 on a 100-unit line gives 0.3 and 0.7.
                            dEndFrac = dXsEndM / pCenterLineLen

                            'find the user elevation
                            sUserElev = GetUserElevation(aUserElev, pXSID, pIAID)

                            'only add value if its not empty or does not exist
                            If sUserElev <> "" Then
                                ' An empty answer from GetUserElevation means no earlier value for
                                ' this line and area pair; otherwise the stored text is read back
                                ' with CDbl, the reverse of the CStr used when the old rows were
                                ' saved.
                                dUserElev = CDbl(sUserElev)
                                bUserElev = True
                            Else
                                bUserElev = False
                            End If

                            'Now add record to Data Table
                            pSurveyRow = pTable.CreateRow
                            ' IDs, fractions and both elevations are written for every row; the
                            ' user elevation is written only when a stored value was found.
                            pSurveyRow.Value(iXS2DID) = pXSID
                            pSurveyRow.Value(iIA2DID) = pIAID
                            pSurveyRow.Value(iBegFrac) = dBegFrac
                            pSurveyRow.Value(iEndFrac) = dEndFrac
                            pSurveyRow.Value(iBegElev) = dSplitPtARight
                            pSurveyRow.Value(iEndElev) = dSplitPtALeft

                            If bUserElev Then
                                'only add elevation if it exists
                                pSurveyRow.Value(iUserElev) = dUserElev
                            End If
                            ' Store commits the row within the edit session; nothing is saved to
                            ' the workspace until StopEditing(True) after the loops.
                            pSurveyRow.Store()

                        End If

                    Next k

                    pXSFeature = pXSCursor.NextFeature
                End While

                ' Each cut line cursor is released once its polygon is finished, before the next
                ' polygon opens a new one.
                If Not pXSCursor Is Nothing Then
                    MiscUtil.ReleaseComObject(pXSCursor)
                    pXSCursor = Nothing
                End If
                pIAPolyFeature = pIACursor.NextFeature
            End While

            If Not pIACursor Is Nothing Then
                MiscUtil.ReleaseComObject(pIACursor)
                pIACursor = Nothing
            End If
        Next lzz

        If Not pFtrCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursor)
            pFtrCursor = Nothing
        End If

        ' Edits are saved before the count check, so rows for contained polygons are kept even
        ' when some polygons were not converted.
        m_pEditor.StopEditing(True)

        ' Err.Number is 0 here after a clean run. For example, 10 polygons with 8 contained in
        ' tiles leave lCounter at 8, so the result becomes -99 and m_err reports 2 polygons not
        ' converted.
        IAreaPositionsWk4TerrainTiles = Err.Number
        If lCounter < lCount Then
            IAreaPositionsWk4TerrainTiles = -99
            m_err = "Failed to convert " & (lCount - lCounter) & " ineffective area features" & vbNewLine & _
                "You may have ineffective areas intersecting multiple tiles." & vbNewLine & _
                "TelnoVik requires that each ineffective area be completely contained in single tile."
        End If

        progressor.Hide()

        Exit Function

' Jumps here carry a preset result and sErr. The handler below then releases cursors, hides the
' progress bar and discards the edit session.
ErrorReport:
        GeoRasNetConfig.ApErrorHandler(20001, "IneffPositionsWk", sErr)

ErrorHandler:
        If Not pXSCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pXSCursor)
            pXSCursor = Nothing
        End If
        If Not pIACursor Is Nothing Then
            MiscUtil.ReleaseComObject(pIACursor)
            pIACursor = Nothing
        End If
        ' The code preset before the jump is replaced only when an error number is pending at this
        ' point.
        If Err.Number <> 0 Then IAreaPositionsWk4TerrainTiles = Err.Number
        If Not progressor Is Nothing Then progressor.Hide()

        'Stop Editing without Saving
        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
            ' Ending without saving drops every row stored since StartEditing, so a failure
            ' part-way through keeps none of this run's new positions.
            m_pEditor.StopEditing(False)
        End If

        ' m_err gets Err.Description unless the stored application error's message is 20000; with
        ' no stored application error it gets both the number and the description.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then

            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sLayerKey = Err.Description
                m_err = sLayerKey

            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' The terrain is one TIN or DEM layer from the dialog. The polygons processed are the layer's
    ''' selected features, or all of them when nothing is selected. Each polygon is intersected with
    ''' every cut line it touches, and each stretch of line inside it becomes a row with start and
    ''' end fractions and elevations. The result is Err.Number, 0 after a clean run; input problems
    ''' set 20003 and cancellation or per-feature data errors set 20000 before the error path.
    ''' </summary>
    Private Function IAreaPositionsWk(ByVal pApProgMgr As ApProgworkMgr, _
                                     ByVal cApLayers As ApLayers, ByVal sTitle As String, _
                                     ByVal pHashtable As Hashtable) As Integer
        'PURPOSE: Compute the positions where the cross-section cut lines cross the
        '         ineffective flow area polygons and store them with their terrain
        '         elevations in the positions table.
        'INPUT: pApProgMgr (ApProgworkMgr) the framework manager
        '       cApLayers (collection of ApLayers) a collection of layers
        '       sTitle (string) the title of the operation
        '       pHashtable (Hashtable) holds the custom form
        Dim sErr As String = ""
        Dim sLayerKey As String
        Dim progressor As IStepProgressor

        ' ERROR HANDLE
        On Error GoTo ErrorHandler

        'set the cursor
        Dim pMouseCursor As IMouseCursor
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If

        ' Verify input variables
        If cApLayers Is Nothing Then
            IAreaPositionsWk = 20003
            sErr = "Problem with the input layers,Operation cancelled!"
            GoTo ErrorReport
        ElseIf cApLayers.Count = 0 Then
            IAreaPositionsWk = 20003
            sErr = "Problem with input layers,Operation cancelled!"
            GoTo ErrorReport
        End If

        'first set cursor; used for user hints
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If
        m_pApp.StatusBar.Message(0) = "Extracting ineffective area positions..."
        '----------------------------------------------------------
        'Get the input dataset information
        '----------------------------------------------------------
        Dim dlgPositions As frmIneffPositions
        ' Only the form's chkElevation checkbox is used, to decide whether earlier user elevations
        ' are carried over.
        dlgPositions = CType(pHashtable("CustomForm"), frmIneffPositions)

        Dim pIALayer As ApLayer, pXSLayer As ApLayer, pApLayer As ApLayer
        Dim pIAFeatLayer As IFeatureLayer, pXSFeatLayer As IFeatureLayer
        Dim pIAFeatClass As IFeatureClass, pXSFeatClass As IFeatureClass
        Dim pIATable As ITable, pXSTable As ITable, pTable As ITable
        Dim pSurface As ISurface
        Dim pSurveyRow As IRow
        'these are used for expanded ARC/TERRAIN fields with the ApLayer.Fields collection that is read from ApConfig.xml
        Dim iIAHydroID As Integer, iXSHydroID As Integer
        Dim iIA2DID As Integer, iXS2DID As Integer
        Dim iBegFrac As Integer, iEndFrac As Integer
        Dim iBegElev As Integer, iEndElev As Integer, iUserElev As Integer
        Dim lResult As Integer

        Dim pIAHydroID As ApField, pXSHydroID As ApField
        Dim pIA2DID As ApField, pXS2DID As ApField
        Dim pBegFrac As ApField, pEndFrac As ApField
        Dim pBegElev As ApField, pEndElev As ApField, pUserElev As ApField

        'Tin or Raster Data
        Dim pTinApLayer As ApLayer
        Dim pTinLayer As ITinLayer
        Dim pDemApLayer As ApLayer
        Dim pRasterLayer As IRasterLayer
        Dim pRasterSurface As IRasterSurface
        Dim pRaster As IRaster
        Dim pRasterBandCol As IRasterBandCollection

        pIALayer = cApLayers.GetApLayerByTagName("IneffAreas")
        pIAFeatLayer = CType(pIALayer.pLayer, IFeatureLayer)
        If Not pIAFeatLayer.Valid Then
            sErr = "Ineffective Area layer is invalid."
            IAreaPositionsWk = 20003
            GoTo ErrorReport
        End If
        pIAFeatClass = pIAFeatLayer.FeatureClass
        If pIAFeatClass.FeatureCount(Nothing) = 0 Then
            IAreaPositionsWk = 20003
            sErr = "No features found in Ineffective Area layer."
            GoTo ErrorReport
        End If
        pIATable = CType(pIAFeatClass, ITable)

        pXSLayer = cApLayers.GetApLayerByTagName("XSCutLines")
        pXSFeatLayer = CType(pXSLayer.pLayer, IFeatureLayer)
        If Not pXSFeatLayer.Valid Then
            sErr = "Cross-Section 2D layer is invalid."
            IAreaPositionsWk = 20003
            GoTo ErrorReport
        End If
        pXSFeatClass = pXSFeatLayer.FeatureClass
        If pXSFeatClass.FeatureCount(Nothing) = 0 Then
            IAreaPositionsWk = 20003
            sErr = "No features found in 2D Cross-Section layer."
            GoTo ErrorReport
        End If
        pXSTable = CType(pXSFeatClass, ITable)

        pApLayer = cApLayers.GetApLayerByTagName("IneffectivePositions")
        pTable = pApLayer.pTable

        ' A TIN dataset serves directly as the surface, while a DEM is wrapped in a RasterSurface
        ' over its first band. This flag must agree with the one IAreaPositionsWp used, since that
        ' choice set the terrain tag requested here.
        If GeoRasNetConfig.g_bIsTINPrePro Then
            pTinApLayer = cApLayers.GetApLayerByTagName("TerrainTin")
            pTinLayer = CType(pTinApLayer.pLayer, ITinLayer)
            pSurface = CType(pTinLayer.Dataset, ISurface)
        Else
            pDemApLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
            pRasterLayer = CType(pDemApLayer.pLayer, IRasterLayer)
            pRaster = pRasterLayer.Raster
            pRaster = pRasterLayer.Raster
            pRasterSurface = New RasterSurface
            pRasterBandCol = CType(pRaster, IRasterBandCollection)
            pRasterSurface.RasterBand = pRasterBandCol.Item(0)
            pSurface = CType(pRasterSurface, ISurface)
        End If

        'get all relevant GeoRAS fields based on names only 
        pXS2DID = pApLayer.Fields.GetApFieldByTagName("XS2DID")
        pIA2DID = pApLayer.Fields.GetApFieldByTagName("IA2DID")
        pBegFrac = pApLayer.Fields.GetApFieldByTagName("BegFrac")
        pEndFrac = pApLayer.Fields.GetApFieldByTagName("EndFrac")
        pBegElev = pApLayer.Fields.GetApFieldByTagName("BegElev")
        pEndElev = pApLayer.Fields.GetApFieldByTagName("EndElev")
        pUserElev = pApLayer.Fields.GetApFieldByTagName("UserElev")

        pXSHydroID = pXSLayer.Fields.GetApFieldByTagName("HydroID")

        pIAHydroID = pIALayer.Fields.GetApFieldByTagName("HydroID")

        'set specific fields by trying to match names for the expanded case or by
        '  using the index for old style georas
        iXS2DID = pTable.FindField(pXS2DID.Name)
        iIA2DID = pTable.FindField(pIA2DID.Name)
        iBegFrac = pTable.FindField(pBegFrac.Name)
        iEndFrac = pTable.FindField(pEndFrac.Name)
        iBegElev = pTable.FindField(pBegElev.Name)
        iEndElev = pTable.FindField(pEndElev.Name)
        iUserElev = pTable.FindField(pUserElev.Name)

        iXSHydroID = pXSFeatClass.FindField(pXSHydroID.Name)
        iIAHydroID = pIAFeatClass.FindField(pIAHydroID.Name)

        lResult = MiscUtil.CheckHydroID(pXSFeatClass, iXSHydroID)
        If lResult <> 0 Then
            If lResult = -99 Then
                IAreaPositionsWk = 20003
                sErr = "HydroID for cross-section features are invalid."
            Else
                IAreaPositionsWk = 20003
                sErr = "HydroID for cross-section feature OID " & lResult & " is null."
            End If
            GoTo ErrorReport
        End If

        lResult = MiscUtil.CheckHydroID(pIAFeatClass, iIAHydroID)
        If lResult <> 0 Then
            If lResult = -99 Then
                IAreaPositionsWk = 20003
                sErr = "HydroID for ineffective area features are invalid."
            Else
                IAreaPositionsWk = 20003
                sErr = "HydroID for ineffective area feature OID " & lResult & " is null."
            End If
            GoTo ErrorReport
        End If

        'Keep the user elevations if requested, then clear the positions table
        Dim pICursor As ICursor
        Dim sUserElev As String
        Dim aUserElev(,) As String
        Dim lNumFeatures As Integer
        Dim pWorkspace As IWorkspace
        Dim pDataset As IDataset
        Dim lCount As Integer
        Dim i As Integer
        Dim pTrackCancel As ITrackCancel

        'Elevation in the IneffPosition table does not match elevation in Terrain Dataset
        'as preferred, remove both the UserElev and Elev fields from the positions table and
        'recalculate the elevation
        If dlgPositions.chkElevation.Checked = True Then
            lCount = pTable.RowCount(Nothing)
            If lCount > 0 Then
                ReDim aUserElev(lCount, 2)
                pICursor = pTable.Search(Nothing, False)   'table to be deleted
                pSurveyRow = pICursor.NextRow
                For i = 0 To lCount - 1
                    'Store User Elevation for batch use
                    If Not MiscUtil.IsDataNull(pSurveyRow, iUserElev) Then
                        sUserElev = CStr(pSurveyRow.Value(iUserElev))
                        aUserElev(i, 0) = CStr(pSurveyRow.Value(iIA2DID))
                        aUserElev(i, 1) = CStr(pSurveyRow.Value(iXS2DID))
                        aUserElev(i, 2) = sUserElev
                    End If
                    pSurveyRow = pICursor.NextRow
                Next i
            End If
        End If
        ' The table is emptied before the run, so afterwards it holds only the positions from this
        ' run; running again replaces the rows rather than adding to them.
        pTable.DeleteSearchedRows(Nothing)

        'Get the Input File and location
        pDataset = CType(pIAFeatClass, IDataset)
        pWorkspace = pDataset.Workspace
        ' The session belongs to this function: it is saved after the loops and discarded in
        ' ErrorHandler.
        m_pEditor.StartEditing(pWorkspace)  'Start Editing Mode

        '-------------------------------------------------------------
        ' STATUS BAR PROGRESSOR
        '-------------------------------------------------------------
        pTrackCancel = New CancelTracker
        With m_pApp.StatusBar
            progressor = .ProgressBar
            progressor.Show()
        End With

        Dim pCenterLine As ICurve, pCenterLineLen As Double
        Dim pSource As IPoint
        Dim dEnd As Double, pOutpoint As IPoint
        Dim dPE As Double, bRight As Boolean
        Dim vSortedKey As Object, pPointCollect As dCollection
        Dim vValueArr() As Double, vIndexArr() As Integer, lPointCount As Integer
        Dim k As Integer
        Dim dXsStartM As Double, dXsEndM As Double
        Dim pSplitPtALeft As IPoint, pSplitPtARight As IPoint, dSplitAY As Double
        Dim dSplitPtALeft As Double, dSplitPtARight As Double

        Dim dBegFrac As Double, dEndFrac As Double
        Dim pIAID As Integer, pXSID As Integer
        Dim pIAPolyFeature As IFeature
        Dim pIASpatialFilter As ISpatialFilter, pIACursor As IFeatureCursor
        Dim pXSFeature As IFeature
        Dim pXSTopoOp As ITopologicalOperator
        Dim pXSGeometryCollection As IGeometryCollection
        Dim pXSCursor As IFeatureCursor

        Dim dUserElev As Double, bUserElev As Boolean

        '-------------------------------------------------------------
        ' LOOP THROUGH EACH INEFFECTIVE AREA
        '-------------------------------------------------------------
        Dim lCounter As Integer

        Dim pSelection As ISelectionSet
        Dim pFeatSelect As IFeatureSelection
        ' A selection on the ineffective area layer limits the run to those polygons, and the
        ' progress range follows whichever set is used.
        pFeatSelect = CType(pIAFeatLayer, IFeatureSelection)
        pSelection = pFeatSelect.SelectionSet

        If pSelection.Count > 0 Then
            ' ISelectionSet.Search hands back its cursor through the last argument rather than as
            ' a return value.
            pSelection.Search(Nothing, False, pIACursor)
            lNumFeatures = pSelection.Count
        Else
            pIACursor = pIAFeatClass.Search(Nothing, False)
            lNumFeatures = pIAFeatClass.FeatureCount(Nothing)
        End If
        ' The range is set only when there are polygons to process; with none, the loop below does
        ' not run and no rows are written.
        If lNumFeatures > 0 Then
            With progressor
                .MaxRange = lNumFeatures
                .MinRange = 0
                .Message = "Extracting ineffective area positions..."
                .StepValue = 1
                .Position = 0
            End With
        End If

        pIAPolyFeature = pIACursor.NextFeature
        pPointCollect = New dCollection
        lCounter = 0
        While Not pIAPolyFeature Is Nothing
            ' Esc is picked up through the cancel tracker before each polygon. Cancelling sets
            ' 20000, which the caller treats as a quiet stop, and the handler discards the rows
            ' written so far.
            If Not pTrackCancel.Continue Then
                IAreaPositionsWk = 20000
                sErr = "Operation cancelled by the user!"
                GoTo ErrorReport
            End If
            ' A null HydroID on one polygon stops the whole run with 20000 and names the polygon's
            ' OID.
            If MiscUtil.IsDataNull(pIAPolyFeature, iIAHydroID) Then
                IAreaPositionsWk = 20000
                sErr = vbNewLine & "HydroID attribute is not populated " & _
                        vbNewLine & "for Ineffective Area feature " & _
                        "OID = " & pIAPolyFeature.OID
                GoTo ErrorReport
            End If
            lCounter = lCounter + 1
            progressor.Step()
            progressor.Message = "Adding row to IA table " & lCounter & " ... Hit Esc to Cancel"
            '--------------------------------------------------------
            'Loop through XS CutLine intersects with current IA feature
            '--------------------------------------------------------
            'Intersect the current Ineffective Area Polygon with Cross-Section Centerline.
            pIASpatialFilter = New SpatialFilter
            With pIASpatialFilter
                .Geometry = pIAPolyFeature.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            'A set of Cross-Sections that intersect with current Ineffective Area Polygons.
            pXSCursor = pXSFeatClass.Search(pIASpatialFilter, False)
            lNumFeatures = pXSFeatClass.FeatureCount(pIASpatialFilter)

            'Extract Cross-Section Centerline which intersects with Ineffective Area Polygon.
            pXSFeature = pXSCursor.NextFeature
            ' The polygon's topological operator is reused for every cut line the spatial search
            ' returned for this polygon.
            pXSTopoOp = CType(pIAPolyFeature.Shape, ITopologicalOperator)
            While Not pXSFeature Is Nothing
                If MiscUtil.IsDataNull(pXSFeature, iXSHydroID) Then
                    IAreaPositionsWk = 20000
                    sErr = vbNewLine & "HydroID attribute is not populated " & _
                        vbNewLine & "for XS CutLine feature " & _
                        "OID = " & pXSFeature.OID
                    GoTo ErrorReport
                End If

                ' Start point at 0 and end point at the full length are always in the collection,
                ' so every line gives at least one stretch to test even when its crossings are
                ' missing.
                pCenterLine = CType(pXSFeature.Shape, ICurve)
                pCenterLineLen = pCenterLine.Length
                ' get collection
                pPointCollect = New dCollection
                pSource = New ESRI.ArcGIS.Geometry.Point  ' extract from centerline

                pCenterLine.QueryFromPoint(pSource)

                dEnd = 0   ' get the M of the starting point
                pPointCollect.Add(pSource, CStr(dEnd))  ' add the startpoint to the collection; dEnd is used as the sort index
                pSource = New ESRI.ArcGIS.Geometry.Point   ' reset
                pCenterLine.QueryToPoint(pSource)   ' create a point on the centerline that represents the endpoint
                dEnd = pCenterLineLen
                pPointCollect.Add(pSource, CStr(dEnd))  ' add the endpoint to the collection; dEnd is used as the sort index

                'Intersect the current Ineffective Area Polygon boundary with current XS centerline to get intersection points.
                pXSGeometryCollection = CType(pXSTopoOp.Intersect(pXSFeature.Shape, esriGeometryDimension.esriGeometry0Dimension), IGeometryCollection)

                ' Each 0-dimensional intersection point is keyed by its distance along the line,
                ' which puts all points on one scale for sorting.
                For k = 0 To pXSGeometryCollection.GeometryCount - 1
                    pSource = CType(pXSGeometryCollection.Geometry(k), IPoint)
                    pCenterLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                        pSource, False, pOutpoint, dEnd, dPE, bRight)
                    pPointCollect.Add(pSource, CStr(dEnd)) ' add the X-section/IAreaPolygon intersect(s) to the collection; dEnd is the sort index
                Next

                ' sort and add to a collection
                lPointCount = pPointCollect.Count
                ' Both arrays are sized to the number of keyed points; vIndexArr starts at 1 so
                ' its values can index the 1-based collection that holds the points.
                ReDim vValueArr(lPointCount - 1)
                ReDim vIndexArr(lPointCount - 1)
                k = 0
                dEnd = -1

                For Each vSortedKey In pPointCollect.ReturnKeys
                    vValueArr(k) = vSortedKey
                    vIndexArr(k) = k + 1
                    k = k + 1
                Next

                ' Afterwards vValueArr is ascending and vIndexArr lists the stored points in that
                ' order.
                SortAsc(vValueArr, vIndexArr, lPointCount)

                ' Get the sorted point array and save into a collection
                Dim colSortedPoints As Collection
                colSortedPoints = New Collection

                For k = 0 To lPointCount - 1  ' for each part
                    ' Reordered points are copied into a new Collection, so position k + 1 in it
                    ' matches vValueArr(k).
                    colSortedPoints.Add(pPointCollect.ReturnValues.Item(vIndexArr(k)))
                Next k

                'Find left and right XS centerline intersect with Ineffective Area Polygon from all the intersects.
                For k = 1 To colSortedPoints.Count - 1
                    ' Consecutive sorted distances bound each stretch; testing the midpoint
                    ' separates stretches inside the polygon from gaps between separate crossings
                    ' of it.
                    dXsStartM = vValueArr(k - 1)
                    dXsEndM = vValueArr(k)
                    dSplitAY = (vValueArr(k - 1) + vValueArr(k)) / 2
                    pSource = New ESRI.ArcGIS.Geometry.Point
                    pCenterLine.QueryPoint(esriSegmentExtension.esriNoExtension, dSplitAY, False, pSource)
                    'This code checks whether the Mid-point of consecutive Intersect Points lie inside the IA polygon.                  
                    If IsWithin(pSource, pIAPolyFeature) Then

                        ' The stretch's start point gives BegElev and its end point gives EndElev,
                        ' both read from the single surface.
                        pSplitPtARight = CType(colSortedPoints.Item(k), IPoint)
                        dSplitPtARight = pSurface.GetElevation(pSplitPtARight)

                        pSplitPtALeft = CType(colSortedPoints.Item(k + 1), IPoint)
                        dSplitPtALeft = pSurface.GetElevation(pSplitPtALeft)

                        'Terrain surface might not cover the complete IA range. This will result in void Z values
                        If pSurface.IsVoidZ(dSplitPtARight) Or pSurface.IsVoidZ(dSplitPtALeft) Then
                            ' A void Z means the surface does not cover that point, and the run
                            ' stops with 20003 naming the polygon and cut line OIDs.
                            IAreaPositionsWk = 20003
                            sErr = "The intersection point is not located on terrain surface!" & vbNewLine & _
                                   "Ineffective Area OID = " & pIAPolyFeature.OID & vbNewLine & _
                                   "XS CutLine OID = " & vbNewLine & _
                                   pXSFeature.OID
                            GoTo ErrorReport
                        End If

                        'XS2DID and IA2DID are stored as integer numbers
                        If Not MiscUtil.IsDataNull(pXSFeature, iXSHydroID) Then
                            pXSID = CInt(pXSFeature.Value(iXSHydroID))
                        End If
                        If Not MiscUtil.IsDataNull(pIAPolyFeature, iIAHydroID) Then
                            pIAID = CInt(pIAPolyFeature.Value(iIAHydroID))
                        End If

                        'Convert start and end point to fraction
                        dBegFrac = dXsStartM / pCenterLineLen
                        ' Dividing by the line length turns distances into fractions from 0 to 1.
                        dEndFrac = dXsEndM / pCenterLineLen

                        'find the user elevation
                        sUserElev = GetUserElevation(aUserElev, pXSID, pIAID)

                        'only add value if its not empty or does not exist
                        If sUserElev <> "" Then
                            dUserElev = CDbl(sUserElev)
                            bUserElev = True
                        Else
                            bUserElev = False
                        End If

                        'Now add record to Data Table
                        pSurveyRow = pTable.CreateRow
                        ' IDs, fractions and both elevations are written on every row; UserElev
                        ' only when a stored value matched.
                        pSurveyRow.Value(iXS2DID) = pXSID
                        pSurveyRow.Value(iIA2DID) = pIAID
                        pSurveyRow.Value(iBegFrac) = dBegFrac
                        pSurveyRow.Value(iEndFrac) = dEndFrac
                        pSurveyRow.Value(iBegElev) = dSplitPtARight
                        pSurveyRow.Value(iEndElev) = dSplitPtALeft

                        If bUserElev Then
                            'only add elevation if it exists
                            pSurveyRow.Value(iUserElev) = dUserElev
                        End If
                        pSurveyRow.Store()

                    End If

                Next k

                ' Moves to the next cut line that intersects this polygon; the outer loop then
                ' fetches the next polygon.
                pXSFeature = pXSCursor.NextFeature
            End While

            pIAPolyFeature = pIACursor.NextFeature
        End While

        ' Cursors are released before the edit session is saved and ended.
        If Not pXSCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pXSCursor)
            pXSCursor = Nothing
        End If
        If Not pIACursor Is Nothing Then
            MiscUtil.ReleaseComObject(pIACursor)
            pIACursor = Nothing
        End If

        'Stop Editing with Saving Changes
        m_pEditor.StopEditing(True)

        ' With no pending error this is 0, the value IAreaPositionsWp treats as success.
        IAreaPositionsWk = Err.Number
        progressor.Hide()

        Exit Function

' Reached with a preset result and sErr; afterwards control continues into ErrorHandler, which
' cleans up and discards the session.
ErrorReport:
        GeoRasNetConfig.ApErrorHandler(20001, "IAreaPositionsWk", sErr)

ErrorHandler:
        If Not pXSCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pXSCursor)
            pXSCursor = Nothing
        End If
        If Not pIACursor Is Nothing Then
            MiscUtil.ReleaseComObject(pIACursor)
            pIACursor = Nothing
        End If
        ' A preset code of 20000 or 20003 survives unless an error number is pending.
        If Err.Number <> 0 Then IAreaPositionsWk = Err.Number
        If Not progressor Is Nothing Then progressor.Hide()

        'Stop Editing without Saving
        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
            ' Only a session still open is stopped; after a clean run it was already saved and
            ' closed above.
            m_pEditor.StopEditing(False)
        End If

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then

            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sLayerKey = Err.Description
                m_err = sLayerKey

            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Answers whether the point lies within the polygon's shape through IRelationalOperator. On an
    ''' error it shows the number and description and returns False, the function's default, so the
    ''' workers skip that stretch instead of aborting.
    ''' </summary>
    Private Function IsWithin(ByVal pPoint As IPoint, ByVal pPolyFeature As IFeature) As Boolean
        On Error GoTo ErrorHandler
        Dim pRelOp As IRelationalOperator
        pRelOp = CType(pPoint, IRelationalOperator)
        Return pRelOp.Within(pPolyFeature.Shape)

ErrorHandler:
        MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, "IsWithin")
    End Function

    ''' <summary>
    ''' Exchange sort in place: each position x is compared with every later position y, and the
    ''' pair is swapped when the earlier value is larger, with the matching SrtIndex entries moved
    ''' alongside. Arrays passed ByVal still share their elements with the caller, so both caller
    ''' arrays come back sorted. n sets how many leading entries take part.
    ''' </summary>
    Public Sub SortAsc(ByVal inValue() As Double, ByVal SrtIndex() As Integer, ByVal n As Integer)
        'Sort the data points in a monotonic way
        '--------------------------------------------------------
        Dim z As Double
        Dim x As Integer, y As Integer
        Dim i As Integer

        'Put the data points in a monotonic way with STA on chainage
        For x = 0 To n - 1
            For y = x + 1 To n - 1
                If inValue(x) > inValue(y) Then
                    z = inValue(x)
                    inValue(x) = inValue(y)
                    inValue(y) = z
                    i = SrtIndex(x)
                    SrtIndex(x) = SrtIndex(y)
                    SrtIndex(y) = i
                End If
            Next y
        Next x

    End Sub

    ''' <summary>
    ''' Scans the whole table for a row with the same cut line ID, area ID, begin fraction and end
    ''' fraction. Fractions are compared as text rounded to 4 decimals, so 0.333333 and 0.33334 both
    ''' become 0.3333 and match. A null in any compared field makes that row fail to match, and any
    ''' error answers False.
    ''' </summary>
    Private Function DoesExist(ByVal pTable As ITable, _
                               ByVal iXSID2D As Integer, _
                               ByVal iIAID2D As Integer, _
                               ByVal iBegFrac As Integer, _
                               ByVal iEndFrac As Integer, _
                               ByVal lXSID2D As Integer, _
                               ByVal lIAID2D As Integer, _
                               ByVal dBegFrac As Double, _
                               ByVal dEndFrac As Double) As Boolean
        On Error GoTo ErrorHandler

        If pTable Is Nothing Then Return False

        Dim pICursor As ICursor
        Dim pSurveyRow As IRow
        Dim sBegFrac As String
        Dim sEndFrac As String
        Dim sdBegFrac As String
        Dim sdEndFrac As String

        ' Both fractions are formatted once before the scan, and each stored fraction is formatted
        ' the same way before comparison.
        sBegFrac = FormatNumber(dBegFrac)
        sEndFrac = FormatNumber(dEndFrac)

        pICursor = pTable.Search(Nothing, False)
        pSurveyRow = pICursor.NextRow

        While Not pSurveyRow Is Nothing
            If Not MiscUtil.IsDataNull(pSurveyRow, iXSID2D) Then
                If pSurveyRow.Value(iXSID2D) = lXSID2D Then
                    If Not MiscUtil.IsDataNull(pSurveyRow, iIAID2D) Then
                        If pSurveyRow.Value(iIAID2D) = lIAID2D Then
                            If Not MiscUtil.IsDataNull(pSurveyRow, iBegFrac) Then
                                sdBegFrac = FormatNumber(CDbl(pSurveyRow.Value(iBegFrac)))
                                If sBegFrac = sdBegFrac Then
                                    If Not MiscUtil.IsDataNull(pSurveyRow, iEndFrac) Then
                                        sdEndFrac = FormatNumber(CDbl(pSurveyRow.Value(iEndFrac)))
                                        If sEndFrac = sdEndFrac Then
                                            DoesExist = True
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            pSurveyRow = pICursor.NextRow
        End While
        DoesExist = False
        Exit Function

ErrorHandler:
        DoesExist = False  'not an error
        Exit Function
    End Function

    ''' <summary>
    ''' Linear scan of the array filled by a worker, with the area ID in column 0 and the line ID in
    ''' column 1, both as text, so the IDs are converted with CStr before comparing. When the box
    ''' was not ticked the array is Nothing; UBound then raises, and the handler answers an empty
    ''' string, which the workers read as no user elevation.
    ''' </summary>
    Private Function GetUserElevation(ByVal sUserElev As String(,), _
                                        ByVal lXSID2D As Integer, _
                                        ByVal lIAID2D As Integer) As String
        'Answer: the stored user elevation for the cross-section and ineffective area, otherwise an empty string

        On Error GoTo ErrorHandler

        GetUserElevation = ""

        Dim i As Integer
        ' Rows up to UBound - 1 are scanned, which covers every filled row. Unfilled slots hold
        ' Nothing and never equal an ID's text, and the first matching row wins.
        For i = 0 To UBound(sUserElev) - 1
            If sUserElev(i, 0) = CStr(lIAID2D) Then
                If sUserElev(i, 1) = CStr(lXSID2D) Then
                    GetUserElevation = sUserElev(i, 2)
                    Exit Function
                End If
            End If
        Next

        Exit Function

ErrorHandler:
        GetUserElevation = ""
    End Function

    ''' <summary>
    ''' Renders a value with numeric formatting: rounded to 4 decimals, left aligned in a width of
    ''' 15, with no plus sign, separator or zero padding. DoesExist uses it to compare fractions at
    ''' that precision. Any failure answers an empty string without a message.
    ''' </summary>
    Private Function FormatNumber(ByVal dValue As Double) As String
        'Answer: Formatted string for each double value
        '--------------------------------------------------------

        On Error GoTo ErrorHandler
        'Create a numeric-format object
        Dim numericFormat As INumericFormat
        numericFormat = New NumericFormat

        'Specify the desired output format
        numericFormat.AlignmentOption = esriNumericAlignmentEnum.esriAlignLeft
        numericFormat.RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals
        ' A width of 15 with left alignment and a fixed 4-decimal rounding gives equal values
        ' identical text, which is what the string comparison in DoesExist relies on.
        numericFormat.AlignmentWidth = 15
        numericFormat.RoundingValue = 4
        numericFormat.ShowPlusSign = False
        numericFormat.UseSeparator = False
        numericFormat.ZeroPad = False

        'Create a number-format object
        Dim numberFormat As INumberFormat
        numberFormat = CType(numericFormat, INumberFormat)

        Return numberFormat.ValueToString(dValue)

ErrorHandler:
        FormatNumber = ""
        'No error message if failed.
        Exit Function
    End Function
End Class
