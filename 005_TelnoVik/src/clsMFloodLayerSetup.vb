' Runs an ArcMap command that sets up the layers for a flood analysis, driven by the configuration
' XML and a post-setup dialog. OnClick checks that the document is saved and fills the dialog's
' analysis list from the configured Analyses node. The dialog's UpdatePSetupVars event goes to a
' handler that copies the user's choices into global g_ variables, can record a new Analysis node,
' creates the output directory, adds terrain layers to the analysis map, and writes a
' RasOutParms.xml copy holding the terrain's spatial reference. After the dialog closes with OK,
' OnClick reads those same globals to choose the analysis map and apply renderers and symbology.
' The handler must run before AddRASOutputDataToArcMap and UpdateRasOutParamsXML, and those two
' must run in that order.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.APWR.GISXDE.Utils
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml
Imports TelnoVik.GeoRasNetConfig

''' <summary>
''' The three GUID constants below give the COM class, interface and event identities, so ArcMap can
''' create this command through COM.
''' </summary>
<ComClass(clsMFloodLayerSetup.ClassId, clsMFloodLayerSetup.InterfaceId, clsMFloodLayerSetup.EventsId)>
Public Class clsMFloodLayerSetup
    Inherits BaseCommand

#Region "COM GUID"
    'These  GUIDs provide the initial structure for a COM object.
    Public Const ClassId As String = "C3116AF1-F68C-428D-A62B-16F6E0C7A356"
    Public Const InterfaceId As String = "A4C7940D-3F33-41A1-BC1D-4CF6275CD06F"
    Public Const EventsId As String = "21971774-9721-4DFD-8677-E199053C85B0"
#End Region

#Region "COM Registration Function"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; the ADF MxCommands helper adds the class to
    ''' the ArcMap commands category, which makes it available to ArcMap's customize dialog.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub Reg(ByVal regKey As String)
        Mxcommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses Reg by taking the class out of the ArcMap commands category when the assembly is
    ''' unregistered.
    ''' </summary>
    <ComUnregisterFunction()>
    Public Shared Sub Unreg(ByVal regKey As String)
        Mxcommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Data"
    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application; every later method
    ''' reaches the document through it.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    ''' <summary>
    ''' Holds whatever OnClick last assigned: the focus map first, then the analysis map if one
    ''' exists. AddRASOutputDataToArcMap passes it to the terrain tile symbology.
    ''' </summary>
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pBitmap As Bitmap

#End Region

