' Runs three Inline Structures tools in one batch from a toolbar command: river/reach names,
' stationing, then elevations. OnCreate keeps the application hook, and OnClick checks that the
' document is saved and ends any edit session before calling InlineStructuresWp.
' InlineStructuresWp builds layer and field specifications for the current terrain mode (TIN, DEM
' or tiles) and collects the input layers through one parameter form. It then hands the same
' ApLayers object to each tool in order. The first tool result other than 0 or 20000 stops the
' chain.
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApFramework.ApConfigWork
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.GisXdeUtils

Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports TeeChart

Imports TelnoVik.GeoRasNetConfig
Imports TelnoVik.MiscUtil

''' <summary>
''' Exposed to COM so ArcMap can create it as a command. The caption, category and help are set in
''' the constructor, and the hook is received in OnCreate.
''' </summary>
<ComClass(clsMGeomInWeirAll.ClassId, clsMGeomInWeirAll.InterfaceId, clsMGeomInWeirAll.EventsId)> _
Public Class clsMGeomInWeirAll
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
	
	#Region "COM GUIDs"
		''' <summary>
		''' These GUIDs identify the registered COM class, interface and events; changing them makes
		''' the command look like a new component to COM.
		''' </summary>
		Public Const ClassId As String = "BE1E21E8-6055-4183-A558-B5B14FF6063E"
		Public Const InterfaceId As String = "2307A127-93DC-49E5-888C-2B4E618D11ED"
		Public Const EventsId As String = "67AEBA13-09E1-443D-A340-6C38698D3573"
	#End Region
	
	''' <summary>
	''' Set in OnCreate and again in Init; OnClick and Enabled both dereference it.
	''' </summary>
	Private m_pApp As IApplication
	Private m_pMXDoc As IMxDocument
	Private m_pMap As IMap
	Private GeoRasNetConfig As GeoRasNetConfig
	Private m_pEditor As IEditor
	
	Private m_sHelpTopic As String
	Private m_errMsg As String
	Private m_lErr As Integer
	Private m_ApConfig As ApConfig
	
	Private m_pLayer As ILayer
	Private m_pInputGDS As IGeoDataset
	Private m_pInputSurfGDS As IGeoDataset 'Surface input dataset
	Private m_pOutFClass As IFeatureClass
	
	Private m_pUniqueIDExt As UniqueIDMgr
	
	Private m_bIsTerrainTiled As Boolean
	
	
	#Region "COM Registration Function(s)"
		''' <summary>
		''' Adds the class to the ArcMap commands component category when the assembly is registered
		''' for COM.
		''' </summary>
		<ComRegisterFunction()>  _
		Public Shared Sub Reg(ByVal regKey As String)
			MxCommands.Register(regKey)
		End Sub
		<ComUnregisterFunction()>  _
		Public Shared Sub Unreg(ByVal regKey As String)
			MxCommands.Unregister(regKey)
		End Sub
	#End Region
	
	''' <summary>
	''' Only sets display text and help; configuration is loaded later, in OnCreate and OnClick.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Try
			m_caption = "All"
			m_category = "GeoRasNet"
			m_message = "All"
			m_toolTip = "All"
			m_name = "All"
			m_helpID = 37
			m_helpFile = g_sHelpFileName
		Catch ex As Exception
			MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
		Finally
		End Try
	End Sub
	''' <summary>
	''' The hook is kept only when it is an ArcMap application; for any other host m_pApp stays
	''' Nothing.
	''' </summary>
	Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
		Try
			If TypeOf hook Is IMxApplication Then
				m_pApp = CType(hook, IApplication)
				m_pMXDoc = m_pApp.Document
				initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
			End If
		Catch ex As Exception
			ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
		Finally
		End Try
	End Sub
	''' <summary>
	''' Control order: reload configuration, require a saved document, resolve help text, end
	''' editing, then run the batch with isilent set to 0.
	''' </summary>
	Public Overloads Overrides Sub OnClick()
		Try
			initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
			m_pMXDoc = m_pApp.Document
			m_pMap = m_pMXDoc.FocusMap
			' When the document is not saved, control jumps to the label at the end of the method
			' and nothing else runs.
			Dim bIsDocSaved As Boolean = apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", Me.m_toolTip, False)
			If Not bIsDocSaved Then GoTo errHandler
			
			m_pMXDoc = m_pApp.Document
			m_pMap = m_pMXDoc.FocusMap
			
			m_pEditor = ApConfigWork.Editor
			
			If Not g_bXmlLoaded Then initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
			
			' Without the framework object nothing below can read configuration, so the click ends
			' silently.
			If pApProgMgr Is Nothing Then Exit Sub
			
			' Reads the help topic from the configuration node's InlineStructuresAll function
			' parameters; an empty result falls back to the caption on the next line.
			m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "InlineStructuresAll", pApProgMgr.GetResString(CType(102, ApKeyConstants)), "", "")
			m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
			
			'Stop the edit session if one is active
			m_pEditor = ApConfigWork.Editor
			' The user chooses whether pending edits are saved or discarded before the batch tools
			' run.
			If m_pEditor.EditState = esriEditState.esriStateEditing Then
				If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Assign River/ReachID to XS Cutlines") = MsgBoxResult.Yes Then
					m_pEditor.StopEditing(True)
				Else
					m_pEditor.StopEditing(False)
				End If
			End If
			
			InlineStructuresWp(0, m_pApp)
		Finally
		End Try
errHandler: 
	End Sub
	
	''' <summary>
	''' Returns True when the named extension can be found, and switches it on if it is not already
	''' enabled. An error in the lookup, such as m_pApp being Nothing, lands on the handler and
	''' returns False.
	''' </summary>
	Public Overloads Overrides ReadOnly Property Enabled() As Boolean
		Get
			On Error GoTo ErrorHandler
			m_enabled = False
			Dim pApp As ESRI.ArcGIS.esriSystem.IExtensionConfig
			
			If pApp Is Nothing Then
				pApp = CType(m_pApp.FindExtensionByName("3D Analyst"), ESRI.ArcGIS.esriSystem.IExtensionConfig)
			End If
			
			'enable only when the extension is available
			If Not pApp Is Nothing Then
				If pApp.State = esriExtensionState.esriESEnabled Then
					Return True
				Else
					pApp.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
					Return True
				End If
			Else
				Return False
			End If
			
