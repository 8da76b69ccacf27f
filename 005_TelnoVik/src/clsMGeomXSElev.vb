' Adds an ArcMap command that turns 2D cross-section cut lines into 3D polylines by taking their
' elevations from a terrain, which may be a TIN, a DEM or a set of terrain tiles. OnClick prepares
' the session and calls CalcXSElevationsWp, which builds the layer and field parameters for the
' chosen terrain option and shows frmXSElev through the framework's layer wrapper.
' CalcXSElevationsWk then reads the chosen layers, opens an edit session on the output workspace
' and writes one 3D feature per converted cut line. It copies the input attributes, gives each
' feature a new HydroID and keeps the 2D HydroID in XS2DID. GetRaster and OpenTin open the tile
' surfaces from disk, and the shared m_Err field carries the failure text from the work function
' back to the wrapper.
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Editor
Imports stdole
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.ArcGIS.ADF.BaseClasses

''' <summary>
''' Exposes the command to COM under the three identifiers declared below, so ArcMap can create it
''' as a command.
''' </summary>
<ComClass(clsMGeomXSElev.ClassId, clsMGeomXSElev.InterfaceId, clsMGeomXSElev.EventsId)> _
Public Class clsMGeomXSElev
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Fixed COM identifiers for the class, its interface and its events; registered components
    ''' depend on them staying the same.
    ''' </summary>
    Public Const ClassId As String = "24BD5074-20F7-4B11-8B9A-07F0CED4C925"
    Public Const InterfaceId As String = "2790C47B-24C1-4D65-9E31-CD1A7467150D"
    Public Const EventsId As String = "0A2EA7EA-AF08-4D31-8FF6-E2C6738EAD82"

    ''' <summary>
    ''' Application, document and map references, set in OnCreate, OnClick or Init and read by the
    ''' work function.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    ''' <summary>
    ''' Configuration object; its shared flags g_bIsTiledPrePro and g_bIsTINPrePro choose between
    ''' the tiled, TIN and DEM paths throughout the class.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor used both to end a pending session before a run and to open the session in which the
    ''' output features are inserted.
    ''' </summary>
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Last failure text, written by CalcXSElevationsWk, GetRaster and OpenTin and shown by
    ''' CalcXSElevationsWp when the work function returns a nonzero code other than 20000.
    ''' </summary>
    Private m_Err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_pLayer As ILayer
    Private m_pInputGDS As IGeoDataset
    ''' <summary>
    ''' Surface dataset of the current TIN, either the TerrainTin layer's dataset or an opened tile;
    ''' it is released and cleared at the end of each terrain pass.
    ''' </summary>
    Private m_pInputSurfGDS As IGeoDataset
    Private m_pOutFClass As IFeatureClass
    ''' <summary>
    ''' Unique ID manager editor extension; when found, its events are switched off during a run,
    ''' and every exit path of the two Calc functions switches them back on.
    ''' </summary>
    Private m_pUniqueIDExt As UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean
    ''' <summary>
    ''' Source of the new HydroIDs for the 3D features, taken from the extension or created by
    ''' ProgID when the extension is missing.
    ''' </summary>
    Private pUIDGen As ApUIDGen

#Region "COM Registration"
    ''' <summary>
    ''' Registration hooks called when the assembly is registered or unregistered for COM; both
    ''' bodies are empty, so no extra steps run.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
    End Sub
#End Region

    ''' <summary>
    ''' Sets the caption, category, tooltip and help values that BaseCommand shows in ArcMap; a
    ''' failure only raises a warning box, and the command object is still built.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try

            m_caption = "Elevations"
            m_category = "GeoRasNet"
            m_message = "Elevations"
            m_toolTip = "Elevations"
            m_name = "Elevations"
            m_helpID = 21
            m_helpFile = GeoRasNetConfig.g_sHelpFileName


        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Keeps the application and document only when the hook is an ArcMap application; with any
    ''' other hook m_pApp stays Nothing, and Enabled then fails into its handler and reports False.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                'Need to instantiate GeoRasNetConfig with Ap Config 
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Runs the command interactively: it reloads the configuration, checks that the document is
    ''' saved, reads the help topic, closes any open edit session and starts the wrapper in
    ''' non-silent mode.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try

            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' The document and focus map are read again on each click, so the command works on
            ' whatever map is active at that moment.
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            'The command works only on a saved document, so check it before continuing.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub
            m_pEditor = ApConfigWork.Editor
            ' initConfig has just run above, so this check only matters if that load left
            ' g_bXmlLoaded False.
            If Not GeoRasNetConfig.g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            Else
                m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "XSCutLinesElevations", ApConfigWork.pApProgMgr.GetResString(CType(102, ApConfigWork.ApKeyConstants)), "", "")
                ' Falls back to the caption when the configuration has no help topic for this
                ' function.
                m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            End If

            ' Any open edit session is closed first, saving or discarding edits as the user
            ' chooses, because the work function later starts its own session on the output
            ' workspace.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Convert 2D XS Layer to 3D") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Passes 0 so messages are shown; the returned code is not used here, because the
            ' wrapper has already reported the outcome.
            Dim lReturn As Integer = CalcXSElevationsWp(0, m_pApp)

            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Enables the command only when the 3D Analyst extension is present. If the extension exists
    ''' but is not enabled, its state is switched to enabled and the command is enabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            On Error GoTo errDisable
            m_enabled = False
            Dim pExtConfig As IExtensionConfig

            ' pExtConfig was only just declared, so this test always passes and the extension
            ' lookup always runs.
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If

            If Not pExtConfig Is Nothing Then

                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    Return True
                Else
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    Return True
                End If

            Else
                ' Leaving the property here returns the default value, False, so the command stays
                ' disabled when 3D Analyst is not installed.
                Exit Property
            End If
