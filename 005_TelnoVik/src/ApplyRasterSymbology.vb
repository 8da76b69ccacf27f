' ArcMap toolbar command that colours raster layers in the focus map. OnClick shows the
' frmRenderRaster dialog and, unless the user cancels, takes one of two paths. It either builds a
' new classification renderer (ClassifyRaster with CreateRasterRenderer), or copies the renderer
' of a named source layer onto the listed layers (ApplyExistingSymbology). Each target layer gets
' its own renderer through ObjectCopy, and AssignRenderer2Raster or AssignRenderer2Raster1 binds
' it and redraws the view. The application, document, map, helper and class count are kept in
' fields. OnCreate must therefore run before OnClick, and OnClick sets the map and helper before
' either worker function reads them.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApFramework.ApEnum
Imports ESRI.APWR.ApFramework.ApDataStruct

Imports System
<ComClass(ApplyRasterSymbology.ClassId, ApplyRasterSymbology.InterfaceId, ApplyRasterSymbology.EventsId), ProgId("TelnoVik.ApplyRasterSymbology")> _
Public NotInheritable Class ApplyRasterSymbology
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId is the class ID of the ComClass attribute, the COM class
    ''' that ArcMap loads.
    ''' </summary>
    Public Const ClassId As String = "146ac30a-0261-450d-9f4b-05a29baf9b03"
    ''' <summary>
    ''' GUIDs of the COM interface and events interface that the ComClass attribute generates;
    ''' changing any of the three makes COM treat the class as a different component.
    ''' </summary>
    Public Const InterfaceId As String = "8c6edeff-eccd-4453-8344-736c5343a6c4"
    Public Const EventsId As String = "7fae66bb-96d8-4261-adf3-4d52ebb98bd6"
