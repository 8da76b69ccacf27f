' Provides static ArcObjects helpers for a partial utility class. They resolve catalog paths,
' format numbers, list map layers of one geometry type in a combo box, split polygons into
' single-ring polygons and clip rasters with them. extractByPolygon1 calls getPolygons to turn a
' multi-ring polygon into one polygon per ring, then merges the per-ring raster extractions with
' IsNull and Con; on error it falls back to PolygonCleanUp, which keeps only the longest ring.
' ExtractUsingGP writes the polygon to a temporary shapefile, runs Extract by Mask into the temp
' folder and reopens the output through OpenRasterDataset. Errors are caught and turned into an
' empty string, Nothing, the original input or a message box.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Windows.Forms
Imports System.IO
Imports System.Math
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.APWR.GISXDE.Utils
Partial Public Class MiscUtil
#Region "Static Members"
#End Region

    ''' <summary>
    ''' Turns the table's name object into a geoprocessing data element and returns its catalog
    ''' path; a table that is not an IDataset, or any other failure, gives an empty string instead
    ''' of an exception.
    ''' </summary>
    Public Shared Function GetCatalogPath4Table(ByVal pTable As ITable) As String
        Try
            Dim pGPUtilities As IGPUtilities = New GPUtilities

            Dim pName As IName
            pName = CType(pTable, IDataset).FullName
            Dim pDElement As IDataElement = pGPUtilities.MakeDataElementFromNameObject(pName)

            GetCatalogPath4Table = pDElement.CatalogPath

            pGPUtilities = Nothing
            pDElement = Nothing

        Catch ex As System.Exception
            GetCatalogPath4Table = ""
        End Try
    End Function
    ''' <summary>
    ''' Formats a value rounded to iRounding decimal places, left aligned, with no plus sign and no
    ''' thousands separator, so 1234.5678 with 2 gives 1234.57 rather than 1,234.57; any failure
    ''' yields an empty string.
    ''' </summary>
    Public Shared Function FormatNumber(ByVal dValue As Double, _
                                        ByVal iRounding As Integer _
                                        ) As String
        Try
            Dim pNumValue As INumericFormat
            pNumValue = New NumericFormat

            With pNumValue
                .AlignmentOption = esriNumericAlignmentEnum.esriAlignLeft
                .RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals
                .AlignmentWidth = 15
                .RoundingValue = iRounding
                .ShowPlusSign = False
                .UseSeparator = False
                .ZeroPad = False
            End With

            Dim nFormat As INumberFormat
            ' The same NumericFormat object is viewed through INumberFormat so ValueToString uses
            ' the options set above.
            nFormat = pNumValue

            FormatNumber = nFormat.ValueToString(dValue)

        Catch ex As System.Exception
            FormatNumber = ""
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds the combo box list from the map's top-level layers, adding the name of each valid
    ''' feature layer whose feature class shape type equals eGeometryType. Layers inside group
    ''' layers are not visited, and two layers with the same name give two identical entries.
    ''' </summary>
    Public Shared Sub AddLayers2ComboBox(ByVal eGeometryType As esriGeometryType, _
                                   ByRef pCombobox As ComboBox, _
                                   ByRef pMap As IMap)
        Try

            Dim i As Short
            ' Cleared first, so after an exception the box holds only the names added before the
            ' failure.
            pCombobox.Items.Clear()

            Dim pLayer As ILayer
            Dim pFC As IFeatureClass
            Dim pFLayer As IFeatureLayer

            For i = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(i)
                ' Invalid layers are skipped before their FeatureClass is read.
                If pLayer.Valid Then
                    If TypeOf pLayer Is IFeatureLayer Then
                        pFLayer = pLayer
                        If pFLayer.FeatureClass.ShapeType = eGeometryType Then
                            pCombobox.Items.Add(pMap.Layer(i).Name)
                        End If
                    End If
                End If
            Next

        Catch ex As System.Exception
            MsgBox("Failed to add layers." & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "Flood Warning System")

        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Clips the raster to pPolygon ring by ring: getPolygons splits the polygon into one polygon
    ''' per ring, dropping rings smaller than ThresholdPCT percent of the whole area, and the
    ''' per-ring extractions are merged with IsNull and Con. Any runtime error jumps to the handler,
    ''' which extracts with the polygon reduced by PolygonCleanUp and then shows the error.
    ''' </summary>
    Public Overloads Shared Function extractByPolygon1(ByVal pRaster As IGeoDataset, _
                                            ByVal pPolygon As IPolygon, _
                                            Optional ByVal nBufferDist As Integer = 6, _
                                            Optional ByVal ThresholdPCT As Double = 0) As ESRI.ArcGIS.Geodatabase.IGeoDataset
        On Error GoTo eh

        Dim IndexOfMaxPoly As String
        Dim pColPolygons As Collection = MiscUtil.getPolygons(pPolygon, IndexOfMaxPoly, ThresholdPCT)
        Dim pPoly As IPolygon
        Dim pClass As Object

        Dim pExOp As IExtractionOp2 = New RasterExtractionOp

        Dim pTmpRaster As IRaster
        Dim pOutRaster As IRaster


        ' One item means either a single-ring input or the getPolygons error fallback; it is
        ' extracted directly, with True keeping the cells inside the polygon.
        If pColPolygons.Count = 1 Then
            For Each pClass In pColPolygons
                pPoly = pClass
                pOutRaster = pExOp.Polygon(pRaster, pPoly, True)
                Exit For
            Next
        Else
            Dim bNegArea As Boolean = False

            Dim pRasterMathOp As ILogicalOp = New RasterMathOps
            Dim pCondOp As IConditionalOp = New RasterConditionalOp


            Dim nCnt As Integer = 0

            Dim pArea As IArea

            ' These four values grow into the bounding rectangle of all ring polygons: the first
            ' envelope seeds them and later ones only widen them, so envelopes (0,0)-(10,5) and
            ' (-2,3)-(4,8) give (-2,0)-(10,8).
            Dim maxXMin As Double
            Dim maxYMin As Double
            Dim maxXMax As Double
            Dim maxYMax As Double


            For Each pClass In pColPolygons
                pPoly = pClass
                pArea = pPoly
                nCnt += 1
                If nCnt = 1 Then
                    Dim pEnv As IEnvelope = pPoly.Envelope
                    maxXMin = pEnv.XMin
                    maxYMin = pEnv.YMin
                    maxXMax = pEnv.XMax
                    maxYMax = pEnv.YMax
                End If

                If nCnt > 1 Then

                    Dim pEnv As IEnvelope = pPoly.Envelope

                    If pEnv.XMin < maxXMin Then
                        maxXMin = pEnv.XMin
                    End If
                    If pEnv.YMin < maxYMin Then
                        maxYMin = pEnv.YMin
                    End If

                    If pEnv.XMax > maxXMax Then
                        maxXMax = pEnv.XMax
                    End If
                    If pEnv.YMax > maxYMax Then
                        maxYMax = pEnv.YMax
                    End If


                End If
            Next

            ' The rectangle is built corner by corner from min/min round to max/min, closed, and
            ' its boundary taken as a polyline.
            Dim pPolyBoundary As IPolygon = New Polygon
            Dim pPtColl As IPointCollection = pPolyBoundary
            Dim pPt As IPoint = New Point
            pPt.X = maxXMin
            pPt.Y = maxYMin
            pPtColl.AddPoint(pPt)
            pPt = New Point
            pPt.X = maxXMin
            pPt.Y = maxYMax
            pPtColl.AddPoint(pPt)
            pPt = New Point
            pPt.X = maxXMax
            pPt.Y = maxYMax
            pPtColl.AddPoint(pPt)
            pPt = New Point
            pPt.X = maxXMax
            pPt.Y = maxYMin
            pPtColl.AddPoint(pPt)
            pPolyBoundary.Close()
            Dim pTOp As ITopologicalOperator = pPolyBoundary
            Dim pline As IPolyline = pTOp.Boundary


            ' Rings whose copied polygon reports a positive area are merged here; any other ring
            ' sets bNegArea for the subtraction pass below.
            nCnt = 0
            Dim pAreaI As IArea
            For Each pClass In pColPolygons
                pPoly = pClass
                pAreaI = pPoly
                nCnt += 1
                If pAreaI.Area > 0 Then
                    pTmpRaster = pExOp.Polygon(pRaster, pPoly, True)

                    ' First positive ring: the inner Con keeps whole-polygon values where this
                    ' ring is NoData, and the outer Con takes whole-polygon values where that
                    ' result is NoData. Traced per cell, a cell inside the ring gets the
                    ' whole-polygon value and a cell outside gets NoData, so pOutRaster starts as
                    ' this ring's cells limited to pPolygon's extraction.
                    If pOutRaster Is Nothing Then
                        Dim pTmpRaster2 As IRaster
                        pTmpRaster2 = pExOp.Polygon(pRaster, pPolygon, True)
                        pTmpRaster = pCondOp.Con(pRasterMathOp.IsNull(pTmpRaster), pTmpRaster2)
                        pOutRaster = pCondOp.Con(pRasterMathOp.IsNull(pTmpRaster), pTmpRaster2)
                    Else
                        ' Later rings only fill cells that are still NoData in pOutRaster; cells
                        ' already set keep their value, so where rings overlap the earlier ring
                        ' wins.
                        pOutRaster = pCondOp.Con(pRasterMathOp.IsNull(pOutRaster), pTmpRaster, pOutRaster)
                    End If
               Else
                    bNegArea = True
                End If
            Next

            ' Rings with negative area are cut out: cells where the ring's extraction has data
            ' become NoData, and all other cells keep pOutRaster.
            If bNegArea Then

                For Each pClass In pColPolygons
                    pPoly = pClass
                    pAreaI = pPoly
                    If pAreaI.Area < 0 Then
                        pTmpRaster = pExOp.Polygon(pRaster, pPoly, True)
                        pOutRaster = pCondOp.Con(pRasterMathOp.IsNull(pTmpRaster), pOutRaster)
                    End If
                Next
            End If
        End If

        extractByPolygon1 = pOutRaster
        Exit Function
eh:
        ' Err is copied before On Error Resume Next, which clears it, so the message reports the
        ' original error.
        Dim nErrNumber As Integer = Err.Number
        Dim sErrDescription As String = Err.Description
        On Error Resume Next
        ' PolygonCleanUp removes rings from pPolygon itself, so the caller's polygon is changed
        ' too; if this extraction also fails, pOutRaster keeps whatever value it already had,
        ' possibly Nothing.
        Dim pUsedPoly As IPolygon = PolygonCleanUp(pPolygon)

        pOutRaster = pExOp.Polygon(pRaster, pUsedPoly, True)

        extractByPolygon1 = pOutRaster
        MsgBox("ExtractByPolygon1:" & CStr(nErrNumber) & ", " & sErrDescription, MsgBoxStyle.OkOnly)

    End Function
    ''' <summary>
    ''' Reduces a multi-ring polygon to its longest ring by removing the other rings from the input
    ''' object and returning it; a single-ring polygon comes back unchanged. Ring lengths are held
    ''' in a Long, so they are compared after rounding to whole units: rings of length 100.4 and
    ''' 99.6 both round to 100 and both stay.
    ''' </summary>
    Public Shared Function PolygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        On Error GoTo eh

        Dim pPoly As IPolygon = pGeom

        Dim outRing As IRing
        Dim pGeoColl As IGeometryCollection = pPoly

        Dim i As Integer
        Dim lLength As Long
        If pGeoColl.GeometryCount > 1 Then
            Dim vRingLength As Long
            Dim outRingMax As IRing


            'remove interior rings(or holes)
            For i = 0 To pGeoColl.GeometryCount - 1
                outRing = pGeoColl.Geometry(i)
                If i = 0 Then
                    outRingMax = outRing
                    lLength = outRing.Length
                Else
                    If outRing.Length > lLength Then
                        outRingMax = outRing
                        lLength = outRing.Length
                    End If
                End If
            Next

            ' Runs from the last index down so removing a ring does not shift the indices still to
            ' be visited.
            For i = pGeoColl.GeometryCount - 1 To 0 Step -1
                outRing = pGeoColl.Geometry(i)

                vRingLength = outRing.Length
                If vRingLength <> lLength Then
                    pGeoColl.RemoveGeometries(i, 1)
                End If
            Next

        End If

        Return pGeoColl

eh:
        'some cases can not be handled, at least at the moment, such as self-crossing polygon like a circle ("8")
        'just pass the original input polygon
        Return pGeom
    End Function

    ''' <summary>
    ''' Copies each ring of pPolygon into its own new polygon and returns them in a Collection keyed
    ''' by ring index as a string. The longest ring by rounded length, the highest index on a tie,
    ''' is added first and its key written to indexOfMaxPoly; the other rings follow in descending
    ''' index order. A single-ring polygon is returned itself under key 0.
    ''' </summary>
    Public Shared Function getPolygons(ByVal pPolygon As IPolygon, ByRef indexOfMaxPoly As String, _
                            Optional ByVal ThresholdPCT As Double = 0) As Collection
        On Error GoTo eh
        Dim colPolygons As New Collection

        Dim outRing As IRing
        Dim pGeoColl As IGeometryCollection = pPolygon

        Dim pArea As IArea
        Dim max_area As Double
        Dim lLength As Long
        Dim i As Integer
        Dim iCntExtRing As Integer
        ' -1 means no area filter; a positive ThresholdPCT becomes a cutoff below. For example,
        ' ThresholdPCT 5 on a polygon of area 1000 gives max_area 50, so a ring of area 30 is left
        ' out while one of area 80 is kept.
        Dim threshArea As Double = -1

        If ThresholdPCT > 0 Then
            'from % to proportion.
            threshArea = ThresholdPCT / 100
        End If

        If threshArea > 0 Then
            pArea = pPolygon
            max_area = pArea.Area
            max_area *= threshArea
        End If

        Dim j As Long
        Dim vRingLength As Long
        Dim outRingMax As IRing
        Dim pRingPolygon As IGeometryCollection
        Dim iMX As Integer


        If pGeoColl.GeometryCount > 1 Then
            For i = 0 To pGeoColl.GeometryCount - 1
                outRing = pGeoColl.Geometry(i)

                If i = 0 Then
                    outRingMax = outRing
                    lLength = outRing.Length
                Else
                    If outRing.Length > lLength Then
                        outRingMax = outRing
                        lLength = outRing.Length
                    End If
                End If
            Next


            For i = pGeoColl.GeometryCount - 1 To 0 Step -1
                outRing = pGeoColl.Geometry(i)

                vRingLength = outRing.Length
                ' The loop that found lLength guarantees one ring matches here; Exit For stops at
                ' the highest matching index.
                If vRingLength = lLength Then
                    iMX = i
                    pRingPolygon = New Polygon

                    Dim pPntColl As IPointCollection
                    pPntColl = pRingPolygon

                    Dim pPntCollOR As IPointCollection
                    pPntCollOR = outRing
                    Dim pnt As IPoint

                    ' Points are copied one by one into a fresh polygon, with no closing or
                    ' simplifying step.
                    For j = 0 To pPntCollOR.PointCount - 1
                        pnt = pPntCollOR.Point(j)

                        pPntColl.AddPoint(pnt)
                    Next
                    colPolygons.Add(pRingPolygon, CStr(iMX))
                    indexOfMaxPoly = CStr(iMX)

                    Exit For
                End If
            Next

            For i = pGeoColl.GeometryCount - 1 To 0 Step -1
                outRing = pGeoColl.Geometry(i)

                ' Skips the ring already added as the maximum, which keeps every key unique;
                ' Collection.Add throws on a repeated key.
                If i <> iMX Then
                    pRingPolygon = New Polygon

                    Dim pPntColl As IPointCollection
                    pPntColl = pRingPolygon

                    Dim pPntCollOR As IPointCollection
                    pPntCollOR = outRing
                    Dim pnt As IPoint

                    For j = 0 To pPntCollOR.PointCount - 1
                        pnt = pPntCollOR.Point(j)

                        pPntColl.AddPoint(pnt)
                    Next

                    Dim b2add As Boolean = False

                    ' With a threshold, only rings whose area exceeds the cutoff are kept; a ring
                    ' polygon reporting a negative area never passes a positive cutoff.
                    If threshArea < 0 Then
                        b2add = True
                    Else
                        pArea = pRingPolygon
                        Dim csub_area As Double

                        csub_area = pArea.Area
                        If csub_area > max_area Then
                            b2add = True
                        Else
                            b2add = False
                        End If
                    End If

                    If b2add Then
                        colPolygons.Add(pRingPolygon, CStr(i))
                    End If


                End If
            Next
        Else
            colPolygons = New Collection

            colPolygons.Add(pPolygon, CStr(0))
            indexOfMaxPoly = CStr(0)
        End If

        Return colPolygons
eh:
        ' On any error the partial collection is dropped and the original polygon returned alone
        ' under key 0; indexOfMaxPoly keeps the value the caller passed in or the one set before
        ' the failure.
        colPolygons = New Collection
        colPolygons.Add(pPolygon, CStr(0))

        getPolygons = colPolygons
        MsgBox("getPolygons: " & CStr(Err.Number) & ", " & Err.Description, MsgBoxStyle.OkOnly)

    End Function

    ''' <summary>
    ''' Clips the DEM layer's raster to pSAPoly with the Spatial Analyst Extract by Mask tool. The
    ''' polygon is written as the only feature of a temporary shapefile in the temp folder, the tool
    ''' writes a uniquely named raster there, and the result is reopened from disk. Any exception
    ''' returns Nothing; the mask shapefile is deleted in Finally while the output raster stays in
    ''' the temp folder.
    ''' </summary>
    Public Overloads Shared Function ExtractUsingGP(ByVal pDEMLayer As ILayer, _
                                         ByVal pSAPoly As IPolygon, _
                                         ByVal pSAFC As IFeatureClass) As IGeoDataset
        Dim pMaskDS As IDataset = Nothing
        Dim pExtractMask As ESRI.ArcGIS.SpatialAnalystTools.ExtractByMask
        Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor
        Try
            Dim licRes As esriLicenseStatus
            ' The 3D Analyst extension is tried first, and CheckOutSpatial3DAnalystLicense is
            ' called only when that checkout does not succeed.
            licRes = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If licRes <> esriLicenseStatus.esriLicenseCheckedOut Then
                licRes = CheckOutSpatial3DAnalystLicense()
            End If

            pExtractMask = New ESRI.ArcGIS.SpatialAnalystTools.ExtractByMask
            pExtractMask.in_raster = GetCatalogPath(pDEMLayer)
            pExtractMask.out_raster = System.IO.Path.Combine(System.IO.Path.GetTempPath, GetUniqueFileName(System.IO.Path.GetTempPath, "sa", ""))
            Dim pFC As IFeatureClass = Nothing
            Dim strFN As String = GetUniqueFileName(System.IO.Path.GetTempPath, "spoly", ".shp")
            ' pSAFC supplies only the spatial reference given to the mask shapefile.
            pFC = dbUtil.CreateShapefile(System.IO.Path.GetTempPath, strFN, esriGeometryType.esriGeometryPolygon, False, False, CType(pSAFC, IGeoDataset).SpatialReference)
            pMaskDS = CType(pFC, IDataset)
            Dim pFeat As IFeature = pFC.CreateFeature
            pFeat.Shape = pSAPoly
            pFeat.Store()
            pExtractMask.in_mask_data = pFC
            gp = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            gp.AddOutputsToMap = False
            Dim rtnValue As Object = gp.Execute(pExtractMask, Nothing)
            ' OpenRasterDataset returns Nothing on failure, in which case CreateDefaultRaster
            ' throws and the Catch returns Nothing.
            Dim pRasterDS As IRasterDataset = OpenRasterDataset( _
                                                                System.IO.Path.GetDirectoryName(CStr(pExtractMask.out_raster)), _
                                                                System.IO.Path.GetFileName(CStr(pExtractMask.out_raster)))
            Return pRasterDS.CreateDefaultRaster
        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally runs after the Return value is built, so the raster is opened before the
            ' mask shapefile is deleted; a failed delete is ignored and the COM reference is still
            ' released.
            pExtractMask = Nothing
            If pMaskDS IsNot Nothing Then
                Try
                    pMaskDS.Delete()
                Catch
                End Try
                MiscUtil.ReleaseComObject(pMaskDS)
                pMaskDS = Nothing
            End If
            gp = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same steps as the layer overload, but the input raster is given directly as a path instead
    ''' of being read from a layer.
    ''' </summary>
    Public Overloads Shared Function ExtractUsingGP(ByVal pDEMLayerPath As String, _
                                         ByVal pSAPoly As IPolygon, _
                                         ByVal pSAFC As IFeatureClass) As IGeoDataset
        Dim pMaskDS As IDataset = Nothing
        Dim pExtractMask As ESRI.ArcGIS.SpatialAnalystTools.ExtractByMask
        Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor
        Try
            Dim licRes As esriLicenseStatus
            licRes = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If licRes <> esriLicenseStatus.esriLicenseCheckedOut Then
                licRes = CheckOutSpatial3DAnalystLicense()
            End If

            pExtractMask = New ESRI.ArcGIS.SpatialAnalystTools.ExtractByMask
            pExtractMask.in_raster = pDEMLayerPath
            pExtractMask.out_raster = System.IO.Path.Combine(System.IO.Path.GetTempPath, GetUniqueFileName(System.IO.Path.GetTempPath, "sa", ""))
            Dim pFC As IFeatureClass = Nothing
            Dim strFN As String = GetUniqueFileName(System.IO.Path.GetTempPath, "spoly", ".shp")
            pFC = dbUtil.CreateShapefile(System.IO.Path.GetTempPath, strFN, esriGeometryType.esriGeometryPolygon, False, False, CType(pSAFC, IGeoDataset).SpatialReference)
            pMaskDS = CType(pFC, IDataset)
            Dim pFeat As IFeature = pFC.CreateFeature
            pFeat.Shape = pSAPoly
            pFeat.Store()
            pExtractMask.in_mask_data = pFC
            gp = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            gp.AddOutputsToMap = False
            Dim rtnValue As Object = gp.Execute(pExtractMask, Nothing)
            Dim pRasterDS As IRasterDataset = OpenRasterDataset( _
                                                                System.IO.Path.GetDirectoryName(CStr(pExtractMask.out_raster)), _
                                                                System.IO.Path.GetFileName(CStr(pExtractMask.out_raster)))
            Return pRasterDS.CreateDefaultRaster
        Catch ex As Exception
            Return Nothing
        Finally
            pExtractMask = Nothing
            If pMaskDS IsNot Nothing Then
                Try
                    pMaskDS.Delete()
                Catch
                End Try
                MiscUtil.ReleaseComObject(pMaskDS)
                pMaskDS = Nothing
            End If
            gp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the folder as a raster workspace and then the named dataset in it, such as a directory
    ''' and file name split from a full raster path; a missing folder or dataset, or any other
    ''' failure, returns Nothing.
    ''' </summary>
    Public Overloads Shared Function OpenRasterDataset( _
                             ByVal rasterPath As String, _
                             ByVal rasterName As String) _
                             As IRasterDataset
        Try
            Dim pWf As IWorkspaceFactory
            pWf = New RasterWorkspaceFactory

            Dim pRWs As IRasterWorkspace
            pRWs = pWf.OpenFromFile(rasterPath, 0)

            Dim pRDs As IRasterDataset
            pRDs = pRWs.OpenRasterDataset(rasterName)

            pWf = Nothing
            pRWs = Nothing

            OpenRasterDataset = pRDs
        Catch ex As System.Exception
            OpenRasterDataset = Nothing
        End Try
    End Function
End Class