#Region "Class Interface Implementation"
    ''' <summary>
    ''' Fills the BaseCommand display fields that ArcMap reads. An exception is shown in a message
    ''' box instead of escaping, so COM creation of the command still succeeds.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        Try
            m_caption = "Layer Setup"
            m_category = "GeoRasNet"
            m_message = "Layer Setup"
            m_toolTip = "Layer Setup" ' localizable text 
            m_name = "Layer Setup" 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
            m_helpID = 47
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
            Dim frmMyResource As New frmResource
            Me.m_pBitmap = frmMyResource.ImgPictures.Images(2)
            ' A first dialog instance is made here; OnClick disposes it and builds a new one on
            ' each click.
            m_pFrmPostSetup = New frmPostSetup
            Exit Sub
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap passes its application object as the hook. Any other host type leaves m_pApp and
    ''' m_pMXDoc unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook

                m_pMXDoc = CType(m_pApp.Document, IMxDocument)

                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Field names in the RAS result layers, passed to ApplySymbology2RASResultLayers to symbolize
    ''' velocity and ice thickness.
    ''' </summary>
    Private Const m_sVelocityField As String = "Velocity"
    Private Const m_sIceField As String = "IceThick"
    Private m_sHelpTopic As String


    ''' <summary>
    ''' Flow: reload config, require a saved document, show the setup dialog, then restyle the
    ''' analysis map's layers. The dialog's event handler does the setup work, and the styling here
    ''' depends on the globals it sets.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim cursor As IMouseCursor
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            'Make sure MxDocument exists
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' The helper is given the prompt text and the tooltip for its message; when it reports
            ' the document unsaved, nothing further runs.
            Dim bIsDocSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                            "Please save the ArcMap document before continuing.", m_toolTip, False)
            If Not bIsDocSaved Then
                Exit Sub
            End If

            ' Loads the config again if the global flag still reports the XML as not loaded after
            ' the load above.
            If Not g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If


            ' Reads the help topic from the RASPostProcessSetup function parameters; the next line
            ' falls back to the caption when the value is empty.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", _
                                                    ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.HelpTopic), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' Assigning a new form to the WithEvents field detaches the handler from the old form
            ' and attaches it to the new one, so each click gets a fresh dialog that is still
            ' wired to UpdatePSetupVars.
            If m_pFrmPostSetup IsNot Nothing Then m_pFrmPostSetup.Dispose()
            m_pFrmPostSetup = Nothing
            m_pFrmPostSetup = New frmPostSetup
            m_pFrmPostSetup.cmdOK.Enabled = True
            m_pFrmPostSetup.MyApp = m_pApp
            m_pFrmPostSetup.FormHelpFilename = GeoRasNetConfig.g_sHelpFileName
            m_pFrmPostSetup.FormHelpTopic = m_sHelpTopic
            ' Puts the names of the analyses already configured into the dialog's combo box before
            ' it is shown.
            UpdateAnalysisNode(m_pFrmPostSetup)
            m_pFrmPostSetup.ShowDialog()
            ' Exit Try skips straight to Finally. The cursor variable is still Nothing at that
            ' point, so Finally leaves the cursor alone.
            If Not m_pFrmPostSetup.UserOK Then

                Exit Try
            End If

            cursor = New MouseCursor()
            ' Finally resets this cursor with SetCursor(0), whatever path ends the work.
            cursor.SetCursor(2)

            Dim iCurrentDEM As Integer = 5
            ' Uses the map named after g_sAnalysisName, which the event handler set, when such a
            ' map exists; otherwise it keeps the focus map.
            m_pMap = m_pMXDoc.FocusMap
            Dim pAnalysisMap As IMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(m_pMXDoc, g_sAnalysisName)
            If pAnalysisMap IsNot Nothing Then m_pMap = pAnalysisMap
            ' Tiled terrain goes through the raster catalog variant of the stretch renderer; other
            ' terrain uses the plain stretch renderer.
            If Not g_bIsTiled Then
                MiscUtil.ApplyStretchRenderer(m_pMap, m_pMXDoc)
            Else
                MiscUtil.ApplyStretchRenderer2FloodRasterCatalog(m_pMap, m_pMXDoc)
            End If
            ' Five classes are used for the result layer symbology, together with the global
            ' marker sizes for velocity and ice.
            Dim iClassNum As Integer = 5
            MiscUtil.ApplySymbology2RASResultLayers(iClassNum, m_sVelocityField, m_sIceField, g_iVelMarkerSize, g_iIceMarkerSize, m_pMap, m_pMXDoc)

        Catch ex As Exception
            MsgBox("Error in clsMFloodLayerSetup" & vbNewLine _
                & ex.ToString(), MsgBoxStyle.OkOnly, Nothing)
        Finally
            ' Re-enables the dialog's OK button whether the work succeeded, failed or was
            ' cancelled.
            If m_pFrmPostSetup IsNot Nothing Then m_pFrmPostSetup.cmdOK.Enabled = True
            If cursor IsNot Nothing Then
                cursor.SetCursor(0)
                cursor = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' The command is never greyed out; the document and configuration checks happen inside OnClick
    ''' instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents so the Handles clause below follows whichever form instance is assigned
    ''' here.
    ''' </summary>
    Private WithEvents m_pFrmPostSetup As frmPostSetup
    ''' <summary>
    ''' Handles the dialog's result. Only the cell size and the tile name are stored when bCanceled
    ''' is True; otherwise it updates the globals, the XML configuration, the output directory, the
    ''' map layers and RasOutParms.xml, in that order.
    ''' </summary>
    Private Sub m_pFrmPostSetup_UpdatePSetupVars(ByVal bCanceled As Boolean, ByVal bNewAnalysis As Boolean,
                                                  ByVal strAnalysis As String, ByVal strROFile As String, ByVal bTIN As Boolean, _
                                                  ByVal strTIN As String, ByVal strGDB As String, ByVal strDS As String, _
                                                  ByVal strOutDir As String, ByVal dCellsize As Double, _
                                                  ByVal strTileName As String, ByVal bTiled As Boolean) Handles m_pFrmPostSetup.UpdatePSetupVars

        Dim cancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim pStatusBar As IStatusBar
        Try
            cancel = New ESRI.ArcGIS.Display.CancelTracker
            pStatusBar = m_pApp.StatusBar
            pStatusBar.Visible = True

            ' post setup
            Dim dTempCellSize As Double = CType(m_pFrmPostSetup.txtCellSize.Text, Double)
            ' The cell size passed by the event is replaced by the dialog's text box value. For
            ' example, "12.5" gives 12.5. Text that is not numeric makes CType throw, and the
            ' Catch reports it before any global is changed.
            dCellsize = dTempCellSize

            'Save in global
            g_sTileLayerFullName = strTileName
            Dim sFullFCName As String = strTileName



            ' Everything below applies the user's choices; a cancelled dialog changes nothing
            ' more.
            If Not bCanceled Then
                ' Both flags are cleared whenever a setup is applied, new or existing analysis.
                g_bImported = False
                g_bProfileProcessed = False
                g_sRASOFileFullName = strROFile

                g_bTIN = bTIN
                g_sTINFullName = strTIN

                g_sGDBShortName = strGDB
                ' Keeps all but the last four characters of the geodatabase name, so "Flood1.gdb"
                ' becomes analysis "Flood1". This name selects the map everywhere else in the
                ' class.
                g_sAnalysisName = MiscUtil.Left(strGDB, Len(strGDB) - 4)
                g_sOutDirFullName = MiscUtil.FixDirectoryName(strOutDir)

                g_cellSize = dCellsize
                g_bIsTiled = bTiled


                ' The tile feature class is resolved only for tiled terrain with a name given.
                ' Leaving it Nothing, together with an empty TIN name, is the "no terrain" case
                ' that later methods test for.
                If bTiled And Len(strTileName) > 0 Then
                    g_pTerrainTileFC = GetFeatureClass(sFullFCName)
                Else
                    g_pTerrainTileFC = Nothing
                End If

                ' For a new analysis, builds an Analysis element with a Name attribute and nine
                ' child elements, in a fixed order, under the configured Analyses node.
                If bNewAnalysis Then
                    pStatusBar.Message(0) = "Checking node in XML for new analysis..."
                    Dim pxmlMgr As ApXmlMgr
                    pxmlMgr = ApConfigWork.pApProgMgr.XMLMgr
                    Dim pcolChildNodeAttribs As dCollection
                    Dim xmlAnalysesNode As XmlNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "")

                    ' When the Analyses node is missing, no analysis entry is written and no error
                    ' is raised.
                    If Not xmlAnalysesNode Is Nothing Then

                        Dim xmlCurrAnalysisNode As XmlNode
                        pcolChildNodeAttribs = New dCollection
                        ' The attribute collection carries the analysis name under the key "Name";
                        ' UpdateAnalysisNode later reads that attribute to fill the combo box.
                        pcolChildNodeAttribs.Add(strAnalysis, "Name")

                        pStatusBar.Message(0) = "Creating new analysis node in XML document..."
                        xmlCurrAnalysisNode = pxmlMgr.CreateNode("Analysis", pcolChildNodeAttribs, XmlNodeType.Element, Nothing)
                        Dim xmlCurrNode As XmlNode
                        pStatusBar.Message(0) = "Creating node for RAS output file in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("RGExportFile", Nothing, XmlNodeType.Element, Nothing)
                        xmlCurrNode.InnerText = strROFile
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        pStatusBar.Message(0) = "Creating node for terrain model type in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("IsTIN", Nothing, XmlNodeType.Element, Nothing)
                        ' Boolean settings are stored as the literal text TRUE or FALSE.
                        If bTIN = True Then
                            xmlCurrNode.InnerText = "TRUE"
                        Else
                            xmlCurrNode.InnerText = "FALSE"
                        End If
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        pStatusBar.Message(0) = "Creating node for tiled terrain in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("IsTiled", Nothing, XmlNodeType.Element, Nothing)
                        If bTiled = True Then
                            xmlCurrNode.InnerText = "TRUE"
                        Else
                            xmlCurrNode.InnerText = "FALSE"
                        End If
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        pStatusBar.Message(0) = "Creating node for terrain tile feature class in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("TerrainTile", Nothing, XmlNodeType.Element, Nothing)
                        ' Non-tiled analyses get an empty TerrainTile element rather than none, so
                        ' every Analysis node has the same children.
                        If bTiled = True Then
                            xmlCurrNode.InnerText = strTileName
                        Else
                            xmlCurrNode.InnerText = ""
                        End If
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        pStatusBar.Message(0) = "Creating node for monolith terrain in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("TerrainTIN", Nothing, XmlNodeType.Element, Nothing)
                        xmlCurrNode.InnerText = strTIN
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        pStatusBar.Message(0) = "Creating node for output directory in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("DesDirectory", Nothing, XmlNodeType.Element, Nothing)
                        xmlCurrNode.InnerText = strOutDir
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        pStatusBar.Message(0) = "Creating node for geodatabase in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("MDBFileName", Nothing, XmlNodeType.Element, Nothing)
                        xmlCurrNode.InnerText = strGDB
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        pStatusBar.Message(0) = "Creating node for dataset in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("DatasetName", Nothing, XmlNodeType.Element, Nothing)
                        ' The dataset name is fixed, and UpdateRasOutParamsXML writes the same
                        ' "RasResults" into the FeatureDataset Name attribute.
                        xmlCurrNode.InnerText = "RasResults"
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        pStatusBar.Message(0) = "Creating node for raster cell size in XML document..."
                        xmlCurrNode = pxmlMgr.CreateNode("RasterCellSize", Nothing, XmlNodeType.Element, Nothing)
                        ' CStr formats with the current culture, so 12.5 is stored as "12,5" where
                        ' the decimal separator is a comma.
                        xmlCurrNode.InnerText = CStr(dCellsize)
                        xmlCurrAnalysisNode.AppendChild(xmlCurrNode)

                        ' The finished element is attached only after all its children are built.
                        xmlAnalysesNode.AppendChild(xmlCurrAnalysisNode)
                    End If
                Else
                    ' For an existing analysis, its map is made the active view if it can be found
                    ' by name.
                    Dim pMxDoc As IMxDocument = CType(m_pApp.Document, IMxDocument)
                    Dim pMap1 As IMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, g_sAnalysisName)
                    If Not pMap1 Is Nothing Then
                        pMxDoc.ActiveView = CType(pMap1, IActiveView)
                    End If
                    pMap1 = Nothing
                    pMxDoc = Nothing

                End If

                pStatusBar.Message(0) = "Checking for output directory..."
                Dim oDirInfo As DirectoryInfo
                ' DirectoryInfo.Create also creates any missing parent folders; an existing
                ' directory is left as it is.
                oDirInfo = New DirectoryInfo(g_sOutDirFullName)
                If (Not oDirInfo.Exists) Then
                    oDirInfo.Create()
                End If
                oDirInfo = Nothing

                ' Non-tiled grid terrain with no name given gets a cell size of 20. A grid with a
                ' name keeps the entered value, and TIN and tiled terrain are not affected.
                If (Not g_bIsTiled) Then

                    If (Not g_bTIN) Then
                        If Len(Trim(g_sTINFullName)) > 0 Then
                        Else
                            g_cellSize = 20
                        End If


                    End If
                End If
                pStatusBar.Message(0) = "Adding layers to map..."
                ' Layers are added first because that call creates and activates the analysis map,
                ' and the grid case of UpdateRasOutParamsXML reads its spatial reference from that
                ' map.
                AddRASOutputDataToArcMap()

                pStatusBar.Message(0) = "Updating dataset properties in RASOUTParms.xml file..."
                UpdateRasOutParamsXML()


                pStatusBar.Message(0) = "Completing layer setup..."

            End If
        Catch ex As Exception
            MsgBox("Error in UpdateSetupVars" & vbLf _
                & ex.ToString(), MsgBoxStyle.OkOnly, "TelnoVik")
        Finally
            ' Hides the status bar again on every path, including errors.
            If pStatusBar IsNot Nothing Then
                pStatusBar.Visible = False
                pStatusBar = Nothing
                cancel = Nothing
            End If
        End Try
    End Sub