#End Region

    ''' <summary>
    ''' Configuration object whose initConfig runs in OnCreate and on every click; its g_iRunDebug
    ''' decides whether the worker functions change the mouse cursor.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pUtils As ApUtilsGen
    Private m_sTitle As String = "Symbolize Rasters"
    ''' <summary>
    ''' Copied from the dialog at the start of each worker function; only ClassifyRaster passes it
    ''' on, to CreateRasterRenderer.
    ''' </summary>
    Private m_iNumClass As Integer
    Dim m_application As IApplication

#Region "Component Category Registration"

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so a GUID g gives
        ' HKEY_CLASSES_ROOT\CLSID\{g}, the COM key of the class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' The category groups this command with the other GeoRasNet commands in ArcMap's customize
    ''' list; the caption is the text shown on the button.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Symbolize Rasters"
            m_category = "GeoRasNet"
            m_message = "SymbolizeRasters"
            m_toolTip = "SymbolizeRasters"
            m_name = "SymbolizeRasters"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the application only when the hook is an ArcMap application, and OnClick relies on
    ''' m_pApp set here; errors are swallowed so they do not propagate to ArcMap.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'Get the IApplication object from the hook
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                If m_pApp IsNot Nothing Then
                    m_pMXDoc = m_pApp.Document
                    GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
                End If
            End If

        Catch ex As Exception
            'Typically this exception indicates inability to create the command
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim pform As frmRenderRaster = Nothing
        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            pform = New frmRenderRaster()
            pform.AppMap = m_pMap
            m_pUtils = New ApUtilsGen()

            ' ShowDialog blocks until the dialog closes; every form property read after it carries
            ' the user's choices.
            pform.ShowDialog()

            ' Leaving here still runs Finally, which disposes the form.
            If pform.UserCancelled Then Exit Sub

            ' The If operator evaluates only the chosen branch, so exactly one worker runs; each
            ' returns True only after finishing its render loop and False on every other path.
            Dim bSuccessful As Boolean = If(pform.NewRasterClassification, ClassifyRaster(pform), ApplyExistingSymbology(pform))
            If pform.UserCancelled Then Exit Sub
            If bSuccessful Then
            Else
                MsgBox("Failed to Symbolized rasters!", MsgBoxStyle.OkOnly, m_sTitle)
            End If

            ' Clearing pform after disposing keeps Finally from disposing it a second time.
            pform.Dispose()
            pform = Nothing
        Catch ex As Exception
            MsgBox("Failed to Symbolized rasters!", vbOKOnly, m_sTitle)
        Finally
            If pform IsNot Nothing Then pform.Dispose()
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Enabled = True
        End Get
    End Property

    ''' <summary>
    ''' Builds one classification renderer from the dialog settings and applies a private copy to
    ''' every raster layer in the focus map, not only the grids listed in the dialog. Returns False
    ''' when the dialog gives no grid collection, no renderer can be obtained, or an exception
    ''' occurs.
    ''' </summary>
    Private Function ClassifyRaster(ByRef pform As frmRenderRaster) As Boolean
        Dim pCursor As IMouseCursor
        Dim pStepPro As IStepProgressor
        Try
            ' The cursor changes only with debugging off; otherwise pCursor stays Nothing and
            ' Finally skips restoring it.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                pCursor = New MouseCursorClass
                pCursor.SetCursor(2)
            End If

            Dim pRasterLayer As IRasterLayer
            Dim pGrid As ILayer
            Dim i As Integer
            Dim pGeoDataset As IGeoDataset
            Dim pRasBandColl As IRasterBandCollection
            Dim pRasBand As IRasterBand
            Dim pRasStat As IRasterStatistics
            Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
            Dim pRasterClassifyRen As IRasterClassifyColorRampRenderer
            Dim pRasterRen As IRasterRenderer
            Dim maxVal As Double
            Dim MaxValue As Double
            Dim minVal As Double
            Dim MinValue As Double
            Dim bSeeded As Boolean = False

            Dim pStatusBar As IStatusBar = m_pApp.StatusBar
            pStepPro = pStatusBar.ProgressBar

            pStepPro.Message = "Getting the grid collection..."

            Dim colRasterFiles As Collections.Hashtable
            Dim sRaster As String

            m_iNumClass = pform.NumOfClasses

            colRasterFiles = pform.GridCollection

            If Not colRasterFiles Is Nothing Then
                pStepPro.Message = "Adding grids to map..."
                ' GridCollection is read with Item(i), so its keys must be the integers 0 to
                ' Count-1; the layer returned for each entry is not kept.
                For i = 0 To colRasterFiles.Count - 1
                    sRaster = colRasterFiles.Item(i)
                    pRasterLayer = m_pUtils.GetpRasterLayer(m_pMap, sRaster, False)
                Next

                ' Only band 0 statistics are used. The range is seeded from the first raster layer and widened by
                ' later raster layers. Example: ranges 10..50 and 5..40 give MinValue 5 and
                ' MaxValue 50.
                MinValue = 0
                MaxValue = 0
                pStepPro.Message = "Finding absolute minimum and maximum elevations on grids..."
                ' Scans every raster layer in the map, so layers present before this command also
                ' widen the range.
                For i = 0 To m_pMap.LayerCount - 1
                    pGrid = m_pMap.Layer(i)
                    If TypeOf pGrid Is IRasterLayer Then
                        pRasterLayer = pGrid
                        pRaster = pRasterLayer.Raster
                        pGeoDataset = pRaster
                        pRasBandColl = pGeoDataset
                        pRasBand = pRasBandColl.Item(0)
                        pRasStat = pRasBand.Statistics
                        If Not bSeeded Then
                            MaxValue = pRasStat.Maximum
                            MinValue = pRasStat.Minimum
                            bSeeded = True
                        Else
                            maxVal = pRasStat.Maximum
                            If (maxVal > MaxValue) Then
                                MaxValue = maxVal
                            End If
                            minVal = pRasStat.Minimum
                            If (minVal < MinValue) Then
                                MinValue = minVal
                            End If
                        End If
                    End If
                Next

                pStepPro.Message = "Rendering grids..."

                ' With NewRasterClassification False the named source layer's renderer is reused
                ' as is; an empty name ends with False.
                If pform.NewRasterClassification = False Then
                    'Get the source raster layer 
                    Dim SourceRasterLayer As String = pform.SourceRasterLayer
                    If SourceRasterLayer.Length > 0 Then
                        pRasterLayer = GetSelectedRasterLayer(SourceRasterLayer, m_pMap)
                        If Not pRasterLayer Is Nothing Then pRasterRen = pRasterLayer.Renderer
                    Else
                        ClassifyRaster = False
                        ' Jumps to the label just before Catch, so the Try ends normally, Finally
                        ' restores the cursor and hides the progressor, and the result stays at
                        ' its default False.
                        GoTo txtExit
                    End If
                Else
                    ' With the ranges from the example above and 5 classes, this call is
                    ' CreateRasterRenderer(5, 5, 50).
                    pRasterClassifyRen = CreateRasterRenderer(m_iNumClass, MinValue, MaxValue)
                End If

                ' A Nothing renderer means CreateRasterRenderer failed after showing its own
                ' message, or the source layer was not found; no layer is changed then.
                If pform.NewRasterClassification = True Then
                    If pRasterClassifyRen Is Nothing Then
                        ClassifyRaster = False
                        GoTo txtExit
                    End If
                Else
                    If pRasterRen Is Nothing Then
                        ClassifyRaster = False
                        GoTo txtExit
                    End If
                End If

                For i = 0 To m_pMap.LayerCount - 1
                    pGrid = m_pMap.Layer(i)
                    If TypeOf pGrid Is IRasterLayer Then
                        pRasterLayer = pGrid
                        Try
                            If pform.NewRasterClassification = True Then
                                ' ObjectCopy gives each layer its own renderer, because
                                ' AssignRenderer2Raster binds the renderer to that layer's raster
                                ' and one shared instance would stay bound to the last layer.
                                AssignRenderer2Raster(CType(New ObjectCopy().Copy(pRasterClassifyRen), IRasterClassifyColorRampRenderer), pRasterLayer)
                            Else
                                AssignRenderer2Raster1(pRasterRen, pRasterLayer)
                            End If
                            If Not pRasterLayer Is Nothing Then
                            End If
                        Catch ex As Exception

                        End Try

                    End If
                Next
                ' Set after the loop whatever happened to single layers, since their errors are
                ' caught inside it.
                ClassifyRaster = True
            End If

            Exit Function
txtExit:
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            If pCursor IsNot Nothing Then pCursor.SetCursor(0)
            pCursor = Nothing
            pStepPro.Hide()
            pStepPro = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Copies the renderer of the dialog's source layer onto each layer named in GridCollection,
    ''' matching names without regard to case. Returns False when the collection is Nothing, a new
    ''' classification was requested, the source name is empty or matches no raster layer, or an
    ''' exception occurs.
    ''' </summary>
    Private Function ApplyExistingSymbology(ByRef pform As frmRenderRaster) As Boolean
        Dim pRasterLayer As IRasterLayer
        Dim pGrid As ILayer
        Dim i As Integer
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
        Dim colRasterFiles As Collections.Hashtable
        Dim sRaster As String
        Dim pCursor As IMouseCursor
        Dim pStatusBar As IStatusBar
        Dim pStepPro As IStepProgressor
        Dim pRLayer As IRasterLayer
        Dim SourceRasterLayer As String = Nothing
        Dim pRasterRen As IRasterRenderer
        Try
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                pCursor = New MouseCursorClass
                pCursor.SetCursor(2)
            End If

            pStatusBar = m_pApp.StatusBar
            pStepPro = pStatusBar.ProgressBar

            pStepPro.Message = "Getting the grid collection..."
            m_iNumClass = pform.NumOfClasses

            colRasterFiles = pform.GridCollection()

            If Not colRasterFiles Is Nothing Then

                pStepPro.Message = "Rendering grids..."

                'Get the source raster layer 
                If pform.NewRasterClassification = False Then
                    SourceRasterLayer = pform.SourceRasterLayer
                    If SourceRasterLayer.Length > 0 Then
                        pRLayer = GetSelectedRasterLayer(SourceRasterLayer, m_pMap)
                        If Not pRLayer Is Nothing Then
                            pRasterRen = pRLayer.Renderer
                        Else
                            ' Leaving the Try by GoTo still runs Finally; control lands on the
                            ' labels after End Try with the result still False.
                            GoTo txtExit
                        End If
                    End If
                End If

                pStepPro.Message = "Processing grids ..."
                ' Also catches the new-classification and empty-name cases, where pRasterRen was
                ' never set.
                If pRasterRen Is Nothing Then GoTo txtExit
                For i = 0 To colRasterFiles.Count - 1
                    sRaster = colRasterFiles.Item(i)
                    ' Entries are layer names already in the map, keyed 0 to Count-1; names with
                    ' no matching raster layer are skipped without a message.
                    pRasterLayer = GetSelectedRasterLayer(sRaster, m_pMap)
                    If Not pRasterLayer Is Nothing Then
                        ' Re-read and copied on each pass so every target gets its own instance
                        ' bound to its own raster.
                        pRasterRen = pRLayer.Renderer
                        AssignRenderer2Raster1(CType(New ObjectCopy().Copy(pRasterRen), IRasterRenderer), pRasterLayer)

                        tinUtil.ExpandLayer(pRasterLayer, True)
                    End If
                Next
                ApplyExistingSymbology = True
            End If

            GoTo endExit
        Catch ex As Exception
            MsgBox("Failed to apply symbology!" & vbLf & ex.ToString(), vbOKOnly, "Symbolize Raster")
        Finally
            pCursor = Nothing
            pStepPro.Hide()
            pStepPro = Nothing
            pRasterLayer = Nothing
            pGrid = Nothing
            pRaster = Nothing
            colRasterFiles = Nothing
            sRaster = Nothing
            pCursor = Nothing
            pStatusBar = Nothing
            pStepPro = Nothing
            pRLayer = Nothing
            SourceRasterLayer = Nothing
            pRasterRen = Nothing
        End Try
' Both labels mark the function's end; reaching them returns False unless the loop completed.
txtExit:
endExit:
    End Function

    ''' <summary>
    ''' Returns the first raster layer whose name equals sRasterLayer after UCase on both sides, so
    ''' "dem_1" finds "DEM_1"; with duplicate names the lowest index wins. IMap.Layer returns only
    ''' top-level layers, so layers inside group layers are not found. Returns Nothing when nothing
    ''' matches or reading the map throws.
    ''' </summary>
    Private Function GetSelectedRasterLayer(ByVal sRasterLayer As String, ByRef pMap As IMap) As IRasterLayer
        Try
            Dim i As Integer
            Dim pGrid As ILayer
            For i = 0 To pMap.LayerCount - 1
                pGrid = pMap.Layer(i)
                If TypeOf pGrid Is IRasterLayer Then
                    If UCase(pGrid.Name) = UCase(sRasterLayer) Then
                        GetSelectedRasterLayer = pGrid
                        Exit Function
                    End If
                End If
            Next
        Catch ex As Exception
            GetSelectedRasterLayer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a renderer with NumOfClass classes, each given a fill symbol coloured from a random
    ''' colour ramp of the same size. It has no raster yet; AssignRenderer2Raster binds it and calls
    ''' Update. Any error shows a message and returns Nothing, which ClassifyRaster treats as
    ''' failure.
    ''' </summary>
    Private Function CreateRasterRenderer(ByVal NumOfClass As Integer, ByVal MinVal As Double, ByVal MaxVal As Double) As IRasterClassifyColorRampRenderer
        Try

            Dim pRGB1 As IColor
            pRGB1 = m_pUtils.GetRGBColor(255, 0, 0) 'red

            Dim pRGB2 As IColor

            pRGB2 = m_pUtils.GetRGBColor(0, 125, 125) 'light green

            'Create the renderer
            Dim pRasterClassifyRen As IRasterClassifyColorRampRenderer
            pRasterClassifyRen = New RasterClassifyColorRampRenderer
            pRasterClassifyRen.ClassCount = NumOfClass
            Dim pRandColorRamp As IRandomColorRamp = New RandomColorRamp
            pRandColorRamp.Size = NumOfClass

            ' CreateRamp must run before Color(i) is read.
            pRandColorRamp.CreateRamp(True)

            Dim pSimpleFillSymbol As IFillSymbol
            Dim i As Integer


            ' The bound comes from ClassCount, so class i gets ramp colour i; 5 classes use
            ' indexes 0 to 4 on both.
            For i = 0 To pRasterClassifyRen.ClassCount - 1


                pSimpleFillSymbol = New SimpleFillSymbol
                pSimpleFillSymbol.Color = pRandColorRamp.Color(i)

                pRasterClassifyRen.Symbol(i) = pSimpleFillSymbol

                pSimpleFillSymbol = Nothing
            Next
            CreateRasterRenderer = pRasterClassifyRen

            pRandColorRamp = Nothing
            pSimpleFillSymbol = Nothing
            pRasterClassifyRen = Nothing

            Exit Function
        Catch ex As Exception
            MsgBox("Failed to create raster renderer" & ex.ToString(), vbOKOnly, m_sTitle)
            CreateRasterRenderer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Binds the renderer to the layer's raster before Update, so the update works on this layer's
    ''' data, then installs it and redraws the view and table of contents. Errors show a message and
    ''' are not rethrown, so the caller's loop continues.
    ''' </summary>
    Private Sub AssignRenderer2Raster(ByVal pClassRen As IRasterClassifyColorRampRenderer, _
                                          ByVal pRLayer As IRasterLayer)
        Try
            Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster = pRLayer.Raster

            Dim pRasrize As IRasterRenderer
            pRasrize = pClassRen
            pRasrize.Raster = pRaster
            pRasrize.Update()


            pRLayer.Renderer = pClassRen
            m_pMXDoc.ActiveView.Refresh()
            m_pMXDoc.UpdateContents()

            Exit Sub
        Catch ex As Exception
            MsgBox("Failed to assign raster renderer" & ex.ToString(), vbOKOnly, m_sTitle)
        End Try

    End Sub

    ''' <summary>
    ''' Same bind, update, install and redraw sequence for any raster renderer, here one copied from
    ''' an existing layer.
    ''' </summary>
    Private Sub AssignRenderer2Raster1(ByVal pRasRen As IRasterRenderer, ByVal pRLayer As IRasterLayer)
        Try
            Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster = pRLayer.Raster
            pRasRen.Raster = pRaster
            pRasRen.Update()

            pRLayer.Renderer = pRasRen

            m_pMXDoc.ActiveView.Refresh()
            m_pMXDoc.UpdateContents()
            Exit Sub
        Catch ex As Exception
            MsgBox("Failed to assign raster renderer" & ex.ToString(), vbOKOnly, m_sTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an algorithmic-ramp renderer for a single layer: the raster and ClassCount are set
    ''' before the first Update, then each class gets a colour and label, and Update runs again
    ''' before installing it.
    ''' </summary>
    Private Function UsingRasterClassifyRendered(ByVal NumOfClass As Integer, ByRef pRLayer As IRasterLayer) As Boolean
        Try
            Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster = pRLayer.Raster

            Dim pRasterClassifyRen As IRasterClassifyColorRampRenderer = New RasterClassifyColorRampRenderer
            Dim pRasrize As IRasterRenderer = pRasterClassifyRen
            pRasrize.Raster = pRaster
            pRasterClassifyRen.ClassCount = NumOfClass
            pRasrize.Update()

            Dim pAlgmicColorRamp As IAlgorithmicColorRamp = New AlgorithmicColorRamp
            pAlgmicColorRamp.Size = NumOfClass
            pAlgmicColorRamp.CreateRamp(True)

            Dim pSimFillSymbol As IFillSymbol
            pSimFillSymbol = New SimpleFillSymbol

            Dim i As Integer
            For i = 0 To pRasterClassifyRen.ClassCount - 1
                pSimFillSymbol.Color = pAlgmicColorRamp.Color(i)
                pRasterClassifyRen.Symbol(i) = pSimFillSymbol
                ' Labels run from Class0 upward, so 3 classes give Class0, Class1 and Class2.
                pRasterClassifyRen.Label(i) = "Class" & i
            Next

            pRasrize.Update()

            pRLayer.Renderer = pRasterClassifyRen

            m_pMXDoc.ActiveView.Refresh()
            m_pMXDoc.UpdateContents()

            pRLayer = Nothing
            pRaster = Nothing
            pRasterClassifyRen = Nothing
            pRasrize = Nothing
            pAlgmicColorRamp = Nothing
            pSimFillSymbol = Nothing
            Exit Function
        Catch ex As Exception
            MsgBox("Failed to classify raster " & ex.ToString())
        End Try
    End Function

End Class
