' Stand-in for the ArcHydro framework (ESRI.APWR.ApFramework): ApUtilsGen, the general helpers
' over ArcObjects (workspaces, feature classes and tables from layer definitions, layers of the
' map found by name, unique names, colours and graphics). Only the members the project calls;
' the work is handed on to the ArcObjects stand-in.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.APWR.ApFramework

    Public Class ApUtilsGen

        ''' <summary>The framework's debug level (ApConfigBasic.ProgDebugLevel).</summary>
        Public ReadOnly Property ProgDebugLevel As Integer
            Get
                Return ApConfigBasic.ProgDebugLevel
            End Get
        End Property

#Region "Document and maps"

        ''' <summary>The path of the application's saved document (its last template, after the normal one), "" when unsaved.</summary>
        Friend Shared Function DocumentPath(ByVal app As ESRI.ArcGIS.Framework.IApplication) As String
            If app Is Nothing OrElse app.Templates Is Nothing OrElse app.Templates.Count < 2 Then Return ""
            Return If(app.Templates.Item(app.Templates.Count - 1), "")
        End Function

        ''' <summary>True when the document has been saved (has a path); otherwise the message is shown (unless silent) and False returned.</summary>
        Public Function IsDocumentSaved(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, ByVal sMsg As String, ByVal sTitle As String, Optional ByVal bSilent As Boolean = False) As Boolean
            If DocumentPath(pApp) <> "" Then Return True
            ApConfigBasic.ShowMsg(sMsg, MsgBoxStyle.Exclamation, sTitle, bSilent)
            Return False
        End Function

        ''' <summary>The document's map of this name (case ignored), or Nothing.</summary>
        Public Function GetMapByName(ByVal pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal sName As String) As IMap
            If pMxDoc Is Nothing Then Return Nothing
            Dim maps As IMaps = pMxDoc.Maps
            For i As Integer = 0 To maps.Count - 1
                If String.Equals(maps.Item(i).Name, sName, StringComparison.OrdinalIgnoreCase) Then Return maps.Item(i)
            Next
            Return Nothing
        End Function

        ''' <summary>Adds a new map (data frame) of this name to the document, its frame to the page layout, and returns it.</summary>
        Public Function AddNewMap(ByVal pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal sName As String) As IMap
            Dim maps As IMaps = pMxDoc.Maps
            Dim map As IMap = maps.Create()
            map.Name = sName
            maps.Add(map)
            CType(pMxDoc.PageLayout, IGraphicsContainer).AddElement(New MapFrame() With {.Map = map}, 0)
            Return map
        End Function

        ''' <summary>Every layer of the map, the layers inside group layers included, in drawing order.</summary>
        Friend Shared Function AllLayers(ByVal pMap As IMap) As List(Of ILayer)
            Dim list As New List(Of ILayer)
            If pMap Is Nothing Then Return list
            For i As Integer = 0 To pMap.LayerCount - 1
                AddLayerTree(pMap.Layer(i), list)
            Next
            Return list
        End Function

        Private Shared Sub AddLayerTree(ByVal lyr As ILayer, ByVal list As List(Of ILayer))
            Dim group As ICompositeLayer = TryCast(lyr, ICompositeLayer)
            If group IsNot Nothing AndAlso TypeOf lyr Is IGroupLayer Then
                For i As Integer = 0 To group.Count - 1
                    AddLayerTree(group.Layer(i), list)
                Next
            Else
                list.Add(lyr)
            End If
        End Sub

        ''' <summary>The first layer of this name (case ignored), or Nothing.</summary>
        Public Function GetpLayerByName(ByVal pMap As IMap, ByVal sName As String, Optional ByVal bReserved As Boolean = False) As ILayer
            For Each lyr As ILayer In AllLayers(pMap)
                If String.Equals(lyr.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return lyr
            Next
            Return Nothing
        End Function

        ''' <summary>The first feature layer of this name, or Nothing.</summary>
        Public Function GetpFeatureLayer(ByVal pMap As IMap, ByVal sName As String, Optional ByVal bReserved As Boolean = False) As IFeatureLayer
            For Each lyr As ILayer In AllLayers(pMap)
                If TypeOf lyr Is IFeatureLayer AndAlso String.Equals(lyr.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return CType(lyr, IFeatureLayer)
            Next
            Return Nothing
        End Function

        ''' <summary>The first raster layer of this name, or Nothing.</summary>
        Public Function GetpRasterLayer(ByVal pMap As IMap, ByVal sName As String, Optional ByVal bReserved As Boolean = False) As IRasterLayer
            For Each lyr As ILayer In AllLayers(pMap)
                If TypeOf lyr Is IRasterLayer AndAlso String.Equals(lyr.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return CType(lyr, IRasterLayer)
            Next
            Return Nothing
        End Function

        ''' <summary>The first feature layer whose feature class has this name (or alias) and, when a path is given, lies in the workspace of that path.</summary>
        Public Function GetpLayerByDatasetName(ByVal pMap As IMap, ByVal sDatasetName As String, Optional ByVal sWorkspacePath As String = "") As IFeatureLayer
            For Each lyr As ILayer In AllLayers(pMap)
                Dim fl As IFeatureLayer = TryCast(lyr, IFeatureLayer)
                If fl Is Nothing OrElse fl.FeatureClass Is Nothing Then Continue For
                Dim ds As IDataset = TryCast(fl.FeatureClass, IDataset)
                If ds Is Nothing Then Continue For
                If Not (String.Equals(ds.Name, sDatasetName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(fl.FeatureClass.AliasName, sDatasetName, StringComparison.OrdinalIgnoreCase)) Then Continue For
                If Not String.IsNullOrEmpty(sWorkspacePath) AndAlso Not SamePath(ds.Workspace.PathName, sWorkspacePath) Then Continue For
                Return fl
            Next
            Return Nothing
        End Function

        ''' <summary>The first feature layer whose feature class has this name (or alias).</summary>
        Public Function GetpLayerByFeatureClassName(ByVal pMap As IMap, ByVal sName As String, Optional ByVal bReserved As Boolean = False) As IFeatureLayer
            Return GetpLayerByDatasetName(pMap, sName, "")
        End Function

        ''' <summary>The map's stand-alone table of this name, or Nothing.</summary>
        Friend Function FindStandaloneTable(ByVal pMap As IMap, ByVal sName As String) As ITable
            Dim tables As IStandaloneTableCollection = TryCast(pMap, IStandaloneTableCollection)
            If tables Is Nothing Then Return Nothing
            For i As Integer = 0 To tables.StandaloneTableCount - 1
                If String.Equals(tables.StandaloneTable(i).Name, sName, StringComparison.OrdinalIgnoreCase) Then Return tables.StandaloneTable(i).Table
            Next
            Return Nothing
        End Function

        ''' <summary>Adds the table to the map as a stand-alone table (once).</summary>
        Public Sub AddTableToMap(ByVal pMap As IMap, ByVal pTable As ITable)
            If pMap Is Nothing OrElse pTable Is Nothing Then Return
            Dim tables As IStandaloneTableCollection = CType(pMap, IStandaloneTableCollection)
            For i As Integer = 0 To tables.StandaloneTableCount - 1
                If tables.StandaloneTable(i).Table Is pTable Then Return
            Next
            Dim st As IStandaloneTable = New StandaloneTable()
            st.Table = pTable
            tables.AddStandaloneTable(st)
        End Sub

        ''' <summary>Adds a layer of the raster to the focus map under this name (the raster's own when empty).</summary>
        Public Function AddRasterLayer(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, ByVal pRaster As ESRI.ArcGIS.Geodatabase.IRaster, ByVal sName As String,
                                       Optional ByVal bRefresh As Boolean = True, Optional ByVal bVisible As Boolean = True) As IRasterLayer
            Dim lyr As IRasterLayer = New RasterLayer()
            lyr.CreateFromRaster(pRaster)
            If Not String.IsNullOrEmpty(sName) Then lyr.Name = sName
            lyr.Visible = bVisible
            Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            doc.FocusMap.AddLayer(lyr)
            If bRefresh Then doc.ActiveView.Refresh()
            Return lyr
        End Function

        Private Shared Function SamePath(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(IO.Path.GetFullPath(a).TrimEnd("\"c, "/"c), IO.Path.GetFullPath(b).TrimEnd("\"c, "/"c), StringComparison.OrdinalIgnoreCase)
        End Function

#End Region

#Region "Workspaces"

        ''' <summary>The file geodatabase (.gdb), personal geodatabase (.mdb) or folder workspace at this path.</summary>
        Friend Shared Function OpenWorkspace(ByVal sPath As String) As IWorkspace
            Dim fac As IWorkspaceFactory
            If sPath.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then
                fac = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory()
            ElseIf sPath.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then
                fac = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory()
            Else
                fac = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory()
            End If
            Return fac.OpenFromFile(sPath, 0)
        End Function

        ''' <summary>The geodatabase (or, for a folder, the folder workspace) at this path; Nothing when it cannot be opened.</summary>
        Public Function OpenAccessWorkSpace(ByVal sPath As String) As IWorkspace
            Try
                Return OpenWorkspace(sPath)
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>The folder (shapefile) workspace of this directory; Nothing when it cannot be opened.</summary>
        Public Function OpenVectorWorkSpace(ByVal sDir As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            Try
                Return New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(sDir, hWnd)
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>The raster workspace of this directory; Nothing when it cannot be opened.</summary>
        Public Function OpenRasterWorkspace(ByVal sDir As String) As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
            Try
                Return CType(New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory().OpenFromFile(sDir, 0), ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace)
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>The raster workspace of this directory, as the output workspace of raster operations.</summary>
        Public Function SetRasterWorkspace(ByVal sDir As String) As IWorkspace
            Return CType(OpenRasterWorkspace(sDir), IWorkspace)
        End Function

        ''' <summary>The raster dataset of this name in the directory; Nothing when there is none.</summary>
        Public Function OpenRasterDataset(ByVal sName As String, ByVal sDir As String, Optional ByVal vReserved As Object = Nothing) As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim ws As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace = OpenRasterWorkspace(sDir)
            If ws Is Nothing Then Return Nothing
            Try
                Return ws.OpenRasterDataset(sName)
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The geodatabase sName (a .gdb or .mdb file name) in sDir, created when missing; bExist
        ''' tells whether it existed.
        ''' </summary>
        Public Function CreateMDBWorkSpace(ByVal sName As String, ByRef bExist As Boolean, ByVal sDir As String) As IWorkspace
            Dim full As String = IO.Path.Combine(sDir, sName)
            bExist = Directory.Exists(full) OrElse File.Exists(full)
            If bExist Then Return OpenWorkspace(full)
            Dim fac As IWorkspaceFactory
            If sName.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then
                fac = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory()
            Else
                fac = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory()
            End If
            Dim wsName As IWorkspaceName = fac.Create(sDir, sName, Nothing, 0)
            Return CType(CType(wsName, ESRI.ArcGIS.esriSystem.IName).Open(), IWorkspace)
        End Function

#End Region

#Region "Datasets by name"

        ''' <summary>The feature class of this name in the workspace (or in any of its feature datasets); Nothing when there is none.</summary>
        Public Function GetpFeatureClassInWorkspace(ByVal pWorkspace As IWorkspace, ByVal sName As String) As IFeatureClass
            If pWorkspace Is Nothing OrElse String.IsNullOrEmpty(sName) Then Return Nothing
            Try
                Return CType(pWorkspace, IFeatureWorkspace).OpenFeatureClass(sName)
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>The table of this name in the workspace; Nothing when there is none.</summary>
        Public Function GetpTableInWorkspace(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable
            If pWorkspace Is Nothing OrElse String.IsNullOrEmpty(sName) Then Return Nothing
            Try
                Return CType(pWorkspace, IFeatureWorkspace).OpenTable(sName)
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>The feature class of this name in the feature dataset; Nothing when it is not there.</summary>
        Public Function GetpFeatureClass(ByVal pFeatureDataset As IFeatureDataset, ByVal sName As String) As IFeatureClass
            If pFeatureDataset Is Nothing Then Return Nothing
            Dim container As IFeatureClassContainer = CType(pFeatureDataset, IFeatureClassContainer)
            For i As Integer = 0 To container.ClassCount - 1
                Dim fc As IFeatureClass = container.Class(i)
                If String.Equals(CType(fc, IDataset).Name, sName, StringComparison.OrdinalIgnoreCase) Then Return fc
            Next
            Return Nothing
        End Function

        ''' <summary>The dataset of this type and name in the workspace (feature classes are also looked for in its feature datasets); Nothing when there is none.</summary>
        Public Function GetDatasetByName(ByVal workType As ApGxDatasetWorkType, ByVal sReserved1 As String, ByVal sReserved2 As String,
                                         ByVal sName As String, ByVal datasetType As esriDatasetType, ByVal pWorkspace As IWorkspace) As IDataset
            If pWorkspace Is Nothing Then Return Nothing
            Return FindDataset(pWorkspace.Datasets(esriDatasetType.esriDTAny), sName, datasetType)
        End Function

        Private Shared Function FindDataset(ByVal datasets As IEnumDataset, ByVal sName As String, ByVal datasetType As esriDatasetType) As IDataset
            If datasets Is Nothing Then Return Nothing
            datasets.Reset()
            Dim ds As IDataset = datasets.Next()
            While ds IsNot Nothing
                If (datasetType = esriDatasetType.esriDTAny OrElse ds.Type = datasetType) AndAlso String.Equals(ds.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return ds
                If ds.Type = esriDatasetType.esriDTFeatureDataset Then
                    Dim inner As IDataset = FindDataset(ds.Subsets, sName, datasetType)
                    If inner IsNot Nothing Then Return inner
                End If
                ds = datasets.Next()
            End While
            Return Nothing
        End Function

        ''' <summary>Deletes the dataset.</summary>
        Public Sub DeleteDataset(ByVal pDataset As IDataset)
            If pDataset IsNot Nothing AndAlso pDataset.CanDelete() Then pDataset.Delete()
        End Sub

        ''' <summary>Deletes the rows the filter selects (all with no filter); False when that fails.</summary>
        Public Function Try2RemoveRecords(ByVal pTable As ITable, ByVal pQueryFilter As IQueryFilter) As Boolean
            Try
                pTable.DeleteSearchedRows(pQueryFilter)
                Return True
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is NullReferenceException
                Return False
            End Try
        End Function

        ''' <summary>Deletes the raster datasets of the workspace whose names start with the prefix; given neither, the
        ''' temporary rasters: the unnamed results of raster operations, wherever they were written (sa_out...),
        ''' and the Spatial Analyst ones (sa...) in the temporary folder.</summary>
        Public Function Try2RemoveTempRasters(Optional ByVal pWorkspace As IWorkspace = Nothing, Optional ByVal sPrefix As String = "") As Boolean
            If pWorkspace Is Nothing AndAlso String.IsNullOrEmpty(sPrefix) Then
                Dim bOut As Boolean = ESRI.ArcGIS.GeoAnalyst.RasterAnalysis.DeleteTemporaryRasters()
                Return Try2RemoveTempRasters(SetRasterWorkspace(IO.Path.GetTempPath()), "sa") AndAlso bOut
            End If
            If pWorkspace Is Nothing OrElse String.IsNullOrEmpty(sPrefix) Then Return True
            Dim ok As Boolean = True
            Dim datasets As IEnumDataset = pWorkspace.Datasets(esriDatasetType.esriDTRasterDataset)
            Dim doomed As New List(Of IDataset)
            datasets.Reset()
            Dim ds As IDataset = datasets.Next()
            While ds IsNot Nothing
                If ds.Name.StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase) Then doomed.Add(ds)
                ds = datasets.Next()
            End While
            For Each d As IDataset In doomed
                Try
                    d.Delete()
                Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is IOException
                    ok = False
                End Try
            Next
            Return ok
        End Function

#End Region

#Region "Unique names"

        ''' <summary>sBase when no file or folder of that name (any extension) is in the directory, else sBase followed by the lowest free number.</summary>
        Public Function GetUniqueFileName(ByVal sDir As String, ByVal sBase As String) As String
            Dim name As String = sBase
            Dim n As Integer = 0
            While NameTaken(sDir, name)
                n += 1
                name = sBase & n
            End While
            Return name
        End Function

        Private Shared Function NameTaken(ByVal sDir As String, ByVal name As String) As Boolean
            If Not Directory.Exists(sDir) Then Return False
            If Directory.Exists(IO.Path.Combine(sDir, name)) Then Return True
            Return Directory.GetFiles(sDir, name & ".*").Length > 0 OrElse File.Exists(IO.Path.Combine(sDir, name))
        End Function

        ''' <summary>sBase when the workspace has no feature class or table of that name, else sBase_1, sBase_2, ...</summary>
        Public Function GetUniqueFeatureClassName(ByVal pWorkspace As IWorkspace, ByVal sBase As String) As String
            Dim name As String = sBase
            Dim n As Integer = 0
            While GetpTableInWorkspace(pWorkspace, name) IsNot Nothing
                n += 1
                name = sBase & "_" & n
            End While
            Return name
        End Function

        ''' <summary>The name without its qualifiers (the part after the last dot: "db.owner.Table" gives "Table").</summary>
        Public Function GetLayerBaseName(ByVal sName As String) As String
            If sName Is Nothing Then Return ""
            Dim i As Integer = sName.LastIndexOf("."c)
            Return If(i >= 0, sName.Substring(i + 1), sName)
        End Function

#End Region

#Region "Creating feature classes and tables"

        ''' <summary>A field of this definition (name, type, width, decimals, alias, nullability).</summary>
        Friend Shared Function MakeField(ByVal f As ApField) As IField
            Dim fld As IField = New Field()
            Dim fe As IFieldEdit = CType(fld, IFieldEdit)
            fe.Name = f.FieldName
            fe.Type = f.FieldType
            fe.AliasName = If(String.IsNullOrEmpty(f.AliasName), f.FieldName, f.AliasName)
            fe.IsNullable = f.AllowNull
            If f.FieldType = esriFieldType.esriFieldTypeString Then
                fe.Length = If(f.FieldWidth > 0, f.FieldWidth, 50)
            Else
                If f.FieldWidth > 0 Then fe.Precision = f.FieldWidth
                If f.Decimals > 0 Then fe.Scale = f.Decimals
            End If
            Return fld
        End Function

        ''' <summary>The fields of a new class: the object ID, the shape (when a geometry type is given) and the extra fields.</summary>
        Private Shared Function NewFields(ByVal sOIDName As String, ByVal sShapeName As String, ByVal geomType As esriGeometryType,
                                          ByVal pSR As ISpatialReference, ByVal extra As IEnumerable(Of IField), Optional ByVal hasZ As Boolean = False) As IFields
            Dim fields As IFields = New Fields()
            Dim fse As IFieldsEdit = CType(fields, IFieldsEdit)
            Dim oid As IField = New Field()
            With CType(oid, IFieldEdit)
                .Name = If(String.IsNullOrEmpty(sOIDName), "OBJECTID", sOIDName)
                .Type = esriFieldType.esriFieldTypeOID
            End With
            fse.AddField(oid)
            If geomType <> esriGeometryType.esriGeometryNull Then
                Dim gd As IGeometryDef = New GeometryDef()
                With CType(gd, IGeometryDefEdit)
                    .GeometryType = geomType
                    .HasZ = hasZ
                    If pSR IsNot Nothing Then .SpatialReference = pSR
                End With
                Dim shp As IField = New Field()
                With CType(shp, IFieldEdit)
                    .Name = If(String.IsNullOrEmpty(sShapeName), "Shape", sShapeName)
                    .Type = esriFieldType.esriFieldTypeGeometry
                    .GeometryDef = gd
                End With
                fse.AddField(shp)
            End If
            If extra IsNot Nothing Then
                For Each f As IField In extra
                    If fields.FindField(f.Name) < 0 AndAlso f.Type <> esriFieldType.esriFieldTypeOID AndAlso f.Type <> esriFieldType.esriFieldTypeGeometry Then fse.AddField(f)
                Next
            End If
            Return fields
        End Function

        Private Shared Function FieldList(ByVal pFields As IFields) As List(Of IField)
            Dim list As New List(Of IField)
            If pFields Is Nothing Then Return list
            For i As Integer = 0 To pFields.FieldCount - 1
                list.Add(pFields.Field(i))
            Next
            Return list
        End Function

        ''' <summary>
        ''' A new feature class in the feature dataset (its spatial reference unless one is given):
        ''' the object ID, the shape and the given fields.
        ''' </summary>
        Public Function CreateDatasetFeatureClass(ByVal pFeatureDataset As IFeatureDataset, ByVal sName As String, ByVal featureType As esriFeatureType,
                                                  ByVal geomType As esriGeometryType, Optional ByVal pFields As IFields = Nothing,
                                                  Optional ByVal pCLSID As ESRI.ArcGIS.esriSystem.UID = Nothing, Optional ByVal pEXTCLSID As ESRI.ArcGIS.esriSystem.UID = Nothing,
                                                  Optional ByVal sConfigKeyword As String = "", Optional ByVal sOIDName As String = "OBJECTID",
                                                  Optional ByVal sShapeName As String = "Shape", Optional ByVal pSR As ISpatialReference = Nothing,
                                                  Optional ByVal bHasZ As Boolean = False, Optional ByVal bHasM As Boolean = False,
                                                  Optional ByVal dGridSize As Double = 0) As IFeatureClass
            Dim sr As ISpatialReference = If(pSR, CType(pFeatureDataset, IGeoDataset).SpatialReference)
            Dim fields As IFields = NewFields(sOIDName, sShapeName, geomType, sr, FieldList(pFields), bHasZ)
            Return pFeatureDataset.CreateFeatureClass(sName, fields, pCLSID, pEXTCLSID, featureType, If(String.IsNullOrEmpty(sShapeName), "Shape", sShapeName), sConfigKeyword)
        End Function

        ''' <summary>A new table in the workspace: the object ID and the given fields.</summary>
        Public Function CreatepTable(ByVal pFeatureWorkspace As IFeatureWorkspace, ByVal sName As String, Optional ByVal pFields As IFields = Nothing) As ITable
            Dim fields As IFields = NewFields("OBJECTID", "", esriGeometryType.esriGeometryNull, Nothing, FieldList(pFields))
            Return pFeatureWorkspace.CreateTable(sName, fields, Nothing, Nothing, "")
        End Function

        ''' <summary>
        ''' Creates the feature class of the layer definition in the workspace (in its target
        ''' feature dataset when one is named), with its fields, adds a layer of it to the focus
        ''' map and sets the definition's pLayer.
        ''' </summary>
        Public Function CreateFeatureLayerFromApLayer(ByVal pApLayer As ApLayer, ByVal pWorkspace As IWorkspace, ByVal sOIDName As String, ByVal sShapeName As String,
                                                      ByVal pSR As ISpatialReference, ByVal pCLSID As Object, ByVal pEXTCLSID As Object, ByVal pReserved As Object,
                                                      ByVal sConfigKeyword As String, ByVal dReserved As Double, ByVal bReserved As Boolean) As IFeatureLayer
            Dim fds As IFeatureDataset = Nothing
            If Not String.IsNullOrEmpty(pApLayer.TargetDataset) Then
                fds = TryCast(GetDatasetByName(ApGxDatasetWorkType.esriGxFeatureDatasets, "", "", pApLayer.TargetDataset, esriDatasetType.esriDTFeatureDataset, pWorkspace), IFeatureDataset)
            End If
            Dim fc As IFeatureClass = CreateFeatureClassOf(pApLayer, pWorkspace, fds, pSR, sOIDName, sShapeName)
            Dim fl As IFeatureLayer = New FeatureLayer()
            fl.FeatureClass = fc
            fl.Name = If(String.IsNullOrEmpty(pApLayer.AliasName), pApLayer.LayerName, pApLayer.AliasName)
            Dim map As IMap = ApConfigWork.pApProgMgr.pMap
            If map IsNot Nothing Then map.AddLayer(fl)
            pApLayer.pLayer = fl
            Return fl
        End Function

        Private Function CreateFeatureClassOf(ByVal def As ApLayer, ByVal pWorkspace As IWorkspace, ByVal fds As IFeatureDataset, ByVal pSR As ISpatialReference,
                                              Optional ByVal sOIDName As String = "OBJECTID", Optional ByVal sShapeName As String = "Shape") As IFeatureClass
            Dim extra As New List(Of IField)
            For Each f As ApField In def.Fields.Values
                extra.Add(MakeField(f))
            Next
            Dim geomType As esriGeometryType = If(def.ShapeType = esriGeometryType.esriGeometryNull, esriGeometryType.esriGeometryPolyline, def.ShapeType)
            ' The 3D outputs (tags such as XSCutLines3D, Stream3d, XSCutLines3DUpdated) take Z values.
            Dim hasZ As Boolean = def.TagName.IndexOf("3D", StringComparison.OrdinalIgnoreCase) >= 0 OrElse def.LayerName.IndexOf("3D", StringComparison.OrdinalIgnoreCase) >= 0
            If fds IsNot Nothing Then
                Dim sr As ISpatialReference = If(pSR, CType(fds, IGeoDataset).SpatialReference)
                Return fds.CreateFeatureClass(def.LayerName, NewFields(sOIDName, sShapeName, geomType, sr, extra, hasZ), Nothing, Nothing, def.FeatureType, If(String.IsNullOrEmpty(sShapeName), "Shape", sShapeName), "")
            End If
            If pSR Is Nothing AndAlso ApConfigWork.pApProgMgr.pMap IsNot Nothing Then pSR = ApConfigWork.pApProgMgr.pMap.SpatialReference
            Return CType(pWorkspace, IFeatureWorkspace).CreateFeatureClass(def.LayerName, NewFields(sOIDName, sShapeName, geomType, pSR, extra, hasZ), Nothing, Nothing, def.FeatureType, If(String.IsNullOrEmpty(sShapeName), "Shape", sShapeName), "")
        End Function

        ''' <summary>A copy of the feature class (its fields and features) in the feature dataset under the new name.</summary>
        Public Function CopyFeatureClass2Dataset(ByVal pFeatureDataset As IFeatureDataset, ByVal pSource As IFeatureClass, ByVal sNewName As String, Optional ByVal pReserved As Object = Nothing) As IFeatureClass
            Dim target As IFeatureClass = pFeatureDataset.CreateFeatureClass(sNewName, CloneFields(pSource.Fields, CType(pFeatureDataset, IGeoDataset).SpatialReference), Nothing, Nothing, pSource.FeatureType, pSource.ShapeFieldName, "")
            CopyFeatures(pSource, target)
            Return target
        End Function

        ''' <summary>
        ''' Copies the features of the source into sNewName of the feature dataset sDatasetName in
        ''' the workspace: with iMode 1 into the existing class of that name, else into a new one.
        ''' </summary>
        Public Function CopyFeatureClassWithData(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, ByVal pSource As IFeatureClass, ByVal sDatasetName As String,
                                                 ByVal sNewName As String, ByVal pWorkspace As IWorkspace, ByVal iMode As Integer, Optional ByVal pReserved As Object = Nothing) As IFeatureClass
            Dim target As IFeatureClass = Nothing
            If iMode = 1 Then target = GetpFeatureClassInWorkspace(pWorkspace, sNewName)
            If target Is Nothing Then
                Dim fds As IFeatureDataset = TryCast(GetDatasetByName(ApGxDatasetWorkType.esriGxFeatureDatasets, "", "", sDatasetName, esriDatasetType.esriDTFeatureDataset, pWorkspace), IFeatureDataset)
                If fds IsNot Nothing Then
                    target = fds.CreateFeatureClass(sNewName, CloneFields(pSource.Fields, CType(fds, IGeoDataset).SpatialReference), Nothing, Nothing, pSource.FeatureType, pSource.ShapeFieldName, "")
                Else
                    target = CType(pWorkspace, IFeatureWorkspace).CreateFeatureClass(sNewName, CloneFields(pSource.Fields, CType(pSource, IGeoDataset).SpatialReference), Nothing, Nothing, pSource.FeatureType, pSource.ShapeFieldName, "")
                End If
            End If
            CopyFeatures(pSource, target)
            Return target
        End Function

        ''' <summary>New fields like the source's (the shape in the given spatial reference).</summary>
        Private Shared Function CloneFields(ByVal src As IFields, ByVal sr As ISpatialReference) As IFields
            Dim fields As IFields = New Fields()
            Dim fse As IFieldsEdit = CType(fields, IFieldsEdit)
            For i As Integer = 0 To src.FieldCount - 1
                Dim s As IField = src.Field(i)
                Dim f As IField = New Field()
                Dim fe As IFieldEdit = CType(f, IFieldEdit)
                fe.Name = s.Name
                fe.Type = s.Type
                fe.AliasName = s.AliasName
                fe.IsNullable = s.IsNullable
                If s.Type = esriFieldType.esriFieldTypeString Then fe.Length = s.Length
                If s.Type = esriFieldType.esriFieldTypeGeometry Then
                    Dim gd As IGeometryDef = New GeometryDef()
                    With CType(gd, IGeometryDefEdit)
                        .GeometryType = s.GeometryDef.GeometryType
                        .HasZ = s.GeometryDef.HasZ
                        .SpatialReference = If(sr, s.GeometryDef.SpatialReference)
                    End With
                    fe.GeometryDef = gd
                End If
                fse.AddField(f)
            Next
            Return fields
        End Function

        ''' <summary>Copies every feature's shape and the values of the fields both classes have.</summary>
        Private Shared Sub CopyFeatures(ByVal source As IFeatureClass, ByVal target As IFeatureClass)
            Dim map As New List(Of Integer())
            For i As Integer = 0 To source.Fields.FieldCount - 1
                Dim f As IField = source.Fields.Field(i)
                If f.Type = esriFieldType.esriFieldTypeOID OrElse f.Type = esriFieldType.esriFieldTypeGeometry Then Continue For
                Dim j As Integer = target.FindField(f.Name)
                If j >= 0 AndAlso target.Fields.Field(j).Editable Then map.Add(New Integer() {i, j})
            Next
            Dim cursor As IFeatureCursor = source.Search(Nothing, False)
            Dim feat As IFeature = cursor.NextFeature()
            While feat IsNot Nothing
                Dim nf As IFeature = target.CreateFeature()
                If feat.Shape IsNot Nothing Then nf.Shape = feat.ShapeCopy
                For Each m As Integer() In map
                    nf.Value(m(1)) = feat.Value(m(0))
                Next
                nf.Store()
                feat = cursor.NextFeature()
            End While
        End Sub

        ''' <summary>Checks the fields of a definition against a table: a missing must-exist field is reported, the others are added. Returns "" or what is missing.</summary>
        Friend Function CheckFields(ByVal pTable As ITable, ByVal fields As ApFields) As String
            For Each f As ApField In fields.Values
                If pTable.FindField(f.FieldName) >= 0 Then Continue For
                If f.MustExist = ApField.ApFieldMustExist.apFldExistIfMatch Then Return "field " & f.FieldName & " is missing."
                pTable.AddField(MakeField(f))
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Finds the output of a definition (a map layer, a stand-alone table or a dataset of its
        ''' name in the target workspace) or, when allowed, creates it in the first input's
        ''' feature dataset or workspace, else in the document's geodatabase (named like the
        ''' document, beside it) in a feature dataset named like the map. Sets pLayer or pTable;
        ''' False when it is missing and may not be created. A missing raster or TIN output is left
        ''' to the job (pLayer Nothing, its name kept).
        ''' </summary>
        Friend Function ResolveOutput(ByVal def As ApLayer, ByVal map As IMap, ByVal app As ESRI.ArcGIS.Framework.IApplication,
                                      ByVal ws As IWorkspace, ByVal fds As IFeatureDataset) As Boolean
            Dim isTable As Boolean = def.LayerType = ApLayer.ApLayerType.apLayerTypeTable
            If isTable Then
                def.pTable = FindStandaloneTable(map, def.LayerName)
            Else
                def.pLayer = GetpLayerByName(map, def.LayerName)
                If def.pLayer Is Nothing Then def.pLayer = GetpLayerByDatasetName(map, def.LayerName, "")
            End If
            If def.pLayer IsNot Nothing OrElse def.pTable IsNot Nothing Then
                Dim existing As ITable = ApInputProcessor.DefTable(def)
                If existing IsNot Nothing Then CheckFields(existing, def.Fields)
                Return True
            End If
            If def.LayerType = ApLayer.ApLayerType.apLayerTypeRaster OrElse def.LayerType = ApLayer.ApLayerType.apLayerTypeTin Then Return True
            If ws Is Nothing Then
                Dim doc As String = DocumentPath(app)
                If doc = "" Then Return False
                Dim bExist As Boolean
                ws = CreateMDBWorkSpace(IO.Path.GetFileNameWithoutExtension(doc) & ".gdb", bExist, IO.Path.GetDirectoryName(doc))
                Dim mapName As String = If(map Is Nothing OrElse String.IsNullOrEmpty(map.Name), "Layers", map.Name.Replace(" ", "_"))
                fds = TryCast(GetDatasetByName(ApGxDatasetWorkType.esriGxFeatureDatasets, "", "", mapName, esriDatasetType.esriDTFeatureDataset, ws), IFeatureDataset)
                If fds Is Nothing AndAlso Not isTable Then fds = CType(ws, IFeatureWorkspace).CreateFeatureDataset(mapName, If(map Is Nothing, Nothing, map.SpatialReference))
            End If
            If Not String.IsNullOrEmpty(def.TargetDataset) Then
                Dim target As IFeatureDataset = TryCast(GetDatasetByName(ApGxDatasetWorkType.esriGxFeatureDatasets, "", "", def.TargetDataset, esriDatasetType.esriDTFeatureDataset, ws), IFeatureDataset)
                If target IsNot Nothing Then fds = target
            End If
            If isTable Then
                Dim t As ITable = GetpTableInWorkspace(ws, def.LayerName)
                If t Is Nothing Then
                    If def.CanCreate = ApLayer.ApLayerCreation.apLCreateNone Then Return False
                    Dim extra As New List(Of IField)
                    For Each f As ApField In def.Fields.Values
                        extra.Add(MakeField(f))
                    Next
                    t = CType(ws, IFeatureWorkspace).CreateTable(def.LayerName, NewFields("OBJECTID", "", esriGeometryType.esriGeometryNull, Nothing, extra), Nothing, Nothing, "")
                Else
                    CheckFields(t, def.Fields)
                End If
                def.pTable = t
                AddTableToMap(map, t)
                Return True
            End If
            Dim fc As IFeatureClass = If(fds IsNot Nothing, GetpFeatureClass(fds, def.LayerName), GetpFeatureClassInWorkspace(ws, def.LayerName))
            If fc Is Nothing Then
                If def.CanCreate = ApLayer.ApLayerCreation.apLCreateNone Then Return False
                fc = CreateFeatureClassOf(def, ws, fds, Nothing)
            Else
                CheckFields(CType(fc, ITable), def.Fields)
            End If
            Dim fl As IFeatureLayer = New FeatureLayer()
            fl.FeatureClass = fc
            fl.Name = def.LayerName
            If map IsNot Nothing Then map.AddLayer(fl)
            def.pLayer = fl
            Return True
        End Function

#End Region

#Region "Colours, symbols and graphics"

        Public Function GetRGBColor(ByVal iRed As Integer, ByVal iGreen As Integer, ByVal iBlue As Integer) As IRgbColor
            Dim c As IRgbColor = New RgbColor()
            c.Red = iRed
            c.Green = iGreen
            c.Blue = iBlue
            Return c
        End Function

        Public Function CreateSimpleFillSymbol(ByVal pColor As IColor, ByVal pOutline As ILineSymbol, ByVal style As esriSimpleFillStyle) As ISimpleFillSymbol
            Dim s As ISimpleFillSymbol = New SimpleFillSymbol()
            s.Style = style
            If pColor IsNot Nothing Then s.Color = pColor
            If pOutline IsNot Nothing Then s.Outline = pOutline
            Return s
        End Function

        ''' <summary>A line element of the geometry in the given style, colour (black when none) and width.</summary>
        Public Function CreateLineElement(ByVal pGeometry As IGeometry, ByVal style As esriSimpleLineStyle, ByVal pColor As IColor, ByVal dWidth As Double) As IElement
            Dim sym As ISimpleLineSymbol = New SimpleLineSymbol()
            sym.Style = style
            sym.Width = dWidth
            sym.Color = If(pColor, GetRGBColor(0, 0, 0))
            Dim el As IElement = New LineElement()
            el.Geometry = pGeometry
            CType(el, ILineElement).Symbol = sym
            Return el
        End Function

        ''' <summary>A marker element at the point in the given colour (black when none), size and style.</summary>
        Public Function CreateMarkerElement2(ByVal pPoint As IPoint, ByVal pColor As IColor, ByVal dSize As Double, ByVal style As esriSimpleMarkerStyle) As IElement
            Dim sym As ISimpleMarkerSymbol = New SimpleMarkerSymbol()
            sym.Style = style
            sym.Size = dSize
            sym.Color = If(pColor, GetRGBColor(0, 0, 0))
            Dim el As IElement = New MarkerElement()
            el.Geometry = pPoint
            CType(el, IMarkerElement).Symbol = sym
            Return el
        End Function

        ''' <summary>Adds a line graphic of the geometry to the map (width, colour: red when none) and returns it.</summary>
        Public Function AddGraphicLine(ByVal pGeometry As IGeometry, ByVal pMap As IMap, ByVal dWidth As Double, ByVal pColor As IColor, ByVal iStyle As Integer,
                                       ByVal sName As String, ByVal bRefresh As Boolean, ByVal lReserved As Integer, ByVal bReserved As Boolean) As IElement
            Dim el As IElement = CreateLineElement(pGeometry, CType(iStyle, esriSimpleLineStyle), If(pColor, GetRGBColor(255, 0, 0)), dWidth)
            AddGraphic(pMap, el, sName, bRefresh)
            Return el
        End Function

        ''' <summary>Adds a marker graphic at the point to the map (size, colour: red when none, style) and returns it.</summary>
        Public Function AddGraphicPoint(ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal dSize As Double, ByVal pColor As IColor, ByVal iStyle As Integer,
                                        ByVal sName As String, ByVal bRefresh As Boolean, ByVal lReserved As Integer, ByVal bReserved As Boolean) As IElement
            Dim el As IElement = CreateMarkerElement2(pPoint, If(pColor, GetRGBColor(255, 0, 0)), dSize, CType(iStyle, esriSimpleMarkerStyle))
            AddGraphic(pMap, el, sName, bRefresh)
            Return el
        End Function

        ''' <summary>Adds a polygon graphic (outline style, width and colour; fill style and colour) to the map and returns it.</summary>
        Public Function AddGraphicPolygon(ByVal pPolygon As IGeometry, ByVal pMap As IMap, ByVal lineStyle As esriSimpleLineStyle, ByVal dLineWidth As Double,
                                          ByVal pLineColor As IColor, ByVal fillStyle As esriSimpleFillStyle, ByVal pFillColor As IColor, ByVal sName As String,
                                          ByVal bRefresh As Boolean, ByVal lReserved As Integer, ByVal bReserved As Boolean) As IElement
            Dim outline As ISimpleLineSymbol = New SimpleLineSymbol()
            outline.Style = lineStyle
            outline.Width = dLineWidth
            outline.Color = If(pLineColor, GetRGBColor(255, 0, 0))
            Dim fill As ISimpleFillSymbol = CreateSimpleFillSymbol(If(pFillColor, GetRGBColor(255, 0, 0)), outline, fillStyle)
            Dim el As IElement = New PolygonElement()
            el.Geometry = pPolygon
            CType(el, IFillShapeElement).Symbol = fill
            AddGraphic(pMap, el, sName, bRefresh)
            Return el
        End Function

        Private Shared Sub AddGraphic(ByVal pMap As IMap, ByVal el As IElement, ByVal sName As String, ByVal bRefresh As Boolean)
            Dim props As IElementProperties = TryCast(el, IElementProperties)
            If props IsNot Nothing Then props.Name = sName
            CType(pMap, IActiveView).GraphicsContainer.AddElement(el, 0)
            If bRefresh Then CType(pMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        End Sub

        ''' <summary>Removes every graphic of the map.</summary>
        Public Sub RemoveAllGraphics(ByVal pMap As IMap, Optional ByVal bRefresh As Boolean = True)
            CType(pMap, IActiveView).GraphicsContainer.DeleteAllElements()
            If bRefresh Then CType(pMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        End Sub

#End Region

#Region "Rasters"

        ''' <summary>The cells of the raster inside the polygon (the others NoData), by the Spatial Analyst extraction.</summary>
        Public Function ExtractByPolygon(ByVal pGeoDataset As IGeoDataset, ByVal pPolygon As IPolygon, ByVal iReserved As Integer, ByVal dReserved As Double) As IGeoDataset
            Dim op As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp2 = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp()
            Return op.Polygon(pGeoDataset, pPolygon, True)
        End Function

        ''' <summary>Saves the raster as a GRID sName in the directory and returns the saved dataset; Nothing when that fails.</summary>
        Public Function MakePermanentGrid(ByVal pRaster As Object, ByVal sDir As String, ByVal sName As String, ByVal pReserved1 As Object, ByVal sReserved As String,
                                          ByVal pReserved2 As Object, ByVal pReserved3 As Object, ByVal bReserved As Boolean) As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim ws As IWorkspace = SetRasterWorkspace(sDir)
            If ws Is Nothing Then Return Nothing
            Dim saveAs As ESRI.ArcGIS.DataSourcesRaster.ISaveAs = TryCast(pRaster, ESRI.ArcGIS.DataSourcesRaster.ISaveAs)
            If saveAs Is Nothing Then Return Nothing
            Return TryCast(saveAs.SaveAs(sName, ws, "GRID"), ESRI.ArcGIS.Geodatabase.IRasterDataset)
        End Function

#End Region

    End Class

End Namespace
