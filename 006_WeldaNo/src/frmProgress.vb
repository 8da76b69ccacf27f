''' <summary>
''' Non-modal progress window with a scrolling message list and a hand-drawn bar. ShowProgress
''' returns the form so creation and display can be chained. Each message is scrolled into view and
''' refreshed at once. Progress is a fraction of the bar width, and setting it repaints immediately:
''' at 0.5 on a 200-pixel bar, 100 pixels are blue and the rest white.
''' </summary>
Public Class frmProgress

    Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Public Function ShowProgress(dialogCaption As String) As frmProgress
        Me.Text = dialogCaption
        Me.Show()
        Return Me
    End Function

    Public Sub AddMessage(message As String)

        lst.Items.Add(message)
        lst.TopIndex = lst.Items.Count - 1
        lst.Refresh()

    End Sub


    Private _Progress As Double

    Public Property Progress() As Double
        Get
            Return _Progress
        End Get
        Set(Value As Double)
            _Progress = Value

            PaintProgressBar()
        End Set
    End Property

    Private Sub PaintProgressBar()
        Dim pict As Graphics = pic.CreateGraphics()

        Dim FillWidth As Integer = _Progress * pic.Width
        pict.FillRectangle(Brushes.Blue, 0, 0, FillWidth, pic.Height)

        If FillWidth < pic.Width Then
            pict.FillRectangle(Brushes.White, FillWidth + 1, 0, pic.Width, pic.Height)
        End If
        pict.Dispose()


    End Sub

    Private Sub pic_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pic.Paint

        PaintProgressBar()

    End Sub
End Class
