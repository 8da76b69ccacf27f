' Stand-in for the ArcHydro GIS data exchange (ESRI.APWR.GISXDE): its message list, which raises
' Changed for each message added, the entry point GXDE and the small helpers the project calls.
Imports System.Runtime.InteropServices

Namespace ESRI.APWR.GISXDE.Message

    Public Enum GDEMessageType
        gdemtMessage = 0
        gdemtWarning = 1
        gdemtError = 2
    End Enum

    ''' <summary>One message of an import or export: when, of what kind, and its text.</summary>
    Public Class GDEMsg
        Public ReadOnly Property Time As DateTime
        Public ReadOnly Property Type As GDEMessageType
        Public ReadOnly Property Message As String

        Public Sub New(ByVal type As GDEMessageType, ByVal message As String)
            Me.Time = DateTime.Now
            Me.Type = type
            Me.Message = message
        End Sub
    End Class

    Public Class GDEMsgChangeEventArgs
        Inherits EventArgs
        Public ReadOnly Property ChangedItem As GDEMsg
        Public Sub New(ByVal item As GDEMsg)
            ChangedItem = item
        End Sub
    End Class

    ''' <summary>The messages of an import or export, in order; Changed is raised for each one added.</summary>
    Public Class GDEMsgs
        Private ReadOnly m_items As New List(Of GDEMsg)

        Public Event Changed As EventHandler(Of GDEMsgChangeEventArgs)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As GDEMsg
            Get
                Return m_items(index)
            End Get
        End Property

        Friend Sub Add(ByVal type As GDEMessageType, ByVal message As String)
            Dim m As New GDEMsg(type, message)
            m_items.Add(m)
            RaiseEvent Changed(Me, New GDEMsgChangeEventArgs(m))
        End Sub

        ''' <summary>Whether an error was added.</summary>
        Friend ReadOnly Property HasErrors As Boolean
            Get
                Return m_items.Exists(Function(m) m.Type = GDEMessageType.gdemtError)
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.APWR.GISXDE

    ''' <summary>The entry point of the data exchange: it makes importers and exporters.</summary>
    Public Class GXDE
        Public ReadOnly Property newGDEImporter As Importer.GDEImporter
            Get
                Return New Importer.GDEImporter()
            End Get
        End Property

        Public ReadOnly Property newGDEExporter As Exporter.GDEExporter
            Get
                Return New Exporter.GDEExporter()
            End Get
        End Property
    End Class

    ''' <summary>How much progress the data exchange reports.</summary>
    Public Enum XDEProgressLevel
        XDEProgressNone = 0
        XDEProgressAlerts = 1
        XDEProgressAll = 2
    End Enum

    ''' <summary>The configuration kinds of the project's configuration (a workspace configuration is 0).</summary>
    Public Class COPSWrapper
        Public Class GISConfig
            Public Enum ConfigType
                Workspace = 0
            End Enum
        End Class
    End Class

End Namespace

Namespace ESRI.APWR.GISXDE.ArcGISCommun.Workspaces.ConnectionParams

    ''' <summary>How to reach a geodatabase: its path (with extension).</summary>
    Public Class WSConnectionParams
        Friend ReadOnly Property Path As String
        Friend Sub New(ByVal path As String)
            Me.Path = path
        End Sub

        ''' <summary>Opens the geodatabase, creating a file geodatabase when none is there.</summary>
        Friend Function OpenOrCreate() As ESRI.ArcGIS.Geodatabase.IWorkspace
            Dim bExist As Boolean
            Return New ESRI.APWR.ApFramework.ApUtilsGen().CreateMDBWorkSpace(IO.Path.GetFileName(Path), bExist, IO.Path.GetDirectoryName(IO.Path.GetFullPath(Path)))
        End Function
    End Class

    Public Class WSConnectionParamsFactory
        ''' <summary>The connection to the file geodatabase at this path without extension (".gdb" is added; an .mdb beside it is taken when there is one).</summary>
        Public Shared Function getGDBWorkspaceConnection(ByVal sPathWithoutExtension As String) As WSConnectionParams
            If IO.File.Exists(sPathWithoutExtension & ".mdb") Then Return New WSConnectionParams(sPathWithoutExtension & ".mdb")
            Return New WSConnectionParams(sPathWithoutExtension & ".gdb")
        End Function
    End Class

End Namespace

Namespace ESRI.APWR.GISXDE.Utils

    Public Class MiscUtil
        ''' <summary>The data exchange's RAS icon, drawn: a blue water surface over a cross-section outline.</summary>
        Public Shared Function GetRASIcon() As System.Drawing.Icon
            Using bmp As New System.Drawing.Bitmap(16, 16)
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                    g.Clear(System.Drawing.Color.Transparent)
                    g.FillRectangle(System.Drawing.Brushes.LightSkyBlue, 3, 7, 10, 5)
                    g.DrawLines(System.Drawing.Pens.SaddleBrown, New System.Drawing.Point() {
                        New System.Drawing.Point(0, 2), New System.Drawing.Point(3, 7), New System.Drawing.Point(5, 13),
                        New System.Drawing.Point(10, 13), New System.Drawing.Point(12, 7), New System.Drawing.Point(15, 2)})
                End Using
                Return System.Drawing.Icon.FromHandle(bmp.GetHicon())
            End Using
        End Function
    End Class

End Namespace
