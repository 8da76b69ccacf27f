' Stand-in for ArcObjects (ESRI.ArcGIS.DataSourcesRaster, GeoAnalyst, SpatialAnalyst, Analyst3D surfaces,
' Geoprocessing, Geoprocessor): the interfaces and enums TelnoVik calls.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Interface IRasterProps
        Property Extent As IEnvelope
        Property Height As Integer
        Property Width As Integer
        ReadOnly Property MeanCellSize As IPnt
        Property NoDataValue As Object
        Property PixelType As rstPixelType
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IRasterBandCollection
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal Index As Integer) As IRasterBand
        Sub AppendBands(ByVal bands As IRasterBandCollection)
    End Interface

    Public Interface IPixelBlockCursor
        Sub InitByRawPixels(ByVal pRawPixels As IRawPixels, Optional ByVal blockWidth As Integer = 128, Optional ByVal blockHeight As Integer = 128)
        Function NextBlock(ByRef pTopLeftX As Integer, ByRef pTopLeftY As Integer, ByRef pWidth As Integer, ByRef pHeight As Integer) As IPixelBlock
    End Interface

    Public Interface IRasterGeometryProc
        Function Mosaic(ByVal outputName As String, ByVal outWorkspace As IWorkspace, ByVal Format As String, ByVal cellSize As Double, ByVal snapRaster As Object, ByVal Raster As IRaster) As IRasterDataset
    End Interface

    Public Interface IRasterWorkspace
        Function OpenRasterDataset(ByVal Name As String) As IRasterDataset
    End Interface

    Public Interface IRasterWorkspace2
        Inherits IRasterWorkspace
        Function CreateRasterDataset(ByVal Name As String, ByVal Format As String, ByVal Origin As IPoint, ByVal ColumnCount As Integer, ByVal RowCount As Integer, ByVal cellSizeX As Double, ByVal cellSizeY As Double, ByVal NumBands As Integer, ByVal PixelType As rstPixelType, ByVal SpatialReference As ISpatialReference, ByVal Permanent As Boolean) As IRasterDataset
    End Interface

    Public Interface ISaveAs
        Function CanSaveAs(ByVal fileFormat As String) As Boolean
        Function SaveAs(ByVal newName As String, ByVal outWorkspace As IWorkspace, ByVal Format As String) As IDataset
    End Interface

