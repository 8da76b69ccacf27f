' Adds an ArcMap command that exports chosen map layers to KML and packages each result as a KMZ
' archive. OnClick opens a modal layer dialog on the focus map. When the dialog raises
' SelectedLayers, the handler stores the chosen names and output folder and runs Layer2KMZ.
' Layer2KMZ looks each name up among the map's layers and sends point, polyline and polygon
' feature classes to dedicated writers; these project every vertex to WGS 1984 and print KML
' through file number 1. Each finished KML is zipped and renamed to .kmz, and its path is added to
' the dialog's list box. The writers share the dialog's progress bar and list box, so conversion
' must run while the form opened by OnClick still exists.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections
Imports System.Runtime.InteropServices.ComTypes

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing


<ComClass(PublishLayers.ClassId, PublishLayers.InterfaceId, PublishLayers.EventsId), _
 ProgId("TelnoVik.PublishLayers")> _
Partial Public NotInheritable Class PublishLayers
    Inherits BaseCommand


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "5750b33d-ce64-4e87-a034-bf3974571d61"
    Public Const InterfaceId As String = "332c62f1-c70c-4714-9515-c314bc02620a"
    Public Const EventsId As String = "0286a17a-683d-49dc-9af3-6123763b6fea"
#End Region

#Region "Private Declarations"
    ''' <summary>
    ''' Application handed to OnCreate. It stays Nothing when the host is not an IMxApplication, and
    ''' OnClick reads the document through it.
    ''' </summary>
    Private m_pApp As IApplication
    ''' <summary>
    ''' Document re-read from m_pApp on each click. Layer2KMZ, ExportActiveView and RemoveMap reach
    ''' the focus map, active view and page layout through it.
    ''' </summary>
    Private m_pMXDoc As IMxDocument
    ''' <summary>
    ''' Focus map captured at click time and handed to the dialog.
    ''' </summary>
    Private m_pMap As IMap
    ''' <summary>
    ''' Alpha prefix used for per-class colors in Polygon2KML_Categories. In KML's aabbggrr order,
    ''' FF means fully opaque.
    ''' </summary>
    Private ccTransparency As String = "FF"
    Private ccLineColor As String = "0000FF"
    Private ccFillColor As String = "000000"
    ''' <summary>
    ''' Output folder read from the dialog. Every KML and KMZ goes here, and Layer2KMZ substitutes
    ''' C:\Temp when it is blank.
    ''' </summary>
    Private m_sFileLocation As String
    ''' <summary>
    ''' Set by the SelectedLayers event. Only the values, which hold layer names, are read; the keys
    ''' are never looked at.
    ''' </summary>
    Private m_pLayerHashtable As Hashtable
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on m_pForm_SelectedLayers is wired. A new instance
    ''' is created and disposed on every click.
    ''' </summary>
    Private WithEvents m_pForm As frmLayers
    Private m_bDlgOK As Boolean
    Private ccImageFormat As String = ".bmp"
    Private ccResolution As Integer = 96
    ''' <summary>
    ''' Range text written into the raster overlay's LookAt element by CreateRasterKML.
    ''' </summary>
    Private ccRange As String = "100000"
    Private m_sTitle As String = ("Publish Layer to KML Client")
    ''' <summary>
    ''' Cache for GetAssciatedProgram. Once it holds a path, FindExecutable is not called again for
    ''' the life of this command object.
    ''' </summary>
    Private m_sGoogleEarthPath As String

#End Region

#Region "Windows API Function Declarations"
    ''' <summary>
    ''' ANSI shell call that writes the executable associated with lpFile into a buffer the caller
    ''' must preallocate, which is why the caller passes a 512-space string.
    ''' </summary>
    Private Declare Function FindExecutable Lib "shell32.dll" Alias _
                            "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, _
                            ByVal lpResult As String) As Long

#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and places the class in ArcMap's command
    ''' category so ArcMap can list it as a command.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Undoes RegisterFunction when the assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in the format string emit literal braces, giving a key of the form
        ' HKEY_CLASSES_ROOT\CLSID\{guid} for the class's GUID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Builds the same CLSID key as the registration path so the category entry it removes matches
    ''' the one added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Sets the caption, category, message, tooltip and name that BaseCommand reports to ArcMap.
    ''' Any exception is shown in a warning box instead of being thrown, so construction still
    ''' completes.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Dim pResource As frmResource

        Try
            ' The caption, message and tooltip all carry the same text; m_name is the command's
            ' identifier and must stay unique.
            m_caption = "Publish Layers to KML Client"  'localizable text
            m_category = "GeoRasNet"   'localizable text
            m_message = "Publish Layers to KML Client"  'localizable text
            m_toolTip = "Publish Layers to KML Client"  'localizable text
            m_name = "Publish Layers to KML Client"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

            ' A frmResource instance is created here and released in Finally; creating it is the
            ' only effect.
            pResource = New frmResource

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
            pResource = Nothing
        End Try

    End Sub

#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Only an IMxApplication hook is stored, so any other host leaves m_pApp unset. The empty
        ' Catch swallows every exception, so command creation itself never fails here.
        Try
            'Disable if it is client application
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                ' Publishes the application through GeoRasNetConfig so other code in the project
                ' can reach it.
                GeoRasNetConfig.g_pApp = m_pApp
            End If
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The sequence is: clear temporary rasters, re-read the document and focus map, hand them to a
    ''' fresh dialog, and show it modally. The export itself runs from the dialog's SelectedLayers
    ''' event while ShowDialog is blocking.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            ' Temporary rasters from earlier sessions are cleared before a new session starts.
            MiscUtil.DeleteTempRasters()
            ' Re-read on every click rather than trusting OnCreate, since the document's focus map
            ' may have changed since the command was created.
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            m_pForm = New frmLayers
            m_pForm.SetApplication = m_pApp
            m_pForm.SetDocument = m_pMXDoc
            m_pForm.SetMap = m_pMap

            ' Modal call: control stays here until the dialog closes. Any layer export happens
            ' inside m_pForm_SelectedLayers during this call.
            m_pForm.ShowDialog()

        Catch ex As Exception
        Finally
            ' Close and Dispose end the form's life. Layer2KMZ writes to lbKMZFiles and pbar, so
            ' no export may run after this point.
            m_pForm.Close()
            m_pForm.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Reported as enabled at all times, whatever the document contains.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region


