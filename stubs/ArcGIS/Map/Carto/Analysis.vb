' Stand-in for ArcObjects (ESRI.ArcGIS.Carto, ESRI.ArcGIS.CartoUI): the feature index for
' nearest-feature queries, table histograms, the invalid area, the document's default symbols and
' the basic geoprocessor (clip, dissolve). Geometry work is handed on to NetTopologySuite.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Public Interface IFeatureIndex2
        Property FeatureClass As IFeatureClass
        WriteOnly Property OutputSpatialReference(ByVal fieldName As String) As ISpatialReference
        Sub Index(ByVal trackCancel As ITrackCancel, ByVal extent As IEnvelope)
    End Interface

    Public Interface IIndexQuery2
        Sub NearestFeature(ByVal location As IGeometry, ByRef featureID As Integer, ByRef distance As Double)
    End Interface

    ''' <summary>
    ''' The features of a class within an extent, indexed (NetTopologySuite STR tree) for nearest-feature
    ''' queries; featureID is -1 when the index holds none.
    ''' </summary>
    Public Class FeatureIndex
        Implements IFeatureIndex2, IIndexQuery2

        Private m_tree As NetTopologySuite.Index.Strtree.STRtree(Of KeyValuePair(Of Integer, NetTopologySuite.Geometries.Geometry))

        Public Property FeatureClass As IFeatureClass Implements IFeatureIndex2.FeatureClass

        Public WriteOnly Property OutputSpatialReference(ByVal fieldName As String) As ISpatialReference Implements IFeatureIndex2.OutputSpatialReference
            Set(ByVal value As ISpatialReference)
            End Set
        End Property

        Public Sub Index(ByVal trackCancel As ITrackCancel, ByVal extent As IEnvelope) Implements IFeatureIndex2.Index
            If FeatureClass Is Nothing Then Throw New InvalidOperationException("FeatureClass is not set.")
            m_tree = New NetTopologySuite.Index.Strtree.STRtree(Of KeyValuePair(Of Integer, NetTopologySuite.Geometries.Geometry))()
            Dim env As NetTopologySuite.Geometries.Envelope = Nothing
            If extent IsNot Nothing AndAlso Not extent.IsEmpty Then env = New NetTopologySuite.Geometries.Envelope(extent.XMin, extent.XMax, extent.YMin, extent.YMax)
            Dim cur As IFeatureCursor = FeatureClass.Search(Nothing, False)
            Dim f As IFeature = cur.NextFeature()
            While f IsNot Nothing
                If trackCancel IsNot Nothing AndAlso Not trackCancel.Continue() Then Exit While
                Dim shp As IGeometry = f.ShapeCopy
                If shp IsNot Nothing AndAlso Not shp.IsEmpty Then
                    Dim g As NetTopologySuite.Geometries.Geometry = GeometryConvert.ToNts(shp)
                    If env Is Nothing OrElse env.Intersects(g.EnvelopeInternal) Then
                        m_tree.Insert(g.EnvelopeInternal, New KeyValuePair(Of Integer, NetTopologySuite.Geometries.Geometry)(f.OID, g))
                    End If
                End If
                f = cur.NextFeature()
            End While
            m_tree.Build()
        End Sub

        Public Sub NearestFeature(ByVal location As IGeometry, ByRef featureID As Integer, ByRef distance As Double) Implements IIndexQuery2.NearestFeature
            If m_tree Is Nothing Then Throw New InvalidOperationException("Index was not called.")
            featureID = -1
            distance = 0
            Dim g As NetTopologySuite.Geometries.Geometry = GeometryConvert.ToNts(location)
            Dim best As Double = Double.MaxValue
            For Each kv In m_tree.Query(New NetTopologySuite.Geometries.Envelope(Double.MinValue, Double.MaxValue, Double.MinValue, Double.MaxValue))
                Dim d As Double = kv.Value.Distance(g)
                If d < best Then best = d : featureID = kv.Key
            Next
            If featureID <> -1 Then distance = best
        End Sub
    End Class

    Public Class FeatureIndexClass
        Inherits FeatureIndex
    End Class

    Public Interface ITableHistogram
        Property Field As String
        Property Table As ITable
    End Interface

    ''' <summary>The distinct values of a table's numeric field, ascending, and how often each occurs.</summary>
    Public Class TableHistogram
        Implements ITableHistogram, ESRI.ArcGIS.CartoUI.IHistogram

        Public Property Field As String = "" Implements ITableHistogram.Field
        Public Property Table As ITable Implements ITableHistogram.Table

        Public Sub GetHistogram(ByRef doubleArrayValues As Object, ByRef longArrayFrequencies As Object) Implements ESRI.ArcGIS.CartoUI.IHistogram.GetHistogram
            If Table Is Nothing Then Throw New InvalidOperationException("Table is not set.")
            Dim idx As Integer = Table.FindField(Field)
            If idx < 0 Then Throw New ArgumentException("No field " & Field)
            Dim counts As New SortedDictionary(Of Double, Integer)
            Dim cur As ICursor = Table.Search(Nothing, False)
            Dim r As IRow = cur.NextRow()
            While r IsNot Nothing
                Dim v As Object = r.Value(idx)
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                    Dim d As Double = Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
                    Dim n As Integer
                    counts.TryGetValue(d, n)
                    counts(d) = n + 1
                End If
                r = cur.NextRow()
            End While
            doubleArrayValues = counts.Keys.ToArray()
            longArrayFrequencies = counts.Values.ToArray()
        End Sub
    End Class

    Public Interface IInvalidArea
        Property Display As IDisplay
        Sub Add(ByVal geometry As Object)
        Sub Invalidate(ByVal screenCache As Short)
    End Interface

    ''' <summary>The area of a display to redraw: the envelopes added to it.</summary>
    Public Class InvalidArea
        Implements IInvalidArea

        Public ReadOnly Property Areas As New List(Of Object)
        Public Property Display As IDisplay Implements IInvalidArea.Display

        Public Sub Add(ByVal geometry As Object) Implements IInvalidArea.Add
            Areas.Add(geometry)
        End Sub

        Public Sub Invalidate(ByVal screenCache As Short) Implements IInvalidArea.Invalidate
            Areas.Clear()
        End Sub
    End Class

    Public Class InvalidAreaClass
        Inherits InvalidArea
    End Class

    Public Interface IBasicDocumentDefaultSymbols
        ReadOnly Property FillSymbol As IFillSymbol
        ReadOnly Property LineSymbol As ILineSymbol
        ReadOnly Property MarkerSymbol As IMarkerSymbol
    End Interface

End Namespace

Namespace ESRI.ArcGIS.CartoUI

    Public Interface IHistogram
        Sub GetHistogram(ByRef doubleArrayValues As Object, ByRef longArrayFrequencies As Object)
    End Interface

    Public Class TableHistogramClass
        Inherits ESRI.ArcGIS.Carto.TableHistogram
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Public Interface IBasicGeoprocessor
        Function Clip(ByVal inputTable As ITable, ByVal useSelectedInput As Boolean, ByVal clipTable As ITable, ByVal useSelectedClip As Boolean, ByVal tolerance As Double, ByVal outputName As IFeatureClassName) As IFeatureClass
        Function Dissolve(ByVal inputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable
    End Interface

    Public Class BasicGeoprocessor
        Implements IBasicGeoprocessor

        Public Function Clip(ByVal inputTable As ITable, ByVal useSelectedInput As Boolean, ByVal clipTable As ITable, ByVal useSelectedClip As Boolean, ByVal tolerance As Double, ByVal outputName As IFeatureClassName) As IFeatureClass Implements IBasicGeoprocessor.Clip
            Throw New NotImplementedException()
        End Function

        Public Function Dissolve(ByVal inputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable Implements IBasicGeoprocessor.Dissolve
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
