' Applies map symbology to model result layers and provides geoprocessing and catalog-path
' helpers. The main routine walks the map's layers and picks a style for each valid feature layer
' by its feature class alias name: fixed line, fill or marker symbols, or a quantile class-breaks
' renderer. The class-breaks path runs through CreateClassBreakRenderer, then CreateColorRamp,
' then GetARGBColor, so colors arrive as .NET color names and end up as ArcObjects colors.
' DissolveFeaturesGP runs the toolbox Dissolve tool on a shapefile whose path comes from
' GetArcCatalogPath4Shapefile. The ApConfigWork.pApUtilsGen object is shared by these routines to
' build colors and fill symbols, make names unique and open datasets.
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.APWR.ApFramework


Partial Public Class MiscUtil

    ''' <summary>
    ''' Sets symbology for the just generated result layers
    ''' </summary>
    Public Shared Sub ApplySymbology2RASResultLayers(ByVal numDesiredClasses As Integer, ByVal sVelocityField As String, ByVal sIceField As String, ByVal iVelocityMarkerSize As Integer, ByVal iIceMarkerSize As Integer, ByVal pMap As IMap, ByVal pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument)
        ' The whole loop sits in one Try, so the first exception shows a message box and stops the
        ' pass; layers after the failing one keep their old symbology.
        Try
            Dim pFlyr As IFeatureLayer
            Dim pGeoFLyr As IGeoFeatureLayer
            Dim pCol As IColor
            Dim pLinesymb As ILineSymbol
            Dim pSimpRend As ISimpleRenderer
            Dim pSimpFillSymb As ISimpleFillSymbol
            Dim pColhatched As IColor
            Dim pLayer As ILayer
            Dim i As Integer
            Dim sName As String
            Dim in_FromColor As IColor
            Dim in_ToColor As IColor

            ' Layers are visited by index in table-of-contents order; group layers are not
            ' entered, because only top-level layers are returned by pMap.Layer.
            For i = 0 To pMap.LayerCount - 1

                pLayer = pMap.Layer(i)
                ' Broken layers whose data source is missing are skipped, since reading
                ' FeatureClass on them would fail.
                If pLayer.Valid Then
                    If TypeOf pLayer Is IFeatureLayer Then
                        pFlyr = pLayer
                        pGeoFLyr = pFlyr
                        Dim pTable As ITable = pFlyr.FeatureClass
                        ' The alias name, not the layer's display name, picks the style, so
                        ' renaming a layer in the map does not change how it is drawn.
                        sName = pFlyr.FeatureClass.AliasName

                        ' Alias names that match no Case keep their current renderer but are still
                        ' refreshed below.
                        Select Case sName
                            Case "XSCutlines"
                                pCol = ApConfigWork.pApUtilsGen.GetRGBColor(0, 255, 0)
                                pLinesymb = New SimpleLineSymbol
                                pLinesymb.Color = pCol
                                pLinesymb.Width = 2
                                If Not pGeoFLyr Is Nothing Then
                                    ' This cast assumes the layer currently has a simple renderer;
                                    ' any other renderer type raises an exception that ends the
                                    ' whole pass.
                                    pSimpRend = pGeoFLyr.Renderer
                                    pSimpRend.Symbol = pLinesymb
                                End If
                            Case "XSCutlines3D"
                                pCol = ApConfigWork.pApUtilsGen.GetRGBColor(0, 255, 0)
                                pLinesymb = New SimpleLineSymbol
                                pLinesymb.Color = pCol
                                pLinesymb.Width = 2
                                If Not pGeoFLyr Is Nothing Then
                                    pSimpRend = pGeoFLyr.Renderer
                                    pSimpRend.Symbol = pLinesymb
                                End If
                            Case "BoundingPolygons"
                                pCol = ApConfigWork.pApUtilsGen.GetRGBColor(255, 0, 255)
                                pColhatched = ApConfigWork.pApUtilsGen.GetRGBColor(255, 255, 190)
                                pLinesymb = New SimpleLineSymbol
                                pLinesymb.Color = pCol
                                pLinesymb.Width = 1
                                If Not pGeoFLyr Is Nothing Then
                                    ' The fill uses the pale hatched color with a one-pixel
                                    ' magenta outline, so the polygons show both outline and
                                    ' interior.
                                    pSimpFillSymb = ApConfigWork.pApUtilsGen.CreateSimpleFillSymbol(pColhatched, pLinesymb, esriSimpleFillStyle.esriSFSSolid)
                                    pSimpRend = pGeoFLyr.Renderer
                                    pSimpRend.Symbol = pSimpFillSymb
                                End If
                            Case "StorageAreas"
                                pCol = ApConfigWork.pApUtilsGen.GetRGBColor(151, 219, 242)
                                ' Outline and fill use the same light blue, so storage areas read
                                ' as solid shapes with no visible border.
                                pColhatched = ApConfigWork.pApUtilsGen.GetRGBColor(151, 219, 242)
                                pLinesymb = New SimpleLineSymbol
                                pLinesymb.Color = pCol
                                pLinesymb.Width = 1
                                If Not pGeoFLyr Is Nothing Then
                                    pSimpFillSymb = ApConfigWork.pApUtilsGen.CreateSimpleFillSymbol(pColhatched, pLinesymb, esriSimpleFillStyle.esriSFSSolid)
                                    pSimpRend = pGeoFLyr.Renderer
                                    pSimpRend.Symbol = pSimpFillSymb
                                End If
                            Case "River2D"
                                pCol = ApConfigWork.pApUtilsGen.GetRGBColor(0, 128, 255)
                                pLinesymb = New SimpleLineSymbol
                                pLinesymb.Color = pCol
                                pLinesymb.Width = 1
                                If Not pGeoFLyr Is Nothing Then
                                    pSimpRend = pGeoFLyr.Renderer
                                    pSimpRend.Symbol = pLinesymb
                                End If
                            Case "River3D"
                                pCol = ApConfigWork.pApUtilsGen.GetRGBColor(0, 128, 255)
                                pLinesymb = New SimpleLineSymbol
                                pLinesymb.Color = pCol
                                pLinesymb.Width = 1
                                If Not pGeoFLyr Is Nothing Then
                                    pSimpRend = pGeoFLyr.Renderer
                                    pSimpRend.Symbol = pLinesymb
                                End If
                            Case "BankPoints"
                                pCol = ApConfigWork.pApUtilsGen.GetRGBColor(255, 0, 0)
                                Dim pSimpMarkersymbol As ISimpleMarkerSymbol
                                pSimpMarkersymbol = New SimpleMarkerSymbol
                                pSimpMarkersymbol.Color = pCol
                                pSimpMarkersymbol.Size = 6

                                ' Unlike the line and fill cases, this branch does not test
                                ' pGeoFLyr for Nothing before reading its renderer.
                                pSimpRend = pGeoFLyr.Renderer
                                pSimpRend.Symbol = pSimpMarkersymbol

                            Case "WaterSurfaceExtents_Points"
                                pCol = ApConfigWork.pApUtilsGen.GetRGBColor(0, 0, 128)
                                pSimpRend = pGeoFLyr.Renderer
                                ' The marker comes from CreateTriangleMarkerSymbol, which returns
                                ' Nothing if building the symbol fails.
                                pSimpRend.Symbol = CreateTriangleMarkerSymbol(pCol)
                                Call tinUtil.ExpandLayer(pLayer, False)
                            Case "Velocities"
                                in_FromColor = ApConfigWork.pApUtilsGen.GetRGBColor(0, 255, 0)
                                in_ToColor = ApConfigWork.pApUtilsGen.GetRGBColor(255, 0, 0)
                                Dim sFromColor As String = System.Drawing.Color.Green.Name
                                Dim sToColor As String = System.Drawing.Color.Red.Name

                                ' The ramp runs from green to red by name; numDesiredClasses is
                                ' passed ByVal, so the class count that Classify hands back for
                                ' one layer does not affect the next layer.
                                CreateClassBreakRenderer(sVelocityField, pGeoFLyr, pTable, pFlyr.FeatureClass.ShapeType, numDesiredClasses, sFromColor, sToColor, esriSimpleMarkerStyle.esriSMSCircle, iVelocityMarkerSize)
                                Call tinUtil.ExpandLayer(pLayer, False)
                            Case "IceThickness"
                                in_FromColor = ApConfigWork.pApUtilsGen.GetRGBColor(225, 225, 225)
                                in_ToColor = ApConfigWork.pApUtilsGen.GetRGBColor(160, 170, 255)
                                Dim sFromColor As String = System.Drawing.Color.Gray.Name
                                Dim sToColor As String = System.Drawing.Color.Blue.Name

                                ' Ice thickness uses square markers with their own size, so ice
                                ' points stay distinct from the circle markers used for velocity.
                                CreateClassBreakRenderer(sIceField, pGeoFLyr, pTable, pFlyr.FeatureClass.ShapeType, numDesiredClasses, sFromColor, sToColor, esriSimpleMarkerStyle.esriSMSSquare, iIceMarkerSize)
                                Call tinUtil.ExpandLayer(pLayer, False)
                            Case "Stress"
                                Dim sFromColor As String = System.Drawing.Color.Magenta.Name
                                Dim sToColor As String = System.Drawing.Color.DarkMagenta.Name

                                ' The Stress and Power layers use fixed field names (the value
                                ' fields the import copies onto their points) and reuse the
                                ' velocity marker size.
                                CreateClassBreakRenderer("ShearStres", pGeoFLyr, pTable, pFlyr.FeatureClass.ShapeType, numDesiredClasses, sFromColor, sToColor, esriSimpleMarkerStyle.esriSMSCircle, iVelocityMarkerSize)
                                Call tinUtil.ExpandLayer(pLayer, False)
                            Case "Power"
                                Dim sFromColor As String = System.Drawing.Color.Cyan.Name
                                Dim sToColor As String = System.Drawing.Color.DarkCyan.Name

                                CreateClassBreakRenderer("StreamPwr", pGeoFLyr, pTable, pFlyr.FeatureClass.ShapeType, numDesiredClasses, sFromColor, sToColor, esriSimpleMarkerStyle.esriSMSCircle, iVelocityMarkerSize)
                                Call tinUtil.ExpandLayer(pLayer, False)
                        End Select
                    End If
                End If
                ' Each layer's contents entry is refreshed whether or not its style changed.
                pMxDoc.CurrentContentsView.Refresh(pLayer)
            Next
            ' A final contents update and view redraw shows all renderer changes together after
            ' the loop.
            If Not pMxDoc Is Nothing Then
                pMxDoc.UpdateContents()
                pMxDoc.ActiveView.Refresh()
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Creates a class breaks renderer.
    ''' </summary>
    ''' <param name="fieldName">A String representing the field name.</param>
    ''' <param name="pTable">A reference to an ITable interface.</param>
    ''' <returns>An IClassBreaksRenderer representing a new classbreaks renderer.</returns>

    Public Shared Function CreateClassBreakRenderer(ByVal fieldName As String, ByVal pGeoFeatureLayer As IGeoFeatureLayer, ByVal pTable As ITable, ByVal shapeType As esriGeometryType, ByVal iNumClasses As Integer, ByVal FromColor As String, ByVal ToColor As String, ByVal pStyle As esriSimpleMarkerStyle, ByVal iMarkerSize As Integer) As IClassBreaksRenderer
        ' On any failure the error is shown and the function falls through to return Nothing; the
        ' layer's renderer is assigned only at the end, so it is left unchanged.
        Try
            'Create a new classify and assign values from parameters
            Dim pClassify As IClassifyGEN = New QuantileClass 'Quantile

            'Create a histogram and pass in the table
            Dim tableHistogram As ITableHistogram = New ESRI.ArcGIS.CartoUI.TableHistogramClass
            ' The histogram reads every value of the field in the table; a missing or non-numeric
            ' field makes GetHistogram fail and lands in the Catch.
            tableHistogram.Field = fieldName
            tableHistogram.Table = pTable

            'Get the values and frequencies
            Dim hist As ESRI.ArcGIS.CartoUI.IHistogram = TryCast(tableHistogram, ESRI.ArcGIS.CartoUI.IHistogram)
            Dim vals As Object, Freq As Object
            ' vals and Freq come back as parallel arrays of distinct values and their counts,
            ' which is the input Classify expects.
            hist.GetHistogram(vals, Freq)

            'Let the classify interface do its magic
            'This will determine the number of classes and their values
            'Pass in the desired number of classes as a reference
            pClassify.Classify(vals, Freq, iNumClasses)
            'The reference number of classes are passed back ByRef
            If (iNumClasses < 2) Then Return Nothing

            'Cast the breaks to a double array
            Dim classBreaks As Double() = TryCast(pClassify.ClassBreaks, Double())

            'Create a new class breaks renderer and assign values
            'Most of this stuff is self explanatory
            Dim renderer As IClassBreaksRenderer = New ClassBreaksRenderer
            ' The field name given to the renderer must match the one given to the histogram, or
            ' features would be classed on different data from the breaks.
            renderer.Field = fieldName
            renderer.BreakCount = iNumClasses
            ' ClassBreaks holds iNumClasses + 1 values. For example, with 4 classes and breaks {0,
            ' 1.5, 2.8, 4.1, 7.0}, MinimumBreak is 0 and Break(0..3) become 1.5, 2.8, 4.1 and 7.0.
            renderer.MinimumBreak = classBreaks(0) 'The first element in the classBreaks is the minimum data

            'Create a color ramp and set the colors of the symbols in the breaks
            Dim colorRamp As IColorRamp = CreateColorRamp(iNumClasses, FromColor, ToColor)
            ' The ramp was built with exactly iNumClasses colors, so each pass of the loop below
            ' takes one color from it in order, from the start color to the end color.
            Dim colors As IEnumColors = colorRamp.Colors
            ' Reset puts the enumerator before the first color so that class 0 gets the from
            ' color.
            colors.Reset()
            ' Here i runs over the classes, not the break array; the break for class i is read at
            ' i + 1 because element 0 holds the minimum.
            For i As Integer = 0 To iNumClasses - 1
                'Class breaks start with the second element
                'The first element in the classBreaks is the minimum data
                renderer.Break(i) = classBreaks(i + 1)
                ' Only polygons and points get symbols; a line layer reaches the Throw on the
                ' first class, and the renderer is never assigned.
                If (shapeType = esriGeometryType.esriGeometryPolygon) Then

                    Dim pSimpFillSymbol As ISimpleFillSymbol = New SimpleFillSymbolClass
                    pSimpFillSymbol.Color = colors.Next

                    renderer.Symbol(i) = TryCast(pSimpFillSymbol, ISymbol)
                ElseIf (shapeType = esriGeometryType.esriGeometryPoint) Then
                    Dim pSimpMarkersymbol As ISimpleMarkerSymbol
                    pSimpMarkersymbol = New SimpleMarkerSymbol
                    pSimpMarkersymbol.Color = colors.Next
                    pSimpMarkersymbol.Size = iMarkerSize

                    pSimpMarkersymbol.Style = pStyle

                    renderer.Symbol(i) = pSimpMarkersymbol


                Else
                    ' This exception is caught by the function's own Catch, so callers see a
                    ' message box and a Nothing result, not an exception.
                    Throw New System.Exception("Only Polygon and Point shape types are supported.")
                End If
            Next
            ' The renderer is assigned only after every class has a break and a symbol.
            pGeoFeatureLayer.Renderer = renderer
            Return renderer
        Catch ex As Exception
            ' Errors are reported only through a message box; the caller must test the result for
            ' Nothing.
            MsgBox(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Creates a color ramp of desired number of classes.
    ''' </summary>
    ''' <param name="iNumClasses">An Integer representing the number of classes.</param>
    ''' <returns>An IColorRamp interface.</returns>

    Public Shared Function CreateColorRamp(ByVal iNumClasses As Integer, ByVal FromColor As String, ByVal ToColor As String) As IColorRamp
        ' On failure the error is shown and Nothing is returned, which then fails inside
        ' CreateClassBreakRenderer when it reads the colors.
        Try
            Dim fromRGBColor As IRgbColor = New RgbColor
            'The colors are given by name from the Color structure of the framework class library
            Dim colorRamp As IAlgorithmicColorRamp = New AlgorithmicColorRamp
            ' The CIELab algorithm spaces colors in a perceptual color space, so the steps between
            ' neighbouring classes look even.
            colorRamp.Algorithm = esriColorRampAlgorithm.esriCIELabAlgorithm 'CieLab

            ' The ramp size must equal the number of classes so that the renderer's loop gets one
            ' color per class.
            colorRamp.Size = iNumClasses
            'Assign the from color
            fromRGBColor.RGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(GetARGBColor(FromColor)))
            ' A single RgbColor object is set up for the from color and then reused for the to
            ' color.
            colorRamp.FromColor = fromRGBColor

            'Assign the to color
            fromRGBColor.RGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(GetARGBColor(ToColor)))
            ' GetARGBColor gives an ARGB integer; ToOle turns it into the OLE color value that the
            ' RGB property expects.
            colorRamp.ToColor = fromRGBColor
            Dim ok As Boolean = False
            ' CreateRamp reports success through its ByRef flag, not through an exception, so ok
            ' must be checked.
            colorRamp.CreateRamp(ok)
            ' A failed ramp becomes an exception so that the Catch reports it and returns Nothing.
            If Not ok Then Throw New System.Exception("Could not create a color ramp.")

            Return colorRamp
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Turns a color name or an HTML color string into an ARGB integer, for example "Red" through
    ''' the known-color table or "#FFFF00" through the HTML parser.
    ''' </summary>
    Public Shared Function GetARGBColor(ByVal color As String) As Integer
        Dim sysColor = System.Drawing.Color.FromName(color)

        ' FromName never fails; an unknown name yields a color whose IsKnownColor is False, which
        ' sends the text to the HTML parser.
        If sysColor.IsKnownColor Then
            Return sysColor.ToArgb()
        Else
            ' A string that neither lookup accepts raises an exception with the offending text,
            ' and CreateColorRamp catches and shows it.
            Try
                'Gives a chance to handle the color expressed in HTML format (#FFFF00)
                Return System.Drawing.ColorTranslator.FromHtml(color).ToArgb()
            Catch
                Throw New System.Exception("Could not covert '" & color & "' parameter to color. You may use HTML format or color name.")
            End Try
        End If
    End Function
    ''' <summary>
    ''' Builds a character marker symbol in the given color from a fixed font glyph; on any error
    ''' the function ends at errhandler and returns Nothing.
    ''' </summary>
    Public Shared Function CreateTriangleMarkerSymbol(ByVal aColor As IRgbColor) As ISymbol
        On Error GoTo errhandler
        Dim pMarker As ICharacterMarkerSymbol
        Dim pFontDisp As stdole.IFontDisp

        pMarker = New CharacterMarkerSymbolClass
        pFontDisp = New stdole.StdFont
        pFontDisp.Name = "ESRI Default Marker"
        pFontDisp.Size = 8

        With pMarker
            .Angle = 0
            ' The glyph is chosen by character index in the "ESRI Default Marker" font, so
            ' changing the index changes the marker shape.
            .CharacterIndex = 35
            .Color = aColor
            .Font = pFontDisp
            ' The symbol's size sets the drawn marker size in points, separately from the font
            ' size set above.
            .Size = 8
            .XOffset = 0
            .YOffset = 0
        End With

        Return pMarker
