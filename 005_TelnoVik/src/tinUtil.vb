' Wraps ArcObjects TIN operations used by the add-in: clipping a TIN's data area to a polygon,
' draping a polygon on a TIN to build a multipatch, managing a TIN layer's breakline and elevation
' renderers, adding a TIN layer to an ArcMap map, and turning a TIN into a raster grid. Every
' member is Shared and works only on the objects passed in, so no state is kept between calls.
' FastClip leaves the TIN in edit mode for the caller, while PolygonToMultiPatch starts and
' discards its own in-memory edits. The raster helpers either write pixel blocks themselves or
' hand the work to the 3D Analyst TIN to Raster tool and then reopen the output by directory and
' name; ConvertTINtoGrid1 fixes the settings and delegates to TinRasterGP10.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.APWR.ApFramework

''' <summary>
''' Holds only Shared helpers and no fields, so each call is given the TIN, layer or application it
''' works on.
''' </summary>
Public Class tinUtil
    ''------------------------------------------------------------------------------------
    ''  Use extent of this polygon to clip TIN
    ''------------------------------------------------------------------------------------

    Public Shared Sub FastClip(ByVal pTinEdit As ITinEdit, ByVal pClip As IPolygon)

        'return if not TIN in edit mode
        If Not pTinEdit.IsInEditMode Then
            ' A TIN that is not yet editing is put into edit mode here; if StartEditing fails the
            ' error is raised and no clipping is attempted. On success the TIN stays in edit mode
            ' after this method, so saving or stopping the edits is up to the caller.
            If pTinEdit.StartEditing = False Then
                Err.Raise(-1, "tinUtil::FastClip", "Unable to place TIN in edit mode")
                Return
            End If
        End If
        ' The same TIN object is viewed through ISurface for draping the clip outline, and later
        ' through ITinAdvanced and ITinSelection for walking its triangles.
        Dim pSurface As ISurface = pTinEdit
        Dim ii As Integer

        'if the clip polygon has z values then we can just use this polygon
        Dim pZClip As IZAware = pClip
        Dim pPolygonEx As IPolygon, pClipPline As IPolyline
        'if the polygon does not have z values then we need to interpolate them
        If pZClip.ZAware Then
            'just use the polygon, its boundary is the hard line
            pPolygonEx = pClip
            ' With z values present, the polygon's own boundary polyline becomes the hard line
            ' without any draping.
            pClipPline = CType(pPolygonEx, ITopologicalOperator).Boundary
        Else
            'interpolate the shape of the polygon so that we can add it to the TIN
            Dim pPline As IGeometryCollection = New Polyline
            ' Each ring of the polygon is copied into its own Path, walking the rings from last to
            ' first, so the polyline holds the same outlines as paths rather than rings, in a form
            ' InterpolateShape can drape.
            Dim pGeomCol As IGeometryCollection = pClip
            For ii = pGeomCol.GeometryCount - 1 To 0 Step -1
                Dim pPath As IPointCollection = New Path
                pPath.AddPointCollection(pGeomCol.Geometry(ii))
                pPline.AddGeometry(pPath)
            Next
            ' Draping gives the outline z values from the TIN surface; the result is written into
            ' pClipPline, which is then used in place of the boundary.
            pSurface.InterpolateShape(pPline, pClipPline)
        End If

        'add in the boundary (interpolated when the polygon had no z values) as a hard line with a tag value of zero
        pTinEdit.AddShapeZ(pClipPline, esriTinSurfaceType.esriTinHardLine, 0)

        Dim pTinAdv As ITinAdvanced
        pTinAdv = pTinEdit

        Dim lTriCount As Integer, lTriPtr As Integer
        ' The count is read after the hard line is added, so the loop covers the triangles that
        ' exist once that line is in the TIN.
        lTriCount = pTinAdv.TriangleCount

        Dim pTinSelect As ITinSelection = pTinAdv
        ' Triangle selection serves as a visited flag for the loop below, so any selection left
        ' over from earlier work is cleared first.
        pTinSelect.ClearSelection(esriTinElementType.esriTinTriangle)

        Dim pOpClip As IRelationalOperator = pClip
        Dim pTinTri As ITinTriangle = New TinTriangle

        ' One TinTriangle and one Point are reused across all queries; QueryTriangle, QueryNext
        ' and QueryCentroid fill them in place.
        Dim pTriPt As IPoint = New Point
        'loop through the triangles
        For lTriPtr = 1 To lTriCount

            ' Triangle indices are walked from 1 to TriangleCount. A triangle already selected was
            ' classified as part of an earlier extracted region and is skipped, so the centroid
            ' test runs once per region rather than once per triangle.
            If pTinSelect.IsSelected(lTriPtr, esriTinElementType.esriTinTriangle) = False Then

                Dim bInside As Boolean
                'query the triangle data
                pTinAdv.QueryTriangle(lTriPtr, pTinTri)
                ' The seed triangle is marked visited before its region is extracted.
                pTinSelect.SetSelected(pTinTri.Index, esriTinElementType.esriTinTriangle, esriTinSelectionType.esriTinSelectionAdd)

                'query the centroid for this triangle
                pTinTri.QueryCentroid(pTriPt)

                'check to see if this is in the clip polygon
                If pOpClip.Contains(pTriPt) Then
                    ' A centroid inside the clip polygon puts the seed, and below the whole region
                    ' extracted from it, inside the data area; otherwise the region is set
                    ' outside.
                    pTinEdit.SetTriangleInsideDataArea(pTinTri.Index)
                    bInside = True
                Else
                    pTinEdit.SetTriangleOutsideDataArea(pTinTri.Index)
                    bInside = False
                End If

                Dim pTinPoly As ITinPolygon
                ' ExtractPolygon collects the polygon of triangles around the seed, with no value
                ' filter and the True flag; every triangle it returns takes the seed's
                ' classification.
                pTinPoly = pTinAdv.ExtractPolygon(pTinTri, Nothing, True)

                Dim pPolyTris As IEnumTinTriangle
                pPolyTris = pTinPoly.AsTriangles

                ' QueryNext refills the shared pTinTri; the loop ends when it comes back empty,
                ' and the next outer pass refills it with QueryTriangle.
                pPolyTris.QueryNext(pTinTri)
                While Not pTinTri.IsEmpty
                    If bInside Then
                        pTinEdit.SetTriangleInsideDataArea(pTinTri.Index)
                    Else
                        pTinEdit.SetTriangleOutsideDataArea(pTinTri.Index)
                    End If
                    ' Marking each region triangle selected keeps the outer loop from testing it
                    ' again.
                    pTinSelect.SetSelected(pTinTri.Index, esriTinElementType.esriTinTriangle, esriTinSelectionType.esriTinSelectionAdd)
                    pPolyTris.QueryNext(pTinTri)
                End While

            End If

        Next lTriPtr

    End Sub

    ''------------------------------------------------------------------------------------
    ''   Convert a ploygon feature to a MultiPatch feature
    ''------------------------------------------------------------------------------------
    Public Shared Function PolygonToMultiPatch(ByVal pInPoly As IPolygon, ByVal pTinAdv As ITinAdvanced2) As IMultiPatch

        ' Drapes a polygon on the TIN and returns the TIN triangles inside it as a multipatch of
        ' triangle strips. The TIN is edited only in memory and the edits are discarded with
        ' StopEditing(False) on each exit taken after editing starts, so the stored TIN is left as
        ' it was. It returns Nothing when the TIN is already being edited, when draping yields
        ' Nothing, when the draped polygon has more than 50 exterior rings, or when no strip was
        ' produced.
        Dim pTinEdit As ITinEdit, pTinFeatEdit As ITinFeatureEdit
        Dim pExtPly As IPolygon2, pIntPly As IPolygon
        ' Fixed buffer for the connected components of the draped polygon, indices 0 to 49, which
        ' is why more than 50 exterior rings is rejected below.
        Dim pExtPoly(0 To 49) As IPolygon

        'use 50 parts for now, need to determine a buffer size and actual polygon count

        Dim pGeomColl As IGeometryCollection
        Dim pMultiPatch As IGeometryCollection
        Dim pSurface As ISurface, pTinFeatSeed As ITinFeatureSeed, pTinFilter As ITinValueFilter
        Dim lExtRingCount As Integer, lUnqTag As Integer, lPolyPtr As Integer

        pTinFeatEdit = pTinAdv
        pTinEdit = pTinFeatEdit

        'cannot export a polygon feature to TIN if TIN is being edited
        If pTinFeatEdit.IsInMemoryEditMode = True Or pTinEdit.IsInEditMode = True Then
            ' An edit session that is already open is left alone; the method backs out instead of
            ' starting a second session.
            Return Nothing
            'only edit a TIN in memory mode
        Else
            ' In-memory editing lets the polygons be burned into the TIN only for the length of
            ' this call.
            pTinFeatEdit.StartInMemoryEditing()
        End If

        'interplate the pOPolyline to the TIN surface
        pSurface = pTinAdv
        ' InterpolateShape writes the draped polygon into pExtPly; a Nothing result goes to the
        ' error exit.
        pSurface.InterpolateShape(pInPoly, pExtPly)

        If pExtPly Is Nothing Then GoTo ErrorHandler
        lExtRingCount = pExtPly.ExteriorRingCount
        If lExtRingCount > 50 Then GoTo ErrorHandler
        ' GetConnectedComponents fills pExtPoly from index 0 with one polygon per exterior ring;
        ' for example a draped polygon with 3 exterior rings fills pExtPoly(0) to pExtPoly(2) and
        ' the loop below runs three times.
        pExtPly.GetConnectedComponents(lExtRingCount, pExtPoly(0))

        pGeomColl = pExtPly
        ' A tag value not yet used by any triangle marks the triangles of the added polygons, so
        ' the filter below can pick out exactly those triangles.
        lUnqTag = pTinAdv.GenerateUniqueTagValue(esriTinElementType.esriTinTriangle)

        'Set a seed and filter to extract a PolygonGeometry
        pTinFeatSeed = New TinTriangle
        ' The seed is handed to AddPolygonZ and then to ExtractPolygon as the starting triangle,
        ' with UseTagValue set before either call.
        pTinFeatSeed.UseTagValue = True
        pMultiPatch = New ESRI.ArcGIS.Geometry.MultiPatch
        pTinFilter = New TinValueFilter
        ' The filter accepts only triangles whose tag equals lUnqTag.
        pTinFilter.ActiveBound = esriTinBoundType.esriTinUniqueValue
        pTinFilter.UniqueValue = lUnqTag

        'add the polygons into the tin
        For lPolyPtr = 0 To lExtRingCount - 1
            pIntPly = pExtPoly(lPolyPtr)
            ' Each component is added with hard edges and the shared unique tag, and the seed is
            ' filled by the call for the extraction that follows.
            pTinFeatEdit.AddPolygonZ(pIntPly, esriTinEdgeType.esriTinHardEdge, lUnqTag, 0, 0, pTinFeatSeed)

            'extract feature
            Dim pTinPoly As ITinPolygon

            ' Extraction passes False as its last argument and relies on the tag filter to keep it
            ' to the added polygon's triangles.
            pTinPoly = pTinAdv.ExtractPolygon(pTinFeatSeed, pTinFilter, False)
            Dim pTinTriangles As IEnumTinTriangle
            pTinTriangles = pTinPoly.AsTriangles
            'query the triangle index and tag value
            Dim pLArray As ILongArray
            ' Triangle strips come back as arrays of node indices, requested with 512 as the size
            ' argument; Nothing means the strips are used up.
            pLArray = pTinTriangles.NextTriangleStripIndices(512)
            Do While Not (pLArray Is Nothing)
                Dim lLoopPtr As Integer, lPointPtr As Integer, pTriStrip As IPointCollection, pPoint As IPoint
                lLoopPtr = pLArray.Count - 1
                ' Each index is turned into its node point, and the points in order form one
                ' TriangleStrip part of the multipatch.
                pTriStrip = New ESRI.ArcGIS.Geometry.TriangleStrip
                For lPointPtr = 0 To lLoopPtr
                    pPoint = New Point
                    pTinAdv.QueryElementAsGeometry(esriTinElementType.esriTinNode, pLArray.Element(lPointPtr), pPoint)
                    pTriStrip.AddPoint(pPoint)
                Next lPointPtr
                'if triangles were added then add them
                pMultiPatch.AddGeometry(pTriStrip)
                pLArray = pTinTriangles.NextTriangleStripIndices(512)
            Loop

        Next lPolyPtr
        ' Discarding the in-memory edits removes the added hard edges and tags from the TIN.
        pTinEdit.StopEditing(False)

        Dim pGeometry As IGeometry
        pGeometry = pMultiPatch

        ' A multipatch with no parts is reported as Nothing.
        If pGeometry.IsEmpty Then pMultiPatch = Nothing
        Return pMultiPatch

