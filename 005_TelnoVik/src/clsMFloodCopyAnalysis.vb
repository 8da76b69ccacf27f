' Provides an ArcMap command that lets the user pick or create a flood analysis, then prepares
' that analysis's map data frame and output files. OnCreate keeps the application hook, and
' OnClick rebuilds the dialog and fills its analysis list through UpdateAnalysisNode before
' showing it modally. While the dialog is open, its UpdatePSetupVars event copies the chosen
' settings into GeoRasNetConfig, which serves as state shared by every later step, and may append
' a new Analysis node to the configuration XML. The handler then creates the output directory,
' adds the terrain layer with AddRASOutputDataToArcMap, and writes spatial reference values into a
' copied RasOutParms.xml with UpdateRasOutParamsXML. That order is required because the grid
' branch reads its spatial reference from the data frame the layer step creates.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.Version

Imports System.Xml

''' <summary>
''' The COM class attributes and ProgId let ArcMap create this command by its fixed GUIDs.
''' </summary>
<ComClass(clsMFloodCopyAnalysis.ClassId, clsMFloodCopyAnalysis.InterfaceId, clsMFloodCopyAnalysis.EventsId), _
 ProgId("TelnoVik.clsMFloodCopyAnalysis")> _
Public NotInheritable Class clsMFloodCopyAnalysis
	Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "b8f84c4e-e1c2-4286-a333-ab57732d57a1"
    Public Const InterfaceId As String = "65196c19-87f5-4c70-9cf4-42f9aea9a80e"
    Public Const EventsId As String = "d8c44f10-dcab-49f5-9765-b6942ef5cb75"
#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    ''' <summary>
    ''' Holds the analysis settings that the dialog handler writes and that the layer and XML steps
    ''' read back.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig

	Private m_pBitmap As Bitmap
	''' <summary>
	''' WithEvents ties m_pFrmCopyAnalysis_UpdatePSetupVars to whichever form instance this field
	''' currently holds, so replacing the form in OnClick hooks the new one.
	''' </summary>
	Private WithEvents m_pFrmCopyAnalysis As frmCopyAnalysis
	Private m_sHelpTopic As String

	Const m_sVelocityField As String = "Velocity"
	Const m_sIceField As String = "IceThick"

#Region "Component Category Registration"

	<ComRegisterFunction(), ComVisible(False)> _
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		'Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)
	End Sub

	<ComUnregisterFunction(), ComVisible(False)> _
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		'Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)
	End Sub

	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The doubled braces in the format string produce literal braces, so a GUID g gives the
		' key HKEY_CLASSES_ROOT\CLSID\{g}.
		Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		' Registers in both the controls-commands and ArcMap-commands categories, so the command
		' can be found in either host's customize list.
		ControlsCommands.Register(sKey)
		GMxCommands.Register(sKey)

	End Sub

	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		ControlsCommands.Unregister(sKey)
		GMxCommands.Unregister(sKey)

	End Sub

