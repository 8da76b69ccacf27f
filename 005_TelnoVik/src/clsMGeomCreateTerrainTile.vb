' Adds an ArcMap command that prepares a feature layer tagged TerrainTiles and gives it an
' outline-only symbol. OnCreate keeps the ArcMap application and document. OnClick loads the
' TelnoVik.xml configuration, stops unless the map document is saved, resolves a help topic and
' calls CreateLanduseAreaWp. That method describes the layer and its five fields as
' comma-separated strings and hands them to the ApFramework wrapper to get an ApLayers collection.
' It passes that collection to CreateLanduseAreaWk, which restyles the layer and redraws the map,
' with the framework manager ApConfigWork.pApProgMgr and the shared error object
' GeoRasNetConfig.g_oAppErr read throughout.
#Region "HelpFunctions"

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.ArcScene
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.GeoDatabaseExtensions
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.GISXDE.ArcGISCommun

''' <summary>
''' ComClass and ProgId expose the command to COM, so ArcMap creates it through the class GUID
''' declared below.
''' </summary>
<ComClass(clsMGeomCreateTerrainTile.ClassId, clsMGeomCreateTerrainTile.InterfaceId, clsMGeomCreateTerrainTile.EventsId), _
ProgId("TelnoVik.clsMGeomCreateTerrainTile")> _
Public NotInheritable Class clsMGeomCreateTerrainTile
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "11762709-3bf9-46b0-88da-4f6142afd255"
    Public Const InterfaceId As String = "605380de-c0a6-47be-b17d-f5c5837c0af7"
    Public Const EventsId As String = "924891e5-dc0f-4b17-b1ad-bb15d8ae8b3b"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; ComVisible(False) keeps this helper off the
    ''' COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The doubled braces in the format string escape to literal braces, so the key ends in {guid}.
    ''' MxCommands.Register adds that CLSID to the ArcMap commands component category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Removes the same CLSID key from the ArcMap commands category, mirroring
    ''' ArcGISCategoryRegistration.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

#Region "Class Properties"

#End Region

    ''' <summary>
    ''' Assigned only in OnCreate when the host is ArcMap. OnClick dereferences it, so in any other
    ''' host the click throws and the catch there reports it.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_application As IApplication

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        ' Created here so the initConfig calls in OnCreate and OnClick always have an instance to
        ' load into.
        GeoRasNetConfig = New GeoRasNetConfig
        ''Set properties
        Me.m_category = "GeoRasNet"
        Me.m_caption = "Terrain Tiles"
        Me.m_message = "Terrain Tiles"
        Me.m_toolTip = "Terrain Tiles"
        Me.m_name = "Terrain Tiles"
        Try
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application is accepted; any other hook leaves m_pApp and m_pMXDoc as
            ' Nothing.
            If TypeOf hook Is IMxApplication Then
                Me.m_pApp = CType(hook, IApplication)
                Me.m_pMXDoc = CType(Me.m_pApp.Document, IMxDocument)
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' The document is read again on each click because the open document may differ from
            ' the one seen in OnCreate.
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            ' A False result ends the command before any layer work starts.
            Dim bSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If Not bSaved Then Exit Sub
            ' Retries the load when the loaded flag is still false after the call above.
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            If ApConfigWork.pApProgMgr Is Nothing Then Return
            ' Reads the help topic from the configuration node under the CreateLandUse key. The
            ' next line falls back to the caption "Terrain Tiles" when the value is empty.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateLandUse", ApConfigWork.pApProgMgr.GetResString(CType(102, ApConfigWork.ApKeyConstants)), "", "")
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))
            ' Passing 0 means not silent, so the success or failure message boxes in
            ' CreateLanduseAreaWp are shown.
            CreateLanduseAreaWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Always enabled, whatever the map or editor state.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds the layer and field descriptions, asks the ApFramework wrapper for matching layers,
    ''' then hands them to CreateLanduseAreaWk and reports its result code.
    ''' </summary>
    Private Sub CreateLanduseAreaWp(ByVal isilent As Integer)
        On Error GoTo ErrorHandler
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!", MsgBoxStyle.OkOnly)
            Exit Sub
        End If
        Dim sMsg As String
        Dim pResults As dCollection
        Dim cApLayers As ApLayers
        ' These parallel strings each hold a single entry for one layer. The tag TerrainTiles must
        ' match the GetApLayerByTagName lookups in CreateLanduseAreaWk.
        Dim sLayerTags As String = "TerrainTiles"
        Dim sLayerTypes As String = "0"
        Dim sRequired As String
        Dim sGeomTypes As String = "8"
        sRequired = "0"
        Dim sDataTypes As String = "4"
        Dim sCreateFlags As String = "1"
        Dim sMultiple As String = "False"
        Dim sDefaultNames As String = "TerrainTiles"
        Dim sDescriptions As String = "Terrain Tiles"
        Dim sFeatureClasses As String = "TerrainTiles"
        Dim aParams As ArrayList
        Dim aLayers As ArrayList = MiscUtil.Layers2ArrayList(sLayerTags, sLayerTypes, sGeomTypes, sRequired, sDataTypes, sCreateFlags, sMultiple, sDefaultNames, sDescriptions, sFeatureClasses)
        Dim colFields As Collection
        Dim sTitle As String = "Create Terrain Tile"
        Dim sMapName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sMode As String = CStr(0)
        aParams = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sMode, sMapName, ApConfig.ConfigNodeName(""))
        colFields = New Collection
        Dim iResult As Integer
        Dim sErrDesc As String
        ' Each field entry begins with the layer tag and then the field name, binding HydroID,
        ' TerrainType, TileName, TileDirectory and Statistics to the TerrainTiles layer.
        With colFields
            .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("TerrainTiles, TerrainType, 0, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
            .Add("TerrainTiles, TileName, 0, 4, 32, 0, 0, TileName, TileName, TileName")
            .Add("TerrainTiles, TileDirectory, 0, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            .Add("TerrainTiles, Statistics, 0, 4,  200, 0, 0, Statistics, Statistics, Statistics")
        End With
        ' The returned dCollection is keyed by strings: "0" holds the ApLayers, and "1" holds an
        ' ApError when no layers come back.
        pResults = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aLayers, aParams, colFields, Nothing, Nothing)
        If pResults Is Nothing Then
            sMsg = "Problem with input themes. Operation cancelled!"
        Else
            cApLayers = CType(pResults.GetValue(CStr(0)), ApLayers)
            If cApLayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = CType(pResults.GetValue(CStr(1)), ApError)
                If GeoRasNetConfig.g_oAppErr IsNot Nothing Then
                    ' An error whose message is "20000" shows no box; any other error is shown
                    ' with its text plus the cancellation note.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        sErrDesc = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrDesc & " " & sMsg, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
            Else
                ' Result 0 reports success, 20000 shows nothing, and any other value reports an
                ' error; the boxes appear only when isilent is 0.
                iResult = CreateLanduseAreaWk(ApConfigWork.pApProgMgr, cApLayers, sTitle)
                If iResult <> 20000 Then
                    If isilent = 0 Then
                        If iResult = 0 Then
                            MsgBox("Terrain Tile layer created successfully!" & vbLf & "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, sTitle)
                        Else
                            MsgBox("Error occurred while creating Terrain Tile layer!", MsgBoxStyle.OkOnly, sTitle)
                        End If
                    End If
                End If
            End If
            ' Every path with a non-Nothing pResults leaves here, so only a Nothing result reaches
            ' the logging call below.
            Exit Sub
        End If
        ' Logs with code 20001 and the message, after which execution continues into the
        ' ErrorHandler block.
        GeoRasNetConfig.ApErrorHandler(20001, "CreateLanduseAreaWp", sMsg)
' Reached by a raised error or by falling through from the logging call. If g_oAppErr is set and
' its message is not "20000", Err.Description is shown; if g_oAppErr is Nothing, the number and
' description are shown.
ErrorHandler:
        If GeoRasNetConfig.g_oAppErr IsNot Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErrDesc = Err.Description
                MsgBox(sErrDesc, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If
    End Sub

    ''' <summary>
    ''' Finds the TerrainTiles layer and gives it a hollow fill with a dark red outline. Returns 0
    ''' on success or the error number from the handler, which CreateLanduseAreaWp turns into its
    ''' message.
    ''' </summary>
    Private Function CreateLanduseAreaWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        Dim pMouseCursor As IMouseCursor = Nothing
        Dim pApLayer As ApLayer = Nothing
        On Error GoTo ErrorHandler
        ' The cursor is created only with debugging off, and the SetCursor call below tests the
        ' same condition, so it never runs on Nothing.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursorClass
        End If
        Dim sErrInfo As String
        Dim sMsg As String
        Dim iIndex As Integer
        Dim lErrNum As Integer
        ' A Nothing or empty collection both set code 20003 and a message, then fall through to
        ' the logging call at the end.
        If cApLayers Is Nothing Then
            lErrNum = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
        Else
            If cApLayers.Count = 0 Then
                lErrNum = 20003
                sMsg = "Problem with input layers,Operation cancelled!"
            Else
                sMsg = ""
                Dim pFeatLayer As IFeatureLayer
                Dim pGeoFeatLayer As IGeoFeatureLayer
                Dim pColor As IColor
                Dim pLineSymbol As ILineSymbol
                Dim pRenderer As ISimpleRenderer
                Dim pFillSymbol As ISimpleFillSymbol
                ' When the framework debug level is above zero, each layer's tag and details are
                ' shown in one message box before restyling.
                If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
                    For iIndex = 0 To cApLayers.Count - 1
                        pApLayer = cApLayers.GetApLayerByTagName("TerrainTiles")
                        sMsg = sMsg & "Layer" & CStr(iIndex + 1) & "=" & pApLayer.TagName & vbCrLf
                        sMsg = sMsg & pApLayer.ToString("  ") & vbCrLf
                    Next
                    MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
                End If
                If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                    pMouseCursor.SetCursor(2)
                End If
                ' Clears status bar panel 0 before the restyling starts.
                m_pApp.StatusBar.Message(0) = ""
                pApLayer = cApLayers.GetApLayerByTagName("TerrainTiles")
                pFeatLayer = CType(pApLayer.pLayer, IFeatureLayer)
                pGeoFeatLayer = CType(pFeatLayer, IGeoFeatureLayer)
                pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 0, 0)
                pLineSymbol = New SimpleLineSymbolClass
                pLineSymbol.Color = pColor
                pLineSymbol.Width = 1
                ' The CType throws if the layer's renderer is not a simple renderer. The handler
                ' then returns that error number, which CreateLanduseAreaWp reports as a failure.
                pRenderer = CType(pGeoFeatLayer.Renderer, ISimpleRenderer)
                pFillSymbol = New SimpleFillSymbolClass
                pFillSymbol.Outline = pLineSymbol
                ' Hollow style draws no interior, so only the width-1 outline in RGB 128,0,0 marks
                ' each tile.
                pFillSymbol.Style = esriSimpleFillStyle.esriSFSHollow
                pRenderer.Symbol = CType(pFillSymbol, ISymbol)
                ' UpdateContents refreshes the table of contents, and Refresh redraws the active
                ' view with the new symbol.
                ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
                ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
                ' Under On Error GoTo, reaching this line means no statement above jumped to the
                ' handler, so Err.Number normally gives 0 as the success code.
                Return Err.Number
            End If
        End If
        ' Logs code 20001 with the message for a missing or empty collection; execution then
        ' continues into ErrorHandler.
        modConst.ApErrorHandler(20001, "CreateLanduseAreaWk", sMsg)
ErrorHandler:
        ' Sets the return value from Err.Number, which is whatever error was raised, or whatever
        ' the logging call left in Err on fall-through.
        CreateLanduseAreaWk = Err.Number
        If GeoRasNetConfig.g_oAppErr IsNot Nothing Then
            If CDbl(GeoRasNetConfig.g_oAppErr.Message) <> 20000 Then
                sErrInfo = GeoRasNetConfig.g_oAppErr.ToString()
            End If
        End If
    End Function

End Class

#End Region
