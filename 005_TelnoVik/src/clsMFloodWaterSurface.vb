' Provides an ArcMap command that builds water-surface TINs from cross-section cutline elevations
' stored in a project geodatabase, one TIN per selected hydraulic profile. A click checks that the
' document is saved, the analysis is set up and terrain exists, then runs the main routine. That
' routine loads the shared feature classes once, shows a profile dialog whose event fills the
' selected-profile table, and loops over those profiles. Each profile gets a plain TIN and, when a
' storage-area layer exists, a second TIN with hardened bounding-polygon edges and storage areas
' clipped in. A success flag set by the TIN builders decides whether the profile row is marked
' processed and the TIN is added to a map.
Imports System.IO

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApFramework
Imports TelnoVik.GeoRasNetConfig

''' <summary>
''' Exposed as a COM class so ArcMap can create it; the three identifiers below are passed to this
''' attribute and must stay fixed once registered.
''' </summary>
<ComClass(clsMFloodWaterSurface.ClassId, clsMFloodWaterSurface.InterfaceId, clsMFloodWaterSurface.EventsId)> _
Public Class clsMFloodWaterSurface
    Inherits BaseCommand

    Public Const ClassId As String = "CEB072B7-A420-447C-BF16-12D3F632EDB3"
    Public Const InterfaceId As String = "BBD00CA8-8B20-493C-A187-CB322BEAF710"
    Public Const EventsId As String = "18EB6BBD-8D1E-4C18-84BE-EE43AAE3F5CB"

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pUtils As ApUtilsGen = New ApUtilsGen
    Private m_pBitmap As System.Drawing.Image
    ''' <summary>
    ''' Declared WithEvents so its SelectedProfiles event reaches the handler below; OnClick
    ''' disposes and recreates it on every click.
    ''' </summary>
    Private WithEvents m_pFrmProfileSelect As frmProfileSelect
    ''' <summary>
    ''' Filled only by the dialog's SelectedProfiles event; its values are the profile names that
    ''' the main routine loops over.
    ''' </summary>
    Private m_pSelectedProfiles As Hashtable
    ''' <summary>
    ''' Reset to False before the dialog opens and set True only by the event, so closing the dialog
    ''' without raising that event skips all processing.
    ''' </summary>
    Private m_bDlgOK As Boolean
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Written by both TIN builders and read after them in the profile loop; when storage areas
    ''' exist, the second builder's outcome is the one that counts.
    ''' </summary>
    Private m_bWaterTinGenerated As Boolean
    ''' <summary>
    ''' Column of the profile table whose value, prefixed with "t ", becomes the TIN layer's display
    ''' name.
    ''' </summary>
    Private Const ccAlias As String = "Description"

    Private Const m_sTitle As String = "Water Surface Generation"
    Private Const c_sModuleFileName As String = "C:\Programs\TelnoVik\Src\ArcMap\GeoRASTools\clsMFloodWaterTIN.cls"
    ''' <summary>
    ''' Copied from the dialog check boxes after it closes; they decide whether a TIN layer is added
    ''' and whether it starts visible.
    ''' </summary>
    Private m_bAddLayers As Boolean
    Private m_bDrawLayers As Boolean
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Set in OnClick before the main routine runs; the storage-area builder writes progress text
    ''' to it, so it must be assigned first.
    ''' </summary>
    Private m_pSbar As IStatusBar


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Adds the class to the ArcMap commands component category when the assembly is registered for
    ''' COM, so it appears in the command list; Unreg removes it again.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register
        MxCommands.Register(regKey)

    End Sub
#End Region


#Region "COM Unregistration Function(s)"
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister
        MxCommands.Unregister(regKey)

    End Sub
#End Region

    ''' <summary>
    ''' Sets the BaseCommand captions from the one title constant; the name also serves as the
    ''' command's unique id, so changing the title changes that id. Failures are shown in a message
    ''' instead of being thrown out of the constructor.
    ''' </summary>
    Sub New()
        Try
            m_caption = m_sTitle
            m_category = "GeoRasNet"
            m_message = m_sTitle
            m_toolTip = m_sTitle
            m_name = m_sTitle   'unique id, non-localizable (e.g. "MyCategory_MyCommand")
            m_pFrmProfileSelect = New frmProfileSelect

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")

        Finally
        End Try
    End Sub

   ''' <summary>
   ''' Only acts when hooked into ArcMap; under any other host m_pApp stays Nothing, and Enabled and
   ''' OnClick both read it.
   ''' </summary>
   Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook

                '' ''get a reference to the current map document
                m_pMXDoc = m_pApp.Document

                '1. Initialize ArcGISExt
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Each click starts from fresh state: config is reloaded, the helper and dialog are recreated,
    ''' and the document and focus map are re-read in case they changed since OnCreate. Guards then
    ''' stop early, in order, for an unsaved document, a missing analysis name, or no terrain.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            TelnoVik.GeoRasNetConfig.g_velIceProfiles = False
            '1. Initialize ArcGISExt
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            m_pUtils = New ApUtilsGen
            ' The previous dialog is disposed before a new one is made; the Finally block disposes
            ' it too, so each click owns exactly one instance.
            If Not m_pFrmProfileSelect Is Nothing Then
                m_pFrmProfileSelect.Dispose()
            End If
            m_pFrmProfileSelect = New frmProfileSelect

            '' ''get a reference to the current map document
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            Dim bIsDocSaved As Boolean
            bIsDocSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)

            '' ''if user decided not to save the project then quit
            If bIsDocSaved = False Then
                Exit Sub
            End If

            ' GetStatusBar
            m_pSbar = m_pApp.StatusBar

            If Len(TelnoVik.GeoRasNetConfig.g_sAnalysisName) = 0 Then
                MsgBox("Please setup analysis for post-processing first!", vbOKOnly, "RAS Postprocessing")
                Exit Sub
            End If

            ' Terrain counts as present if either a TIN path or a terrain tile class is set; the
            ' tool stops only when both are missing.
            If Trim(GeoRasNetConfig.g_sTINFullName) = "" And GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                MsgBox("This tool can not work without the terrain." & vbLf & "If needed, use the ArcGIS interface to create water surface.", vbOKOnly, "Generate Water Surface")
                Exit Sub
            End If

            m_pFrmProfileSelect.MyApp = m_pApp
            m_pFrmProfileSelect.FormCaption = "Water Surface TIN"
            ' Config is loaded again here only if the XML has not loaded, as a second attempt
            ' after the earlier initConfig call.
            If g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            ' Looks up the help topic for the FloodWaterTIN function in the config; an empty
            ' result falls back to the command caption on the next line.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam( _
                      ApConfig.ConfigNodeName(""), _
                      "FloodWaterTIN", _
                      ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.MsgParamKey_HelpTopic), _
                      "", _
                      "")

            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            m_pFrmProfileSelect.FormHelpFilename = g_sHelpFileName
            m_pFrmProfileSelect.FormHelpTopic = m_sHelpTopic

            ' Runs the whole generation; it catches its own errors inside its Try, so exceptions
            ' reaching the Catch here come from the setup above.
            FloodWaterTINNoAPFrameWk()

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally
            'Close-up
            If Not m_pFrmProfileSelect Is Nothing Then
                m_pFrmProfileSelect.Dispose()
                m_pFrmProfileSelect = Nothing

            End If

        End Try
    End Sub

    ''' <summary>
    ''' Called by ArcMap to decide the button state. It looks up 3D Analyst and switches it on if
    ''' needed; only when that extension is not found does it warn and try Spatial Analyst,
    ''' returning False if that licence is unavailable or the extension is missing. m_enabled is
    ''' cleared, but the value returned is bRetVal.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            m_enabled = False  'disable button until document is opened

            Dim pExtConfig As IExtensionConfig
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If
            Dim bRetVal As Boolean
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    bRetVal = True
                Else
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    bRetVal = True
                End If
            Else
                MsgBox("Problems encountered activating 3D Analyst license.", vbCritical + vbApplicationModal, "Floodplain Delineation Using GRID")
                pExtConfig = m_pApp.FindExtensionByName("Spatial Analyst")
                If Not pExtConfig Is Nothing Then
                    If pExtConfig.State = esriExtensionState.esriESEnabled Then
                        bRetVal = True
                    Else
                        If pExtConfig.State = esriExtensionState.esriESDisabled Then
                            pExtConfig.State = esriExtensionState.esriESEnabled
                            bRetVal = True
                        Else
                            ' A Spatial Analyst state other than enabled, disabled or unavailable
                            ' leaves bRetVal at its default of False.
                            If pExtConfig.State = esriExtensionState.esriESUnavailable Then
                                MsgBox("Spatial Analyst license not available." & vbLf & "Process terminated.", vbCritical + vbApplicationModal, "Floodplain Delineation Using GRID")
                                bRetVal = False
                            Else
                            End If
                        End If
                    End If
                Else
                    MsgBox("Problems encountered activating Spatial Analyst license.", vbCritical + vbApplicationModal, "Floodplain Delineation Using GRID")
                End If
            End If
            Return bRetVal

        End Get

    End Property

    ''' <summary>
    ''' Builds one profile's TIN over the source class's extent, with every source feature's
    ''' vertices added as mass points and heights taken from the field named after the profile. The
    ''' spatial reference always comes from the shared cross-section class.
    ''' </summary>
    Private Sub CreateWSTin(ByVal pSrcFC As IFeatureClass, _
                            ByVal pClipFC As IFeatureClass, _
                            ByVal pWorkFC As IFeatureClass, _
                            ByVal sTINName As String, _
                            ByVal sProfileName As String)
        Try
            ' The flag is set before any check, so an early return because the TIN already exists
            ' leaves it True, and the caller then still marks the profile processed.
            m_bWaterTinGenerated = True

            Dim sProfileNameF As String = sProfileName
            Dim aField As ESRI.ArcGIS.Geodatabase.IField

            Dim pMxDoc As IMxDocument
            Dim pMap As IMap
            Dim pSRef As ISpatialReference
            Dim pGeoDataset As IGeoDataset
            pMxDoc = CType(m_pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pGeoDataset = CType(g_pXSectionFC, IGeoDataset)
            pSRef = pGeoDataset.SpatialReference

            If Not pSrcFC Is Nothing Then
                Dim pTin As ITin
                ' GetTinFromPath returns a TIN only if one already opens at this path; an existing
                ' TIN is kept and not rebuilt.
                pTin = GetTinFromPath(sTINName)
                If Not pTin Is Nothing Then
                    Exit Sub
                End If

                pGeoDataset = CType(pSrcFC, IGeoDataset)
                Dim pTable As ITable
                pTable = CType(pSrcFC, ITable)
                Dim pExtent As IEnvelope
                pExtent = pGeoDataset.Extent

                'create tin for water surface
                Dim pTinEdit As ITinEdit
                pTinEdit = New Tin
                pTinEdit.InitNew(pExtent)
                pTinEdit.SetSpatialReference(pSRef)

                Dim pFields As IFields
                pFields = pTable.Fields
                ' The field is matched by profile name, so the cutline class needs one elevation
                ' column per profile.
                aField = pFields.Field(pTable.FindField(sProfileNameF))
                pTinEdit.AddFromFeatureClass(pSrcFC, Nothing, aField, Nothing, esriTinSurfaceType.esriTinMassPoint)

                'save tin
                pTinEdit.SaveAs(sTINName)
                pTinEdit.StopEditing(True)
                pSRef = Nothing
                pExtent = Nothing
                aField = Nothing
                pFields = Nothing
                pTable = Nothing
                pGeoDataset = Nothing
                pTinEdit = Nothing
                m_bWaterTinGenerated = True
            Else
                MsgBox("XS CutLine features not found", vbCritical, "Water Surface TIN")
            End If
        Catch ex As Exception
            ' Any failure clears the flag, so the caller leaves the profile unprocessed and adds
            ' no layer.
            m_bWaterTinGenerated = False
            MsgBox("Failed to create water surface tin:" & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the storage-area variant for one profile. Cutline elevations go in as mass points,
    ''' the edges nearest each segment of the profile's bounding polygon are made hard, and storage
    ''' areas are then added as hard clip polygons valued by the profile field. Unlike CreateWSTin,
    ''' the flag starts False here, so every early exit counts as a failure.
    ''' </summary>
    Private Sub CreateWSTin_WithStorageArea(ByVal pSrcFC As IFeatureClass, _
                                            ByVal pClipFC As IFeatureClass, _
                                            ByVal pWorkFC As IFeatureClass, _
                                            ByVal sTINName As String, _
                                            ByVal sProfileName As String)
        Try
            m_bWaterTinGenerated = False

            Dim sProfileNameF As String = sProfileName
            Dim aField As ESRI.ArcGIS.Geodatabase.IField

            Dim pMxDoc As IMxDocument
            Dim pMap As IMap
            Dim pSRef As ISpatialReference
            Dim pGeoDataset As IGeoDataset
            pMxDoc = CType(m_pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pGeoDataset = CType(g_pXSectionFC, IGeoDataset)
            pSRef = pGeoDataset.SpatialReference

            If Not pSrcFC Is Nothing Then
                Dim pWS As IWorkspace
                ' Requires the source class to sit inside a feature dataset; that workspace is
                ' then searched by name for the storage-area and cutline classes.
                pWS = pSrcFC.FeatureDataset.Workspace
                Dim pFeatWS As IFeatureWorkspace
                pFeatWS = pWS

                Dim pTin As ITin
                pTin = GetTinFromPath(sTINName)
                ' An existing TIN at this path is kept; because the flag is still False at this
                ' point, the caller treats that profile as not generated.
                If Not pTin Is Nothing Then
                    Exit Sub
                End If

                pGeoDataset = CType(pSrcFC, IGeoDataset)
                Dim pTable As ITable
                pTable = CType(pSrcFC, ITable)
                Dim pFields As IFields
                pFields = pTable.Fields
                aField = pFields.Field(pTable.FindField(sProfileNameF))
                Dim pExtent As IEnvelope
                pExtent = pGeoDataset.Extent
                Dim pPolyFC As IFeatureClass
                Dim pChanFC As IFeatureClass
                Dim pXsFC As IFeatureClass
                ' Bounding polygons come from the shared global that the main routine loads.
                pPolyFC = g_pBoundaryFC
                pChanFC = m_pUtils.GetpFeatureClassInWorkspace(pFeatWS, "StorageAreas")
                pXsFC = m_pUtils.GetpFeatureClassInWorkspace(pFeatWS, "XSCutlines")

                If pPolyFC Is Nothing Then
                    MsgBox("Failed to find bounding polygon!", MsgBoxStyle.OkOnly, "TelnoVik")
                    Exit Sub
                End If

                'create tin for water surface
                Dim pTinEdit As ITinEdit
                pTinEdit = New Tin
                pTinEdit.InitNew(pExtent)
                pTinEdit.SetSpatialReference(pSRef)

                Dim aTinAdvanced As ITinAdvanced2
                Dim aTinEditEnd As ITinEdit
                aTinEditEnd = pTinEdit
                aTinAdvanced = pTinEdit

                m_pSbar.Message(0) = "Adding cutline to tin for profile " & sProfileName & " ..."
                pTinEdit.StartEditing()
                ' The cutline class is read again from the workspace by name, so the mass points
                ' come from XSCutlines whatever pSrcFC holds.
                pXsFC = m_pUtils.GetpFeatureClassInWorkspace(pFeatWS, "XSCutlines")
                aField = pXsFC.Fields.Field(pXsFC.FindField(sProfileName))
                pTinEdit.AddFromFeatureClass(pXsFC, Nothing, aField, Nothing, esriTinSurfaceType.esriTinMassPoint)

                Dim pQFltr As IQueryFilter
                pQFltr = New QueryFilterClass
                ' Single quotes are doubled for SQL; a profile named Q'100 gives Profile='Q''100'.
                pQFltr.WhereClause = "Profile='" & Replace(sProfileName, "'", "''") & "'"
                Dim pFcursor As IFeatureCursor
                ' Only the first polygon whose Profile value matches is read, and the cursor is
                ' released straight after that read.
                pFcursor = pPolyFC.Search(pQFltr, False)
                Dim pFeature As IFeature
                pFeature = pFcursor.NextFeature
                If Not pFcursor Is Nothing Then
                    MiscUtil.ReleaseComObject(pFcursor)
                    pFcursor = Nothing
                End If

                m_pSbar.Message(0) = "Turning tin edges at end points of cutlines along the bounding polygon to hard for profile " & sProfileName & " ..."

                Dim aPointCol As IPointCollection
                aTinAdvanced = pTinEdit
                ' ShapeCopy returns a separate geometry, so walking its vertices leaves the stored
                ' polygon untouched.
                aPointCol = pFeature.ShapeCopy
                Dim aStartPoint As IPoint
                Dim aEndPoint As IPoint
                Dim aPointColL As IPointCollection
                Dim aPolyLine As IPolyline
                Dim aPointTemp As IPoint
                Dim aHardEdge As Double

                Dim aCurve As ICurve
                Dim aTinEdge As ITinEdge

                Dim idx As Integer

                ' Walks consecutive vertex pairs; with 5 vertices idx runs from 0 to 3, giving
                ' four segments.
                For idx = 0 To aPointCol.PointCount - 2
                    aStartPoint = New ESRI.ArcGIS.Geometry.Point
                    aEndPoint = New ESRI.ArcGIS.Geometry.Point
                    aPointCol.QueryPoint(idx, aStartPoint)
                    aPointCol.QueryPoint(idx + 1, aEndPoint)
                    If Not aStartPoint Is Nothing And Not aEndPoint Is Nothing Then
                        aPolyLine = New Polyline
                        aPointColL = aPolyLine
                        aPointColL.AddPoint(aStartPoint)
                        aPointColL.AddPoint(aEndPoint)
                        ' Zero-length segments from repeated vertices are skipped, since they have
                        ' no midpoint to test.
                        If aPolyLine.Length > 0 Then
                            aCurve = aPolyLine
                            aPointTemp = New ESRI.ArcGIS.Geometry.Point
                            ' Takes the midpoint by distance along the segment; for a segment from
                            ' (0,0) to (10,0), length 10, the point at distance 5 is (5,0).
                            aCurve.QueryPoint(esriSegmentExtension.esriNoExtension, aPolyLine.Length / 2, False, aPointTemp)
                            aTinEdge = New TinEdge
                            ' The TIN edge nearest that midpoint is taken as the edge along the
                            ' boundary and made hard, so the triangulation keeps it as a
                            ' breakline.
                            aTinAdvanced.QueryNearestEdge(aPointTemp, aTinEdge, aHardEdge)
                            If Not aTinEdge.IsEmpty Then
                                pTinEdit.SetEdgeType(aTinEdge.Index, esriTinEdgeType.esriTinHardEdge)
                            End If
                        End If
                    End If
                    aStartPoint = Nothing
                    aEndPoint = Nothing
                    aPointColL = Nothing
                    aPolyLine = Nothing
                    aPointTemp = Nothing
                    aCurve = Nothing
                    aTinEdge = Nothing
                Next

                ' Storage areas come from the shared class set by the main routine; when that
                ' class is Nothing, the TIN is saved with cutlines and hard edges only.
                pChanFC = g_pStorAreaFC
                If Not pChanFC Is Nothing Then
                    m_pSbar.Message(0) = "Adding storage area as mass point to TIN for profile " & sProfileName & " ..."

                    Dim bProfFieldOk As Boolean
                    Dim fieldNum As Integer
                    fieldNum = pChanFC.FindField(sProfileName)
                    ' The profile field is checked for null elevations before anything is added;
                    ' if the check fails, the method returns with the flag False and the TIN
                    ' unsaved.
                    bProfFieldOk = MiscUtil.CheckNullElevations(pChanFC, fieldNum)
                    If Not bProfFieldOk Then
                        MsgBox("Storage Area layer has invalid or null elevation values, exiting!", vbOKOnly, "TelnoVik")
                        Exit Sub
                    End If

                    aField = pChanFC.Fields.Field(fieldNum)
                    ' Added as hard clip, so the storage polygons bound the surface, with their
                    ' profile field supplying the heights.
                    aTinEditEnd.AddFromFeatureClass(pChanFC, Nothing, aField, Nothing, esriTinSurfaceType.esriTinHardClip)
                End If
                ' aTinEditEnd refers to the same object as pTinEdit, so this saves the TIN built
                ' above.
                aTinEditEnd.SaveAs(sTINName)
                pTinEdit.StopEditing(True)

                pSRef = Nothing
                pExtent = Nothing
                aField = Nothing
                pFields = Nothing
                pTable = Nothing
                pGeoDataset = Nothing
                pTinEdit = Nothing
                m_bWaterTinGenerated = True
            Else
                MsgBox("XS CutLine features not found", vbCritical, "Water Surface TIN")
            End If
        Catch ex As Exception
            m_bWaterTinGenerated = False
            MsgBox("Failed to create water surface tin:" & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Raised by the dialog with the chosen profiles; it keeps the table and marks the dialog as
    ''' accepted, which the main routine checks after ShowDialog returns.
    ''' </summary>
    Private Sub m_pFrmProfileSelect_SelectedProfiles(ByRef pDict As System.Collections.Hashtable) Handles m_pFrmProfileSelect.SelectedProfiles
        m_pSelectedProfiles = pDict
        m_bDlgOK = True
    End Sub
    ''' <summary>
    ''' Main routine. On its first run it loads the geodatabase classes into shared globals and
    ''' copies the bounding polygons into a HOLDER class in RasResults; g_bImported skips that work
    ''' on later runs. It then requires at least one unprocessed profile, shows the dialog, and for
    ''' each chosen profile builds the TINs, marks the row processed and optionally adds a layer.
    ''' All of this runs inside an edit session that the routine opens only when none is active.
    ''' </summary>
    Private Sub FloodWaterTINNoAPFrameWk()
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim blnSubDir As Boolean
        Dim pMouseCursor As IMouseCursor
        Dim bStartedEdit As Boolean = False
        Try

            GeoRasNetConfig.g_bProfileProcessed = False
            ' An empty geodatabase name means RAS post setup has not been run.
            If Len(GeoRasNetConfig.g_sGDBShortName) = 0 Then
                MsgBox("Please run RAS post setup first!", MsgBoxStyle.Critical)
                Exit Sub
            End If

            If g_bImported = False Then
                pFeatureWorkspace = MiscUtil.GetGeodatabase(g_sGDBShortName, blnSubDir, g_sOutDirFullName)
                If pFeatureWorkspace Is Nothing Then
                    MsgBox("Failed to get workspace for geodatabase " & g_sGDBShortName & " at location:" & vbLf & g_sOutDirFullName & vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                    Exit Sub
                End If

                g_pXSectionFC = MiscUtil.GetFeatureClass(pFeatureWorkspace, "XSCutlines")
                If g_pXSectionFC Is Nothing Then
                    MsgBox("Failed to find XS Cut lines layer in geodatabase " & g_sGDBShortName & " at location:" & vbLf & g_sOutDirFullName & vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                    Exit Sub
                End If


                g_pBoundaryFC = MiscUtil.GetFeatureClass(pFeatureWorkspace, "BoundingPolygons")

                If g_pBoundaryFC Is Nothing Then
                    MsgBox("Failed to find bounding polygon layer in geodatabase " & g_sGDBShortName & " at location:" & vbLf & g_sOutDirFullName & vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                    Exit Sub
                End If

                ' Storage areas are optional: without them only the plain surface is made below.
                g_pStorAreaFC = MiscUtil.GetFeatureClass(pFeatureWorkspace, "StorageAreas")

                Dim pDS As IDataset
                Dim pFDS As IFeatureDataset
                pDS = ApConfigWork.pApProgMgr.pUtils.GetDatasetByName(ApGxDatasetWorkType.esriGxAny, "", "", "RasResults", esriDatasetType.esriDTFeatureDataset, pFeatureWorkspace)
                pFDS = pDS
                ' HOLDER is copied only when absent, so repeated imports do not duplicate it.
                If Not MiscUtil.IsFeatureClassInDataset("HOLDER", pFDS) Then
                    g_pWorkBoundaryFC = ApConfigWork.pApProgMgr.pUtils.CopyFeatureClass2Dataset(pFDS, g_pBoundaryFC, "HOLDER", Nothing)
                End If

                ' Set only after every required class is found; any early exit above leaves it
                ' False, so the next click retries the import.
                g_bImported = True
            End If

            If g_iRunDebug = DebugFlag.DebugOff Then
                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)
            End If

            m_bDlgOK = False
            m_pFrmProfileSelect.Height = 277

            Dim pFeatureDataset As IFeatureDataset
            pFeatureDataset = g_pXSectionFC.FeatureDataset
            Dim aProfile As String
            pFeatureWorkspace = g_pXSectionFC.FeatureDataset.Workspace
            Dim pTable As ITable
            ' The profile table is opened from the cutline class's workspace and is also kept in a
            ' shared global.
            pTable = pFeatureWorkspace.OpenTable("ProfileDefinition")
            g_pProfileTable = pTable

            Dim pQFltr As IQueryFilter
            pQFltr = New QueryFilterClass
            ' Processed is 0 for pending profiles and is set to 1 below once a TIN is built; with
            ' no pending rows the dialog is never shown.
            pQFltr.WhereClause = "Processed = 0"

            If pTable.RowCount(pQFltr) = 0 Then
                MsgBox("No profile available for processing", vbOKOnly + vbInformation, m_sTitle)
                Exit Sub
            End If

            m_pFrmProfileSelect.ShowDialog()

            m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked
            m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked
            ' m_bDlgOK is True only if the dialog raised SelectedProfiles; otherwise nothing is
            ' edited and no edit session is started.
            If m_bDlgOK Then

                m_pEditor = ApConfigWork.Editor

                ' bStartedEdit makes sure this routine stops only a session it opened itself,
                ' saving it on success and discarding it on error.
                If m_pEditor.EditState = esriEditState.esriStateNotEditing Then
                    m_pEditor.StartEditing(pFeatureWorkspace)
                    bStartedEdit = True
                End If

                Dim pEnumProfiles As IDictionaryEnumerator
                pEnumProfiles = m_pSelectedProfiles.GetEnumerator
                Dim sOutTINName As String

                ' Hashtable order is not defined, so the selected profiles may be processed in any
                ' order.
                While pEnumProfiles.MoveNext
                    aProfile = CType(pEnumProfiles.Value, String)
                    sOutTINName = g_sOutDirFullName & "t" & aProfile
                    ' The TIN is written to the output folder as "t" plus the profile name, so
                    ' profile PF1 gives tPF1; the storage-area TIN uses the prefix "ti" instead.
                    sOutTINName = System.IO.Path.Combine(g_sOutDirFullName, "t" & aProfile)
                    CreateWSTin(g_pXSectionFC, g_pBoundaryFC, g_pWorkBoundaryFC, sOutTINName, aProfile)

                    'If the storage area exists, create tin based on the storage area
                    g_pStorAreaFC = MiscUtil.GetFeatureClass(pFeatureWorkspace, "StorageAreas")

                    If Not g_pStorAreaFC Is Nothing Then
                        sOutTINName = System.IO.Path.Combine(g_sOutDirFullName, "ti" & aProfile)

                        CreateWSTin_WithStorageArea(g_pXSectionFC, g_pBoundaryFC, g_pWorkBoundaryFC, sOutTINName, aProfile)
                    End If

                    ' The flag holds the result of the last builder called, so when storage areas
                    ' exist only that TIN's success decides what happens next.
                    If m_bWaterTinGenerated Then
                        pQFltr = New QueryFilterClass
                        pQFltr.WhereClause = "Profile = '" & Replace(aProfile, "'", "''") & "'"
                        Dim pCur As ICursor
                        pCur = pTable.Search(pQFltr, False)
                        Dim pRow As IRow
                        pRow = pCur.NextRow
                        ' Finds the profile row by name and sets Processed to 1; a row must exist
                        ' for every selected profile.
                        pRow.Value(pTable.Fields.FindField("Processed")) = 1
                        Dim sTinName As String
                        ' The layer alias is "t" followed by a space and the row's Description
                        ' value.
                        sTinName = "t " & pRow.Value(pTable.Fields.FindField(ccAlias))
                        pRow.Store()
                        pCur = Nothing
                        pQFltr = Nothing
                        pRow = Nothing



                        If m_bAddLayers Then
                            ' Only the plain "t" TIN is added, to the map named after the
                            ' analysis, and it is visible only when the draw box was checked.
                            sOutTINName = System.IO.Path.Combine(g_sOutDirFullName, "t" & aProfile)
                            AddTinToArcMap(sOutTINName, sTinName, g_sAnalysisName, m_pApp, m_bDrawLayers)
                        End If
                    End If

                End While

                pTable = Nothing

                pFeatureDataset = Nothing
                pFeatureWorkspace = Nothing

            End If

            If Not pMouseCursor Is Nothing Then
                pMouseCursor.SetCursor(0)
            End If
            pMouseCursor = Nothing
            If bStartedEdit Then
                m_pEditor.StopEditing(True)
            End If

        Catch ex As Exception
            ' A session this routine started is closed without saving, which drops the Processed
            ' updates made so far in this run.
            If bStartedEdit Then
                m_pEditor.StopEditing(False)
            End If
            MsgBox("Failed to generate water surface:" & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, m_sTitle)
        Finally


        End Try
    End Sub

    ''' <summary>
    ''' Opens the TIN at the path, wraps it in a TIN layer and adds it to the map named sMapName;
    ''' when that map is missing, it creates one and then uses the document's focus map. The layer
    ''' is added only if no layer already shows a dataset of the same name, and the visibility flag
    ''' is then set on the new layer object. Errors jump to a message box instead of being raised.
    ''' </summary>
    Public Sub AddTinToArcMap(ByVal sTINFullName As String, ByVal sAliasName As String, ByVal sMapName As String, ByVal pApp As IApplication, Optional ByVal drawLayer As Boolean = True)
        Err.Clear()
        On Error GoTo ErrQuit
        Dim pTinDS As ITinAdvanced
        Dim pTinEdit As ITinEdit
        Dim pTinLayer As ITinLayer
        Dim pLayer As ILayer
        Dim pCurLayer As ILayer
        Dim pDoc As IMxDocument
        Dim pMap As IMap
        Dim pDataset As IDataset
        Dim pConView As IContentsView

        pDoc = pApp.Document
        pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pDoc, sMapName)
        If pMap Is Nothing Then
            m_pUtils.AddNewMap(pDoc, sMapName)
            pMap = pDoc.FocusMap
        End If

        pTinDS = New Tin
        pTinDS.Init(sTINFullName)
        pTinEdit = pTinDS
        pTinLayer = New TinLayer
        pTinLayer.Dataset = pTinEdit
        pLayer = pTinLayer
        pDataset = pTinEdit
        ' An empty alias falls back to the TIN dataset's own name.
        If sAliasName <> "" Then
            pLayer.Name = sAliasName
        Else
            pLayer.Name = pDataset.Name
        End If

        pCurLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pDataset.Name, "")
        If pCurLayer Is Nothing Then
            pMap.AddLayer(pLayer)
            tinUtil.ExpandLayer(pLayer, False)

        End If

        pLayer.Visible = drawLayer
        pConView = pDoc.CurrentContentsView
        pConView.Refresh(pMap)

        pDataset = Nothing
        pCurLayer = Nothing
        pLayer = Nothing
        pTinEdit = Nothing
        pTinDS = Nothing
        pTinLayer = Nothing
        pMap = Nothing
        pDoc = Nothing

        Exit Sub

ErrQuit:
        MsgBox("error in AddTinToArcMap..." & vbCrLf & Err.Description)
    End Sub

    ''' <summary>
    ''' Opens a TIN at the path and returns it; any error, such as no TIN being there, returns
    ''' Nothing, so callers use this as an existence test.
    ''' </summary>
    Private Function GetTinFromPath(ByVal sPath As String) As ITin
        On Error GoTo ErrQuit

        Dim pTinDs As ITinAdvanced
        pTinDs = New Tin
        pTinDs.Init(sPath)
        Return pTinDs
ErrQuit:
        Return Nothing
    End Function

    ''' <summary>
    ''' Raster counterpart of AddTinToArcMap: it loads the grid from a file path into a raster
    ''' layer, renames it when an alias is given, and adds it only if the map has no layer with that
    ''' name. It does not set visibility.
    ''' </summary>
    Public Sub AddGridToArcMap(ByVal sGridName As String, ByVal sAliasName As String, ByVal sMapName As String, ByVal pApp As IApplication)
        Err.Clear()
        On Error GoTo ErrQuit
        Dim pRs As IRasterLayer
        Dim pLayer As ILayer
        Dim pDoc As IMxDocument
        Dim pMap As IMap

        pDoc = pApp.Document
        pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pDoc, sMapName)
        If pMap Is Nothing Then
            m_pUtils.AddNewMap(pDoc, sMapName)
            pMap = pDoc.FocusMap
        End If

        pRs = New RasterLayer
        pRs.CreateFromFilePath(sGridName)
        If sAliasName <> "" Then
            pRs.Name = sAliasName
        End If

        pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(pMap, pRs.Name, False)
        If pLayer Is Nothing Then
            pMap.AddLayer(pRs)
            tinUtil.ExpandLayer(pRs, False)
        End If

        pRs = Nothing
        pLayer = Nothing
        pMap = Nothing
        pDoc = Nothing
        Exit Sub
ErrQuit:
        MsgBox("error in AddGridToArcMap..." & vbCrLf & Err.Description)
    End Sub

End Class
