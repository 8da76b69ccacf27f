' Shared helpers for ArcMap and ArcScene add-ins: they add layers and graphics to whichever
' document the application hosts, read surface and raster properties, drive cancel tracking for
' TIN work and keep the last reported error. Most methods check whether the IApplication is an
' IMxApplication (2D map) or an ISxApplication (3D scene) and then work through that document's
' interfaces. Nearly every routine jumps to an empty handler on error, so a failure gives back
' Nothing, False or a default value instead of raising. SetTinCancelTracker and TinProcessCanceled
' work as a pair around a TIN operation. SetError, GetErrorMessage and GetErrorCode share two
' static fields to pass an error up the call chain.
Imports System.Runtime.InteropServices
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcScene
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.APWR.GISXDE.Utils
Imports System.IO
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Analyst3DUI

Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt

Partial Public Class MiscUtil
	Public Shared m_ApConfig As ApConfig
	Public Const c_sModuleFileName As String = ""

	''' <summary>
	''' Last error text and code, written by SetError and read by GetErrorMessage and GetErrorCode;
	''' being Shared, they hold one error for the whole process.
	''' </summary>
	Public Shared m_sErrorMsg As String
	Public Shared m_lErrorCode As Integer
	Public Const INFINITE As Long = -1

	''' <summary>
	''' A Shared field initializer, so the AoInitialize object is created when the class is first
	''' used.
	''' </summary>
	Public Shared g_AoInitialize As IAoInitialize = New AoInitialize

	Public Const g_sGoogleEarthPath As String = _
"C:\Program Files\Google\Google Earth\GoogleEarth.exe"

	Public Shared g_sRasterPrefix As String = "raster"

	Public Shared Sub AddLayer(ByVal pApp As IApplication, _
		ByVal pLayer As ILayer)
		' Stays Nothing when the application is neither a map nor a scene; the AddLayer call below
		' then fails and the handler ends the sub without adding anything.
		Dim pMap As IBasicMap
		On Error GoTo L0
		' The focus map and the scene are both used through IBasicMap, so one AddLayer call serves
		' both document kinds.
		If TypeOf pApp Is IMxApplication Then
			Dim pMxDoc As IMxDocument
			pMxDoc = pApp.Document
			pMap = pMxDoc.ActiveView.FocusMap
		ElseIf TypeOf pApp Is ISxApplication Then
			'sxScene
			Dim pSxDoc As ISxDocument
			pSxDoc = pApp.Document
			pMap = pSxDoc.Scene
		End If

		pMap.AddLayer(pLayer)

		Exit Sub
L0:
	End Sub

	Public Shared Sub AddFeatureLayer(ByVal pApp As IApplication, _
			ByVal pFClass As IFeatureClass)
		On Error GoTo L0
		Dim pFL As IFeatureLayer
		pFL = New FeatureLayer
		' The new layer takes its name from the feature class's dataset name.
		Dim pDS As IDataset = pFClass
		pFL.Name = pDS.Name
		pFL.FeatureClass = pFClass
		AddLayer(pApp, pFL)
		Exit Sub
L0:
	End Sub

	Public Shared Sub AddRasterLayer(ByVal pApp As IApplication, _
		ByVal pRaster As IRaster, Optional ByVal sName As String = "")

		On Error GoTo L0
		Dim pRstLyr As IRasterLayer
		pRstLyr = New RasterLayer
		pRstLyr.CreateFromRaster(pRaster)

		' With no name given, the layer is named after the browse name of the dataset behind band
		' 0; a raster with no bands fails here and no layer is added.
		If sName = "" Then
			Dim pRstBands As IRasterBandCollection
			pRstBands = pRaster
			Dim pBand As IRasterBand = pRstBands.Item(0)
			Dim pDS As IDataset = pBand.RasterDataset
			pRstLyr.Name = pDS.BrowseName
		Else
			pRstLyr.Name = sName
		End If

		AddLayer(pApp, pRstLyr)
		Exit Sub
L0:
	End Sub

	Public Shared Sub RedrawLayer(ByVal pApp As IApplication, ByVal pLayer As ILayer)
		On Error GoTo L0
		' In a map, only the geography phase is redrawn for this layer; in a scene, the layer is
		' invalidated in the scene graph. Any other application type does nothing.
		If TypeOf pApp Is IMxApplication Then
			Dim pMxDoc As IMxDocument
			pMxDoc = pApp.Document
			pMxDoc.ActiveView.PartialRefresh( _
			esriViewDrawPhase.esriViewGeography, pLayer, Nothing)
		ElseIf TypeOf pApp Is ISxApplication Then
			Dim pSxDoc As ISxDocument
			pSxDoc = pApp.Document
			pSxDoc.Scene.SceneGraph.Invalidate(pLayer, True, False)
		End If
		Exit Sub