ErrorHandler:
        ' The error exits also discard the in-memory edits before returning Nothing.
        pTinEdit.StopEditing(False)
        Return Nothing
    End Function
    ''--------------------------------------------------------------------
    ''Find the TIN renderer's index by given name
    ''--------------------------------------------------------------------
    Public Shared Function FindTinRenderer(ByVal pTINLayer As ITinLayer, ByVal sName As String) As Integer

        ' Returns the index of the first renderer whose name matches sName ignoring case, or -1
        ' when none does; for example with renderers Edge and Elevation, asking for elevation
        ' returns 1.
        Dim i As Integer

        For i = 0 To pTINLayer.RendererCount - 1
            If UCase(pTINLayer.GetRenderer(i).Name) = UCase(sName) Then
                Return i
            End If
        Next

        Return -1

    End Function
    ''---------------------------------------------------------------------------
    '' Add a renderer into a tin layer based on the breakline type
    ''---------------------------------------------------------------------------
    Public Shared Sub AddTinRenderer(ByVal pTINLayer As ITinLayer, ByVal sType As String, ByVal sName As String)

        ' Only two renderer types are handled, matched ignoring case; any other sType leaves the
        ' layer unchanged, and sName is not used.
        Dim pTinRenderer As ITinRenderer
        Dim pClassBreaksRenderer As IClassBreaksRenderer
        If UCase(sType) = "TINBREAKLINERENDERER" Then

            Dim pUniqueRender As ITinUniqueValueRenderer
            Dim pBreakSym As ISimpleLineSymbol
            Dim pRgbColor As IRgbColor
            Dim iPos As Integer

            'find the position to insert break renderers
            iPos = tinUtil.FindTinRenderer(pTINLayer, "Elevation")
            ' InsertRenderer at the Elevation renderer's index places the breakline renderer at
            ' that slot, moving Elevation one later; with no Elevation renderer it goes first.
            If iPos = -1 Then iPos = 0

            pUniqueRender = New TinBreaklineRenderer
            ' The new renderer starts with no values, so only the two classes below are defined.
            pUniqueRender.RemoveAllValues()


            pBreakSym = New SimpleLineSymbol
            pRgbColor = New RgbColor
            pRgbColor.Red = 0
            pRgbColor.Green = 255
            pRgbColor.Blue = 0
            pBreakSym.Color = pRgbColor
            ' Value 1 is drawn green and labelled soft, and value 2 red and labelled hard; each
            ' value is added with an empty heading.
            pUniqueRender.AddValue("1", "", pBreakSym)
            pUniqueRender.Label("1") = "soft"

            pRgbColor.Red = 255
            pRgbColor.Blue = 0
            pRgbColor.Green = 0
            pBreakSym = New SimpleLineSymbol
            pBreakSym.Color = pRgbColor
            pUniqueRender.AddValue("2", "", pBreakSym)
            pUniqueRender.Label("2") = "hard"

            pBreakSym = New SimpleLineSymbol
            pBreakSym.Color = pRgbColor
            ' A default symbol is set but switched off, so it is not used for breakline values
            ' other than 1 and 2.
            pUniqueRender.DefaultSymbol = pBreakSym
            pUniqueRender.UseDefaultSymbol = False

            pTINLayer.InsertRenderer(pUniqueRender, iPos)
            pTinRenderer = pUniqueRender
            pTinRenderer.Tin = pTINLayer.Dataset

        ElseIf UCase(sType) = "TINELEVATIONRENDERER" Then

            ' The elevation renderer is appended after any existing renderers rather than
            ' inserted.
            pTinRenderer = New TinElevationRenderer
            pTinRenderer.Tin = pTINLayer.Dataset
            pTINLayer.AddRenderer(pTinRenderer)
        End If

    End Sub

    ''--------------------------------------------------------------------
    '' Check and update the TIN elevation renderer ranges by Z minimu value
    ''--------------------------------------------------------------------
    Public Shared Function CheckTinLegendZRange(ByVal pTINLayer As ITinLayer, ByVal dZ As Double) As Boolean

        ' Widens the Elevation color ramp so that dZ falls within its classes and returns True if
        ' anything changed. Only the first color ramp renderer named exactly Elevation is
        ' examined, and this match is case-sensitive, unlike FindTinRenderer; with none, the
        ' result is False.
        Dim iPos As Integer, i As Integer
        Dim pTinRenderer As ITinRenderer
        Dim bChanged As Boolean
        Dim pTinColorRampRenderer As ITinColorRampRenderer
        Dim pClassBreaksUIProperties As IClassBreaksUIProperties
        Dim pNumberFormat As ESRI.ArcGIS.esriSystem.INumberFormat

        bChanged = False

        For iPos = 0 To pTINLayer.RendererCount - 1

            pTinRenderer = pTINLayer.GetRenderer(iPos)

            If TypeOf pTinRenderer Is ITinColorRampRenderer Then
                If pTinRenderer.Name = "Elevation" Then

                    pTinColorRampRenderer = pTinRenderer
                    pClassBreaksUIProperties = pTinRenderer
                    pNumberFormat = pClassBreaksUIProperties.NumberFormat

                    If pTinColorRampRenderer.BreakCount >= 1 Then

                        ' A dZ below the lowest class lowers that class's low break and the ramp
                        ' minimum; for example classes 100 - 200 up to 900 - 1000 with dZ 50 make
                        ' class 0 run 50 - 200. Labels use the renderer's own number format.
                        If dZ < pClassBreaksUIProperties.LowBreak(0) Then
                            pClassBreaksUIProperties.LowBreak(0) = dZ
                            pTinColorRampRenderer.Label(0) = _
                            pNumberFormat.ValueToString(dZ) & " - " & _
                            pNumberFormat.ValueToString(pTinColorRampRenderer.Break(0))
                            pTinColorRampRenderer.MinimumBreak = dZ
                            bChanged = True
                        End If

                        ' A dZ above the highest break raises it; with dZ 1200 the last class
                        ' becomes 900 - 1200. Class 0's label is also rebuilt from its current low
                        ' and high breaks.
                        If dZ > pTinColorRampRenderer.Break(pTinColorRampRenderer.BreakCount - 1) Then
                            pTinColorRampRenderer.Break(pTinColorRampRenderer.BreakCount - 1) = dZ
                            pTinColorRampRenderer.Label(pTinColorRampRenderer.BreakCount - 1) = _
                            pNumberFormat.ValueToString(pClassBreaksUIProperties.LowBreak(pTinColorRampRenderer.BreakCount - 1)) & " - " & _
                            pNumberFormat.ValueToString(dZ)
                            pTinColorRampRenderer.Label(0) = _
                            pNumberFormat.ValueToString(pClassBreaksUIProperties.LowBreak(0)) & " - " & _
                            pNumberFormat.ValueToString(pTinColorRampRenderer.Break(0))
                            bChanged = True
                        End If

                    Else
                        ' With no classes, a single class is made whose low and high are both dZ,
                        ' labelled with dZ alone and filled blue.
                        pTinColorRampRenderer.BreakCount = 1
                        pTinColorRampRenderer.Break(0) = dZ
                        pClassBreaksUIProperties.LowBreak(0) = dZ
                        pTinColorRampRenderer.Label(0) = pNumberFormat.ValueToString(dZ)
                        Dim pFill As IFillSymbol
                        pFill = New SimpleFillSymbol
                        Dim pRGB As IRgbColor
                        pRGB = New RgbColor
                        pRGB.Red = 0
                        pRGB.Green = 0
                        pRGB.Blue = 255
                        pFill.Color = pRGB
                        pTinColorRampRenderer.Symbol(0) = pFill
                        bChanged = True

                    End If
                    ' Exit For stops after the first matching renderer, so any later one with the
                    ' same name is untouched.
                    Exit For
                End If

            End If
        Next

        Return bChanged

    End Function
    ''---------------------------------------------------------------------------
    ''Remove a renderer from tin layer based on the renderer name
    ''---------------------------------------------------------------------------
    Public Shared Function RemoveTinRenderer(ByVal pTINLayer As ITinLayer, ByVal sName As String) As Boolean

        ' Deletes only the first renderer whose name matches ignoring case and returns at once, so
        ' the loop never goes on over a collection it has changed; False means no match.
        Dim iPos As Integer
        Dim pTinRenderer As ITinRenderer

        For iPos = 0 To pTINLayer.RendererCount - 1
            pTinRenderer = pTINLayer.GetRenderer(iPos)
            If UCase(pTinRenderer.Name) = UCase(sName) Then
                pTINLayer.DeleteRenderer(pTinRenderer)
                Return True
            End If
        Next

        Return False

    End Function
    ''---------------------------------------------------------------------------
    ''Reset tin elevation renderer break values based on the current TIN surface ranges
    ''---------------------------------------------------------------------------
    Public Shared Sub ResetElevationRendererBreaks(ByVal pTINLayer As ITinLayer)

        ' Rebuilds the first renderer named Elevation, ignoring case, as 10 equal classes spanning
        ' the TIN extent's z range. It is cast to ITinColorRampRenderer and
        ' IClassBreaksUIProperties, so a renderer of that name without those interfaces makes the
        ' cast throw.
        Dim iPos As Integer
        Dim pTinRenderer As ITinRenderer

        For iPos = 0 To pTINLayer.RendererCount - 1
            pTinRenderer = pTINLayer.GetRenderer(iPos)
            If (UCase(pTinRenderer.Name)) = "ELEVATION" Then

                Dim pTinAdv As ITinAdvanced
                pTinAdv = pTINLayer.Dataset
                Dim dZMin As Double, dZMax As Double, dInterval As Double
                dZMin = pTinAdv.Extent.ZMin
                dZMax = pTinAdv.Extent.ZMax
                ' For example ZMin 100 and ZMax 600 give an interval of 50 and classes 100 - 150,
                ' 150 - 200, up to 550 - 600; a flat TIN gives an interval of 0 and ten classes
                ' whose ends are equal.
                dInterval = (dZMax - dZMin) / 10#

                Dim pTinColorRampRenderer As ITinColorRampRenderer
                Dim pClassBreaksUIProperties As IClassBreaksUIProperties
                Dim pNumberFormat As ESRI.ArcGIS.esriSystem.INumberFormat

                pTinColorRampRenderer = pTinRenderer
                pClassBreaksUIProperties = pTinRenderer
                pNumberFormat = pClassBreaksUIProperties.NumberFormat

                Dim dblLowBreak As Double
                Dim dblHighBreak As Double

                Dim iCount As Integer = 10
                pTinColorRampRenderer.BreakCount = iCount
                dblLowBreak = dZMin
                dblHighBreak = dblLowBreak + dInterval
                Dim i As Integer
                For i = 0 To iCount - 1
                    pClassBreaksUIProperties.LowBreak(i) = dblLowBreak
                    pTinColorRampRenderer.Break(i) = dblHighBreak
                    pTinColorRampRenderer.Label(i) = pNumberFormat.ValueToString(dblLowBreak) & " - " & _
                    pNumberFormat.ValueToString(dblHighBreak)
                    ' Each class's high break becomes the next class's low, so the classes abut
                    ' without gaps.
                    dblLowBreak = dblHighBreak
                    dblHighBreak = dblHighBreak + dInterval
                Next

                Exit For
            End If
        Next

    End Sub

    ''--------------------------------------------------------------------
    ''Add the given tin layer to ArcMap with renderers
    ''--------------------------------------------------------------------
    Public Shared Sub AddTinToArcMap(ByVal sTINFullName As String, ByVal sLayerName As String, ByVal sMapName As String, ByVal pApp As ESRI.ArcGIS.Framework.IApplication)

        ' Opens the TIN at sTINFullName, wraps it in a TinLayer named sLayerName, and adds it to
        ' the map named sMapName, creating that map if needed. The layer is added only when the
        ' map has no layer for the same dataset name; otherwise the new layer is dropped. Any
        ' error is shown in a message box rather than raised.
        On Error GoTo errHand
        Err.Clear()

        Dim pTinLayer As ITinLayer
        Dim pLayer As ILayer
        Dim pTin As ITin, pDataset As IDataset
        Dim pFLayer As ILayer, pMxDoc As IMxDocument
        Dim pMap As IMap, pApUtils As New ApUtilsGen
        Dim pTinEdit As ITinEdit

        pMxDoc = pApp.Document

        ' Get project map from map document  
        pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, sMapName)

        ' If  didn't find project map then create it
        If pMap Is Nothing Then
            ' After AddNewMap the document's focus map is taken as the new project map.
            pApUtils.AddNewMap(pMxDoc, sMapName)
            pMap = pMxDoc.FocusMap
        End If

        'Open the tin dataset
        Dim tempTin As ITinAdvanced
        tempTin = New Tin
        ' Init opens the TIN from its full path.
        tempTin.Init(sTINFullName)

        pTinEdit = tempTin
        ' Create tin layer and set its dataset
        pTinLayer = New TinLayer
        pTinLayer.Dataset = pTinEdit


        ' Add   layer to map
        pLayer = pTinLayer
        pDataset = pTinEdit
        pLayer.Name = sLayerName

        'Get the feature layer from the map by dataset name
        pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pDataset.Name, "")

        'If there is no layer associated to the dataset in ArcMap, add it
        If pFLayer Is Nothing Then
            ' A newly added layer has its legend groups collapsed.
            pMap.AddLayer(pLayer)
            ExpandLayer(pLayer, False)
        End If


        ' Local references are cleared before the normal exit.
        pDataset = Nothing
        pFLayer = Nothing
        pLayer = Nothing
        pTinEdit = Nothing
        tempTin = Nothing
        pTinLayer = Nothing
        pMap = Nothing
        pMxDoc = Nothing

        Exit Sub

