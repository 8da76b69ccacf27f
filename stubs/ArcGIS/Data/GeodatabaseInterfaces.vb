' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase): the interfaces and enums TelnoVik calls
' (workspaces, datasets, tables, feature classes, rows, cursors, filters, and the raster, TIN and
' surface interfaces that live in this namespace).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriDatasetType
        esriDTAny = 1
        esriDTContainer = 2
        esriDTGeo = 3
        esriDTFeatureDataset = 4
        esriDTFeatureClass = 5
        esriDTPlanarGraph = 6
        esriDTGeometricNetwork = 7
        esriDTTopology = 8
        esriDTText = 9
        esriDTTable = 10
        esriDTRelationshipClass = 11
        esriDTRasterDataset = 12
        esriDTRasterBand = 13
        esriDTTin = 14
        esriDTCadDrawing = 15
        esriDTRasterCatalog = 16
        esriDTToolbox = 17
        esriDTTool = 18
        esriDTNetworkDataset = 19
        esriDTTerrain = 20
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace = 0
        esriLocalDatabaseWorkspace = 1
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
        esriFTSimpleJunction = 7
        esriFTSimpleEdge = 8
        esriFTComplexJunction = 9
        esriFTComplexEdge = 10
        esriFTAnnotation = 11
        esriFTCoverageAnnotation = 12
        esriFTDimension = 13
        esriFTRasterCatalogItem = 14
    End Enum

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
        esriFieldTypeRaster = 9
        esriFieldTypeGUID = 10
        esriFieldTypeGlobalID = 11
        esriFieldTypeXML = 12
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelUndefined = 0
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelIndexIntersects = 3
        esriSpatialRelTouches = 4
        esriSpatialRelOverlaps = 5
        esriSpatialRelCrosses = 6
        esriSpatialRelWithin = 7
        esriSpatialRelContains = 8
        esriSpatialRelRelation = 9
    End Enum

    Public Enum esriJoinType
        esriLeftOuterJoin = 0
        esriLeftInnerJoin = 1
    End Enum

    Public Enum esriRelCardinality
        esriRelCardinalityOneToOne = 1
        esriRelCardinalityOneToMany = 2
        esriRelCardinalityManyToMany = 3
    End Enum

    Public Enum esriSelectionType
        esriSelectionTypeIDSet = 1
        esriSelectionTypeSnapshot = 2
        esriSelectionTypeHybrid = 3
    End Enum

    Public Enum esriSelectionOption
        esriSelectionOptionNormal = 1
        esriSelectionOptionOnlyOne = 2
        esriSelectionOptionEmpty = 3
    End Enum

    Public Enum rstPixelType
        PT_U1 = 0
        PT_U2 = 1
        PT_U4 = 2
        PT_UCHAR = 3
        PT_CHAR = 4
        PT_USHORT = 5
        PT_SHORT = 6
        PT_ULONG = 7
        PT_LONG = 8
        PT_FLOAT = 9
        PT_DOUBLE = 10
        PT_COMPLEX = 11
        PT_DCOMPLEX = 12
        PT_CSHORT = 13
        PT_CLONG = 14
        PT_UNKNOWN = -1
    End Enum

    Public Enum esriRasterizationType
        esriDegreeSlopeAsRaster = 0
        esriPercentageSlopeAsRaster = 1
        esriDegreeAspectAsRaster = 2
        esriElevationAsRaster = 3
        esriHillShadeAsRaster = 4
    End Enum

    Public Enum esriPlaneReferenceType
        esriPlaneReferenceAbove = 0
        esriPlaneReferenceBelow = 1
    End Enum

    Public Enum esriBaseOption
        esriBaseExpression = 0
        esriBaseSurface = 1
        esriBaseShape = 2
    End Enum

    Public Enum esriTinBoundType
        esriTinUniqueValue = 2
    End Enum

    Public Enum esriTinEdgeType
        esriTinRegularEdge = 0
        esriTinSoftEdge = 1
        esriTinHardEdge = 2
    End Enum

    Public Enum esriTinElementType
        esriTinNode = 0
        esriTinEdge = 1
        esriTinTriangle = 2
    End Enum

    Public Enum esriTinSelectionType
        esriTinSelectionNew = 0
        esriTinSelectionAdd = 1
        esriTinSelectionSubtract = 2
        esriTinCompletelyWithin = 3
        esriTinPartiallyWithin = 4
    End Enum

    Public Enum esriTinSurfaceType
        esriTinMassPoint = 18
        esriTinHardLine = 1
        esriTinSoftLine = 9
        esriTinHardClip = 2
        esriTinSoftClip = 10
        esriTinHardErase = 3
        esriTinSoftErase = 11
        esriTinHardReplace = 4
        esriTinSoftReplace = 12
        esriTinHardValueFill = 5
        esriTinSoftValueFill = 13
        esriTinZLessHardLine = 6
        esriTinZLessSoftLine = 14
        esriTinMask = 13
    End Enum

    '---------------- workspaces

    Public Interface IWorkspaceFactory
        Function Create(ByVal parentDirectory As String, ByVal Name As String, ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName
        Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
        Function IsWorkspace(ByVal fileName As String) As Boolean
        ReadOnly Property WorkspaceType As esriWorkspaceType
    End Interface

    ''' <summary>
    ''' IWorkspaceFactory2 declares no members of its own in this stub, unlike ArcObjects, where it
    ''' adds methods to IWorkspaceFactory such as ReadConnectionPropertiesFromFile. Code can only
    ''' cast to it here and call the inherited members.
    ''' </summary>
    Public Interface IWorkspaceFactory2
        Inherits IWorkspaceFactory
    End Interface

    ''' <summary>
    ''' IWorkspace carries only three members in this stub. ArcObjects' IWorkspace also has members
    ''' such as Type, ConnectionProperties and ExecuteSQL, and none of them can be called through
    ''' this interface.
    ''' </summary>
    Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property WorkspaceFactory As IWorkspaceFactory
        ReadOnly Property Datasets(ByVal DatasetType As esriDatasetType) As IEnumDataset
    End Interface

    Public Interface IWorkspaceEdit
        Sub StartEditing(ByVal withUndoRedo As Boolean)
        Sub StopEditing(ByVal saveEdits As Boolean)
        Sub StartEditOperation()
        Sub StopEditOperation()
        Sub AbortEditOperation()
        Function IsBeingEdited() As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass
        Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable
        Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
        Function OpenTable(ByVal Name As String) As ITable
        Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset
        Function CreateQueryDef() As IQueryDef
    End Interface

    Public Interface IWorkspaceName
        Property PathName As String
        Property WorkspaceFactoryProgID As String
        ReadOnly Property WorkspaceFactory As IWorkspaceFactory
    End Interface

    Public Interface IDatasetName
        Property Name As String
        Property WorkspaceName As IWorkspaceName
    End Interface

    Public Interface IFeatureClassName
        Property FeatureDatasetName As IDatasetName
        Property FeatureType As esriFeatureType
        Property ShapeFieldName As String
        Property ShapeType As esriGeometryType
    End Interface

    Public Interface IDataElement
        Property CatalogPath As String
    End Interface

    '---------------- datasets

    Public Interface IDataset
        ReadOnly Property Name As String
        Property BrowseName As String
        ReadOnly Property Category As String
        ReadOnly Property FullName As IName
        ReadOnly Property Type As esriDatasetType
        ReadOnly Property Workspace As IWorkspace
        ReadOnly Property Subsets As IEnumDataset
        Function CanDelete() As Boolean
        Sub Delete()
    End Interface

    Public Interface IEnumDataset
        Function [Next]() As IDataset
        Sub Reset()
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IGeoDatasetSchemaEdit
        ReadOnly Property CanAlterSpatialReference As Boolean
        Sub AlterSpatialReference(ByVal spatialReference As ISpatialReference)
    End Interface

    Public Interface IFeatureDataset
        Inherits IDataset
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass
    End Interface

    Public Interface IFeatureClassContainer
        ReadOnly Property ClassCount As Integer
        ReadOnly Property [Class](ByVal Index As Integer) As IFeatureClass
        ReadOnly Property ClassByName(ByVal Name As String) As IFeatureClass
    End Interface

    '---------------- fields

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
        ReadOnly Property IsNullable As Boolean
        ReadOnly Property Required As Boolean
        ReadOnly Property Editable As Boolean
        ReadOnly Property GeometryDef As IGeometryDef
        ReadOnly Property VarType As Integer
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        Shadows Property Name As String
        Shadows Property AliasName As String
        Shadows Property Type As esriFieldType
        Shadows Property Length As Integer
        Shadows Property Precision As Integer
        Shadows Property Scale As Integer
        Shadows Property IsNullable As Boolean
        Shadows Property Required As Boolean
        Shadows Property Editable As Boolean
        Shadows Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        Sub AddField(ByVal Field As IField)
        Sub DeleteField(ByVal Field As IField)
    End Interface

    Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property HasZ As Boolean
        ReadOnly Property HasM As Boolean
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property GridCount As Integer
    End Interface

    Public Interface IGeometryDefEdit
        Inherits IGeometryDef
        Shadows Property GeometryType As esriGeometryType
        Shadows Property HasZ As Boolean
        Shadows Property HasM As Boolean
        Shadows Property SpatialReference As ISpatialReference
        Shadows Property GridCount As Integer
    End Interface

    '---------------- classes, tables, feature classes

    Public Interface IClass
        ReadOnly Property Fields As IFields
        ReadOnly Property OIDFieldName As String
        Function FindField(ByVal Name As String) As Integer
        Sub AddField(ByVal Field As IField)
        Sub DeleteField(ByVal Field As IField)
    End Interface

    Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName As String
    End Interface

    Public Interface ITable
        Inherits IClass
        Function CreateRow() As IRow
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Insert(ByVal useBuffering As Boolean) As ICursor
        Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer
        Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter)
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property FeatureType As esriFeatureType
        ReadOnly Property FeatureDataset As IFeatureDataset
        Function CreateFeature() As IFeature
        Function GetFeature(ByVal ID As Integer) As IFeature
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Update(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor
        Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Public Interface IFeatureClassLoad
        Property LoadOnlyMode As Boolean
    End Interface

    ''' <summary>
    ''' ITableWrite2 is empty in this stub, so none of the row-writing methods ArcObjects gives it
    ''' can be called. Code can only test for the interface or cast to it.
    ''' </summary>
    Public Interface ITableWrite2
    End Interface

    '---------------- rows and features

    Public Interface IRowBuffer
        Property Value(ByVal Index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property OID As Integer
        ReadOnly Property Table As ITable
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface IObject
        Inherits IRow
        ReadOnly Property [Class] As IObjectClass
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property FeatureType As esriFeatureType
    End Interface

    Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape As IGeometry
    End Interface

    Public Interface IFeatureEdit
        Sub DeleteSet(ByVal features As ISet)
    End Interface

    Public Interface IEnumFeature
        Function [Next]() As IFeature
        Sub Reset()
    End Interface

    ''' <summary>
    ''' ICursor has only Fields, FindField and NextRow here. In ArcObjects it also has InsertRow,
    ''' UpdateRow, DeleteRow and Flush, so the cursors from ITable.Insert and ITable.Update can only
    ''' be read through this stub.
    ''' </summary>
    Public Interface ICursor
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
        Function NextRow() As IRow
    End Interface

    ''' <summary>
    ''' IFeatureCursor is limited in the same way: ArcObjects' InsertFeature, UpdateFeature,
    ''' DeleteFeature and Flush are absent, so only NextFeature reading is possible through this
    ''' stub.
    ''' </summary>
    Public Interface IFeatureCursor
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
        Function NextFeature() As IFeature
    End Interface

    '---------------- filters, selections, sorting, queries, relationships

    Public Interface IQueryFilter
        Property WhereClause As String
        Property SubFields As String
        Property OutputSpatialReference(ByVal FieldName As String) As ISpatialReference
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
        Sub Add(ByVal OID As Integer)
        ReadOnly Property IDs As IEnumIDs
    End Interface

    Public Interface IEnumIDs
        Function [Next]() As Integer
        Sub Reset()
    End Interface

    Public Interface ITableSort
        Property Fields As String
        Property Table As ITable
        Property QueryFilter As IQueryFilter
        Sub Sort(ByVal TrackCancel As ITrackCancel)
        ReadOnly Property Rows As ICursor
    End Interface

    Public Interface IQueryDef
        Property Tables As String
        Property SubFields As String
        Property WhereClause As String
        Function Evaluate() As ICursor
    End Interface

    Public Interface IRelationshipClass
        Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ISet
    End Interface

    Public Interface IMemoryRelationshipClassFactory
        Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginForeignKey As String, ByVal DestinationClass As IObjectClass, ByVal DestinationForeignKey As String, ByVal forwardLabel As String, ByVal backwardLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass
    End Interface

    '---------------- rasters

    Public Interface IPnt
        Property X As Double
        Property Y As Double
        Sub SetCoords(ByVal dx As Double, ByVal dy As Double)
    End Interface

    ''' <summary>
    ''' IRaster declares no members in this stub, unlike ArcObjects, where it has members such as
    ''' CreateCursor and ResampleMethod. A raster here can only be passed along or cast.
    ''' </summary>
    Public Interface IRaster
    End Interface

    Public Interface IRasterDataset
        ReadOnly Property CompleteName As String
        ReadOnly Property Format As String
        Function CreateDefaultRaster() As IRaster
    End Interface

    Public Interface IRasterStatistics
        ReadOnly Property Maximum As Double
        ReadOnly Property Minimum As Double
        ReadOnly Property Mean As Double
        ReadOnly Property StandardDeviation As Double
    End Interface

    Public Interface IRasterBand
        ReadOnly Property RasterDataset As IRasterDataset
        ReadOnly Property Statistics As IRasterStatistics
        ReadOnly Property AttributeTable As ITable
        Sub HasTable(ByRef HasTable As Boolean)
    End Interface

    Public Interface IPixelBlock
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
        Function GetVal(ByVal plane As Integer, ByVal X As Integer, ByVal Y As Integer) As Object
    End Interface

    Public Interface IPixelBlock3
        Inherits IPixelBlock
        Function GetNoDataMaskVal(ByVal plane As Integer, ByVal X As Integer, ByVal Y As Integer) As Object
        Function PixelDataByRef(ByVal plane As Integer) As Object
    End Interface

    Public Interface IRawPixels
        Function AcquireCache() As Object
        Sub ReturnCache(ByVal cache As Object)
        Function CreatePixelBlock(ByVal Size As IPnt) As IPixelBlock
        Sub Read(ByVal tlc As IPnt, ByVal block As IPixelBlock)
        Sub Write(ByVal tlc As IPnt, ByVal block As IPixelBlock)
    End Interface

    Public Interface IRasterCatalog
        ReadOnly Property NameFieldIndex As Integer
        ReadOnly Property RasterFieldIndex As Integer
    End Interface

    Public Interface IRasterCatalogHelper
        Sub UpdateFootprint(ByVal rasterCatalog As IRasterCatalog)
        Sub UpdateFootprintSpatialReference(ByVal rasterCatalog As IRasterCatalog)
    End Interface

    Public Interface IRasterWorkspaceEx
        Function OpenRasterCatalog(ByVal Name As String) As IRasterCatalog
    End Interface

    '---------------- surfaces and TINs

    Public Interface ISurface
        Function GetElevation(ByVal pPoint As IPoint) As Double
        Function Z(ByVal X As Double, ByVal Y As Double) As Double
        Function IsVoidZ(ByVal Z As Double) As Boolean
        Sub InterpolateShape(ByVal pShape As IGeometry, ByRef ppOutShape As IGeometry, Optional ByRef pStepSize As Object = Nothing)
    End Interface

    Public Interface IFunctionalSurface
        Function Z(ByVal X As Double, ByVal Y As Double) As Double
    End Interface

    Public Interface ITinSurface
        Inherits ISurface
        Sub GetPartialVolumeAndArea(ByVal reference As Double, ByVal Type As esriPlaneReferenceType, ByVal pTriangles As IEnumTinTriangle, ByRef pVolume As Double, ByRef pArea As Double, ByRef pProjectedArea As Double)
        Sub QueryPixelBlock(ByVal xOrigin As Double, ByVal yOrigin As Double, ByVal xPixelInterval As Double, ByVal yPixelInterval As Double, ByVal Type As esriRasterizationType, ByVal NodataValue As Object, ByVal pixelBlock As Object)
    End Interface

    Public Interface ITinElement
        ReadOnly Property Index As Integer
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property TagValue As Integer
    End Interface

    Public Interface ITinNode
        Inherits ITinElement
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
        ReadOnly Property Z As Double
    End Interface

    Public Interface ITinEdge
        Inherits ITinElement
        ReadOnly Property FromNode As ITinNode
        ReadOnly Property ToNode As ITinNode
        ReadOnly Property Type As esriTinEdgeType
    End Interface

    Public Interface ITinTriangle
        Inherits ITinElement
        ReadOnly Property Node(ByVal Index As Integer) As ITinNode
        Sub QueryCentroid(ByVal pCentroid As IPoint)
    End Interface

    Public Interface ITinFeatureSeed
        Property UseTagValue As Boolean
    End Interface

    Public Interface ITinFilter
    End Interface

    Public Interface ITinValueFilter
        Inherits ITinFilter
        Property ActiveBound As esriTinBoundType
        Property UniqueValue As Double
    End Interface

    Public Interface IEnumTinNode
        Sub QueryNext(ByVal pNode As ITinNode)
        Sub Reset()
    End Interface

    Public Interface IEnumTinTriangle
        Sub QueryNext(ByVal pTriangle As ITinTriangle)
        Function NextTriangleStripIndices(ByVal maxStripSize As Integer) As ILongArray
        Sub Reset()
    End Interface

    Public Interface ITinPolygon
        ReadOnly Property AsTriangles As IEnumTinTriangle
    End Interface

    Public Interface ITin
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property IsEmpty As Boolean
    End Interface

    Public Interface ITinAdvanced
        Inherits ITin
        Sub Init(ByVal tinFileName As String)
        ReadOnly Property TriangleCount As Integer
        ReadOnly Property ProcessCancelled As Boolean
        Property TrackCancel As ITrackCancel
        Sub QueryTriangle(ByVal Index As Integer, ByVal pTriangle As ITinTriangle)
        Function ExtractPolygon(ByVal pSeed As ITinElement, ByVal pFilter As ITinFilter, ByVal bUseTagValue As Boolean) As ITinPolygon
    End Interface

    Public Interface ITinAdvanced2
        Inherits ITinAdvanced
        Function GenerateUniqueTagValue(ByVal elementType As esriTinElementType) As Integer
        Sub QueryElementAsGeometry(ByVal elementType As esriTinElementType, ByVal Index As Integer, ByVal pGeometry As IGeometry)
        Sub QueryNearestEdge(ByVal pPoint As IPoint, ByVal pEdge As ITinEdge, ByRef pbHardEdge As Boolean)
    End Interface

    Public Interface ITinEdit
        Sub InitNew(ByVal pExtent As IEnvelope)
        Sub SetSpatialReference(ByVal pSpatialReference As ISpatialReference)
        Sub AddFromFeatureClass(ByVal pFeatureClass As IFeatureClass, ByVal pFilter As IQueryFilter, ByVal pHeightField As IField, ByVal pTagValueField As IField, ByVal Type As esriTinSurfaceType, Optional ByRef pbUseShapeZ As Object = Nothing)
        Sub AddShape(ByVal pShape As IGeometry, ByVal Type As esriTinSurfaceType, ByVal tagValue As Integer, Optional ByRef pbUseShapeZ As Object = Nothing)
        Sub AddShapeZ(ByVal pShape As IGeometry, ByVal Type As esriTinSurfaceType, ByVal tagValue As Integer, Optional ByRef pbUseShapeZ As Object = Nothing)
        ReadOnly Property IsInEditMode As Boolean
        Function StartEditing() As Boolean
        Sub StopEditing(ByVal saveEdits As Boolean)
        Sub Save()
        Sub SaveAs(ByVal tinName As String, Optional ByRef pbOverwrite As Object = Nothing)
        Sub SetEdgeType(ByVal Index As Integer, ByVal Type As esriTinEdgeType)
        Sub SetTriangleInsideDataArea(ByVal Index As Integer)
        Sub SetTriangleOutsideDataArea(ByVal Index As Integer)
    End Interface

    Public Interface ITinFeatureEdit
        ReadOnly Property IsInMemoryEditMode As Boolean
        Sub StartInMemoryEditing()
        Sub AddPolygonZ(ByVal pPolygon As IPolygon, ByVal edgeType As esriTinEdgeType, ByVal tagValue As Integer, ByVal NodeTagValue As Integer, ByVal bAddAsNodes As Integer, ByVal pSeed As ITinTriangle)
    End Interface

    Public Interface ITinSelection
        Sub ClearSelection(ByVal elementType As esriTinElementType)
        Function GetSelection(ByVal elementType As esriTinElementType) As Object
        Function IsSelected(ByVal Index As Integer, ByVal elementType As esriTinElementType) As Boolean
        Sub SetSelected(ByVal Index As Integer, ByVal elementType As esriTinElementType, ByVal bSelect As Boolean)
        Function SelectedElementCount(ByVal elementType As esriTinElementType) As Integer
        Sub SelectByArea(ByVal elementType As esriTinElementType, ByVal pArea As IPolygon, Optional ByVal bPartialAllowed As Boolean = False, Optional ByVal bUseTagFilter As Boolean = False, Optional ByVal selType As esriTinSelectionType = esriTinSelectionType.esriTinSelectionNew)
    End Interface

End Namespace