L0:
	End Sub

	Public Shared Function CalcZFactor(ByVal pGDS As IGeoDataset, _
		ByRef dFactor As Double) As Boolean

		On Error GoTo L0
		' Starts as False with a factor of 1, so an error, a missing Z unit or a non-projected
		' system all return False with dFactor = 1.
		CalcZFactor = False
		dFactor = 1
		Dim pSR As ISpatialReference
		pSR = pGDS.SpatialReference
		Dim pZUnit As ILinearUnit
		pZUnit = pSR.ZCoordinateUnit
		If Not pZUnit Is Nothing Then
			If TypeOf pSR Is IProjectedCoordinateSystem Then
				Dim pProjCS As IProjectedCoordinateSystem
				pProjCS = pSR
				Dim pXYUnit As ILinearUnit
				pXYUnit = pProjCS.CoordinateUnit
				' The ratio of each unit's conversion factor gives Z units expressed in XY units;
				' for example, Z in feet (0.3048) over XY in meters (1.0) gives 0.3048.
				dFactor = pZUnit.ConversionFactor / pXYUnit.ConversionFactor
				Return True
			End If
		End If
		Exit Function
L0:
	End Function

	Public Shared Function GetDefaultSymbol(ByVal pApp As IApplication, _
			ByVal eType As esriGeometryType) As ISymbol

		On Error GoTo L0
		Dim pDocDefSym As IBasicDocumentDefaultSymbols
		' Any application that is not a map is treated as a scene.
		If TypeOf pApp Is IMxApplication Then
			Dim pMxDoc As IMxDocument
			pMxDoc = pApp.Document
			pDocDefSym = pMxDoc
		Else
			Dim pSxDoc As ISxDocument
			pSxDoc = pApp.Document
			pDocDefSym = pSxDoc
		End If

		' Only point, polyline and polygon have a default symbol; any other geometry type returns
		' Nothing.
		Select Case eType
			Case esriGeometryType.esriGeometryPoint
				GetDefaultSymbol = pDocDefSym.MarkerSymbol
			Case esriGeometryType.esriGeometryPolyline
				GetDefaultSymbol = pDocDefSym.LineSymbol
			Case esriGeometryType.esriGeometryPolygon
				GetDefaultSymbol = pDocDefSym.FillSymbol
		End Select
		Exit Function
L0:
	End Function

	Public Shared Sub AddGraphic(ByVal pApp As IApplication, _
			ByVal pGeom As IGeometry, _
			Optional ByVal pSym As ISymbol = Nothing, _
			Optional ByVal bAddToSelection As Boolean = False)

		Dim pElem As IElement
		On Error GoTo L0
		' Empty geometry is skipped without adding anything.
		If pGeom.IsEmpty Then Exit Sub

		' Other geometry types leave pElem as Nothing, so setting its geometry fails and the
		' handler exits before anything is added.
		Select Case pGeom.GeometryType
			Case esriGeometryType.esriGeometryPoint
				pElem = New MarkerElement
				Dim pME As IMarkerElement
				pME = pElem
				If Not pSym Is Nothing Then
					pME.Symbol = pSym
				Else
					pME.Symbol = GetDefaultSymbol(pApp, _
						esriGeometryType.esriGeometryPoint)
				End If
			Case esriGeometryType.esriGeometryPolyline
				pElem = New LineElement
				Dim pL As ILineElement
				pL = pElem
				If Not pSym Is Nothing Then
					pL.Symbol = pSym
				Else
					pL.Symbol = GetDefaultSymbol(pApp, _
						esriGeometryType.esriGeometryPolyline)
				End If
			Case esriGeometryType.esriGeometryPolygon
				pElem = New PolygonElement
				Dim pFS As IFillShapeElement
				pFS = pElem
				If Not pSym Is Nothing Then
					pFS.Symbol = pSym
				Else
					pFS.Symbol = GetDefaultSymbol(pApp, _
						esriGeometryType.esriGeometryPolygon)
				End If
		End Select

		pElem.Geometry = pGeom

		Dim pGraphLayer As IGraphicsLayer
		' In a map, the element goes to z-order 0 of the focus map's basic graphics layer. The
		' current selection is cleared unless bAddToSelection is True, the new element is selected
		' and only the graphics phase is redrawn.
		If TypeOf pApp Is IMxApplication Then
			Dim pMxDoc As IMxDocument
			pMxDoc = pApp.Document
			Dim pAcView As IActiveView
			pAcView = pMxDoc.FocusMap
			pGraphLayer = pMxDoc.FocusMap.BasicGraphicsLayer

			Dim pGraphCon As IGraphicsContainer
			pGraphCon = pGraphLayer
			pGraphCon.AddElement(pElem, 0)

			Dim pGraphConSel As IGraphicsContainerSelect
			pGraphConSel = pGraphCon
			If Not bAddToSelection Then pGraphConSel.UnselectAllElements()
			pGraphConSel.SelectElement(pElem)

			pAcView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, _
				pElem, pAcView.Extent)
		Else
			' In a scene, the 3D graphics container and selection interfaces do the same steps,
			' and every viewer is refreshed.
			Dim pSxDoc As ISxDocument
			pSxDoc = pApp.Document
			pGraphLayer = pSxDoc.Scene.BasicGraphicsLayer

			Dim pGraphCon As IGraphicsContainer3D
			pGraphCon = pGraphLayer
			pGraphCon.AddElement(pElem)

			Dim pGraphConSel As IGraphicsSelection
			pGraphConSel = pGraphCon
			If Not bAddToSelection Then pGraphConSel.UnselectAllElements()
			pGraphConSel.SelectElement(pElem)

			pSxDoc.Scene.SceneGraph.RefreshViewers()
		End If
		Exit Sub