' Any error in the getter, such as a Nothing m_pApp, disables the command instead of raising.
errDisable:
            Return False

        End Get
    End Property

    ''' <summary>
    ''' Sets the same state OnClick sets, for callers that bypass OnClick: the silent path of
    ''' CalcXSElevationsWp and the start of CalcXSElevationsWk.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)

        On Error GoTo errHandler

        m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap

        'Reference the current editor.
        m_pEditor = ApConfigWork.Editor

        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        If ApConfigWork.pApProgMgr Is Nothing Then
            Exit Sub
        Else
            ' Uses the configuration key XSElevations3D, while OnClick reads XSCutLinesElevations.
            ' The topic therefore depends on which entry point ran last, because
            ' CalcXSElevationsWk calls Init again.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "XSElevations3D", ApConfigWork.pApProgMgr.GetResString(CType(102, ApConfigWork.ApKeyConstants)), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
        End If
        Exit Sub

errHandler:
        ' Errors are reported in a box and the sub returns normally, so callers go on with
        ' whatever state was set before the failure.
        MsgBox(Err.Number & ", " & Err.Description)

    End Sub

    '     Command Parameters: 
    '         0: XS Cut Lines
    '         1: Terrain (TIN, DEM or Terrain Tiles)
    '         2: Output XS Cut Lines 3D (XS Cut Lines Profiles)
    '
    '     Parameters: 
    '     iSilent as integer:  1 (Silent), 0 (Not Silent, messages are shown)
    '     Returns 0 for success or an error value for failure

    Public Function CalcXSElevationsWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer
        'Purpose: Collect the input and output layers and convert the XS cutlines to 3D
        Dim sMsg As String
        ' Result of the layer wrapper: item 0 holds the chosen ApLayers, or Nothing, and item 1
        ' holds an error object.
        Dim pcollection As dCollection
        Dim pApLayer As ApLayers
        On Error GoTo errHandler
        ' In silent mode OnClick has not run, so Init must set the application, map and editor
        ' before anything else uses them.
        If isilent = 1 Then
            Init(pApp)
        End If
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        'Following function gets the terrain options (tiled, TIN or DEM); based on them
        'the input fields for getthemes and the output fields for savethemes are set
        Call GetPreProTerrainOptions()
        'Params: input Layers, Input field names, input value formats, input control values, output field names, 
        'output field values, output field value formats, output layers, output display names, output tag names

        Dim sInputLayers As String, sInputFields As String, sInputFieldFormats As String, sInputControlValues As String
        Dim sOutputLayers As String, sOutputFields As String, sOutputDefaultValues As String, sOutputFieldFormats As String
        Dim sOutputDisplayNames As String, sOutputTagNames As String
        ' Each comma-separated string has one position per layer, in the order cut lines, terrain,
        ' 3D output. Only the terrain tag changes between the TIN, DEM and tiled options.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If (GeoRasNetConfig.g_bIsTINPrePro) Then 'If AP is using TIN

                sInputLayers = "XSCutLines,TerrainTin,XSCutLines3D"
                sInputFields = "1,1,0"
                sInputFieldFormats = "0,0,8" 'Number each character represents if an Input Field can be changed and existing values and could also be empty

            Else
                sInputLayers = "XSCutLines,TerrainDEM,XSCutLines3D"
                sInputFields = "1,1,0"
                sInputFieldFormats = "0,0,8" 'Number each character represents if an Input Field can be changed and existing values and could also be empty
            End If
        Else
            sInputLayers = "XSCutLines,TerrainTiles,XSCutLines3D"
            sInputFields = "1,1,0"
            sInputFieldFormats = "0,0,8" 'Number each character represents if an Input Field can be changed and existing values and could also be empty
        End If

        ' Second pass over the same three options, filling the control values, output fields and
        ' display names. These must keep the three-position order used by sInputLayers.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If (GeoRasNetConfig.g_bIsTINPrePro) Then 'If AP is using TIN
                sInputControlValues = "0,4,0"
                sOutputFields = "3,7,3"
                sOutputDefaultValues = ","
                sOutputFieldFormats = "0,0,0"
                sOutputLayers = "XSCutLines,TerrainTin,XSCutLines3D"
                sOutputDisplayNames = "XS Cut Lines, Terrain TIN, XS Cut Lines Profiles"
                sOutputTagNames = "XSCutLines, TerrainTin, XSCutLines3D"
            Else
                sInputControlValues = "0,1,0"
                sOutputFields = "3,7,3"
                sOutputDefaultValues = ","
                sOutputFieldFormats = "0,0,0"
                sOutputLayers = "XSCutLines,TerrainDEM,XSCutLines3D"
                sOutputDisplayNames = "XS Cut Lines, Terrain DEM, XS Cut Lines Profiles"
                sOutputTagNames = "XSCutLines, TerrainDEM, XSCutLines3D"
            End If
        Else 'Tiled option
            sInputControlValues = "0,0,0"
            sOutputFields = "3,4,3" 'XSID option
            sOutputDefaultValues = ","
            sOutputFieldFormats = "0,0,0"
            sOutputLayers = "XSCutLines,TerrainTiles,XSCutLines3D"
            sOutputDisplayNames = "XS Cut Lines, Terrain Tiles, XS Cut Lines Profiles"
            sOutputTagNames = "XSCutLines, TerrainTiles, XSCutLines3D"
        End If
        ' Layers2ArrayList packs the ten parallel strings into the form parameters that
        ' GetApLayersByWrapper expects.
        Dim pFormParams As ArrayList = Layers2ArrayList(sInputLayers, sInputFields, sInputFieldFormats, sInputControlValues, sOutputFields, sOutputDefaultValues, sOutputFieldFormats, sOutputLayers, sOutputDisplayNames, sOutputTagNames)

        Dim pGetThemeParams As Collection
        Dim sTitle As String = "XS Cutline Profiles"
        Dim sElementName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sLayerID As String = 0

        Dim pForm As frmXSElev
        Dim pLayers As ArrayList = Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sLayerID, sElementName, ApConfig.ConfigNodeName(""))
        pGetThemeParams = New Collection
        ' Each entry names a layer tag and a field tag, followed by the framework's settings for
        ' that field. The tile fields are requested only for the tiled option, because only that
        ' path reads TileDirectory, TileName and TerrainType.
        With pGetThemeParams
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            ' Asks for the XS2DID field on the output layer, where the work function stores the 2D
            ' HydroID of each cut line.
            .Add("XSCutLines3D, XS2DID, 0, 1, 8, 1, 0, XS2DID, XS2DID, XS2DID")
        End With


        pForm = New frmXSElev
        pForm.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        pForm.m_sHelpTopic = m_sHelpTopic
        ' Shows the form and returns the user's layer choices. The help file and topic are set on
        ' the form first so its help button can use them.
        pcollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, pFormParams, pLayers, pGetThemeParams, pForm, Nothing)
        Dim lngReturn As Integer
        ' When the wrapper returns Nothing, the error is reported here, and control then runs past
        ' End If into errHandler, which re-enables the ID extension and shows the current Err
        ' values.
        If pcollection Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "Elevations", sMsg)
        Else
            pApLayer = pcollection.GetValue(0)
            If (pApLayer Is Nothing) Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = pcollection.GetValue(1)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' A message of "20000" marks a user cancel, so no box is shown in that case.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim sError As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sError & " " & sMsg, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
            Else
                lngReturn = CalcXSElevationsWk(ApConfigWork.pApProgMgr, pApLayer, sTitle)
                ' Return codes: 0 means success and brings a success message, 20000 means cancel
                ' and stays silent, and any other value shows m_Err. With isilent = 1 nothing is
                ' shown at all.
                If Not lngReturn = 20000 Then 'user cancel
                    If isilent = 0 Then
                        If lngReturn = 0 Then
                            MsgBox("XS CutLine converted to 3D layer successfully!", MsgBoxStyle.OkOnly, sTitle)
                        Else
                            MsgBox(m_Err, MsgBoxStyle.OkOnly, sTitle)
                        End If
                    End If
                End If
            End If
            CalcXSElevationsWp = lngReturn
            ' The work function switches the extension's events off while it runs; they are
            ' switched back on here as well, so the extension is never left disabled after a run.
            If Not m_pUniqueIDExt Is Nothing Then
                m_pUniqueIDExt.DisableEvent(False)
            End If
            Exit Function
        End If

errHandler:
        ' Unexpected errors return the VB error number, so callers always receive a nonzero code
        ' when this handler runs because of a raised error.
        CalcXSElevationsWp = Err.Number
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sError As String = Err.Description
                MsgBox(sError, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If
    End Function
    '**********************************************************************************************************************
    '******************************************************Work Function***************************************************
    '**********************************************************************************************************************

    Public Function CalcXSElevationsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        'Purpose: Calculate the XS elevations for the XS cutlines from the terrain (TIN, DEM or terrain tiles)
        '         and write them as 3D features to the output cross-section layer
        Dim eFieldName As String
        Dim sMsg As String
        Dim lInputCount As Integer
        Dim pInputLayer As ApLayer
        Dim lReturn As Integer
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        ' Any runtime error jumps to errHandler1, which discards edits and builds m_Err.
        ' Validation failures jump to errHandler, which first logs the message through
        ' ApErrorHandler and then falls through into errHandler1.
        On Error GoTo errHandler1
        Init(ApConfigWork.pApProgMgr.pApp)
        ' The wait cursor is used only when debugging is off; the matching SetCursor call below
        ' checks the same flag, so pMouseCursor is never used while it is Nothing.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            'set the hour glass (zoom) cursor
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        End If

        If cApLayers Is Nothing Then
            lReturn = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo errHandler
        End If

        If cApLayers.Count = 0 Then
            lReturn = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo errHandler
        End If

        'report the input layers to verify the param settings
        lInputCount = 0
        ' At debug levels above zero, the tag and description of each input layer are listed in
        ' one message so the chosen parameters can be checked before any work starts.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pInputLayer In cApLayers.Values
                lInputCount = lInputCount + 1
                sMsg = sMsg & "Layer" & lInputCount & "=" & pInputLayer.TagName & vbCrLf
                sMsg = sMsg & pInputLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sMsg, , sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            'set the hour glass (zoom) cursor
            pMouseCursor.SetCursor(2)
        End If

        Dim pID As UID
        pID = New UIDClass
        Dim sExtName As String
        sExtName = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        pID.Value = sExtName

        ' The extension is looked up by its ProgID string on the editor.
        m_pUniqueIDExt = m_pEditor.FindExtension(pID)
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        ' Status bar slot 0 shows the overall activity; the progress bar below shows the progress
        ' for each feature.
        m_pApp.StatusBar.Message(0) = "Converting XSCutLine features ..."

        'get the input cross-section layer
        Dim pInputAPLayer As ApLayer
        Dim pInputFLayer As IFeatureLayer
        Dim pInputFClass As IFeatureClass
        pInputAPLayer = cApLayers.GetApLayerByTagName("XSCutLines")
        pInputFLayer = pInputAPLayer.pLayer
        If Not pInputFLayer.Valid Then
            sMsg = "Cross-section feature layer invalid."
            lReturn = 20003
            GoTo errHandler
        End If
        pInputFClass = pInputFLayer.FeatureClass
        ' An empty input class stops the run before any edit session is opened.
        If pInputFClass.FeatureCount(Nothing) = 0 Then
            lReturn = 20003
            sMsg = "No features found in cross-section layer."
            GoTo errHandler
        End If

        'get the output cross-section layer
        Dim pOutputAPLayer As ApLayer
        Dim pOutputFLayer As IFeatureLayer
        Dim pOutputFClass As IFeatureClass
        pOutputAPLayer = cApLayers.GetApLayerByTagName("XSCutLines3D")
        pOutputFLayer = pOutputAPLayer.pLayer
        ' Same validity check as for the input layer, written on one line: message, code 20003,
        ' then the jump to errHandler.
        If Not pOutputFLayer.Valid Then sMsg = "Cross-section 3D feature layer invalid." : lReturn = 20003 : GoTo errHandler
        ' The output layer gets a 2-point green line symbol before any features are written.
        AssignSymbol(pOutputFLayer)
        pOutputFClass = pOutputFLayer.FeatureClass

        Dim lHydroIDInput As Integer
        Dim pHydroIDInputField As ApField
        pHydroIDInputField = pInputAPLayer.Fields.GetApFieldByTagName("HydroID")
        ' Field index of the input HydroID. The output HydroID is later found by the same field
        ' name, so both classes must use that name.
        lHydroIDInput = pInputFClass.FindField(pHydroIDInputField.Name)

        'set m_pInputGDS and  m_pOutFClass
        m_pInputGDS = pInputFClass
        m_pOutFClass = pOutputFClass

        Dim pTileAPLayer As ApLayer
        Dim pTileFLayer As IFeatureLayer
        Dim pTileFClass As IFeatureClass
        Dim pTileFeatureCur As IFeatureCursor
        Dim pTileFeature As IFeature
        Dim pTileDirField As ApField
        Dim pTileNameField As ApField
        Dim pTerrTypeField As ApField
        Dim lDirFieldIdx As Integer
        Dim lNameFieldIdx As Integer
        Dim lTerrFieldIdx As Integer

        'get the current terrain tile layer and feature class in background only for tiled terrain option
        If GeoRasNetConfig.g_bIsTiledPrePro Then
            pTileAPLayer = cApLayers.GetApLayerByTagName("TerrainTiles")
            pTileFLayer = pTileAPLayer.pLayer
            If Not pTileFLayer.Valid Then
                sMsg = "Terrain Tile feature layer invalid."
                lReturn = 20003
                GoTo errHandler
            End If
            pTileFClass = pTileFLayer.FeatureClass
            If pTileFClass.FeatureCount(Nothing) = 0 Then
                lReturn = 20003
                sMsg = "No features found in terrain tile layer."
                GoTo errHandler
            End If
            ' A single forward cursor over all tiles; each pass of the main loop takes the next
            ' tile from it.
            pTileFeatureCur = pTileFClass.Search(Nothing, False)
            pTileDirField = pTileAPLayer.Fields.GetApFieldByTagName("TileDirectory")
            lDirFieldIdx = pTileFClass.FindField(pTileDirField.Name)
            pTileNameField = pTileAPLayer.Fields.GetApFieldByTagName("TileName")
            lNameFieldIdx = pTileFClass.FindField(pTileNameField.Name)
            pTerrTypeField = pTileAPLayer.Fields.GetApFieldByTagName("TerrainType")
            lTerrFieldIdx = pTileFClass.FindField(pTerrTypeField.Name)
        End If

        Dim lAddCount As Integer
        Dim vAddFieldName As ILongArray
        Dim pFClassGDS As IFeatureClass
        pFClassGDS = pInputFClass
        ' Runs before the attribute copy below, which looks each input field name up in the output
        ' class by name.
        dbUtil.CopyFeatureClassFields(pFClassGDS, m_pOutFClass, lAddCount, vAddFieldName)

        Dim pXSID2DInputField As ApField
        Dim lXSID2DInput As Integer
        'the output cross-section layer keeps the HydroID of the 2D cross-section in XS2DID
        pXSID2DInputField = pOutputAPLayer.Fields.GetApFieldByTagName("XS2DID")
        ' Index of XS2DID in the output class, where the 2D HydroID of each cut line is written.
        lXSID2DInput = pOutputFClass.FindField(pXSID2DInputField.Name)
        eFieldName = pHydroIDInputField.Name
        Dim lHydroIDOutput As Integer
        lHydroIDOutput = pOutputFClass.FindField(eFieldName)


        Dim pCancelTracker As ITrackCancel
        pCancelTracker = New CancelTracker
        'set up the status bar progress bar
        Dim pStatusBar As IStatusBar
        pStatusBar = m_pApp.StatusBar
        Dim pProgress As IStepProgressor
        pProgress = pStatusBar.ProgressBar
        pProgress.Show()
        Dim lCount As Integer
        Dim pTable As ITable
        pTable = pInputFClass
        ' This row count is replaced just below by either the selection count or the feature
        ' count.
        lCount = pTable.RowCount(Nothing)
        'When a selection set is active, the maximum value of the progress bar
        'is the number of selected xscutlines instead of the total number of features
        Dim pSelView As IFeatureSelection
        pSelView = pInputFLayer
        Dim pSelSet As ISelectionSet
        pSelSet = pSelView.SelectionSet
        ' With a selection, only the selected cut lines are processed. For example, 3 selected out
        ' of 40 gives lCount = 3. That value is both the progress maximum and the target compared
        ' with lCurXSCount after the loop.
        If pSelSet.Count > 0 Then
            lCount = pSelSet.Count
        Else
            lCount = pInputFClass.FeatureCount(Nothing)
        End If

        'Main Code 
        Dim lCounter As Integer
        If lCount > 0 Then
            pProgress.MaxRange = lCount
            pProgress.MinRange = 0
            pProgress.Message = "Converting XSCutLine features from 2D to 3D..."
            pProgress.StepValue = 1
            pProgress.Position = 0
        End If

        'Make sure that HasZ property is true for 3D output shape
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim lShapeIdx As Integer
        Dim pFld As ESRI.ArcGIS.Geodatabase.IField
        Dim pGeoDef As ESRI.ArcGIS.Geodatabase.IGeometryDef
        Dim sShapeName As String
        sShapeName = pOutputFClass.ShapeFieldName
        pFields = pOutputFClass.Fields
        lShapeIdx = pFields.FindField(sShapeName)
        pFld = pFields.Field(lShapeIdx)
        pGeoDef = pFld.GeometryDef
        ' The output class must already store Z values; otherwise the run stops here, before any
        ' edit session opens.
        If pGeoDef.HasZ = False Then
            lReturn = 20003
            sMsg = "HasZ is false for 3D cross-section feature class!" & vbCrLf & "Operation terminated."
            GoTo errHandler
        End If

        'get the output XSIDs from the UIDServer
        Dim varID() As Double
        ' IDs are requested for every input feature, even when only a selection is processed, so
        ' there are always at least as many IDs as features converted.
        Dim lIDCount As Integer = pInputFClass.FeatureCount(Nothing)
        ReDim varID(1)
        ' The generator is asked for lIDCount HydroIDs, which it returns through varID. Later the
        ' n-th converted cut line takes varID(n - 1), and it keeps HydroID 0 if varID holds fewer
        ' than n values.
        pUIDGen.GetUniqueIDs(pInputFClass.AliasName, pInputFClass, lIDCount, varID, "HYDROID", "", "")

        'set pInFields to pInputFClass.fields, pOutFields to pOutputFClass.fields
        Dim pInFields As IFields
        Dim pOutFields As IFields
        pInFields = pInputFClass.Fields
        pOutFields = pOutputFClass.Fields

        'Make sure that we have at least 1 terrain tile feature if main option is tiled
        Dim lCountFeatures As Integer
        ' Sets the number of terrain passes: one pass over the single TIN or DEM, or one pass for
        ' each tile feature.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            lCountFeatures = 1
        Else
            lCountFeatures = pTileFClass.FeatureCount(Nothing)
        End If
        If lCountFeatures = 0 Then
            lReturn = 20003
            sMsg = "No terrain tile features found!" & vbCrLf & "Operation terminated."
            GoTo errHandler
        End If

        Dim pWorkspace As IWorkspace
        'start edit session and operation for inserting new output cross-section features
        Dim pDS As IDataset
        pDS = pOutputFClass
        pWorkspace = pDS.Workspace
        ' All output features are inserted inside this session; it is saved after the loop, or
        ' discarded by errHandler1 on failure.
        m_pEditor.StartEditing(pWorkspace)

        Dim pSpatFilter As ISpatialFilter
        pSpatFilter = New SpatialFilter
        Dim lCurXSCount As Integer
        lCurXSCount = 0
        ' Keys are OID strings; each cut line is recorded the first time it is processed, across
        ' all tile passes.
        Dim cDone As New Microsoft.VisualBasic.Collection

        Dim iRasLayerType As Integer
        Dim pSurface As ISurface
        Dim pInputSurfAPLayer As ApLayer
        Dim pInputTinLayer As ITinLayer
        Dim pInputRsAPLayer As ApLayer
        Dim pInputRsLayer As IRasterLayer
        Dim pInputRfLayer As IRaster
        Dim prasterSurface As IRasterSurface
        Dim pRasterBands As IRasterBandCollection
        Dim pFeatureCur As IFeatureCursor
        Dim pFeature As IFeature
        Dim pNewFeature As IFeature
        Dim pGeometry As IGeometry5
        Dim pNewGeometry As IGeometry5
        Dim pZAware As IZAware
        Dim pTin As ITin
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pWSRaster1 As IRasterWorkspace
        Dim pRasterDS As IRasterDataset
        Dim sDirectory As String
        Dim sName As String

        ' Each pass sets up one surface and a cursor over the cut lines it covers, converts them,
        ' and then releases that pass's COM objects before the next tile is opened.
        For lCounter = 0 To lCountFeatures - 1

            Dim pFSurface As IFunctionalSurface

            If GeoRasNetConfig.g_bIsTiledPrePro = False Then
                If GeoRasNetConfig.g_bIsTINPrePro Then
                    pInputSurfAPLayer = cApLayers.GetApLayerByTagName("TerrainTin")
                    pInputTinLayer = pInputSurfAPLayer.pLayer
                    m_pInputSurfGDS = pInputTinLayer.Dataset
                    pSurface = m_pInputSurfGDS
                Else
                    pInputRsAPLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
                    pInputRsLayer = pInputRsAPLayer.pLayer
                    pInputRfLayer = pInputRsLayer.Raster()
                    pInputRfLayer = pInputRsLayer.Raster()
                    prasterSurface = New RasterSurface
                    pRasterBands = pInputRfLayer
                    ' Only the first band of the DEM is used as the elevation surface.
                    prasterSurface.RasterBand = pRasterBands.Item(0)
                    pSurface = prasterSurface

                End If
                ' Without tiles, the pass covers every selected cut line, or every cut line when
                ' nothing is selected.
                If pSelSet.Count > 0 Then
                    pSelSet.Search(Nothing, False, pFeatureCur)
                Else
                    pFeatureCur = pFClassGDS.Search(Nothing, False)
                End If
            Else
                ' Tiles are taken in cursor order. Because lCountFeatures equals the tile count,
                ' each pass reads exactly one tile.
                pTileFeature = pTileFeatureCur.NextFeature
                sDirectory = CStr(pTileFeature.Value(lDirFieldIdx))
                sName = CStr(pTileFeature.Value(lNameFieldIdx))
                iRasLayerType = CInt(pTileFeature.Value(lTerrFieldIdx))
                Dim pDFLayer As ILayer
                pDFLayer = Nothing
                'TerrainType parameter: Zero value = Grid and a nonzero = TIN
                If iRasLayerType = 0 Then 'Grid
                    'the grid tile must not be in the map display
                    pDFLayer = GetLayerFromMap(m_pMap, sName, esriDatasetType.esriDTRasterDataset)
                    ' The tile name is matched against raster layers in the map, and finding one
                    ' ends the run as described for the TIN case below.
                    If Not pDFLayer Is Nothing Then
                        m_Err = "Tile layer " & sName & " found in map. Remove layer, reopen ArcMap and try again." & vbLf & _
                                                "Terrain tile option requires that no tiled TIN/GRID layers are in the map."
                        CalcXSElevationsWk = -99
                        ' A tile already in the map ends the run with -99, its edits discarded.
                        ' The message is in m_Err, which CalcXSElevationsWp shows for any
                        ' nonzero return other than 20000.
                        m_pEditor.StopEditing(False)
                        pProgress.Hide()
                        GoTo errHandler2
                    Else
                        ' The grid is opened from disk by the tile's directory and name; a failure
                        ' gives Nothing and is handled just below.
                        pInputRfLayer = GetRaster(sDirectory, sName)
                    End If

                    System.Diagnostics.Debug.Print(sDirectory & "   " & sName)
                    If pInputRfLayer Is Nothing Then
                        ' A grid that cannot be opened stops the whole run with code 20000, the
                        ' same code a user cancel returns.
                        lReturn = 20000
                        sMsg = "Failed to open GRID at following location:" & vbLf & _
                               "Directory: " & sDirectory & vbLf & _
                               "Name: " & sName
                        GoTo errHandler
                    End If
                    prasterSurface = New RasterSurface
                    pRasterBands = pInputRfLayer
                    prasterSurface.RasterBand = pRasterBands.Item(0)
                    pSurface = prasterSurface
                Else 'TIN case
                    'the TIN tile must not be in the map display
                    pDFLayer = GetLayerFromMap(m_pMap, sName, esriDatasetType.esriDTTin)
                    ' Same rule as for grids, checked against TIN layers in the map.
                    If Not pDFLayer Is Nothing Then
                        m_Err = "Tile layer " & sName & " found in map. Remove layer, reopen ArcMap and try again." & vbLf & _
                        "Terrain tile option requires that no tiled TIN/GRID layers are in the map."
                        CalcXSElevationsWk = -99
                        m_pEditor.StopEditing(False)
                        pProgress.Hide()
                        GoTo errHandler2
                    Else
                        ' OpenTin returns Nothing when the directory is not a TIN workspace or the
                        ' name is not a TIN there.
                        pTin = OpenTin(sDirectory, sName)
                        m_pInputSurfGDS = pTin
                        pSurface = m_pInputSurfGDS

                    End If
                End If
                ' The filter is released and cleared at the end of every pass, so it is recreated
                ' here for each tile after the first.
                If pSpatFilter Is Nothing Then pSpatFilter = New SpatialFilter
                With pSpatFilter
                    .Geometry = pTileFeature.Shape
                    .GeometryField = UCase(pInputFClass.ShapeFieldName)
                    ' Contains selects only cut lines lying wholly inside the tile. A cut line
                    ' crossing a tile edge matches no tile, is never converted, and is counted in
                    ' the shortfall after the loop.
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                End With
                pFeatureCur = Nothing
                ' Selection and spatial filter combine, so only selected cut lines inside this
                ' tile are returned.
                If pSelSet.Count > 0 Then
                    pSelSet.Search(pSpatFilter, False, pFeatureCur)
                Else
                    pFeatureCur = pInputFClass.Search(pSpatFilter, False)
                End If
            End If
            'convert shape to 3D polyline derived from terrain dataset
            pFeature = pFeatureCur.NextFeature
            While Not pFeature Is Nothing

                ' Cancellation is checked once per cut line, so it takes effect between features.
                ' The run then ends with 20000 through errHandler, which leads to the discarding
                ' of edits in errHandler1.
                If pCancelTracker.Continue = False Then
                    lReturn = 20000
                    sMsg = "Operation cancelled by the user!"
                    GoTo errHandler
                End If
                ' A cutline lying in two overlapping tiles is converted for the first only.
                If cDone.Contains(CStr(pFeature.OID)) Then pFeature = pFeatureCur.NextFeature : Continue While
                cDone.Add(pFeature.OID, CStr(pFeature.OID))
                ' The counter grows before interpolation, so it counts cut lines that were
                ' attempted, including those whose interpolation then failed.
                lCurXSCount = lCurXSCount + 1

                'Display Progress of every feature processed 
                pProgress.Step()

                'check if the input geometry is empty
                If pFeature.ShapeCopy.IsEmpty Then System.Diagnostics.Debug.Print("Empty input geometry found for cross-section OID " & pFeature.OID)

                If GeoRasNetConfig.g_bIsTiledPrePro Then
                    pProgress.Message = "Analyzing terrain data area for tile OID " & pTileFeature.OID & " ... Hit Esc to Cancel"
                End If
                ' ShapeCopy gives a separate geometry, so interpolation leaves the stored input
                ' shape unchanged.
                pGeometry = pFeature.ShapeCopy
                pNewGeometry = InterpolateShape(pSurface, pGeometry)

                If GeoRasNetConfig.g_bIsTiledPrePro Then
                    pProgress.Message = "Terrain Tile OID " & pTileFeature.OID & ". Calculating elevations for cross-section OID " & pFeature.OID & " ... Hit Esc to Cancel"
                Else 'Original Message
                    pProgress.Message = "Calculating elevations for cross-section OID " & pFeature.OID & " ... Hit Esc to Cancel"
                End If
                System.Diagnostics.Debug.Print(pProgress.Message)
                'check if we successfully interpolated the terrain surface; also check the cross-section direction here
                'so write will only be attempted in the downstream direction
                If Not pNewGeometry Is Nothing Then
                    ' The original shape is passed together with the 3D result, so the direction
                    ' can be compared against the 2D line.
                    pNewGeometry = CheckDirectionOnGeometry(pFeature.Shape, pNewGeometry, m_pMXDoc)

                End If

                'The new geometry is Nothing if interpolation fails due to the DEM/TIN missing the cross-section envelope
                If Not pNewGeometry Is Nothing Then
                    'insert a new feature
                    pZAware = pNewGeometry
                    ' The geometry must be Z aware so the interpolated Z values are kept when it
                    ' is stored in the Z-enabled output class.
                    pZAware.ZAware = True
                    pNewFeature = pOutputFClass.CreateFeature
                    pNewFeature.Shape = pNewGeometry
                    'for each field in the input cross-section feature class, remap the value to the new output feature
                    Dim lIdx As Integer
                    Dim sFieldName As String
                    ' Attributes are copied by name. FindField gives -1 for a name the output
                    ' lacks, so each copied input field must exist in the output class.
                    For lIdx = 0 To pInFields.FieldCount - 1
                        sFieldName = pInFields.Field(lIdx).Name
                        'Skip the shape and object ID fields
                        If pInFields.Field(lIdx).Type <> esriFieldType.esriFieldTypeGeometry And pInFields.Field(lIdx).Type <> esriFieldType.esriFieldTypeOID And sFieldName <> "Shape_Length" And sFieldName <> "Shape_Area" And sFieldName <> "SHAPE.LEN" And sFieldName <> "SHAPE.AREA" Then
                            ' The input HydroID is first copied as is; for the HydroID field it is
                            ' then overwritten with the new ID just below.
                            pNewFeature.Value(pOutFields.FindField(sFieldName)) = pFeature.Value(lIdx)
                            'write the new ID if HydroId field encountered
                            If UCase(sFieldName) = UCase(eFieldName) Then
                                ' A null HydroID stops the whole run with 20003, and the edits
                                ' made so far are discarded in errHandler1.
                                If IsDataNull(pFeature, lIdx) = True Then 'stop execution - no feature should have a NULL HydroID
                                    sMsg = "HydroID for cross-section 2D feature OID " & pFeature.OID & " is null. Operation cancelled."
                                    lReturn = 20003
                                    GoTo errHandler
                                End If
                                'write the 2D HydroID to the 3D cross-section
                                pNewFeature.Value(lXSID2DInput) = pFeature.Value(lIdx)
                                'write the new XS unique ID from the UIDServer
                                pNewFeature.Value(lHydroIDOutput) = 0
                                ' Example: the third cut line converted has lCurXSCount = 3 and
                                ' takes varID(2), provided varID holds at least 3 values.
                                If Not varID.Length < lCurXSCount Then pNewFeature.Value(lHydroIDOutput) = CInt(varID(lCurXSCount - 1))
                            End If
                        End If
                    Next
                    ' Store writes the new feature inside the open edit session.
                    pNewFeature.Store()
                Else
                    System.Diagnostics.Debug.Print("Failed to convert cross-section 2D feature OID " & pFeature.OID)
                End If

                ' Per-feature COM objects are released at once, so a long run does not build up
                ' geometry and feature references.
                If Not pFeature Is Nothing Then
                    MiscUtil.ReleaseComObject(pFeature)
                    pFeature = Nothing
                End If
                If Not pGeometry Is Nothing Then
                    MiscUtil.ReleaseComObject(pGeometry)
                    pGeometry = Nothing
                End If
                If Not pNewGeometry Is Nothing Then
                    MiscUtil.ReleaseComObject(pNewGeometry)
                    pNewGeometry = Nothing
                End If
                If Not pZAware Is Nothing Then
                    MiscUtil.ReleaseComObject(pZAware)
                    pZAware = Nothing
                End If
                If Not pNewFeature Is Nothing Then
                    MiscUtil.ReleaseComObject(pNewFeature)
                    pNewFeature = Nothing
                End If
                pFeature = pFeatureCur.NextFeature
            End While
            ' pFSurface points to the same surface as pSurface, and both are released in the
            ' cleanup below.
            pFSurface = pSurface

            If Not pFeatureCur Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If
            ' Each raster is released, and a garbage collection is forced, before the next tile
            ' opens its own grid.
            If Not pInputRfLayer Is Nothing Then
                MiscUtil.ReleaseComObject(pInputRfLayer)
                pInputRfLayer = Nothing
                System.GC.Collect()
            End If

            If Not pNewFeature Is Nothing Then
                MiscUtil.ReleaseComObject(pTileFeature)
                pTileFeature = Nothing
                System.GC.Collect()
            End If

            If Not prasterSurface Is Nothing Then
                MiscUtil.ReleaseComObject(prasterSurface)
                prasterSurface = Nothing
                System.GC.Collect()
            End If

            If Not pRasterBands Is Nothing Then
                MiscUtil.ReleaseComObject(pRasterBands)
                pRasterBands = Nothing
                System.GC.Collect()
            End If

            If Not pFSurface Is Nothing Then
                MiscUtil.ReleaseComObject(pFSurface)
                pFSurface = Nothing
                System.GC.Collect()
            End If
            If Not pSurface Is Nothing Then
                MiscUtil.ReleaseComObject(pSurface)
                pSurface = Nothing
                System.GC.Collect()
            End If

            If Not m_pInputSurfGDS Is Nothing Then
                MiscUtil.ReleaseComObject(m_pInputSurfGDS)
                m_pInputSurfGDS = Nothing
                System.GC.Collect()
            End If
            If Not pTin Is Nothing Then
                MiscUtil.ReleaseComObject(pTin)
                pTin = Nothing
                System.GC.Collect()
            End If
            If Not pSpatFilter Is Nothing Then
                MiscUtil.ReleaseComObject(pSpatFilter)
                pSpatFilter = Nothing
                System.GC.Collect()
            End If
            ' Clears the references for the surface type used in this pass. Without tiles
            ' iRasLayerType stays 0, so the grid branch runs.
            If iRasLayerType = 1 Then 'TIN Case
                m_pInputSurfGDS = Nothing
                pTin = Nothing
            Else 'Release Grid related objects
                pWorkspaceFactory = Nothing
                pWSRaster1 = Nothing
                pRasterDS = Nothing
                pInputRfLayer = Nothing
                prasterSurface = Nothing
                pRasterBands = Nothing
                pSurface = Nothing
            End If
        Next lCounter

        If Not pTileFeatureCur Is Nothing Then
            MiscUtil.ReleaseComObject(pTileFeatureCur)
            pTileFeatureCur = Nothing
        End If
        'end the edit session
        m_pEditor.StopEditing(True)

        Dim bIDFailure As Boolean
        bIDFailure = VerifyUniqueHydroID(pOutputFClass, lXSID2DInput, lHydroIDOutput)
        ' Example with tiles: 10 cut lines where 2 cross tile edges gives lCurXSCount = 8, so the
        ' result is -99 and the message reports 2 failed features. Cut lines whose interpolation
        ' failed count as converted here.
        If lCurXSCount < lCount Then
            CalcXSElevationsWk = -99
            m_Err = "Failed to convert " & (lCount - lCurXSCount) & " XS features" & vbLf & _
            "You may have XS cutlines intersecting multiple tiles." & vbLf & _
            "TelnoVik requires that each XS cutline be completely contained in single tile."

        ElseIf lCurXSCount = lCount Then
            ' When all features were attempted, the result is the current error number, which is 0
            ' when no error is pending.
            CalcXSElevationsWk = Err.Number
        End If
        pProgress.Hide()
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        If Not pSelSet Is Nothing Then
            MiscUtil.ReleaseComObject(pSelSet)
            pSelSet = Nothing
        End If
        ' The success path skips both error blocks and goes straight to the shared reference
        ' cleanup.
        GoTo errHandler2

errHandler:
        'error handler block
        GeoRasNetConfig.ApErrorHandler(20003, "CalcXSElevationsWk", sMsg)

errHandler1:

        If Not pFeatureCur Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCur)
            pFeatureCur = Nothing
        End If
        If Not pTileFeatureCur Is Nothing Then
            MiscUtil.ReleaseComObject(pTileFeatureCur)
            pTileFeatureCur = Nothing
        End If
        ' The feature being processed when the failure happened, if any, is named in m_Err; with
        ' tiles its tile OID is named as well.
        If pFeature Is Nothing Then
            sMsg = ""
        ElseIf GeoRasNetConfig.g_bIsTiledPrePro Then
            sMsg = "Error with the following features:" & vbLf & "Tile Feature OID " & pTileFeature.OID & "  XS cutline OID  " & pFeature.OID
        Else
            sMsg = "Error with the following feature: " & " XS cutline OID  " & pFeature.OID
        End If
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        CalcXSElevationsWk = Err.Number
        If Not pProgress Is Nothing Then pProgress.Hide()
        ' Discards any inserted features that have not been saved, so a failed run leaves the
        ' output class as it was before the run.
        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then m_pEditor.StopEditing(False)
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            ' When the stored error is a cancel, marked by the message "20000", m_Err is left
            ' unchanged.
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sError As String = Err.Description
                m_Err = sError & vbLf & sMsg
            End If
        Else
            m_Err = Err.Number & ", " & Err.Description
        End If

' Shared exit for the success path, the tile-in-map exits and both error blocks: it releases the
' tile cursor and clears the local references.
errHandler2:
        If Not pTileFeatureCur Is Nothing Then
            MiscUtil.ReleaseComObject(pTileFeatureCur)
            pTileFeatureCur = Nothing
        End If
        pMouseCursor = Nothing
        pInputLayer = Nothing
        pSurface = Nothing
        pID = Nothing
        pInputAPLayer = Nothing
        pInputFLayer = Nothing
        pInputFClass = Nothing
        pOutputAPLayer = Nothing
        pOutputFLayer = Nothing
        pOutputFClass = Nothing
        pHydroIDInputField = Nothing
        pTerrTypeField = Nothing
        pTileDirField = Nothing
        pTileNameField = Nothing
        pTileAPLayer = Nothing
        pTileFLayer = Nothing
        pTileFClass = Nothing
        pTileFeatureCur = Nothing
        pTileFeature = Nothing
        pFClassGDS = Nothing
        vAddFieldName = Nothing
        pCancelTracker = Nothing
        pStatusBar = Nothing
        pProgress = Nothing
        pTable = Nothing
        pFields = Nothing
        pFld = Nothing
        pGeoDef = Nothing
        pInputSurfAPLayer = Nothing
        pInputTinLayer = Nothing
        prasterSurface = Nothing
        pInputRfLayer = Nothing
        pRasterBands = Nothing
        pInputRsAPLayer = Nothing
        pInputRsLayer = Nothing
        pFeatureCur = Nothing
        pFeature = Nothing
        pNewGeometry = Nothing
        pRasterDS = Nothing
        pWSRaster1 = Nothing
        pWorkspaceFactory = Nothing
        pTin = Nothing
        pDS = Nothing
        pWorkspace = Nothing
        pSpatFilter = Nothing

    End Function

    ''' <summary>
    ''' Drapes a polygon on a TIN and returns it as a multipatch made of triangle strips. Each ring
    ''' is burned into an in-memory copy of the TIN as a hard-edged polygon with a unique tag, and
    ''' the tagged triangles are then pulled back out. StopEditing(False) at the end discards the
    ''' in-memory changes, so the TIN on disk is never altered. The result is Nothing if
    ''' interpolation fails or no strips are produced.
    ''' </summary>
    Private Function PolygonToMultiPatch(ByVal pInPoly As IPolygon, ByVal pTinAdv As ITinAdvanced2) As IMultiPatch

        Dim pTinEdit As ITinFeatureEdit
        Dim pSurface As ISurface
        Dim pNewPoly As IPolygon
        Dim iPolyCount As Integer
        Dim pColl As IGeometryCollection
        Dim pNewCol As IGeometryCollection
        Dim pZAware As IZAware
        Dim pFeatureSeed As ITinFeatureSeed
        Dim iTag As Integer
        Dim pTinValFilter As ITinValueFilter
        Dim i As Integer
        Dim ppath As IGeometry
        Dim pgeofeature As IGeometryCollection
        Dim pTinEditor As ITinEdit
        Dim pMPGeometry As IGeometry
        ' Create the edit surface for z value extraction
        pTinEdit = pTinAdv
        pTinEdit.StartInMemoryEditing()
        pSurface = pTinAdv
        ' Interpolate polygon to retrieve z values for all the vertices of polygon
        pNewPoly = InterpolateShape(pSurface, pInPoly)
        If pNewPoly Is Nothing Then Return Nothing
        pColl = pNewPoly
        iPolyCount = pColl.GeometryCount - 1
        pNewCol = New Polygon
        pZAware = pNewCol
        pZAware.ZAware = True
        ' ppath is the same object as pNewCol, so emptying ppath at the end of each ring clears
        ' pNewCol for the next ring.
        ppath = pNewCol
        ' A tag not yet used by any triangle, so the value filter below picks out only the
        ' triangles made by AddPolygonZ.
        iTag = pTinAdv.GenerateUniqueTagValue(esriTinElementType.esriTinTriangle)
        pFeatureSeed = New TinTriangle
        pFeatureSeed.UseTagValue = True
        pgeofeature = New MultiPatch
        pTinValFilter = New TinValueFilter
        pTinValFilter.ActiveBound = esriTinBoundType.esriTinUniqueValue
        pTinValFilter.UniqueValue = iTag
        For i = 0 To iPolyCount
            ' Generate a polygon for each ring
            Dim pTinPoly As ITinPolygon
            Dim pEnumTriangles As IEnumTinTriangle
            pNewCol.AddGeometry(pColl.Geometry(i))
            pTinEdit.AddPolygonZ(pNewCol, esriTinEdgeType.esriTinHardEdge, iTag, 0, 0, pFeatureSeed)

            ' ** Convert the output polygon to triangle strips
            ' Extract the polygon
            pTinPoly = pTinAdv.ExtractPolygon(pFeatureSeed, pTinValFilter, False)
            ' Extract the polygon as triangles
            pEnumTriangles = pTinPoly.AsTriangles()
            ' Extract the polygon as triangle strips
            Dim pTinPointArr As ILongArray = pEnumTriangles.NextTriangleStripIndices(512)
            While Not (pTinPointArr Is Nothing)
                Dim v As Integer
                Dim pArrayCount As Integer
                pArrayCount = pTinPointArr.Count - 1
                Dim pTStrip As IPointCollection
                pTStrip = New TriangleStrip
                For v = 0 To pArrayCount
                    Dim pPoint As IPoint
                    pPoint = New Point
                    ' Each index is turned into a 3D point taken from the TIN node, so the strip
                    ' keeps the surface Z values.
                    pTinAdv.QueryElementAsGeometry(esriTinElementType.esriTinNode, pTinPointArr.Element(v), pPoint)
                    pTStrip.AddPoint(pPoint)
                Next

                pgeofeature.AddGeometry(pTStrip)
                pTinPointArr = pEnumTriangles.NextTriangleStripIndices(512)
            End While
            'Empty polygon for next iteration
            ppath.SetEmpty()

        Next
        pTinEditor = pTinEdit
        pTinEditor.StopEditing(False)
        ' Return Nothing if no triangle strips were added to the multipatch
        pMPGeometry = pgeofeature
        ' An empty multipatch is returned as Nothing, so callers need only a single Nothing check.
        If pMPGeometry.IsEmpty Then
            pgeofeature = Nothing
        End If
        Return pgeofeature

    End Function

    '************* Assign symbol to the Xsection layer
    Private Sub AssignSymbol(ByVal pLineFeatureLayer As IFeatureLayer)

        ' Any failure, such as a layer whose renderer is not a simple renderer, ends the sub
        ' without a message and leaves the symbol unchanged.
        On Error GoTo LocalBail

        Dim pGeoFeatureLayer As IGeoFeatureLayer
        pGeoFeatureLayer = pLineFeatureLayer

        Dim pColor As IColor
        pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 255, 0) 'green

        Dim pLineSym As ILineSymbol
        pLineSym = New SimpleLineSymbol

        pLineSym.Color = pColor
        pLineSym.Width = 2

        Dim pRenderer As ISimpleRenderer
        ' Only the existing simple renderer's symbol is changed; no new renderer is created.
        pRenderer = pGeoFeatureLayer.Renderer
        pRenderer.Symbol = pLineSym

        'update the document
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
        Exit Sub

