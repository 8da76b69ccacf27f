' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase, DataSourcesGDB, DataSourcesFile, DataSourcesRaster):
' workspaces and their factories, feature datasets, dataset enumerations and names. Every workspace is a
' folder: a file or personal geodatabase is a folder named *.gdb or *.mdb, a feature dataset a folder
' inside it; rasters are GridFloat files and TINs folders (see Rasters.vb and Tins.vb).
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>
    ''' Geodatabases, feature datasets, shapefile folders, rasters and TINs are all kept as folders
    ''' on disk. The factories open a folder as a workspace only if it exists and, for the
    ''' geodatabase factories, only if its name ends in .gdb or .mdb. Each Workspace then finds a
    ''' table or feature class as shapefile or dBase files, either at its root or in a feature
    ''' dataset folder that holds a featuredataset.prj file. Names are matched to files without
    ''' regard to case. Edits are written to the files at once, and EditSession keeps the bytes each
    ''' table had before its first change so that abort or stop-without-save can write them back.
    ''' </summary>
    Friend Enum WorkspaceKind
        Folder          ' shapefiles, dBase tables, grids and TINs
        Geodatabase     ' a *.gdb or *.mdb folder
    End Enum

    Public Class Workspace
        Implements IWorkspace, IFeatureWorkspace, IWorkspaceEdit, IDataset, IRasterWorkspaceEx,
            ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2, ESRI.ArcGIS.DataSourcesFile.ITinWorkspace

        Friend ReadOnly Root As String
        Friend ReadOnly Kind As WorkspaceKind
        Friend ReadOnly Factory As IWorkspaceFactory

        Friend Sub New(ByVal root As String, ByVal kind As WorkspaceKind, ByVal factory As IWorkspaceFactory)
            Me.Root = PathCase.Fix(IO.Path.GetFullPath(root).TrimEnd(IO.Path.DirectorySeparatorChar))
            Me.Kind = kind
            Me.Factory = factory
        End Sub

        Friend Function MakeName() As WorkspaceName
            Dim n As New WorkspaceName()
            n.PathName = Root
            n.WorkspaceFactoryProgID = If(Kind = WorkspaceKind.Geodatabase, If(Root.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase), "esriDataSourcesGDB.AccessWorkspaceFactory", "esriDataSourcesGDB.FileGDBWorkspaceFactory"), "esriDataSourcesFile.ShapefileWorkspaceFactory")
            Return n
        End Function

        ''' <summary>Where a table or feature class of this name lives: the root, or a feature dataset folder.</summary>
        Friend Function FindBase(ByVal name As String) As String
            Dim n = StripName(name)
            Dim p = PathCase.FixBase(IO.Path.Combine(Root, n), ".shp", ".dbf")
            If TableStore.Exists(p) Then Return p
            Dim cat = PathCase.Fix(IO.Path.Combine(Root, n))
            If RasterCatalog.IsCatalogFolder(cat) Then Return IO.Path.Combine(cat, RasterCatalog.TableFile)
            If Kind = WorkspaceKind.Geodatabase AndAlso Directory.Exists(Root) Then
                For Each d In Directory.GetDirectories(Root)
                    Dim b = PathCase.FixBase(IO.Path.Combine(d, n), ".shp", ".dbf")
                    If FeatureDataset.IsFeatureDatasetFolder(d) AndAlso TableStore.Exists(b) Then Return b
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>A dataset name without a path, owner prefix or .shp/.dbf extension.</summary>
        Friend Shared Function StripName(ByVal name As String) As String
            Dim n = name.Trim()
            If n.Contains(IO.Path.DirectorySeparatorChar) OrElse n.Contains("\"c) Then n = n.Replace("\"c, "/"c).Split("/"c).Last()
            For Each ext In {".shp", ".dbf"}
                If n.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then n = n.Substring(0, n.Length - ext.Length)
            Next
            Return n
        End Function

        Friend Function OpenTableAt(ByVal base As String, ByVal name As String) As Table
            If base Is Nothing Then Throw New FileNotFoundException("Table or feature class not found: " & name & " in " & Root)
            Dim t = TableStore.Open(Me, base)
            If TypeOf t Is FeatureClass Then
                Dim dir = IO.Path.GetDirectoryName(base)
                If Not String.Equals(dir, Root, StringComparison.OrdinalIgnoreCase) Then DirectCast(t, FeatureClass).Dataset = New FeatureDataset(Me, dir)
            End If
            Return t
        End Function

        '---- IWorkspace
        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return Root
            End Get
        End Property
        Public ReadOnly Property WorkspaceFactory As IWorkspaceFactory Implements IWorkspace.WorkspaceFactory
            Get
                Return Factory
            End Get
        End Property
        Public ReadOnly Property Datasets(ByVal DatasetType As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
            Get
                Return New EnumDataset(ListDatasets(Root, DatasetType, True))
            End Get
        End Property

        Friend Function ListDatasets(ByVal folder As String, ByVal type As esriDatasetType, ByVal includeFeatureDatasets As Boolean) As List(Of IDataset)
            Dim l As New List(Of IDataset)
            If Not Directory.Exists(folder) Then Return l
            Dim any = type = esriDatasetType.esriDTAny
            If any OrElse type = esriDatasetType.esriDTFeatureClass OrElse type = esriDatasetType.esriDTTable Then
                Dim names = Directory.GetFiles(folder, "*.shp").Concat(Directory.GetFiles(folder, "*.dbf")).Select(Function(f) IO.Path.Combine(folder, IO.Path.GetFileNameWithoutExtension(f))).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(s) s)
                For Each b In names
                    Dim isFc = TableStore.IsFeatureClass(b)
                    If any OrElse (isFc AndAlso type = esriDatasetType.esriDTFeatureClass) OrElse (Not isFc AndAlso type = esriDatasetType.esriDTTable) Then l.Add(OpenTableAt(b, IO.Path.GetFileName(b)))
                Next
            End If
            If any OrElse type = esriDatasetType.esriDTRasterDataset Then
                For Each f In Directory.GetFiles(folder, "*.flt").OrderBy(Function(s) s)
                    l.Add(New RasterDataset(Me, IO.Path.Combine(folder, IO.Path.GetFileNameWithoutExtension(f))))
                Next
            End If
            If any OrElse type = esriDatasetType.esriDTTin Then
                For Each d In Directory.GetDirectories(folder).OrderBy(Function(s) s)
                    If Tin.IsTinFolder(d) Then l.Add(Tin.Load(Me, d))
                Next
            End If
            If includeFeatureDatasets AndAlso (any OrElse type = esriDatasetType.esriDTFeatureDataset) Then
                For Each d In Directory.GetDirectories(folder).OrderBy(Function(s) s)
                    If FeatureDataset.IsFeatureDatasetFolder(d) Then l.Add(New FeatureDataset(Me, d))
                Next
            End If
            If any OrElse type = esriDatasetType.esriDTRasterCatalog Then
                For Each d In Directory.GetDirectories(folder).OrderBy(Function(s) s)
                    If RasterCatalog.IsCatalogFolder(d) Then l.Add(RasterCatalog.Open(Me, d))
                Next
            End If
            Return l
        End Function

        '---- IFeatureWorkspace
        Friend Function CreateClassIn(ByVal folder As String, ByVal Name As String, ByVal Fields As IFields, ByVal featureType As esriFeatureType, ByVal isFeatureClass As Boolean) As Table
            Dim n = StripName(Name)
            Dim base = IO.Path.Combine(folder, n)
            If FindBase(n) IsNot Nothing OrElse TableStore.Exists(base) Then Throw New IOException("A dataset named " & n & " already exists in " & Root)
            Directory.CreateDirectory(folder)
            Dim fs As Fields = DirectCast(DirectCast(Fields, IClone).Clone(), Fields)
            If fs.OidIndex < 0 Then
                Dim oid As New Field() With {.Name = If(Kind = WorkspaceKind.Folder, "FID", "OBJECTID"), .Type = esriFieldType.esriFieldTypeOID, .IsNullable = False}
                Dim all = Enumerable.Range(0, fs.FieldCount).Select(Function(i) fs.Field(i)).ToList()
                fs = New Fields()
                fs.AddField(oid)
                For Each f In all
                    fs.AddField(f)
                Next
            End If
            If isFeatureClass AndAlso fs.ShapeIndex < 0 Then Throw New ArgumentException("A feature class needs a geometry field")
            Dim t As Table = If(isFeatureClass, New FeatureClass(), New Table())
            t.Init(Me, base, fs, featureType)
            If isFeatureClass AndAlso Not String.Equals(folder, Root, StringComparison.OrdinalIgnoreCase) Then
                Dim fd = New FeatureDataset(Me, folder)
                DirectCast(t, FeatureClass).Dataset = fd
                Dim gd = TryCast(fs.Field(fs.ShapeIndex).GeometryDef, GeometryDef)
                If gd IsNot Nothing AndAlso gd.SpatialReference Is Nothing Then gd.SpatialReference = fd.SpatialReference
            End If
            TableStore.Create(t)
            Return t
        End Function

        ''' <summary>
        ''' In this stub CLSID, EXTCLSID, ShapeFieldName and ConfigKeyword are ignored, so the shape
        ''' field is whatever geometry field Fields already has; in ArcObjects, ShapeFieldName names
        ''' the shape field.
        ''' </summary>
        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Return DirectCast(CreateClassIn(Root, Name, Fields, FeatureType, True), IFeatureClass)
        End Function
        Public Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Return CreateClassIn(Root, Name, Fields, esriFeatureType.esriFTSimple, False)
        End Function
        Public Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            Dim d = IO.Path.Combine(Root, Name)
            If Directory.Exists(d) Then Throw New IOException("A dataset named " & Name & " already exists in " & Root)
            Return FeatureDataset.Create(Me, d, SpatialReference)
        End Function
        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim base = FindBase(Name)
            If base IsNot Nothing AndAlso Not TableStore.IsFeatureClass(base) Then base = Nothing
            Return DirectCast(OpenTableAt(base, Name), IFeatureClass)
        End Function
        Public Function OpenTable(ByVal Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Return OpenTableAt(FindBase(Name), Name)
        End Function
        Public Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Dim d = PathCase.Fix(IO.Path.Combine(Root, Name))
            If Not FeatureDataset.IsFeatureDatasetFolder(d) Then Throw New DirectoryNotFoundException("Feature dataset not found: " & Name)
            Return New FeatureDataset(Me, d)
        End Function
        Public Function CreateQueryDef() As IQueryDef Implements IFeatureWorkspace.CreateQueryDef
            Return New QueryDef() With {.Workspace = Me}
        End Function

        '---- IWorkspaceEdit: changes are written as they are made; the files as they were before
        ' the session (or the operation) are kept so that they can be put back.
        Public Sub StartEditing(ByVal withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            ' withUndoRedo is ignored in this stub. In ArcObjects it decides whether edit
            ' operations can be undone and redone.
            EditSession.Start(Root)
        End Sub
        Public Sub StopEditing(ByVal saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            EditSession.Finish(Root, saveEdits)
        End Sub
        Public Sub StartEditOperation() Implements IWorkspaceEdit.StartEditOperation
            EditSession.StartOperation(Root)
        End Sub
        Public Sub StopEditOperation() Implements IWorkspaceEdit.StopEditOperation
            EditSession.StopOperation(Root, True)
        End Sub
        Public Sub AbortEditOperation() Implements IWorkspaceEdit.AbortEditOperation
            EditSession.StopOperation(Root, False)
        End Sub
        Public Function IsBeingEdited() As Boolean Implements IWorkspaceEdit.IsBeingEdited
            Return EditSession.IsEditing(Root)
        End Function

        '---- IDataset
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return IO.Path.GetFileName(Root)
            End Get
        End Property
        ''' <summary>
        ''' The setter does nothing in this stub, so BrowseName always gives the folder's name. In
        ''' ArcObjects, BrowseName can be set.
        ''' </summary>
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return If(Kind = WorkspaceKind.Geodatabase, "Geodatabase", "Folder")
            End Get
        End Property
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return MakeName()
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTContainer
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return Datasets(esriDatasetType.esriDTAny)
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function
        Public Sub Delete() Implements IDataset.Delete
            If Directory.Exists(Root) Then Directory.Delete(Root, True)
        End Sub

        '---- rasters
        Public Function OpenRasterDataset(ByVal Name As String) As IRasterDataset Implements ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace.OpenRasterDataset
            Dim base = PathCase.FixBase(IO.Path.Combine(Root, RasterDataset.StripRasterName(Name)), ".flt")
            If Not File.Exists(base & ".flt") Then Throw New FileNotFoundException("Raster dataset not found: " & Name & " in " & Root)
            Return New RasterDataset(Me, base)
        End Function
        Public Function CreateRasterDataset(ByVal Name As String, ByVal Format As String, ByVal Origin As IPoint, ByVal ColumnCount As Integer, ByVal RowCount As Integer, ByVal cellSizeX As Double, ByVal cellSizeY As Double, ByVal NumBands As Integer, ByVal PixelType As rstPixelType, ByVal SpatialReference As ISpatialReference, ByVal Permanent As Boolean) As IRasterDataset Implements ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2.CreateRasterDataset
            Directory.CreateDirectory(Root)
            ' In this stub Format, cellSizeY, NumBands and Permanent are ignored. The raster is
            ' always written as a GridFloat file using only cellSizeX as the cell size. In
            ' ArcObjects, the Format argument chooses the raster format that is written.
            Dim g As New FloatGrid(ColumnCount, RowCount, Origin.X, Origin.Y, cellSizeX)
            g.SpatialReference = SpatialReference
            g.PixelType = PixelType
            Dim base = IO.Path.Combine(Root, RasterDataset.StripRasterName(Name))
            g.Save(base)
            Return New RasterDataset(Me, base)
        End Function
        Public Function OpenRasterCatalog(ByVal Name As String) As IRasterCatalog Implements IRasterWorkspaceEx.OpenRasterCatalog
            Dim d = PathCase.Fix(IO.Path.Combine(Root, Name))
            If Not RasterCatalog.IsCatalogFolder(d) Then Throw New DirectoryNotFoundException("Raster catalog not found: " & Name)
            Return RasterCatalog.Open(Me, d)
        End Function

        '---- TINs
        Public Function IsTin(ByVal Name As String) As Boolean Implements ESRI.ArcGIS.DataSourcesFile.ITinWorkspace.IsTin
            Return Tin.IsTinFolder(PathCase.Fix(IO.Path.Combine(Root, Name)))
        End Function
        Public Function OpenTin(ByVal Name As String) As ITin Implements ESRI.ArcGIS.DataSourcesFile.ITinWorkspace.OpenTin
            Dim d = PathCase.Fix(IO.Path.Combine(Root, Name))
            If Not Tin.IsTinFolder(d) Then Throw New DirectoryNotFoundException("TIN not found: " & Name & " in " & Root)
            Return Tin.Load(Me, d)
        End Function
    End Class

    ''' <summary>Paths as the code writes them may differ in case from the files (names are not
    ''' case-sensitive where the code comes from): each part is matched without regard to case.</summary>
    Friend NotInheritable Class PathCase
        ''' <summary>The existing path that matches, or the path as given.</summary>
        Public Shared Function Fix(ByVal p As String) As String
            If String.IsNullOrEmpty(p) OrElse File.Exists(p) OrElse Directory.Exists(p) Then Return p
            Dim parent = IO.Path.GetDirectoryName(p)
            If String.IsNullOrEmpty(parent) Then Return p
            Dim fixedParent = Fix(parent)
            If Not Directory.Exists(fixedParent) Then Return p
            Dim name = IO.Path.GetFileName(p)
            For Each e In Directory.EnumerateFileSystemEntries(fixedParent)
                If String.Equals(IO.Path.GetFileName(e), name, StringComparison.OrdinalIgnoreCase) Then Return e
            Next
            Return IO.Path.Combine(fixedParent, name)
        End Function
        ''' <summary>A base path (no extension) whose file with one of the extensions exists, matched without regard to case.</summary>
        Public Shared Function FixBase(ByVal basePath As String, ParamArray exts As String()) As String
            If exts.Any(Function(x) File.Exists(basePath & x)) Then Return basePath
            Dim folder = Fix(IO.Path.GetDirectoryName(basePath))
            Dim name = IO.Path.GetFileName(basePath)
            If Not Directory.Exists(folder) Then Return basePath
            For Each x In exts
                For Each f In Directory.EnumerateFiles(folder)
                    If String.Equals(IO.Path.GetFileName(f), name & x, StringComparison.OrdinalIgnoreCase) Then Return f.Substring(0, f.Length - x.Length)
                Next
            Next
            Return IO.Path.Combine(folder, name)
        End Function
    End Class

    ''' <summary>Edit sessions by workspace folder: the bytes of each table's files before its first
    ''' change in the session and in the current operation.</summary>
    Friend NotInheritable Class EditSession
        Private Shared ReadOnly s_sessions As New Dictionary(Of String, EditSession)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_before As New Dictionary(Of String, Dictionary(Of String, Byte()))(StringComparer.OrdinalIgnoreCase)
        Private m_operation As Dictionary(Of String, Dictionary(Of String, Byte()))
        Private Shared ReadOnly Exts As String() = {".shp", ".shx", ".dbf", ".prj", ".cpg", ".fields"}

        Public Shared Sub Start(ByVal root As String)
            TableStore.FlushAll(root)
            SyncLock s_sessions
                s_sessions(root) = New EditSession()
            End SyncLock
        End Sub
        Public Shared Function IsEditing(ByVal root As String) As Boolean
            SyncLock s_sessions
                Return s_sessions.ContainsKey(root)
            End SyncLock
        End Function
        Private Shared Function Find(ByVal basePath As String) As EditSession
            SyncLock s_sessions
                For Each kv In s_sessions
                    If basePath.StartsWith(kv.Key & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Return kv.Value
                Next
            End SyncLock
            Return Nothing
        End Function
        Private Shared Function Snapshot(ByVal basePath As String) As Dictionary(Of String, Byte())
            Dim d As New Dictionary(Of String, Byte())
            For Each ext In Exts
                If File.Exists(basePath & ext) Then d(ext) = File.ReadAllBytes(basePath & ext)
            Next
            Return d
        End Function
        ''' <summary>Called before a table's files are written.</summary>
        Public Shared Sub BeforeWrite(ByVal basePath As String)
            Dim s = Find(basePath)
            If s Is Nothing Then Return
            If Not s.m_before.ContainsKey(basePath) Then s.m_before(basePath) = Snapshot(basePath)
            If s.m_operation IsNot Nothing AndAlso Not s.m_operation.ContainsKey(basePath) Then s.m_operation(basePath) = Snapshot(basePath)
        End Sub
        Private Shared Sub Restore(ByVal saved As Dictionary(Of String, Dictionary(Of String, Byte())))
            For Each kv In saved
                TableStore.Discard(kv.Key)
                For Each ext In Exts
                    If File.Exists(kv.Key & ext) Then File.Delete(kv.Key & ext)
                Next
                For Each f In kv.Value
                    File.WriteAllBytes(kv.Key & f.Key, f.Value)
                Next
                TableStore.Reload(kv.Key)
            Next
        End Sub
        Public Shared Sub StartOperation(ByVal root As String)
            TableStore.FlushAll(root)
            SyncLock s_sessions
                Dim s As EditSession = Nothing
                If s_sessions.TryGetValue(root, s) Then s.m_operation = New Dictionary(Of String, Dictionary(Of String, Byte()))(StringComparer.OrdinalIgnoreCase)
            End SyncLock
        End Sub
        Public Shared Sub StopOperation(ByVal root As String, ByVal keep As Boolean)
            SyncLock s_sessions
                Dim s As EditSession = Nothing
                If Not s_sessions.TryGetValue(root, s) OrElse s.m_operation Is Nothing Then Return
                If keep Then TableStore.FlushAll(root) Else Restore(s.m_operation)
                s.m_operation = Nothing
            End SyncLock
        End Sub
        Public Shared Sub Finish(ByVal root As String, ByVal save As Boolean)
            SyncLock s_sessions
                Dim s As EditSession = Nothing
                If Not s_sessions.TryGetValue(root, s) Then Return
                If save Then TableStore.FlushAll(root) Else Restore(s.m_before)
                s_sessions.Remove(root)
            End SyncLock
        End Sub
    End Class

    ''' <summary>A feature dataset: a folder of feature classes inside a geodatabase folder.</summary>
    Public Class FeatureDataset
        Implements IFeatureDataset, IGeoDataset, IFeatureClassContainer, IGeoDatasetSchemaEdit

        Private Const Marker As String = "featuredataset.prj"
        Friend ReadOnly Owner As Workspace
        Friend ReadOnly Folder As String

        Friend Sub New(ByVal ws As Workspace, ByVal folder As String)
            Owner = ws
            Me.Folder = folder
        End Sub

        Friend Shared Function IsFeatureDatasetFolder(ByVal d As String) As Boolean
            Return File.Exists(IO.Path.Combine(d, Marker))
        End Function

        Friend Shared Function Create(ByVal ws As Workspace, ByVal d As String, ByVal sr As ISpatialReference) As FeatureDataset
            Directory.CreateDirectory(d)
            Dim wkt As String = ""
            If sr IsNot Nothing AndAlso TypeOf sr Is IESRISpatialReference Then
                Dim n As Integer
                DirectCast(sr, IESRISpatialReference).ExportToESRISpatialReference(wkt, n)
            End If
            File.WriteAllText(IO.Path.Combine(d, Marker), wkt)
            Return New FeatureDataset(ws, d)
        End Function

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Dim p = IO.Path.Combine(Folder, Marker)
                Return If(File.Exists(p), SpatialReferenceStandIn.FromWkt(File.ReadAllText(p)), Nothing)
            End Get
        End Property
        Public ReadOnly Property CanAlterSpatialReference As Boolean Implements IGeoDatasetSchemaEdit.CanAlterSpatialReference
            Get
                Return True
            End Get
        End Property
        ''' <summary>The dataset's reference and that of every feature class in it.</summary>
        Public Sub AlterSpatialReference(ByVal spatialReference As ISpatialReference) Implements IGeoDatasetSchemaEdit.AlterSpatialReference
            Create(Owner, Folder, spatialReference)
            For Each d In Owner.ListDatasets(Folder, esriDatasetType.esriDTFeatureClass, False)
                DirectCast(d, IGeoDatasetSchemaEdit).AlterSpatialReference(spatialReference)
            Next
        End Sub
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim e As New Envelope()
                For Each d In Owner.ListDatasets(Folder, esriDatasetType.esriDTFeatureClass, False)
                    e.Union(DirectCast(d, IGeoDataset).Extent)
                Next
                Return e
            End Get
        End Property
        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureDataset.CreateFeatureClass
            Return DirectCast(Owner.CreateClassIn(Folder, Name, Fields, FeatureType, True), IFeatureClass)
        End Function
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return IO.Path.GetFileName(Folder)
            End Get
        End Property
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "Feature Dataset"
            End Get
        End Property
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Dim n As New FeatureDatasetName()
                n.Name = Name
                n.WorkspaceName = Owner.MakeName()
                Return n
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTFeatureDataset
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Owner
            End Get
        End Property
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New EnumDataset(Owner.ListDatasets(Folder, esriDatasetType.esriDTAny, False))
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function
        Public Sub Delete() Implements IDataset.Delete
            For Each f In Directory.GetFiles(Folder)
                TableStore.Forget(IO.Path.Combine(Folder, IO.Path.GetFileNameWithoutExtension(f)))
            Next
            Directory.Delete(Folder, True)
        End Sub
        Public ReadOnly Property ClassCount As Integer Implements IFeatureClassContainer.ClassCount
            Get
                Return Owner.ListDatasets(Folder, esriDatasetType.esriDTFeatureClass, False).Count
            End Get
        End Property
        Public ReadOnly Property [Class](ByVal Index As Integer) As IFeatureClass Implements IFeatureClassContainer.Class
            Get
                Return DirectCast(Owner.ListDatasets(Folder, esriDatasetType.esriDTFeatureClass, False)(Index), IFeatureClass)
            End Get
        End Property
        Public ReadOnly Property ClassByName(ByVal Name As String) As IFeatureClass Implements IFeatureClassContainer.ClassByName
            Get
                Dim b = IO.Path.Combine(Folder, ESRI.ArcGIS.Geodatabase.Workspace.StripName(Name))
                If Not TableStore.IsFeatureClass(b) Then Return Nothing
                Return DirectCast(Owner.OpenTableAt(b, Name), IFeatureClass)
            End Get
        End Property
    End Class

    Public Class EnumDataset
        Implements IEnumDataset
        Private ReadOnly m_items As List(Of IDataset)
        Private m_pos As Integer
        Friend Sub New(ByVal items As List(Of IDataset))
            m_items = items
        End Sub
        Public Function [Next]() As IDataset Implements IEnumDataset.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function
        Public Sub Reset() Implements IEnumDataset.Reset
            m_pos = 0
        End Sub
    End Class

    '====================================================================== names

    Public Class WorkspaceName
        Implements IWorkspaceName, IName
        Public Property PathName As String Implements IWorkspaceName.PathName
        Public Property WorkspaceFactoryProgID As String Implements IWorkspaceName.WorkspaceFactoryProgID
        Public ReadOnly Property WorkspaceFactory As IWorkspaceFactory Implements IWorkspaceName.WorkspaceFactory
            Get
                Dim p = If(WorkspaceFactoryProgID, "").ToLowerInvariant()
                If p.Contains("access") Then Return New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory()
                If p.Contains("filegdb") Then Return New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory()
                If p.Contains("raster") Then Return New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory()
                If p.Contains("tin") Then Return New ESRI.ArcGIS.DataSourcesFile.TinWorkspaceFactory()
                Return New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory()
            End Get
        End Property
        Public Function Open() As Object Implements IName.Open
            Return WorkspaceFactory.OpenFromFile(PathName, 0)
        End Function
    End Class


    Public Class DatasetName
        Implements IDatasetName, IName
        Public Property Name As String Implements IDatasetName.Name
        Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName
        Friend ReadOnly Property FolderWorkspace As Workspace
            Get
                Return DirectCast(DirectCast(WorkspaceName, IName).Open(), Workspace)
            End Get
        End Property
        Public Overridable Function Open() As Object Implements IName.Open
            Return FolderWorkspace.OpenTable(Name)
        End Function
    End Class

    Public Class FeatureDatasetName
        Inherits DatasetName
        Public Overrides Function Open() As Object
            Return FolderWorkspace.OpenFeatureDataset(Name)
        End Function
    End Class

    Public Class FeatureClassName
        Inherits DatasetName
        Implements IFeatureClassName
        Public Property FeatureDatasetName As IDatasetName Implements IFeatureClassName.FeatureDatasetName
        Public Property FeatureType As esriFeatureType = esriFeatureType.esriFTSimple Implements IFeatureClassName.FeatureType
        Public Property ShapeFieldName As String = "Shape" Implements IFeatureClassName.ShapeFieldName
        Public Property ShapeType As esriGeometryType Implements IFeatureClassName.ShapeType
        Public Overrides Function Open() As Object
            Return FolderWorkspace.OpenFeatureClass(Name)
        End Function
    End Class




    '====================================================================== factories

    ''' <summary>Workspace factories: each makes and opens folder workspaces.</summary>
    Public MustInherit Class FolderWorkspaceFactory
        Implements IWorkspaceFactory2

        Friend MustOverride ReadOnly Property Kind As WorkspaceKind
        Friend Overridable ReadOnly Property Extension As String
            Get
                Return ""
            End Get
        End Property

        Public Function Create(ByVal parentDirectory As String, ByVal Name As String, ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Dim n = Name
            If Extension <> "" AndAlso Not n.EndsWith(Extension, StringComparison.OrdinalIgnoreCase) Then n &= Extension
            Dim p = IO.Path.Combine(parentDirectory, n)
            If Kind = WorkspaceKind.Geodatabase AndAlso Directory.Exists(p) Then Throw New IOException("The workspace already exists: " & p)
            Directory.CreateDirectory(p)
            Return New Workspace(p, Kind, Me).MakeName()
        End Function

        Public Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Dim p = ConnectionProperties.GetProperty("DATABASE")
            If p Is Nothing Then p = ConnectionProperties.GetProperty("WORKSPACE")
            If p Is Nothing Then Throw New ArgumentException("The connection properties name no DATABASE or WORKSPACE")
            Return OpenFromFile(CStr(p), hWnd)
        End Function

        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If Not IsWorkspace(fileName) Then Throw New DirectoryNotFoundException("Workspace not found: " & fileName)
            Return New Workspace(fileName, Kind, Me)
        End Function

        Public ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
            Get
                Return If(Kind = WorkspaceKind.Geodatabase, esriWorkspaceType.esriLocalDatabaseWorkspace, esriWorkspaceType.esriFileSystemWorkspace)
            End Get
        End Property

        Public Overridable Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            If String.IsNullOrEmpty(fileName) OrElse Not Directory.Exists(PathCase.Fix(fileName)) Then Return False
            If Extension <> "" Then Return fileName.TrimEnd("\"c, "/"c).EndsWith(Extension, StringComparison.OrdinalIgnoreCase)
            Return True
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB

    Public Class FileGDBWorkspaceFactory
        Inherits ESRI.ArcGIS.Geodatabase.FolderWorkspaceFactory
        Friend Overrides ReadOnly Property Kind As ESRI.ArcGIS.Geodatabase.WorkspaceKind
            Get
                Return ESRI.ArcGIS.Geodatabase.WorkspaceKind.Geodatabase
            End Get
        End Property
        Friend Overrides ReadOnly Property Extension As String
            Get
                Return ".gdb"
            End Get
        End Property
    End Class

    Public Class FileGDBWorkspaceFactoryClass
        Inherits FileGDBWorkspaceFactory
    End Class

    ''' <summary>
    ''' In this stub a personal geodatabase is a folder named *.mdb. In ArcObjects it is a single
    ''' .mdb database file.
    ''' </summary>
    Public Class AccessWorkspaceFactory
        Inherits ESRI.ArcGIS.Geodatabase.FolderWorkspaceFactory
        Friend Overrides ReadOnly Property Kind As ESRI.ArcGIS.Geodatabase.WorkspaceKind
            Get
                Return ESRI.ArcGIS.Geodatabase.WorkspaceKind.Geodatabase
            End Get
        End Property
        Friend Overrides ReadOnly Property Extension As String
            Get
                Return ".mdb"
            End Get
        End Property
    End Class

    Public Class AccessWorkspaceFactoryClass
        Inherits AccessWorkspaceFactory
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    Public Interface ITinWorkspace
        Function IsTin(ByVal Name As String) As Boolean
        Function OpenTin(ByVal Name As String) As ESRI.ArcGIS.Geodatabase.ITin
    End Interface

    Public Class ShapefileWorkspaceFactory
        Inherits ESRI.ArcGIS.Geodatabase.FolderWorkspaceFactory
        Friend Overrides ReadOnly Property Kind As ESRI.ArcGIS.Geodatabase.WorkspaceKind
            Get
                Return ESRI.ArcGIS.Geodatabase.WorkspaceKind.Folder
            End Get
        End Property
    End Class

    Public Class ShapefileWorkspaceFactoryClass
        Inherits ShapefileWorkspaceFactory
    End Class

    Public Class TinWorkspaceFactory
        Inherits ShapefileWorkspaceFactory
    End Class


    Public Class ArcInfoWorkspaceFactory
        Inherits ShapefileWorkspaceFactory
    End Class


End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Class RasterWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
    End Class

    Public Class RasterWorkspaceFactoryClass
        Inherits RasterWorkspaceFactory
    End Class

End Namespace
