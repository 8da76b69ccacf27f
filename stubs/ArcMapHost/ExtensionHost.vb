' Stand-in for ArcMap: what the application does with an extension's assembly. It registers
' the classes (their COM registration functions fill the component categories), finds the
' menus and commands there, creates each by its ProgID once and hands it the application in
' OnCreate, and loads the datasets of a workspace folder as layers of the focus map.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI

''' <summary>One entry of a menu definition.</summary>
Public Class ItemDef
    Implements IItemDef
    Public Property ID As String = "" Implements IItemDef.ID
    Public Property Group As Boolean Implements IItemDef.Group
End Class

''' <summary>The application with the extensions' menus and commands.</summary>
Public Class ExtensionHost

    Private ReadOnly m_app As AppRef
    Private ReadOnly m_types As New List(Of Type)
    Private ReadOnly m_items As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal app As AppRef)
        m_app = app
    End Sub

    Public ReadOnly Property Application As AppRef
        Get
            Return m_app
        End Get
    End Property

    Public ReadOnly Property Document As MxDocument
        Get
            Return CType(m_app.Document, MxDocument)
        End Get
    End Property

    ''' <summary>A class's CLSID: its Guid (which ComClass gives too).</summary>
    Private Shared Function ClsidOf(ByVal t As Type) As String
        Return t.GUID.ToString()
    End Function

    ''' <summary>A class's ProgID: its ProgId attribute, else its full name (as COM interop registers it).</summary>
    Public Shared Function ProgIdOf(ByVal t As Type) As String
        Dim p As ProgIdAttribute = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
        Return If(p IsNot Nothing, p.Value, t.FullName)
    End Function

    ''' <summary>Registers the public classes of the assembly: runs each one's COM registration function.</summary>
    Public Sub Register(ByVal extension As Assembly)
        For Each t As Type In extension.GetTypes()
            If Not t.IsClass OrElse Not t.IsPublic Then Continue For
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                If Attribute.GetCustomAttribute(m, GetType(ComRegisterFunctionAttribute)) Is Nothing Then Continue For
                Dim ps As ParameterInfo() = m.GetParameters()
                If ps.Length <> 1 Then Continue For
                Dim arg As Object = If(ps(0).ParameterType Is GetType(Type), CObj(t), CObj("HKEY_CLASSES_ROOT\CLSID\{" & ClsidOf(t) & "}"))
                m.Invoke(Nothing, New Object() {arg})
            Next
            m_types.Add(t)
        Next
    End Sub

    Private Function Registered(ByVal category As ComponentCategory) As List(Of Type)
        Return m_types.Where(Function(t) category.Contains(ClsidOf(t))).ToList()
    End Function

    ''' <summary>The ProgIDs of the registered menus no other menu lists: the menus of the menu bar.</summary>
    Public Function TopMenus() As List(Of String)
        Dim menus As List(Of String) = Registered(MxCommandBars.Category).Select(Function(t) ProgIdOf(t)).ToList()
        Dim subMenus As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each id As String In menus
            Dim def As IMenuDef = TryCast(CreateItem(id), IMenuDef)
            If def Is Nothing Then Continue For
            For Each item As ItemDef In Items(def)
                subMenus.Add(item.ID)
            Next
        Next
        Return menus.Where(Function(id) Not subMenus.Contains(id)).ToList()
    End Function

    ''' <summary>The items of a menu definition, in order; a position left empty is skipped, as ArcMap does.</summary>
    Public Shared Function Items(ByVal def As IMenuDef) As List(Of ItemDef)
        Dim result As New List(Of ItemDef)
        For i As Integer = 0 To def.ItemCount - 1
            Dim item As New ItemDef()
            def.GetItemInfo(i, item)
            If item.ID <> "" Then result.Add(item)
        Next
        Return result
    End Function

    ''' <summary>The registered commands and tools of a category (as their Category says), by caption.</summary>
    Public Function Commands(ByVal category As String) As List(Of ICommand)
        Dim result As New List(Of ICommand)
        For Each t As Type In Registered(MxCommands.Category)
            Dim c As ICommand = TryCast(CreateItem(ProgIdOf(t)), ICommand)
            If c IsNot Nothing AndAlso String.Equals(c.Category, category, StringComparison.OrdinalIgnoreCase) Then result.Add(c)
        Next
        Return result.OrderBy(Function(c) c.Caption).ToList()
    End Function

    ''' <summary>
    ''' The menu, command or tool of this ProgID, made once by the class the ProgID names; a command
    ''' gets OnCreate(application) when it is made. A ProgID no class has raises an error.
    ''' </summary>
    Public Function CreateItem(ByVal progId As String) As Object
        Dim item As Object = Nothing
        If m_items.TryGetValue(progId, item) Then Return item
        item = New ObjectFactory().Create(progId)
        m_items(progId) = item
        Dim cmd As ICommand = TryCast(item, ICommand)
        If cmd IsNot Nothing Then cmd.OnCreate(m_app)
        Return item
    End Function

    ''' <summary>
    ''' Adds the datasets of a workspace folder to the focus map: feature classes (also inside
    ''' feature datasets), rasters and TINs as layers, tables as standalone tables; the geodatabases
    ''' (*.gdb, *.mdb folders) in it likewise. Returns the number of layers and tables added.
    ''' </summary>
    Public Function AddData(ByVal folder As String) As Integer
        Dim n As Integer = 0
        Dim ext As String = Path.GetExtension(folder.TrimEnd("\"c, "/"c)).ToLowerInvariant()
        Dim factory As IWorkspaceFactory
        Select Case ext
            Case ".gdb" : factory = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory()
            Case ".mdb" : factory = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory()
            Case Else : factory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory()
        End Select
        Dim ws As IWorkspace = factory.OpenFromFile(folder, m_app.hWnd)
        Dim datasets As IEnumDataset = ws.Datasets(esriDatasetType.esriDTAny)
        Dim ds As IDataset = datasets.Next()
        While ds IsNot Nothing
            n += AddDataset(ds)
            ds = datasets.Next()
        End While
        If ext = "" Then
            For Each gdb As String In Directory.GetDirectories(folder)
                Dim e As String = Path.GetExtension(gdb).ToLowerInvariant()
                If e = ".gdb" OrElse e = ".mdb" Then n += AddData(gdb)
            Next
        End If
        Document.UpdateContents()
        Return n
    End Function

    ''' <summary>Adds one dataset (a feature dataset's feature classes) to the focus map.</summary>
    Public Function AddDataset(ByVal ds As IDataset) As Integer
        Dim map As IMap = Document.FocusMap
        Select Case ds.Type
            Case esriDatasetType.esriDTFeatureClass
                Dim fl As New FeatureLayer()
                fl.FeatureClass = CType(ds, IFeatureClass)
                fl.Name = ds.Name
                map.AddLayer(fl)
                Return 1
            Case esriDatasetType.esriDTRasterDataset
                Dim rl As New RasterLayer()
                rl.CreateFromDataset(CType(ds, IRasterDataset))
                rl.Name = ds.Name
                map.AddLayer(rl)
                Return 1
            Case esriDatasetType.esriDTTin
                Dim tl As New TinLayer()
                tl.Dataset = CType(ds, ITin)
                tl.Name = ds.Name
                map.AddLayer(tl)
                Return 1
            Case esriDatasetType.esriDTTable
                Dim st As New StandaloneTable()
                st.Table = CType(ds, ITable)
                CType(map, IStandaloneTableCollection).AddStandaloneTable(st)
                Return 1
            Case esriDatasetType.esriDTFeatureDataset
                Dim n As Integer = 0
                Dim subs As IEnumDataset = ds.Subsets
                Dim s As IDataset = subs.Next()
                While s IsNot Nothing
                    n += AddDataset(s)
                    s = subs.Next()
                End While
                Return n
        End Select
        Return 0
    End Function

End Class