LocalBail:

    End Sub

    ''' <summary>
    ''' Opens a grid tile from a directory and dataset name and returns its default raster, or
    ''' Nothing on failure, with the location written to m_Err.
    ''' </summary>
    Public Function GetRaster(ByVal sTileDir As String, ByVal sTileName As String) As IRaster

        On Error GoTo errHandler
        Dim pRasterDS As IRasterDataset
        Dim pWSRaster1 As IRasterWorkspace
        Dim pWorkspaceFactory As IWorkspaceFactory
        pWorkspaceFactory = New RasterWorkspaceFactory
        ' A directory that is not a raster workspace jumps to the handler, so the function returns
        ' Nothing with m_Err set.
        If Not pWorkspaceFactory.IsWorkspace(sTileDir) Then GoTo errHandler
        pWSRaster1 = pWorkspaceFactory.OpenFromFile(sTileDir, 0)
        If Not pWSRaster1 Is Nothing Then
            pRasterDS = pWSRaster1.OpenRasterDataset(sTileName)
            GetRaster = pRasterDS.CreateDefaultRaster
        End If
        ' Also covers a workspace that opened as Nothing, in which case no raster was created.
        If GetRaster Is Nothing Then
            m_Err = "Failed to open GRID at following location:" & vbLf & _
                                   "Directory: " & sTileDir & vbLf & _
                                   "Name: " & sTileName
        End If
        pRasterDS = Nothing
        pWSRaster1 = Nothing
        pWorkspaceFactory = Nothing
        Exit Function