#Region "Layer to GE KML KMZ Convert"

    ''' <summary>
    ''' For each name in m_pLayerHashtable, finds the first top-level layer in the focus map with
    ''' that name (case-insensitive), writes its KML, zips it and lists the KMZ path in the dialog.
    ''' The Try wraps the whole loop, so an exception raised in this method's own code stops the
    ''' remaining layers; the cursor is restored either way.
    ''' </summary>
    Private Function Layer2KMZ() As Boolean
        Dim pMouseCursor As IMouseCursor

        Try
            pMouseCursor = New MouseCursor
            ' The cursor is changed for the duration of the export. Both the normal path and the
            ' Catch set it back with SetCursor(0).
            pMouseCursor.SetCursor(2)

            Dim pMXDoc As IMxDocument
            Dim pMap As IMap
            Dim sPointColor As String
            Dim sLineColor As String
            Dim sFillColor As String
            Dim pLayer As ILayer
            Dim m_pLayerName As String
            Dim i As Integer
            Dim sKMZFile As String

            pMXDoc = m_pMXDoc
            pMap = pMXDoc.FocusMap
            Dim sFileName As String

            sFileName = m_sFileLocation
            ' A blank folder falls back to C:\Temp. The fallback is stored back into
            ' m_sFileLocation so the writers and ZipKML all resolve the same folder.
            If Trim(sFileName) = "" Then
                sFileName = "C:\Temp"
            End If
            m_sFileLocation = sFileName
            Dim pE As IDictionaryEnumerator = m_pLayerHashtable.GetEnumerator
            While pE.MoveNext
                m_pLayerName = pE.Value
                ' Spaces are stripped only for file names, so layer "Road Centerlines" becomes
                ' RoadCenterlines.kml and RoadCenterlines.kmz. Matching against the table of
                ' contents still uses the original name.
                Dim sLayerName As String = m_pLayerName.Replace(" ", "")
                'Try to Grab layer from Toc By Name. If the Layer is of type Point/Line/Polygon
                For i = 0 To pMap.LayerCount - 1
                    'Assign Layer to pLayer
                    pLayer = pMap.Layer(i)
                    'Compare Pattern to Current Layer Name. Case insensitive.
                    If UCase(pLayer.Name) = UCase(m_pLayerName) Then

                        Dim pDSet As IDataset
                        Dim pGDS As IGeoDataset
                        pGDS = CType(pLayer, IGeoDataset)
                        ' Feature layers are routed by dataset type and then shape type. Raster
                        ' catalogs and every non-feature layer go to TinNRaster2KMZ with a
                        ' proposed .kml path, and its return value is taken as the produced file.
                        If TypeOf pLayer Is IFeatureLayer Then
                            pDSet = CType(pLayer, IDataset)
                            Select Case pDSet.Type
                                Case Is = esriDatasetType.esriDTFeatureClass

                                    Dim pFLayer As IFeatureLayer
                                    Dim pFClass As IFeatureClass

                                    pFLayer = CType(pLayer, IFeatureLayer)
                                    pFClass = pFLayer.FeatureClass

                                    ' Only point, polyline and polygon feature classes start a
                                    ' writer in this Select.
                                    Select Case pFClass.ShapeType
                                        Case Is = esriGeometryType.esriGeometryPoint
                                            sPointColor = GetColorPointLayer(pFLayer)
                                            ' Each writer leaves <name>.kml in m_sFileLocation and
                                            ' returns True on success, and only then is the file
                                            ' zipped; otherwise sKMZFile is cleared so nothing is
                                            ' listed. Polyline2KMZ takes the color before the
                                            ' name, unlike the other two writers.
                                            If Point2KMZ(sLayerName, sPointColor, pFClass) Then sKMZFile = ZipKML(m_sFileLocation, sLayerName, sLayerName & ".kml") Else sKMZFile = Nothing
                                        Case Is = esriGeometryType.esriGeometryPolyline
                                            sLineColor = GetColorLineLayer(pFLayer)
                                            If Polyline2KMZ(sLineColor, sLayerName, pFClass) Then sKMZFile = ZipKML(m_sFileLocation, sLayerName, sLayerName & ".kml") Else sKMZFile = Nothing
                                        Case Is = esriGeometryType.esriGeometryPolygon
                                            ' Outline and fill colors come from a simple renderer.
                                            ' For unique-value and class-breaks renderers the
                                            ' getters fall back to their default, and
                                            ' Polygon2KML_Categories replaces both per class
                                            ' anyway.
                                            sLineColor = GetOutlineColorPolygonLayer(pFLayer)
                                            sFillColor = GetFillColorPolygonLayer(pFLayer)
                                            If PolygonKMZ_Updated(sLayerName, sLineColor, sFillColor, pLayer) Then sKMZFile = ZipKML(m_sFileLocation, sLayerName, sLayerName & ".kml") Else sKMZFile = Nothing
                                    End Select
                                Case Is = esriDatasetType.esriDTRasterCatalog
                                    ' Raster catalogs get the same .kml-path treatment as
                                    ' non-feature layers.
                                    sKMZFile = System.IO.Path.Combine(m_sFileLocation, sLayerName & ".kml")
                                    sKMZFile = TinNRaster2KMZ(pLayer, sKMZFile)
                            End Select
                        Else
                            sKMZFile = System.IO.Path.Combine(m_sFileLocation, sLayerName & ".kml")
                            sKMZFile = TinNRaster2KMZ(pLayer, sKMZFile)
                        End If
                        ' An empty or Nothing result means no file was produced. The Contains
                        ' check keeps a layer exported twice in one session from appearing twice
                        ' in the list.
                        If Not String.IsNullOrEmpty(sKMZFile) Then
                            If m_pForm.lbKMZFiles.Items.Contains(sKMZFile) = False Then
                                m_pForm.lbKMZFiles.Items.Add(sKMZFile)
                                Dim sMsg As String = "KMZ file created at " & sKMZFile
                            End If
                        End If
                        Exit For 'we found the layer, so why keep looking at other layers
                    End If 'layer pattern compare - UCase(pLayer.Name) = UCase(m_pLayerName) Then 
                Next i
            End While

            If Not pMouseCursor Is Nothing Then
                pMouseCursor.SetCursor(0)
                pMouseCursor = Nothing
            End If

            ' The progress bar is reset once, after every selected layer has been handled.
            m_pForm.pbar.Value = 0
        Catch ex As Exception
            If Not pMouseCursor Is Nothing Then
                pMouseCursor.SetCursor(0)
                pMouseCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Looks up the program associated with sPath and starts it with the file as its argument when
    ''' the dialog's chkLaunch box is checked; DoEvents lets the dialog repaint. An empty path does
    ''' nothing, and all exceptions are swallowed.
    ''' </summary>
    Private Sub CallGoogleEarth(ByVal sPath As String)

        Try
            If sPath.Length > 0 Then
                m_sGoogleEarthPath = GetAssciatedProgram(sPath)
                If m_pForm.chkLaunch.Checked Then
                    Process.Start(m_sGoogleEarthPath, sPath)
                    Windows.Forms.Application.DoEvents()
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Returns the cached executable if one is set; otherwise it asks FindExecutable and caches the
    ''' trimmed buffer. VB's Trim treats a Nothing cache as an empty string, so the first call
    ''' reaches FindExecutable. An exception makes the function return Nothing.
    ''' </summary>
    Public Function GetAssciatedProgram(ByVal Filename As String) As String

        Try
            Dim lngRet As Long
            Dim strDirectory As String
            Dim strResult As String
            If Trim(m_sGoogleEarthPath).Length > 0 Then
                Return (m_sGoogleEarthPath)
            Else
                ' FindExecutable writes into memory the caller supplies, so 512 spaces are
                ' allocated before the call and trimmed afterwards.
                strResult = Space(512)
                lngRet = FindExecutable(Filename, strDirectory, strResult)
                strResult = Trim(strResult)
                m_sGoogleEarthPath = strResult
                Return (strResult)
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Reads the marker color of a simple renderer's symbol and returns an alpha followed by
    ''' BBGGRR, the KML aabbggrr form. Any mismatch, such as a renderer that is not simple or a
    ''' symbol that is not a simple marker, ends in the Catch and yields FF0000FF, which is opaque
    ''' red in KML order. A Nothing layer returns Nothing.
    ''' </summary>
    Private Function GetColorPointLayer(ByVal pFLayer As IFeatureLayer) As String
        Try
            If pFLayer Is Nothing Then Exit Function
            Dim pColor As IRgbColor
            Dim sColor As String
            Dim lColor As Integer
            Dim pGfLayer As IGeoFeatureLayer
            Dim pRend As IFeatureRenderer
            Dim pSimpRend As ISimpleRenderer
            Dim lineSym As ISymbol

            ' These assignments rely on implicit interface casts; a wrong renderer or symbol type
            ' throws here and is caught below.
            pGfLayer = pFLayer
            pRend = pGfLayer.Renderer
            pSimpRend = pRend
            lineSym = pSimpRend.Symbol

            Dim pSimpMarkSym As ISimpleMarkerSymbol
            pSimpMarkSym = lineSym

            Dim pColor2 As IColor
            pColor2 = pSimpMarkSym.Color

            pColor = New RgbColor
            ' Copying the RGB long into an RgbColor splits it into channels, and RGB() recombines
            ' them as red + green*256 + blue*65536. Hex of that value therefore lists blue, green,
            ' red from high to low digits: red 255, green 128, blue 0 gives 33023, hex 80FF,
            ' padded to 0080FF.
            pColor.RGB = pColor2.RGB
            lColor = RGB(pColor.Red, pColor.Green, pColor.Blue)
            sColor = ESRIColor2SystemColor(lColor)
            ' The alpha comes from the layer's transparency setting, not from the symbol color.
            Dim sTrans As String = GetTransparency(pColor2, pFLayer)
            sColor = sTrans & sColor
            Return sColor
        Catch ex As Exception
            Return "FF0000FF"
        End Try

    End Function
    ''' <summary>
    ''' Same pipeline as GetColorPointLayer, but it reads the simple line symbol's color. The
    ''' FF0000FF fallback and the Nothing result for a Nothing layer also apply.
    ''' </summary>
    Private Function GetColorLineLayer(ByVal pFLayer As IFeatureLayer) As String
        Try
            If pFLayer Is Nothing Then Exit Function
            Dim pColor As IRgbColor
            Dim sColor As String
            Dim lColor As Integer
            Dim pGfLayer As IGeoFeatureLayer
            Dim pRend As IFeatureRenderer
            Dim pSimpRend As ISimpleRenderer
            Dim lineSym As ISymbol

            pGfLayer = pFLayer
            pRend = pGfLayer.Renderer
            pSimpRend = pRend
            lineSym = pSimpRend.Symbol

            Dim pSimpLineSym As ISimpleLineSymbol
            pSimpLineSym = lineSym
            Dim pColor2 As IColor
            pColor2 = pSimpLineSym.Color

            pColor = New RgbColor
            pColor.RGB = pColor2.RGB
            lColor = RGB(pColor.Red, pColor.Green, pColor.Blue)
            sColor = ESRIColor2SystemColor(lColor)
            Dim sTrans As String = GetTransparency(pColor2, pFLayer)
            sColor = sTrans & sColor
            Return sColor
        Catch ex As Exception
            Return "FF0000FF"
        End Try

    End Function
    ''' <summary>
    ''' Maps the layer's 0-100 transparency percentage to a two-digit hex alpha. A value of 0 gives
    ''' 100/100*256-1 = 255 (FF), 50 gives 127 (7F), and 100 gives -1, clamped to 0 (00). Layers
    ''' without transparency support, or any exception, give FF.
    ''' </summary>
    Private Function GetTransparency(ByVal pColor As IColor, ByVal pFLayer As IFeatureLayer) As String

        Dim pLyrEffects As ILayerEffects
        Dim lTrans As Integer

        Try

            pLyrEffects = pFLayer
            If pLyrEffects.SupportsTransparency Then
                lTrans = pLyrEffects.Transparency
                lTrans = 100 - lTrans
                ' The / operator yields a Double, and assigning it back to the Integer rounds; for
                ' example, 25 percent transparency leaves 75, and 0.75*256-1 = 191, which is BF.
                lTrans = (lTrans / 100) * 256 - 1
                If lTrans < 0 Then lTrans = 0
                ' Prefixing 0 and keeping the rightmost two characters pads one-digit results, so
                ' 10 becomes 0A.
                Return Right("0" & Hex(lTrans), 2)
            Else
                Return "FF"
            End If
        Catch ex As Exception
            Return "FF"
        End Try

    End Function
    ''' <summary>
    ''' Same pipeline as the point and line getters, but it reads the simple fill symbol's interior
    ''' color, with the same FF0000FF fallback.
    ''' </summary>
    Private Function GetFillColorPolygonLayer(ByVal pFLayer As IFeatureLayer) As String
        Try
            If pFLayer Is Nothing Then Exit Function
            Dim pColor As IRgbColor
            Dim sColor As String
            Dim lColor As Integer
            Dim pGfLayer As IGeoFeatureLayer
            Dim pRend As IFeatureRenderer
            Dim pSimpRend As ISimpleRenderer
            Dim lineSym As ISymbol

            pGfLayer = pFLayer
            pRend = pGfLayer.Renderer
            pSimpRend = pRend
            lineSym = pSimpRend.Symbol

            Dim pSimpFillSym As ISimpleFillSymbol
            pSimpFillSym = lineSym
            Dim pColor2 As IColor
            pColor2 = pSimpFillSym.Color

            pColor = New RgbColor
            pColor.RGB = pColor2.RGB
            lColor = RGB(pColor.Red, pColor.Green, pColor.Blue)
            sColor = ESRIColor2SystemColor(lColor)
            Dim sTrans As String = GetTransparency(pColor2, pFLayer)
            sColor = sTrans & sColor
            Return sColor
        Catch ex As Exception
            Return "FF0000FF"
        End Try
    End Function
    ''' <summary>
    ''' Reaches the outline through the simple fill symbol's Outline line symbol. Polygons whose
    ''' symbol is not a simple fill throw and get FF0000FF.
    ''' </summary>
    Private Function GetOutlineColorPolygonLayer(ByVal pFLayer As IFeatureLayer) As String
        Try
            If pFLayer Is Nothing Then Exit Function
            Dim pColor As IRgbColor
            Dim sColor As String
            Dim lColor As Integer
            Dim pGfLayer As IGeoFeatureLayer
            Dim pRend As IFeatureRenderer
            Dim pSimpRend As ISimpleRenderer
            Dim lineSym As ISymbol

            pGfLayer = pFLayer
            pRend = pGfLayer.Renderer
            pSimpRend = pRend
            lineSym = pSimpRend.Symbol

            Dim pSimpLineSym As ISimpleLineSymbol
            Dim pSimpFillSym As ISimpleFillSymbol
            pSimpFillSym = lineSym
            pSimpLineSym = pSimpFillSym.Outline
            Dim pColor2 As IColor
            pColor2 = pSimpLineSym.Color

            pColor = New RgbColor
            pColor.RGB = pColor2.RGB
            lColor = RGB(pColor.Red, pColor.Green, pColor.Blue)
            sColor = ESRIColor2SystemColor(lColor)
            Dim sTrans As String = GetTransparency(pColor2, pFLayer)
            sColor = sTrans & sColor
            Return sColor
        Catch ex As Exception
            Return "FF0000FF"
        End Try

    End Function


    ''' <summary>
    ''' Writes &lt;folder&gt;\&lt;layer&gt;.kml as a Folder holding one Placemark per feature. Each
    ''' point is projected to WGS 1984, so X and Y become longitude and latitude. Returns True only
    ''' after the file is closed; a Nothing class returns False without creating a file, and any
    ''' exception closes file 1 and returns False.
    ''' </summary>
    Private Function Point2KMZ(ByVal sLayername As String, ByVal sColor As String, ByVal pFClass As IFeatureClass) As Boolean

        Dim pFCursor As IFeatureCursor

        Try
            Dim pSpatRefEnv As SpatialReferenceEnvironment
            Dim pGeoCoordSys As IGeographicCoordinateSystem
            Dim pSpatRef As ISpatialReference
            Dim sStartKML As String
            Dim X As Double
            Dim Y As Double
            Dim Z As Double
            Dim sKMLStr As String

            If pFClass Is Nothing Then
                Exit Function
            End If

            'Create a WGS 84 geographic coordinate system object.
            pSpatRefEnv = New SpatialReferenceEnvironment
            pGeoCoordSys = pSpatRefEnv.CreateGeographicCoordinateSystem(4326)
            pSpatRef = pGeoCoordSys

            ' File number 1 is fixed, so only one KML can be open at a time. Every writer closes
            ' it on both the success path and the Catch path, and writers must not be nested.
            FileSystem.FileOpen(1, m_sFileLocation & "\" & sLayername & ".kml", OpenMode.Output)
            PrintLine(1, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            PrintLine(1, "<kml xmlns=""http://earth.google.com/kml/2.0"">")
            PrintLine(1, "<Folder>")
            ' SecurityElement.Escape turns XML special characters into entities, so a name like
            ' A&B is written as A&amp;B.
            PrintLine(1, "  <name>" & System.Security.SecurityElement.Escape(sLayername) & "</name>")
            PrintLine(1, "  <visibility>1</visibility>")
            PrintLine(1, "  <open>0</open>")

            'Get the first search cursor
            pFCursor = pFClass.Search(Nothing, False)
            Dim pFeature As IFeature
            pFeature = pFCursor.NextFeature
            Dim lFeatureCount As Integer
            Dim pPoint As IPoint


            ' The bar's range is the unfiltered feature count, and it advances once per feature
            ' read.
            lFeatureCount = pFClass.FeatureCount(Nothing)
            m_pForm.pbar.Minimum = 0
            m_pForm.pbar.Maximum = lFeatureCount
            m_pForm.pbar.Value = 0


            'Check if Z Values exists
            Dim pZAware As IZAware
            Dim bIsZAware As Boolean


            While Not pFeature Is Nothing

                'Stepping ProgressBar and displaying info
                m_pForm.pbar.Increment(1)

                ' Z is tested on a copy of the shape. A shape that is Z-aware and passes ZSimple
                ' is written with extrusion and absolute altitude; anything else is clamped to the
                ' ground.
                pZAware = CType(pFeature.ShapeCopy, IZAware)

                If pZAware.ZAware Then
                    If pZAware.ZSimple Then
                        bIsZAware = True
                    Else
                        bIsZAware = False
                    End If
                Else
                    bIsZAware = False
                End If

                PrintLine(1, "  <Placemark>")
                PrintLine(1, "  <name>" & sStartKML & "</name>")
                PrintLine(1, "  <Point>")
                If bIsZAware Then
                    PrintLine(1, "      <extrude>1</extrude>")
                Else
                    PrintLine(1, "      <extrude>0</extrude>")
                End If
                If bIsZAware Then
                    PrintLine(1, "      <altitudeMode>absolute</altitudeMode>")
                Else
                    PrintLine(1, "      <altitudeMode>clampedToGround</altitudeMode>")
                End If
                PrintLine(1, "    <coordinates>")
                pPoint = pFeature.Shape
                'project pPoint to WGS 84 geographic coordinate system
                pPoint.Project(pSpatRef)

                ' After projection, X is longitude and Y is latitude, matching KML's lon,lat,alt
                ' order.
                X = pPoint.X
                Y = pPoint.Y
                If bIsZAware Then
                    Z = pPoint.Z
                End If
                ' InvariantCulture keeps a period as the decimal separator, so coordinates parse
                ' whatever the user's locale is; for example, 10.5, 59.9, 0 prints as 10.5,59.9,0.
                sKMLStr = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                PrintLine(1, sKMLStr)
                PrintLine(1, "      </coordinates>")
                PrintLine(1, "   </Point>")
                PrintLine(1, "   </Placemark>")

                pFeature = pFCursor.NextFeature
            End While


            ' The cursor is released here, and Finally checks again; clearing the reference after
            ' the first release keeps the second check from releasing twice.
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            PrintLine(1, "  </Folder>")

            PrintLine(1, "</kml>")

            FileSystem.FileClose(1)
            m_pForm.pbar.Value = 0
            Return True

        Catch ex As Exception
            FileSystem.FileClose(1)
        Finally
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Writes one Placemark whose MultiGeometry holds a LineString for every path of every feature,
    ''' all styled with the single sLineColor. The parameter order is color first, then layer name.
    ''' Return and cleanup rules match Point2KMZ.
    ''' </summary>
    Private Function Polyline2KMZ(ByVal sLineColor As String, ByVal sLayername As String, ByVal pFClass As IFeatureClass) As Boolean

        Dim pFCursor As IFeatureCursor

        Try
            Dim pSpatRefEnv As SpatialReferenceEnvironment
            Dim pGeoCoordSys As IGeographicCoordinateSystem
            Dim pSpatRef As ISpatialReference
            Dim X As Double
            Dim Y As Double
            Dim Z As Double
            Dim sKMLStr As String

            If pFClass Is Nothing Then
                Exit Function
            End If

            'Create a WGS 84 geographic coordinate system object.
            pSpatRefEnv = New SpatialReferenceEnvironment
            pGeoCoordSys = pSpatRefEnv.CreateGeographicCoordinateSystem(4326)
            pSpatRef = pGeoCoordSys


            FileSystem.FileOpen(1, m_sFileLocation & "\" & sLayername & ".kml", OpenMode.Output)
            PrintLine(1, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            PrintLine(1, "<kml xmlns=""http://earth.google.com/kml/2.0"">")
            PrintLine(1, "<Placemark>")
            PrintLine(1, "  <name>" & System.Security.SecurityElement.Escape(sLayername) & "</name>")
            PrintLine(1, "  <visibility>1</visibility>")
            PrintLine(1, "  <open>0</open>")
            PrintLine(1, "  <Style>")
            PrintLine(1, "    <LineStyle>")
            PrintLine(1, "      <color>" & sLineColor & "</color>")
            PrintLine(1, "    </LineStyle>")
            PrintLine(1, "  </Style>")
            PrintLine(1, "  <MultiGeometry>")

            'Reading through the Feature and extracting the coordinates into a 
            'string so them can be placed into the new file.
            'Get the first search cursor
            Dim lFeatureCount As Integer

            lFeatureCount = pFClass.FeatureCount(Nothing)
            m_pForm.pbar.Minimum = 0
            m_pForm.pbar.Maximum = lFeatureCount
            m_pForm.pbar.Value = 0

            pFCursor = pFClass.Search(Nothing, False)
            Dim pFeature As IFeature
            pFeature = pFCursor.NextFeature
            Dim pGeometryColl As IGeometryCollection
            Dim lGeom As Integer
            Dim pSegColl As ISegmentCollection
            Dim pPoint As IPoint
            Dim lSeg As Integer

            Dim bIsZAware As Boolean
            Dim pZAware As IZAware

            While Not pFeature Is Nothing

                'Stepping ProgressBar and displaying info
                m_pForm.pbar.Increment(1)


                pGeometryColl = pFeature.Shape
                pZAware = CType(pFeature.ShapeCopy, IZAware)

                If pZAware.ZAware Then
                    If pZAware.ZSimple Then
                        bIsZAware = True
                    Else
                        bIsZAware = False
                    End If
                Else
                    bIsZAware = False
                End If

                ' Each part of a polyline's geometry collection is a path, and each path becomes
                ' its own LineString element.
                For lGeom = 0 To pGeometryColl.GeometryCount - 1
                    pSegColl = pGeometryColl.Geometry(lGeom)

                    PrintLine(1, "  <LineString>")
                    If bIsZAware Then
                        PrintLine(1, "      <extrude>1</extrude>")
                    Else
                        PrintLine(1, "      <extrude>0</extrude>")
                    End If
                    If bIsZAware Then
                        PrintLine(1, "      <altitudeMode>absolute</altitudeMode>")
                    Else
                        PrintLine(1, "      <altitudeMode>clampedToGround</altitudeMode>")
                    End If
                    PrintLine(1, "    <coordinates>")
                    ' Vertices come from the segments: the first segment contributes its
                    ' FromPoint, then every segment contributes its ToPoint. A path of three
                    ' segments A-B, B-C, C-D therefore prints A, B, C, D.
                    For lSeg = 0 To pSegColl.SegmentCount - 1
                        If lSeg = 0 Then
                            'Accessing the Start (From) Coordinate of the Current Segment. So only do once per geometry at the start.
                            pPoint = pSegColl.Segment(lSeg).FromPoint
                            'project pPoint to WGS 84 geographic coordinate system
                            pPoint.Project(pSpatRef)

                            X = pPoint.X
                            Y = pPoint.Y
                            If bIsZAware Then
                                Z = pPoint.Z
                            End If
                            sKMLStr = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                            PrintLine(1, sKMLStr)

                        End If

                        pPoint = pSegColl.Segment(lSeg).ToPoint
                        pPoint.Project(pSpatRef)

                        X = pPoint.X
                        Y = pPoint.Y
                        If bIsZAware Then
                            Z = pPoint.Z
                        End If

                        sKMLStr = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                        PrintLine(1, sKMLStr)

                    Next
                    PrintLine(1, "      </coordinates>")
                    PrintLine(1, "   </LineString>")
                Next

                'Move onto the next polyline
                pFeature = pFCursor.NextFeature
            End While

            PrintLine(1, "  </MultiGeometry>")
            PrintLine(1, "  </Placemark>")
            PrintLine(1, "</kml>")


            FileSystem.FileClose(1)
            m_pForm.pbar.Value = 0
            Return True
        Catch ex As Exception
            FileSystem.FileClose(1)
        Finally
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes one Placemark holding a MultiGeometry of Polygon elements, styled with one LineStyle
    ''' and one PolyStyle for the whole layer. Returns True after closing file 1, or False after any
    ''' exception.
    ''' </summary>
    Private Function Polygon2KMZ(ByVal sLayername As String, ByVal sLineColor As String, ByVal sFillColor As String, ByVal pFClass As IFeatureClass) As Boolean

        Dim pFCursor As IFeatureCursor

        Try
            Dim pSpatRefEnv As SpatialReferenceEnvironment
            Dim pGeoCoordSys As IGeographicCoordinateSystem
            Dim pSpatRef As ISpatialReference
            Dim X As Double
            Dim Y As Double
            Dim Z As Double
            Dim sKMLStr As String
            Dim lFeatureCount As Integer

            'Create a WGS 84 geographic coordinate system object.
            pSpatRefEnv = New SpatialReferenceEnvironment
            pGeoCoordSys = pSpatRefEnv.CreateGeographicCoordinateSystem(4326)
            pSpatRef = pGeoCoordSys

            FileSystem.FileOpen(1, m_sFileLocation & "\" & sLayername & ".kml", OpenMode.Output)
            PrintLine(1, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            PrintLine(1, "<kml xmlns=""http://earth.google.com/kml/2.0"">")
            PrintLine(1, "<Placemark>")
            PrintLine(1, "  <name>" & System.Security.SecurityElement.Escape(sLayername) & "</name>")
            PrintLine(1, "  <visibility>1</visibility>")
            PrintLine(1, "  <open>0</open>")
            PrintLine(1, "  <Style>")
            PrintLine(1, "    <LineStyle>")
            PrintLine(1, "      <color>" & sLineColor & "</color>")
            ' The outline width is fixed at 1 regardless of the layer's symbol.
            PrintLine(1, "      <width> 1 </width>")
            PrintLine(1, "    </LineStyle>")
            PrintLine(1, "    <PolyStyle>")
            PrintLine(1, "      <color>" & sFillColor & "</color>")
            PrintLine(1, "    </PolyStyle>")
            PrintLine(1, "  </Style>")
            PrintLine(1, "  <MultiGeometry>")

            pFCursor = pFClass.Search(Nothing, False)
            Dim pFeature As IFeature
            pFeature = pFCursor.NextFeature
            Dim pGeoColl As IGeometryCollection
            Dim lGeom As Integer
            Dim pSegColl As ISegmentCollection
            Dim pPoint As IPoint
            Dim lSeg As Integer

            Dim pRing As IRing
            Dim bIsExteriorRing As Boolean
            Dim bFirstPolyOuterBoundary As Boolean 'The FIRST oB
            Dim pZAware As IZAware
            Dim bIsZAware As Boolean

            'Stepping ProgressBar
            'Check if feature count
            lFeatureCount = pFClass.FeatureCount(Nothing)
            m_pForm.pbar.Minimum = 0
            m_pForm.pbar.Maximum = lFeatureCount
            m_pForm.pbar.Value = 0

            While Not pFeature Is Nothing
                'Stepping ProgressBar and displaying info
                m_pForm.pbar.Increment(1)

                pZAware = CType(pFeature.ShapeCopy, IZAware)

                If pZAware.ZAware Then
                    If pZAware.ZSimple Then
                        bIsZAware = True
                    Else
                        bIsZAware = False
                    End If
                Else
                    bIsZAware = False
                End If

                pGeoColl = pFeature.Shape
                PrintLine(1, "    <Polygon>")
                If bIsZAware Then
                    PrintLine(1, "      <extrude>1</extrude>")
                Else
                    PrintLine(1, "      <extrude>0</extrude>")
                End If
                If bIsZAware Then
                    PrintLine(1, "      <altitudeMode>absolute</altitudeMode>")
                Else
                    PrintLine(1, "      <altitudeMode>clampedToGround</altitudeMode>")
                End If
                ' The first exterior ring of each feature opens outerBoundaryIs in the Polygon
                ' already started. Each later exterior ring closes that Polygon and opens a new
                ' one, so a feature with two islands yields two Polygon elements. Interior rings
                ' become innerBoundaryIs of whichever Polygon is open, which relies on each hole
                ' following its exterior ring.
                bFirstPolyOuterBoundary = True
                For lGeom = 0 To pGeoColl.GeometryCount - 1
                    pSegColl = pGeoColl.Geometry(lGeom)
                    'KML: A LinearRing is actually just a LineString that is closed, i.e. whose first and last coordinates are the same
                    pRing = pSegColl
                    bIsExteriorRing = pRing.IsExterior
                    If bIsExteriorRing Then
                        If bFirstPolyOuterBoundary Then
                            PrintLine(1, "    <outerBoundaryIs>")
                            bFirstPolyOuterBoundary = False
                        Else
                            PrintLine(1, "    </Polygon>")
                            PrintLine(1, "    <Polygon>")
                            PrintLine(1, "    <outerBoundaryIs>")
                        End If
                    Else
                        PrintLine(1, "    <innerBoundaryIs>")
                    End If


                    PrintLine(1, "    <LinearRing>")
                    PrintLine(1, "      <coordinates>")
                    ' Ring vertices follow the same FromPoint-then-ToPoints pattern. A ring's last
                    ' ToPoint equals its first FromPoint, so the printed list ends where it
                    ' started.
                    For lSeg = 0 To pSegColl.SegmentCount - 1
                        If lSeg = 0 Then
                            'Accessing the Start (From) Coordinate of the Current Segment. So only do once per geometry at the start.
                            pPoint = pSegColl.Segment(lSeg).FromPoint
                            pPoint.Project(pSpatRef)
                            X = pPoint.X
                            Y = pPoint.Y
                            If bIsZAware Then
                                Z = pPoint.Z
                            End If
                            sKMLStr = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                            PrintLine(1, sKMLStr)
                        End If

                        pPoint = pSegColl.Segment(lSeg).ToPoint
                        pPoint.Project(pSpatRef)
                        X = pPoint.X
                        Y = pPoint.Y
                        sKMLStr = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                        PrintLine(1, sKMLStr)
                    Next
                    PrintLine(1, "      </coordinates>")
                    PrintLine(1, "    </LinearRing>")
                    If bIsExteriorRing Then
                        PrintLine(1, "    </outerBoundaryIs>")
                    Else
                        PrintLine(1, "    </innerBoundaryIs>")
                    End If

                Next
                ' Closes the last Polygon opened for this feature, whether it was opened before
                ' the ring loop or by a later exterior ring.
                PrintLine(1, "    </Polygon>")
                pFeature = pFCursor.NextFeature
            End While
            PrintLine(1, "  </MultiGeometry>")
            PrintLine(1, "</Placemark>")
            PrintLine(1, "</kml>")

            FileSystem.FileClose(1)
            m_pForm.pbar.Value = 0
            Return True

        Catch ex As Exception
            FileSystem.FileClose(1)

        Finally
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Chooses the polygon writer by renderer. Unique-value and class-breaks renderers go to
    ''' Polygon2KML_Categories, which writes one styled Placemark per class; any other renderer goes
    ''' to Polygon2KMZ with the single colors passed in. Any exception returns False.
    ''' </summary>
    Private Function PolygonKMZ_Updated(ByVal sLayername As String, ByVal sLineColor As String, ByVal sFillColor As String, ByVal pLayer As ILayer) As Boolean
        Try
            Dim pGeoFLayr As IGeoFeatureLayer
            Dim pFLayer As IFeatureLayer
            Dim pFClass As IFeatureClass
            pGeoFLayr = CType(pLayer, IGeoFeatureLayer)
            pFLayer = CType(pLayer, IFeatureLayer)
            pFClass = pFLayer.FeatureClass

            If TypeOf pGeoFLayr.Renderer Is IUniqueValueRenderer Or TypeOf pGeoFLayr.Renderer Is IClassBreaksRenderer Then
                Return Polygon2KML_Categories(sLayername, sLineColor, sFillColor, pLayer)
            Else
                Return Polygon2KMZ(sLayername, sLineColor, sFillColor, pFClass)
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Writes a Folder with one Placemark per renderer class. Each Placemark carries that class's
    ''' fill and outline colors and a MultiGeometry of the polygons the class selects by attribute
    ''' query. A Nothing layer shows a message and returns False; other exceptions show their text,
    ''' close file 1 and return False.
    ''' </summary>
    Private Function Polygon2KML_Categories(ByVal sLayername As String, ByVal sLineColor As String, ByVal sFillColor As String, ByVal pLayer As ILayer) As Boolean

        Dim pClassFeatLayer As IFeatureLayer
        Dim pClass As IFeatureClass
        Dim pFeature As IFeature
        Dim pGeometryColl As IGeometryCollection
        Dim pSegColl As ISegmentCollection
        Dim i As Long
        Dim j As Long
        Dim pRing As IRing
        Dim bIsExteriorRing As Boolean
        Dim pPoint As IPoint
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim kmlString As String
        Dim pFeatCursor As IFeatureCursor
        Dim pZAware As IZAware
        Dim bIsZAware As Boolean

        Try

            If pLayer Is Nothing Then
                MsgBox("Failed to find layer!", MsgBoxStyle.OkOnly + MsgBoxStyle.DefaultButton1, "TelnoVik")
                Exit Function
            End If

            Dim pSpatRefEnv As SpatialReferenceEnvironment
            Dim pGeoCoordSys As IGeographicCoordinateSystem
            Dim pSpatRef As ISpatialReference
            pSpatRefEnv = New SpatialReferenceEnvironment
            pGeoCoordSys = pSpatRefEnv.CreateGeographicCoordinateSystem(4326)
            pSpatRef = pGeoCoordSys

            'Bringing the Class into the Layer
            pClassFeatLayer = CType(pLayer, IFeatureLayer)
            pClass = pClassFeatLayer.FeatureClass


            'Stepping ProgressBar
            'Check if feature count
            Dim lFeatureCount As Integer
            ' The bar's maximum is the total feature count, while increments happen only for
            ' features that some class's query returns.
            lFeatureCount = pClass.FeatureCount(Nothing)
            m_pForm.pbar.Minimum = 0
            m_pForm.pbar.Maximum = lFeatureCount
            m_pForm.pbar.Value = 0

            FileSystem.FileOpen(1, m_sFileLocation & "\" & sLayername & ".kml", OpenMode.Output)
            PrintLine(1, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            PrintLine(1, "<kml xmlns=""http://earth.google.com/kml/2.0"">")
            PrintLine(1, "<Folder>")
            PrintLine(1, "  <name>" & System.Security.SecurityElement.Escape(sLayername) & "</name>")
            PrintLine(1, "  <visibility>1</visibility>")
            PrintLine(1, "  <open>0</open>")

            Dim pGeoFLayr As IGeoFeatureLayer
            'Condition if Class is using unique values
            pGeoFLayr = CType(pLayer, IGeoFeatureLayer)
            ' Only these two renderer types produce Placemarks; any other renderer leaves an empty
            ' Folder.
            If TypeOf pGeoFLayr.Renderer Is IUniqueValueRenderer Then

                Dim pUVRend As IUniqueValueRenderer
                pUVRend = CType(pGeoFLayr.Renderer, IUniqueValueRenderer)
                Dim lVals As Integer
                Dim sValueName As String
                For lVals = 0 To pUVRend.ValueCount - 1
                    ' The class label, rather than the stored renderer value, becomes both the
                    ' Placemark name and the text compared in the query below.
                    sValueName = pUVRend.Label(pUVRend.Value(lVals))
                    Dim sCategoryField As String
                    Dim lCategoryFieldIndex As Integer
                    Dim lFieldType As Integer
                    ' Only the renderer's first field is queried, so each class is selected by a
                    ' single attribute.
                    sCategoryField = pUVRend.Field(0)
                    lCategoryFieldIndex = pClass.Fields.FindField(sCategoryField)
                    lFieldType = pClass.Fields.Field(lCategoryFieldIndex).VarType

                    PrintLine(1, "  <Placemark>")
                    PrintLine(1, "  <name>" & System.Security.SecurityElement.Escape(sValueName) & "</name>")

                    'Getting back color
                    Dim pFillSymb As IFillSymbol
                    Dim pFillColor As IColor
                    Dim pLineColor As IColor
                    ' Colors are read from the class's fill symbol and its outline, overwriting
                    ' the sFillColor and sLineColor passed in for every class.
                    pFillSymb = pUVRend.Symbol(pUVRend.Value(lVals))
                    pFillColor = pFillSymb.Color
                    pLineColor = pFillSymb.Outline.Color

                    ' Hex of the RGB long is already in blue-green-red order. Pure red (RGB 255)
                    ' gives FF, padded to 0000FF, and becomes FF0000FF after the alpha is
                    ' prefixed.
                    sFillColor = Right("00000" & Hex(pFillColor.RGB), 6)
                    sLineColor = Right("00000" & Hex(pLineColor.RGB), 6)
                    ' Hex drops leading zeros, so the digits are padded back to six with zeros
                    ' (the project's Right gives Nothing for a shorter text) before the alpha is
                    ' prefixed. The alpha here is ccTransparency ("FF", opaque), not the layer's
                    ' transparency.
                    Select Case Len(sFillColor)
                        Case Is = 6
                            sFillColor = ccTransparency & sFillColor
                    End Select
                    Select Case Len(sLineColor)
                        Case Is = 6
                            sLineColor = ccTransparency & sLineColor
                    End Select

                    PrintLine(1, "  <Style>")
                    PrintLine(1, "    <LineStyle>")
                    PrintLine(1, "      <color>" & sLineColor & "</color>")
                    PrintLine(1, "      <width> 1 </width>")
                    PrintLine(1, "    </LineStyle>")
                    PrintLine(1, "    <PolyStyle>")
                    PrintLine(1, "      <color>" & sFillColor & "</color>")
                    PrintLine(1, "    </PolyStyle>")
                    PrintLine(1, "  </Style>")
                    PrintLine(1, "  <MultiGeometry>")

                    Dim pQryFilter As IQueryFilter
                    pQryFilter = New QueryFilter

                    ' VarType 8 is a string variant. String values are quoted with embedded
                    ' apostrophes doubled, so O'Neil becomes 'O''Neil'; other types are compared
                    ' unquoted, as in CODE = 5.
                    If lFieldType = 8 Then
                        pQryFilter.WhereClause = sCategoryField & " = " & "'" & Replace(sValueName, "'", "''") & "'"
                    Else
                        pQryFilter.WhereClause = sCategoryField & " = " & sValueName
                    End If

                    ' Each class runs its own search, so a feature matching no class is never
                    ' written.
                    pFeatCursor = pClass.Search(pQryFilter, False)

                    pFeature = pFeatCursor.NextFeature
                    Dim bFirstPoly As Boolean
                    Dim pPolyColl As ISegmentCollection

                    While Not pFeature Is Nothing

                        'Stepping ProgressBar and displaying info
                        m_pForm.pbar.Increment(1)

                        pGeometryColl = pFeature.Shape
                        pZAware = CType(pFeature.ShapeCopy, IZAware)

                        If pZAware.ZAware Then
                            If pZAware.ZSimple Then
                                bIsZAware = True
                            Else
                                bIsZAware = False
                            End If
                        Else
                            bIsZAware = False
                        End If
                        PrintLine(1, "    <Polygon>")
                        If bIsZAware Then
                            PrintLine(1, "      <extrude>1</extrude>")
                        Else
                            PrintLine(1, "      <extrude>0</extrude>")
                        End If
                        If bIsZAware Then
                            PrintLine(1, "      <altitudeMode>absolute</altitudeMode>")
                        Else
                            PrintLine(1, "      <altitudeMode>clampedToGround</altitudeMode>")
                        End If
                        ' Ring handling from here on mirrors Polygon2KMZ: a later exterior ring
                        ' starts a new Polygon, and interior rings attach to the open one.
                        bFirstPoly = True

                        For i = 0 To pGeometryColl.GeometryCount - 1
                            pPolyColl = pGeometryColl.Geometry(i)
                            pRing = pPolyColl
                            bIsExteriorRing = pRing.IsExterior

                            If bIsExteriorRing Then
                                If bFirstPoly Then
                                    PrintLine(1, "    <outerBoundaryIs>")
                                    bFirstPoly = False
                                Else
                                    PrintLine(1, "    </Polygon>")
                                    PrintLine(1, "    <Polygon>")
                                    PrintLine(1, "    <outerBoundaryIs>")

                                End If
                            Else
                                PrintLine(1, "    <innerBoundaryIs>")
                            End If

                            PrintLine(1, "    <LinearRing>")
                            PrintLine(1, "      <coordinates>")
                            For j = 0 To pPolyColl.SegmentCount - 1
                                If j = 0 Then
                                    'Accessing the Start (From) Coordinate of the Current Segment. So only do once per geometry at the start.
                                    pPoint = pPolyColl.Segment(j).FromPoint
                                    pPoint.Project(pSpatRef)
                                    X = pPoint.X
                                    Y = pPoint.Y
                                    If bIsZAware Then
                                        Z = pPoint.Z
                                    End If
                                    kmlString = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                                    PrintLine(1, kmlString)
                                End If

                                pPoint = pPolyColl.Segment(j).ToPoint
                                pPoint.Project(pSpatRef)
                                X = pPoint.X
                                Y = pPoint.Y
                                kmlString = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                                PrintLine(1, kmlString)
                            Next
                            PrintLine(1, "      </coordinates>")
                            PrintLine(1, "    </LinearRing>")

                            If bIsExteriorRing Then
                                PrintLine(1, "    </outerBoundaryIs>")
                            Else
                                PrintLine(1, "    </innerBoundaryIs>")
                            End If

                        Next
                        ' The next feature is fetched before the closing Polygon tag is printed;
                        ' the order does not change the output.
                        pFeature = pFeatCursor.NextFeature
                        PrintLine(1, "    </Polygon>")
                    End While
                    PrintLine(1, "  </MultiGeometry>")
                    PrintLine(1, "    </Placemark>")
                Next

                'Condition if Class is using class breaks values
            ElseIf TypeOf pGeoFLayr.Renderer Is IClassBreaksRenderer Then
                Dim pCBRend As IClassBreaksRenderer
                pCBRend = CType(pGeoFLayr.Renderer, IClassBreaksRenderer)
                Dim lVals As Integer
                Dim sValueName As String
                For lVals = 0 To pCBRend.BreakCount - 1
                    ' Break classes are named by their label and indexed by position, not by
                    ' value.
                    sValueName = pCBRend.Label(lVals)
                    Dim sCategoryField As String

                    Dim lCategoryFieldIndex As Integer
                    Dim lFieldType As Integer
                    sCategoryField = pCBRend.Field
                    lCategoryFieldIndex = pClass.Fields.FindField(sCategoryField)
                    lFieldType = pClass.Fields.Field(lCategoryFieldIndex).VarType

                    ' The lower bound is MinimumBreak for the first class and the previous break
                    ' otherwise. Bounds are held as Single and printed with InvariantCulture so
                    ' the query uses a period decimal.
                    Dim dLowerBreak As Single
                    Dim dUpperBreak As Single
                    If lVals = 0 Then
                        dLowerBreak = pCBRend.MinimumBreak
                    Else
                        dLowerBreak = pCBRend.Break(lVals - 1)
                    End If
                    dUpperBreak = pCBRend.Break(lVals)
                    PrintLine(1, "  <Placemark>")
                    PrintLine(1, "  <name>" & System.Security.SecurityElement.Escape(sValueName) & "</name>")

                    'Getting back color
                    Dim pFillSymb As IFillSymbol
                    Dim pFillColor As IColor
                    Dim pLineColor As IColor
                    ' Class-breaks symbols are looked up by class index, unlike unique-value
                    ' symbols, which are looked up by value.
                    pFillSymb = pCBRend.Symbol(lVals)
                    pFillColor = pFillSymb.Color
                    pLineColor = pFillSymb.Outline.Color

                    ' Same padding and alpha rule as in the unique-value branch above.
                    sFillColor = Right("00000" & Hex(pFillColor.RGB), 6)
                    sLineColor = Right("00000" & Hex(pLineColor.RGB), 6)
                    Select Case Len(sFillColor)
                        Case Is = 6
                            sFillColor = ccTransparency & sFillColor
                    End Select
                    Select Case Len(sLineColor)
                        Case Is = 6
                            sLineColor = ccTransparency & sLineColor
                    End Select

                    PrintLine(1, "  <Style>")
                    PrintLine(1, "    <LineStyle>")
                    PrintLine(1, "      <color>" & sLineColor & "</color>")
                    PrintLine(1, "      <width> 1 </width>")
                    PrintLine(1, "    </LineStyle>")
                    PrintLine(1, "    <PolyStyle>")
                    PrintLine(1, "      <color>" & sFillColor & "</color>")
                    PrintLine(1, "    </PolyStyle>")
                    PrintLine(1, "  </Style>")
                    PrintLine(1, "  <MultiGeometry>")

                    Dim pQryFilter As IQueryFilter
                    pQryFilter = New QueryFilter

                    ' The first class includes its lower bound and later classes exclude it, so a
                    ' value equal to a break falls in exactly one class. With minimum 0 and breaks
                    ' 10 and 20, class 0 queries >= 0 and <= 10, and class 1 queries > 10 and <=
                    ' 20.
                    If lVals = 0 Then
                        pQryFilter.WhereClause = sCategoryField & " >= " & dLowerBreak.ToString(System.Globalization.CultureInfo.InvariantCulture) & " and " & sCategoryField & " <= " & dUpperBreak.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        pQryFilter.WhereClause = sCategoryField & " > " & dLowerBreak.ToString(System.Globalization.CultureInfo.InvariantCulture) & " and " & sCategoryField & " <= " & dUpperBreak.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    End If

                    pFeatCursor = pClass.Search(pQryFilter, False)

                    pFeature = pFeatCursor.NextFeature
                    Dim bFirstPoly As Boolean
                    Dim pPolyColl As ISegmentCollection

                    While Not pFeature Is Nothing

                        'Stepping ProgressBar and displaying info
                        m_pForm.pbar.Increment(1)

                        pGeometryColl = pFeature.Shape
                        PrintLine(1, "    <Polygon>")
                        If bIsZAware Then
                            PrintLine(1, "      <extrude>1</extrude>")
                        Else
                            PrintLine(1, "      <extrude>0</extrude>")
                        End If
                        If bIsZAware Then
                            PrintLine(1, "      <altitudeMode>absolute</altitudeMode>")
                        Else
                            PrintLine(1, "      <altitudeMode>clampedToGround</altitudeMode>")
                        End If
                        bFirstPoly = True

                        For i = 0 To pGeometryColl.GeometryCount - 1
                            pPolyColl = pGeometryColl.Geometry(i)
                            pRing = pPolyColl
                            bIsExteriorRing = pRing.IsExterior

                            If bIsExteriorRing Then
                                If bFirstPoly Then
                                    PrintLine(1, "    <outerBoundaryIs>")
                                    bFirstPoly = False
                                Else
                                    PrintLine(1, "    </Polygon>")
                                    PrintLine(1, "    <Polygon>")
                                    PrintLine(1, "    <outerBoundaryIs>")

                                End If
                            Else
                                PrintLine(1, "    <innerBoundaryIs>")
                            End If

                            PrintLine(1, "    <LinearRing>")
                            PrintLine(1, "      <coordinates>")
                            For j = 0 To pPolyColl.SegmentCount - 1
                                If j = 0 Then
                                    'Accessing the Start (From) Coordinate of the Current Segment. So only do once per geometry at the start.
                                    pPoint = pPolyColl.Segment(j).FromPoint
                                    pPoint.Project(pSpatRef)
                                    X = pPoint.X
                                    Y = pPoint.Y
                                    If bIsZAware Then
                                        Z = pPoint.Z
                                    End If
                                    kmlString = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                                    PrintLine(1, kmlString)
                                End If

                                pPoint = pPolyColl.Segment(j).ToPoint
                                pPoint.Project(pSpatRef)
                                X = pPoint.X
                                Y = pPoint.Y
                                kmlString = String.Format(System.Globalization.CultureInfo.InvariantCulture, "        {0},{1},{2}", X, Y, Z)
                                PrintLine(1, kmlString)
                            Next
                            PrintLine(1, "      </coordinates>")
                            PrintLine(1, "    </LinearRing>")

                            If bIsExteriorRing Then
                                PrintLine(1, "    </outerBoundaryIs>")
                            Else
                                PrintLine(1, "    </innerBoundaryIs>")
                            End If

                        Next
                        pFeature = pFeatCursor.NextFeature
                        PrintLine(1, "    </Polygon>")
                    End While
                    PrintLine(1, "  </MultiGeometry>")
                    PrintLine(1, "    </Placemark>")
                Next
            End If

            ' The Folder closes after every class Placemark, including the case where no class was
            ' written.
            PrintLine(1, "</Folder>")
            PrintLine(1, "</kml>")

            FileSystem.FileClose(1)
            m_pForm.pbar.Value = 0
            Return True

        Catch ex As Exception
            MsgBox("Failed to export layer to KML:" & vbLf & ex.ToString, MsgBoxStyle.OkOnly + MsgBoxStyle.DefaultButton1, "TelnoVik")
            FileSystem.FileClose(1)
        Finally
            If Not pFeatCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        End Try

    End Function

#End Region

#Region "Raster to GE KMZ"
    ''' <summary>
    ''' Formats a color long as six hex digits by left-padding the Hex output with zeros: 255
    ''' becomes 0000FF and 33023 becomes 0080FF. Values that already have six digits pass through
    ''' unchanged.
    ''' </summary>
    Private Function ESRIColor2SystemColor(ByVal lRGBColor As Integer) As String

        Dim sColor As String

        Try
            sColor = Hex(Convert.ToInt32(lRGBColor))
            Select Case Len(sColor)
                Case 5
                    sColor = "0" & sColor
                Case 4
                    sColor = "00" & sColor
                Case 3
                    sColor = "000" & sColor
                Case 2
                    sColor = "0000" & sColor
                Case 1
                    sColor = "00000" & sColor
            End Select
            Return sColor
        Catch ex As Exception
            sColor = "0000FF"
        End Try
    End Function
    ''' <summary>
    ''' Writes a GroundOverlay KML that drapes the named image over pEnvelope's box. The envelope's
    ''' coordinates are printed directly as north, south, east and west, so the envelope must
    ''' already be in geographic degrees. Returns True after closing file 1; an exception closes the
    ''' file and returns False.
    ''' </summary>
    Private Function CreateRasterKML(ByVal sRasterKML As String, ByVal sImageFullName As String, ByVal pEnvelope As IEnvelope, ByVal pMap As IMap) As Boolean

        Dim sLayerName As String
        Dim sImageFile As String

        Try
            sLayerName = System.IO.Path.GetFileNameWithoutExtension(sRasterKML)
            ' Only the file name is kept for the href, so a client resolves the image relative to
            ' the KML, for example beside it in the same archive.
            sImageFullName = System.IO.Path.GetFileName(sImageFullName)
            FileSystem.FileOpen(1, sRasterKML, OpenMode.Output)
            PrintLine(1, "<?xml version=""1.0"" encoding=""UTF-8""?>")
            PrintLine(1, "<kml xmlns=""http://earth.google.com/kml/2.0"">")
            PrintLine(1, "<GroundOverlay>")
            PrintLine(1, "  <name>" & System.Security.SecurityElement.Escape(sLayerName) & "</name>")
            PrintLine(1, "  <description>" & System.Security.SecurityElement.Escape(sLayerName) & "</description>")
            PrintLine(1, "  <LookAt>")
            ' The camera looks at the envelope's east and south edges from ccRange away.
            PrintLine(1, "    <longitude>" & pEnvelope.XMax.ToString(System.Globalization.CultureInfo.InvariantCulture) & "</longitude>")
            PrintLine(1, "    <latitude>" & pEnvelope.YMin.ToString(System.Globalization.CultureInfo.InvariantCulture) & "</latitude>")
            PrintLine(1, "    <range>" & ccRange & "</range>")
            PrintLine(1, "    <tilt></tilt>")
            PrintLine(1, "    <heading></heading>")
            PrintLine(1, "  </LookAt>")
            ' A fixed overlay color is written for every raster, independent of the layer.
            PrintLine(1, "  <color>a3ffffff</color>")
            PrintLine(1, "  <Icon>")
            PrintLine(1, "    <href>" & System.Security.SecurityElement.Escape(sImageFullName) & "</href>")
            PrintLine(1, "    <viewBoundScale>0.75</viewBoundScale>")
            PrintLine(1, "  </Icon>")
            PrintLine(1, "  <LatLonBox>")
            PrintLine(1, "    <north>" & pEnvelope.YMax.ToString(System.Globalization.CultureInfo.InvariantCulture) & "</north>")
            PrintLine(1, "    <south>" & pEnvelope.YMin.ToString(System.Globalization.CultureInfo.InvariantCulture) & "</south>")
            PrintLine(1, "    <east>" & pEnvelope.XMax.ToString(System.Globalization.CultureInfo.InvariantCulture) & "</east>")
            PrintLine(1, "    <west>" & pEnvelope.XMin.ToString(System.Globalization.CultureInfo.InvariantCulture) & "</west>")
            PrintLine(1, "  </LatLonBox>")
            PrintLine(1, "</GroundOverlay>")
            PrintLine(1, "</kml>")
            FileSystem.FileClose(1)
            Return True
        Catch ex As Exception
            FileSystem.FileClose(1)
        End Try
    End Function

    ''' <summary>
    ''' Runs the geoprocessing ProjectRaster tool from the management toolbox through a late-bound
    ''' GpDispatch object. It reprojects the layer's source file to WGS 1984 geographic with NEAREST
    ''' resampling and returns the output path from MiscUtil.GetOutputRasterName. Failures show the
    ''' exception and both paths and return Nothing; the COM objects are released in Finally.
    ''' </summary>
    Private Function ProjectRaster(ByVal pRasterLayer As IRasterLayer) As String
        Dim objGPDispatch As Object
        Dim pGPUtil As IGPUtilities
        Dim sInRaster As String
        Dim sOutRaster As String

        Try
            objGPDispatch = CreateObject("esriGeoprocessing.GpDispatch.1")
            objGPDispatch.Toolbox = "management"
            pGPUtil = New GPUtilities
            Dim pGridWgs84 As String
            Dim pGeoDataset As IGeoDataset
            Dim pGridCurrentSpatRef As ISpatialReference

            ' The target coordinate system is passed as text: a WGS 1984 GEOGCS definition
            ' followed by further numeric fields in the tool's spatial-reference string form.
            pGridWgs84 = "GEOGCS['GCS_WGS_1984',DATUM['D_WGS_1984',SPHEROID['WGS_1984',6378137.0,298.257223563]]," _
                    & "PRIMEM['Greenwich',0.0],UNIT['Degree',0.0174532925199433]];" _
                    & "-10000.000000 -10000.000000 100000.000000;0.000000 100000.000000;0.000000 100000.000000"
            'Check if it is a grid dataset and get its spatial reference. 
            pGeoDataset = CType(pRasterLayer, IGeoDataset)
            pGridCurrentSpatRef = pGeoDataset.SpatialReference
            ' The input is the raster's file path on disk, so only file-based raster layers can be
            ' fed to the tool.
            sInRaster = pRasterLayer.FilePath
            sOutRaster = MiscUtil.GetOutputRasterName()
            Dim sLine As String = sInRaster & " " & sOutRaster & " " & pGridWgs84
            System.Diagnostics.Debug.WriteLine(sLine)
            ' Late-bound call, so its arguments are checked only at run time. The order is input,
            ' output, coordinate system, resampling method, and an empty final argument.
            objGPDispatch.ProjectRaster(sInRaster, sOutRaster, pGridWgs84, "NEAREST", "")
            Return sOutRaster
        Catch ex As Exception
            MsgBox(ex.ToString)
            MsgBox(sInRaster & "  " & sOutRaster)
        Finally
            If Not pGPUtil Is Nothing Then
                MiscUtil.ReleaseComObject(pGPUtil)
                pGPUtil = Nothing
            End If

            If Not objGPDispatch Is Nothing Then
                MiscUtil.ReleaseComObject(objGPDispatch)
                pGPUtil = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Creates a geographic coordinate system from the given factory code and passes it to
    ''' ExportToESRISpatialReference, showing sWkt in a message box. Any exception returns an empty
    ''' string.
    ''' </summary>
    Private Function GetProjectionString(ByVal iSpatialRef As Integer) As String
        Dim pSpatRefF2 As ISpatialReferenceFactory2
        Dim pSpatRef As IGeographicCoordinateSystem
        Dim pESRISpatRef As IESRISpatialReference
        Dim sWkt As String

        Try
            pSpatRefF2 = New SpatialReferenceEnvironment
            pSpatRef = pSpatRefF2.CreateGeographicCoordinateSystem(iSpatialRef)

            pESRISpatRef = pSpatRef
            Dim lBytesWritten As Integer
            pESRISpatRef.ExportToESRISpatialReference(CLng(sWkt), lBytesWritten)
            MsgBox(sWkt)
        Catch
            Return ""
        End Try
    End Function

#End Region

#Region "MenuOptions"

    ''' <summary>
    ''' Raised by the dialog while it is shown modally. It stores the chosen layers and the dialog's
    ''' output folder, then calls Layer2KMZ, which reads both; exceptions are swallowed.
    ''' </summary>
    Private Sub m_pForm_SelectedLayers(ByRef pLayerCol As System.Collections.Hashtable) Handles m_pForm.SelectedLayers

        Try
            ' pLayerCol is ByRef, but only the reference is kept, so the hashtable the dialog
            ' passed is the one Layer2KMZ iterates.
            m_pLayerHashtable = pLayerCol
            m_sFileLocation = m_pForm.KMLFileLocation

            Call Layer2KMZ()

        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Packs &lt;sDir&gt;\&lt;sKMLFilename&gt; into &lt;sDir&gt;\&lt;sKMZName&gt;.zip, deletes the
    ''' KML, replaces any existing .kmz of that name, and renames the zip to .kmz, returning the
    ''' full path. For example, C:\Temp, Roads and Roads.kml give C:\Temp\Roads.kmz. Any failure
    ''' returns Nothing, which Layer2KMZ treats as no output.
    ''' </summary>
    Private Function ZipKML(ByVal sDir As String, ByVal sKMZName As String, ByVal sKMLFilename As String) As String

        Dim pZip As IZipArchive
        Dim sKMLFullname As String
        Dim sZipFullname As String
        Dim sKMZFullname As String
        Dim pFileInfo As System.IO.FileInfo

        Try
            'Setup the objects
            pZip = New ZipArchive

            'Get the full name and path for the kml and zip.
            sKMLFullname = System.IO.Path.Combine(sDir, sKMLFilename)
            sZipFullname = sKMZName & ".zip"
            sKMZFullname = sKMZName & ".kmz"
            sZipFullname = System.IO.Path.Combine(sDir, sZipFullname)
            sKMZFullname = System.IO.Path.Combine(sDir, sKMZFullname)

            'Create the Zip archive and then add the file to it and then close the file
            pZip.CreateArchive(sZipFullname)
            pZip.AddFile(sKMLFullname)
            ' CloseArchive finishes the zip before the files it refers to are deleted or moved.
            pZip.CloseArchive()

            'Delete the KML file
            pFileInfo = New System.IO.FileInfo(sKMLFullname)
            If pFileInfo.Exists Then
                pFileInfo.Delete()
            End If

            'Delete the current file with the same basic name
            pFileInfo = New System.IO.FileInfo(sKMZFullname)
            ' File.Move throws if the target already exists, so an older KMZ with the same name is
            ' deleted first.
            If pFileInfo.Exists Then
                pFileInfo.Delete()
            End If

            'Rename the zip file, this will make it a kmz file.
            System.IO.File.Move(sZipFullname, sKMZFullname)
            ' DoEvents lets the dialog repaint between layers.
            Windows.Forms.Application.DoEvents()
            Return sKMZFullname

        Catch ex As Exception

        Finally
            pZip = Nothing
            pFileInfo = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Same packaging as ZipKML, except that it adds both the KML and the image, takes full paths
    ''' for them, and deletes both sources after zipping. Returns the .kmz path, or Nothing on
    ''' failure.
    ''' </summary>
    Private Function ArchiveRasterKML(ByVal sDir As String, ByVal sLayername As String, ByVal sKMLFilename As String, ByVal sRasterImage As String) As String

        Dim pZip As IZipArchive
        Dim sKMLFullname As String
        Dim sZipFullname As String
        Dim sKMZFullname As String
        Dim pFileInfo As System.IO.FileInfo

        Try
            'Setup the objects
            pZip = New ZipArchive

            'Get the full name and path for the kml and zip.
            sZipFullname = sLayername & ".zip"
            sKMZFullname = sLayername & ".kmz"
            sZipFullname = System.IO.Path.Combine(sDir, sZipFullname)
            sKMZFullname = System.IO.Path.Combine(sDir, sKMZFullname)

            'Create the Zip archive and then add the file to it and then close the file
            pZip.CreateArchive(sZipFullname)
            pZip.AddFile(sKMLFilename)
            pZip.AddFile(sRasterImage)
            pZip.CloseArchive()

            'Delete the KML file
            pFileInfo = New System.IO.FileInfo(sKMLFilename)
            If pFileInfo.Exists Then
                pFileInfo.Delete()
            End If

            'Delete the raster file
            pFileInfo = New System.IO.FileInfo(sRasterImage)
            If pFileInfo.Exists Then
                pFileInfo.Delete()
            End If

            'Delete the current file with the same basic name
            pFileInfo = New System.IO.FileInfo(sKMZFullname)
            If pFileInfo.Exists Then
                pFileInfo.Delete()
            End If

            'Rename the zip file, this will make it a kmz file.
            System.IO.File.Move(sZipFullname, sKMZFullname)
            Return sKMZFullname

        Catch ex As Exception

        Finally
            pZip = Nothing
            pFileInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Renders the document's active view into a BMP at sExportFileName covering VisibleBounds,
    ''' then makes its background transparent. Both resolutions are set to 96, replacing
    ''' iOutputResolution, so the scale factor 96/96 is 1 and an 800 by 600 export frame yields 800
    ''' by 600 pixels. Returns False on any exception.
    ''' </summary>
    Private Function ExportActiveView(ByVal sExportFileName As String,
                                      ByVal iOutputResolution As Integer,
                                      ByVal VisibleBounds As ESRI.ArcGIS.Geometry.IEnvelope) As Boolean

        Try
            Dim pMXDoc As IMxDocument
            Dim pAV As IActiveView
            Dim pExport As IExport
            Dim hDC As Long
            Dim lScreenResolution As Integer
            Dim pExportframe As ESRI.ArcGIS.esriSystem.tagRECT
            Dim pExportPolygon As IEnvelope

            pMXDoc = m_pMXDoc
            pAV = pMXDoc.ActiveView


            'Set the file export properties
            pExport = New ExportBMP
            pExport.ExportFileName = sExportFileName

            lScreenResolution = 96
            iOutputResolution = 96

            'Set the export resolution
            pExport.Resolution = iOutputResolution

            'Set the Pixel Bounds
            pExportframe.left = 0
            pExportframe.top = 0
            pExportframe.right = pAV.ExportFrame.right * (iOutputResolution / lScreenResolution)
            pExportframe.bottom = pAV.ExportFrame.bottom * (iOutputResolution / lScreenResolution)

            'Set the Pixel Bounds of the export
            pExportPolygon = New Envelope
            pExportPolygon.PutCoords(pExportframe.left, pExportframe.top, pExportframe.right, pExportframe.bottom)
            pExport.PixelBounds = pExportPolygon

            ' StartExporting returns the device context that Output draws into. FinishExporting
            ' and Cleanup then follow, in that order, before the file is post-processed.
            hDC = pExport.StartExporting
            pAV.Output(CInt(hDC), CInt(pExport.Resolution), pExportframe, VisibleBounds, Nothing)
            pExport.FinishExporting()
            pExport.Cleanup()

            ' Runs after Cleanup so the exported file is complete before it is reopened as a
            ' bitmap.
            MakeBackgroundTransparent(sExportFileName)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Treats the color of pixel (1,1) as the background, makes every pixel of that color
    ''' transparent, and overwrites the file. The copy is made inside Using so the source Bitmap
    ''' releases its hold on the file before the delete. Images smaller than 2 by 2 pixels throw in
    ''' GetPixel and are left unchanged, since all exceptions are swallowed.
    ''' </summary>
    Private Function MakeBackgroundTransparent(ByVal sExportFileName As String) As Boolean
        Try
            Dim pBitMap As System.Drawing.Bitmap
            Using pSource As New System.Drawing.Bitmap(sExportFileName)
                pBitMap = New System.Drawing.Bitmap(pSource)
            End Using
            Dim pColor As System.Drawing.Color = pBitMap.GetPixel(1, 1)
            pBitMap.MakeTransparent(pColor)
            If System.IO.File.Exists(sExportFileName) Then
                System.IO.File.Delete(sExportFileName)
            End If
            pBitMap.Save(sExportFileName)
            pBitMap.Dispose()
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Builds a raster layer from a file path; an exception leaves the result Nothing.
    ''' </summary>
    Private Function GetRasterLayer(ByVal sFullRasterName As String) As IRasterLayer

        Try
            Dim pRasterLayer As IRasterLayer

            pRasterLayer = New RasterLayer
            pRasterLayer.CreateFromFilePath(sFullRasterName)

            Return pRasterLayer

        Catch ex As Exception
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Creates a map named sMapName, adds it to the document, places a frame for it on the page
    ''' layout at 0,0 to 5,5 page units, and makes the new map the active view. Returns Nothing on
    ''' failure.
    ''' </summary>
    Private Function AddNewMap(ByVal pMxDoc As IMxDocument, ByVal sMapName As String) As IMap

        Try

            Dim pMaps As IMaps
            Dim pNewMap As IMap
            Dim pMapFrame As IMapFrame
            Dim pElement As IElement
            Dim pElementProps As IElementProperties
            Dim pMapFrameEnv As IEnvelope
            Dim pGraphicsCont As IGraphicsContainer

            'Create a new Map Object
            pMaps = pMxDoc.Maps
            pNewMap = pMaps.Create
            pMaps.Add(pNewMap)
            pNewMap.Name = sMapName
            ' UpdateContents refreshes the table of contents so the new map appears before its
            ' frame is added.
            pMxDoc.UpdateContents()

            'Create a Map Frame Object (which can be resized or repositioned, unlike a map)
            pMapFrame = New MapFrame
            pMapFrame.Map = pNewMap
            pElement = pMapFrame
            pElementProps = pElement
            pElementProps.Name = sMapName

            pMapFrameEnv = New Envelope
            pMapFrameEnv.PutCoords(0, 0, 5, 5)

            pElement.Geometry = pMapFrameEnv

            'Draw the new Map Frame
            pGraphicsCont = pMxDoc.PageLayout
            ' The second argument is the element's z-order value.
            pGraphicsCont.AddElement(pMapFrame, 0)

            ' Switching the active view to the new map makes later active-view calls draw it.
            pMxDoc.ActiveView = pNewMap

            Return pNewMap

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Removes the first map whose name matches sMapName (case-insensitive), together with its
    ''' frame on the page layout, then refreshes the table of contents. If the matching map has no
    ''' frame, it exits without removing or refreshing; a name that matches nothing only refreshes.
    ''' </summary>
    Private Function RemoveMap(ByVal sMapName As String)

        Try
            Dim pMxDoc As IMxDocument
            Dim pMaps As IMaps
            Dim pMap As IMap
            Dim i As Integer
            Dim pGraphicsCont As IGraphicsContainer
            Dim pFrameElement As IFrameElement
            Dim pContentsView As IContentsView

            'Step through and Remove the Maps specified in the List.
            pMxDoc = m_pMXDoc
            pGraphicsCont = pMxDoc.PageLayout
            pMaps = pMxDoc.Maps
            For i = 0 To pMaps.Count - 1
                pMap = pMaps.Item(i)
                If UCase(pMap.Name) = UCase(sMapName) Then
                    pFrameElement = pGraphicsCont.FindFrame(pMap)
                    If pFrameElement Is Nothing Then
                        Exit Function
                    End If

                    'Remove it from the Page Layout
                    pGraphicsCont.DeleteElement(pFrameElement)
                    'Remove it from the Maps
                    pMaps.Remove(pMap)
                    ' Exit For right after Remove keeps the loop from indexing past the end of the
                    ' shrunken Maps collection.
                    Exit For
                End If
            Next

            'Refresh PageLayout and TOC
            m_pMXDoc.UpdateContents()
            ' The current contents view is refreshed with the updated Maps collection so the
            ' removed map disappears from the table of contents.
            pContentsView = m_pMXDoc.CurrentContentsView
            pContentsView.Refresh(pMaps)

        Catch ex As Exception
        End Try

    End Function

#End Region

End Class