errHand:
        MsgBox("error in AddTinToArcMap..." & vbCrLf & Err.Description)

    End Sub

    ''--------------------------------------------------------------------
    '' Expand or collapse all legend groups of the given layer
    ''--------------------------------------------------------------------
    Public Shared Function ExpandLayer(ByVal pLayer As ESRI.ArcGIS.Carto.ILayer, ByVal isExpand As Boolean)
        ' Sets Visible on every legend group of the layer to isExpand; a layer that does not
        ' implement ILegendInfo lands in the error handler, which shows the error source and
        ' description.
        On Error GoTo errHand
        Dim i As Short
        For i = 0 To CType(pLayer, ILegendInfo).LegendGroupCount - 1                    'cycle each legend group of the layer.
            'set the group's visibility to match the requested state.
            CType(pLayer, ILegendInfo).LegendGroup(i).Visible = isExpand
        Next i

        Exit Function
errHand:
        MsgBox(Err.Source & Err.Description)
    End Function

    ''--------------------------------------------------------------------
    '' Convert the given TIN to an ESRI Grid by querying pixel blocks from the TIN surface
    ''--------------------------------------------------------------------
    Public Shared Function TinToRaster(ByVal pTin As ITinAdvanced, ByVal eRastConvType As esriRasterizationType,
                                       ByVal sDir As String, ByVal sName As String, ByVal ePixelType As rstPixelType,
                                       ByVal cellsize As Double, ByVal pExtent As IEnvelope, ByVal bPerm As Boolean) As IRasterDataset

        ' Rasterizes the TIN into a new GRID named sName in sDir by querying the surface in blocks
        ' of at most 2048 by 2048 cells and writing each block to band 0. Cell centers are laid on
        ' the extent's edges, and the NoData value sits 1 below the TIN's minimum z. Any exception
        ' makes it return Nothing; on success the written raster is reopened from sDir and sName.
        Dim pOrigin As IPoint
        Dim numCols As Integer
        Dim numRows As Integer
        Dim pGeoDS As IGeoDataset
        Dim pSpatRef2 As ISpatialReference2
        Dim pRasterDS As IRasterDataset
        Dim pRawPixels As IRawPixels
        Dim pPixels As stdole.IUnknown
        Dim pTinSurface As ITinSurface
        Dim pRasterProps As IRasterProps
        Try

            ' Create the destination raster
            pOrigin = pExtent.LowerLeft
            ' Match the cell center alignment used by the Tin2raster tool
            pOrigin.X = pOrigin.X - cellsize * 0.5
            ' With the origin half a cell left of and below the extent's lower-left corner, the
            ' first cell center falls exactly on that corner.
            pOrigin.Y = pOrigin.Y - cellsize * 0.5
            '-------------------------------------------------------------
            numCols = CInt(pExtent.Width / cellsize + 0.5) + 1
            ' Both counts cover the extent plus one cell so centers reach both edges; for example
            ' width 1000 and cellsize 10 give 100.5, which CInt rounds to even as 100, plus 1 for
            ' 101 columns.
            numRows = CInt(pExtent.Height / cellsize + 0.5) + 1
            pGeoDS = pTin
            pSpatRef2 = pGeoDS.SpatialReference
            ' CreateRasterSurf is asked for a GRID with square cells and the TIN's spatial
            ' reference; bPerm is passed through.
            pRasterDS = dbUtil.CreateRasterSurf(sDir, sName, "GRID", pOrigin, numCols, numRows, cellsize, cellsize, ePixelType, pSpatRef2, bPerm)
            pRawPixels = dbUtil.GetRawPixels(pRasterDS, 0)
            ' The pixel cache is acquired here and handed back with ReturnCache once all blocks
            ' are written.
            pPixels = pRawPixels.AcquireCache

            pTinSurface = pTin

            pRasterProps = pRawPixels
            ' Keep NoData value low
            Dim tempValue As Object
            If ePixelType = rstPixelType.PT_FLOAT Then
                ' NoData is ZMin minus 1, typed to match the pixel type; for example ZMin 250.3
                ' gives 249.3 as a Single for float pixels, or CInt(249.3) = 249 otherwise. The
                ' same value is passed to QueryPixelBlock as the fill value.
                tempValue = CType(pTin.Extent.ZMin - 1.0, Single)
            Else
                tempValue = CInt(pTin.Extent.ZMin - 1.0)
            End If
            pRasterProps.NoDataValue = tempValue
            Dim pRasterCoordinates As IPnt = New DblPnt
            Dim iOutBlockCols As Integer = 2048
            ' Blocks are capped at 2048 cells per side and shrink to the raster size for small
            ' rasters.
            If numCols < iOutBlockCols Then iOutBlockCols = numCols
            Dim iOutBlockRows As Integer = 2048
            If numRows < iOutBlockRows Then iOutBlockRows = numRows

            Dim pBlockSize As IPnt = New DblPnt
            pBlockSize.X = iOutBlockCols
            pBlockSize.Y = iOutBlockRows

            Dim pPixelBlock As IPixelBlock3
            pPixelBlock = pRawPixels.CreatePixelBlock(pBlockSize)
            Dim pOutputPixelsPix2D As Object
            ' PixelDataByRef returns the block's band 0 array by reference, so QueryPixelBlock
            ' writes straight into the block that Write sends out.
            pOutputPixelsPix2D = pPixelBlock.PixelDataByRef(0)

            ' Calculate block count
            Dim iBlockCount As Integer
            ' Approximate ceiling of blocks per axis multiplied together: 3000 columns give 1.465
            ' + 0.49, rounded to 2, and 101 columns give 0.539, rounded to 1. The count is used
            ' only to clear the TIN's TrackCancel when everything fit in one block.
            iBlockCount = Math.Round(numCols / iOutBlockCols + 0.49) * Math.Round(numRows / iOutBlockRows + 0.49)

            Dim pPnt As IPoint = New Point
            Dim iColumn As Integer, iRow As Integer
            Dim bResetBlockSize As Boolean
            For iRow = 0 To numRows - 1 Step iOutBlockRows

                For iColumn = 0 To numCols - 1 Step iOutBlockCols

                    ' The last block of a row can be narrower; a new pixel block of the remaining
                    ' width is created so the query and write stop at the raster edge.
                    If (numCols - iColumn) < iOutBlockCols Then
                        pBlockSize.X = numCols - iColumn
                        pPixelBlock = pRawPixels.CreatePixelBlock(pBlockSize)
                        pOutputPixelsPix2D = pPixelBlock.PixelDataByRef(0)
                    End If
                    ' The query point is the center of the block's top-left cell. For example with
                    ' cellsize 10, 101 rows and iRow 0, Y is origin.Y + 1010 - 5, which is the
                    ' extent's top edge; X at iColumn 0 is the extent's left edge.
                    pPnt.X = pOrigin.X + iColumn * cellsize + cellsize * 0.5 'match to tin2g GP tool center shift
                    pPnt.Y = pOrigin.Y + (numRows - iRow) * cellsize - cellsize * 0.5

                    'Convert the pixel block
                    'sometime tin.surface().querypixelblock does not work, so use isurface.querypixelblock
                    pTinSurface.QueryPixelBlock(pPnt.X, pPnt.Y, cellsize, cellsize,
                                                eRastConvType, tempValue, pOutputPixelsPix2D)

                    ' Export it to the destination raster
                    pRasterCoordinates.X = iColumn
                    ' Write places the block at pixel column iColumn and row iRow, counted from
                    ' the raster's top-left.
                    pRasterCoordinates.Y = iRow
                    pRawPixels.Write(pRasterCoordinates, pPixelBlock)
                Next iColumn
                bResetBlockSize = False
                ' A narrowed block width is restored before the next band of rows, and the pixel
                ' block is rebuilt whenever its size was changed.
                If pBlockSize.X <> iOutBlockCols Then
                    pBlockSize.X = iOutBlockCols
                    bResetBlockSize = True
                End If
                If (numRows - iRow) < iOutBlockRows Then
                    pBlockSize.Y = numRows - iRow
                    bResetBlockSize = True
                End If
                If bResetBlockSize Then
                    pPixelBlock = pRawPixels.CreatePixelBlock(pBlockSize)
                    pOutputPixelsPix2D = pPixelBlock.PixelDataByRef(0)
                End If
            Next iRow

            ' The cache goes back and local references are released before the output is reopened
            ' by name.
            pRawPixels.ReturnCache(pPixels)
            pPixels = Nothing
            pRasterDS = Nothing
            pRawPixels = Nothing
            pPixelBlock = Nothing
            pRasterProps = Nothing
            pOutputPixelsPix2D = 0

            pRasterDS = dbUtil.OpenRasterDataset(sDir, sName)
            If iBlockCount = 1 Then
                pTin.TrackCancel = Nothing
            End If
            Return pRasterDS

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------------------------
    '' Convert the given TIN to an ESRI Grid using TIN_Raster tool
    ''--------------------------------------------------------------------
    Public Shared Sub Tin2RasterUsingGP(ByVal sInputTin As String, ByVal sOutputRaster As String,
                                   ByVal OutputDataType As String, ByVal InterpolationMethod As String, ByVal SamplingDistance As String, ByVal ZFactor As String)
        ' Runs the TIN Raster tool through the late-bound GpDispatch COM object with the 3D
        ' toolbox, passing every argument as a string in the tool's order. Exceptions are caught
        ' and ignored, and the COM object is released in Finally whether or not the tool ran.
        Dim gp As Object = Nothing
        Dim pTin As ITin

        Try

            gp = CreateObject("esriGeoprocessing.GpDispatch.1")
            gp.Toolbox = "3D"
            gp.TinRaster(sInputTin, sOutputRaster, OutputDataType,
                InterpolationMethod, SamplingDistance, ZFactor)

        Catch ex As Exception
        Finally
            If Not gp Is Nothing Then
                MiscUtil.ReleaseComObject(gp)
                gp = Nothing
            End If
        End Try

    End Sub

    'convert tin raster to a new workspace, could be a geodtabase
    'inputs is a TIN file name
    Public Shared Function ConvertTINtoGrid1(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, ByVal sTINName As String,
                                            ByVal sGridDir As String, ByVal sGridName As String, ByVal iGridSize As Double, Optional ByVal bPersistent As Boolean = False,
                                            Optional ByVal sOutputExtent As String = "", Optional ByVal pExtentDataset As ESRI.ArcGIS.Geometry.IEnvelope = Nothing,
                                            Optional ByVal pSnapRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset = Nothing) As ESRI.ArcGIS.Geodatabase.IRasterDataset

        ' Converts a TIN to a float grid with linear interpolation at cell size iGridSize by
        ' delegating to TinRasterGP10, passing through the optional extent and snap raster. A cell
        ' size of zero or less is refused with a message box, and any exception leaves the
        ' function returning Nothing.
        Dim gpMessage As String
        Try
            If iGridSize <= 0 Then
                MessageBox.Show("Failed to convert tin to raster for cell size zero!", "TelnoVik")
                Return Nothing
            End If

            '' get the grid data type to be used, don't use natural_neigbor
            Dim InterpolationMethod As String, GridResolution As String, zFactor As String
            Dim sRastCellType As String

            Dim pGridRasterDset As IRasterDataset

            '' initialize grid parameters
            Dim sTinFullName As String = sTINName
            Dim sOutGridFullName As String = GeoRasNetConfig.g_sOutDirFullName & sGridName
            sRastCellType = "FLOAT"
            InterpolationMethod = "LINEAR"

            ' The sampling argument pairs the keyword with the size; for example iGridSize 30
            ' gives CELLSIZE 30.
            GridResolution = "CELLSIZE " & CStr(iGridSize)
            zFactor = "1"

            '' Convert the TIN with the TIN to Raster geoprocessing tool
            pGridRasterDset = TinRasterGP10(sTINName, sGridDir, sGridName, sRastCellType, InterpolationMethod, GridResolution,
                                        zFactor, gpMessage, pExtentDataset, pSnapRasterDataset)

            Return pGridRasterDset
        Catch ex As Exception
        End Try
    End Function

    ''------------------------------------------------------------------------------------
    '' Convert TIN to raster using TIN_Raster tool in 3D analyst extension
    ''------------------------------------------------------------------------------------
    Private Shared Function TinRasterGP10(ByVal sInputTin As String, ByVal sGridDir As String, ByVal sGridName As String,
                                ByVal OutputDataType As String, ByVal InterpolationMethod As String, ByVal samplingDistance As String,
                                ByVal zFactor As Double, ByRef gpMessage As String, Optional ByVal pExtentDataset As ESRI.ArcGIS.Geometry.IEnvelope = Nothing,
                                Optional ByVal pSnapRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset = Nothing) As ESRI.ArcGIS.Geodatabase.IRasterDataset
        ' Checks out 3D Analyst, runs the TinRaster tool with the managed Geoprocessor into
        ' sGridDir and sGridName, overwriting any existing output, and reopens the result through
        ' ApUtilsGen. Tool messages are joined with line feeds into gpMessage for the caller. The
        ' raster is reopened whatever the messages say; an exception is shown in a message box and
        ' returns Nothing.
        Dim tinRasterTemp As ESRI.ArcGIS.Analyst3DTools.TinRaster
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor

        Try
            Dim msgNum As Integer
            Dim extType As ESRI.ArcGIS.esriSystem.esriLicenseStatus
            ' When the extension cannot be checked out directly,
            ' MiscUtil.CheckOutSpatial3DAnalystLicense is tried next.
            extType = MiscUtil.g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If extType <> esriLicenseStatus.esriLicenseCheckedOut Then
                extType = MiscUtil.CheckOutSpatial3DAnalystLicense()
            End If

            gp = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            ' Environments are reset to their defaults before this run's extent and snap raster
            ' are applied.
            Call gp.ResetEnvironments()
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True ' Overwrite existing file

            If pExtentDataset IsNot Nothing Then
                'DO NOT USE extentProvider, otherwise grid re-numbered
                gp.SetEnvironmentValue("extent", MiscUtil.ExtentEnvironmentValue(pExtentDataset))
            End If
            If pSnapRasterDataset IsNot Nothing Then
                ' The snap raster environment is given the dataset's complete name.
                Dim sEnvSnapRasterDataset As String = pSnapRasterDataset.CompleteName 'fullname
                gp.SetEnvironmentValue("snapRaster", sEnvSnapRasterDataset)
            End If

            tinRasterTemp = New ESRI.ArcGIS.Analyst3DTools.TinRaster()
            tinRasterTemp.in_tin = sInputTin
            ' Path.Combine adds a separator between directory and name when the directory lacks
            ' one.
            tinRasterTemp.out_raster = System.IO.Path.Combine(sGridDir, sGridName)
            tinRasterTemp.data_type = OutputDataType
            tinRasterTemp.sample_distance = samplingDistance
            tinRasterTemp.z_factor = zFactor
            tinRasterTemp.method = InterpolationMethod

            Dim gpResult As Object = gp.Execute(tinRasterTemp, Nothing)
            gpMessage = ""
            If (gp.MessageCount > 0) Then
                For msgNum = 0 To gp.MessageCount - 1
                    gpMessage = gpMessage & gp.GetMessage(msgNum) & vbLf
                Next
            End If
            If gpMessage.Length > 0 Then
                ' result of execute TIN_raster has both out_raster and raster.  ignore raster if have out_raster
            End If
            Dim apUtils As New ApUtilsGen
            Dim pRasterDataset1 As IRasterDataset
            pRasterDataset1 = apUtils.OpenRasterDataset(sGridName, sGridDir, Nothing)
            Return pRasterDataset1
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        Finally
            gp = Nothing
            tinRasterTemp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the TinRaster tool from the ArcToolbox extension of the running application, filling
    ''' its first six parameters by position: input TIN, output grid, data type, interpolation
    ''' method, sampling distance and z factor. Overwrite is on, the extent environment is built
    ''' from whichever of pExtentDataset and pSnapRasterDataset are given, and the scratch workspace
    ''' is sGridDir. The output is reopened by name and directory afterwards; any exception shows a
    ''' message box with the getParam progress marker and the function then returns Nothing.
    ''' </summary>
    Public Shared Function TinRasterGP(ByVal pApp As ESRI.ArcGIS.Framework.IApplication,
                                ByVal sInputTin As String, ByVal sGridDir As String, ByVal sGridName As String,
                                ByVal OutputDataType As String, ByVal InterpolationMethod As String, ByVal SamplingDistance As String,
                                ByVal zFactor As String, Optional ByVal sOutputExtent As String = "",
                                Optional ByVal pExtentDataset As ESRI.ArcGIS.Geometry.IEnvelope = Nothing,
                                Optional ByVal pSnapRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset = Nothing) As ESRI.ArcGIS.Geodatabase.IRasterDataset

        'Use this function to convert TIN to grid

        'inputs and outputs are feature layers
        'the tin is the full path of input tin that you want to convert from
        'grid is the input grid name that you want to convert to
        'pMap is the current map
        'grid type is the required grid format that you want to convert to, eg FLOAT
        'ValueField can be any fields of the output grid's Attribute Table
        'OutputLayerName is optional; the default is the name of the grid coverage
        'Interpolation Method: CONSTANT, NATURAL_NEIGHBOR, LINEAR (only these methods are allowed)
        'Sampling type: CELLSIZE; value is required cell size
        'Sampling distance: if cellsize is specified, value is required cellsize; if not, value is the required number of cells for the largerset dimension.
        ' z factor value.  a positive or negative real number
        'OutputPath: path of output coverage
        'OutputExtent: allows extent of output coverage specified.  set to #/# to specify all extent values

        Dim uid As New UID
        Dim extToolbox As IArcToolboxExtension
        Dim tbxToolbox As IArcToolbox
        Dim gpMessages As IGPMessages
        Dim msgErr As IGPMessage
        Dim pGpEnv As IGPEnvironment
        Dim gpExtNew As IGPExtent
        Dim pGeoProcessorSettings As IGeoProcessorSettings
        Dim gpEnvMgr As IGPEnvironmentManager
        Dim gpHelper As IGPComHelper
        Dim gpParam As IGPParameter
        Dim gpVal As IGPParameterEdit
        Dim gpType As IGPDataType
        Dim gpValues As IArray
        Dim gpTool As IGPTool
        Dim getParam As Integer

        Try
            Dim gpUtilities As IGPUtilities
            gpUtilities = New GPUtilities
            ' getParam records how far the steps got and appears in the error message box; since 8
            ' and 9 are each set twice, it narrows the point of failure only roughly.
            getParam = 0
            Dim gpMessage As String = ""

            uid.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            getParam = 1
            ' The tool is looked up through the ArcToolbox extension, so that extension must be
            ' loaded in pApp.
            extToolbox = pApp.FindExtensionByCLSID(uid)
            getParam = 2

            tbxToolbox = extToolbox.ArcToolbox
            getParam = 3
            gpTool = tbxToolbox.GetToolbyNameString("TinRaster")
            getParam = 4
            gpValues = gpTool.ParameterInfo
            gpParam = gpValues.Element(0)
            gpVal = gpParam
            gpType = gpParam.DataType
            gpVal.Value = gpType.CreateValue(sInputTin)
            ' MiscUtil.FixDirectoryName supplies the trailing backslash so the grid name is joined
            ' onto the directory.
            Dim sOutputGrid As String = MiscUtil.FixDirectoryName(sGridDir) & sGridName
            gpParam = gpValues.Element(1)
            gpVal = gpParam
            gpType = gpParam.DataType
            gpVal.Value = gpType.CreateValue(sOutputGrid)

            gpParam = gpValues.Element(2)
            gpVal = gpParam
            gpType = gpParam.DataType
            gpVal.Value = gpType.CreateValue(OutputDataType)
            gpParam = gpValues.Element(3)
            gpVal = gpParam
            gpType = gpParam.DataType
            gpVal.Value = gpType.CreateValue(InterpolationMethod)
            gpParam = gpValues.Element(4)
            gpVal = gpParam
            gpType = gpParam.DataType
            gpVal.Value = gpType.CreateValue(SamplingDistance)
            gpParam = gpValues.Element(5)
            gpVal = gpParam
            gpType = gpParam.DataType
            gpVal.Value = gpType.CreateValue(zFactor)
            getParam = 5

            gpHelper = New GpDispatch
            gpEnvMgr = gpHelper.EnvironmentManager
            pGeoProcessorSettings = gpEnvMgr
            pGeoProcessorSettings.OverwriteOutput = True
            getParam = 7
            gpExtNew = New GPExtent
            ' Exactly one of the four SetExtent calls runs: with neither argument the extent is
            ' unknown, an extent alone uses MaxOf with it, a snap raster alone keeps the extent
            ' unknown but passes the snap raster, and both use MaxOf with the extent and the snap
            ' raster.
            If pExtentDataset Is Nothing And pSnapRasterDataset Is Nothing Then gpExtNew.SetExtent(esriGPExtentEnum.esriGPExtentUnknown)
            If pExtentDataset IsNot Nothing And pSnapRasterDataset Is Nothing Then gpExtNew.SetExtent(esriGPExtentEnum.esriGPExtentMaxOf, pExtentDataset)
            If pExtentDataset Is Nothing And pSnapRasterDataset IsNot Nothing Then gpExtNew.SetExtent(esriGPExtentEnum.esriGPExtentUnknown, , pSnapRasterDataset)
            If pExtentDataset IsNot Nothing And pSnapRasterDataset IsNot Nothing Then gpExtNew.SetExtent(esriGPExtentEnum.esriGPExtentMaxOf, pExtentDataset, pSnapRasterDataset)
            getParam = 8
            pGpEnv = gpEnvMgr.FindEnvironment("extent")
            gpEnvMgr.PutEnvVariant(pGpEnv, gpExtNew)

            pGpEnv = gpEnvMgr.FindEnvironment("scratchworkspace")
            ' The scratch workspace is pointed at the output directory.
            gpEnvMgr.PutEnvVariant(pGpEnv, sGridDir)

            Try
                getParam = 8
                ' Validation runs in its own Try; a nonzero error code on the first message only
                ' leaves that inner block, and any validation exception is ignored, so Execute
                ' still runs afterwards.
                gpMessages = gpTool.Validate(gpValues, True, gpEnvMgr)
                msgErr = gpMessages.GetMessage(0)
                If Not msgErr Is Nothing Then
                    If Not msgErr.ErrorCode = 0 Then
                        Exit Try
                    End If
                End If
            Catch ex As Exception
            End Try
            getParam = 9
            gpTool.Execute(gpValues, Nothing, gpEnvMgr, gpMessages)
            getParam = 10
            ' Only the first message is inspected; a nonzero error code is reported in a message
            ' box, and the raster is reopened either way.
            msgErr = gpMessages.GetMessage(0)
            If Not msgErr Is Nothing Then
                If msgErr.ErrorCode <> 0 Then
                    gpMessage = "Failed to convert TIN to GRID" & vbCrLf & msgErr.Description & "."
                    MsgBox(gpMessage, MsgBoxStyle.OkOnly, "TIN2GRID conversion")
                End If
            End If
            getParam = 9
            Dim apUtils As New ApUtilsGen
            Dim pRasterDataset1 As IRasterDataset
            pRasterDataset1 = apUtils.OpenRasterDataset(sGridName, sGridDir, Nothing)
            apUtils = Nothing
            pGpEnv = Nothing
            gpExtNew = Nothing
            pGeoProcessorSettings = Nothing
            gpMessages = Nothing
            msgErr = Nothing
            gpHelper = Nothing
            gpEnvMgr = Nothing
            gpValues = Nothing
            gpParam = Nothing
            gpVal = Nothing
            gpType = Nothing
            gpUtilities = Nothing
            uid = Nothing
            extToolbox = Nothing
            tbxToolbox = Nothing
            gpTool = Nothing
            Return pRasterDataset1

        Catch ex As Exception
            MsgBox("Failed to convert TIN to GRID" & vbCrLf & ex.Message & " lineposition= " & getParam)
        Finally
            pGpEnv = Nothing
            gpExtNew = Nothing
            pGeoProcessorSettings = Nothing
            gpMessages = Nothing
            msgErr = Nothing
            gpHelper = Nothing
            gpEnvMgr = Nothing
            gpValues = Nothing
            gpParam = Nothing
            gpVal = Nothing
            gpType = Nothing
            uid = Nothing
            extToolbox = Nothing
            tbxToolbox = Nothing
            gpTool = Nothing
        End Try
    End Function
    ''------------------------------------------------------------------------------------
    '' Convert the path name to include the backslash at the end
    ''------------------------------------------------------------------------------------
    Public Shared Function FixDirectoryName(ByVal s As String) As String
        ' Returns s with one trailing backslash: for example grids becomes grids\ while grids\ is
        ' returned as it is. If anything throws, s comes back unchanged.
        Try
            Dim sResult As String
            sResult = Right(s, 1)
            If sResult = "\" Then
                Return s
            Else
                sResult = s & "\"
                Return sResult
            End If
        Catch
            Return s
        End Try
    End Function
End Class