#End Region

	''' <summary>
	''' Sets the BaseCommand display properties and takes the third image (index 2) from the
	''' resource form's image list as the button bitmap. OnClick replaces the form created here on
	''' every click.
	''' </summary>
	Sub New()
		MyBase.New()
		m_caption = "Copy Analysis"
		m_category = "GeoRasNet"
		m_message = "Copy Analysis"
		m_toolTip = "Copy Analysis"
		m_name = "Copy Analysis"
		m_helpID = 47
		m_helpFile = GeoRasNetConfig.g_sHelpFileName

		Dim frmRes As New frmResource
		m_pBitmap = frmRes.ImgPictures.Images(2)
		m_pFrmCopyAnalysis = New frmCopyAnalysis

	End Sub

	Public Overrides Sub OnCreate(ByVal hook As Object)
		Try
			' Only an ArcMap application hook is stored; for any other host m_pApp stays Nothing.
			If TypeOf hook Is IMxApplication Then
				m_pApp = hook
				m_pMXDoc = m_pApp.Document
				GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
			End If

		Catch ex As Exception
			' Creation errors are shown as a warning rather than thrown, so the host can keep
			' loading.
			ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
		Finally
		End Try
	End Sub

	Public Overrides Sub OnClick()

		Dim pCursor As IMouseCursor
		Dim blnDocSaved As Boolean
		Try
			' The document and focus map are read again on every click because the user may have
			' switched documents or data frames since the command was created.
			GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
			m_pMXDoc = m_pApp.Document
			m_pMap = m_pMXDoc.FocusMap

			' The command stops unless the document is saved; the prompt text and title are passed
			' to the check.
			blnDocSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
			If Not blnDocSaved Then
				Exit Sub
			Else
				If (Not GeoRasNetConfig.g_bXmlLoaded) Then
					Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
				End If
			End If

			' The help topic comes from the RASPostProcessSetup parameter named by resource string
			' 102. An empty value falls back to the command caption.
			m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", ApConfigWork.pApProgMgr.GetResString(102), "", "")
			m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

			' Each click disposes the previous dialog and builds a new one, so no selection or
			' state carries over between runs.
			If (Not m_pFrmCopyAnalysis Is Nothing) Then m_pFrmCopyAnalysis.Dispose()
			m_pFrmCopyAnalysis = Nothing
			m_pFrmCopyAnalysis = New frmCopyAnalysis

			m_pFrmCopyAnalysis.cmdOK.Enabled = True
			m_pFrmCopyAnalysis.MyApp = m_pApp
			m_pFrmCopyAnalysis.FormHelpFilename = GeoRasNetConfig.g_sHelpFileName
			m_pFrmCopyAnalysis.FormHelpTopic = m_sHelpTopic

			' The combo must be filled before ShowDialog. ShowDialog blocks until the dialog
			' closes, and the UpdatePSetupVars handler runs during that time.
			UpdateAnalysisNode(m_pFrmCopyAnalysis)
			m_pFrmCopyAnalysis.ShowDialog()

			If (Not m_pFrmCopyAnalysis Is Nothing) Then
				m_pFrmCopyAnalysis.Close()
			End If

		Catch ex As Exception
			MsgBox("Error in TelnoVik::clsMFloodLayerSetup" & vbCrLf & Err.Description)
		Finally
			If Not pCursor Is Nothing Then
				pCursor.SetCursor(0)
				pCursor = Nothing
			End If
			' Re-enables the OK button even when an error was caught.
			If (Not m_pFrmCopyAnalysis Is Nothing) Then
				m_pFrmCopyAnalysis.cmdOK.Enabled = True
			End If
		End Try

	End Sub

	Public Overrides ReadOnly Property Enabled() As Boolean
		Get
			' The command is always enabled; the saved-document check happens in OnClick instead.
			Return True
		End Get
	End Property

	''' <summary>
	''' Raised by the dialog with every chosen setting. When bCanceled is True, only the tile name
	''' reaches GeoRasNetConfig and nothing else changes.
	''' </summary>
	Private Sub m_pFrmCopyAnalysis_UpdatePSetupVars(ByVal bCanceled As Boolean, ByVal bNewAnalysis As Boolean, ByVal strAnalysis As String, ByVal strROFile As String, ByVal bTIN As Boolean, ByVal strTIN As String, ByVal strGDB As String, ByVal strDS As String, ByVal strOutDir As String, ByVal iGrid As Integer, ByVal strTileName As String, ByVal bTiled As Boolean) Handles m_pFrmCopyAnalysis.UpdatePSetupVars
		Dim bFreeTerrain As Boolean 'True if user has chosen not to try to apply SA tools terrain processing
		Dim pStatusBar As IStatusBar
		Dim pTrackCancel As ITrackCancel
		Dim pFlowPath As IFeature 'pipes or centerline
		Dim pTerrainTileFC As IFeatureClass

		Dim sTerrainTile As String

		Try

			pTrackCancel = New CancelTracker
			pStatusBar = m_pApp.StatusBar
			pStatusBar.Visible = True
			GeoRasNetConfig.g_sTileLayerFullName = strTileName
			sTerrainTile = strTileName
			If Not bCanceled Then
				' These flags mark the analysis as imported with its profile not yet processed,
				' for code that reads GeoRasNetConfig later.
				GeoRasNetConfig.g_bImported = True
				GeoRasNetConfig.g_bProfileProcessed = False

				GeoRasNetConfig.g_sRASOFileFullName = strROFile
				GeoRasNetConfig.g_bTIN = bTIN
				GeoRasNetConfig.g_sTINFullName = strTIN
				GeoRasNetConfig.g_sGDBShortName = strGDB
				' The analysis name is the geodatabase name without its last four characters, so
				' "Flood.mdb" gives "Flood". A strGDB shorter than four characters makes Left
				' throw, which lands in the catch below.
				GeoRasNetConfig.g_sAnalysisName = Left(strGDB, Len(strGDB) - 4)
				GeoRasNetConfig.g_sOutDirFullName = (FixDirectoryName(strOutDir))
				GeoRasNetConfig.g_cellSize = iGrid
				GeoRasNetConfig.g_bIsTiled = bTiled
				' The tile feature class is opened only for tiled terrain with a name. Otherwise
				' it is cleared, because later steps test it for Nothing to choose the non-tiled
				' path.
				If bTiled And Len(strTileName) > 0 Then
					GeoRasNetConfig.g_pTerrainTileFC = GetFeatureClass(sTerrainTile)
				Else
					GeoRasNetConfig.g_pTerrainTileFC = Nothing
				End If

				If bNewAnalysis Then

					pStatusBar.Message(0) = "Checking node in XML for new analysis..."

					Dim pXMLMgr As ApXmlMgr = ApConfigWork.pApProgMgr.XMLMgr
					Dim pData As dCollection
					' A new Analysis element is built only when the Analyses parameter node
					' exists; without it the handler skips writing the node and still goes on to
					' the layer and XML steps.
					Dim pAnalysesNode As XmlNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "")
					If (Not pAnalysesNode Is Nothing) Then
						pData = New dCollection
						' UpdateAnalysisNode later lists analyses by this Name value, so it is
						' what the user sees in the combo on the next run.
						pData.Add(strAnalysis, "Name") 'child node types => Analysis, Name 
						pStatusBar.Message(0) = "Creating new analysis node in XML document..."
						Dim pNode As XmlNode = pXMLMgr.CreateNode("Analysis", pData, XmlNodeType.Element, Nothing)
						Dim pROExportNode As XmlNode
						Dim pIsTinNode As XmlNode
						Dim pIsTiledNode As XmlNode
						Dim pTerrainTileNode As XmlNode
						Dim pTerrainNode As XmlNode
						Dim pOutDirNode As XmlNode
						Dim pDatabaseNode As XmlNode
						Dim pDatasetNode As XmlNode
						Dim pRasterCellSize As XmlNode

						pStatusBar.Message(0) = "Creating node for RAS output file in XML document..."
						pROExportNode = pXMLMgr.CreateNode("RGExportFile", Nothing, XmlNodeType.Element, Nothing)
						pROExportNode.InnerText = strROFile
						pNode.AppendChild(pROExportNode)

						pStatusBar.Message(0) = "Creating node for terrain model type in XML document..."
						pIsTinNode = pXMLMgr.CreateNode("IsTIN", Nothing, XmlNodeType.Element, Nothing)
						If bTIN Then
							pIsTinNode.InnerText = "TRUE"
						Else
							pIsTinNode.InnerText = "FALSE"
						End If
						pNode.AppendChild(pIsTinNode)

						pStatusBar.Message(0) = "Creating node for tiled terrain in XML document..."
						pIsTiledNode = pXMLMgr.CreateNode("IsTiled", Nothing, XmlNodeType.Element, Nothing)
						If bTiled Then
							pIsTiledNode.InnerText = "TRUE"
						Else
							pIsTiledNode.InnerText = "FALSE"
						End If
						pNode.AppendChild(pIsTiledNode)

						pStatusBar.Message(0) = "Creating node for terrain tile feature class in XML document..."
						pTerrainTileNode = pXMLMgr.CreateNode("TerrainTile", Nothing, XmlNodeType.Element, Nothing)
						If bTiled Then
							pTerrainTileNode.InnerText = strTileName
						Else
							pTerrainTileNode.InnerText = ""
						End If
						pNode.AppendChild(pTerrainTileNode)

						pStatusBar.Message(0) = "Creating node for monolith terrain in XML document..."
						pTerrainNode = pXMLMgr.CreateNode("TerrainTIN", Nothing, XmlNodeType.Element, Nothing)
						pTerrainNode.InnerText = strTIN
						pNode.AppendChild(pTerrainNode)

						pStatusBar.Message(0) = "Creating node for output directory in XML document..."
						pOutDirNode = pXMLMgr.CreateNode("DesDirectory", Nothing, XmlNodeType.Element, Nothing)
						pOutDirNode.InnerText = strOutDir
						pNode.AppendChild(pOutDirNode)

						pStatusBar.Message(0) = "Creating node for geodatabase in XML document..."
						pDatabaseNode = pXMLMgr.CreateNode("MDBFileName", Nothing, XmlNodeType.Element, Nothing)
						pDatabaseNode.InnerText = strGDB
						pNode.AppendChild(pDatabaseNode)

						pStatusBar.Message(0) = "Creating node for dataset in XML document..."
						pDatasetNode = pXMLMgr.CreateNode("DatasetName", Nothing, XmlNodeType.Element, Nothing)
						' The dataset name is fixed as RasResults, the same value
						' UpdateRasOutParamsXML writes into the FeatureDataset Name attribute.
						pDatasetNode.InnerText = "RasResults"
						pNode.AppendChild(pDatasetNode)

						pStatusBar.Message(0) = "Creating node for raster cell size in XML document..."
						pRasterCellSize = pXMLMgr.CreateNode("RasterCellSize", Nothing, XmlNodeType.Element, Nothing)
						' The integer cell size is converted implicitly to text, so 10 becomes
						' "10".
						pRasterCellSize.InnerText = iGrid
						pNode.AppendChild(pRasterCellSize)

						pAnalysesNode.AppendChild(pNode)
					End If
				Else
					'Zoom to existing analysis dataframe in ArcMap
					Dim pMxDoc As IMxDocument
					Dim pResultsMap As IMap

					pMxDoc = CType(m_pApp.Document, IMxDocument)
					pResultsMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, GeoRasNetConfig.g_sAnalysisName)
					' For an existing analysis, the data frame named after it is made active if
					' one is found.
					If Not pResultsMap Is Nothing Then pMxDoc.ActiveView = pResultsMap
					pResultsMap = Nothing
					pMxDoc = Nothing


				End If

				pStatusBar.Message(0) = "Checking for output directory..."
				' DirectoryInfo.Create also creates any missing parent folders of the output path.
				Dim pDirInfo As New System.IO.DirectoryInfo(GeoRasNetConfig.g_sOutDirFullName)
				If pDirInfo.Exists = False Then pDirInfo.Create()
				pDirInfo = Nothing
				' Only a non-tiled grid (neither tiled nor TIN) replaces the dialog's cell size. A
				' non-blank path is measured by GetGridCellSize, and a blank path gives 20. Tiled
				' and TIN input keep iGrid.
				If Not GeoRasNetConfig.g_bIsTiled Then
					If Not GeoRasNetConfig.g_bTIN Then
						If Not Len(Trim(GeoRasNetConfig.g_sTINFullName)) <= 0 Then
							GeoRasNetConfig.g_cellSize = GetGridCellSize(GeoRasNetConfig.g_sTINFullName)
						Else
							GeoRasNetConfig.g_cellSize = 20
						End If
					End If
				End If

				pStatusBar.Message(0) = "Adding layers to map..."
				' Layers are added before the XML update, because the grid case of
				' UpdateRasOutParamsXML takes its spatial reference from the data frame created
				' here.
				AddRASOutputDataToArcMap()

				pStatusBar.Message(0) = "Updating dataset properties in RASOUTParms.xml file..."
				UpdateRasOutParamsXML()

				pStatusBar.Message(0) = "Completing layer setup..."

			End If

		Catch ex As Exception
			' Both helpers below report their own errors through On Error, so this single message
			' mainly covers the setup and XML-node steps above.
			MessageBox.Show("Failed to update GeoRAS configuration XML!", "TelnoVik")
		Finally
			If (Not pStatusBar Is Nothing) Then
				pStatusBar.Visible = False
				pStatusBar = Nothing
				pTrackCancel = Nothing
			End If
		End Try
	End Sub

	Private Sub UpdateRasOutParamsXML()
		'NOTE: The instance of the output parameters XML file found in the configuration directory will be copied to the RAS output directory
		'			This minimizes changes in enterprise workflows to the existing application directory
		On Error GoTo errorhandler
		' Without a terrain path or tile feature class there is no spatial reference to read, so
		' the file is left alone.
		If (Trim(GeoRasNetConfig.g_sTINFullName) = "") And (GeoRasNetConfig.g_pTerrainTileFC Is Nothing) Then Exit Sub

		Dim sFileName As String
		Dim pDomXMLdoc As XmlDocument = New XmlDocument
		Dim pxmlElement As XmlElement
		Dim pxmlAttribute As XmlAttribute
		Dim sOrigXML As String
		Dim sOutParmsXML As String
		sOrigXML = ""
		sOutParmsXML = ""

		If (Trim(GeoRasNetConfig.g_sTINFullName) = "") And (GeoRasNetConfig.g_pTerrainTileFC Is Nothing) Then
			'If using a grid, assume that output parameters file for TIN should be used

		Else
			'Copy defaults to output directory for the analysis
			sFileName = FixDirectoryName(ApConfig.AppPath) & "RasOutParms.xml"
			' The template RasOutParms.xml comes from the application directory. If it is missing,
			' the user is told and no copy is made.
			If System.IO.File.Exists(sFileName) = False Then
				MsgBox("Required XML file does not exist at following location:" & vbLf & sFileName)
				Exit Sub
			Else
				sOrigXML = sFileName
			End If
			sOutParmsXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName)
			sOutParmsXML = sOutParmsXML & "RasOutParms.xml"
			' With overwrite set to True, every run replaces any earlier copy in the output
			' directory with the unchanged template. All edits below go to the copy, whose path is
			' kept in g_sRASOutParamsXML.
			System.IO.File.Copy(sOrigXML, sOutParmsXML, True)
			sFileName = sOutParmsXML
			GeoRasNetConfig.g_sRASOutParamsXML = sOutParmsXML
		End If
		'update values for dataset name

		Dim pDirInfo As New System.IO.FileInfo(sFileName)
		If pDirInfo.Exists = False Then
			MsgBox("Required XML file does not exist at following location:" & vbLf & sFileName)
			Exit Sub
		End If
		pDomXMLdoc.Load(sFileName)

		Dim pRoot As System.Xml.XmlNode
		Dim RootNode As System.Xml.XmlNode
		pRoot = pDomXMLdoc.DocumentElement

		Dim pNode As System.Xml.XmlNode
		If Not pRoot Is Nothing Then
			' The // path takes the first RASToGDBSettings/FeatureDataset anywhere in the
			' document. A missing node or Name attribute raises an error that goes to
			' errorhandler.
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset")
		Else
			MsgBox("RootNode not found in XML document at the following location:" & vbLf & sFileName)
			Exit Sub
		End If

		pxmlElement = pNode

		pxmlAttribute = pxmlElement.GetAttributeNode("Name")
		pxmlAttribute.Value = "RasResults"

		'update values for Output Parameters file for all nodes under "SpatialReference" node
		'Fetch values from the coordinate system of the model

		'Fetch the spatial reference of the terrain model
		Dim pSpatialReference As ISpatialReference
		Dim pGeoDs As IGeoDataset
		Dim pTin As ITinAdvanced		'A TIN object is used instead of ITin to fetch the coordinate system and spatial reference
		' Chooses the spatial reference source: the tile feature class for tiled terrain, a TIN
		' opened from its path for TIN terrain, and otherwise the analysis data frame, which takes
		' the grid's reference.
		If GeoRasNetConfig.g_bIsTiled Then
			pGeoDs = DirectCast(GeoRasNetConfig.g_pTerrainTileFC, IGeoDataset)
			If Not pGeoDs Is Nothing Then
				pSpatialReference = pGeoDs.SpatialReference
			Else
				MsgBox("Terrain tile feature class not found")
				Exit Sub
			End If
		Else
			If GeoRasNetConfig.g_bTIN Then
				pTin = New TinClass
				pTin.Init(GeoRasNetConfig.g_sTINFullName)
				pGeoDs = pTin
				pSpatialReference = pGeoDs.SpatialReference
			Else
				pSpatialReference = GetGridSpatialReferenceThroughMap(GeoRasNetConfig.g_sTINFullName)
			End If
		End If

		Dim dXOrigin As Double
		Dim dYOrigin As Double
		Dim dXYScale As Double
		' Returns the x and y false origin and the xy units (scale) through its ByRef arguments.
		pSpatialReference.GetFalseOriginAndUnits(dXOrigin, dYOrigin, dXYScale)


		pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/XOrigin")
		' Doubles are turned into text by implicit conversion, which uses the current culture's
		' number format.
		pNode.InnerText = dXOrigin
		pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/YOrigin")
		pNode.InnerText = dYOrigin
		pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/XYScale")
		pNode.InnerText = dXYScale

		' M values are written only when the spatial reference has M precision; otherwise both
		' nodes are blanked rather than left with template text. The Z block below follows the
		' same rule.
		If pSpatialReference.HasMPrecision = True Then
			Dim dMOrigin As Double
			Dim dMScale As Double
			pSpatialReference.GetMFalseOriginAndUnits(dMOrigin, dMScale)
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/MOrigin")
			pNode.InnerText = dMOrigin
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/MScale")
			pNode.InnerText = dMScale
		Else
			'Blank value
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/MOrigin")
			pNode.InnerText = ""
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/MScale")
			pNode.InnerText = ""

		End If

		If pSpatialReference.HasZPrecision = True Then
			Dim dZOrigin As Double
			Dim dZScale As Double
			pSpatialReference.GetZFalseOriginAndUnits(dZOrigin, dZScale)
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/ZOrigin")
			pNode.InnerText = dZOrigin
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/ZScale")
			pNode.InnerText = dZScale
		Else
			'Blank value
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/ZOrigin")
			pNode.InnerText = ""
			pNode = pRoot.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/ZScale")
			pNode.InnerText = ""
		End If

		' Saves back to the path loaded, which is the copy in the output directory.
		pDomXMLdoc.Save(sFileName)

		' Jumps past the error message; after an error, the handler falls through into the same
		' cleanup.
		GoTo CleanUp

errorhandler:

		MsgBox(Err.Description & vbLf & Err.Number & vbLf & Err.Source)

CleanUp:
		pSpatialReference = Nothing
		pGeoDs = Nothing
		pTin = Nothing
		pxmlAttribute = Nothing
		pxmlElement = Nothing
		pNode = Nothing
		pRoot = Nothing
		RootNode = Nothing
		pDomXMLdoc = Nothing

		Exit Sub

	End Sub

    ''' <summary>
    ''' Returns the spatial reference of the data frame named after the current analysis. If that
    ''' frame is not found, the property access raises an error in the calling method's handler.
    ''' </summary>
    Private Function GetGridSpatialReferenceThroughMap(ByVal sGridName As String) As ISpatialReference
        'The raster layer must already have been added to the map.
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pOutputMap As ESRI.ArcGIS.Carto.IMap
        pMxDoc = CType(m_pApp.Document, IMxDocument)
        'get anal name for the gdb name
        pMxDoc = CType(m_pApp.Document, IMxDocument)
        pOutputMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, GeoRasNetConfig.g_sAnalysisName)
        GetGridSpatialReferenceThroughMap = pOutputMap.SpatialReference

        pOutputMap = Nothing
        pMxDoc = Nothing
        Exit Function
    End Function

	Private Sub AddRASOutputDataToArcMap()
		'Adds various raster layers and feature classes to ArcMap
		On Error GoTo errorhandler

		Dim myProgMgr As New ApUtilsGen
		Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
		Dim pResultsMap As ESRI.ArcGIS.Carto.IMap
		pMxDoc = CType(m_pApp.Document, IMxDocument)

		' Finds the analysis data frame by name, creates it when absent, and makes it the active
		' view. This runs even when no terrain is set, so the frame always exists afterwards.
		pResultsMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, GeoRasNetConfig.g_sAnalysisName)
		If (pResultsMap Is Nothing) Then
			'Add new dataframe
			myProgMgr.AddNewMap(pMxDoc, GeoRasNetConfig.g_sAnalysisName)
			pResultsMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, GeoRasNetConfig.g_sAnalysisName)
		End If
		If Not pResultsMap Is Nothing Then pMxDoc.ActiveView = pResultsMap

		If (Trim(GeoRasNetConfig.g_sTINFullName) = "") And (GeoRasNetConfig.g_pTerrainTileFC Is Nothing) Then Exit Sub

		'Add user-specified topobathy layer, either from tile or multigrid feature class, or else .tif grid or .tin
		If GeoRasNetConfig.g_bIsTiled Then
			Dim pFeatureLayer As IFeatureLayer
			'Create layer from feature class
			pFeatureLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pResultsMap, GeoRasNetConfig.g_pTerrainTileFC.AliasName, "")
			If pFeatureLayer Is Nothing Then 'project import
				pFeatureLayer = New FeatureLayerClass
				pFeatureLayer.FeatureClass = GeoRasNetConfig.g_pTerrainTileFC
				pFeatureLayer.Name = GeoRasNetConfig.g_pTerrainTileFC.AliasName
				If pFeatureLayer IsNot Nothing Then
					If pResultsMap IsNot Nothing Then
						pResultsMap.AddLayer(pFeatureLayer)
					End If
				End If
			End If
			If pFeatureLayer IsNot Nothing Then
				ApplySymbology2TerrainTile(pFeatureLayer, m_pMap, m_pMXDoc)
			End If
		Else
			If GeoRasNetConfig.g_bTIN Then
				' The TIN and grid helpers look up or create the named frame themselves, and each
				' adds a hidden layer.
				AddTinToArcMap(GeoRasNetConfig.g_sTINFullName, GeoRasNetConfig.g_sAnalysisName, m_pApp)
			Else
				AddGridToArcMap(GeoRasNetConfig.g_sTINFullName, GeoRasNetConfig.g_sAnalysisName, m_pApp)
			End If
		End If

		Exit Sub

errorhandler:
		MsgBox(Err.Description & vbLf & Err.Number & vbLf & Err.Source)
	End Sub

	Private Sub AddTinToArcMap(ByVal sTINFullName As String, ByVal sMapName As String, ByVal pApp As IApplication)
		Err.Clear()
		On Error GoTo errorhandler

		Dim myProgMgr As New ApUtilsGen
		Dim pMxDoc As IMxDocument
		Dim pMap As IMap

		pMxDoc = CType(pApp.Document, IMxDocument)
		' When no frame has this name, one is created and the document's focus map is then used as
		' the target.
		pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, sMapName)
		If pMap Is Nothing Then
			myProgMgr.AddNewMap(pMxDoc, sMapName)
			pMap = pMxDoc.FocusMap
		End If

		'then add the TIN to the active data frame
		Dim pTIN As ITinAdvanced
		pTIN = New TinClass
		pTIN.Init(sTINFullName)
		Dim pTinWksp As IWorkspace
		Dim pTinW As ITinWorkspace
		Dim pTinEd As ITinEdit
		pTinEd = pTIN
		Dim pTinLyr As ITinLayer
		pTinLyr = New TinLayerClass
		pTinLyr.Dataset = pTinEd
		Dim pLayer As ILayer
		pLayer = pTinLyr
		Dim pDsName As IDataset
		pDsName = pTinEd
		' The layer takes the TIN dataset's name and starts hidden. It is added only if no layer
		' with that name exists, so repeated runs add no duplicates.
		pLayer.Name = pDsName.Name
		pLayer.Visible = False

		Dim pExistingLyr As ILayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(pMap, pDsName.Name, False)
		If pExistingLyr Is Nothing Then
			pMap.AddLayer(pLayer)
			tinUtil.ExpandLayer(pLayer, False)
		End If

		Dim pContentsView As IContentsView
		pContentsView = pMxDoc.CurrentContentsView
		' Refreshes the current table of contents so the new layer shows up.
		pContentsView.Refresh(pMap)

		pDsName = Nothing
		pExistingLyr = Nothing
		pLayer = Nothing
		pTinEd = Nothing
		pTIN = Nothing
		pTinLyr = Nothing

		pMap = Nothing
		pMxDoc = Nothing

		Exit Sub

errorhandler:
		MsgBox("error in AddTinToArcMap..." & vbNewLine & Err.Description)
	End Sub

	Sub AddGridToArcMap(ByVal sGridName As String, ByVal sMapName As String, ByVal pApp As IApplication)
		Err.Clear()
		On Error GoTo errorhandler
		'adds the Grid to ArcMap

		Dim myProgMgr As New ApUtilsGen
		Dim pMxDoc As IMxDocument
		Dim pMap As IMap

		pMxDoc = CType(pApp.Document, IMxDocument)
		pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, sMapName)
		If pMap Is Nothing Then
			myProgMgr.AddNewMap(pMxDoc, sMapName)
			pMap = pMxDoc.FocusMap
		End If
		Dim pRasterLayer As IRasterLayer
		pRasterLayer = New RasterLayerClass
		' The raster layer is built from the file path and takes its name from the raster. That
		' name drives the same duplicate check as the TIN case.
		pRasterLayer.CreateFromFilePath(sGridName)
		Dim pLayer As ILayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(pMap, pRasterLayer.Name, False)
		If pLayer Is Nothing Then
			pRasterLayer.Visible = False
			pMap.AddLayer(pRasterLayer)
			tinUtil.ExpandLayer(pRasterLayer, False)
		End If

		pRasterLayer = Nothing
		pLayer = Nothing

		pMap = Nothing
		pMxDoc = Nothing

		Exit Sub

errorhandler:
		MsgBox("error in AddGridToArcMap..." & vbNewLine & Err.Description)
	End Sub

	''' <summary>
	''' Splits a path from its end. "C:\Data\T.mdb\Tiles\Index" gives the class "Index", the dataset
	''' "Tiles", the database "T.mdb" and the folder "C:\Data". "C:\Data\T.mdb\Index" gives the
	''' database "T.mdb" directly because that segment contains "mdb", matched anywhere and without
	''' case.
	''' </summary>
	Private Function GetFeatureClass(ByVal sFullname As String) As IFeatureClass
		Dim sGDBName As String
		Dim sGDBPath As String

		On Error GoTo errorhandler
		Dim sFolderStr As String
		Dim sRootName As String
		Dim sDatasetName As String
		Dim iLen As Integer
		Dim iIndex As Integer
		Dim iFile As Integer

		iIndex = InStrRev(sFullname, "\", , vbTextCompare)
		sFolderStr = Microsoft.VisualBasic.Right(sFullname, Len(sFullname) - iIndex)
		sRootName = sFolderStr
		sFullname = Microsoft.VisualBasic.Left(sFullname, iIndex - 1)
		iIndex = InStrRev(sFullname, "\", , vbTextCompare)
		sFolderStr = Microsoft.VisualBasic.Right(sFullname, Len(sFullname) - iIndex)
		iFile = InStr(1, sFolderStr, "mdb", CompareMethod.Text)
		If iFile = 0 Then
			'Folder is part of directory path (not an mdb)
			sDatasetName = sFolderStr
			sFullname = Microsoft.VisualBasic.Left(sFullname, iIndex - 1)
			iIndex = InStrRev(sFullname, "\", , vbTextCompare)
			sFolderStr = Microsoft.VisualBasic.Right(sFullname, Len(sFullname) - iIndex)
			sGDBName = sFolderStr
			sFullname = Microsoft.VisualBasic.Left(sFullname, iIndex - 1)
			sGDBPath = sFullname
		ElseIf iFile > 0 Then
			'File is mdb (no dataset specified)
			sDatasetName = ""
			sFolderStr = Microsoft.VisualBasic.Right(sFullname, Len(sFullname) - iIndex)
			sGDBName = sFolderStr
			sFullname = Microsoft.VisualBasic.Left(sFullname, iIndex - 1)
			sGDBPath = sFullname
		End If

		Dim sMDB As String
		' Only the database path and class name are used to open the class. The parsed dataset
		' name is not part of the lookup.
		sMDB = FixDirectoryName(sGDBPath) & sGDBName
		'open workspace

		Dim pPropertySet As IPropertySet
		pPropertySet = New PropertySet
		pPropertySet.SetProperty("DATABASE", sMDB)

		Dim pWorkspaceFact As IWorkspaceFactory
		Dim pWorkspace As IWorkspace
		Dim pFWorkspace As IFeatureWorkspace
		' The personal geodatabase is opened through the Access workspace factory with its
		' DATABASE property. The class is returned only when the path tests as a workspace.
		pWorkspaceFact = New AccessWorkspaceFactoryClass
		pWorkspace = pWorkspaceFact.Open(pPropertySet, 0)
		pFWorkspace = pWorkspace

		'open feature class
		If pWorkspaceFact.IsWorkspace(sMDB) Then
			Return pFWorkspace.OpenFeatureClass(sRootName)
		Else
			Return Nothing
		End If

errorhandler:
		' After an error the function returns Nothing, its default value.
		MsgBox("error in GetFeatureClass..." & vbNewLine & Err.Description)
		GoTo Cleanup

Cleanup:
		Exit Function
	End Function

	''' <summary>
	''' Fills the dialog's combo with the Name attribute of each child of the Analyses node. Any
	''' error, such as a missing Analyses node or a child without Name, exits quietly and leaves the
	''' items already added.
	''' </summary>
	Private Sub UpdateAnalysisNode(ByVal pForm As frmCopyAnalysis)
		On Error GoTo errorhandler
		Dim pAnalysesNode As XmlNode
		Dim pAnalysisNode As XmlNode
		Dim iCount As Integer
		pAnalysesNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "")
		pForm.comboAnalysis.Items.Clear()
		pForm.comboAnalysis.Enabled = True
		iCount = 0
		For Each pAnalysisNode In pAnalysesNode.ChildNodes()
			iCount = iCount + 1
			pForm.comboAnalysis.Items.Add(pAnalysisNode.Attributes.GetNamedItem("Name").Value)
		Next

errorhandler:
		Exit Sub

	End Sub
End Class
