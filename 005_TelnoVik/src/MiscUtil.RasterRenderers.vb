' Applies colour-ramp renderers to raster and raster catalog layers in an ArcMap map, and a hollow
' outline symbol to polygon terrain tile layers. GetFloodLayerNames builds the flood layer names
' from the ProfileDefinition table beside the XSCutlines feature class, and as a side effect it
' stores that class in GeoRasNetConfig.g_pXSectionFC. The ApplyStretchRenderer* functions walk the
' map's top-level layers and compare each name, ignoring case, with a name collection. Each
' matching layer is passed to ApplyRasterStretchColorRampRender or
' ApplyRasterCatalogStretchColorRampRender, and the view and table of contents are refreshed once
' at the end. Errors are shown in a message box, and the Boolean functions then return False.
Option Explicit On

Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcScene
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output

Partial Public Class MiscUtil

    ''' <summary>
    ''' Returns False only when no flood name list can be built or an error occurs. It returns True
    ''' even when no raster layer matched any name.
    ''' </summary>
    Public Shared Function ApplyStretchRenderer(ByVal pMap As IMap, ByVal pMxDoc As IMxDocument) As Boolean
        On Error GoTo ErrHandler
        Dim pRLayer As IRasterLayer
        Dim iLayer As Integer
        Dim pLayer As ILayer
        Dim pLayerNameCol As Collection
        Dim iFld As Integer
        Dim bFound As Boolean

        ' Nothing here covers a missing XSCutlines layer, feature class, workspace or
        ' ProfileDefinition table.
        pLayerNameCol = GetFloodLayerNames(pMap)
        If pLayerNameCol Is Nothing Then
            ApplyStretchRenderer = False
            Exit Function
        End If

        bFound = False
        For iLayer = 0 To pMap.LayerCount - 1
            pLayer = pMap.Layer(iLayer)
            If TypeOf (pLayer) Is IRasterLayer Then
                ' Exit For keeps bFound True once a name matches. When nothing matches, the last
                ' comparison leaves it False, so the flag never carries over from the previous
                ' layer. For example, the name "d PF 1" matches a layer called "D PF 1".
                For iFld = 1 To pLayerNameCol.Count
                    If (UCase(pLayer.Name) = UCase(pLayerNameCol(iFld))) Then
                        bFound = True
                        Exit For
                    Else
                        bFound = False
                    End If
                Next

                If bFound = True Then
                    pRLayer = pLayer
                    ApplyRasterStretchColorRampRender(pMxDoc, pMap, pRLayer)
                    ' Collapses the layer's legend in the table of contents.
                    Call tinUtil.ExpandLayer(pRLayer, False)
                    pRLayer = Nothing
                End If
            End If
        Next

        ' The refresh runs once after every layer has been processed, not once per layer.
        pMxDoc.ActiveView.Refresh()
        pMxDoc.UpdateContents()

        ApplyStretchRenderer = True
        Exit Function
