' Stand-in for ArcObjects (ESRI.ArcGIS.ArcScene, ESRI.ArcGIS.Analyst3D user interface): the scene
' application's interfaces, which the code tests for (the ArcMap stand-in is no scene
' application), and the 3D Analyst extension's raster settings, toolbar layer and layer properties.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.ArcScene

    ''' <summary>The application's default interface as a type: any application object is one.</summary>
    Public Interface Application
        Inherits IApplication
    End Interface

    Public Interface ISxApplication
    End Interface

    Public Interface ISxDocument
        ReadOnly Property Scene As ESRI.ArcGIS.Analyst3D.IScene
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Analyst3D

    Public Interface ISceneGraph
        Sub RefreshViewers()
        Sub Invalidate(ByVal obj As Object, ByVal invalidateSelection As Boolean, ByVal invalidateBounds As Boolean)
    End Interface

    Public Interface IScene
        Inherits IBasicMap
        ReadOnly Property SceneGraph As ISceneGraph
    End Interface

    Public Interface IGraphicsContainer3D
        Sub AddElement(ByVal element As IElement)
    End Interface

    ''' <summary>The 3D Analyst extension's raster analysis settings.</summary>
    Public Interface IDddEnvironment
        Function GetRasterSettings() As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
    End Interface

    ''' <summary>The surface layer chosen on the 3D Analyst toolbar.</summary>
    Public Interface IDDDToolbarEnvironment
        ReadOnly Property CurrentSelectedLayer As ILayer
    End Interface

    ''' <summary>A layer's 3D properties: its base heights and the surface they come from.</summary>
    Public Interface I3DProperties
        Property BaseOption As esriBaseOption
        Property BaseSurface As IFunctionalSurface
    End Interface

    ''' <summary>The 3D Analyst extension: enabled state and the raster settings of its options.</summary>
    Public Class DddExtension
        Inherits Extension
        Implements IDddEnvironment

        Private ReadOnly m_settings As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment = New ESRI.ArcGIS.GeoAnalyst.RasterAnalysis()

        Public Sub New()
            MyBase.New("3D Analyst")
        End Sub

        Public Function GetRasterSettings() As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment Implements IDddEnvironment.GetRasterSettings
            Return m_settings
        End Function
    End Class

    ''' <summary>
    ''' The toolbar's surface layer: the first TIN or raster layer (in table of contents order) of
    ''' the running application's focus map.
    ''' </summary>
    <ProgId("esri3DAnalystUI.DDDToolbarEnvironment")>
    Public Class DDDToolbarEnvironment
        Implements IDDDToolbarEnvironment

        Public ReadOnly Property CurrentSelectedLayer As ILayer Implements IDDDToolbarEnvironment.CurrentSelectedLayer
            Get
                Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = TryCast(New AppRef().Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                If doc Is Nothing Then Return Nothing
                For i As Integer = 0 To doc.FocusMap.LayerCount - 1
                    Dim l As ILayer = doc.FocusMap.Layer(i)
                    If TypeOf l Is ITinLayer OrElse TypeOf l Is IRasterLayer Then Return l
                Next
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>The 3D properties of a layer, as set.</summary>

End Namespace