End Namespace

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Enum esriRasterEnvSettingEnum
        esriRasterEnvMinOf = 2
        esriRasterEnvMaxOf = 1
        esriRasterEnvValue = 3
        esriRasterEnvIntersectionOf = 4
        esriRasterEnvUnionOf = 5
    End Enum

    Public Interface IRasterAnalysisEnvironment
        Sub GetCellSize(ByRef envType As esriRasterEnvSettingEnum, ByRef cellSize As Object)
        Sub GetExtent(ByRef envType As esriRasterEnvSettingEnum, ByRef Extent As Object)
        Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByRef cellSizeProvider As Object = Nothing)
        Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByRef extentProvider As Object = Nothing, Optional ByRef snapRasterData As Object = Nothing)
        Property Mask As IGeoDataset
        Property OutSpatialReference As ISpatialReference
        Property OutWorkspace As IWorkspace
        Sub Reset()
        Sub SetAsNewDefaultEnvironment()
    End Interface

    Public Interface IConditionalOp
        Function Con(ByVal conditionalRaster As IGeoDataset, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As Object = Nothing) As IGeoDataset
        Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset
    End Interface

    Public Interface IMathOp
        Function Minus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
    End Interface

    ''' <summary>
    ''' This interface declares no members in this stub, while the ArcObjects IExtractionOp carries
    ''' the extraction operations itself, Polygon among them; here Polygon can be reached only
    ''' through IExtractionOp2.
    ''' </summary>
    Public Interface IExtractionOp
    End Interface

    Public Interface IConversionOp
        Function RasterDataToPolygonFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal weedOutput As Boolean) As IGeoDataset
        Function ToRasterDataset(ByVal geoDataset As IGeoDataset, ByVal outFormat As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset
    End Interface

    Public Interface IRasterImportOp
        Function ImportFromFLOAT(ByVal inFile As String, ByVal outWorkspace As IWorkspace, ByVal outName As String, Optional ByVal outFormat As String = "GRID") As IGeoDataset
    End Interface

    Public Interface IRasterMakerOp
        Function MakeConstant(ByVal constantValue As Double, ByVal isInteger As Boolean) As IGeoDataset
    End Interface

    Public Interface IFeatureClassDescriptor
        Sub Create(ByVal featureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String)
    End Interface

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst

    Public Interface ILogicalOp
        Function BooleanAnd(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function IsNull(ByVal geoDataset As IGeoDataset) As IGeoDataset
        Function LessThan(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function LessThanEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
    End Interface

    Public Interface IExtractionOp2
        Inherits ESRI.ArcGIS.GeoAnalyst.IExtractionOp
        Function Polygon(ByVal geoDataset As IGeoDataset, ByVal pPolygon As IPolygon, ByVal selectInside As Boolean) As IGeoDataset
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Analyst3D

    Public Interface IRasterSurface
        Property RasterBand As IRasterBand
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Public Enum esriGPExtentEnum
        esriGPExtentUnknown = 0
        esriGPExtentMaxOf = 1
        esriGPExtentMinOf = 2
        esriGPExtentValue = 3
    End Enum

    Public Interface IGPValue
        Function GetAsText() As String
        ReadOnly Property IsEmpty As Boolean
    End Interface

    Public Interface IGPDataType
        ReadOnly Property Name As String
        Function CreateValue(ByVal text As String) As IGPValue
    End Interface

    Public Interface IGPParameter
        ReadOnly Property Name As String
        ReadOnly Property DataType As IGPDataType
        ReadOnly Property Value As IGPValue
    End Interface

    Public Interface IGPParameterEdit
        Inherits IGPParameter
        Shadows Property Value As IGPValue
    End Interface

    Public Interface IGPMessage
        ReadOnly Property Description As String
        ReadOnly Property ErrorCode As Integer
    End Interface

    Public Interface IGPMessages
        ReadOnly Property Count As Integer
        Function GetMessage(ByVal Index As Integer) As IGPMessage
    End Interface

    Public Interface IGPEnvironment
        ReadOnly Property Name As String
        Property Value As IGPValue
    End Interface

    Public Interface IGPEnvironmentManager
        Function FindEnvironment(ByVal Name As String) As IGPEnvironment
        Sub PutEnvVariant(ByVal environment As IGPEnvironment, ByVal value As Object)
    End Interface

    Public Interface IGPComHelper
        ReadOnly Property EnvironmentManager As IGPEnvironmentManager
    End Interface

    Public Interface IGPTool
        ReadOnly Property Name As String
        ReadOnly Property ParameterInfo As IArray
        Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Sub Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
    End Interface

    Public Interface IGPExtent
        Inherits IGPValue
        Sub SetExtent(ByVal extentType As esriGPExtentEnum, Optional ByVal extentDataset As Object = Nothing, Optional ByVal snapDataset As Object = Nothing)
    End Interface

    Public Interface IGPCoordinateSystem
        Inherits IGPValue
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IGPSpatialReference
        Inherits IGPValue
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IGeoProcessorSettings
        Property OverwriteOutput As Boolean
        Property AddOutputsToMap As Boolean
    End Interface

    Public Interface IGPUtilities
        Function GetUnQualifiedCatalogPath(ByVal Value As IGPValue) As String
        Function QualifyOutputCatalogPath(ByVal catalogPath As String) As String
        Function MakeDataElementFromNameObject(ByVal Name As IName) As IDataElement
        Function MakeGPValueFromObject(ByVal inputObject As Object) As IGPValue
        Function OpenDatasetFromLocation(ByVal catalogPath As String) As IDataset
        Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geoprocessor

    ''' <summary>A tool run by the Geoprocessor: its name and its parameters in order.</summary>
    Public Interface IGPProcess
    End Interface

End Namespace
