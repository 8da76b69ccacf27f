' Adds an ArcMap command that cuts a surface's outline into tiles along digitized split lines and
' writes buffered copies of those tiles into a chosen polygon feature class. OnClick closes any
' open edit session and then calls CreateTilePolygons, which takes the layer names and a buffer
' distance from a dialog. That method has GetTinDomain or GetRasterDomain run a 3D Analyst tool
' that writes the surface outline to a temporary TerrainDomain shapefile.
' CreatePolygonFeaturesFromCursors then splits that outline in place with the split lines. Each
' piece is buffered into the emptied tile class, and the temporary shapefile is deleted.
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports System.Windows.Forms
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.APWR.ApUniqueIDMgrExt

''' <summary>
''' Exposed to COM under the three GUIDs below, and added to the ArcMap command category at
''' registration, so ArcMap can create the command by its ProgId.
''' </summary>
<ComClass(clsMGeomTilePolygons.ClassId, clsMGeomTilePolygons.InterfaceId, clsMGeomTilePolygons.EventsId)> _
<ProgId("TelnoVik.clsMGeomTilePolygons")> _
Public NotInheritable Class clsMGeomTilePolygons
    Inherits BaseCommand

    ''' <summary>
    ''' Fixed COM identities used by the ComClass attribute; ClassId becomes the type's GUID, which
    ''' registration writes under HKEY_CLASSES_ROOT\CLSID.
    ''' </summary>
    Public Const ClassId As String = "29ecc5f3-5646-4231-8c91-7c1798245243"
    Public Const InterfaceId As String = "777717c9-cf32-41b3-b32a-bce293ecb9f5"
    Public Const EventsId As String = "d9fe6584-2f5d-4d2a-b191-29eb653fcb08"

    ''' <summary>
    ''' Application hook stored by OnCreate; OnClick and CreatePolygonFeaturesFromCursors read the
    ''' document through it, so it must be set before any click.
    ''' </summary>
    Dim m_pApp As IApplication
    Dim m_pMXDoc As IMxDocument
    ''' <summary>
    ''' Focus map taken at click time; the dialog and every layer lookup by name search this map.
    ''' </summary>
    Dim m_pMap As IMap
    Dim GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' ArcMap editor taken in OnClick; CreateTilePolygons starts and stops its session around
    ''' writing the tiles.
    ''' </summary>
    Dim m_pEditor As IEditor
    Dim m_sHelpTopic As String
    Dim m_pLayer As ESRI.ArcGIS.Carto.ILayer
    Dim m_pInputGDS As IGeoDataset
    Dim m_pInputSurfGDS As IGeoDataset
    Dim m_pOutFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Dim m_pUniqueIDExt As ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr
    Dim m_err As String

    Dim m_application As IApplication

    ''' <summary>
    ''' File name, without extension, of the temporary outline shapefile that is built beside the
    ''' ApConfig.getMXDPath folder and deleted after a successful run.
    ''' </summary>
    Const ccTerrainDomain As String = "TerrainDomain"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by COM registration tools to add the class to the ArcMap command category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Removes that category entry when the assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape to literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{29ecc5f3-5646-4231-8c91-7c1798245243} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        m_category = "GeoRasNet"
        m_caption = "Create Tile Polygons"
        m_message = "Create Tile Polygons"
        m_toolTip = "Create Tile Polygons"
        m_name = "Create Terrain Tiles"

        Try

            Dim strBmpName As String

            ' The icon comes from an embedded resource named after the type,
            ' clsMGeomTilePolygons.bmp, in the type's namespace; if it is missing, the error is
            ' only traced and the command shows without an image.
            strBmpName = Me.GetType().Name & ".bmp"
            m_bitmap = New System.Drawing.Bitmap(Me.GetType(), strBmpName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        'Here you can get a reference to the application object
        Try
            ' Only an ArcMap application is accepted as the hook. Any other host leaves m_pApp as
            ' Nothing, and a later click then fails at the document lookup and shows the
            ' activation failure message.
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The config and the document are read again on each click, so the document open at
            ' that moment is the one used.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            Dim blnDocSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip)

            ' Returns without doing anything when the helper reports that the document is not
            ' saved.
            If Not blnDocSaved Then
                Exit Sub
            End If
            m_pEditor = ApConfigWork.Editor
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "StreamCenterlineElevations", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpTopicIdKey), "")
            ' Falls back to the command caption when no help topic is configured for the
            ' StreamCenterlineElevations key.
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))

            ' Any open edit session is ended first, saved or discarded as the user chooses,
            ' because the tile steps below open their own sessions.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Tile Polygons") = MsgBoxResult.Yes Then m_pEditor.StopEditing(True) Else m_pEditor.StopEditing(False)
            End If


        
            ' The success message appears only when CreateTilePolygons reports True.
            Dim bTiles As Boolean = CreateTilePolygons()
            If bTiles Then
                MsgBox("Tile Polygons created successfully!", vbOKOnly, "TelnoVik")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only once the tiles are stored. A cancelled dialog, a missing layer or an
    ''' exception gives False, and an Exit Function with no value set also returns the Boolean
    ''' default False.
    ''' </summary>
    Private Function CreateTilePolygons() As Boolean
        Dim frmTilePolygons As frmTilePolygons = Nothing
        Dim ENVELOPES As IFeatureCursor = Nothing
        Dim pTinLayer As ILayer = Nothing
        Dim pITinLayer As ITinLayer = Nothing
        Dim pRasterLayer As IRasterLayer = Nothing
        Dim pTileEnvelopePolygonFClass As IFeatureClass = Nothing

        Try
           
            Dim pFlashFeaturesFClass As IFeatureClass
            Dim DomainFClassName As String
            Dim mxdPath As String = Nothing
            frmTilePolygons = New frmTilePolygons
            frmTilePolygons.Map = m_pMap
            frmTilePolygons.App = m_pApp
            frmTilePolygons.mxdPath = mxdPath
            frmTilePolygons.OK = False
            ' Modal dialog; its OK flag stays False unless the user confirms, and a False flag
            ' skips everything below.
            frmTilePolygons.ShowDialog()

            If frmTilePolygons.OK Then

                Dim pFlashFeaturesL As ILayer = Nothing

                pFlashFeaturesL = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(m_pMap, frmTilePolygons.cboSplitLine.Text, False)
                If pFlashFeaturesL Is Nothing Then
                    MsgBox("Failed to get terrain split line layer!", vbOKOnly, "TelnoVik")
                    CreateTilePolygons = False
                    Exit Function
                End If

                Dim pFlashFeaturesFL As IFeatureLayer = CType(pFlashFeaturesL, IFeatureLayer)
                pFlashFeaturesFClass = pFlashFeaturesFL.FeatureClass()

                ' Without split lines there is nothing to cut, so the run ends here.
                If pFlashFeaturesFClass.FeatureCount(Nothing) = 0 Then
                    MsgBox("No terrain split lines found!" & vbLf & "Digitize split lines to create tiles.", vbOKOnly, "TelnoVik")
                    Exit Function
                End If

                Dim pTerrainBreakDomainL As ILayer = Nothing
                pTerrainBreakDomainL = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(m_pMap, frmTilePolygons.cboTerrainTile.Text, False)

                If pTerrainBreakDomainL Is Nothing Then
                    MsgBox("Failed to get terrain tile layer!", vbOKOnly, "TelnoVik")
                    CreateTilePolygons = False
                    Exit Function
                End If

                Dim pTerrainBreakDomainFL As IFeatureLayer = CType(pTerrainBreakDomainL, IFeatureLayer)
                Dim pTerrainBreakDomainFC As IFeatureClass = pTerrainBreakDomainFL.FeatureClass()

                mxdPath = ApConfig.getMXDPath()
                Dim bDeleteShapeFile As Boolean = True

                ' A folder of C:\work, for example, gives C:\work\TerrainDomain as the shapefile
                ' path used by the domain tool, the split step and the final cleanup.
                DomainFClassName = IO.Path.Combine(mxdPath, ccTerrainDomain)

                Dim toDeleteFClass As IFeatureClass = Nothing
                ' A shapefile left at that path, for instance by an earlier failed run, is removed
                ' first. If that delete fails, the run stops.
                toDeleteFClass = MiscUtil.GetShapeFileByName(DomainFClassName)
                If Not toDeleteFClass Is Nothing Then
                    bDeleteShapeFile = MiscUtil.DeleteShapeFile(DomainFClassName)
                End If

                If bDeleteShapeFile = False Then
                    MsgBox("Failed to delete temporary shapefile at " & vbLf & DomainFClassName & vbLf & "Delete it form ArcCatalog and try again!", vbOKOnly, "TelnoVik")
                    CreateTilePolygons = False
                    Exit Function
                End If

                'Get the terrain
                pTinLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(m_pMap, frmTilePolygons.cboTerrain.Text, False)
                ' The surface layer's type picks the domain tool. Both branches then split the new
                ' outline in place with the split lines.
                If TypeOf pTinLayer Is ESRI.ArcGIS.Carto.ITinLayer Then
                    pITinLayer = CType(pTinLayer, ITinLayer)
                    pTileEnvelopePolygonFClass = GetTinDomain(pITinLayer, DomainFClassName)
                    CreatePolygonFeaturesFromCursors(pFlashFeaturesFClass, pTileEnvelopePolygonFClass)
                ElseIf TypeOf pTinLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                    pRasterLayer = CType(pTinLayer, IRasterLayer)
                    pTileEnvelopePolygonFClass = GetRasterDomain(pRasterLayer, DomainFClassName)
                    CreatePolygonFeaturesFromCursors(pFlashFeaturesFClass, pTileEnvelopePolygonFClass)
                End If

                If TypeOf pTinLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then pRasterLayer = CType(pTinLayer, IRasterLayer)
                If TypeOf pTinLayer Is ESRI.ArcGIS.Carto.ITerrainLayer Then pTinLayer = CType(pTinLayer, ITerrainLayer)
                ' This message is reached when the surface layer is neither a TIN nor a raster
                ' layer. A failed domain tool instead fails inside the split step and lands in the
                ' Catch.
                If pTileEnvelopePolygonFClass Is Nothing Then
                    MsgBox("Failed to create the terrain outline!", vbOKOnly, "TelnoVik")
                    Exit Function
                End If

                Dim pFeatureDataset As IFeatureDataset
                Dim pWorkspace As IWorkspace
                ' The tile class must sit in a feature dataset. For a standalone class,
                ' FeatureDataset is Nothing and the next line throws into the Catch.
                pFeatureDataset = pTerrainBreakDomainFC.FeatureDataset
                pWorkspace = pFeatureDataset.Workspace

                'Delete existing tile features
                Dim pTable As ITable
                ' Every row of the tile class is deleted, so after a run it holds only the tiles
                ' built now.
                pTable = CType(pTerrainBreakDomainFC, ITable)
                pTable.DeleteSearchedRows(Nothing)

                ' The buffer text converts implicitly to Double; text that is not a number throws,
                ' and the Catch reports it.
                Dim intVertex As Double = frmTilePolygons.txtBuffer.Text
                ' Tile features are created inside an ArcMap edit session on the tile class's
                ' workspace.
                If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
                    m_pEditor.StartEditing(pWorkspace)
                End If

                ' The cursor walks the pieces of the outline that the split step produced.
                ENVELOPES = pTileEnvelopePolygonFClass.Search(Nothing, False)
                Dim pEnvelopefeature As IFeature = Nothing
                Dim pBufferOp As ITopologicalOperator4 = Nothing
                Dim pEnvelopeGeo As IGeometry = Nothing
                Dim pPolygonGeo As IGeometry = Nothing
                Dim pNewFeature As IFeature = Nothing
                pEnvelopefeature = ENVELOPES.NextFeature
                Do While Not (pEnvelopefeature Is Nothing)
                    ' ShapeCopy gives a separate geometry, so the buffer leaves the outline
                    ' feature unchanged.
                    pEnvelopeGeo = pEnvelopefeature.ShapeCopy
                    pBufferOp = pEnvelopeGeo
                    ' Each piece grows outward by the distance in the outline's coordinate units.
                    ' With 10, two tiles that share an edge overlap in a strip 20 units wide; a
                    ' negative value shrinks each tile.
                    pPolygonGeo = pBufferOp.Buffer(intVertex)
                    ' One tile feature is created per piece, and only its shape is set.
                    pNewFeature = pTerrainBreakDomainFC.CreateFeature
                    pNewFeature.Shape = pPolygonGeo
                    pNewFeature.Store()
                    pEnvelopefeature = ENVELOPES.NextFeature
                Loop

                'Release 
                If Not ENVELOPES Is Nothing Then
                    ' The cursor is released before the shapefile it reads is deleted below.
                    MiscUtil.ReleaseComObject(ENVELOPES)
                    ENVELOPES = Nothing
                End If

                ' Saves the new tiles by closing the session with edits kept.
                If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then m_pEditor.StopEditing(True)

                ' The temporary outline is removed only on success. After a failure it stays until
                ' the next run deletes it at the start.
                MiscUtil.DeleteShapeFile(DomainFClassName)
                Return True

            End If


        Catch ex As Exception
            ' On any failure the cursor is released, the error is shown, and edits still open in
            ' the ArcMap session are discarded.
            If Not ENVELOPES Is Nothing Then MiscUtil.ReleaseComObject(ENVELOPES)
            MsgBox("Failed to create tile polygons." & vbLf & ex.Message, vbOKOnly, "TelnoVik")
            If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)
            Return False
        Finally
            ' The dialog is disposed on every path, including a cancel.
            If Not frmTilePolygons Is Nothing Then frmTilePolygons.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes the TIN's outline as polygons to the given shapefile path with the 3D Analyst
    ''' TinDomain tool and returns that shapefile opened as a feature class. If anything throws, it
    ''' shows a message and returns Nothing.
    ''' </summary>
    Private Function GetTinDomain(ByVal pTinLayer As ITinLayer, ByVal out_feature_class As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Dim in_tin As String = Nothing
        Dim outputFC As IFeatureClass
        Dim pOLayer As ILayer = pTinLayer
        Try
            ' 1. Check out the 3D Analyst license.
            Dim licenseStatus As esriLicenseStatus
            ' Tries the shared license initializer first and falls back to the helper when the
            ' extension is not checked out.
            licenseStatus = MiscUtil.g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If licenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
                licenseStatus = MiscUtil.CheckOutSpatial3DAnalystLicense
            End If

            ' 2. Create a new geoprocessor
            Dim gp As New ESRI.ArcGIS.Geoprocessor.Geoprocessor()
            ' The outline is not added to the map, and an existing output at the same path may be
            ' replaced.
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True

            ' 3. Create a new TIN domain tool and assign its properties.  
            Dim oTinDomain As New ESRI.ArcGIS.Analyst3DTools.TinDomain()
            ' The tool takes a catalog path rather than a layer, so the layer's data source path
            ' is passed.
            in_tin = MiscUtil.GetCatalogPath(pOLayer)

            oTinDomain.in_tin = in_tin
            oTinDomain.out_feature_class = out_feature_class
            oTinDomain.out_geometry_type = "Polygon"

            ' 4.Execute the geoprocessor
            Dim objMsg As Object = gp.Execute(oTinDomain, Nothing)
            ' Open the output shapefile 

            outputFC = MiscUtil.GetShapeFileByName(out_feature_class)

            ' The output is read back by path, so it must be the same path the tool wrote.
            Return outputFC

        Catch ex As Exception
            ' some other problem
            MsgBox("Failed to get the TIN domain." & vbLf & ex.Message, vbOKOnly, "TelnoVik")
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Follows the same steps as GetTinDomain but runs the RasterDomain tool on the raster layer's
    ''' data source, writing to the path the caller later splits and deletes.
    ''' </summary>
    Private Function GetRasterDomain(ByVal pRasterLayer As IRasterLayer, ByVal out_feature_class As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Dim in_raster As String = Nothing
        Dim outputFC As IFeatureClass
        Dim pOLayer As ILayer = pRasterLayer
        Try
            ' 1. Check out the 3D Analyst license.
            Dim licenseStatus As esriLicenseStatus
            licenseStatus = MiscUtil.g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If licenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
                licenseStatus = MiscUtil.CheckOutSpatial3DAnalystLicense
            End If

            ' 2. Create a new geoprocessor
            Dim gp As New ESRI.ArcGIS.Geoprocessor.Geoprocessor()
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True

            ' 3. Create a new raster domain tool and assign its properties.  
            Dim oRasterDomain As New ESRI.ArcGIS.Analyst3DTools.RasterDomain()
            ' The raster layer is resolved to its catalog path, as the tool requires.
            in_raster = MiscUtil.GetCatalogPath(pOLayer)

            oRasterDomain.in_raster = in_raster
            oRasterDomain.out_feature_class = out_feature_class
            oRasterDomain.out_geometry_type = "Polygon"

            ' 4.Execute the geoprocessor
            Dim objMsg As Object = gp.Execute(oRasterDomain, Nothing)
            ' Open the output shapefile 

            outputFC = MiscUtil.GetShapeFileByName(out_feature_class)

            Return outputFC

        Catch ex As Exception
            ' some other problem
            MsgBox("Failed to get the raster domain." & vbLf & ex.Message, vbOKOnly, "TelnoVik")
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Replaces each polygon in polygonFC with the pieces cut by the lines of lineFC. Here the
    ''' polygons are the temporary outline, and the caller reads the pieces back afterwards.
    ''' </summary>
    Private Sub CreatePolygonFeaturesFromCursors(ByVal lineFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal polygonFC As ESRI.ArcGIS.Geodatabase.IFeatureClass)
        Dim pDataSet As IDataset = Nothing
        Dim pWorkspace As IWorkspace = Nothing
        Dim pEditor As IWorkspaceEdit = Nothing
        Dim pFeatCursor As IFeatureCursor = Nothing
        Try

      
            Dim pMxDoc As IMxDocument = CType(m_pApp.Document, IMxDocument)
            Dim pEditor2 As IEditor = m_pEditor
            Dim pSknEditDt As IGeoDataset
            Dim pSknEnv As IEnvelope

            Dim pInvArea As IInvalidArea = Nothing
            Dim pConstructor2 As IFeatureConstruction = Nothing

            ' A target that is not a polygon class only logs to the console and returns without an
            ' exception, so the caller goes on to buffer the uncut outline.
            If Not polygonFC.ShapeType = esriGeometryType.esriGeometryPolygon Then
                Console.WriteLine("The target layer is not a polygon layer.")
                Exit Sub
            End If

            ' All features of the line class are used as cutters.
            pFeatCursor = lineFC.Search(Nothing, False)
            pSknEditDt = CType(polygonFC, IGeoDataset)
            ' The whole extent of the target class is the processing bound, so no polygon is left
            ' outside it.
            pSknEnv = pSknEditDt.Extent

            ' The invalid area collects the regions the construction changes; the split call
            ' requires it.
            pInvArea = New InvalidAreaClass
            pConstructor2 = New FeatureConstructionClass

            'Get the active workspace so that the edit session may be started
            pDataSet = CType(polygonFC, IDataset)
            pWorkspace = pDataSet.Workspace
            pEditor = CType(pWorkspace, IWorkspaceEdit)
            If Not pEditor.IsBeingEdited Then
                pEditor.StartEditing(True)
                pEditor.StartEditOperation()
            End If

            ' The split is done in place: each polygon crossed by a line is replaced in the same
            ' class by its pieces.
            pConstructor2.SplitPolygonsWithLinesFromCursor(Nothing, polygonFC, pSknEnv, pFeatCursor, pInvArea, -1)

            ' Closing the operation and the session saves the pieces so the caller's search can
            ' read them.
            pEditor.StopEditOperation()
            pEditor.StopEditing(True)

        Catch ex As Exception
            ' The error is reported and passed on, so the caller creates no tiles.
            System.Windows.Forms.MessageBox.Show("Construct polygons failed." & ex.Message)
            ' The edit operation is aborted and the session closed without saving only when a
            ' session is open.
            If Not pEditor Is Nothing AndAlso pEditor.IsBeingEdited Then
                pEditor.AbortEditOperation()
                pEditor.StopEditing(False)
            End If
            ' Rethrowing sends the failure on to the caller's Catch.
            Throw
        Finally
            ' The line cursor is released on every path.
            If Not pFeatCursor Is Nothing Then MiscUtil.ReleaseComObject(pFeatCursor)
        End Try

    End Sub


End Class