L0:
	End Sub

	Public Shared Sub GroupSelectedGraphics(ByVal pApp As IApplication)
		On Error GoTo L0
		' Grouping is done only in ArcMap; for a scene the sub does nothing.
		If TypeOf pApp Is IMxApplication Then
			Dim pMxDoc As IMxDocument
			pMxDoc = pApp.Document
			Dim pAc As IActiveView
			pAc = pMxDoc.ActiveView

			Dim pGraphLayer As IGraphicsLayer
			pGraphLayer = pMxDoc.FocusMap.BasicGraphicsLayer
			Dim pGraphCon As IGraphicsContainer
			pGraphCon = pGraphLayer
			Dim pGraphConSel As IGraphicsContainerSelect
			pGraphConSel = pGraphCon

			Dim pEnumElem As IEnumElement
			pEnumElem = pGraphConSel.SelectedElements
			Dim pElem As IElement
			pElem = pEnumElem.Next
			Dim pGroupElem As IGroupElement
			pGroupElem = New GroupElement
			' Each selected element is moved into the new group, and the group is then added at
			' z-order 0 and selected. With no selection, an empty group element is still added.
			Do Until pElem Is Nothing
				pGraphCon.MoveElementToGroup(pElem, pGroupElem)
				pElem = pEnumElem.Next
			Loop

			pGraphCon.AddElement(pGroupElem, 0)
			pGraphConSel.SelectElement(pGroupElem)

			pAc.PartialRefresh(esriViewDrawPhase.esriViewGraphics, _
				pGroupElem, pAc.Extent)
		End If
		Exit Sub
L0:
	End Sub

	Public Shared Function GetFeatureLayerSelection(ByVal pFL As IFeatureLayer) As IFeatureCursor
		Dim pFeatCur As IFeatureCursor

		On Error GoTo L0
		Dim pFeatSel As IFeatureSelection
		pFeatSel = pFL
		Dim pSelSet As ISelectionSet
		pSelSet = pFeatSel.SelectionSet
		' Nothing is returned both when there is no selection set and when it is empty, so callers
		' must test for Nothing before they iterate.
		If pSelSet Is Nothing Then Return Nothing
		If pSelSet.Count > 0 Then
			' A non-recycling cursor with no filter, so every selected feature is returned as its
			' own object.
			pSelSet.Search(Nothing, False, pFeatCur)
			GetFeatureLayerSelection = pFeatCur
		Else
			GetFeatureLayerSelection = Nothing
		End If
		Exit Function
L0:
	End Function

	Public Shared Function GetLastBrowseLocation() As String
		Dim sLocation As String

		On Error GoTo L0
		Dim pWShell As Object
		' The value is read through the late-bound WScript.Shell object; any failure, such as a
		' missing value, falls to the handler and returns "Catalog".
		pWShell = CreateObject("WScript.Shell")
		sLocation = pWShell.RegRead("HKEY_CURRENT_USER\Software\ESRI\ArcCatalog\Settings\LastBrowseLocation")
		Return sLocation
