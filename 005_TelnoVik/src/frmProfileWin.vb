' Hosts a TeeChart profile chart and turns a right-click on it into an event that carries chart
' coordinates. A right mouse-up converts the click's screen position into X and Y values of the
' first series, stores them as integers in m_X and m_Y, and opens the context menu. Choosing the
' menu item then raises AddBankPointsEvent with those stored values, so the event reports the most
' recent right-click.
Imports Steema

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports System.Drawing

Public Class frmProfileWin
    Private pApProgMgr As ApProgworkMgr
    Private pApp As IApplication
    Private pMap As IMap
    Private pActiveView As IActiveView
    Private pUtils As ApUtilsGen
    Private cPoints As IPointCollection
    Private cPointsZ As IPointCollection
    Private bShiftKeyDown As Boolean = False

    Private pMoveColor As IRgbColor
    Private pSplitColor As IRgbColor
    Private sMsg As String
    Private m_apLayers As ApLayers
    Private nSearch As Double
    Private pRivFC As IFeatureClass
    Private nTickCnt As Long
    Private dSlp As Double
    Private ddslp As Double
    Private pPointStart As IPoint
    Private pPointEnd As IPoint
    Public bAllLayersOK As Boolean = False

    ''' <summary>
    ''' Arguments are ByRef and are given the fields m_X and m_Y, so a handler can overwrite the
    ''' stored coordinates.
    ''' </summary>
    Public Event AddBankPointsEvent(ByRef X As Integer, ByRef Y As Integer)
    Dim m_pApp As IApplication
    Private m_X As Integer
    Private m_Y As Integer

    Private Sub frmProfileWin_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        pApp = Nothing
    End Sub

    Public Property MyApplication() As IApplication
        Get
            Return Me.m_pApp
        End Get
        Set(ByVal Value As IApplication)
            Me.m_pApp = Value
        End Set
    End Property

    Private Sub frmProfileWin_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    Private Sub frmProfileWin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' display the icon in the title bar
            Me.Icon = MiscUtil.GetRASIcon()

            Me.TopMost = False

            ' Both marker series start hidden, so on load only the green line series, two pixels
            ' wide, is drawn.
            Points1.Visible = False
            Points2.Visible = False
            FastLine1.Color = System.Drawing.Color.Green
            FastLine1.LinePen.Width = 2

        Catch ex As Exception

        End Try

    End Sub


    Private Sub TChart1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TChart1.MouseUp
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim xRatio As Double = TChart1.Width / TChart1.Chart.Width
                Dim yRatio As Double = TChart1.Height / TChart1.Chart.Height
                Dim xLoc = e.X * xRatio
                Dim yLoc = e.Y * yRatio

                ' point in TeeChart coordinates
                Dim dChartX As Double = TChart1.Series(0).XScreenToValue(e.X)
                Dim dChartY As Double = TChart1.Series(0).YScreenToValue(e.Y)

                ' CInt rounds halves to even, e.g. 12.5 becomes 12 and 13.5 becomes 14; a value
                ' outside Integer range throws and is caught below.
                m_X = CInt(dChartX)
                m_Y = CInt(dChartY)

                Dim myLoc1 = New System.Drawing.Point(e.X, e.Y)

                ' The point is taken relative to the form, although e.X and e.Y are relative to
                ' the chart control.
                ContextMenuStrip1.Show(Me, myLoc1)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
    End Sub

    Private Sub HelloToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelloToolStripMenuItem.Click
        Try
            ' Before any right-click, both values are still zero.
            RaiseEvent AddBankPointsEvent(m_X, m_Y)

        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
    End Sub

End Class