errHandler:
        m_Err = "Failed to open GRID at following location:" & vbLf & _
                               "Directory: " & sTileDir & vbLf & _
                               "Name: " & sTileName
        pRasterDS = Nothing
        pWSRaster1 = Nothing
        pWorkspaceFactory = Nothing

    End Function

    ''' <summary>
    ''' Opens a TIN from a directory and name. It returns Nothing without setting m_Err when the
    ''' directory is not a TIN workspace or holds no TIN of that name, and sets m_Err only when an
    ''' error is raised.
    ''' </summary>
    Public Function OpenTin(ByVal sDir As String, ByVal sName As String) As ITin

        Dim pTin As ITin

        On Error GoTo errHandler

        Dim pTinWorkSpaceFactory As IWorkspaceFactory
        Dim pTinWorkSpace As ITinWorkspace

        pTinWorkSpaceFactory = New TinWorkspaceFactory
        If pTinWorkSpaceFactory.IsWorkspace(sDir) = True Then
            pTinWorkSpace = pTinWorkSpaceFactory.OpenFromFile(sDir, 0)
            If pTinWorkSpace.IsTin(sName) = True Then
                pTin = pTinWorkSpace.OpenTin(sName)
            End If
        End If
        ' The result is assigned before the local is cleared, so clearing pTin afterwards does not
        ' affect the returned TIN.
        OpenTin = pTin
        pTinWorkSpaceFactory = Nothing
        pTinWorkSpace = Nothing
        pTin = Nothing

        Exit Function

errHandler:
        m_Err = "Failed to open TIN at following location:" & vbLf & _
                               "Directory: " & sDir & vbLf & _
                               "Name: " & sName

    End Function

End Class