ErrHandler:
        ' An error stops the loop. Layers already processed keep their new renderers.
        MsgBox(Err.Description, vbOKCancel, "ApplyStretchRenderer")
        ApplyStretchRenderer = False
    End Function


    ''' <summary>
    ''' This is the raster catalog counterpart of ApplyStretchRenderer. It also skips layers whose
    ''' data source is not valid, and it reports the full exception text.
    ''' </summary>
    Public Shared Function ApplyStretchRenderer2FloodRasterCatalog(ByVal pMap As IMap, ByVal pMxDoc As IMxDocument) As Boolean
        Dim pRCatLayer As IGdbRasterCatalogLayer
        Dim iLayer As Integer
        Dim pLayer As ILayer
        Dim pLayerNameCol As Collection
        Dim iFld As Integer
        Dim bFound As Boolean

        Try
            pLayerNameCol = GetFloodLayerNames(pMap)
            If pLayerNameCol Is Nothing Then
                ApplyStretchRenderer2FloodRasterCatalog = False
                Exit Function
            End If

            bFound = False
            For iLayer = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(iLayer)
                If pLayer.Valid Then
                    If TypeOf (pLayer) Is IGdbRasterCatalogLayer Then
                        For iFld = 1 To pLayerNameCol.Count
                            If (UCase(pLayer.Name) = UCase(pLayerNameCol(iFld))) Then
                                bFound = True
                                Exit For
                            Else
                                bFound = False
                            End If
                        Next

                        If bFound = True Then
                            pRCatLayer = pLayer
                            ' Passing an empty LayerType selects the Floodplain blue ramp inside
                            ' the catalog renderer routine.
                            ApplyRasterCatalogStretchColorRampRender(pMxDoc, pMap, pRCatLayer, Nothing, Nothing, "")
                            Call tinUtil.ExpandLayer(pRCatLayer, False)
                            pRCatLayer = Nothing
                        End If
                    End If
                End If
            Next

            pMxDoc.ActiveView.Refresh()
            pMxDoc.UpdateContents()

            ApplyStretchRenderer2FloodRasterCatalog = True
        Catch ex As Exception
            MsgBox(ex.ToString(), vbOKCancel, "ApplyStretchRenderer2FloodRasterCatalog")
            ApplyStretchRenderer2FloodRasterCatalog = False
        End Try
    End Function


    ''' <summary>
    ''' Uses caller-supplied layer names instead of the flood profile names, and forwards the
    ''' optional ramp colours to the stretch routine.
    ''' </summary>
    Public Shared Function ApplyStretchRenderer2VelGrids(ByVal pMap As IMap, ByVal pMxDoc As IMxDocument, ByVal VelGridCol As Collection, Optional ByVal pFromColor As IColor = Nothing, Optional ByVal pToColor As IColor = Nothing) As Boolean
        On Error GoTo ErrHandler
        Dim pRLayer As IRasterLayer
        Dim iLayer As Integer
        Dim pLayer As ILayer
        Dim pLayerNameCol As Collection
        Dim iFld As Integer
        Dim bFound As Boolean

        pLayerNameCol = VelGridCol
        If pLayerNameCol Is Nothing Then
            ApplyStretchRenderer2VelGrids = False
            Exit Function
        End If

        bFound = False
        For iLayer = 0 To pMap.LayerCount - 1
            pLayer = pMap.Layer(iLayer)
            If TypeOf (pLayer) Is IRasterLayer Then
                ' There is no Exit For here, so the renderer is rebuilt once for each entry that
                ' matches. A name listed twice renders its layer twice. bFound does not drive the
                ' work here.
                For iFld = 1 To pLayerNameCol.Count
                    If (UCase(pLayer.Name) = UCase(pLayerNameCol(iFld))) Then
                        bFound = True
                        pRLayer = pLayer
                        ApplyRasterStretchColorRampRender(pMxDoc, pMap, pRLayer, pFromColor, pToColor)
                        Call tinUtil.ExpandLayer(pRLayer, False)
                        pRLayer = Nothing
                    Else
                        bFound = False
                    End If
                Next
            End If
        Next

        pMxDoc.ActiveView.Refresh()
        pMxDoc.UpdateContents()

        ApplyStretchRenderer2VelGrids = True
        Exit Function
