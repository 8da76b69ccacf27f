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

        ''' <summary>
        ''' The value set here is discarded, and the spatial reference is never stored or applied,
        ''' so the index and the distances NearestFeature gives stay in the shapes' own coordinates;
        ''' in ArcObjects this property sets the spatial reference the index's output is given in.
        ''' </summary>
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

        ''' <summary>
        ''' In this stub, Invalidate only empties Areas and ignores both screenCache and Display, so
        ''' nothing is redrawn; in ArcObjects, Invalidate has the display redraw the added areas in
        ''' the given screen cache.
        ''' </summary>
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

    ''' <summary>
    ''' Clip and dissolve of feature classes (a feature layer stands for its feature class and
    ''' selection). The output feature class is made in the workspace the output name gives, or in
    ''' the input's workspace, with the input's fields. Geometry work is NetTopologySuite's.
    ''' </summary>
    Public Class BasicGeoprocessor
        Implements IBasicGeoprocessor

        ''' <summary>The features of a table or layer (only the selected ones when asked and it is a layer).</summary>
        Private Shared Function Rows(ByVal table As ITable, ByVal useSelected As Boolean) As List(Of IFeature)
            Dim result As New List(Of IFeature)
            Dim cur As ICursor
            If useSelected AndAlso TypeOf table Is IFeatureSelection Then
                CType(table, IFeatureSelection).SelectionSet.Search(Nothing, False, cur)
            Else
                cur = table.Search(Nothing, False)
            End If
            Dim r As IRow = cur.NextRow()
            While r IsNot Nothing
                Dim f As IFeature = TryCast(r, IFeature)
                If f Is Nothing Then Throw New ArgumentException("The table has no shapes.")
                result.Add(f)
                r = cur.NextRow()
            End While
            Return result
        End Function

        Private Shared Function FeatureClassOf(ByVal table As ITable) As IFeatureClass
            If TypeOf table Is IFeatureLayer Then Return CType(table, IFeatureLayer).FeatureClass
            Return CType(table, IFeatureClass)
        End Function

        ''' <summary>A new feature class with the input's fields, named and placed as the output name says.</summary>
        Private Shared Function CreateOutput(ByVal input As IFeatureClass, ByVal outputName As IDatasetName, ByVal defaultName As String) As IFeatureClass
            Dim ws As IFeatureWorkspace
            If outputName IsNot Nothing AndAlso outputName.WorkspaceName IsNot Nothing Then
                Dim wn As IWorkspaceName = outputName.WorkspaceName
                ws = CType(wn.WorkspaceFactory.OpenFromFile(wn.PathName, 0), IFeatureWorkspace)
            Else
                ws = CType(CType(input, IDataset).Workspace, IFeatureWorkspace)
            End If
            Dim name As String = If(outputName IsNot Nothing AndAlso Not String.IsNullOrEmpty(outputName.Name), outputName.Name, defaultName)
            Return ws.CreateFeatureClass(name, input.Fields, Nothing, Nothing, esriFeatureType.esriFTSimple, input.ShapeFieldName, "")
        End Function

        Private Shared Sub CopyAttributes(ByVal source As IFeature, ByVal target As IFeature)
            Dim flds As IFields = source.Fields
            For k As Integer = 0 To flds.FieldCount - 1
                Dim fld As IField = flds.Field(k)
                If fld.Type = esriFieldType.esriFieldTypeOID OrElse fld.Type = esriFieldType.esriFieldTypeGeometry Then Continue For
                Dim j As Integer = target.Fields.FindField(fld.Name)
                If j >= 0 Then target.Value(j) = source.Value(k)
            Next
        End Sub

        ''' <summary>Each input feature cut to the union of the clip features; features outside are left out.</summary>
        Public Function Clip(ByVal inputTable As ITable, ByVal useSelectedInput As Boolean, ByVal clipTable As ITable, ByVal useSelectedClip As Boolean, ByVal tolerance As Double, ByVal outputName As IFeatureClassName) As IFeatureClass Implements IBasicGeoprocessor.Clip
            ' The tolerance argument is never read here, so no cluster tolerance is applied to the
            ' clip; in ArcObjects, Clip uses this value as the clip's tolerance.
            Dim input As IFeatureClass = FeatureClassOf(inputTable)
            Dim clipParts = Rows(clipTable, useSelectedClip).Where(Function(f) f.Shape IsNot Nothing AndAlso Not f.Shape.IsEmpty).Select(Function(f) GeometryConvert.ToNts(f.ShapeCopy)).ToList()
            If clipParts.Count = 0 Then Throw New ArgumentException("The clip features have no shapes.")
            Dim clipArea As NetTopologySuite.Geometries.Geometry = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(clipParts)
            Dim output As IFeatureClass = CreateOutput(input, TryCast(outputName, IDatasetName), CType(input, IDataset).Name & "_Clip")
            Dim dimension As esriGeometryDimension = If(input.ShapeType = esriGeometryType.esriGeometryPolygon, esriGeometryDimension.esriGeometry2Dimension, If(input.ShapeType = esriGeometryType.esriGeometryPoint, esriGeometryDimension.esriGeometry0Dimension, esriGeometryDimension.esriGeometry1Dimension))
            For Each f As IFeature In Rows(inputTable, useSelectedInput)
                Dim shp As IGeometry = f.ShapeCopy
                If shp Is Nothing OrElse shp.IsEmpty Then Continue For
                Dim cut As NetTopologySuite.Geometries.Geometry = GeometryConvert.ToNts(shp).Intersection(clipArea)
                If cut.IsEmpty Then Continue For
                Dim g As IGeometry = GeometryConvert.FromNts(cut, dimension, False)
                g.SpatialReference = shp.SpatialReference
                Dim nf As IFeature = output.CreateFeature()
                CopyAttributes(f, nf)
                nf.Shape = g
                nf.Store()
            Next
            Return output
        End Function

        ''' <summary>
        ''' One feature per value of the dissolve field: the union of the shapes with that value. The other
        ''' attributes are those of the value's first feature (summaryFields is not evaluated).
        ''' </summary>
        Public Function Dissolve(ByVal inputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable Implements IBasicGeoprocessor.Dissolve
            Dim input As IFeatureClass = FeatureClassOf(inputTable)
            Dim idx As Integer = input.FindField(dissolveField)
            If idx < 0 Then Throw New ArgumentException("No field " & dissolveField)
            Dim groups As New Dictionary(Of String, List(Of IFeature))
            Dim order As New List(Of String)
            For Each f As IFeature In Rows(inputTable, useSelected)
                Dim key As String = Convert.ToString(f.Value(idx), Globalization.CultureInfo.InvariantCulture)
                If Not groups.ContainsKey(key) Then groups(key) = New List(Of IFeature) : order.Add(key)
                groups(key).Add(f)
            Next
            Dim output As IFeatureClass = CreateOutput(input, outputName, CType(input, IDataset).Name & "_Dissolve")
            Dim dimension As esriGeometryDimension = If(input.ShapeType = esriGeometryType.esriGeometryPolygon, esriGeometryDimension.esriGeometry2Dimension, If(input.ShapeType = esriGeometryType.esriGeometryPoint, esriGeometryDimension.esriGeometry0Dimension, esriGeometryDimension.esriGeometry1Dimension))
            For Each key As String In order
                Dim members As List(Of IFeature) = groups(key)
                Dim shapes = members.Where(Function(f) f.Shape IsNot Nothing AndAlso Not f.Shape.IsEmpty).Select(Function(f) GeometryConvert.ToNts(f.ShapeCopy)).ToList()
                Dim nf As IFeature = output.CreateFeature()
                CopyAttributes(members(0), nf)
                If shapes.Count > 0 Then
                    Dim g As IGeometry = GeometryConvert.FromNts(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(shapes), dimension, False)
                    g.SpatialReference = members(0).Shape.SpatialReference
                    nf.Shape = g
                End If
                nf.Store()
            Next
            Return CType(output, ITable)
        End Function
    End Class

End Namespace
