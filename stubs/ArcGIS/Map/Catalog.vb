' Stand-in for ArcCatalog objects (ESRI.ArcGIS.Catalog, ESRI.ArcGIS.CatalogUI): catalog items
' named by their path, the object filters, and the Gx dialog as a plain WinForms file or folder
' picker over the stand-in's datasets (shapefiles, GridFloat rasters; TINs and workspaces are folders).
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Catalog

    Public Interface IGxObject
        ReadOnly Property FullName As String
        ReadOnly Property Name As String
    End Interface

    Public Interface IEnumGxObject
        Function [Next]() As IGxObject
        Sub Reset()
    End Interface

    Public Interface IGxDatabase
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IGxRemoteDatabaseFolder
        ReadOnly Property Path As String
    End Interface

    Public Interface IGxCatalog
        Function GetObjectFromFullName(ByVal name As String, ByRef numFound As Integer) As Object
    End Interface

    ''' <summary>Which catalog items a dialog shows and lets the user choose.</summary>
    Public Interface IGxObjectFilter
        ReadOnly Property Description As String
        ''' <summary>Whether the user picks folders (True) or files (False).</summary>
        ReadOnly Property PicksFolders As Boolean
        ''' <summary>The file dialog's filter string, for a filter that picks files.</summary>
        ReadOnly Property FileFilter As String
        Function CanChooseObject(ByVal path As String) As Boolean
    End Interface

    ''' <summary>A catalog item: a file or folder named by its full path.</summary>
    Public Class GxObject
        Implements IGxObject

        Public Sub New(ByVal fullName As String)
            Me.FullName = fullName.TrimEnd("\"c, "/"c)
        End Sub

        Public ReadOnly Property FullName As String Implements IGxObject.FullName

        Public ReadOnly Property Name As String Implements IGxObject.Name
            Get
                Return Path.GetFileName(FullName)
            End Get
        End Property
    End Class

    ''' <summary>A workspace folder (plain, or a personal or file geodatabase) opened with the factory its path calls for.</summary>
    Public Class GxDatabase
        Inherits GxObject
        Implements IGxDatabase

        Public Sub New(ByVal fullName As String)
            MyBase.New(fullName)
        End Sub

        Public ReadOnly Property Workspace As IWorkspace Implements IGxDatabase.Workspace
            Get
                Dim ext As String = Path.GetExtension(FullName).ToLowerInvariant()
                Dim f As IWorkspaceFactory
                Select Case ext
                    Case ".mdb" : f = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory()
                    Case ".gdb" : f = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory()
                    Case Else : f = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory()
                End Select
                If Not f.IsWorkspace(FullName) Then Return Nothing
                Return f.OpenFromFile(FullName, 0)
            End Get
        End Property
    End Class

    ''' <summary>The folder that holds database connection files.</summary>
    Public Class GxRemoteDatabaseFolder
        Inherits GxObject
        Implements IGxRemoteDatabaseFolder

        Public Sub New(ByVal fullName As String)
            MyBase.New(fullName)
        End Sub

        Public ReadOnly Property Path As String Implements IGxRemoteDatabaseFolder.Path
            Get
                Return FullName
            End Get
        End Property
    End Class

    ''' <summary>Catalog items in order.</summary>
    Public Class EnumGxObject
        Implements IEnumGxObject
        Private ReadOnly m_items As List(Of IGxObject)
        Private m_pos As Integer
        Public Sub New(ByVal items As IEnumerable(Of IGxObject))
            m_items = New List(Of IGxObject)(items)
        End Sub
        Public Function [Next]() As IGxObject Implements IEnumGxObject.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function
        Public Sub Reset() Implements IEnumGxObject.Reset
            m_pos = 0
        End Sub
    End Class

    ''' <summary>
    ''' The catalog: "Database Connections" is the connections folder under the user's application
    ''' data; any other name is the existing file or folder of that path (Nothing, numFound 0, if none).
    ''' </summary>
    Public Class GxCatalog
        Implements IGxCatalog

        Public Function GetObjectFromFullName(ByVal name As String, ByRef numFound As Integer) As Object Implements IGxCatalog.GetObjectFromFullName
            numFound = 0
            If String.IsNullOrEmpty(name) Then Return Nothing
            If String.Equals(name, "Database Connections", StringComparison.OrdinalIgnoreCase) Then
                Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ESRI", "ArcCatalog")
                Directory.CreateDirectory(dir)
                numFound = 1
                Return New GxRemoteDatabaseFolder(dir)
            End If
            If Directory.Exists(name) Then
                numFound = 1
                ' Every existing folder comes back as a GxDatabase, so a plain folder also answers
                ' IGxDatabase and opens as a shapefile workspace; in ArcCatalog a plain folder is
                ' a folder item with no IGxDatabase.
                Return New GxDatabase(name)
            End If
            If File.Exists(name) Then
                numFound = 1
                Return New GxObject(name)
            End If
            Return Nothing
        End Function
    End Class


    ''' <summary>Folders: plain folders and geodatabases (.gdb and .mdb folders).</summary>
    Public Class GxFilterContainers
        Implements IGxObjectFilter
        Public ReadOnly Property Description As String = "Folders and geodatabases" Implements IGxObjectFilter.Description
        Public ReadOnly Property PicksFolders As Boolean = True Implements IGxObjectFilter.PicksFolders
        Public ReadOnly Property FileFilter As String = "" Implements IGxObjectFilter.FileFilter
        Public Function CanChooseObject(ByVal p As String) As Boolean Implements IGxObjectFilter.CanChooseObject
            Return Directory.Exists(p)
        End Function
    End Class

    ''' <summary>Feature classes: shapefiles.</summary>
    Public Class GxFilterFeatureClasses
        Implements IGxObjectFilter
        Public ReadOnly Property Description As String = "Feature classes" Implements IGxObjectFilter.Description
        Public ReadOnly Property PicksFolders As Boolean = False Implements IGxObjectFilter.PicksFolders
        Public ReadOnly Property FileFilter As String = "Shapefiles (*.shp)|*.shp" Implements IGxObjectFilter.FileFilter
        ''' <summary>
        ''' Only shapefiles pass here, while the ArcCatalog feature class filter also offers feature
        ''' classes inside geodatabases.
        ''' </summary>
        Public Function CanChooseObject(ByVal p As String) As Boolean Implements IGxObjectFilter.CanChooseObject
            Return File.Exists(p) AndAlso Path.GetExtension(p).ToLowerInvariant() = ".shp"
        End Function
    End Class

    ''' <summary>Raster datasets: GridFloat grids (.flt with its .hdr).</summary>
    Public Class GxFilterRasterDatasets
        Implements IGxObjectFilter
        Public ReadOnly Property Description As String = "Raster datasets" Implements IGxObjectFilter.Description
        Public ReadOnly Property PicksFolders As Boolean = False Implements IGxObjectFilter.PicksFolders
        Public ReadOnly Property FileFilter As String = "GridFloat rasters (*.flt)|*.flt" Implements IGxObjectFilter.FileFilter
        Public Function CanChooseObject(ByVal p As String) As Boolean Implements IGxObjectFilter.CanChooseObject
            Return File.Exists(p) AndAlso Path.GetExtension(p).ToLowerInvariant() = ".flt" AndAlso File.Exists(Path.ChangeExtension(p, ".hdr"))
        End Function
    End Class

    ''' <summary>TIN datasets: folders.</summary>
    Public Class GxFilterTINDatasets
        Implements IGxObjectFilter
        Public ReadOnly Property Description As String = "TIN datasets" Implements IGxObjectFilter.Description
        Public ReadOnly Property PicksFolders As Boolean = True Implements IGxObjectFilter.PicksFolders
        Public ReadOnly Property FileFilter As String = "" Implements IGxObjectFilter.FileFilter
        ''' <summary>
        ''' Any existing folder passes here, while the ArcCatalog TIN filter accepts only folders
        ''' that hold a TIN.
        ''' </summary>
        Public Function CanChooseObject(ByVal p As String) As Boolean Implements IGxObjectFilter.CanChooseObject
            Return Directory.Exists(p)
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface IGxDialog
        Property AllowMultiSelect As Boolean
        Property ButtonCaption As String
        Property Name As String
        Property ObjectFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter
        Property RememberLocation As Boolean
        Property Title As String
        Function DoModalOpen(ByVal parentWindow As Long, ByRef selection As ESRI.ArcGIS.Catalog.IEnumGxObject) As Boolean
    End Interface

    ''' <summary>
    ''' The catalog dialog as a WinForms file or folder picker, as the object filter calls for. The
    ''' chosen items come back as catalog objects; Name stays the text of the name box (empty on open).
    ''' </summary>
    Public Class GxDialog
        Implements IGxDialog

        Private Shared s_lastLocation As String

        Public Property AllowMultiSelect As Boolean Implements IGxDialog.AllowMultiSelect
        Public Property ButtonCaption As String = "Open" Implements IGxDialog.ButtonCaption
        Public Property Name As String = "" Implements IGxDialog.Name
        Public Property ObjectFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter Implements IGxDialog.ObjectFilter
        Public Property RememberLocation As Boolean Implements IGxDialog.RememberLocation
        Public Property Title As String = "" Implements IGxDialog.Title

        Public Function DoModalOpen(ByVal parentWindow As Long, ByRef selection As ESRI.ArcGIS.Catalog.IEnumGxObject) As Boolean Implements IGxDialog.DoModalOpen
            Dim filter As ESRI.ArcGIS.Catalog.IGxObjectFilter = If(ObjectFilter, New ESRI.ArcGIS.Catalog.GxFilterContainers())
            Dim start As String = If(RememberLocation, s_lastLocation, Nothing)
            Dim owner As IWin32Window = If(parentWindow = 0, Nothing, Control.FromHandle(New IntPtr(parentWindow)))
            Dim chosen As New List(Of String)
            If filter.PicksFolders Then
                Using d As New FolderBrowserDialog()
                    d.Description = Title
                    If Not String.IsNullOrEmpty(start) AndAlso Directory.Exists(start) Then d.SelectedPath = start
                    If d.ShowDialog(owner) <> DialogResult.OK Then Return False
                    chosen.Add(d.SelectedPath)
                End Using
            Else
                Using d As New OpenFileDialog()
                    d.Title = Title
                    d.Filter = filter.FileFilter
                    d.Multiselect = AllowMultiSelect
                    If Not String.IsNullOrEmpty(start) AndAlso Directory.Exists(start) Then d.InitialDirectory = start
                    If d.ShowDialog(owner) <> DialogResult.OK Then Return False
                    chosen.AddRange(d.FileNames)
                End Using
            End If
            ' Items the filter rejects are dropped only after the picker has closed, and if none
            ' is left the call returns False as though cancelled; the catalog dialog applies the
            ' filter while the user browses.
            chosen.RemoveAll(Function(p) Not filter.CanChooseObject(p))
            If chosen.Count = 0 Then Return False
            s_lastLocation = Path.GetDirectoryName(chosen(0))
            selection = New ESRI.ArcGIS.Catalog.EnumGxObject(chosen.Select(Function(p) CType(New ESRI.ArcGIS.Catalog.GxObject(p), ESRI.ArcGIS.Catalog.IGxObject)))
            Return True
        End Function
    End Class


End Namespace
