' Stand-in for ArcMap: the start of the host program.
'   mono ArcMapHost.exe [workspace or data folder]
' opens a document for the folder (saved as <folder>/<folder name>.mxd, which is not written),
' loads the TelnoVik extension and the folder's datasets, and shows the window.
Imports System.IO
Imports System.Reflection
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework

Public Module Program

    ''' <summary>The application with a document for the folder (unsaved without one) and the extension registered.</summary>
    Public Function StartHost(ByVal folder As String) As ExtensionHost
        Dim app As New AppRef()
        Dim doc As New MxDocument()
        Dim docPath As String = ""
        If Not String.IsNullOrEmpty(folder) Then
            folder = Path.GetFullPath(folder)
            doc.Title = Path.GetFileName(folder.TrimEnd(Path.DirectorySeparatorChar))
            docPath = Path.Combine(folder, doc.Title & ".mxd")
        End If
        app.Open(doc, docPath)
        Dim host As New ExtensionHost(app)
        host.Register(Assembly.Load("TelnoVik"))
        If Not String.IsNullOrEmpty(folder) Then host.AddData(folder)
        Return host
    End Function

    <STAThread>
    Public Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Dim host As ExtensionHost = StartHost(If(args.Length > 0, args(0), ""))
        Application.Run(New MainForm(host))
    End Sub

End Module
