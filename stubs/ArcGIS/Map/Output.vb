' Stand-in for ArcObjects (ESRI.ArcGIS.Output): exporting a view to an image file. The image
' has the asked pixel size and resolution, white until the view's Output draws into it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Output

    Public Interface IExport
        Property ExportFileName As String
        Property Resolution As Double
        Property PixelBounds As IEnvelope
        Function StartExporting() As Integer
        Sub FinishExporting()
        Sub Cleanup()
    End Interface

    ''' <summary>
    ''' StartExporting makes a white image of PixelBounds' size and returns a handle standing for its
    ''' device context; FinishExporting writes it to ExportFileName in the exporter's format.
    ''' </summary>
    Public MustInherit Class ExportBase
        Implements IExport

        Private Shared s_nextHandle As Integer = 1
        Private Shared ReadOnly s_bitmaps As New Dictionary(Of Integer, Bitmap)
        Private m_bitmap As Bitmap
        Private m_handle As Integer

        Public Property ExportFileName As String = "" Implements IExport.ExportFileName
        Public Property Resolution As Double = 96 Implements IExport.Resolution
        Public Property PixelBounds As IEnvelope Implements IExport.PixelBounds

        Protected MustOverride ReadOnly Property Format As ImageFormat

        Public Function StartExporting() As Integer Implements IExport.StartExporting
            If PixelBounds Is Nothing OrElse PixelBounds.IsEmpty Then Throw New InvalidOperationException("PixelBounds is not set.")
            Dim w As Integer = CInt(Math.Round(PixelBounds.Width)), h As Integer = CInt(Math.Round(PixelBounds.Height))
            If w <= 0 OrElse h <= 0 Then Throw New InvalidOperationException("PixelBounds is empty.")
            Cleanup()
            m_bitmap = New Bitmap(w, h)
            m_bitmap.SetResolution(CSng(Resolution), CSng(Resolution))
            Using g As Graphics = Graphics.FromImage(m_bitmap)
                g.Clear(Color.White)
            End Using
            ' The handle is only a key into s_bitmaps, found again through BitmapOf, so nothing
            ' can draw on it with GDI calls. In ArcObjects, StartExporting returns a Windows
            ' device context handle instead.
            m_handle = Threading.Interlocked.Increment(s_nextHandle)
            SyncLock s_bitmaps
                s_bitmaps(m_handle) = m_bitmap
            End SyncLock
            Return m_handle
        End Function

        Public Sub FinishExporting() Implements IExport.FinishExporting
            If m_bitmap Is Nothing Then Throw New InvalidOperationException("StartExporting was not called.")
            If String.IsNullOrEmpty(ExportFileName) Then Throw New InvalidOperationException("ExportFileName is not set.")
            m_bitmap.Save(ExportFileName, Format)
        End Sub

        ''' <summary>The image a StartExporting handle stands for (Nothing for any other handle).</summary>
        Friend Shared Function BitmapOf(ByVal hDC As Integer) As Bitmap
            Dim b As Bitmap = Nothing
            SyncLock s_bitmaps
                s_bitmaps.TryGetValue(hDC, b)
            End SyncLock
            Return b
        End Function

        Public Sub Cleanup() Implements IExport.Cleanup
            SyncLock s_bitmaps
                s_bitmaps.Remove(m_handle)
            End SyncLock
            If m_bitmap IsNot Nothing Then m_bitmap.Dispose()
            m_bitmap = Nothing
            m_handle = 0
        End Sub
    End Class

    Public Class ExportJPEG
        Inherits ExportBase
        Protected Overrides ReadOnly Property Format As ImageFormat
            Get
                Return ImageFormat.Jpeg
            End Get
        End Property
    End Class

    Public Class ExportJPEGClass
        Inherits ExportJPEG
    End Class

    Public Class ExportBMP
        Inherits ExportBase
        Protected Overrides ReadOnly Property Format As ImageFormat
            Get
                Return ImageFormat.Bmp
            End Get
        End Property
    End Class

    Public Class ExportPNG
        Inherits ExportBase
        Protected Overrides ReadOnly Property Format As ImageFormat
            Get
                Return ImageFormat.Png
            End Get
        End Property
    End Class

    Public Class ExportPNGClass
        Inherits ExportPNG
    End Class

    Public Class ExportTIFF
        Inherits ExportBase
        Protected Overrides ReadOnly Property Format As ImageFormat
            Get
                Return ImageFormat.Tiff
            End Get
        End Property
    End Class

    Public Class ExportTIFFClass
        Inherits ExportTIFF
    End Class

    Public Class ExportGIF
        Inherits ExportBase
        Protected Overrides ReadOnly Property Format As ImageFormat
            Get
                Return ImageFormat.Gif
            End Get
        End Property
    End Class

    Public Class ExportGIFClass
        Inherits ExportGIF
    End Class

    Public Class ExportBMPClass
        Inherits ExportBMP
    End Class

End Namespace