errhandler:
    End Function

    ''' <summary>
    ''' Opens a dataset from a catalog path through the geoprocessing utilities and returns Nothing
    ''' on any error, such as a path that does not exist.
    ''' </summary>
    Public Shared Function GetDatasetFromArcCatalogPath(ByVal sTableArcCatalogPath As String) As IDataset
        On Error GoTo errhandler
        Dim pGPUtilities As IGPUtilities
        Dim dataset As IDataset
        pGPUtilities = New GPUtilities
        dataset = pGPUtilities.OpenDatasetFromLocation(sTableArcCatalogPath)
        GetDatasetFromArcCatalogPath = dataset
        pGPUtilities = Nothing
        Return GetDatasetFromArcCatalogPath
' The error path drops the utilities object and returns Nothing, so callers must test the result.
errhandler:
        pGPUtilities = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the toolbox Dissolve tool on pFC, writing a uniquely named output into pWStemp, and
    ''' returns a new feature layer on that output; if the input is missing, validation fails or an
    ''' error occurs, it returns Nothing.
    ''' </summary>
    Public Shared Function DissolveFeaturesGP(ByVal pApp As IApplication, ByVal pFC As IFeatureClass, ByVal sdissolveName As String, ByVal pWStemp As IWorkspace, ByVal dissolveField As String, ByVal sMsg As String) As IFeatureLayer

        ' create the geoprocessing utilities
        Dim gp As IGPUtilities
        gp = New GPUtilities

        ' get the Dissolve tool
        Dim tool As IGPTool
        On Error GoTo errhandler
        Dim i As Integer = 0

        ' A missing input feature class is reported to the user, and the function returns before
        ' any tool work.
        If pFC Is Nothing Then
            MsgBox("Failed to get dissolve feature class", , "Dissolve Features")
            Exit Function
        End If
        ' The input path is built only for shapefile feature classes; other inputs give no path,
        ' so the tool's validation is expected to reject them.
        Dim sTableArcCatalogPath As String = GetArcCatalogPath4Shapefile(pFC)
        ' The output name is made unique in the temporary workspace so that an earlier dissolve
        ' result is not overwritten.
        sdissolveName = ApConfigWork.pApUtilsGen.GetUniqueFeatureClassName(pWStemp, sdissolveName)
        sMsg = ""
        Dim uid As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UID
        uid.Value = "esriGeoprocessingUI.ArcToolboxExtension"
        i = 1
        ' The Dissolve tool is reached through the ArcToolbox extension found by its ProgID; the
        ' extension must be loaded in the application.
        Dim pGPArcToolboxExt As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension = pApp.FindExtensionByCLSID(uid)
        i = 2
        Dim pArcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox = pGPArcToolboxExt.ArcToolbox
        i = 3
        ' The tool is looked up by its toolbox name, Dissolve_management.
        tool = pArcToolbox.GetToolbyNameString("Dissolve_management")

        ' create the Parameters
        i = 4
        Dim parameters As IArray
        ' The parameters are filled by position: 0 is the input features, 1 the output feature
        ' class and 2 the dissolve field, in the order that ParameterInfo lists them for this
        ' tool.
        parameters = tool.ParameterInfo
        Dim pGPParam As IGPParameter
        Dim pParamEdit As IGPParameterEdit
        'Feature Class
        pGPParam = parameters.Element(0)
        pParamEdit = pGPParam
        pParamEdit.Value = pGPParam.DataType.CreateValue(sTableArcCatalogPath)

        'Output dissolved Feature Class
        pGPParam = parameters.Element(1)
        pParamEdit = pGPParam
        ' The output path joins the temporary workspace folder with the unique name, the same name
        ' that is used later to reopen the result.
        pParamEdit.Value = pGPParam.DataType.CreateValue(FixDirectoryName(pWStemp.PathName) & sdissolveName)

        'Select dissolve field
        pGPParam = parameters.Element(2)
        pParamEdit = pGPParam
        ' Features are grouped on the given dissolve field, so the input must have it.
        pParamEdit.Value = pGPParam.DataType.CreateValue(dissolveField)


        ' validate the parameters
        i = 5
        ' Validation runs before execution, so bad inputs are caught without running the tool.
        Dim gpmessage As IGPMessages = tool.Validate(parameters, True, Nothing)
        Dim gpMsg As IGPMessage

        ' Only the first message is checked; a non-zero error code ends the function with no
        ' layer.
        gpMsg = gpmessage.GetMessage(0)
        If (Not gpMsg Is Nothing) Then
            If gpMsg.ErrorCode <> 0 Then
                sMsg = "GP could not dissolve the Polygon: " & gpMsg.Description & "."
                Exit Function
            End If
        End If

        'perform the dissolve
        i = 6
        ' The same message collection is passed to Execute, so the message read next reflects the
        ' run.
        tool.Execute(parameters, Nothing, Nothing, gpmessage)
        i = 7
        ' An execution error only sets the message text; the code still goes on to open the output
        ' by name.
        gpMsg = gpmessage.GetMessage(0)
        If (Not gpMsg Is Nothing) Then
            If gpMsg.ErrorCode <> 0 Then
                sMsg = "GP could not dissolve the Polygon: " & gpMsg.Description & "."
            End If
        End If

        i = 8
        ' The result is reopened by name from the temporary workspace as a feature class dataset.
        Dim pGeoDataset As IGeoDataset = ApConfigWork.pApUtilsGen.GetDatasetByName(0, "", "", sdissolveName, esriDatasetType.esriDTFeatureClass, pWStemp)

        ' A new feature layer is wrapped around the dissolved feature class; the layer is not
        ' added to any map here.
        DissolveFeaturesGP = New FeatureLayer
        DissolveFeaturesGP.FeatureClass = pGeoDataset
        gp = Nothing
        Exit Function
' Any error jumps here and returns Nothing, because the function result was never assigned.
errhandler:
    End Function
    ''' <summary>
    ''' Resolves a feature class to a qualified catalog path by turning it into a geoprocessing
    ''' value; on any error it returns an empty string.
    ''' </summary>
    Public Shared Function GetArcCatalogPath(ByVal pFC As IFeatureClass) As String
        On Error GoTo errhandler
        ' retrieve the file name for this feature class
        Dim pGPUtility As IGPUtilities
        Dim pGPValue As IGPValue
        Dim UnqualifiedCatalogPath As String
        Dim QualifiedCatalogPath As String

        ' A Nothing input returns Nothing, not an empty string.
        If (pFC Is Nothing) Then Return Nothing
        pGPUtility = New GPUtilities
        ' Get a the feature class path
        pGPValue = pGPUtility.MakeGPValueFromObject(pFC)
        ' If the utilities cannot make a value from the feature class, no path is computed and the
        ' returned string is Nothing.
        If Not pGPValue Is Nothing Then
            UnqualifiedCatalogPath = pGPUtility.GetUnQualifiedCatalogPath(pGPValue)
            QualifiedCatalogPath = pGPUtility.QualifyOutputCatalogPath(UnqualifiedCatalogPath)
        End If
        pGPUtility = Nothing
        pGPValue = Nothing
        Return QualifiedCatalogPath
        Exit Function
' The error path returns an empty string, which lets callers tell a failure apart from a Nothing
' input.
errhandler:
        GetArcCatalogPath = ""
    End Function

    ''' <summary>
    ''' Returns the catalog path of a layer's data source, or an empty string if any step fails.
    ''' </summary>
    Public Shared Function GetCatalogPath(ByVal pLayer As ILayer) As String
        Try
            Dim pGPUtilities As IGPUtilities
            pGPUtilities = New GPUtilities

            Dim pName As IName
            Dim pDataset As IDataset
            ' For TIN layers the dataset's name comes from the layer's Tin, while other layers are
            ' cast straight to IDataset, so a layer that does not implement it fails into the
            ' Catch.
            If TypeOf pLayer Is ITinLayer Then
                Dim tin As ITin
                Dim pTinLayer As ITinLayer
                pTinLayer = pLayer
                tin = pTinLayer.Dataset
                pDataset = tin
                pName = pDataset.FullName
            Else
                pDataset = pLayer
                pName = pDataset.FullName
            End If

            Dim pDataElement As IDataElement
            ' The name object is turned into a data element, whose CatalogPath is the full path to
            ' the source.
            pDataElement = pGPUtilities.MakeDataElementFromNameObject(pName)


            GetCatalogPath = pDataElement.CatalogPath
            pGPUtilities = Nothing
            pDataElement = Nothing
        Catch ex As Exception
            GetCatalogPath = ""
        End Try
    End Function
    ''' <summary>
    ''' Builds a .shp file path for a shapefile feature class from its workspace folder and alias
    ''' name; any other category of feature class gets no path.
    ''' </summary>
    Public Shared Function GetArcCatalogPath4Shapefile(ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass) As String
        On Error GoTo errhandler
        ' retrieve the file name for this feature class
        Dim QualifiedCatalogPath As String
        Dim pDataset As IDataset

        If (pFC Is Nothing) Then Return Nothing

        pDataset = pFC
        ' Only the category text "Shapefile Feature Class" is accepted; for every other category
        ' the uninitialized string, Nothing, is returned.
        If pDataset.Category = "Shapefile Feature Class" Then

            QualifiedCatalogPath = pDataset.Workspace.PathName
            ' The file name is taken from the alias name, so the path is only right when the alias
            ' matches the file name on disk.
            QualifiedCatalogPath = FixDirectoryName(QualifiedCatalogPath) & pFC.AliasName & ".shp"
        End If

        Return QualifiedCatalogPath
        Exit Function
' An error while reading the dataset returns an empty string.
errhandler:
        Return ""
    End Function
    ''' <summary>
    ''' Removes every space from a string; on error it returns the input unchanged.
    ''' </summary>
    Public Shared Function PackString(ByVal str As String) As String
        On Error GoTo errhandler
        Dim buff As String
        Dim a() As String
        Dim i As Integer

        ' Splitting on single spaces gives pieces that never contain a space, so joining them all
        ' drops the spaces. For example, "a b  c" splits into "a", "b", "" and "c", which join to
        ' "abc".
        a = Split(str, " ")
        For i = LBound(a) To UBound(a)
            ' Empty pieces from repeated spaces add nothing when concatenated, so runs of spaces
            ' disappear completely.
            If a(i) <> " " Then buff = buff & a(i)
        Next i
        PackString = buff
        Exit Function

' Any error returns the original string as it was given.
errhandler:
        PackString = str
    End Function


End Class