ErrHandler:
        MsgBox(Err.Description, vbOKCancel, "ApplyStretchRenderer2VelGrids ")
        ApplyStretchRenderer2VelGrids = False
    End Function


    ''' <summary>
    ''' Applies the catalog stretch renderer to GdbRasterCatalog layers named in VelGridCol. The
    ''' ramp colours come only from LayerType, and matched layers are not collapsed in the table of
    ''' contents.
    ''' </summary>
    Public Shared Function ApplyStretchRenderer2VelRasterCatalog(ByVal pMap As IMap, ByVal pMxDoc As IMxDocument, ByVal VelGridCol As Collection, Optional ByVal pFromColor As IColor = Nothing, Optional ByVal pToColor As IColor = Nothing, Optional LayerType As String = "") As Boolean
        On Error GoTo ErrHandler
        Dim iLayer As Integer
        Dim pLayer As ILayer
        Dim pLayerNameCol As Collection
        Dim iFld As Integer
        Dim bFound As Boolean

        pLayerNameCol = VelGridCol
        If pLayerNameCol Is Nothing Then
            ApplyStretchRenderer2VelRasterCatalog = False
            Exit Function
        End If

        bFound = False
        For iLayer = 0 To pMap.LayerCount - 1
            pLayer = pMap.Layer(iLayer)
            If TypeOf (pLayer) Is IGdbRasterCatalogLayer Then
                For iFld = 1 To pLayerNameCol.Count
                    If (UCase(pLayer.Name) = UCase(pLayerNameCol(iFld))) Then
                        bFound = True
                        Exit For
                    Else
                        bFound = False
                    End If
                Next

                If bFound = True Then
                    ' LayerType is forwarded unchanged, for example "Velocity" for the
                    ' orange-to-red ramp.
                    ApplyRasterCatalogStretchColorRampRender(pMxDoc, pMap, pLayer, Nothing, Nothing, LayerType)
                End If
            End If
        Next

        pMxDoc.ActiveView.Refresh()
        pMxDoc.UpdateContents()

        ApplyStretchRenderer2VelRasterCatalog = True
        Exit Function
ErrHandler:
        MsgBox(Err.Description, vbOKCancel, "ApplyStretchRenderer2VelRasterCatalog ")
        ApplyStretchRenderer2VelRasterCatalog = False
    End Function


    ''' <summary>
    ''' Builds a classified renderer with NumOfClass equal-width classes between MinVal and MaxVal,
    ''' coloured from light blue to dark blue. If an error occurs, it shows a message and returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function CreateRasterRenderer(ByVal NumOfClass As Integer, ByVal MinVal As Double, ByVal MaxVal As Double) As IRasterClassifyColorRampRenderer
        On Error GoTo ErrHandler

        Dim pFromColor As IColor = ApConfigWork.pApUtilsGen.GetRGBColor(160, 200, 255)
        Dim pToColor As IColor = ApConfigWork.pApUtilsGen.GetRGBColor(0, 0, 150)
        Dim pClassRen As IRasterClassifyColorRampRenderer

        pClassRen = New RasterClassifyColorRampRenderer
        pClassRen.ClassCount = NumOfClass

        Dim pAlgColorRamp As IAlgorithmicColorRamp
        Dim pClassSym As IFillSymbol
        Dim iClass As Integer

        pAlgColorRamp = New AlgorithmicColorRamp
        pAlgColorRamp.FromColor = pFromColor
        pAlgColorRamp.ToColor = pToColor
        ' CIELab interpolation spaces the colours evenly by perceived colour, and the ramp has
        ' exactly one colour per class.
        pAlgColorRamp.Algorithm = esriColorRampAlgorithm.esriCIELabAlgorithm
        pAlgColorRamp.Size = NumOfClass

        Dim bTrue As Boolean = True
        pAlgColorRamp.CreateRamp(bTrue)

        ' Break(0) is the lower bound of the first class, and Break(i + 1) is the upper bound of
        ' class i. So NumOfClass + 1 breaks are written in total.
        pClassRen.Break(0) = MinVal
        For iClass = 0 To pClassRen.ClassCount - 1
            pClassSym = New SimpleFillSymbol
            pClassSym.Color = pAlgColorRamp.Color(iClass)
            pClassRen.Symbol(iClass) = pClassSym
            ' VB's / operator divides as floating point. For example, NumOfClass = 4, MinVal = 0
            ' and MaxVal = 8 give breaks 0, 2, 4, 6, 8.
            pClassRen.Break(iClass + 1) = MinVal + (MaxVal - MinVal) * (iClass + 1) / NumOfClass
            ' The labels come out as "Class0", "Class1" and so on, numbered from zero.
            pClassRen.Label(iClass) = "Class" & iClass
            pClassSym = Nothing
        Next
        CreateRasterRenderer = pClassRen
        pAlgColorRamp = Nothing
        pClassSym = Nothing
        Exit Function
