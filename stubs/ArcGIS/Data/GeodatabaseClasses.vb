' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase): fields, tables, feature classes, rows, cursors,
' query and spatial filters, sorting, query defs and memory relationship classes. Rows are kept in
' memory per table and written through to the table's files (GeodatabaseStore.vb).
Imports System.IO
Imports System.Globalization
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    '====================================================================== fields

    Public Class Field
        Implements IFieldEdit, IClone

        Public Property Name As String = "" Implements IField.Name, IFieldEdit.Name
        Private m_alias As String
        Public Property AliasName As String Implements IField.AliasName, IFieldEdit.AliasName
            Get
                Return If(String.IsNullOrEmpty(m_alias), Name, m_alias)
            End Get
            Set(ByVal value As String)
                m_alias = value
            End Set
        End Property
        Public Property Type As esriFieldType = esriFieldType.esriFieldTypeString Implements IField.Type, IFieldEdit.Type
        Public Property Length As Integer Implements IField.Length, IFieldEdit.Length
        Public Property Precision As Integer Implements IField.Precision, IFieldEdit.Precision
        Public Property Scale As Integer Implements IField.Scale, IFieldEdit.Scale
        Public Property IsNullable As Boolean = True Implements IField.IsNullable, IFieldEdit.IsNullable
        Public Property Required As Boolean Implements IField.Required, IFieldEdit.Required
        Private m_editable As Boolean = True
        ''' <summary>As set, except that the OID field is never editable.</summary>
        Public Property Editable As Boolean Implements IField.Editable, IFieldEdit.Editable
            Get
                Return m_editable AndAlso Type <> esriFieldType.esriFieldTypeOID
            End Get
            Set(ByVal value As Boolean)
                m_editable = value
            End Set
        End Property
        Public Property GeometryDef As IGeometryDef Implements IField.GeometryDef, IFieldEdit.GeometryDef

        ''' <summary>The VB variant type of the field's values.</summary>
        Public ReadOnly Property VarType As Integer Implements IField.VarType
            Get
                Select Case Type
                    Case esriFieldType.esriFieldTypeSmallInteger : Return 2
                    Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : Return 3
                    Case esriFieldType.esriFieldTypeSingle : Return 4
                    Case esriFieldType.esriFieldTypeDouble : Return 5
                    Case esriFieldType.esriFieldTypeDate : Return 7
                    Case esriFieldType.esriFieldTypeGeometry : Return 13
                    Case esriFieldType.esriFieldTypeBlob : Return 8209
                    Case Else : Return 8
                End Select
            End Get
        End Property

        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As Field = DirectCast(MemberwiseClone(), Field)
            If GeometryDef IsNot Nothing Then c.GeometryDef = DirectCast(DirectCast(GeometryDef, IClone).Clone(), IGeometryDef)
            Return c
        End Function

        ''' <summary>Converts a value to the field's type (Nothing and empty text give DBNull).</summary>
        Friend Function Coerce(ByVal v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If TypeOf v Is String AndAlso CStr(v) = "" AndAlso Type <> esriFieldType.esriFieldTypeString Then Return DBNull.Value
            Select Case Type
                Case esriFieldType.esriFieldTypeSmallInteger : Return CShort(v)
                Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : Return CInt(v)
                Case esriFieldType.esriFieldTypeSingle : Return CSng(v)
                Case esriFieldType.esriFieldTypeDouble : Return CDbl(v)
                Case esriFieldType.esriFieldTypeDate : Return CDate(v)
                Case esriFieldType.esriFieldTypeString
                    Dim s = CStr(v)
                    If Length > 0 AndAlso s.Length > Length Then s = s.Substring(0, Length)
                    Return s
                Case Else : Return v
            End Select
        End Function
    End Class


    Public Class Fields
        Implements IFieldsEdit, IClone

        Private ReadOnly m_fields As New List(Of IField)

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return m_fields.Count
            End Get
        End Property
        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return m_fields(Index)
            End Get
        End Property
        ''' <summary>Index of a field by name (case does not matter), or -1.</summary>
        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            If Name Is Nothing Then Return -1
            Dim n = Name.Trim().Trim("["c, "]"c, """"c)
            Dim dot = n.LastIndexOf("."c)
            For i As Integer = 0 To m_fields.Count - 1
                If String.Equals(m_fields(i).Name, n, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            If dot >= 0 Then Return FindField(n.Substring(dot + 1))
            Return -1
        End Function
        Public Sub AddField(ByVal Field As IField) Implements IFieldsEdit.AddField
            m_fields.Add(Field)
        End Sub
        Public Sub DeleteField(ByVal Field As IField) Implements IFieldsEdit.DeleteField
            m_fields.Remove(Field)
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As New Fields()
            For Each f In m_fields
                c.AddField(DirectCast(DirectCast(f, IClone).Clone(), IField))
            Next
            Return c
        End Function

        Friend ReadOnly Property ShapeIndex As Integer
            Get
                Return m_fields.FindIndex(Function(f) f IsNot Nothing AndAlso f.Type = esriFieldType.esriFieldTypeGeometry)
            End Get
        End Property
        Friend ReadOnly Property OidIndex As Integer
            Get
                Return m_fields.FindIndex(Function(f) f IsNot Nothing AndAlso f.Type = esriFieldType.esriFieldTypeOID)
            End Get
        End Property
        ''' <summary>Fields kept in the dBase file: all but the shape (the OID only in a geodatabase).</summary>
        Friend Function DataFieldIndexes() As List(Of Integer)
            Return Enumerable.Range(0, m_fields.Count).Where(Function(i) m_fields(i) IsNot Nothing AndAlso m_fields(i).Type <> esriFieldType.esriFieldTypeGeometry AndAlso Not (m_fields(i).Type = esriFieldType.esriFieldTypeOID AndAlso m_fields(i).Name.Equals("FID", StringComparison.OrdinalIgnoreCase))).ToList()
        End Function
    End Class


    Public Class GeometryDef
        Implements IGeometryDefEdit, IClone

        Private ReadOnly m_grid As New Dictionary(Of Integer, Double)
        Public Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryPolygon Implements IGeometryDef.GeometryType, IGeometryDefEdit.GeometryType
        Public Property HasZ As Boolean Implements IGeometryDef.HasZ, IGeometryDefEdit.HasZ
        Public Property HasM As Boolean Implements IGeometryDef.HasM, IGeometryDefEdit.HasM
        Public Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference, IGeometryDefEdit.SpatialReference
        Public Property GridCount As Integer Implements IGeometryDef.GridCount, IGeometryDefEdit.GridCount
        Public Function Clone() As IClone Implements IClone.Clone
            Return DirectCast(MemberwiseClone(), GeometryDef)
        End Function
    End Class


    '====================================================================== tables and feature classes

    ''' <summary>A table: rows by OID in memory, written through to its dBase/shapefile.</summary>
    Public Class Table
        Implements ITable, IObjectClass, IDataset, ITableWrite2

        Friend Workspace As Workspace
        Friend BasePath As String
        Friend FieldList As Fields
        Friend FeatureTypeValue As esriFeatureType = esriFeatureType.esriFTSimple
        Friend RowStore As New SortedDictionary(Of Integer, Object())
        Friend NextOID As Integer = 1
        Friend Buffering As Integer
        Friend LastSaved As DateTime = DateTime.MinValue

        Friend Sub Init(ByVal ws As Workspace, ByVal basePath As String, ByVal fields As Fields, ByVal featureType As esriFeatureType)
            Me.Workspace = ws
            Me.BasePath = basePath
            Me.FieldList = fields
            Me.FeatureTypeValue = featureType
            NextOID = If(ws IsNot Nothing AndAlso ws.Kind = WorkspaceKind.Folder, 0, 1)
        End Sub

        Friend Overridable ReadOnly Property TableName As String
            Get
                Return IO.Path.GetFileName(BasePath)
            End Get
        End Property

        Friend Overridable ReadOnly Property SpatialRef As ISpatialReference
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Writes the table's files (unless an insert cursor is buffering).</summary>
        Friend Overridable Sub Persist()
            TableStore.MarkDirty(Me)
        End Sub

        Friend Function NewOID() As Integer
            NextOID += 1
            Return NextOID - 1
        End Function

        Friend Function NewValues() As Object()
            Dim v(FieldList.FieldCount - 1) As Object
            For i As Integer = 0 To v.Length - 1
                v(i) = DBNull.Value
            Next
            If FieldList.ShapeIndex >= 0 Then v(FieldList.ShapeIndex) = Nothing
            Return v
        End Function

        ''' <summary>Stores a row's values (adds the row if it is new).</summary>
        Friend Overridable Sub PutRow(ByVal oid As Integer, ByVal values As Object())
            Dim v = CType(values.Clone(), Object())
            Dim si = FieldList.ShapeIndex
            If si >= 0 AndAlso v(si) IsNot Nothing AndAlso TypeOf v(si) Is IClone Then
                Dim g = DirectCast(DirectCast(v(si), IClone).Clone(), IGeometry)
                Dim gd = FieldList.Field(si).GeometryDef
                If gd IsNot Nothing AndAlso TypeOf g Is IZAware AndAlso gd.HasZ Then DirectCast(g, IZAware).ZAware = True
                If g.SpatialReference Is Nothing Then g.SpatialReference = SpatialRef
                v(si) = g
            ElseIf si >= 0 AndAlso IsDBNull(v(si)) Then
                v(si) = Nothing
            End If
            If FieldList.OidIndex >= 0 Then v(FieldList.OidIndex) = oid
            RowStore(oid) = v
        End Sub

        Friend Function MakeRow(ByVal oid As Integer) As RowObject
            Dim vals As Object() = Nothing
            If Not RowStore.TryGetValue(oid, vals) Then Return Nothing
            vals = CType(vals.Clone(), Object())
            ' Each row fetched has its own shape (a change to it, such as Project, stays out of the store until Store).
            Dim si = FieldList.ShapeIndex
            If si >= 0 AndAlso TypeOf vals(si) Is IClone Then vals(si) = DirectCast(vals(si), IClone).Clone()
            Return New RowObject(Me, oid, vals)
        End Function

        ''' <summary>OIDs of the rows that pass a filter, in OID order (or the filter's sort).</summary>
        Friend Function Query(ByVal filter As IQueryFilter) As List(Of Integer)
            Dim ids As IEnumerable(Of Integer) = RowStore.Keys.ToList()
            If filter Is Nothing Then Return ids.ToList()
            Dim sf As ISpatialFilter = TryCast(filter, ISpatialFilter)
            If sf IsNot Nothing AndAlso sf.Geometry IsNot Nothing AndAlso FieldList.ShapeIndex >= 0 Then
                Dim si = FieldList.ShapeIndex
                Dim q = GeometryConvert.ToNts(sf.Geometry)
                Dim prep = NetTopologySuite.Geometries.Prepared.PreparedGeometryFactory.Prepare(q)
                Dim qEnv = q.EnvelopeInternal
                ids = ids.Where(Function(id)
                                    Dim g = TryCast(RowStore(id)(si), IGeometry)
                                    If g Is Nothing OrElse g.IsEmpty Then Return False
                                    Dim t = GeometryConvert.ToNts(g)
                                    Select Case sf.SpatialRel
                                        Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects, esriSpatialRelEnum.esriSpatialRelIndexIntersects
                                            Return qEnv.Intersects(t.EnvelopeInternal)
                                        Case esriSpatialRelEnum.esriSpatialRelContains : Return prep.Covers(t)
                                        Case esriSpatialRelEnum.esriSpatialRelWithin : Return t.Covers(q)
                                        Case esriSpatialRelEnum.esriSpatialRelTouches : Return prep.Touches(t)
                                        Case esriSpatialRelEnum.esriSpatialRelOverlaps : Return prep.Overlaps(t)
                                        Case esriSpatialRelEnum.esriSpatialRelCrosses : Return prep.Crosses(t)
                                        Case Else : Return prep.Intersects(t)
                                    End Select
                                End Function).ToList()
            End If
            If Not String.IsNullOrWhiteSpace(filter.WhereClause) Then
                Dim keep = WhereClause.Evaluate(Me, filter.WhereClause, ids)
                ids = ids.Where(Function(id) keep.Contains(id)).ToList()
            End If
            Return ids.ToList()
        End Function

        '---- IClass / IObjectClass
        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return FieldList
            End Get
        End Property
        Public ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Dim i = FieldList.OidIndex
                Return If(i >= 0, FieldList.Field(i).Name, "")
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return FieldList.FindField(Name)
        End Function
        Public Sub AddField(ByVal Field As IField) Implements IClass.AddField
            ' A duplicate name throws ArgumentException in this stub, where ArcObjects reports the
            ' failure as a COM error.
            If FieldList.FindField(Field.Name) >= 0 Then Throw New ArgumentException("Field " & Field.Name & " already exists")
            FieldList.AddField(Field)
            For Each k In RowStore.Keys.ToList()
                Dim v = RowStore(k)
                ReDim Preserve v(FieldList.FieldCount - 1)
                v(v.Length - 1) = DBNull.Value
                RowStore(k) = v
            Next
            Persist()
        End Sub
        Public Sub DeleteField(ByVal Field As IField) Implements IClass.DeleteField
            Dim i = FieldList.FindField(Field.Name)
            If i < 0 Then Return
            FieldList.DeleteField(FieldList.Field(i))
            For Each k In RowStore.Keys.ToList()
                Dim l = RowStore(k).ToList()
                l.RemoveAt(i)
                RowStore(k) = l.ToArray()
            Next
            Persist()
        End Sub
        Public ReadOnly Property AliasName As String Implements IObjectClass.AliasName
            Get
                Return TableName
            End Get
        End Property

        '---- ITable
        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Dim oid = NewOID()
            PutRow(oid, NewValues())
            Return MakeRow(oid)
        End Function
        ''' <summary>
        ''' Recycling is ignored in this stub: each NextRow builds a new row object holding its own
        ''' copy of the values, whereas a recycling cursor in ArcObjects hands back one reused row
        ''' object.
        ''' </summary>
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return New Cursor(Me, Query(QueryFilter), CursorMode.Search)
        End Function
        Public Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Update
            Return New Cursor(Me, Query(QueryFilter), CursorMode.Update)
        End Function
        Public Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            Return New Cursor(Me, New List(Of Integer), If(useBuffering, CursorMode.InsertBuffered, CursorMode.Insert))
        End Function
        Public Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Query(QueryFilter).Count
        End Function
        Public Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            For Each id In Query(QueryFilter)
                RowStore.Remove(id)
            Next
            Persist()
        End Sub
        ''' <summary>
        ''' selType and selectionContainer are ignored in this stub. The set holds the OIDs from
        ''' Query, so esriSelectionOptionOnlyOne keeps the lowest passing OID.
        ''' </summary>
        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            Dim ids = If(selOption = esriSelectionOption.esriSelectionOptionEmpty, New List(Of Integer), Query(QueryFilter))
            If selOption = esriSelectionOption.esriSelectionOptionOnlyOne AndAlso ids.Count > 1 Then ids = ids.Take(1).ToList()
            Return New SelectionSet(Me, ids)
        End Function

        '---- IDataset
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return TableName
            End Get
        End Property
        ''' <summary>
        ''' Setting the browse name does nothing in this stub, and the getter always gives the table
        ''' name; in ArcObjects the browse name can be changed.
        ''' </summary>
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return TableName
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Dim kind = If(TypeOf Me Is RasterCatalog, "Raster Catalog", If(TypeOf Me Is FeatureClass, "Feature Class", "Table"))
                If Workspace Is Nothing OrElse Workspace.Kind = WorkspaceKind.Folder Then Return If(TypeOf Me Is FeatureClass, "Shapefile " & kind, "dBASE Table")
                Return If(Workspace.Root.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase), "Personal", "File") & " Geodatabase " & kind
            End Get
        End Property
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Dim n As New FeatureClassName()
                n.Name = TableName
                n.WorkspaceName = Workspace.MakeName()
                Return n
            End Get
        End Property
        Public Overridable ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTTable
            End Get
        End Property
        Public ReadOnly Property DatasetWorkspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Workspace
            End Get
        End Property
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New EnumDataset(New List(Of IDataset))
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function
        Public Overridable Sub Delete() Implements IDataset.Delete
            TableStore.DeleteFiles(BasePath)
            RowStore.Clear()
        End Sub
    End Class

    Public Class FeatureClass
        Inherits Table
        Implements IFeatureClass, IGeoDataset, IFeatureClassLoad, IGeoDatasetSchemaEdit

        Friend Dataset As FeatureDataset

        Friend Overrides ReadOnly Property SpatialRef As ISpatialReference
            Get
                Dim si = FieldList.ShapeIndex
                If si < 0 OrElse FieldList.Field(si).GeometryDef Is Nothing Then Return Nothing
                Return FieldList.Field(si).GeometryDef.SpatialReference
            End Get
        End Property

        Public Overrides ReadOnly Property Type As esriDatasetType
            Get
                Return esriDatasetType.esriDTFeatureClass
            End Get
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Dim si = FieldList.ShapeIndex
                Return If(si >= 0 AndAlso FieldList.Field(si).GeometryDef IsNot Nothing, FieldList.Field(si).GeometryDef.GeometryType, esriGeometryType.esriGeometryNull)
            End Get
        End Property
        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Dim si = FieldList.ShapeIndex
                Return If(si >= 0, FieldList.Field(si).Name, "")
            End Get
        End Property
        Public ReadOnly Property FeatureType As esriFeatureType Implements IFeatureClass.FeatureType
            Get
                Return FeatureTypeValue
            End Get
        End Property
        Public ReadOnly Property FeatureDataset As IFeatureDataset Implements IFeatureClass.FeatureDataset
            Get
                Return Dataset
            End Get
        End Property
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Return DirectCast(CreateRow(), IFeature)
        End Function
        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Dim r = MakeRow(ID)
            ' A missing OID throws ArgumentException in this stub, where ArcObjects raises a COM
            ' error.
            If r Is Nothing Then Throw New ArgumentException("No row with OID " & ID)
            Return DirectCast(r, IFeature)
        End Function
        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Return New RowObject(Me, -1, NewValues())
        End Function
        Public Function SearchFeatures(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return DirectCast(Search(filter, Recycling), IFeatureCursor)
        End Function
        Public Function UpdateFeatures(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return DirectCast(Update(filter, Recycling), IFeatureCursor)
        End Function
        Public Function InsertFeatures(ByVal useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Return DirectCast(Insert(useBuffering), IFeatureCursor)
        End Function
        Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return RowCount(QueryFilter)
        End Function
        Public Function SelectFeatures(ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            Return [Select](QueryFilter, selType, selOption, selectionContainer)
        End Function

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim e As New Envelope()
                Dim si = FieldList.ShapeIndex
                For Each v In RowStore.Values
                    Dim g = TryCast(v(si), IGeometry)
                    If g IsNot Nothing AndAlso Not g.IsEmpty Then e.Union(g.Envelope)
                Next
                e.SpatialReference = SpatialRef
                Return e
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return SpatialRef
            End Get
        End Property
        ''' <summary>
        ''' This is a plain flag in this stub, and setting it changes nothing else. In ArcObjects,
        ''' load-only mode suspends index and relationship upkeep while features are loaded.
        ''' </summary>
        Public Property LoadOnlyMode As Boolean Implements IFeatureClassLoad.LoadOnlyMode
        Public ReadOnly Property CanAlterSpatialReference As Boolean Implements IGeoDatasetSchemaEdit.CanAlterSpatialReference
            Get
                Return True
            End Get
        End Property
        Public Sub AlterSpatialReference(ByVal spatialReference As ISpatialReference) Implements IGeoDatasetSchemaEdit.AlterSpatialReference
            Dim si = FieldList.ShapeIndex
            If si >= 0 Then DirectCast(FieldList.Field(si).GeometryDef, GeometryDef).SpatialReference = spatialReference
            ' The stored shapes take the reference too (altered, not projected), so fetched features carry it.
            For Each vals In RowStore.Values
                If si >= 0 AndAlso TypeOf vals(si) Is IGeometry Then DirectCast(vals(si), IGeometry).SpatialReference = spatialReference
            Next
            Persist()
        End Sub
    End Class

    '====================================================================== rows

    ''' <summary>A row, feature or buffer: its own copy of the values until Store.</summary>
    Public Class RowObject
        Implements IFeature, IFeatureBuffer, IFeatureEdit

        Friend ReadOnly Owner As Table
        Friend m_oid As Integer
        Friend ReadOnly m_values As Object()

        Friend Sub New(ByVal t As Table, ByVal oid As Integer, ByVal values As Object())
            Owner = t : m_oid = oid : m_values = values
        End Sub

        Public Property Value(ByVal Index As Integer) As Object Implements IRowBuffer.Value
            Get
                If Index < 0 OrElse Index >= m_values.Length Then Throw New ArgumentOutOfRangeException(NameOf(Index), "No field " & Index)
                Return m_values(Index)
            End Get
            Set(ByVal v As Object)
                If Index < 0 OrElse Index >= m_values.Length Then Throw New ArgumentOutOfRangeException(NameOf(Index), "No field " & Index)
                Dim f = DirectCast(Owner.FieldList.Field(Index), Field)
                If f.Type = esriFieldType.esriFieldTypeGeometry Then
                    m_values(Index) = If(IsDBNull(v), Nothing, v)
                ElseIf f.Type = esriFieldType.esriFieldTypeOID Then
                    Throw New InvalidOperationException("The OID field can't be set")
                Else
                    m_values(Index) = f.Coerce(v)
                End If
            End Set
        End Property
        Public ReadOnly Property Fields As IFields Implements IRowBuffer.Fields
            Get
                Return Owner.FieldList
            End Get
        End Property
        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return m_oid
            End Get
        End Property
        Public ReadOnly Property Table As ITable Implements IRow.Table
            Get
                Return Owner
            End Get
        End Property
        Public ReadOnly Property [Class] As IObjectClass Implements IObject.Class
            Get
                Return Owner
            End Get
        End Property
        Public Sub Store() Implements IRow.Store
            If m_oid < 0 Then m_oid = Owner.NewOID()
            Owner.PutRow(m_oid, m_values)
            Owner.Persist()
        End Sub
        Public Sub Delete() Implements IRow.Delete
            Owner.RowStore.Remove(m_oid)
            Owner.Persist()
        End Sub
        ''' <summary>Deletes each feature of the set, read through to its end (one already deleted is left as it is).</summary>
        Public Sub DeleteSet(ByVal features As ISet) Implements IFeatureEdit.DeleteSet
            features.Reset()
            Dim f As Object = features.Next()
            While f IsNot Nothing
                CType(f, IRow).Delete()
                f = features.Next()
            End While
        End Sub
        Public Property Shape As IGeometry Implements IFeature.Shape, IFeatureBuffer.Shape
            Get
                Dim si = Owner.FieldList.ShapeIndex
                Return If(si >= 0, TryCast(m_values(si), IGeometry), Nothing)
            End Get
            Set(ByVal value As IGeometry)
                Dim si = Owner.FieldList.ShapeIndex
                If si < 0 Then Throw New InvalidOperationException("No shape field")
                m_values(si) = value
            End Set
        End Property
        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Dim s = Shape
                Return If(s Is Nothing, Nothing, DirectCast(DirectCast(s, IClone).Clone(), IGeometry))
            End Get
        End Property
        Public ReadOnly Property Extent As IEnvelope Implements IFeature.Extent
            Get
                Dim s = Shape
                Return If(s Is Nothing, New Envelope(), s.Envelope)
            End Get
        End Property
        Public ReadOnly Property FeatureType As esriFeatureType Implements IFeature.FeatureType
            Get
                Return Owner.FeatureTypeValue
            End Get
        End Property
    End Class

    '====================================================================== cursors

    Friend Enum CursorMode
        Search
        Update
        Insert
        InsertBuffered
    End Enum

    Public Class Cursor
        Implements ICursor, IFeatureCursor

        Private ReadOnly m_table As Table
        Private ReadOnly m_ids As List(Of Integer)
        Private ReadOnly m_mode As CursorMode
        Private m_pos As Integer
        Private ReadOnly m_rows As List(Of Object())

        Friend Sub New(ByVal t As Table, ByVal ids As List(Of Integer), ByVal mode As CursorMode)
            m_table = t : m_ids = ids : m_mode = mode
            If mode = CursorMode.InsertBuffered Then t.Buffering += 1
        End Sub

        ''' <summary>A cursor over rows that are not stored in a table (query defs).</summary>
        Friend Sub New(ByVal t As Table, ByVal rows As List(Of Object()))
            m_table = t : m_rows = rows : m_mode = CursorMode.Search
        End Sub

        Public ReadOnly Property Fields As IFields Implements ICursor.Fields, IFeatureCursor.Fields
            Get
                Return m_table.FieldList
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements ICursor.FindField, IFeatureCursor.FindField
            Return m_table.FieldList.FindField(Name)
        End Function
        Public Function NextRow() As IRow Implements ICursor.NextRow
            If m_rows IsNot Nothing Then
                If m_pos >= m_rows.Count Then Return Nothing
                m_pos += 1
                Return New RowObject(m_table, m_pos, m_rows(m_pos - 1))
            End If
            While m_ids IsNot Nothing AndAlso m_pos < m_ids.Count
                Dim id = m_ids(m_pos)
                m_pos += 1
                Dim r = m_table.MakeRow(id)
                If r IsNot Nothing Then Return r
            End While
            Return Nothing
        End Function
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return DirectCast(NextRow(), IFeature)
        End Function
        Protected Overrides Sub Finalize()
            If m_mode = CursorMode.InsertBuffered Then m_table.Buffering = Math.Max(0, m_table.Buffering - 1)
            MyBase.Finalize()
        End Sub
    End Class

    '====================================================================== filters

    Public Class QueryFilter
        Implements IQueryFilter
        Private ReadOnly m_outSR As New Dictionary(Of String, ISpatialReference)
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
        ''' <summary>
        ''' SubFields is kept but never read by Table.Query, so rows fetched through this filter
        ''' always carry every field. ArcObjects limits the fetched fields to this list.
        ''' </summary>
        Public Property SubFields As String = "*" Implements IQueryFilter.SubFields
        ''' <summary>
        ''' The reference is only stored. Query never projects shapes into it, so fetched shapes
        ''' keep the reference they were stored with.
        ''' </summary>
        Public Property OutputSpatialReference(ByVal FieldName As String) As ISpatialReference Implements IQueryFilter.OutputSpatialReference
            Get
                Dim sr As ISpatialReference = Nothing
                m_outSR.TryGetValue(If(FieldName, ""), sr)
                Return sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_outSR(If(FieldName, "")) = value
            End Set
        End Property
    End Class

    Public Class QueryFilterClass
        Inherits QueryFilter
    End Class

    Public Class SpatialFilter
        Inherits QueryFilter
        Implements ISpatialFilter
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        ''' <summary>
        ''' GeometryField is ignored in this stub. Query always tests the table's first geometry
        ''' field, whatever name is set here.
        ''' </summary>
        Public Property GeometryField As String = "Shape" Implements ISpatialFilter.GeometryField
        Public Property SpatialRel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects Implements ISpatialFilter.SpatialRel
    End Class

    Public Class SpatialFilterClass
        Inherits SpatialFilter
    End Class

    ''' <summary>Evaluates SQL where-clauses with System.Data's expression engine.</summary>
    Friend NotInheritable Class WhereClause

        ''' <summary>The clause in DataColumn expression syntax: quoted names become [names].</summary>
        Friend Shared Function Translate(ByVal sql As String) As String
            Dim sb As New Text.StringBuilder()
            Dim i As Integer = 0
            While i < sql.Length
                Dim c = sql(i)
                If c = "'"c Then
                    Dim j = i + 1
                    While j < sql.Length
                        If sql(j) = "'"c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 2 : Continue While
                            Exit While
                        End If
                        j += 1
                    End While
                    sb.Append(sql, i, Math.Min(j + 1, sql.Length) - i)
                    i = j + 1
                ElseIf c = """"c Then
                    Dim j = sql.IndexOf(""""c, i + 1)
                    If j < 0 Then j = sql.Length
                    sb.Append("[").Append(sql.Substring(i + 1, j - i - 1)).Append("]")
                    i = j + 1
                ElseIf c = "!"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "="c Then
                    sb.Append("<>")
                    i += 2
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Friend Shared Function Evaluate(ByVal t As Table, ByVal sql As String, ByVal ids As IEnumerable(Of Integer)) As HashSet(Of Integer)
            Dim dt As New DataTable()
            dt.Locale = CultureInfo.InvariantCulture
            Dim cols As New List(Of Integer)
            For i As Integer = 0 To t.FieldList.FieldCount - 1
                Dim f = t.FieldList.Field(i)
                Dim type As Type
                Select Case f.Type
                    Case esriFieldType.esriFieldTypeGeometry, esriFieldType.esriFieldTypeBlob, esriFieldType.esriFieldTypeRaster : Continue For
                    Case esriFieldType.esriFieldTypeSmallInteger : type = GetType(Short)
                    Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : type = GetType(Integer)
                    Case esriFieldType.esriFieldTypeSingle : type = GetType(Single)
                    Case esriFieldType.esriFieldTypeDouble : type = GetType(Double)
                    Case esriFieldType.esriFieldTypeDate : type = GetType(DateTime)
                    Case Else : type = GetType(String)
                End Select
                If dt.Columns.Contains(f.Name) Then Continue For
                dt.Columns.Add(f.Name, type)
                cols.Add(i)
            Next
            Dim oidCol As String = "__oid"
            dt.Columns.Add(oidCol, GetType(Integer))
            For Each id In ids
                Dim v = t.RowStore(id)
                Dim r = dt.NewRow()
                For k As Integer = 0 To cols.Count - 1
                    r(k) = If(v(cols(k)), DBNull.Value)
                Next
                r(oidCol) = id
                dt.Rows.Add(r)
            Next
            Dim expr = Translate(sql)
            Dim result As New HashSet(Of Integer)
            Try
                For Each r In dt.Select(expr)
                    result.Add(CInt(r(oidCol)))
                Next
            Catch ex As Exception When TypeOf ex Is EvaluateException OrElse TypeOf ex Is SyntaxErrorException
                ' A clause the expression engine rejects surfaces as ArgumentException in this
                ' stub, where ArcObjects raises a COM error.
                Throw New ArgumentException("An invalid SQL statement was used: " & sql, ex)
            End Try
            Return result
        End Function
    End Class

    '====================================================================== selections, sorting, query defs, relationships

    Public Class SelectionSet
        Implements ISelectionSet
        Private ReadOnly m_table As Table
        Private ReadOnly m_ids As List(Of Integer)
        Friend Sub New(ByVal t As Table, ByVal ids As List(Of Integer))
            m_table = t : m_ids = ids
        End Sub
        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return m_ids.Count
            End Get
        End Property
        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Dim pass = m_table.Query(QueryFilter)
            Cursor = New Cursor(m_table, m_ids.Where(Function(i) pass.Contains(i)).ToList(), CursorMode.Search)
        End Sub
        Public Sub Add(ByVal OID As Integer) Implements ISelectionSet.Add
            If Not m_ids.Contains(OID) Then m_ids.Add(OID)
        End Sub
        Public ReadOnly Property IDs As IEnumIDs Implements ISelectionSet.IDs
            Get
                Return New EnumIDs(m_ids)
            End Get
        End Property
    End Class

    Friend NotInheritable Class EnumIDs
        Implements IEnumIDs
        Private ReadOnly m_ids As List(Of Integer)
        Private m_pos As Integer
        Public Sub New(ByVal ids As List(Of Integer))
            m_ids = ids.ToList()
        End Sub
        Public Function [Next]() As Integer Implements IEnumIDs.Next
            If m_pos >= m_ids.Count Then Return -1
            m_pos += 1
            Return m_ids(m_pos - 1)
        End Function
        Public Sub Reset() Implements IEnumIDs.Reset
            m_pos = 0
        End Sub
    End Class

    ''' <summary>Sorts a table's rows (those passing the filter) on one or more fields, ascending.</summary>
    Public Class TableSort
        Implements ITableSort
        Private m_sorted As List(Of Integer)
        Public Property Fields As String Implements ITableSort.Fields
        Public Property Table As ITable Implements ITableSort.Table
        Public Property QueryFilter As IQueryFilter Implements ITableSort.QueryFilter
        ''' <summary>
        ''' TrackCancel is ignored, and every field sorts ascending. Text compares ordinally (so
        ''' case matters), and nulls come first. This stub has no per-field Ascending or
        ''' CaseSensitive settings, which ITableSort offers in ArcObjects.
        ''' </summary>
        Public Sub Sort(ByVal TrackCancel As ITrackCancel) Implements ITableSort.Sort
            Dim t = DirectCast(Table, Table)
            Dim ids = t.Query(QueryFilter)
            Dim names = If(Fields, "").Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToList()
            Dim ordered As IOrderedEnumerable(Of Integer) = Nothing
            For Each n In names
                Dim idx = t.FindField(n)
                If idx < 0 Then Throw New ArgumentException("No field " & n)
                Dim key As Func(Of Integer, Object) = Function(id) SortKey(t.RowStore(id)(idx))
                If ordered Is Nothing Then
                    ordered = ids.OrderBy(key, ValueComparer.Instance)
                Else
                    ordered = ordered.ThenBy(key, ValueComparer.Instance)
                End If
            Next
            m_sorted = If(ordered Is Nothing, ids, ordered.ToList())
        End Sub
        Private Shared Function SortKey(ByVal v As Object) As Object
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, v)
        End Function
        Public ReadOnly Property Rows As ICursor Implements ITableSort.Rows
            Get
                If m_sorted Is Nothing Then Sort(Nothing)
                Return New Cursor(DirectCast(Table, Table), m_sorted, CursorMode.Search)
            End Get
        End Property
    End Class


    Friend NotInheritable Class ValueComparer
        Implements IComparer(Of Object)
        Public Shared ReadOnly Instance As New ValueComparer()
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer(Of Object).Compare
            If x Is Nothing Then Return If(y Is Nothing, 0, -1)
            If y Is Nothing Then Return 1
            If TypeOf x Is String OrElse TypeOf y Is String Then Return String.Compare(CStr(x), CStr(y), StringComparison.Ordinal)
            If TypeOf x Is DateTime Then Return DirectCast(x, DateTime).CompareTo(y)
            Return Convert.ToDouble(x, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(y, CultureInfo.InvariantCulture))
        End Function
    End Class

    ''' <summary>A query on one table of the workspace; SubFields may ask for DISTINCT(field).</summary>
    Public Class QueryDef
        Implements IQueryDef
        Friend Workspace As Workspace
        Public Property Tables As String Implements IQueryDef.Tables
        Public Property SubFields As String = "*" Implements IQueryDef.SubFields
        Public Property WhereClause As String = "" Implements IQueryDef.WhereClause
        Public Function Evaluate() As ICursor Implements IQueryDef.Evaluate
            Dim names = If(Tables, "").Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToList()
            ' Unlike ArcObjects, where a query def can join several tables, this stub reads
            ' exactly one table. A list naming zero or several tables throws
            ' NotSupportedException.
            If names.Count <> 1 Then Throw New NotSupportedException("A query def here reads one table")
            Dim t = DirectCast(Workspace.OpenTable(names(0)), Table)
            Dim ids = t.Query(New QueryFilter() With {.WhereClause = WhereClause})
            Dim subf As String = If(SubFields, "*").Trim()
            If subf = "*" Then Return New Cursor(t, ids, CursorMode.Search)
            ' DISTINCT is recognised only at the start of SubFields. Two rows are duplicates when
            ' their invariant text forms match, so 1 and "1" count as equal.
            Dim distinct = subf.StartsWith("DISTINCT", StringComparison.OrdinalIgnoreCase)
            If distinct Then subf = subf.Substring(8).Trim().Trim("("c, ")"c)
            Dim cols = subf.Split(","c).Select(Function(s) s.Trim()).ToList()
            Dim idx = cols.Select(Function(c) t.FindField(c)).ToList()
            If idx.Any(Function(i) i < 0) Then Throw New ArgumentException("A field named in SubFields is not in " & names(0))
            Dim fields As New Fields()
            For Each i In idx
                fields.AddField(DirectCast(DirectCast(t.FieldList.Field(i), IClone).Clone(), IField))
            Next
            Dim view As New Table()
            view.Init(Workspace, t.BasePath, fields, esriFeatureType.esriFTSimple)
            Dim rows As New List(Of Object())
            Dim seen As New HashSet(Of String)
            For Each id In ids
                Dim v = idx.Select(Function(i) t.RowStore(id)(i)).ToArray()
                If distinct AndAlso Not seen.Add(String.Join(ChrW(1), v.Select(Function(o) Convert.ToString(o, CultureInfo.InvariantCulture)))) Then Continue For
                rows.Add(v)
            Next
            Return New Cursor(view, rows)
        End Function
    End Class

    ''' <summary>Relates rows of two tables whose key fields hold equal values.</summary>
    Public Class MemoryRelationshipClass
        Implements IRelationshipClass
        Private ReadOnly m_origin As Table, m_originKey As String, m_dest As Table, m_destKey As String
        Friend Sub New(ByVal origin As Table, ByVal originKey As String, ByVal dest As Table, ByVal destKey As String)
            m_origin = origin : m_originKey = originKey : m_dest = dest : m_destKey = destKey
        End Sub
        Public Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ISet Implements IRelationshipClass.GetObjectsRelatedToObject
            Dim r = DirectCast(anObject, RowObject)
            Dim fromOrigin = r.Owner Is m_origin OrElse r.Owner.BasePath = m_origin.BasePath
            Dim srcKey = If(fromOrigin, m_originKey, m_destKey)
            Dim other = If(fromOrigin, m_dest, m_origin)
            Dim otherKey = If(fromOrigin, m_destKey, m_originKey)
            Dim key = r.Value(r.Owner.FindField(srcKey))
            Dim k = other.FindField(otherKey)
            Dim result As New ESRI.ArcGIS.esriSystem.Set()
            If key Is Nothing OrElse IsDBNull(key) Then Return result
            For Each id In other.RowStore.Keys
                Dim v = other.RowStore(id)(k)
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso ValueComparer.Instance.Compare(v, key) = 0 Then result.Add(other.MakeRow(id))
            Next
            Return result
        End Function
    End Class

    Public Class MemoryRelationshipClassFactory
        Implements IMemoryRelationshipClassFactory
        ''' <summary>
        ''' Name, the two labels and Cardinality are ignored in this stub. The result only relates
        ''' rows whose key values compare equal, in either direction.
        ''' </summary>
        Public Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginForeignKey As String, ByVal DestinationClass As IObjectClass, ByVal DestinationForeignKey As String, ByVal forwardLabel As String, ByVal backwardLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass Implements IMemoryRelationshipClassFactory.Open
            Dim o = DirectCast(OriginClass, Table), d = DirectCast(DestinationClass, Table)
            If o.FindField(OriginForeignKey) < 0 Then Throw New ArgumentException("No field " & OriginForeignKey & " in " & o.TableName)
            If d.FindField(DestinationForeignKey) < 0 Then Throw New ArgumentException("No field " & DestinationForeignKey & " in " & d.TableName)
            Return New MemoryRelationshipClass(o, OriginForeignKey, d, DestinationForeignKey)
        End Function
    End Class


End Namespace