#End Region

#Region "Class Implementation"

    ''' <summary>
    ''' Copies the RasOutParms.xml template from the application folder into the output directory,
    ''' overwriting any earlier copy. It then sets the feature dataset name and the XY, M and Z
    ''' origin and scale values from the terrain's spatial reference. Only the copy is changed and
    ''' saved.
    ''' </summary>
    Private Sub UpdateRasOutParamsXML()
        Dim sXmlFileName As String
        Dim rasOut As XmlDocument = New XmlDocument()
        Dim element As XmlElement
        Dim att As XmlAttribute
        Dim fi As FileInfo
        Dim rootNode, pNode, pSibling As XmlNode
        Dim spatialRef As ISpatialReference
        Dim pGeoDS As IGeoDataset
        Dim pTinAdv As ITinAdvanced

        Try
            ' With no TIN or grid name and no tile feature class there is no spatial reference to
            ' read, so the file is left untouched.
            If ((Trim(g_sTINFullName) = "") And (g_pTerrainTileFC Is Nothing)) Then
                Exit Sub
            End If
            Dim sRasOutParmsXML As String = ""

            If ((Trim(g_sTINFullName) = "") And (g_pTerrainTileFC Is Nothing)) Then
                'Nothing for now.
            Else

                'Get source RasOutParms.xml file from whole-installation directory
                sXmlFileName = MiscUtil.FixDirectoryName(ApConfig.AppPath()) & "RasOutParms.xml"

                If Not System.IO.File.Exists(sXmlFileName) Then
                    MsgBox("Required XML file does not exist at following location:" & vbLf & sXmlFileName)
                    Exit Sub
                End If

                'Copy to analysis directory
                sRasOutParmsXML = MiscUtil.FixDirectoryName(g_sOutDirFullName)
                sRasOutParmsXML = sRasOutParmsXML & "RasOutParms.xml"
                ' File.Copy with overwrite fails on a read-only target, so that attribute is
                ' cleared first.
                If System.IO.File.Exists(sRasOutParmsXML) Then
                    SetAttr(sRasOutParmsXML, GetAttr(sRasOutParmsXML) And Not FileAttribute.ReadOnly)
                End If
                System.IO.File.Copy(sXmlFileName, sRasOutParmsXML, True)

                'Make this the new XML file to manipulate.
                sXmlFileName = sRasOutParmsXML
                ' The global records the copy's path for other code to use.
                g_sRASOutParamsXML = sRasOutParmsXML

            End If

            fi = New FileInfo(sXmlFileName)
            If Not fi.Exists Then
                MsgBox("Required XML file does not exist at following location:" & vbLf & sXmlFileName)
                Exit Sub
            End If
            rasOut.Load(sXmlFileName)


            'Update feature dataset name
            rootNode = rasOut.DocumentElement

            If Not rootNode Is Nothing Then
                ' The "//" XPath searches the whole document. A template without this element or
                ' its Name attribute throws below, the Catch reports it, and the file is not
                ' saved.
                pNode = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset")
            Else
                MsgBox("RootNode not found in XML document at the following location:" & vbLf & sXmlFileName)
                Exit Sub
            End If
            element = CType(pNode, XmlElement)
            att = element.GetAttributeNode("Name")
            att.Value = "RasResults"

            'Update Spatial Reference
            If g_bIsTiled Then
                pGeoDS = CType(g_pTerrainTileFC, IGeoDataset)
                If Not pGeoDS Is Nothing Then
                    spatialRef = pGeoDS.SpatialReference
                Else
                    MsgBox("Terrain tile feature class not found")
                    Exit Sub
                End If
            Else
                If g_bTIN Then
                    pTinAdv = New TinClass
                    pTinAdv.Init(g_sTINFullName)
                    pGeoDS = CType(pTinAdv, IGeoDataset)
                    spatialRef = pGeoDS.SpatialReference

                Else
                    spatialRef = GetGridSpatialReferenceThroughMap(g_sTINFullName)
                End If
            End If


            'X origin
            Dim dXOrigin, dYOrigin, dXYScale As Double
            ' Returns the false X and Y origin and the XY units; the units value is written to the
            ' XYScale element.
            spatialRef.GetFalseOriginAndUnits(dXOrigin, dYOrigin, dXYScale)
            pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/XOrigin")
            pSibling.InnerText = CStr(dXOrigin)

            'Y origin
            pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/YOrigin")
            pSibling.InnerText = CStr(dYOrigin)

            'XY scale
            pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/XYScale")
            pSibling.InnerText = CStr(dXYScale)

            ' M values are written only when the spatial reference has M precision; otherwise both
            ' elements are emptied so no earlier values remain in the copy.
            If spatialRef.HasMPrecision Then
                Dim dMOrigin, dMScale As Double
                spatialRef.GetMFalseOriginAndUnits(dMOrigin, dMScale)
                pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/MOrigin")
                pSibling.InnerText = CStr(dMOrigin)
                pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/MScale")
                pSibling.InnerText = CStr(dMScale)
            Else
                pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/MOrigin")
                pSibling.InnerText = ""
                pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/MScale")
                pSibling.InnerText = ""
            End If

            ' Z origin and scale follow the same rule as M.
            If spatialRef.HasZPrecision Then
                Dim dZOrigin, dZScale As Double
                spatialRef.GetZFalseOriginAndUnits(dZOrigin, dZScale)
                pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/ZOrigin")
                pSibling.InnerText = CStr(dZOrigin)
                pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/ZScale")
                pSibling.InnerText = CStr(dZScale)
            Else
                pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/ZOrigin")
                pSibling.InnerText = ""
                pSibling = rootNode.SelectSingleNode("//RASToGDBSettings/FeatureDataset/SpatialReference/ZScale")
                pSibling.InnerText = ""
            End If

            rasOut.Save(sXmlFileName)


        Catch ex As Exception
            MsgBox("Error in UpdateRASOutParams!" & vbLf _
                & ex.ToString(), MsgBoxStyle.OkOnly, "TelnoVik")
        Finally
            spatialRef = Nothing
            pGeoDS = Nothing
            pTinAdv = Nothing
            att = Nothing
            element = Nothing
            pNode = Nothing
            rootNode = Nothing
            pSibling = Nothing
            rasOut = Nothing
        End Try


    End Sub


    ''' <summary>
    ''' Returns the spatial reference of the map named after g_sAnalysisName, not of the grid
    ''' itself. On an exception it shows a message and the function returns Nothing.
    ''' </summary>
    Private Function GetGridSpatialReferenceThroughMap(ByVal sGridName As String) As ISpatialReference
        Dim pMxDoc As IMxDocument
        Dim spatialRef As ISpatialReference
        Try

            pMxDoc = CType(m_pApp.Document, IMxDocument)
            pMxDoc = CType(m_pApp.Document, IMxDocument)
            Dim pMap1 As IMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, g_sAnalysisName)
            spatialRef = pMap1.SpatialReference
            pMap1 = Nothing
            pMxDoc = Nothing
            Return spatialRef

        Catch ex As Exception
            MsgBox("Error in GetGridSpatialReferenceThroughMap!" & vbLf _
                & ex.ToString(), MsgBoxStyle.OkOnly, "TelnoVik")
        End Try

    End Function

    ''' <summary>
    ''' Makes sure a map named after the analysis exists and is active, creating it if needed, even
    ''' when no terrain is set. Then it adds the tile layer, the TIN or the grid, depending on the
    ''' global flags.
    ''' </summary>
    Private Sub AddRASOutputDataToArcMap()
        Dim pUtilsGen As ApUtilsGen
        Try

            pUtilsGen = New ApUtilsGen
            Dim pMxDoc As IMxDocument
            Dim pMap1 As IMap

            pMxDoc = CType(m_pApp.Document, IMxDocument)
            pMap1 = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, g_sAnalysisName)
            If pMap1 Is Nothing Then
                ' Looks the map up again after creating it, because AddNewMap's result is not
                ' used.
                pUtilsGen.AddNewMap(pMxDoc, g_sAnalysisName)
                pMap1 = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, g_sAnalysisName)
            End If
            If Not pMap1 Is Nothing Then
                pMxDoc.ActiveView = CType(pMap1, IActiveView)
            End If

            ' The analysis map has been created or activated by this point; only the terrain layer
            ' step is skipped when there is no terrain.
            If ((Trim(g_sTINFullName) = "") And (g_pTerrainTileFC Is Nothing)) Then
                Exit Sub
            End If

            If g_bIsTiled Then
                Dim pFeatLyr As IFeatureLayer
                ' Reuses a layer whose dataset name matches the tile class alias, so running setup
                ' again does not add a duplicate tile layer.
                pFeatLyr = CType(ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap1, g_pTerrainTileFC.AliasName, ""), IFeatureLayer)
                If pFeatLyr Is Nothing Then
                    pFeatLyr = New FeatureLayer
                    pFeatLyr.FeatureClass = g_pTerrainTileFC
                    pFeatLyr.Name = g_pTerrainTileFC.AliasName
                    If Not pFeatLyr Is Nothing Then
                        If Not pMap1 Is Nothing Then
                            pMap1.AddLayer(pFeatLyr)
                        End If
                    End If
                End If
                If Not pFeatLyr Is Nothing Then
                    ' Symbology is applied to the tile layer whether it was just added or already
                    ' present.
                    MiscUtil.ApplySymbology2TerrainTile(pFeatLyr, m_pMap, m_pMXDoc)
                End If
            Else
                If g_bTIN Then
                    AddTinToArcMap(g_sTINFullName, g_sAnalysisName, m_pApp)
                Else
                    AddGridToArcMap(g_sTINFullName, g_sAnalysisName, m_pApp)
                End If
            End If


        Catch ex As Exception
            MsgBox("Error in AddRASOutputDataToArcMap!" & vbLf _
                & ex.ToString(), MsgBoxStyle.OkOnly, "TelnoVik")
        End Try
    End Sub


    ''' <summary>
    ''' Opens the TIN from its path, wraps it in a hidden TIN layer named after the dataset, and
    ''' adds it only when the map has no layer of that name. The table of contents is refreshed
    ''' either way.
    ''' </summary>
    Private Sub AddTinToArcMap(ByVal sTINFullName As String, ByVal sMapName As String, ByVal pApp As IApplication)
        Dim pUtilsGen As New ApUtilsGen
        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        Dim pTinLyr As ITinLayer
        Dim pLayer As ILayer
        Dim pTmpLayer As ILayer
        Dim pTinAdv As ITinAdvanced
        Dim pTinEdit As ITinEdit
        Dim pDataset As IDataset

        Try
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pUtilsGen.GetMapByName(pMxDoc, sMapName)
            ' When the named map is missing, one is created and the focus map is taken as the map
            ' to use.
            If pMap Is Nothing Then
                pUtilsGen.AddNewMap(pMxDoc, sMapName)
                pMap = pMxDoc.FocusMap
            End If

            pTinAdv = New TinClass
            pTinAdv.Init(sTINFullName)

            ' The same TIN object is viewed through ITinEdit, ITin and IDataset; no copy is made.
            pTinEdit = CType(pTinAdv, ITinEdit)
            pTinLyr = New TinLayerClass
            pTinLyr.Dataset = CType(pTinEdit, ESRI.ArcGIS.Geodatabase.ITin)
            pLayer = pTinLyr

            pDataset = CType(pTinEdit, IDataset)
            pLayer.Name = pDataset.Name
            pLayer.Visible = False
            ' The name check keeps repeated setups from adding the same TIN twice.
            pTmpLayer = pUtilsGen.GetpLayerByName(pMap, pDataset.Name, False)
            If pTmpLayer Is Nothing Then
                pMap.AddLayer(pLayer)
                'position layer in map
                tinUtil.ExpandLayer(pLayer, False)
            End If
            ' Refreshing the contents view for this map makes the new layer show in the table of
            ' contents.
            Dim pContentsView As IContentsView
            pContentsView = pMxDoc.CurrentContentsView
            pContentsView.Refresh(pMap)


        Catch ex As Exception
            MsgBox("Error in AddTinToArcMap!" & vbLf _
                & ex.ToString(), MsgBoxStyle.OkOnly, "TelnoVik")
        Finally
            pDataset = Nothing
            pTmpLayer = Nothing
            pLayer = Nothing
            pTinEdit = Nothing
            pTinAdv = Nothing
            pTinLyr = Nothing
            pMap = Nothing
            pMxDoc = Nothing
            pUtilsGen = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Builds a raster layer from the grid path and adds it hidden to the named map, creating that
    ''' map when missing. The layer name comes from CreateFromFilePath, and it is used to skip a
    ''' grid already in the map.
    ''' </summary>
    Public Sub AddGridToArcMap(ByVal sGridName As String, ByVal sMapName As String, ByVal pApp As IApplication)
        Dim pUtilsGen As New ApUtilsGen
        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        Dim pRasLyr As IRasterLayer
        Dim pLayer As ILayer
        Try

            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pUtilsGen.GetMapByName(pMxDoc, sMapName)
            If pMap Is Nothing Then
                pUtilsGen.AddNewMap(pMxDoc, sMapName)
                pMap = pMxDoc.FocusMap
            End If

            pRasLyr = New RasterLayerClass
            pRasLyr.CreateFromFilePath(sGridName)
            pLayer = pUtilsGen.GetpLayerByName(pMap, pRasLyr.Name, False)
            If pLayer Is Nothing Then
                pRasLyr.Visible = False
                pMap.AddLayer(pRasLyr)
                'position layer in map
                tinUtil.ExpandLayer(pRasLyr, False)
            End If

        Catch ex As Exception
            MsgBox("Error in AddGridToArcMap!" & vbLf _
                & ex.ToString(), MsgBoxStyle.OkOnly, "TelnoVik")
        Finally
            pRasLyr = Nothing
            pLayer = Nothing
            pMap = Nothing
            pMxDoc = Nothing
            pUtilsGen = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Resolves a catalog path to a feature class. An empty name falls through and returns Nothing;
    ''' an exception shows a message and also returns Nothing.
    ''' </summary>
    Private Function GetFeatureClass(ByVal sFullname As String) As IFeatureClass
        Try
            If sFullname.Length > 0 Then
                Dim pFC As IFeatureClass
                pFC = MiscUtil.GetFClassFromArcCatalogPath(sFullname)
                If pFC Is Nothing Then
                    Return Nothing
                Else
                    Return pFC
                End If
            End If
        Catch ex As Exception
            MsgBox("Error in GetFeatureClass!" & vbLf & ex.ToString(), vbOKOnly, "TelnoVik")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears the combo box and refills it with the Name attribute of each child under the
    ''' configured Analyses node, in document order. A missing node, or a child without Name, raises
    ''' an exception that is reported; entries added before that stay in the list.
    ''' </summary>
    Private Sub UpdateAnalysisNode(ByVal pForm As frmPostSetup)
        Dim i As Integer
        Dim childNodes As XmlNode
        Try
            Dim analysisNode As XmlNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "")
            pForm.comboAnalysis.Items.Clear()
            pForm.comboAnalysis.Enabled = True
            i = 0
            For Each childNodes In analysisNode.ChildNodes()
                i += 1
                pForm.comboAnalysis.Items.Add(CType(childNodes.Attributes.GetNamedItem("Name").Value, String))
            Next

        Catch ex As Exception
            MsgBox("Error in UpdateAnalysisNode!" & vbLf _
                & ex.ToString(), MsgBoxStyle.OkOnly, "TelnoVik")
        End Try

    End Sub

#End Region

End Class