ErrHandler:
        MsgBox(Err.Description, vbOKCancel, "CreateRasterRenderer")
    End Function

    ''' <summary>
    ''' Binds the classify renderer to the layer's raster and runs Update before the renderer is
    ''' handed to the layer. Refreshing the view and table of contents is done here, so callers need
    ''' not do it.
    ''' </summary>
    Public Shared Sub AssignRenderer2Raster(ByVal pClassRen As IRasterClassifyColorRampRenderer, ByVal pRLayer As IRasterLayer, ByVal pMxDoc As IMxDocument)
        On Error GoTo ErrHandler
        Dim pRasterRen As IRasterRenderer
        Dim pRaster As IRaster
        pRaster = pRLayer.Raster
        pRasterRen = pClassRen
        pRasterRen.Raster = pRaster
        pRasterRen.Update()
        pRLayer.Renderer = pClassRen
        pMxDoc.ActiveView.Refresh()
        pMxDoc.UpdateContents()
        Exit Sub
ErrHandler:
        MsgBox(Err.Description, vbOKCancel, "AssignRenderer2Raster")
    End Sub

    ''' <summary>
    ''' Returns one name per non-null Description row in ProfileDefinition, each prefixed with "d ".
    ''' It returns Nothing when any prerequisite is missing or an error occurs.
    ''' </summary>
    Public Shared Function GetFloodLayerNames(ByVal pMap As IMap, Optional ByVal bIsTiled As Boolean = False) As Collection
        On Error GoTo ErrHandler
        Dim pFieldIndex As Integer
        Dim pTable As ITable
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pFldValue As String
        Dim pFldName As String
        Dim pLayerCol As Collection
        Dim pLayer As IFeatureLayer
        Dim pFeatWorkspace As IFeatureWorkspace

        pLayerCol = New Collection

        pLayer = ApConfigWork.pApUtilsGen.GetpLayerByFeatureClassName(pMap, "XSCutlines", False)
        If pLayer Is Nothing Then
            GetFloodLayerNames = Nothing
            Exit Function
        End If

        ' This shared field is overwritten on every call, even when the function goes on to return
        ' Nothing.
        GeoRasNetConfig.g_pXSectionFC = pLayer.FeatureClass
        If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            GetFloodLayerNames = Nothing
            Exit Function
        Else
            ' The XSCutlines class must sit in a feature dataset. Otherwise this access raises an
            ' error, and the handler returns Nothing with a message.
            pFeatWorkspace = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            If pFeatWorkspace Is Nothing Then
                GetFloodLayerNames = Nothing
                Exit Function
            End If
        End If

        pTable = ApConfigWork.pApUtilsGen.GetpTableInWorkspace(pFeatWorkspace, "ProfileDefinition")
        If pTable Is Nothing Then
            GetFloodLayerNames = Nothing
            Exit Function
        End If

        pFieldIndex = pTable.FindField("Description")
        If pFieldIndex < 0 Then
            ' When the Description field is missing, the function exits without a message. The
            ' result stays at its default of Nothing, and no cursor is opened.
            Exit Function
        End If

        If Not pTable Is Nothing Then
            ' A Nothing filter reads every row. Passing False asks for non-recycling rows.
            pCursor = pTable.Search(Nothing, False)
            pRow = pCursor.NextRow
            Do Until pRow Is Nothing
                If Not TypeOf (pRow.Value(pFieldIndex)) Is System.DBNull Then
                    pFldValue = CStr(pRow.Value(pFieldIndex))
                    ' For example, a Description of "PF 1" yields "d PF 1", which the Apply
                    ' functions compare with raster layer names while ignoring case.
                    pFldName = "d " & pFldValue
                    pLayerCol.Add(pFldName)
                End If
                pRow = pCursor.NextRow
            Loop
        End If

        GetFloodLayerNames = pLayerCol
        ' The COM cursor is released only after the result has been assigned, so the collection is
        ' unaffected.
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        Exit Function
ErrHandler:
        GetFloodLayerNames = Nothing
        MsgBox(Err.Description, vbOKCancel, "GetFloodLayerNames")
    End Function

    ''' <summary>
    ''' Builds a 255-colour stretch renderer on band 0 of the layer's raster. When either colour is
    ''' not supplied, it defaults to the same light-to-dark blue pair used by CreateRasterRenderer.
    ''' </summary>
    Public Shared Sub ApplyRasterStretchColorRampRender(ByVal pMxDoc As IMxDocument, ByVal pMap As IMap, ByVal pRLayer As IRasterLayer, Optional ByVal pFromColor As IColor = Nothing, Optional ByVal pToColor As IColor = Nothing)
        On Error GoTo ErrHandler
        Dim pRaster As IRaster
        Dim pRStretchRenderer As IRasterStretchColorRampRenderer
        Dim prasterRen As IRasterRenderer
        Dim pAlgColorRamp As IAlgorithmicColorRamp

        pRaster = pRLayer.Raster
        pRStretchRenderer = New RasterStretchColorRampRenderer
        prasterRen = pRStretchRenderer
        ' The raster is attached and Update runs before the ramp is set, so the renderer can read
        ' the raster's values first.
        prasterRen.Raster = pRaster
        prasterRen.Update()

        If pFromColor Is Nothing Then
            pFromColor = New RgbColor
            pFromColor.RGB = RGB(160, 200, 255)
        End If
        If pToColor Is Nothing Then
            pToColor = New RgbColor
            pToColor.RGB = RGB(0, 0, 150)
        End If

        pAlgColorRamp = New AlgorithmicColorRamp
        pAlgColorRamp.Size = 255
        pAlgColorRamp.FromColor = pFromColor
        pAlgColorRamp.ToColor = pToColor
        Dim bTrue As Boolean = True
        ' CreateRamp takes its Boolean argument ByRef and reports back through it whether the ramp
        ' was built.
        pAlgColorRamp.CreateRamp(bTrue)

        pRStretchRenderer.BandIndex = 0
        pRStretchRenderer.ColorRamp = pAlgColorRamp
        ' The second Update applies the new ramp and band index before the renderer is assigned to
        ' the layer.
        prasterRen.Update()
        pRLayer.Renderer = pRStretchRenderer
        pRaster = Nothing
        pRStretchRenderer = Nothing
        prasterRen = Nothing
        pAlgColorRamp = Nothing
        Exit Sub
ErrHandler:
        MsgBox(Err.Description, vbOKCancel, "ApplyRasterStretchColorRampRender")
    End Sub

    ''' <summary>
    ''' Colours come only from LayerType, because the pFromColor and pToColor arguments are replaced
    ''' with new RgbColor objects before use. The renderer is built without a raster and installed
    ''' as the catalog's single renderer.
    ''' </summary>
    Public Shared Sub ApplyRasterCatalogStretchColorRampRender(ByVal pMxDoc As IMxDocument, ByVal pMap As IMap, ByVal pRLayer As IGdbRasterCatalogLayer, Optional ByVal pFromColor As IColor = Nothing, Optional ByVal pToColor As IColor = Nothing, Optional LayerType As String = "")
        Try
            Dim pRaster As IRaster
            Dim pRStretchRenderer As IRasterStretchColorRampRenderer
            Dim prasterRen As IRasterRenderer
            Dim pAlgColorRamp As IAlgorithmicColorRamp


            pRStretchRenderer = New RasterStretchColorRampRenderer
            prasterRen = pRStretchRenderer

            pFromColor = New RgbColor
            pToColor = New RgbColor

            ' A Nothing or empty LayerType falls back to Floodplain. Any other unknown value
            ' matches none of the type tests below.
            If LayerType Is Nothing OrElse LayerType = "" Then LayerType = "Floodplain"

            If UCase(LayerType) = UCase("Floodplain") Then
                pFromColor.RGB = RGB(160, 200, 255)
                pToColor.RGB = RGB(0, 0, 150)
            End If

            If UCase(LayerType) = UCase("Velocity") Then
                pFromColor.RGB = RGB(255, 200, 0)
                pToColor.RGB = RGB(255, 0, 0)
            End If

            If UCase(LayerType) = UCase("Ice") Then
                pFromColor.RGB = RGB(211, 229, 232)
                pToColor.RGB = RGB(46, 100, 140)
            End If

            If UCase(LayerType) = UCase("Stress") Then
                ' ColorTranslator.ToWin32 turns a named .NET colour into the Win32 integer layout
                ' that RgbColor.RGB expects, the same layout that RGB() produces.
                pFromColor.RGB = Drawing.ColorTranslator.ToWin32(Drawing.Color.LightPink)
                pToColor.RGB = Drawing.ColorTranslator.ToWin32(Drawing.Color.DarkMagenta)
            End If

            If UCase(LayerType) = UCase("Power") Then
                pFromColor.RGB = Drawing.ColorTranslator.ToWin32(Drawing.Color.LightYellow)
                pToColor.RGB = Drawing.ColorTranslator.ToWin32(Drawing.Color.Khaki)
            End If

            pAlgColorRamp = New AlgorithmicColorRamp
            pAlgColorRamp.Size = 255
            pAlgColorRamp.FromColor = pFromColor
            pAlgColorRamp.ToColor = pToColor
            Dim array As IArray
            Dim bTrue As Boolean = True
            pAlgColorRamp.CreateRamp(bTrue)

            pRStretchRenderer.BandIndex = 0
            pRStretchRenderer.ColorRamp = pAlgColorRamp
            prasterRen.Update()

            ' Renderers takes an IArray, so the single renderer is wrapped in a one-element array
            ' that replaces any previous renderers.
            array = New ESRI.ArcGIS.esriSystem.Array
            array.Add(prasterRen)

            pRLayer.Renderers = array
            pRaster = Nothing
            pRStretchRenderer = Nothing
            prasterRen = Nothing
            pAlgColorRamp = Nothing

        Catch ex As Exception
            ' Failures are shown and then swallowed. The calling Apply function still returns
            ' True.
            MsgBox("Failed to apply renderer to raster catalog" & vbLf & ex.Message, MsgBoxStyle.OkOnly, "Apply Renderer to Raster Catalog")
        End Try
    End Sub

    ''' <summary>
    ''' Gives polygon layers a hollow fill with a 2-point dark red outline, reusing the layer's
    ''' current renderer. Other geometry types only trigger the refresh.
    ''' </summary>
    Public Shared Sub ApplySymbology2TerrainTile(ByVal pFeatureLayer As IFeatureLayer, ByVal pMap As IMap, ByVal pMxDoc As IMxDocument)
        On Error GoTo ErrHandler
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pSimpleRenderer As ISimpleRenderer
        Dim pSimpleFillSym As ISimpleFillSymbol

        If pFeatureLayer Is Nothing Then Exit Sub

        pGeoFeatureLayer = pFeatureLayer
        Dim pColor As IColor
        Dim pLineSym As ILineSymbol
        Dim sLayerName As String
        Dim pLayer As ILayer

        sLayerName = pFeatureLayer.FeatureClass.AliasName

        If pFeatureLayer.FeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
            pColor = ApConfigWork.pApUtilsGen.GetRGBColor(128, 0, 0)

            pLineSym = New SimpleLineSymbol
            pLineSym.Color = pColor
            pLineSym.Width = 2

            If Not pGeoFeatureLayer Is Nothing Then
                pSimpleFillSym = New SimpleFillSymbol
                pSimpleFillSym.Outline = pLineSym
                pSimpleFillSym.Style = esriSimpleFillStyle.esriSFSHollow
                ' The layer's existing renderer must be a simple renderer. Any other renderer type
                ' raises an error here, which ends the sub silently.
                pSimpleRenderer = pGeoFeatureLayer.Renderer
                pSimpleRenderer.Symbol = pSimpleFillSym
            End If
        End If
        pMxDoc.CurrentContentsView.Refresh(pLayer)
        If Not (pMxDoc Is Nothing) Then
            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.Refresh()
        End If
        Exit Sub
' Every error ends the sub without a message. Symbols set before the error stay on the layer.
ErrHandler:
        Exit Sub
    End Sub

End Class