ErrorHandler: 
			Return False
			
		End Get
	End Property
	
	
	''' <summary>
	''' Refreshes the application, document, focus map and editor references from the hook. Any
	''' error is shown as number and description rather than raised.
	''' </summary>
	Private Sub Init(ByVal hook As Object)
		On Error GoTo ErrorHandler
		
		m_pApp = hook
		m_pMXDoc = m_pApp.Document
		m_pMap = m_pMXDoc.FocusMap
		
		m_pEditor = ApConfigWork.Editor
		
		If Not g_bXmlLoaded Then
			initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
		End If
		
		Exit Sub
		
ErrorHandler:         MsgBox(Err.Number & ", " & Err.Description)
	End Sub
	
	
	''' <summary>
	'''  Runs the River/Reach Names, Stationing and Elevations tools on the Inline Structures in one batch.
	''' </summary>
	''' <param name="isilent">Silent mode flag</param>
	''' <param name="pApp">The ArcMap application</param>
	Public Sub InlineStructuresWp(ByVal isilent As Integer, ByVal pApp As IApplication)
		
		' Runtime errors anywhere below jump to the ErrorHandler block at the end.
		On Error GoTo ErrorHandler
		Init(pApp)
		
		If pApProgMgr Is Nothing Then
			MsgBox("ApFramework is not loaded, load the framework and try again!")
			Exit Sub
		End If
		
		' The branches below read g_bIsTiledPrePro and g_bIsTINPrePro after this call.
		GetPreProTerrainOptions() 'Get the terrain preprocessing options
		
		' Prepare input data	
		Dim sErrMsg As String
		
		Dim apLayersDC As dCollection
		Dim apLayers As ApLayers
		
		Dim sInputThemeNames As String
		Dim sIsBoundaryLayers As String
		
		Dim sVAIDFNames As String
		Dim sVACountFields As String
		Dim sDefsource As String
		
		' Each list holds four comma-separated entries, one per input layer in the same order.
		' Only the third layer, the terrain source, changes between tiled, TIN and DEM modes.
		If g_bIsTiledPrePro = False Then
			If g_bIsTINPrePro = True Then
				sInputThemeNames = "InlineStructures,Stream2d,TerrainTin,InlineStructures3D"
				sIsBoundaryLayers = "1,1,1,0"
				sDefsource = "0,0,0,8"
			Else
				sInputThemeNames = "InlineStructures,Stream2d,TerrainDEM,InlineStructures3D"
				sIsBoundaryLayers = "1,1,1,0"
				sDefsource = "0,0,0,8"
			End If
		Else
			sInputThemeNames = "InlineStructures,Stream2d,TerrainTiles,InlineStructures3D"
			sIsBoundaryLayers = "1,1,1,0"
			sDefsource = "0,0,0,8"
		End If
		
		Dim sNeedsRivReachIDAdj As String
		Dim sNeedsFromToARCIDAdj As String
		Dim sRivReachInputLayerNames As String
		Dim sRivReachLayerNames As String
		Dim sRivReachLayerFCNames As String
		
		' These lists line up position by position with sInputThemeNames. For example, the third
		' flag in sNeedsRivReachIDAdj is 4 for TIN, 1 for DEM and 0 for tiles, and the third entry
		' in sNeedsFromToARCIDAdj is 7 unless tiled, where it is 4.
		If g_bIsTiledPrePro = False Then
			If g_bIsTINPrePro = True Then
				sNeedsRivReachIDAdj = "0,0,4,0"
				sNeedsFromToARCIDAdj = "3,3,7,3"
				sVAIDFNames = ""
				sVACountFields = ""
				sRivReachInputLayerNames = "InlineStructures,River,TerrainTin,InlineStructures3D"
				sRivReachLayerNames = "Inline Structures/Culverts, Stream Centerline, Terrain TIN, Inline Structures 3D"
				sRivReachLayerFCNames = "InlineStructures, StreamCenterline, TerrainTin, InlineStructures3D"
			Else
				sNeedsRivReachIDAdj = "0,0,1,0"
				sNeedsFromToARCIDAdj = "3,3,7,3"
				sVAIDFNames = ""
				sVACountFields = ""
				sRivReachInputLayerNames = "InlineStructures,River,TerrainDEM,InlineStructures3D"
				sRivReachLayerNames = "Inline Structures/Culverts, Stream Centerline, Terrain DEM, Inline Structures 3D"
				sRivReachLayerFCNames = "InlineStructures, StreamCenterline, TerrainDEM, InlineStructures3D"
			End If
		Else
			sNeedsRivReachIDAdj = "0,0,0,0"
			sNeedsFromToARCIDAdj = "3,3,4,3"
			sVAIDFNames = ""
			sVACountFields = ""
			sRivReachInputLayerNames = "InlineStructures,River,TerrainTiles,InlineStructures3D"
			sRivReachLayerNames = "Inline Structures/Culverts, Stream Centerline, Terrain Tiles, Inline Structures 3D"
			sRivReachLayerFCNames = "InlineStructures, StreamCenterline, TerrainTiles, InlineStructures3D"
		End If
		
		' Packs the ten aligned strings into the input-theme description that GetApLayersByWrapper
		' uses to find or create the layers.
		Dim aInputThemesAL As ArrayList = Layers2ArrayList(sInputThemeNames, sIsBoundaryLayers, sDefsource, sNeedsRivReachIDAdj, sNeedsFromToARCIDAdj, sVAIDFNames, sVACountFields, sRivReachInputLayerNames, sRivReachLayerNames, sRivReachLayerFCNames)
		
		'Prepare parameters for the parameters form
		Dim sOpName As String = "All Inline Structures Tools"
		Dim sCompName As String = pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap)
		' Passed to Params2ArrayList as the string "0".
		Dim sHasL As String = CStr(0)
		
		Dim aFormParamsAL As ArrayList = Params2ArrayList(sOpName, g_sHelpFileName, m_sHelpTopic, sHasL, sCompName, ApConfig.ConfigNodeName(""))
		
		' Prepare the collection of parameter forms
		Dim oFormParams As New Collection
		
		' Each entry names a layer and a field followed by ten comma-separated values. Field
		' descriptions are listed for the stream and structure layers, and for the 3D layer's
		' IS2DID link.
		oFormParams.Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
		oFormParams.Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
		oFormParams.Add("InlineStructures, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
		oFormParams.Add("InlineStructures, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
		oFormParams.Add("Stream2d, ToSta, 1, 2, 13, 4, 1, ToSta, ToSta, ToSta")
		oFormParams.Add("Stream2d, FromSta, 1, 2, 13, 4, 1, FromSta, FromSta, FromSta")
		oFormParams.Add("InlineStructures, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
		oFormParams.Add("InlineStructures3D, IS2DID, 0, 1, 8, 1, 0, IS2DID, IS2DID, IS2DID")
		
		' Tile index fields are only described when tiled terrain is in use, matching the
		' TerrainTiles entry in the theme list.
		If g_bIsTiledPrePro = True Then
			oFormParams.Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
			oFormParams.Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
			oFormParams.Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
			oFormParams.Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
		End If
		
		'======================================================================================
		' Execute the specific geoprocessing
		
		' Get Ap Layers
		Dim dClError As dCollection
		Dim frmInlineStrAll As New frmInlineStrAll
		frmInlineStrAll.m_sHelpFileName = g_sHelpFileName
		frmInlineStrAll.m_sHelpTopic = m_sHelpTopic
		
		' Shows frmInlineStrAll and returns a collection in which key "0" holds the chosen
		' ApLayers and key "1" holds an error object.
		apLayersDC = GetApLayersByWrapper(pApProgMgr, aInputThemesAL, aFormParamsAL, oFormParams, frmInlineStrAll, dClError)
		If apLayersDC Is Nothing Then
			sErrMsg = "Problem with input themes.  Operation cancelled!"
			GoTo errHandler
		Else
			' A missing ApLayers under key "0" means the user cancelled or selection failed. The
			' error stored under key "1" decides whether a message is shown.
			apLayers = apLayersDC.GetValue(CStr(0))
			If apLayers Is Nothing Then
				sErrMsg = "Problem with input themes.  Operation cancelled!"
				g_oAppErr = apLayersDC.GetValue(CStr(1))
				If Not g_oAppErr Is Nothing Then
					' An error whose message is "20000" is treated as a cancel and produces no
					' message box.
					If g_oAppErr.Message <> CStr(20000) Then
						Dim sMsg As String = g_oAppErr.ToString()
						MsgBox(sMsg & " " & sErrMsg, MsgBoxStyle.OkOnly, sOpName)
					End If
				End If
				Exit Sub
			End If
		End If
		
		'======================================================================================
		'required parameters of the selected theme are captured
		
		Dim lError As Integer
		
		'Assign river/reach names
		Dim oIWAllRiverNameWp As New clsMGeomInWeirRiverNames
		' Each tool returns 0 or 20000 to let the chain continue; any other value skips the
		' remaining tools and goes to errHandler.
		lError = oIWAllRiverNameWp.CalcIWRiverReachIDWk(pApProgMgr, apLayers, sOpName)
		If lError <> 20000 Then
			If lError <> 0 Then
				sErrMsg = "Error occurred in River/Reach Names tool!"
				GoTo errHandler
			End If
		End If
		
		'Assign stations
		Dim oIWAllStationWp As New clsMGeomInWeirStations
		lError = oIWAllStationWp.CalcIWStationsWk(pApProgMgr, apLayers, sOpName)
		If lError <> 20000 Then
			If lError <> 0 Then
				sErrMsg = "Error occurred in Stationing tool!"
				GoTo errHandler
			End If
		End If
		
		'Assign elevations
		Dim oIWAllElvWp As New clsMGeomInWeirElev
		
		' Non-tiled terrain (TIN or DEM) uses the single-surface routine; tiled terrain uses the
		' tile-aware variant.
		If g_bIsTiledPrePro = False Then
			lError = oIWAllElvWp.CalcIWElevationsWk(pApProgMgr, apLayers, sOpName)
		Else
			lError = oIWAllElvWp.CalcIWElevationsWk4TerrainTiles(pApProgMgr, apLayers, sOpName)
		End If
		
		If lError <> 20000 Then
			If lError <> 0 Then
				sErrMsg = "Error occurred in Elevations tool!"
				GoTo errHandler
			End If
		End If
		
		' Reached only when all three tools returned 0 or 20000.
		MsgBox("Batch process on Inline Structures tools completed successfully!", MsgBoxStyle.OkOnly, sOpName)
		Exit Sub
' Reports the sErrMsg set by the failing step, then execution continues into the block below.
errHandler:           ApErrorHandler(20003, sOpName, sErrMsg)
		
ErrorHandler: 
		' When the last application error carries message "20000", no dialog is shown; with no
		' application error, the runtime error number and text are shown.
		If Not g_oAppErr Is Nothing Then
			If g_oAppErr.Message <> CStr(20000) Then
				Dim sMsg As String = Err.Description
				MsgBox(sMsg, MsgBoxStyle.OkOnly, sOpName)
			Else
			End If
		Else
			MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sOpName)
		End If
		
	End Sub
	
End Class