L0:
		Return "Catalog"
	End Function

	Public Shared Function IsTempRasterName(ByVal sName As String) As Boolean
		On Error GoTo L0
		' A case-insensitive substring test: any name containing "<temporary" in any case gives
		' True, and an error gives False.
		IsTempRasterName = InStr(UCase(sName), "<TEMPORARY") > 0
		Exit Function
L0:
	End Function

	Public Shared Function CanWrite3DToEditor(ByVal pEditor As IEditor, _
			ByVal eGeomType As esriGeometryType) As Boolean
		On Error GoTo L0
		' True only when an edit session is active, the current edit layer's shape type equals
		' eGeomType and its shape field's geometry definition has Z; any failure returns False.
		CanWrite3DToEditor = False
		If pEditor Is Nothing Then Exit Function
		If pEditor.EditState <> esriEditState.esriStateEditing Then Exit Function

		Dim pEditLayer As IEditLayers
		pEditLayer = pEditor
		Dim pFL As IFeatureLayer
		pFL = pEditLayer.CurrentLayer

		If pFL.FeatureClass.ShapeType = eGeomType Then
			Dim pFC As IFeatureClass
			pFC = pFL.FeatureClass
			Dim pFlds As IFields
			pFlds = pFC.Fields
			Dim lIdx As Integer
			lIdx = pFlds.FindField(pFC.ShapeFieldName)
			Dim pFld As IField
			pFld = pFlds.Field(lIdx)
			Dim pGeomDef As IGeometryDef
			pGeomDef = pFld.GeometryDef
			If pGeomDef.HasZ Then Return True
		End If

		Exit Function
L0:
	End Function

	Public Shared Sub WriteToEditSketch(ByVal pEditor As IEditor, _
		ByVal pGeom As IGeometry)

		On Error GoTo L0
		Dim pEditSketch As IEditSketch2
		pEditSketch = pEditor
		' The geometry is assigned before FinishSketch, because finishing acts on whatever the
		' sketch holds at that moment; ModifySketch is called last.
		pEditSketch.Geometry = pGeom
		pEditSketch.FinishSketch()
		pEditSketch.ModifySketch()
		Exit Sub
