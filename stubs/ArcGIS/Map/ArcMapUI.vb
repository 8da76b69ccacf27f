' Stand-in for the ArcMap application (ESRI.ArcGIS.ArcMapUI): the map document with its maps,
' focus map, active view, page layout and table of contents. Nothing is drawn.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxApplication
        ReadOnly Property Display As IAppDisplay
    End Interface

    ''' <summary>The table of contents.</summary>
    Public Interface IContentsView
        ReadOnly Property Name As String
        Sub Refresh(ByVal item As Object)
    End Interface

    Public Interface IMxDocument
        Property ActiveView As IActiveView
        ReadOnly Property CurrentContentsView As IContentsView
        ReadOnly Property FocusMap As IMap
        ReadOnly Property Maps As IMaps
        ReadOnly Property PageLayout As IPageLayout
        ReadOnly Property SearchTolerance As Double
        Sub UpdateContents()
    End Interface

    ''' <summary>
    ''' The map document: its maps (one "Layers" map to start with), the focus map, the active view
    ''' (the focus map in data view, or the page layout), and the table of contents, which counts
    ''' what it was asked to refresh so that a host can redraw it.
    ''' </summary>
    <ProgId("esriArcMapUI.MxDocument")>
    Public Class MxDocument
        Implements IDocument, IMxDocument, IBasicDocumentDefaultSymbols

        Private ReadOnly m_maps As New Maps()
        Private ReadOnly m_pageLayout As New PageLayout()
        Private ReadOnly m_contents As New ContentsView()
        Private ReadOnly m_display As New AppDisplay()
        Private m_focusMap As IMap
        Private m_activeView As IActiveView

        Public Sub New()
            Dim m As IMap = m_maps.Create()
            m_maps.Add(m)
            SetFocusMap(m)
        End Sub

        ''' <summary>The document's name, without the .mxd extension ("Untitled" until it is saved).</summary>
        Public Property Title As String = "Untitled" Implements IDocument.Title

        Public Property ActiveView As IActiveView Implements IMxDocument.ActiveView
            Get
                Return m_activeView
            End Get
            Set(ByVal value As IActiveView)
                If TypeOf value Is IMap Then
                    SetFocusMap(CType(value, IMap))
                Else
                    m_activeView = value
                    m_display.View = value
                End If
            End Set
        End Property

        Private Sub SetFocusMap(ByVal map As IMap)
            m_focusMap = map
            m_pageLayout.SetFocusMap(map)
            m_activeView = CType(map, IActiveView)
            m_display.View = m_activeView
        End Sub

        Public ReadOnly Property CurrentContentsView As IContentsView Implements IMxDocument.CurrentContentsView
            Get
                Return m_contents
            End Get
        End Property

        Public ReadOnly Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return m_focusMap
            End Get
        End Property

        Public ReadOnly Property Maps As IMaps Implements IMxDocument.Maps
            Get
                Return m_maps
            End Get
        End Property

        Public ReadOnly Property PageLayout As IPageLayout Implements IMxDocument.PageLayout
            Get
                Return m_pageLayout
            End Get
        End Property

        ''' <summary>The screen display of the active view.</summary>
        Public ReadOnly Property ScreenDisplay As IAppDisplay
            Get
                Return m_display
            End Get
        End Property

        ''' <summary>The search tolerance in pixels (ArcMap's default is 3).</summary>
        Private Const SearchTolerancePixels As Integer = 3

        ''' <summary>The search tolerance in map units: the pixel tolerance at the focus map's display scale.</summary>
        Public ReadOnly Property SearchTolerance As Double Implements IMxDocument.SearchTolerance
            Get
                Dim t As IDisplayTransformation = CType(m_focusMap, IActiveView).ScreenDisplay.DisplayTransformation
                Return t.FromPoints(SearchTolerancePixels * 72.0 / t.Resolution)
            End Get
        End Property

        Public ReadOnly Property FillSymbol As IFillSymbol = New SimpleFillSymbol() Implements IBasicDocumentDefaultSymbols.FillSymbol
        Public ReadOnly Property LineSymbol As ILineSymbol = New SimpleLineSymbol() Implements IBasicDocumentDefaultSymbols.LineSymbol
        Public ReadOnly Property MarkerSymbol As IMarkerSymbol = New SimpleMarkerSymbol() Implements IBasicDocumentDefaultSymbols.MarkerSymbol

        ''' <summary>Asks the table of contents to show the document's maps and layers again.</summary>
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
            m_contents.Refresh(Nothing)
        End Sub
    End Class

    ''' <summary>The table of contents: it counts its refreshes for a host that shows it.</summary>
    Public Class ContentsView
        Implements IContentsView

        Public ReadOnly Property RefreshCount As Integer

        Public ReadOnly Property Name As String Implements IContentsView.Name
            Get
                Return "Display"
            End Get
        End Property

        Public Sub Refresh(ByVal item As Object) Implements IContentsView.Refresh
            _RefreshCount += 1
        End Sub
    End Class

End Namespace
