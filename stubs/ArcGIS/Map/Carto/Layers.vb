' Stand-in for ArcObjects (ESRI.ArcGIS.Carto): layers of a map. A layer holds its data source
' (feature class, raster, TIN, raster catalog, table), name, visibility, renderer and, for a
' feature layer, the selected features; extent and spatial reference are its data's.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    ''' <summary>
    ''' Models map layers: a shared base gives each layer a name, visibility, one legend group, a
    ''' list of extensions and a transparency, and reads extent and spatial reference from whatever
    ''' data source its subclass returns through Data. A feature layer keeps the OIDs of its
    ''' selected features in one list. Its SelectionSet wraps that same list, so adding to the set
    ''' changes the layer's selection, and a search on the set filters the table's cursor down to
    ''' the selected OIDs. The feature layer also passes its table and dataset calls on to its
    ''' feature class. A raster layer gets a stretched colour-ramp renderer when its first raster is
    ''' set, unless a renderer was already given.
    ''' </summary>
    Public Interface ILayer
        ''' <summary>
        ''' This stub's ILayer has only these four members, while ArcObjects' ILayer also has Draw,
        ''' MinimumScale, MaximumScale, ShowTips and others.
        ''' </summary>
        ReadOnly Property AreaOfInterest As IEnvelope
        Property Name As String
        ReadOnly Property Valid As Boolean
        Property Visible As Boolean
    End Interface

    Public Interface ILayer2
        Inherits ILayer
    End Interface

    ''' <summary>A layer with a data source (the UID of this interface selects such layers in IMap.Layers).</summary>
    <Guid("6CA416B1-E160-11D2-9F4E-00C04F6BC78E")>
    Public Interface IDataLayer
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
        Property Selectable As Boolean
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
    End Interface

    Public Interface IFeatureSelection
        Property SelectionSet As ISelectionSet
        Sub Clear()
        Sub SelectFeatures(ByVal filter As IQueryFilter, ByVal method As esriSelectionResultEnum, ByVal justOne As Boolean)
        Sub SelectionChanged()
    End Interface

    Public Interface ILayerEffects
        ReadOnly Property SupportsTransparency As Boolean
        Property Transparency As Short
    End Interface

    Public Interface ILegendGroup
        Property Visible As Boolean
    End Interface

    Public Interface ILegendInfo
        ReadOnly Property LegendGroupCount As Integer
        ReadOnly Property LegendGroup(ByVal index As Integer) As ILegendGroup
    End Interface

    Public Interface ILayerExtensions
        ReadOnly Property ExtensionCount As Integer
        ReadOnly Property Extension(ByVal index As Integer) As Object
        Sub AddExtension(ByVal extension As Object)
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Interface IGroupLayer
        Inherits ILayer
        Sub Add(ByVal layer As ILayer)
    End Interface

    Public Interface IRasterLayer
        Inherits ILayer
        ReadOnly Property FilePath As String
        ReadOnly Property Raster As IRaster
        Property Renderer As IRasterRenderer
        Sub CreateFromFilePath(ByVal path As String)
        Sub CreateFromRaster(ByVal raster As IRaster)
        Sub CreateFromDataset(ByVal dataset As IRasterDataset)
    End Interface

    Public Interface ITinLayer
        Inherits ILayer
        Property Dataset As ITin
        ReadOnly Property RendererCount As Integer
        Function GetRenderer(ByVal index As Integer) As ITinRenderer
        Sub AddRenderer(ByVal renderer As ITinRenderer)
        Sub InsertRenderer(ByVal renderer As ITinRenderer, ByVal index As Integer)
        Sub DeleteRenderer(ByVal renderer As ITinRenderer)
    End Interface

    Public Interface ITerrainLayer
        Inherits ILayer
        Property Terrain As Object
    End Interface

    Public Interface IRasterCatalogLayer
        Inherits ILayer
    End Interface

    Public Interface IGdbRasterCatalogLayer
        Inherits IRasterCatalogLayer
        Property Renderers As ESRI.ArcGIS.esriSystem.IArray
        Sub Setup(ByVal table As ITable)
    End Interface

    Public Interface IStandaloneTable
        Property Name As String
        Property Table As ITable
        ReadOnly Property Valid As Boolean
    End Interface

    Public Interface IStandaloneTableCollection
        ReadOnly Property StandaloneTableCount As Integer
        ReadOnly Property StandaloneTable(ByVal index As Integer) As IStandaloneTable
        Sub AddStandaloneTable(ByVal table As IStandaloneTable)
    End Interface

    Public Interface IDisplayRelationshipClass
        Sub DisplayRelationshipClass(ByVal relClass As IRelationshipClass, ByVal joinType As esriJoinType)
    End Interface

    ''' <summary>
    ''' This stub's IIdentify declares no members, unlike ArcObjects, whose IIdentify has an
    ''' Identify method that returns the features found at a geometry.
    ''' </summary>
    Public Interface IIdentify
    End Interface

    ''' <summary>A legend group: whether it is expanded in the table of contents.</summary>
    Public Class LegendGroup
        Implements ILegendGroup
        Public Property Visible As Boolean = True Implements ILegendGroup.Visible
    End Class

    ''' <summary>What every layer holds: name, visibility, one legend group, layer extensions, transparency.</summary>
    Public MustInherit Class LayerBase
        Implements ILayer2, ILegendInfo, ILayerExtensions, ILayerEffects, IGeoDataset

        Private ReadOnly m_legend As New LegendGroup()
        Private ReadOnly m_extensions As New List(Of Object)
        Private m_name As String = ""

        Public Overridable Property Name As String Implements ILayer.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public MustOverride ReadOnly Property Valid As Boolean Implements ILayer.Valid

        ''' <summary>The data's extent and spatial reference.</summary>
        Protected MustOverride ReadOnly Property Data As IGeoDataset

        ''' <summary>The extent the layer's data covers.</summary>
        Public ReadOnly Property AreaOfInterest As IEnvelope Implements ILayer.AreaOfInterest
            Get
                Return Extent
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return If(Data Is Nothing, Nothing, Data.Extent)
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return If(Data Is Nothing, Nothing, Data.SpatialReference)
            End Get
        End Property

        Public ReadOnly Property LegendGroupCount As Integer Implements ILegendInfo.LegendGroupCount
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property LegendGroup(ByVal index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                If index <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return m_legend
            End Get
        End Property

        Public ReadOnly Property ExtensionCount As Integer Implements ILayerExtensions.ExtensionCount
            Get
                Return m_extensions.Count
            End Get
        End Property

        Public ReadOnly Property Extension(ByVal index As Integer) As Object Implements ILayerExtensions.Extension
            Get
                Return m_extensions(index)
            End Get
        End Property

        Public Sub AddExtension(ByVal extension As Object) Implements ILayerExtensions.AddExtension
            m_extensions.Add(extension)
        End Sub

        Public ReadOnly Property SupportsTransparency As Boolean Implements ILayerEffects.SupportsTransparency
            Get
                Return True
            End Get
        End Property

        ''' <summary>Transparency in percent (0 to 100).</summary>
        Public Property Transparency As Short Implements ILayerEffects.Transparency
            Get
                Return m_transparency
            End Get
            Set(ByVal value As Short)
                If value < 0 OrElse value > 100 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                m_transparency = value
            End Set
        End Property
        Private m_transparency As Short
    End Class

    ''' <summary>A layer of a feature class: renderer, selectability and the OIDs of its selected features.</summary>
    <ProgId("esriCarto.FeatureLayer")>
    Public Class FeatureLayer
        Inherits LayerBase
        Implements IGeoFeatureLayer, IFeatureSelection, IDataLayer, IDisplayRelationshipClass, IIdentify, ITable, IDataset

        Private m_featureClass As IFeatureClass
        Private ReadOnly m_selected As New List(Of Integer)

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_featureClass
            End Get
            Set(ByVal value As IFeatureClass)
                m_featureClass = value
                m_selected.Clear()
                If value IsNot Nothing AndAlso Name = "" Then Name = value.AliasName
                If value IsNot Nothing AndAlso Renderer Is Nothing Then Renderer = New SimpleRenderer()
            End Set
        End Property

        Public Property Selectable As Boolean = True Implements IFeatureLayer.Selectable
        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer

        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return m_featureClass IsNot Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property Data As IGeoDataset
            Get
                Return TryCast(m_featureClass, IGeoDataset)
            End Get
        End Property

        ''' <summary>The OIDs of the selected features, in the order selected.</summary>
        Public ReadOnly Property SelectedOIDs As IList(Of Integer)
            Get
                Return m_selected.AsReadOnly()
            End Get
        End Property

        Friend Sub AddToSelection(ByVal oid As Integer)
            If Not m_selected.Contains(oid) Then m_selected.Add(oid)
        End Sub

        ''' <summary>The selected features as a selection set of the feature class (Nothing without a feature class).</summary>
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                If m_featureClass Is Nothing Then Return Nothing
                Return New LayerSelectionSet(CType(m_featureClass, ITable), m_selected)
            End Get
            Set(ByVal value As ISelectionSet)
                m_selected.Clear()
                If value Is Nothing Then Return
                Dim ids As IEnumIDs = value.IDs
                ids.Reset()
                Dim oid As Integer = ids.Next()
                While oid <> -1
                    m_selected.Add(oid)
                    oid = ids.Next()
                End While
            End Set
        End Property

        Public Sub Clear() Implements IFeatureSelection.Clear
            m_selected.Clear()
        End Sub

        ''' <summary>Selects the features the filter finds (the first only when justOne), combined with the selection by method.</summary>
        Public Sub SelectFeatures(ByVal filter As IQueryFilter, ByVal method As esriSelectionResultEnum, ByVal justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            If m_featureClass Is Nothing Then Throw New InvalidOperationException("The layer has no feature class.")
            Dim found As New List(Of Integer)
            Dim cur As IFeatureCursor = m_featureClass.Search(filter, False)
            Dim f As IFeature = cur.NextFeature()
            While f IsNot Nothing
                found.Add(f.OID)
                If justOne Then Exit While
                f = cur.NextFeature()
            End While
            Select Case method
                Case esriSelectionResultEnum.esriSelectionResultNew
                    m_selected.Clear()
                    m_selected.AddRange(found)
                Case esriSelectionResultEnum.esriSelectionResultAdd
                    For Each id As Integer In found
                        AddToSelection(id)
                    Next
                Case esriSelectionResultEnum.esriSelectionResultSubtract
                    m_selected.RemoveAll(Function(id) found.Contains(id))
                Case esriSelectionResultEnum.esriSelectionResultAnd
                    m_selected.RemoveAll(Function(id) Not found.Contains(id))
                Case esriSelectionResultEnum.esriSelectionResultXOR
                    For Each id As Integer In found
                        If Not m_selected.Remove(id) Then m_selected.Add(id)
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' The empty body here fires no event, unlike ArcObjects, where this call raises the
        ''' selection-changed notification so that listeners such as the map view can refresh.
        ''' </summary>
        Public Sub SelectionChanged() Implements IFeatureSelection.SelectionChanged
        End Sub

        ''' <summary>Joins the related table for display (Nothing removes the join).</summary>
        Public Sub DisplayRelationshipClass(ByVal relClass As IRelationshipClass, ByVal joinType As esriJoinType) Implements IDisplayRelationshipClass.DisplayRelationshipClass
        End Sub
        '---- a feature layer is also the table of its feature class

        Private ReadOnly Property Tbl As ITable
            Get
                If m_featureClass Is Nothing Then Throw New InvalidOperationException("The layer has no feature class.")
                Return CType(m_featureClass, ITable)
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return Tbl.Fields
            End Get
        End Property

        Public ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Return Tbl.OIDFieldName
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return Tbl.FindField(Name)
        End Function

        Public Sub AddField(ByVal Field As IField) Implements IClass.AddField
            Tbl.AddField(Field)
        End Sub

        Public Sub DeleteField(ByVal Field As IField) Implements IClass.DeleteField
            Tbl.DeleteField(Field)
        End Sub

        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Return Tbl.CreateRow()
        End Function

        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return Tbl.Search(QueryFilter, Recycling)
        End Function

        Public Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Update
            Return Tbl.Update(QueryFilter, Recycling)
        End Function

        Public Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            Return Tbl.Insert(useBuffering)
        End Function

        Public Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Tbl.RowCount(QueryFilter)
        End Function

        Public Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            Tbl.DeleteSearchedRows(QueryFilter)
        End Sub

        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            Return Tbl.Select(QueryFilter, selType, selOption, selectionContainer)
        End Function

        '---- IDataset: the feature class the layer shows
        Private ReadOnly Property Ds As IDataset
            Get
                Return CType(m_featureClass, IDataset)
            End Get
        End Property
        Private ReadOnly Property DsName As String Implements IDataset.Name
            Get
                Return Ds.Name
            End Get
        End Property
        Private Property DsBrowseName As String Implements IDataset.BrowseName
            Get
                Return Ds.BrowseName
            End Get
            Set(ByVal value As String)
                Ds.BrowseName = value
            End Set
        End Property
        Private ReadOnly Property DsCategory As String Implements IDataset.Category
            Get
                Return Ds.Category
            End Get
        End Property
        Private ReadOnly Property DsFullName As ESRI.ArcGIS.esriSystem.IName Implements IDataset.FullName
            Get
                Return Ds.FullName
            End Get
        End Property
        Private ReadOnly Property DsType As esriDatasetType Implements IDataset.Type
            Get
                Return Ds.Type
            End Get
        End Property
        Private ReadOnly Property DsWorkspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Ds.Workspace
            End Get
        End Property
        Private ReadOnly Property DsSubsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return Ds.Subsets
            End Get
        End Property
        Private Function DsCanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function
        Private Sub DsDelete() Implements IDataset.Delete
        End Sub
    End Class

    Public Class FeatureLayerClass
        Inherits FeatureLayer
    End Class

    ''' <summary>A group of layers.</summary>

    ''' <summary>A layer of a raster: from a raster, a raster dataset or a file path; a stretched renderer by default.</summary>
    <ProgId("esriCarto.RasterLayer")>
    Public Class RasterLayer
        Inherits LayerBase
        Implements IRasterLayer, IDataLayer, IDataset

        Private m_raster As IRaster
        Private m_path As String = ""

        Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster
            Get
                Return m_raster
            End Get
        End Property

        ''' <summary>The path of the raster dataset the layer shows.</summary>
        Public ReadOnly Property FilePath As String Implements IRasterLayer.FilePath
            Get
                Return m_path
            End Get
        End Property

        Public Property Renderer As IRasterRenderer Implements IRasterLayer.Renderer
            Get
                Return m_renderer
            End Get
            Set(ByVal value As IRasterRenderer)
                m_renderer = value
                If value IsNot Nothing AndAlso m_raster IsNot Nothing Then value.Raster = m_raster
            End Set
        End Property
        Private m_renderer As IRasterRenderer

        ''' <summary>Opens the raster dataset at this path (a folder and the dataset's name in it).</summary>
        Public Sub CreateFromFilePath(ByVal path As String) Implements IRasterLayer.CreateFromFilePath
            Dim full As String = IO.Path.GetFullPath(path)
            Dim dir As String = IO.Path.GetDirectoryName(full)
            Dim ws As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace = CType(New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory().OpenFromFile(dir, 0), ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace)
            CreateFromDataset(ws.OpenRasterDataset(IO.Path.GetFileName(full)))
            m_path = full
        End Sub

        Public Sub CreateFromDataset(ByVal dataset As IRasterDataset) Implements IRasterLayer.CreateFromDataset
            If dataset Is Nothing Then Throw New ArgumentNullException(NameOf(dataset))
            Dim ds As IDataset = CType(dataset, IDataset)
            m_path = IO.Path.Combine(ds.Workspace.PathName, ds.Name)
            If Name = "" Then Name = ds.Name
            SetRaster(dataset.CreateDefaultRaster())
        End Sub

        Public Sub CreateFromRaster(ByVal raster As IRaster) Implements IRasterLayer.CreateFromRaster
            If raster Is Nothing Then Throw New ArgumentNullException(NameOf(raster))
            SetRaster(raster)
            If DatasetOf() IsNot Nothing Then m_path = IO.Path.Combine(DatasetOf().Workspace.PathName, DatasetOf().Name)
        End Sub

        Private Sub SetRaster(ByVal raster As IRaster)
            m_raster = raster
            If m_renderer Is Nothing Then m_renderer = New RasterStretchColorRampRenderer()
            m_renderer.Raster = raster
        End Sub

        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return m_raster IsNot Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property Data As IGeoDataset
            Get
                Return TryCast(m_raster, IGeoDataset)
            End Get
        End Property

        '---- IDataset: the raster dataset the layer shows
        Private Function DatasetOf() As IDataset
            Dim bands As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection = TryCast(m_raster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
            If bands Is Nothing OrElse bands.Count = 0 Then Return Nothing
            Return TryCast(bands.Item(0).RasterDataset, IDataset)
        End Function
        Private ReadOnly Property DatasetName As String Implements IDataset.Name
            Get
                Return If(DatasetOf() Is Nothing, Name, DatasetOf().Name)
            End Get
        End Property
        Private Property DatasetBrowseName As String Implements IDataset.BrowseName
            Get
                Return DatasetName
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        Private ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "Raster Dataset"
            End Get
        End Property
        Private ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements IDataset.FullName
            Get
                Return If(DatasetOf() Is Nothing, Nothing, DatasetOf().FullName)
            End Get
        End Property
        Private ReadOnly Property DatasetType As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTRasterDataset
            End Get
        End Property
        Private ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return If(DatasetOf() Is Nothing, Nothing, DatasetOf().Workspace)
            End Get
        End Property
        Private ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return Nothing
            End Get
        End Property
        Private Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function
        Private Sub Delete() Implements IDataset.Delete
        End Sub
    End Class

    Public Class RasterLayerClass
        Inherits RasterLayer
    End Class

    ''' <summary>A layer of a TIN with its renderers (elevation, breaklines...) in drawing order.</summary>
    <ProgId("esriCarto.TinLayer")>
    Public Class TinLayer
        Inherits LayerBase
        Implements ITinLayer, IDataLayer

        Private ReadOnly m_renderers As New List(Of ITinRenderer)
        Private m_tin As ITin

        Public Property Dataset As ITin Implements ITinLayer.Dataset
            Get
                Return m_tin
            End Get
            Set(ByVal value As ITin)
                m_tin = value
                If value IsNot Nothing AndAlso Name = "" AndAlso TypeOf value Is IDataset Then Name = CType(value, IDataset).Name
                For Each r As ITinRenderer In m_renderers
                    r.Tin = value
                Next
            End Set
        End Property

        Public ReadOnly Property RendererCount As Integer Implements ITinLayer.RendererCount
            Get
                Return m_renderers.Count
            End Get
        End Property

        Public Function GetRenderer(ByVal index As Integer) As ITinRenderer Implements ITinLayer.GetRenderer
            Return m_renderers(index)
        End Function

        Public Sub AddRenderer(ByVal renderer As ITinRenderer) Implements ITinLayer.AddRenderer
            renderer.Tin = m_tin
            m_renderers.Add(renderer)
        End Sub

        Public Sub InsertRenderer(ByVal renderer As ITinRenderer, ByVal index As Integer) Implements ITinLayer.InsertRenderer
            renderer.Tin = m_tin
            m_renderers.Insert(Math.Min(index, m_renderers.Count), renderer)
        End Sub

        Public Sub DeleteRenderer(ByVal renderer As ITinRenderer) Implements ITinLayer.DeleteRenderer
            m_renderers.Remove(renderer)
        End Sub

        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return m_tin IsNot Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property Data As IGeoDataset
            Get
                Return TryCast(m_tin, IGeoDataset)
            End Get
        End Property
    End Class

    Public Class TinLayerClass
        Inherits TinLayer
    End Class

    ''' <summary>A layer of a raster catalog of a geodatabase: its table and the renderers of its rasters.</summary>
    Public Class GdbRasterCatalogLayer
        Inherits LayerBase
        Implements IGdbRasterCatalogLayer, IDataLayer

        Private m_table As ITable

        Public Property Renderers As ESRI.ArcGIS.esriSystem.IArray Implements IGdbRasterCatalogLayer.Renderers

        ''' <summary>Shows this raster catalog (its feature class or table).</summary>
        Public Sub Setup(ByVal table As ITable) Implements IGdbRasterCatalogLayer.Setup
            If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
            m_table = table
            If Name = "" AndAlso TypeOf table Is IDataset Then Name = CType(table, IDataset).Name
        End Sub

        Public ReadOnly Property Table As ITable
            Get
                Return m_table
            End Get
        End Property

        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return m_table IsNot Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property Data As IGeoDataset
            Get
                Return TryCast(m_table, IGeoDataset)
            End Get
        End Property
    End Class


    ''' <summary>A table shown in the table of contents without geometry.</summary>
    Public Class StandaloneTable
        Implements IStandaloneTable, IDataset

        Private m_table As ITable
        Private m_name As String = ""

        Public Property Name As String Implements IStandaloneTable.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Property Table As ITable Implements IStandaloneTable.Table
            Get
                Return m_table
            End Get
            Set(ByVal value As ITable)
                m_table = value
                If value IsNot Nothing AndAlso m_name = "" AndAlso TypeOf value Is IDataset Then m_name = CType(value, IDataset).Name
            End Set
        End Property

        Public ReadOnly Property Valid As Boolean Implements IStandaloneTable.Valid
            Get
                Return m_table IsNot Nothing
            End Get
        End Property

        '---- IDataset: the table shown
        Private ReadOnly Property Ds As IDataset
            Get
                Return CType(m_table, IDataset)
            End Get
        End Property
        Private ReadOnly Property DsName As String Implements IDataset.Name
            Get
                Return Ds.Name
            End Get
        End Property
        Private Property DsBrowseName As String Implements IDataset.BrowseName
            Get
                Return Ds.BrowseName
            End Get
            Set(ByVal value As String)
                Ds.BrowseName = value
            End Set
        End Property
        Private ReadOnly Property DsCategory As String Implements IDataset.Category
            Get
                Return Ds.Category
            End Get
        End Property
        Private ReadOnly Property DsFullName As ESRI.ArcGIS.esriSystem.IName Implements IDataset.FullName
            Get
                Return Ds.FullName
            End Get
        End Property
        Private ReadOnly Property DsType As esriDatasetType Implements IDataset.Type
            Get
                Return Ds.Type
            End Get
        End Property
        Private ReadOnly Property DsWorkspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Ds.Workspace
            End Get
        End Property
        Private ReadOnly Property DsSubsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return Ds.Subsets
            End Get
        End Property
        Private Function DsCanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function
        Private Sub DsDelete() Implements IDataset.Delete
        End Sub
    End Class


    ''' <summary>
    ''' A layer's selected features as a selection set: their OIDs, and a search over the table that
    ''' keeps only the selected rows. Adding to it adds to the layer's selection.
    ''' </summary>
    Friend Class LayerSelectionSet
        Implements ISelectionSet

        Private ReadOnly m_table As ITable
        Private ReadOnly m_ids As List(Of Integer)

        Friend Sub New(ByVal table As ITable, ByVal ids As List(Of Integer))
            m_table = table
            m_ids = ids
        End Sub

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return m_ids.Count
            End Get
        End Property

        Public Sub Add(ByVal OID As Integer) Implements ISelectionSet.Add
            If Not m_ids.Contains(OID) Then m_ids.Add(OID)
        End Sub

        Public ReadOnly Property IDs As IEnumIDs Implements ISelectionSet.IDs
            Get
                Return New EnumIDs(m_ids)
            End Get
        End Property

        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Cursor = New SelectedRowsCursor(m_table.Search(QueryFilter, Recycling), New HashSet(Of Integer)(m_ids))
        End Sub
    End Class

    Friend Class EnumIDs
        Implements IEnumIDs
        Private ReadOnly m_ids As List(Of Integer)
        Private m_pos As Integer
        Friend Sub New(ByVal ids As IEnumerable(Of Integer))
            m_ids = New List(Of Integer)(ids)
        End Sub
        ''' <summary>The next OID, -1 after the last.</summary>
        Public Function [Next]() As Integer Implements IEnumIDs.Next
            If m_pos >= m_ids.Count Then Return -1
            m_pos += 1
            Return m_ids(m_pos - 1)
        End Function
        Public Sub Reset() Implements IEnumIDs.Reset
            m_pos = 0
        End Sub
    End Class

    ''' <summary>The rows of a table cursor whose OIDs are selected; read only.</summary>
    Friend Class SelectedRowsCursor
        Implements ICursor, IFeatureCursor

        Private ReadOnly m_inner As ICursor
        Private ReadOnly m_ids As HashSet(Of Integer)

        Friend Sub New(ByVal inner As ICursor, ByVal ids As HashSet(Of Integer))
            m_inner = inner
            m_ids = ids
        End Sub

        Public ReadOnly Property Fields As IFields Implements ICursor.Fields, IFeatureCursor.Fields
            Get
                Return m_inner.Fields
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements ICursor.FindField, IFeatureCursor.FindField
            Return m_inner.FindField(Name)
        End Function

        Public Function NextRow() As IRow Implements ICursor.NextRow
            Dim r As IRow = m_inner.NextRow()
            While r IsNot Nothing AndAlso Not m_ids.Contains(r.OID)
                r = m_inner.NextRow()
            End While
            Return r
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return CType(NextRow(), IFeature)
        End Function
    End Class

End Namespace