L0:
	End Sub

	Public Shared Sub ConfigureOpAE(ByVal pApp As IApplication, _
								  ByVal pOpAE As IRasterAnalysisEnvironment)
		On Error GoTo L0
		Dim pDDDEnv As IDddEnvironment
		' Copies the 3D Analyst extension's raster settings (output workspace, mask, cell size and
		' extent) onto the caller's environment. A failure part way leaves the settings copied so
		' far in place.
		pDDDEnv = pApp.FindExtensionByName("3D Analyst")
		Dim pSrcEnv As IRasterAnalysisEnvironment

		pSrcEnv = pDDDEnv.GetRasterSettings()

		pOpAE.OutWorkspace = pSrcEnv.OutWorkspace
		pOpAE.Mask = pSrcEnv.Mask

		Dim eCellSizeType As esriRasterEnvSettingEnum
		Dim dCellSize As Double
		' Each Get/Set pair carries both the setting type and its value, so the kind of setting is
		' kept as well as the number.
		pSrcEnv.GetCellSize(eCellSizeType, dCellSize)
		pOpAE.SetCellSize(eCellSizeType, dCellSize)
		Dim eExtentType As esriRasterEnvSettingEnum
		Dim pExtent As IEnvelope
		pSrcEnv.GetExtent(eExtentType, pExtent)
		pOpAE.SetExtent(eExtentType, pExtent)
		Exit Sub
L0:
	End Sub

	Public Shared Sub SetTinCancelTracker(ByVal pTin As ITinAdvanced, _
					ByVal pApp As IApplication, _
					ByVal bUseProgressor As Boolean, ByVal bUseStepProgressor As Boolean)
		On Error GoTo L0
		Dim pTrkCan As ITrackCancel
		pTrkCan = New CancelTracker
		' Cancelling is by ESC only, since clicks are turned off on the tracker.
		pApp.StatusBar.Message(0) = "Press ESC to cancel..."
		pTrkCan.CancelOnClick = False
		pTrkCan.CancelOnKeyPress = True
		If bUseProgressor Then
			If bUseStepProgressor Then
				Dim pStepProg As IProgressor
				pStepProg = pApp.StatusBar.ProgressBar
				pStepProg.Show()
				' Only the step progressor is attached to the tracker; the animation branch shows
				' the animation but leaves the tracker without a progressor.
				pTrkCan.Progressor = pStepProg
			Else
				Dim pAnimProg As IAnimationProgressor
				pAnimProg = pApp.StatusBar.ProgressAnimation
				pAnimProg.Animation = esriAnimations.esriAnimationPrinting
				pAnimProg.Show()
			End If
		End If
		' The TIN reports cancellation through this tracker until TinProcessCanceled detaches it.
		pTin.TrackCancel = pTrkCan
		Exit Sub
L0:
	End Sub

	Public Shared Function TinProcessCanceled(ByVal pTin As ITinAdvanced, _
				ByVal pApp As IApplication) As Boolean
		On Error GoTo L0
		' The cancel flag is read before the tracker is torn down.
		TinProcessCanceled = pTin.ProcessCancelled
		Dim pTrkCan As ITrackCancel
		pTrkCan = pTin.TrackCancel
		' A step progressor is hidden; otherwise, including when the tracker has no progressor,
		' the status-bar animation is stopped.
		If TypeOf pTrkCan.Progressor Is IStepProgressor Then
			pTrkCan.Progressor.Hide()
		Else
			Dim pAnimProg As IAnimationProgressor
			pAnimProg = pApp.StatusBar.ProgressAnimation
			pAnimProg.Stop()
		End If
		pApp.StatusBar.Message(0) = ""
		' The tracker is detached and the status message cleared, so SetTinCancelTracker must be
		' called again before the next tracked TIN operation.
		pTin.TrackCancel = Nothing

		Exit Function
L0:
	End Function

	Public Shared Function GetSurfaceGeoDatasetFromLayer(ByVal pLayer As ILayer) As IGeoDataset
		On Error GoTo L0
		' Any layer that is not a TIN layer is treated as a raster layer; if the cast fails, the
		' result is Nothing.
		If TypeOf pLayer Is ITinLayer Then
			Dim pTinLayer As ITinLayer
			pTinLayer = pLayer
			Return pTinLayer.Dataset
		Else
			'raster layer
			Dim pRL As IRasterLayer
			pRL = pLayer
			Dim pBandCol As IRasterBandCollection
			pBandCol = pRL.Raster
			Dim pBand As IRasterBand
			pBand = pBandCol.Item(0)
			Return pBand.RasterDataset
		End If
L0:
	End Function

	Public Shared Function Make3DExtInLocalProc() As IExtensionConfig
		On Error GoTo L0
		'create and add extension to local proc
		Dim pExtMgrAd As IExtensionManagerAdmin
		' Builds a new extension manager in the current process, registers the 3D Analyst
		' environment by ProgID and then looks it up by the name "3D Analyst". Returns Nothing on
		' failure.
		pExtMgrAd = New ExtensionManager
		Dim pID As UID
		pID = New UID
		pID.Value = "esri3DAnalystUI.DDDEnvironment"
		pExtMgrAd.AddExtension(pID, 0)
		Dim pExtMgr As IExtensionManager
		pExtMgr = pExtMgrAd
		Dim pExtCon As IExtensionConfig
		pExtCon = pExtMgr.FindExtension("3D Analyst")
		Return pExtCon
L0:
		Return Nothing
	End Function

	Public Shared Function MakeTinInAppProc(ByVal pOF As IObjectFactory) As ITin
		On Error GoTo L0
		Dim pID As UID
		pID = New UID
		pID.Value = "esriGeoDatabase.Tin"
		' The application's object factory creates the TIN inside the application's process; on
		' failure the result is Nothing.
		MakeTinInAppProc = pOF.Create(pID)
		Exit Function
L0:
	End Function

	Public Shared Function MakeTinLayerInAppProc(ByVal pOF As IObjectFactory) As ITinLayer
		On Error GoTo L0
		Dim pID As UID
		pID = New UID
		pID.Value = "esriCarto.TinLayer"
		' Same as MakeTinInAppProc, but for a TIN layer.
		MakeTinLayerInAppProc = pOF.Create(pID)
		Exit Function
L0:
	End Function

	Public Shared Function GetCurrentSurface(ByVal pApp As IApplication) As ISurface

		On Error GoTo L0
		Dim pID As UID
		pID = New UID
		pID.Value = "esri3DAnalystUI.DDDToolbarEnvironment"
		Dim pOF As IObjectFactory
		pOF = pApp
		Dim pDDDEnv As IDDDToolbarEnvironment
		' The toolbar environment is created through the application's object factory, and its
		' selected layer decides the surface.
		pDDDEnv = pOF.Create(pID)
		If pDDDEnv.CurrentSelectedLayer Is Nothing Then Return Nothing
		If TypeOf pDDDEnv.CurrentSelectedLayer Is ITinLayer Then
			Dim pTinLayer As ITinLayer
			pTinLayer = pDDDEnv.CurrentSelectedLayer
			Return pTinLayer.Dataset
		Else
			'raster layer
			Dim bFound As Boolean
			bFound = False
			Dim pRL As IRasterLayer
			pRL = pDDDEnv.CurrentSelectedLayer
			Dim pLyrExt As ILayerExtensions
			pLyrExt = pRL
			Dim lExt As Integer
			' The first extension that yields 3D properties decides the result and ends the loop.
			' Its base surface is used only if the base option is a surface and a base surface is
			' set.
			For lExt = 0 To pLyrExt.ExtensionCount - 1
				Dim pProps As I3DProperties
				pProps = pLyrExt.Extension(lExt)
				If Not pProps Is Nothing Then
					If pProps.BaseOption = esriBaseOption.esriBaseSurface Then
						If Not pProps.BaseSurface Is Nothing Then
							GetCurrentSurface = pProps.BaseSurface
							bFound = True
						End If
					End If
					Exit For
				End If
			Next

			' Otherwise a raster surface is built from band 0 of the selected raster layer.
			If Not bFound Then
				Dim pBandCol As IRasterBandCollection
				pBandCol = pRL.Raster
				Dim pBand As IRasterBand
				pBand = pBandCol.Item(0)
				Dim pRstSurf As IRasterSurface
				pRstSurf = New RasterSurface
				pRstSurf.RasterBand = pBand
				Return pRstSurf
			End If
		End If
		Exit Function
L0:
	End Function

	Public Shared Sub GetSurfaceZMinZMax(ByVal pGDS As IGeoDataset, _
			ByRef zmin As Double, ByRef zmax As Double)

		On Error GoTo L0
		' A TIN gives its extent's Z range, and a raster gives the minimum and maximum statistics
		' of band 0 of its default raster. On error, zmin and zmax keep whatever values the caller
		' passed in.
		If TypeOf pGDS Is ITin Then
			Dim pTin As ITinAdvanced
			pTin = pGDS
			zmin = pTin.Extent.ZMin
			zmax = pTin.Extent.ZMax
		Else
			Dim pRasterDS As IRasterDataset
			pRasterDS = pGDS
			Dim pRaster As IRaster
			pRaster = pRasterDS.CreateDefaultRaster

			Dim pRasterBandCol As IRasterBandCollection
			pRasterBandCol = pRaster
			Dim pRasterBand As IRasterBand
			pRasterBand = pRasterBandCol.Item(0)
			Dim pRasterStats As IRasterStatistics
			pRasterStats = pRasterBand.Statistics

			zmin = pRasterStats.Minimum
			zmax = pRasterStats.Maximum
		End If
		Exit Sub
L0:
	End Sub

	'this sub sets multiple static message strings - be sure to call GetErrorCode()
	' from all calling subs IMMEDIATELY after an error occurs and to pass to GetMessage
	' this saves the error code and error message so it can be retrieved higher up in the 
	' call chain.
	Public Shared Sub SetError(ByVal code As Integer, ByVal sMsg As String)
		On Error GoTo L0
		' Overwrites any earlier error, so only the latest code and message are kept.
		m_lErrorCode = code
		m_sErrorMsg = sMsg
		Exit Sub
L0:
	End Sub

	'call this sub IMMEDIATELY following the sub that returned an error
	Public Shared Function GetErrorMessage() As String
		On Error GoTo L0
		' The message is not cleared here or by GetErrorCode, so it still holds the last text
		' after the code has been reset to 0.
		Return m_sErrorMsg
L0:
	End Function

	'call this sub IMMEDIATELY following the sub that returned an error
	Public Shared Function GetErrorCode() As Integer
		On Error GoTo L0
		' The code is read and then reset to 0, so after SetError(5, ...) the first call returns 5
		' and a second call returns 0.
		GetErrorCode = m_lErrorCode
		m_lErrorCode = 0
		Exit Function
L0:
	End Function

End Class
