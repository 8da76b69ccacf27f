' Imports hydraulic results from an XML export into a file geodatabase and turns them into ArcMap
' layers. ArcMap creates the command, and OnClick opens frmXMLImport; the form's import event runs
' either the classic path (FloodReadRASNoAPFrameWk) or the newer one
' (FloodReadRASNoAPFrameWk_New). Each path opens the imported feature classes and tables and
' stores them in GeoRasNetConfig members, aligns their spatial reference with the map, and adds
' layers and standalone tables. It then builds velocity, ice, shear stress and stream power points
' by placing each result row along its matching cross-section cut line, and finally creates bank
' points and applies symbology. The workspace and the field indexes are kept in fields that the
' point builders share.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcScene
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports TeeChart
Imports ESRI.APWR.GISXDE
Imports System.Xml

''' <summary>
''' The ComClass attribute exposes the class to COM under the three fixed GUIDs below. As a
''' BaseCommand, its caption, category, tooltip and click behaviour are what ArcMap shows and runs.
''' </summary>
<ComClass(clsMFloodReadRAS.ClassId, clsMFloodReadRAS.InterfaceId, clsMFloodReadRAS.EventsId)> _
Public Class clsMFloodReadRAS
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "ArcMap registration"
    ''' <summary>
    ''' Runs during COM registration and adds the class to the ArcMap commands component category
    ''' through MxCommands, so it can be placed on toolbars from the customize dialog.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Runs during COM unregistration and removes the class from the same ArcMap commands category
    ''' that Reg added it to.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
    ''' <summary>
    ''' GetXmlDataFormat returns one of these values. Georas means the document root is RAS2GIS and
    ''' GxDE means a WorkspaceDefinition element was found anywhere; anything else, including a
    ''' parse failure, gives unknown. ImportESRIXML imports only the Georas case.
    ''' </summary>
    Private Enum DataFormatType
        Georas
        GxDE
        unknown
    End Enum
#End Region

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId is the class ID of the ComClass attribute. Changing it registers a different
    ''' command, so toolbars that already hold this command no longer find it.
    ''' </summary>
    Public Const ClassId As String = "4623536F-5B32-4B65-918C-D903A1384A09"
    ''' <summary>
    ''' The interface and event GUIDs are also part of the COM identity. Like ClassId, they must
    ''' stay fixed for existing registrations to keep working.
    ''' </summary>
    Public Const InterfaceId As String = "7B24C043-4067-4C12-BA96-A9D52859D67F"
    Public Const EventsId As String = "05E37932-C750-42C7-9F3E-529F1D7A3B2B"
#End Region

    'Class members
    Private m_pApp As IApplication
    ''' <summary>
    ''' The document is first captured in OnCreate. OnClick and ReadRASData refresh it before each
    ''' run, and the import methods use it for symbology and contents refreshes.
    ''' </summary>
    Private m_pMXDoc As IMxDocument
    ''' <summary>
    ''' The focus map at the time of the click or ReadRASData call. Its spatial reference drives the
    ''' dataset alignment, the geometry rebuild and the import projection, and new point layers are
    ''' added to it.
    ''' </summary>
    Private m_pMap As IMap
    ''' <summary>
    ''' Every imported feature class and table, and every setting such as the output folder,
    ''' geodatabase name, TIN options and the imported flag, is read and written through the members
    ''' of GeoRasNetConfig. Those members are how the import steps in this class pass results to one
    ''' another.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pBitmap As Image
    Private m_sHelpTopic As String

    Const sTILEHYDROID As String = "HydroID"
    Const sTileName As String = "TileName"
    Const sTileDir As String = "TileDirectory"
    Const sTERRAINTYPE As String = "TerrainType"
    Const sGRIDPREFIX As String = "GRD"
    ''' <summary>
    ''' LeftBank and RightBank are fields on the cross-section feature class. CreateBankPoints reads
    ''' them as positions along each cut line and writes them into the Position field of the
    ''' BankPoints feature class.
    ''' </summary>
    Const sLeftBank As String = "LeftBank"
    Const sRightBank As String = "RightBank"
    Const sBankPointLayerName As String = "BankPoints"
    Const sBankPosition As String = "Position"

    ''' <summary>
    ''' Filled in CreateBankPoints from the ArcMap Editor extension. Bank point edits go through the
    ''' editor session, while the point builders edit through IWorkspaceEdit.
    ''' </summary>
    Dim m_pEditor As IEditor
    Dim m_pUtils As New ApUtilsGen
    Dim m_sDir As String
    ''' <summary>
    ''' Used as the caption of the message boxes raised by the point builders and the field
    ''' validators.
    ''' </summary>
    Dim m_sTitle As String = "Read RAS Data"

    ''' <summary>
    ''' These cut-line field names are the same names used by the result tables. That match lets
    ''' each cut line's river, reach and station values be used directly in a where clause against
    ''' VelocityData and the other result tables.
    ''' </summary>
    Const m_sRiverFieldInXS As String = "RiverCode"
    Const m_sReachFieldInXS As String = "ReachCode"
    Const m_sStationFieldInXS As String = "ProfileM"
    ''' <summary>
    ''' Set at the start of each point builder from FindField on the cross-section class. -1 means
    ''' the field is missing, which ValidateFieldsInXSLayer reports.
    ''' </summary>
    Dim m_iRiverFieldInXS, m_iReachFieldInXS, m_iStationFieldInXS As Integer

    ''' <summary>
    ''' Filled by AddRASOutputDataToArcMap and cleared again at its end. The GeoRasNetConfig copies
    ''' it makes remain as the lasting references.
    ''' </summary>
    Dim m_pVelTable, m_pIceTable As ITable

    'Names of RAS Results Output
    'Velocity Output
    Const m_sRiverField As String = "RiverCode"
    Const m_sReachField As String = "ReachCode"
    Const m_sStationField As String = "ProfileM"
    ''' <summary>
    ''' AlongF holds a row's position on its cut line. Because QueryPoint is called with asRatio set
    ''' to True, the value is read as a fraction of the line length, not as a distance.
    ''' </summary>
    Const m_sAlongField As String = "AlongF"
    Const m_sVelocityField As String = "Velocity"
    Const m_sProfileField As String = "Profile"

    'Ice Output
    Const m_sIceField As String = "IceThick"

    'Shear Stress Output
    Const m_sStressField As String = "ShearStres"

    'Stream Power
    Const m_sPowerField As String = "StreamPwr"


    ''' <summary>
    ''' Shared by all four point builders, each of which reassigns the indexes for its own table
    ''' before validating. m_iIceField is reused for the ice, shear stress and stream power value
    ''' columns, and m_iVelocityField is assigned only by CreateVelocityPoints.
    ''' </summary>
    Dim m_iRiverField, m_iReachField, m_iStationField, m_iAlongField, m_iVelocityField, m_iProfileField, m_iIceField As Integer
    ''' <summary>
    ''' The same workspace object held through two interfaces. Both import paths set it after
    ''' opening the geodatabase. If it is still Nothing, each point builder opens a workspace at
    ''' g_sOutDirFullName with OpenAccessWorkSpace.
    ''' </summary>
    Dim m_pWS As IWorkspace
    Dim m_pFWS As IFeatureWorkspace


    Dim m_pStressTable As ITable = Nothing
    Dim m_pPowerTable As ITable = Nothing
    ''' <summary>
    ''' Set by ImportESRIXML from GetXmlDataFormat so the import branch can tell which format was
    ''' detected.
    ''' </summary>
    Dim m_DataFormat As DataFormatType = DataFormatType.unknown
    ''' <summary>
    ''' Sets the text that BaseCommand reports to ArcMap for the caption, category, status message,
    ''' tooltip and name. A failure here only shows a warning, so the command still gets created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Import RAS Data"
            m_category = "GeoRasNet"
            m_message = "Read RAS GIS Export File"
            m_toolTip = "Read RAS GIS Export File"
            m_name = "Read RAS GIS Export File"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' ArcMap passes the application as the hook. Only when it implements IMxApplication are the
    ''' application and document stored and the TelnoVik.xml configuration loaded. In any other host
    ''' m_pApp stays Nothing, so a later OnClick fails and only shows its activation warning.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)

                'Load INI file
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' The configuration is reloaded on every click, so changes to TelnoVik.xml take effect without
    ''' restarting. The import itself does not run after ShowDialog returns: it runs inside the
    ''' form's ImportRASData_Event while the modal dialog is still open.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            'Load INI file
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            ' The focus map is read again here so that a data frame change since OnCreate is
            ' picked up before any import step uses m_pMap.
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            'Check if the document has been saved first
            Dim bSaved As Boolean
            ' The document must already be saved. When it is not, IsDocumentSaved gets the prompt
            ' text and the command ends with no form shown.
            bSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bSaved = False Then
                Exit Sub
            End If

            ' Disposing the previous form and assigning a new one rebinds the WithEvents handler
            ' to the new instance. Events from an old dialog can no longer reach this class.
            If m_form IsNot Nothing Then m_form.Dispose()
            m_form = New frmXMLImport()
            m_form.ShowDialog()

            ' Nothing follows the OK check, so closing the dialog has no further effect here; all
            ' the work happened in the event handler.
            If m_form.OK = False Then Exit Sub

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Always True, so the command is never greyed out and its keyboard shortcut keeps working.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'Just return true here because we need to support using the keyboard shortcut
            'even when the form is not current
            Return True
        End Get
    End Property

    ''' <summary>
    ''' WithEvents lets m_form_ImportRASData_Event receive the form's import request. AddMessage
    ''' writes into this form's message grid and status box, so it needs the form to exist.
    ''' </summary>
    Private WithEvents m_form As frmXMLImport
    ''' <summary>
    ''' The radClassic option chooses FloodReadRASNoAPFrameWk; otherwise the XML import path runs.
    ''' Any exception from either path is swallowed here, though both paths show their own error
    ''' messages first.
    ''' </summary>
    Private Sub m_form_ImportRASData_Event() Handles m_form.ImportRASData_Event
        Try
            If (m_form.radClassic.Checked = True) Then
                FloodReadRASNoAPFrameWk()
            Else
                FloodReadRASNoAPFrameWk_New()
            End If

            ' After one run, OK is disabled and Cancel becomes Close, so the same dialog can't
            ' start a second import.
            m_form.cmdOK.Enabled = False
            m_form.cmdCancel.Text = "Close"

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Lets other code run the classic import without the form, using the application passed in. A
    ''' Nothing argument does nothing, and any error ends the call silently through the L0 label.
    ''' </summary>
    Public Sub ReadRASData(ByVal pApp As IApplication)
        On Error GoTo L0

        If Not pApp Is Nothing Then
            m_pApp = pApp
            m_pMXDoc = CType(pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            FloodReadRASNoAPFrameWk()
        End If
        Exit Sub
L0:
    End Sub
    ''' <summary>
    ''' Gives outside callers access to the stored application; ReadRASData sets the same field.
    ''' </summary>
    Public Property MyApp() As IApplication
        Get
            MyApp = m_pApp
        End Get
        Set(ByVal newVal As IApplication)
            m_pApp = newVal
        End Set
    End Property

    ''' <summary>
    ''' Makes sure the imported data is visible. It takes the map named by g_sAnalysisName, creating
    ''' it when absent and then using the document's focus map. Each known feature class is added as
    ''' a layer under a fixed display name only when no layer with that dataset alias is present, so
    ''' reruns don't duplicate layers.
    ''' </summary>
    Private Sub AddRASOutputDataToArcMap()
        On Error GoTo L0

        Dim pLayer As IFeatureLayer, pTable As ITable
        Dim pDS As IDataset
        Dim pMXDoc As IMxDocument
        pMXDoc = m_pApp.Document
        Dim pMap As IMap
        ' The lookup is by map name. When no map has that name, AddNewMap is called and the focus
        ' map read afterwards is taken as the target.
        pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMXDoc, GeoRasNetConfig.g_sAnalysisName)
        If pMap Is Nothing Then
            ApConfigWork.pApProgMgr.pUtils.AddNewMap(pMXDoc, GeoRasNetConfig.g_sAnalysisName)
            pMap = pMXDoc.FocusMap
        End If

        ' Feature classes left Nothing by the import, because they were missing from the
        ' geodatabase, are skipped, so an export without 3D or storage-area data still loads.
        If Not GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
            pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pBoundaryFC.AliasName, "")
            If pLayer Is Nothing Then
                pLayer = New FeatureLayer
                pLayer.FeatureClass = GeoRasNetConfig.g_pBoundaryFC
                pLayer.Name = "Bounding Polygon"
                pMap.AddLayer(pLayer)
            End If
        End If

        If Not GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pXSectionFC.AliasName, "")
            If pLayer Is Nothing Then
                pLayer = New FeatureLayer
                pLayer.FeatureClass = GeoRasNetConfig.g_pXSectionFC
                pLayer.Name = "XS Cut Lines"
                pMap.AddLayer(pLayer)
            End If

        End If

        'Assume output table are in the same data set as cut line layer
        pDS = pLayer.FeatureClass

        If Not GeoRasNetConfig.g_pRiver2DFC Is Nothing Then
            pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pRiver2DFC.AliasName, "")
            If pLayer Is Nothing Then
                pLayer = New FeatureLayer
                pLayer.FeatureClass = GeoRasNetConfig.g_pRiver2DFC
                pLayer.Name = "River2D"
                pMap.AddLayer(pLayer)
            End If
        End If

        If Not GeoRasNetConfig.g_pRiver3DFC Is Nothing Then
            pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pRiver3DFC.AliasName, "")
            If pLayer Is Nothing Then
                pLayer = New FeatureLayer
                pLayer.FeatureClass = GeoRasNetConfig.g_pRiver3DFC
                pLayer.Name = "River3D"
                pMap.AddLayer(pLayer)
            End If
        End If

        If Not GeoRasNetConfig.g_pXSection3DFC Is Nothing Then
            pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pXSection3DFC.AliasName, "")
            If pLayer Is Nothing Then
                pLayer = New FeatureLayer
                pLayer.FeatureClass = GeoRasNetConfig.g_pXSection3DFC
                pLayer.Name = "XS Cut Lines 3D"
                pMap.AddLayer(pLayer)
            End If
        End If

        If Not GeoRasNetConfig.g_pStorAreaFC Is Nothing Then
            pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pStorAreaFC.AliasName, "")
            If pLayer Is Nothing Then
                pLayer = New FeatureLayer
                pLayer.FeatureClass = GeoRasNetConfig.g_pStorAreaFC
                pLayer.Name = "Storage Areas"
                pMap.AddLayer(pLayer)
            End If
        End If


        ' The result tables are looked up in the workspace of the dataset taken from the last
        ' layer assigned above. Each table found is added once as a standalone table, and its
        ' reference is stored in GeoRasNetConfig for later steps. A missing table gives Nothing.
        If Not pDS Is Nothing Then

            pTable = AddTableLayer(pMap, pDS, "ProfileDefinition")
            GeoRasNetConfig.g_pProfileTable = pTable

            pTable = AddTableLayer(pMap, pDS, "StreamPoints")
            GeoRasNetConfig.g_pStreamPointsTable = pTable

            ' m_pVelTable and m_pIceTable are filled here only long enough to pass them on to
            ' GeoRasNetConfig; they are cleared at the end of the method.
            m_pVelTable = AddTableLayer(pMap, pDS, "VelocityData")
            GeoRasNetConfig.g_pVelTable = m_pVelTable

            m_pIceTable = AddTableLayer(pMap, pDS, "IceThicknessData")
            GeoRasNetConfig.g_pIceTable = m_pIceTable

            m_pStressTable = AddTableLayer(pMap, pDS, "ShearStressData")
            GeoRasNetConfig.g_pStressTable = m_pStressTable

            m_pPowerTable = AddTableLayer(pMap, pDS, "StreamPowerData")
            GeoRasNetConfig.g_pPowerTable = m_pPowerTable

            m_pPowerTable = AddTableLayer(pMap, pDS, "StreamPowerData")

        End If
        ' The water surface extents point class is opened through m_pFWS, so this step depends on
        ' an import path having set the workspace.
        pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, "WaterSurfaceExtents_Points", "")
        If pLayer Is Nothing Then
            GeoRasNetConfig.g_pWSEPointsFC = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(m_pFWS, "WaterSurfaceExtents_Points")
            pLayer = New FeatureLayer
            pLayer.FeatureClass = GeoRasNetConfig.g_pWSEPointsFC
            pLayer.Name = "Water Surface Extents"
            pMap.AddLayer(pLayer)
        End If

        ' Only the local references and the two member tables are cleared. The GeoRasNetConfig
        ' references set above stay in place for the point builders and symbology.
        pLayer = Nothing
        pTable = Nothing
        m_pIceTable = Nothing
        m_pVelTable = Nothing
L0:
    End Sub

    ''' <summary>
    ''' Classic import path. The first run after configuration imports through
    ''' MiscUtil.DoGenericImport, opens the geodatabase, and records the required and optional
    ''' feature classes. Every run then aligns the spatial reference, adds the data to the map,
    ''' builds the four result point layers, and may convert the TIN. Bank points and symbology
    ''' follow when the TIN step is reached. Errors jump to L0, show one message, then fall through
    ''' to L1.
    ''' </summary>
    Private Sub FloodReadRASNoAPFrameWk()
        On Error GoTo L0

        'Check if the output directory has been set already
        If Len(GeoRasNetConfig.g_sGDBShortName) = 0 Then
            MsgBox("Please setup analysis for post-processing first!", , "RAS Postprocessing")
            Exit Sub
        End If

        Dim pFC As IFeatureClass
        Dim pTrackCanceller As ESRI.ArcGIS.esriSystem.ITrackCancel
        ' The cancel tracker is created but no step here checks it. It is only released in the
        ' cleanup at L1.
        pTrackCanceller = New ESRI.ArcGIS.Display.CancelTracker

        Dim pStatusBar As IStatusBar
        pStatusBar = m_pApp.StatusBar
        pStatusBar.Visible = True

        Dim pCursor As IMouseCursor

        ' The wait cursor is set only when debugging is off, so a debug run keeps the normal
        ' cursor. SetCursor(0) restores it on the success path.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
            pCursor.SetCursor(2)
        End If

        Dim bReadRasSuccess As Boolean
        Dim pGeoDx As IGeoDatasetSchemaEdit
        Dim pSR As ISpatialReference
        Dim pDS As IFeatureDataset
        Dim iRes As Integer


        ' g_bImported is set to True only at the end of this block, after the required layers and
        ' the HOLDER and Mask copies succeed. Any early Exit Sub leaves it False, so the next run
        ' retries the whole import.
        If GeoRasNetConfig.g_bImported = False Then

            pStatusBar.Message(0) = "Importing PELBEVO data to GIS..."
            ' DoGenericImport writes the data, then GetGeodatabase opens the result under
            ' g_sOutDirFullName using the short name. The returned workspace becomes m_pWS and
            ' m_pFWS for every later step.
            MiscUtil.DoGenericImport()
            pStatusBar.Message(0) = "Completed importing RAS data to GIS..."

            Dim pFWS As IFeatureWorkspace
            pFWS = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, bReadRasSuccess, GeoRasNetConfig.g_sOutDirFullName)

            pStatusBar.Message(0) = "Geodatabase created..."

            m_pWS = pFWS
            m_pFWS = pFWS
            ' XSCutlines and BoundingPolygons are required and stop the import when missing. The
            ' 3D, storage-area, 2D river and stream point classes are optional: GetFeatureClass
            ' returns Nothing for a missing one, and later steps skip it.
            GeoRasNetConfig.g_pXSectionFC = GetFeatureClass(pFWS, "XSCutlines")

            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                MsgBox("Failed to get cutline layer: " & "XSCutlines", , "TelnoVik")
                Exit Sub
            End If

            GeoRasNetConfig.g_pBoundaryFC = GetFeatureClass(pFWS, "BoundingPolygons")
            If GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
                MsgBox("Failed to get bounding polygon layer: " & "BoundingPolygons", , "TelnoVik")
                Exit Sub
            End If

            ' for 3d
            GeoRasNetConfig.g_pXSection3DFC = GetFeatureClass(pFWS, "XSCutlines3D")
            ' Optional 3D classes; when they are Nothing, AddRASOutputDataToArcMap adds no layer
            ' for them.
            GeoRasNetConfig.g_pRiver3DFC = GetFeatureClass(pFWS, "River3D")
            GeoRasNetConfig.g_pStorAreaFC = GetFeatureClass(pFWS, "StorageAreas")

            'for 2D
            GeoRasNetConfig.g_pRiver2DFC = GetFeatureClass(pFWS, "River2D")  'new 2023
            GeoRasNetConfig.g_pStreamPointsFC = GetFeatureClass(pFWS, "StreamPoints")  'new 2023


            ' ProfileDefinition is kept in GeoRasNetConfig because AddRASOutputDataToArcMap also
            ' reads and stores it.
            GeoRasNetConfig.g_pProfileTable = GetTable(pFWS, "ProfileDefinition")
            ' HOLDER and Mask must live in the RasResults feature dataset. Without that dataset
            ' the import stops before g_bImported is set.
            pDS = ApConfigWork.pApProgMgr.pUtils.GetDatasetByName(ApGxDatasetWorkType.esriGxAny, "", "", "RasResults", esriDatasetType.esriDTFeatureDataset, pFWS)

            If Not pDS Is Nothing Then

                ' HOLDER is copied from the bounding polygons only when absent, so repeated
                ' imports into the same dataset don't fail on an existing name.
                If MiscUtil.IsFeatureClassInDataset("HOLDER", pDS) = False Then
                    If Not GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
                        GeoRasNetConfig.g_pWorkBoundaryFC = ApConfigWork.pApProgMgr.pUtils.CopyFeatureClass2Dataset(pDS, GeoRasNetConfig.g_pBoundaryFC, "HOLDER", Nothing)
                    Else
                        MsgBox("Failed to get bounding polygon layer, exiting", , "TelnoVik")
                        Exit Sub
                    End If

                End If


                ' Mask is recreated only when missing. The copy works on catalog paths, not on the
                ' opened feature class.
                If MiscUtil.IsFeatureClassInDataset("Mask", pDS) = False Then
                    'Add mask back based on the BoundaryFC
                    Dim sInDir2 As String
                    ' For a workspace path out\a.gdb, dataset RasResults and boundary alias
                    ' BoundingPolygons, the source becomes out\a.gdb\RasResults\BoundingPolygons
                    ' and the target out\a.gdb\RasResults\Mask.
                    sInDir2 = System.IO.Path.Combine(pDS.Workspace.PathName, pDS.BrowseName)
                    Dim sInDir As String
                    sInDir = System.IO.Path.Combine(sInDir2, GeoRasNetConfig.g_pBoundaryFC.AliasName)
                    Dim sOutDir As String = System.IO.Path.Combine(sInDir2, "Mask")
                    pFC = MiscUtil.CopyFeatureClass(sInDir, sOutDir)

                End If
            Else
                MsgBox("Failed to get target dataset to create layers, exiting", , "TelnoVik")
                Exit Sub
            End If

            ' Clearing pFWS only drops the local reference; m_pWS and m_pFWS still hold the
            ' workspace.
            pDS = Nothing
            pFWS = Nothing
            ' Marks the import as done so later clicks start from the spatial reference step and
            ' reuse the existing geodatabase.
            GeoRasNetConfig.g_bImported = True

        End If

        ' Runs on every call. When the map has a spatial reference and the dataset permits it, the
        ' cut lines' dataset is given that reference so the result layers line up with the map.
        pSR = m_pMap.SpatialReference

        pDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
        If Not pSR Is Nothing Then
            pGeoDx = pDS
            ' AlterSpatialReference is tried only when CanAlterSpatialReference is True. A dataset
            ' that refuses keeps its own reference and no error is raised.
            If pGeoDx.CanAlterSpatialReference = True Then
                pGeoDx.AlterSpatialReference(pSR)
            End If
        End If

        ' Layers and tables are added before the points are built. The point builders look up
        ' their output layers in m_pMap and add only the ones that are missing.
        AddRASOutputDataToArcMap()

        ' The four builders run one after another and their Boolean results are ignored, so a
        ' missing result table just skips that layer. CreateIcePoints and the two after it check
        ' field indexes that CreateVelocityPoints sets, so this order matters.
        pStatusBar.Message(0) = "Creating velocity points..."
        CreateVelocityPoints()

        pStatusBar.Message(0) = "Creating ice points..."
        CreateIcePoints()

        pStatusBar.Message(0) = "Creating shear stress points..."
        CreateStressPoints()

        pStatusBar.Message(0) = "Creating stream power points..."
        CreatePowerPoints()

        pStatusBar.Message(0) = "RAS output added to map..."

        ' With neither a TIN path nor a terrain tile class, the method returns here. That also
        ' skips bank creation, symbology, the cursor reset and the L1 status bar cleanup.
        If Trim(GeoRasNetConfig.g_sTINFullName) = "" And GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
            Exit Sub
        End If

        'Add terrain layers if possible
        If GeoRasNetConfig.g_bIsTiled Then
        Else
            'Convert to grid for display purpose
            If GeoRasNetConfig.g_bTIN Then

                Dim pRasterDS As IRasterDataset
                ' A DTMGRID raster already in the output folder is reused; conversion runs only
                ' when it can't be opened. The grid is therefore created at most once per output
                ' folder.
                pRasterDS = ApConfigWork.pApProgMgr.pUtils.OpenRasterDataset("DTMGRID", GeoRasNetConfig.g_sOutDirFullName, Nothing)
                If pRasterDS Is Nothing Then
                    pStatusBar.Message(0) = "Converting TIN to raster... "
                    iRes = ConvertTerrainTIN2GRID()
                    If iRes <> 0 Then
                        MsgBox("Terrain TIN conversion to GRID failed", , "Reading RAS Data")
                    End If
                End If
            End If

        End If


        ' Bank points are created by clsMFloodCreateBanks using the same application, not by this
        ' class's CreateBankPoints.
        Dim pCB As New clsMFloodCreateBanks
        pCB.MyApp = m_pApp
        pCB.CreateBanks()
        If Not pCB Is Nothing Then pCB = Nothing


        Dim iClassNum As Integer
        iClassNum = 5

        ' Five classes are used for the graduated velocity and ice symbols, with marker sizes
        ' taken from g_iVelMarkerSize and g_iIceMarkerSize.
        MiscUtil.ApplySymbology2RASResultLayers(iClassNum, m_sVelocityField, m_sIceField, g_iVelMarkerSize, g_iIceMarkerSize, m_pMap, m_pMXDoc)


        If Not pCursor Is Nothing Then
            pCursor.SetCursor(0)
            pCursor = Nothing
        End If

        ' Skips the error message on success; both paths then reach the status bar cleanup at L1.
        GoTo L1
L0:
        MsgBox("Error in clsMFloodReadRAS:FloodReadRASNoAPFrameWk!", MsgBoxStyle.Critical, "TelnoVik")
' Shared cleanup. The status bar is hidden on success and on failure, but only when the method
' gets here rather than returning early.
L1:
        If Not pStatusBar Is Nothing Then
            pStatusBar.Visible = False
            pStatusBar = Nothing
            pTrackCanceller = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Newer import path with structured error handling. It opens the file geodatabase, running the
    ''' XML import first when it can't be opened, and adds one double field per profile to the cut
    ''' lines and storage areas. It then rebuilds each bounding polygon as the union of its rings
    ''' and copies water surface elevations onto the features by object ID. After that it follows
    ''' the same layer, point, bank and symbology steps as the classic path, logging progress to the
    ''' form.
    ''' </summary>
    Private Sub FloodReadRASNoAPFrameWk_New()
        Dim pStatusBar As IStatusBar = Nothing
        Dim pCursor As IMouseCursor = Nothing
        Dim pTopoOp As ITopologicalOperator4 = Nothing
        Dim pPolygonUnion As IPolygon = Nothing
        Dim pTrackCanceller As ESRI.ArcGIS.esriSystem.ITrackCancel

        Try
            'Check if the output directory has been set already
            If Len(GeoRasNetConfig.g_sGDBShortName) = 0 Then
                ' An empty geodatabase name means setup hasn't run, so nothing is imported.
                MsgBox("Please setup analysis for post-processing first!", , "RAS Postprocessing")
                Exit Sub
            End If

            ' As in the classic path, the tracker is created for the run but no step checks it for
            ' cancellation.
            pTrackCanceller = New ESRI.ArcGIS.Display.CancelTracker

            pStatusBar = m_pApp.StatusBar
            pStatusBar.Visible = True

            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                pCursor = New MouseCursor
                pCursor.SetCursor(2)
            End If

            Dim sProfileName As String
            Dim pFC As IFeatureClass
            Dim pGeoDx As IGeoDatasetSchemaEdit
            Dim pSR As ISpatialReference
            Dim pDS As IFeatureDataset
            Dim iRes As Integer


            ' Guarded the same way as the classic path: g_bImported becomes True only after HOLDER
            ' and Mask are in place, so any earlier exit retries the import next time.
            If GeoRasNetConfig.g_bImported = False Then

                pStatusBar.Message(0) = "Importing PELBEVO data to GIS..."

                ' g_sGDBShortName is expected to include its extension, for example Results.gdb.
                Dim sFGDBDir = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, GeoRasNetConfig.g_sGDBShortName)
                ' The last four characters are removed, so out\Results.gdb becomes out\Results;
                ' GetFileGDB adds .gdb back when opening. A name without a four-character
                ' extension would lose real characters here.
                Dim sNameOnly = sFGDBDir.Substring(0, sFGDBDir.Length - 4)
                Dim pFWS As IFeatureWorkspace
                pFWS = MiscUtil.GetFileGDB(sNameOnly)

                Dim pWS As IWorkspace
                pWS = pFWS

                Dim bImportSuccess As Boolean
                ' The XML is imported only when the geodatabase can't be opened yet. The result
                ' flag isn't checked; the second open decides whether the import succeeded.
                If pFWS Is Nothing Then
                    bImportSuccess = ImportESRIXML()
                End If

                ' A second open confirms that the geodatabase exists after the import. A failed
                ' import leaves Nothing and ends the run with a message.
                pFWS = GetFileGDB(sNameOnly)

                If pFWS Is Nothing Then
                    MsgBox("Importing RAS data failed!", , "TelnoVik")
                    Exit Sub
                End If

                pStatusBar.Message(0) = "Completed importing RAS data to GIS..."
                AddMessage(pStatusBar.Message(0))

                pStatusBar.Message(0) = "Geodatabase created..."

                m_pWS = pFWS
                m_pFWS = pFWS
                ' Same required and optional classes as the classic path. A missing cut line or
                ' bounding polygon class stops the run before the imported flag is set.
                GeoRasNetConfig.g_pXSectionFC = GetFeatureClass(pFWS, "XSCutlines")
                If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                    MsgBox("Failed to get cutline layer: " & "XSCutlines", , "TelnoVik")
                    Exit Sub
                End If

                GeoRasNetConfig.g_pBoundaryFC = GetFeatureClass(pFWS, "BoundingPolygons")
                If GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
                    MsgBox("Failed to get bounding polygon layer: " & "BoundingPolygons", , "TelnoVik")
                    Exit Sub
                End If

                ' for 3d
                GeoRasNetConfig.g_pXSection3DFC = GetFeatureClass(pFWS, "XSCutlines3D")
                ' Optional; when they are Nothing, storage-area fields and elevations are skipped
                ' below.
                GeoRasNetConfig.g_pRiver3DFC = GetFeatureClass(pFWS, "River3D")
                GeoRasNetConfig.g_pStorAreaFC = GetFeatureClass(pFWS, "StorageAreas")


                'for 2D
                GeoRasNetConfig.g_pRiver2DFC = GetFeatureClass(pFWS, "River2D")  'new 2023
                GeoRasNetConfig.g_pStreamPointsFC = GetFeatureClass(pFWS, "StreamPoints")  'new 2023


                ' ProfileDefinition drives the per-profile fields added below. If the table is
                ' missing, the Search call below fails and the outer handler reports the failure.
                GeoRasNetConfig.g_pProfileTable = GetTable(pFWS, "ProfileDefinition")

                ' Both copies below need the RasResults feature dataset; without it the run stops.
                pDS = ApConfigWork.pApProgMgr.pUtils.GetDatasetByName(ApGxDatasetWorkType.esriGxAny, "", "", "RasResults", esriDatasetType.esriDTFeatureDataset, pFWS)

                If Not pDS Is Nothing Then

                    'Add bd and mask back based on the BoundaryFC'
                    Dim sInDir2 As String
                    ' Source path for both copies: the bounding polygon class inside RasResults,
                    ' addressed by workspace path, dataset browse name and class alias.
                    sInDir2 = System.IO.Path.Combine(pDS.Workspace.PathName, pDS.BrowseName)
                    Dim sInDir As String
                    sInDir = System.IO.Path.Combine(sInDir2, GeoRasNetConfig.g_pBoundaryFC.AliasName)

                    ' Unlike the classic path, HOLDER is also copied by path through
                    ' MiscUtil.CopyFeatureClass and not with CopyFeatureClass2Dataset.
                    If MiscUtil.IsFeatureClassInDataset("HOLDER", pDS) = False Then
                        If Not GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
                            Dim sOutDir As String = System.IO.Path.Combine(sInDir2, "HOLDER")
                            pFC = MiscUtil.CopyFeatureClass(sInDir, sOutDir)
                        Else
                            MsgBox("Failed to get bounding polygon layer, exiting", , "TelnoVik")
                            Exit Sub
                        End If
                    End If

                    ' Mask is recreated only when it is absent, so repeated imports keep an
                    ' existing one.
                    If MiscUtil.IsFeatureClassInDataset("Mask", pDS) = False Then
                        Dim sOutDir As String = System.IO.Path.Combine(sInDir2, "Mask")
                        pFC = MiscUtil.CopyFeatureClass(sInDir, sOutDir)
                    End If
                Else
                    MsgBox("Failed to get target dataset to create layers, exiting", , "TelnoVik")
                    Exit Sub
                End If

                ' Clearing pFWS only drops the local; m_pFWS still refers to the geodatabase that
                ' the elevation tables are read from.
                pDS = Nothing
                pFWS = Nothing
                GeoRasNetConfig.g_bImported = True

            End If

            ' Each ProfileDefinition row adds a double field named by its Profile value and
            ' labelled by its Alias, on the cut lines and, when present, on the storage areas. The
            ' elevation loops below write into these fields by name.
            pStatusBar.Message(0) = "Adding profile fields to XS layer..."

            Dim pXSEvalTable, pSAEvalTable As ITable
            Dim pSARow, pXSRow As IRow
            Dim pSACursor, pXSEvalCursor As ICursor

            Dim iSAOIDField, iXSOIDField As Integer
            Dim iProfileField, iElevationField As Integer
            'Now start fetching WSEL values and assigning to each XS Feature OID
            pXSEvalTable = GetTable(m_pFWS, "WaterElevationsByXSection")
            If pXSEvalTable Is Nothing Then
                MsgBox("Failed to get WaterElevationsByXSection table, exiting!", , "TelnoVik")
                AddMessage("Failed to get WaterElevationsByXSection table, exiting!")
                Exit Sub
            End If

            'Add XS WSE table to map
            ApConfigWork.pApProgMgr.pUtils.AddTableToMap(m_pMap, pXSEvalTable)

            ' When this table is missing, no storage-area elevations are assigned, but the rest of
            ' the import continues.
            pSAEvalTable = GetTable(m_pFWS, "WaterElevationsByStorageArea")
            If Not pSAEvalTable Is Nothing Then
                'Add SA WSE table to map
                ApConfigWork.pApProgMgr.pUtils.AddTableToMap(m_pMap, pSAEvalTable)
            End If

            'Read Profile Definition'
            Dim pProTable As ITable = Nothing
            ' hProfiles, Zarray and AliasArray collect the profile names and aliases.
            ' hProfiles.Add raises on a repeated profile name, so duplicate rows in
            ' ProfileDefinition end the run in the outer Catch with the failure message.
            Dim pProCursor As ICursor = Nothing
            Dim pProRow As IRow = Nothing
            Dim sProfileAlias As String
            Dim hProfiles As System.Collections.Hashtable = New System.Collections.Hashtable()
            Dim Zarray As System.Collections.ArrayList = New System.Collections.ArrayList()
            Dim AliasArray As System.Collections.ArrayList = New System.Collections.ArrayList()

            pProTable = GeoRasNetConfig.g_pProfileTable
            ' A non-recycling cursor gives each row its own object, so pProRow stays valid while
            ' fields are added between calls to NextRow.
            pProCursor = pProTable.Search(Nothing, False) '3D w7 fix
            pProRow = pProCursor.NextRow '3D w7 fix

            While pProRow Is Nothing = False
                sProfileName = pProRow.Value(pProTable.FindField(m_sProfileField))
                sProfileAlias = pProRow.Value(pProTable.FindField("Alias"))
                ' AddField1 runs on every import even when the field already exists. The field is
                ' a double because it receives water surface elevations.
                MiscUtil.AddField1(GeoRasNetConfig.g_pXSectionFC, sProfileName, sProfileAlias, False, esriFieldType.esriFieldTypeDouble, 10, 0, 100)

                If Not GeoRasNetConfig.g_pStorAreaFC Is Nothing Then
                    MiscUtil.AddField1(GeoRasNetConfig.g_pStorAreaFC, sProfileName, sProfileAlias, False, esriFieldType.esriFieldTypeDouble, 10, 0, 100)
                End If

                Zarray.Add(sProfileName)
                AliasArray.Add(sProfileAlias)

                hProfiles.Add(sProfileName, sProfileAlias)

                pProRow = pProCursor.NextRow    '3D w7 fix
            End While

            ' The cursor is released explicitly so the COM object doesn't hold the table while the
            ' edit session below starts.
            If Not pProCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pProCursor)
                pProCursor = Nothing
            End If

            pStatusBar.Message(0) = "Profile fields added to XS layer..."

            ' Field positions are taken once and reused for every row in the elevation loop.
            If Not pXSEvalTable Is Nothing Then
                iProfileField = pXSEvalTable.FindField(m_sProfileField)
                iElevationField = pXSEvalTable.FindField("Elevation")
                iXSOIDField = pXSEvalTable.FindField("XSOID")
            Else
                MsgBox("Failed to find XS water elevations table!", , "TelnoVik")
                Exit Sub
            End If

            ' All three columns must exist. A missing one stops the run before any edits start.
            If (iProfileField < 0 Or iElevationField < 0 Or iXSOIDField < 0) Then

                MsgBox("Profile, Elevation or XSection fields are missing from XS water elevations table!", , "TelnoVik")
                Exit Sub
            End If

            Dim pQF As IQueryFilter
            Dim sWSE As String
            Dim dWSELevel As Double
            Dim iXSOID As Integer

            ' One query filter is reused for every per-feature lookup; only its where clause
            ' changes.
            pQF = New QueryFilter

            ' A single edit session covers the polygon rebuild and both elevation loops.
            ' StartEditing(False) starts it without undo/redo, and StopEditing(True) saves it
            ' after the storage-area loop.
            Dim pWE As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit
            pWE = m_pWS
            pWE.StartEditing(False)

            'Rebuild each bounding polygon from the union of its rings
            Dim pFCur1 As IFeatureCursor = Nothing
            Dim pBdF As IFeature

            Dim pGeoCol As IGeometryCollection
            Dim pRing As IRing
            Dim iRingNum As Integer
            Dim pNeutralPolygon As IPolygon
            Dim pBufferPolygon As IPolygon4
            Dim pPolyCollection As IGeometryCollection '6-14-07'

            Try

                ' Rebuilds each bounding polygon from its rings. For a polygon with an outer ring
                ' and one inner ring, each ring becomes its own polygon and simplification orients
                ' it as an exterior, so the union fills the hole. Any exception stops the rebuild,
                ' is only printed to the debug output, and the run continues with the elevation
                ' step.
                pFCur1 = GeoRasNetConfig.g_pBoundaryFC.Search(Nothing, False)
                pBdF = pFCur1.NextFeature

                ' Features are read through a non-recycling cursor and updated with Store. Each
                ' boundary is unioned only with its own rings, never with another feature.
                While Not pBdF Is Nothing

                    pPolyCollection = Nothing
                    pPolyCollection = New GeometryBagClass
                    ' ShapeCopy gives a detached geometry, so building the ring polygons doesn't
                    ' change the feature until its Shape is assigned below.
                    pNeutralPolygon = pBdF.ShapeCopy
                    pGeoCol = pNeutralPolygon
                    ' Rings are taken in the order the polygon stores them. The first ring starts
                    ' the union and each later ring is merged into it.
                    For iRingNum = 0 To pGeoCol.GeometryCount - 1
                        pRing = pGeoCol.Geometry(iRingNum)
                        Dim pPtColl As IPointCollection = pRing
                        Dim pPolyFromRing As IPointCollection = New PolygonClass
                        pPolyFromRing.AddPointCollection(pPtColl)

                        ' Each single-ring polygon gets the map's spatial reference before
                        ' simplification so the union compares geometries in one reference.
                        pBufferPolygon = pPolyFromRing
                        pBufferPolygon.SpatialReference = m_pMap.SpatialReference
                        ' SimplifyEx fixes ring orientation and self-intersections on the one-ring
                        ' polygon, so a ring stored as a hole becomes a valid exterior before the
                        ' union.
                        pBufferPolygon.SimplifyEx(False, True, False)
                        pPolyCollection.AddGeometry(pBufferPolygon)

                        'Save the first feature to the pPolygonUnion
                        If iRingNum = 0 Then
                            ' The first ring starts both the running union and the topological
                            ' operator; each later ring is unioned into it.
                            pTopoOp = pBufferPolygon
                            pPolygonUnion = pBufferPolygon

                        Else
                            'from same boundary only
                            pPolygonUnion = pTopoOp.Union(pBufferPolygon)
                            ' The union result is given the map's spatial reference again and
                            ' becomes the operator for the next ring.
                            pPolygonUnion.SpatialReference = m_pMap.SpatialReference
                            pTopoOp = pPolygonUnion
                        End If

                        '5-31-07
                        pTopoOp.IsKnownSimple = False
                        ' IsKnownSimple is cleared first, so Simplify really re-checks the running
                        ' union after each ring.
                        pTopoOp.Simplify()

                    Next iRingNum

                    ' The feature is written back with the union of all its rings.
                    pBdF.Shape = pPolygonUnion
                    pBdF.Store()

                    pBdF = pFCur1.NextFeature
                End While

                ' Releases the boundary cursor on success; after an exception the cursor is left
                ' to the runtime.
                If Not pFCur1 Is Nothing Then
                    MiscUtil.ReleaseComObject(pFCur1)
                    pFCur1 = Nothing
                End If
            Catch ex As Exception
                ' Errors here are only printed. Features after the one that failed keep their
                ' original shape.
                Debug.Print(ex.Message)
            End Try

            ' Each elevation row is (profile, elevation, XSOID). For example, Profile PF 1,
            ' Elevation 102.5 and XSOID 7 lead to the query OBJECTID = 7, and the feature's field
            ' named PF 1 gets 102.5.
            pXSEvalCursor = pXSEvalTable.Search(Nothing, False)
            pXSRow = pXSEvalCursor.NextRow
            While (Not pXSRow Is Nothing)

                pStatusBar.Message(0) = "Assigning water elevation to XS feature OID " & pXSRow.OID
                ' The profile name picks the target field and the elevation is its value. The
                ' XSOID column ties the row to a cut line object ID.
                sWSE = pXSRow.Value(iProfileField)
                dWSELevel = pXSRow.Value(iElevationField)
                iXSOID = pXSRow.Value(iXSOIDField)

                ' The where clause is built from the cut line class's own object ID field name, so
                ' it works whatever that field is called.
                pQF.WhereClause = GeoRasNetConfig.g_pXSectionFC.OIDFieldName & " = " & iXSOID
                Dim pFCur As IFeatureCursor = GeoRasNetConfig.g_pXSectionFC.Search(pQF, False)
                Dim pXSF As IFeature = pFCur.NextFeature

                If Not pFCur Is Nothing Then
                    MiscUtil.ReleaseComObject(pFCur)
                    pFCur = Nothing
                End If

                ' FindField must return more than 0, so a missing profile field (-1) or one at
                ' position 0 leaves the value unchanged. The feature is still stored. When no cut
                ' line has the given OID, pXSF is Nothing and the outer Catch ends the run.
                Dim iFldPos As Integer = GeoRasNetConfig.g_pXSectionFC.FindField(sWSE)
                If iFldPos > 0 Then
                    pXSF.Value(iFldPos) = dWSELevel
                End If
                ' Store is called for every row, so each elevation row writes its feature once.
                pXSF.Store()

                pXSRow = pXSEvalCursor.NextRow  '3D w7 fix
            End While
            If Not pXSEvalCursor Is Nothing Then    '3D w7 fix
                MiscUtil.ReleaseComObject(pXSEvalCursor)
                pXSEvalCursor = Nothing
            End If

            ' Same assignment for storage areas, keyed by SAOID. These column positions aren't
            ' validated: a missing column raises when the value is read, and the outer Catch ends
            ' the run.
            If Not pSAEvalTable Is Nothing Then
                iProfileField = pSAEvalTable.FindField(m_sProfileField)
                iElevationField = pSAEvalTable.FindField("Elevation")
                iSAOIDField = pSAEvalTable.FindField("SAOID")

                ' Each row sets one profile field on one storage-area feature, so a storage area
                ' gets one stored write per profile row.
                pSACursor = pSAEvalTable.Search(Nothing, False)
                pSARow = pSACursor.NextRow  '3D w7 fix
                While (Not pSARow Is Nothing)
                    'Assign WSE to each SA FC
                    '------------------------

                    pStatusBar.Message(0) = "Assigning water elevation to storage feature OID " & pSARow.OID
                    sWSE = pSARow.Value(iProfileField)
                    dWSELevel = pSARow.Value(iElevationField)
                    Dim iSAOID2 As Integer
                    iSAOID2 = pSARow.Value(iSAOIDField)

                    ' The storage-area object ID is turned into text with CStr and joined to the
                    ' class's object ID field name.
                    pQF.WhereClause = GeoRasNetConfig.g_pStorAreaFC.OIDFieldName & " = " & CStr(iSAOID2)
                    Dim pFCur As IFeatureCursor = GeoRasNetConfig.g_pStorAreaFC.Search(pQF, False)
                    Dim pSAF As IFeature = pFCur.NextFeature

                    If Not pFCur Is Nothing Then
                        MiscUtil.ReleaseComObject(pFCur)
                        pFCur = Nothing
                    End If

                    ' Like the cut line case, only a field position above 0 is written; the
                    ' feature is stored either way.
                    Dim iFldPos As Integer = GeoRasNetConfig.g_pStorAreaFC.FindField(sWSE)

                    If iFldPos > 0 Then
                        pSAF.Value(iFldPos) = dWSELevel
                    End If
                    pSAF.Store()

                    pSARow = pSACursor.NextRow  '3D w7 fix
                End While
                If Not pSACursor Is Nothing Then    '3D w7 fix
                    MiscUtil.ReleaseComObject(pSACursor)
                    pSACursor = Nothing
                End If
            End If

            ' Saves the rebuilt boundaries and all elevation values in one commit.
            pWE.StopEditing(True)

            ' Done after the edit session so the dataset isn't changed while edits are open; same
            ' rule as the classic path.
            pSR = m_pMap.SpatialReference

            pDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
            If Not pSR Is Nothing Then
                pGeoDx = pDS
                If pGeoDx.CanAlterSpatialReference = True Then
                    pGeoDx.AlterSpatialReference(pSR)
                End If
            End If

            ' From here the steps match the classic path, with progress also written to the form's
            ' message grid.
            AddRASOutputDataToArcMap()

            pStatusBar.Message(0) = "Trying to create velocity points..."
            AddMessage(pStatusBar.Message(0))
            CreateVelocityPoints()

            pStatusBar.Message(0) = "Trying to create ice points..."
            AddMessage(pStatusBar.Message(0))
            CreateIcePoints()

            pStatusBar.Message(0) = "Trying to create shear stress points..."
            AddMessage(pStatusBar.Message(0))
            CreateStressPoints()

            pStatusBar.Message(0) = "Trying to create stream power points..."
            AddMessage(pStatusBar.Message(0))
            CreatePowerPoints()

            pStatusBar.Message(0) = "RAS output added to map..."
            AddMessage(pStatusBar.Message(0))

            ' Bank points come from clsMFloodCreateBanks; the "created" message is logged whatever
            ' that call produced.
            Dim pCB As New clsMFloodCreateBanks
            pCB.MyApp = m_pApp
            pCB.CreateBanks()
            AddMessage("Bank points created...")

            If Not pCB Is Nothing Then pCB = Nothing

            Dim iClassNum As Integer
            iClassNum = 5

            ' In this path symbology is applied before the TIN conversion, so a newly converted
            ' grid gets no symbols from this step.
            MiscUtil.ApplySymbology2RASResultLayers(iClassNum, m_sVelocityField, m_sIceField, g_iVelMarkerSize, g_iIceMarkerSize, m_pMap, m_pMXDoc)
            AddMessage("Layer symbology applied...")

            If Trim(GeoRasNetConfig.g_sTINFullName) = "" And GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
            Else
                'Add terrain layers if possible
                If GeoRasNetConfig.g_bIsTiled Then
                Else
                    'Convert to grid for display purpose
                    If GeoRasNetConfig.g_bTIN Then

                        ' Reached only when a TIN or terrain tiles are configured, the terrain
                        ' isn't tiled and it is a TIN. An existing DTMGRID raster in the output
                        ' folder skips the conversion.
                        Dim pRasterDS As IRasterDataset
                        ' OpenRasterDataset returns Nothing when DTMGRID is absent, and that
                        ' triggers the conversion.
                        pRasterDS = ApConfigWork.pApProgMgr.pUtils.OpenRasterDataset("DTMGRID", GeoRasNetConfig.g_sOutDirFullName, Nothing)
                        If pRasterDS Is Nothing Then
                            pStatusBar.Message(0) = "Converting TIN to raster... "
                            AddMessage(pStatusBar.Message(0))

                            iRes = ConvertTerrainTIN2GRID()
                            If iRes <> 0 Then
                                MsgBox("Terrain TIN conversion to GRID failed", , "Reading RAS Data")
                                pStatusBar.Message(0) = "Terrain TIN conversion to GRID failed"
                                AddMessage(pStatusBar.Message(0))

                            End If
                        End If
                    End If

                End If
            End If


            ' The wait cursor is restored only here on success; the Catch below doesn't reset it.
            If Not pCursor Is Nothing Then
                pCursor.SetCursor(0)
                pCursor = Nothing
            End If
            ' Success is reported in the form log and in a message box. The status bar stays
            ' visible on this path.
            AddMessage("RAS data imported to GIS successfully!")
            System.Windows.Forms.MessageBox.Show("RAS data imported to GIS successfully!", "TelnoVik")

        Catch ex As Exception
            ' Any exception from the steps above lands here. Edits already saved with StopEditing
            ' stay, and g_bImported keeps whatever value it reached.
            MsgBox("Failed to read RAS data!" & vbLf & ex.Message, MsgBoxStyle.Critical, "TelnoVik")
            AddMessage("Failed to read RAS data!")

            ' The status bar is hidden only on failure; the success path leaves it shown.
            If Not pStatusBar Is Nothing Then
                pStatusBar.Visible = False
                pStatusBar = Nothing
                pTrackCanceller = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Sets display aliases on a table's fields, matching names without regard to case: RIVERCODE
    ''' becomes River, REACHCODE becomes Reach and PROFILEM becomes Station. Other fields are
    ''' untouched, errors are swallowed, and no value is returned.
    ''' </summary>
    Private Function SetFieldAlias(ByVal pTable As ITable)
        Try
            If Not pTable Is Nothing Then

                Dim pFields As IFields
                pFields = pTable.Fields
                Dim i As Integer
                Dim pField As IField, sFName As String
                Dim pEditField As IFieldEdit

                For i = 0 To pFields.FieldCount - 1
                    pField = pFields.Field(i)
                    sFName = pField.Name
                    ' The name is uppercased before Select Case, so RiverCode, rivercode and
                    ' RIVERCODE all match the first case.
                    Select Case sFName.ToUpper
                        Case "RIVERCODE"
                            pEditField = pField
                            pEditField.AliasName = "River"
                        Case "REACHCODE"
                            pEditField = pField
                            pEditField.AliasName = "Reach"
                        Case "PROFILEM"
                            pEditField = pField
                            pEditField.AliasName = "Station"
                    End Select
                Next

            End If
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Opens the file geodatabase at the given path plus .gdb; callers pass the path without its
    ''' extension. Any failure, such as a missing folder, returns Nothing and no message, which the
    ''' caller treats as "needs import".
    ''' </summary>
    Private Function GetFileGDB(ByVal fileLocation As String)
        Try
            Dim pWSfac As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            pWSfac = New FileGDBWorkspaceFactoryClass

            ' OpenFromFile with window handle 0 opens without a parent window for any prompt.
            GetFileGDB = pWSfac.OpenFromFile(fileLocation & ".gdb", 0)

        Catch ex As Exception
            GetFileGDB = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Imports the XML export into the file geodatabase. It requires a map spatial reference,
    ''' detects the format, reads the spatial extent from the header, and runs the GISXDE importer
    ''' into the RasResults feature dataset. It returns the importer's result, or False on an
    ''' unsupported format, a missing spatial reference or any exception. Importer messages are
    ''' streamed to the form grid through Messages_Changed.
    ''' </summary>
    Private Function ImportESRIXML() As Boolean

        Dim bDone As Boolean
        Dim MinX, MinY, MaxX, MaxY As Double
        Dim sFormat As String = Nothing

        Try
            Dim sExportXML As String
            Dim pGxDE As GXDE
            Dim sWs As String
            Dim pGDEImporter2 As Importer.GDEImporter
            Dim wsconPar As ESRI.APWR.GISXDE.ArcGISCommun.Workspaces.ConnectionParams.WSConnectionParams

            Dim pSR As ISpatialReference
            ' The import projection comes from the focus map, so the map must have a spatial
            ' reference before importing.
            pSR = m_pMap.SpatialReference
            If pSR Is Nothing Then
                MsgBox("Current dataframe has no spatial reference assigned!", , "TelnoVik")
                AddMessage("Current dataframe has no spatial reference assigned!")
                Return False
            End If

            Dim iSRFactoryCode As Integer
            ' FactoryCode is 0 for a custom spatial reference with no well-known code; that case
            ' decides below whether the object or the code is passed to the importer.
            iSRFactoryCode = pSR.FactoryCode

            ' The handler is attached before importing so every message the importer produces
            ' reaches the form grid as it arrives.
            pGxDE = New GXDE
            pGDEImporter2 = pGxDE.newGDEImporter
            AddHandler pGDEImporter2.Messages.Changed, AddressOf Messages_Changed

            ' The format is detected from the same file that is imported.
            sExportXML = GeoRasNetConfig.g_sRASOFileFullName
            m_DataFormat = GetXmlDataFormat(sExportXML)
            ' Only Georas and unknown are handled here. A GxDE file sets no format text and passes
            ' the unknown check, but the import block below runs only for Georas, so it returns
            ' False with no import.
            Select Case m_DataFormat

                Case DataFormatType.Georas

                    sFormat = "GeoRAS Xml"

                Case DataFormatType.unknown

                    sFormat = "Unsupported Xml"
                    AddMessage("RAS Configuration is not supported!")
                    Return False

            End Select

            ' The document is loaded only to read the header extent; the importer reads the file
            ' again through its own reader.
            Dim xmlDoc As XmlDocument = New XmlDocument()
            ' With no resolver, external resources referenced by the document are not fetched
            ' while it loads.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(sExportXML)

            Dim xmlCursor As XmlNode
            ' A file without the Header/SpatialExtent node makes xmlCursor Nothing. Reading its
            ' attributes then raises, and the Catch returns False.
            xmlCursor = xmlDoc.SelectSingleNode("//RAS2GIS/Header/SpatialExtent")
            ' The attribute text is read as a Double in the invariant culture's number format (a dot
            ' decimal), whatever the current culture.
            MinX = Double.Parse(xmlCursor.Attributes("XMin").Value, System.Globalization.CultureInfo.InvariantCulture)
            MinY = Double.Parse(xmlCursor.Attributes("YMin").Value, System.Globalization.CultureInfo.InvariantCulture)
            MaxX = Double.Parse(xmlCursor.Attributes("XMax").Value, System.Globalization.CultureInfo.InvariantCulture)
            MaxY = Double.Parse(xmlCursor.Attributes("YMax").Value, System.Globalization.CultureInfo.InvariantCulture)

            ' The document isn't needed after the four extent values are read.
            xmlDoc = Nothing

            If m_DataFormat = DataFormatType.Georas Then
                Dim pGeoRasFormat As Importer.GeoRasFormat = New Importer.GeoRasFormat

                ' A custom spatial reference (code 0) is passed whole; otherwise the factory code
                ' alone tells the importer which projection to use.
                If iSRFactoryCode = 0 Then
                    pGeoRasFormat.SpatialReference = pSR
                Else
                    pGeoRasFormat.ProjectionFactoryCode = iSRFactoryCode
                End If

                ' The data goes into a feature dataset named RasResults, which both import paths
                ' later look up by that name.
                pGeoRasFormat.FeatureDatasetName = "RasResults"

                Dim pEnv As IEnvelope = New Envelope

                pEnv.XMax = MaxX
                pEnv.YMax = MaxY
                pEnv.XMin = MinX
                pEnv.YMin = MinY
                pGeoRasFormat.Envelope = pEnv

                ' Same geodatabase path the caller opens, built from the output folder and the
                ' short name.
                sWs = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, GeoRasNetConfig.g_sGDBShortName)

                ' The last four characters, the .gdb extension, are removed to form the connection
                ' path, the same way FloodReadRASNoAPFrameWk_New does.
                wsconPar = ESRI.APWR.GISXDE.ArcGISCommun.Workspaces.ConnectionParams.WSConnectionParamsFactory.getGDBWorkspaceConnection(sWs.Substring(0, sWs.Length - 4))
                ' The reader also gets no resolver, so external references aren't fetched during
                ' import either.
                Dim pXMLReader1 As XmlTextReader = New XmlTextReader(sExportXML)
                pXMLReader1.XmlResolver = Nothing

                ' The importer reads the XML, creates the data in the target geodatabase with the
                ' given envelope and projection, and reports success as a Boolean.
                bDone = pGDEImporter2.Import(pXMLReader1, pGeoRasFormat, wsconPar)

                If bDone = False Then
                    System.Windows.Forms.MessageBox.Show("Failed to import RAS data!", "TelnoVik")
                    AddMessage("Failed to import RAS data!")
                End If

                pXMLReader1 = Nothing

            End If

            ' For the Georas format this is the importer's result; for any other format bDone
            ' stays False.
            Return bDone

        Catch ex As Exception
            ' Any exception, such as a missing file or an unreadable extent, is shown in full and
            ' turned into False.
            MsgBox("Failed to import RAS data" & vbLf & ex.ToString(), , "TelnoVik")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finds the format by XPath. The root element RAS2GIS is checked first and wins even when a
    ''' WorkspaceDefinition element is also present. A file that can't be read or parsed shows the
    ''' exception and falls through to unknown.
    ''' </summary>
    Private Function GetXmlDataFormat(ByVal XmlUri As String) As DataFormatType
        Try

            Dim xPathDoc As XPath.XPathDocument
            ' The reader is closed by Using as soon as the XPath document is built, so the file
            ' isn't held open.
            Using reader As XmlReader = XmlReader.Create(XmlUri)
                xPathDoc = New XPath.XPathDocument(reader)
            End Using

            Dim xNav As XPath.XPathNavigator = xPathDoc.CreateNavigator()
            ' /RAS2GIS matches only when it is the document root.
            Dim geoExpr As XPath.XPathExpression = xNav.Compile("/RAS2GIS")
            Dim geoIater As XPath.XPathNodeIterator = xNav.Select(geoExpr)

            ' MoveNext returns True when the expression matched at least one node.
            If geoIater.MoveNext Then
                Return DataFormatType.Georas

            End If

            ' //WorkspaceDefinition matches the element at any depth.
            Dim gxdeExpr As XPath.XPathExpression = xNav.Compile("//WorkspaceDefinition")
            Dim gxdeIater As XPath.XPathNodeIterator = xNav.Select(gxdeExpr)


            If gxdeIater.MoveNext() Then
                Return DataFormatType.GxDE
            End If
        Catch ex As Exception

            ' The message title names the configuration file as wrong whatever the actual
            ' exception is.
            System.Windows.Forms.MessageBox.Show(ex.ToString, "Wrong RAS Configuration XML!")
        End Try

        ' Reached when neither expression matches or after a caught exception.
        Return DataFormatType.unknown

    End Function
    ''' <summary>
    ''' Handles the importer's message-changed event by writing the new message to the form grid.
    ''' </summary>
    Private Sub Messages_Changed(ByVal sender As Object, ByVal e As ESRI.APWR.GISXDE.Message.GDEMsgChangeEventArgs)

        Dim GDEMsg As ESRI.APWR.GISXDE.Message.GDEMsg
        GDEMsg = e.ChangedItem
        AddMessage(GDEMsg)
        ' The import runs on the UI thread, so pumping messages lets the form repaint each new
        ' grid row while the import is still going.
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Appends an importer message as a row of time, type and text, scrolls the grid, and shows the
    ''' text in the status box. It writes to m_form, so only code running while the form exists can
    ''' call it.
    ''' </summary>
    Private Sub AddMessage(ByVal Msg As ESRI.APWR.GISXDE.Message.GDEMsg)

        Dim GDEMsgRow As New System.Windows.Forms.DataGridViewRow()
        Dim GDEMsgCell As System.Windows.Forms.DataGridViewCell

        GDEMsgCell = New System.Windows.Forms.DataGridViewTextBoxCell
        GDEMsgCell.Value = Msg.Time.ToString
        GDEMsgRow.Cells.Add(GDEMsgCell)

        GDEMsgCell = New System.Windows.Forms.DataGridViewTextBoxCell
        GDEMsgCell.Value = Msg.Type.ToString
        GDEMsgRow.Cells.Add(GDEMsgCell)

        GDEMsgCell = New System.Windows.Forms.DataGridViewTextBoxCell
        GDEMsgCell.Value = Msg.Message
        GDEMsgRow.Cells.Add(GDEMsgCell)

        ' Rows are added to GxDEMsgsDGV in arrival order, so the grid is a running log of the
        ' import.
        m_form.GxDEMsgsDGV.Rows.Add(GDEMsgRow)

        Dim iVisRow As Integer

        ' Keeps the newest row near the bottom of the view: for row index 12 the first displayed
        ' row becomes 7, while rows 0 to 5 scroll to themselves.
        If GDEMsgRow.Index > 5 Then
            iVisRow = GDEMsgRow.Index - 5
        Else
            iVisRow = GDEMsgRow.Index
        End If

        ' Update forces an immediate repaint, because the UI thread stays busy with the import.
        m_form.GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = iVisRow
        m_form.GxDEMsgsDGV.Update()

        m_form.statusTxt.Text = Msg.Message
        m_form.statusTxt.Update()

    End Sub
    ''' <summary>
    ''' Same log row as the GDEMsg overload, but for messages from this class: the current time and
    ''' the fixed type Informative are used.
    ''' </summary>
    Private Sub AddMessage(ByVal Msg As String)

        Dim GDEMsgRow As New System.Windows.Forms.DataGridViewRow()
        Dim GDEMsgCell As System.Windows.Forms.DataGridViewCell

        GDEMsgCell = New System.Windows.Forms.DataGridViewTextBoxCell
        ' Now gives the local clock time, formatted with the current culture.
        GDEMsgCell.Value = Now.ToString()
        GDEMsgRow.Cells.Add(GDEMsgCell)

        GDEMsgCell = New System.Windows.Forms.DataGridViewTextBoxCell
        GDEMsgCell.Value = "Informative"
        GDEMsgRow.Cells.Add(GDEMsgCell)

        GDEMsgCell = New System.Windows.Forms.DataGridViewTextBoxCell
        GDEMsgCell.Value = Msg
        GDEMsgRow.Cells.Add(GDEMsgCell)

        m_form.GxDEMsgsDGV.Rows.Add(GDEMsgRow)

        Dim iVisRow As Integer

        If GDEMsgRow.Index > 5 Then
            iVisRow = GDEMsgRow.Index - 5
        Else
            iVisRow = GDEMsgRow.Index
        End If

        m_form.GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = iVisRow
        m_form.GxDEMsgsDGV.Update()

        m_form.statusTxt.Text = Msg
        m_form.statusTxt.Update()

    End Sub

    ''' <summary>
    ''' Converts the configured TIN into a DTMGRID raster in the output folder at g_cellSize. Any
    ''' layer named DTMGRID is then removed from the map. It returns 0 on success, and also when
    ''' g_bTIN is False, and -99 on any exception; callers compare the result with 0.
    ''' </summary>
    Private Function ConvertTerrainTIN2GRID() As Integer
        Try
            If GeoRasNetConfig.g_bTIN = True Then
                Dim pRasterDS As IRasterDataset
                ' The raster is written to disk with the name DTMGRID, which the callers later
                ' test with OpenRasterDataset to decide whether to convert again.
                pRasterDS = tinUtil.ConvertTINtoGrid1(m_pApp, GeoRasNetConfig.g_sTINFullName, GeoRasNetConfig.g_sOutDirFullName, "DTMGRID", GeoRasNetConfig.g_cellSize, True, "", Nothing, Nothing)
                pRasterDS = Nothing

                Dim pTinLayer As ILayer
                ' When the conversion added a DTMGRID layer to the map, it is removed so only the
                ' raster file remains.
                pTinLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(m_pMap, "DTMGRID", False)
                If Not pTinLayer Is Nothing Then
                    m_pMap.DeleteLayer(pTinLayer)
                End If
            End If

            ' Reached when no exception was raised, whether or not a conversion ran.
            ConvertTerrainTIN2GRID = 0

        Catch ex As Exception
            ' -99 is this method's failure code.
            ConvertTerrainTIN2GRID = -99
        End Try
    End Function

    ''' <summary>
    ''' Opens a TIN by path and rasterizes its elevation over the TIN's full extent as
    ''' floating-point cells of size iGridSize. It returns the new raster dataset, or Nothing after
    ''' a message when the TIN can't be opened or the conversion raises.
    ''' </summary>
    Private Function ConvertTINtoGrid(ByVal sTINName As String, ByVal sGridDir As String, ByVal sGridName As String, ByVal iGridSize As Double, Optional ByVal bPersistent As Boolean = False) As IRasterDataset
        Err.Clear()
        On Error GoTo L0
        Dim pTin As ITinAdvanced
        Dim pGeodataset As IGeoDataset
        Dim pExtent As IEnvelope

        ' GetTINFromName returns Nothing instead of raising, so the explicit check gives a clearer
        ' message that includes the path.
        pTin = GetTINFromName(sTINName)

        If pTin Is Nothing Then
            MsgBox("Failed to open TIN at the following location:" & vbLf & sTINName)
            Return Nothing
        End If

        pGeodataset = pTin

        pExtent = pGeodataset.Extent
        ' The TIN's own extent is used, so the grid covers the whole surface. bPersistent decides
        ' whether the raster is kept on disk.
        ConvertTINtoGrid = TinToRaster(pTin, esriRasterizationType.esriElevationAsRaster, sGridDir, sGridName, rstPixelType.PT_FLOAT, iGridSize, pExtent, bPersistent)

        pExtent = Nothing
        pTin = Nothing
        pGeodataset = Nothing
        Exit Function
L0:
        ' The handler reports the source and description of the error and returns Nothing.
        MsgBox("Error in clsMFloodDelineation::ConvertTINtoGrid" & vbCrLf & Err.Source & vbCrLf & Err.Description)
        ConvertTINtoGrid = Nothing
    End Function

    ''' <summary>
    ''' Creates a Tin object and initialises it from the given path. Any failure, such as a wrong
    ''' path, returns Nothing.
    ''' </summary>
    Private Function GetTINFromName(ByVal sName As String) As ITin
        On Error GoTo L0
        Dim pTin As ITinAdvanced
        pTin = New Tin
        ' Init opens the TIN stored at that path.
        pTin.Init(sName)
        GetTINFromName = pTin
        Exit Function
L0:
        GetTINFromName = Nothing
    End Function

    ''' <summary>
    ''' Passes all arguments straight to tinUtil.TinToRaster and returns its result unchanged.
    ''' </summary>
    Public Function TinToRaster(ByVal pTin As ITinAdvanced, ByVal eRastConvType As esriRasterizationType, ByVal sDir As String, ByVal sName As String, _
    ByVal ePixelType As rstPixelType, ByVal cellsize As Double, ByVal pExtent As IEnvelope, ByVal bPerm As Boolean) As IRasterDataset
        Return tinUtil.TinToRaster(pTin, eRastConvType, sDir, sName, ePixelType, cellsize, pExtent, bPerm)
    End Function


    ''' <summary>
    ''' Opens a raster workspace at sDir and creates a one-band dataset with the given origin, size,
    ''' cell sizes, pixel type and spatial reference. There is no error handling, so any failure
    ''' reaches the caller.
    ''' </summary>
    Public Function CreateRasterSurf(ByVal sDir As String, ByVal sName As String, ByVal sFormat As String, ByVal pOrigin As IPoint, _
    ByVal ncol As Integer, ByVal nrow As Integer, ByVal cellsizeX As Double, ByVal cellsizeY As Double, _
    ByVal ePixelType As rstPixelType, ByVal pSR As ISpatialReference2, ByVal bPerm As Boolean) As IRasterDataset

        Dim pWSfac As IWorkspaceFactory
        Dim pWS As IWorkspace
        Dim pRasterWS As IRasterWorkspace2
        Dim pRasterDS As IRasterDataset
        Dim nbands As Integer


        ' RasterWorkspaceFactory opens a folder, so sDir must be an existing directory.
        pWSfac = New RasterWorkspaceFactory

        pWS = pWSfac.OpenFromFile(sDir, 0)

        pRasterWS = pWS

        nbands = 1

        ' Exactly one band is created because nbands is fixed at 1.
        pRasterDS = pRasterWS.CreateRasterDataset(sName, sFormat, pOrigin, ncol, nrow, cellsizeX, cellsizeY, nbands, ePixelType, pSR, bPerm)


        Return pRasterDS

    End Function


    ''' <summary>
    ''' Returns the given band of a raster dataset through the IRawPixels interface for direct pixel
    ''' access. band is a zero-based index into the band collection.
    ''' </summary>
    Public Function GetRawPixels(ByVal pRDS As IRasterDataset, ByVal band As Integer) As IRawPixels
        Dim pRasterBandCol As IRasterBandCollection
        pRasterBandCol = pRDS
        Dim pRasterBand As IRasterBand
        ' A band index beyond the band count raises, since there is no error handling here.
        pRasterBand = pRasterBandCol.Item(band)
        GetRawPixels = pRasterBand
    End Function

    ''' <summary>
    ''' Opens a raster by name inside the folder sDir through dbUtil. Any failure shows a message
    ''' and returns Nothing.
    ''' </summary>
    Public Function OpenRasterDataset(ByVal sDir As String, ByVal sName As String) As IRasterDataset
        On Error GoTo L0
        Dim pRWS As IRasterWorkspace
        ' dbUtil.OpenRasterWorkspace gives the raster workspace for the folder; the dataset is
        ' then opened by name within it.
        pRWS = dbUtil.OpenRasterWorkspace(sDir)
        OpenRasterDataset = pRWS.OpenRasterDataset(sName)
        Exit Function
L0:
        MsgBox("Error in clsMFloodDelineation::OpenRasterDataset" & vbCrLf & Err.Source & vbCrLf & Err.Description)

    End Function

    ''' <summary>
    ''' Finds a table by name in the dataset's workspace and adds it to the map as a standalone
    ''' table only when the table of contents doesn't already list it. It returns the table when
    ''' found (added or not), and Nothing when it is missing or any step fails.
    ''' </summary>
    Private Function AddTableLayer(ByVal pMap As IMap, ByVal pDataset As IDataset, ByVal sTableName As String) As ITable
        On Error GoTo L0

        Dim pTable As ITable, pWorkspace As IWorkspace
        Dim pMxDoc As IMxDocument, pContentsView As IContentsView
        Dim pStandaloneTable As IStandaloneTable
        Dim pStandaloneTableColl As IStandaloneTableCollection

        pMxDoc = m_pApp.Document
        pContentsView = m_pMXDoc.CurrentContentsView
        pWorkspace = pDataset.Workspace

        pStandaloneTableColl = pMap

        ' The lookup is in the dataset's workspace, so the result tables must sit in the same
        ' geodatabase as that dataset.
        pTable = ApConfigWork.pApProgMgr.pUtils.GetpTableInWorkspace(pWorkspace, sTableName)
        If Not pTable Is Nothing Then
            AddTableLayer = pTable

            ' The name check keeps reruns from adding a second copy of the same table to the table
            ' of contents.
            If IsTableInTOC(m_pMap, sTableName) = False Then
                pStandaloneTable = New StandaloneTable
                pStandaloneTable.Table = pTable
                pStandaloneTableColl.AddStandaloneTable(pStandaloneTable)
                ' The contents view is refreshed so the new table shows at once.
                pContentsView.Refresh(pStandaloneTableColl)
            End If
            ' Returns with the table already assigned as the result.
            Exit Function
        End If

        Exit Function
L0:
        AddTableLayer = Nothing
    End Function

    ''' <summary>
    ''' Reports whether a standalone table with the given name is in the map, comparing dataset
    ''' names without regard to case. A Nothing map or an empty name returns False without
    ''' searching.
    ''' </summary>
    Private Function IsTableInTOC(ByVal pMap As IMap, ByVal sTableName As String) As Boolean

        Dim pStandaloneTable As IStandaloneTable
        Dim pTblColl As IStandaloneTableCollection
        Dim pDs As IDataset
        Dim i As Integer
        On Error GoTo L0

        ' An empty or missing argument exits with the Boolean default, False.
        If pMap Is Nothing Then Exit Function
        If sTableName = "" Then Exit Function

        pTblColl = pMap

        IsTableInTOC = False
        ' Standalone tables are scanned in order and the first case-insensitive name match ends
        ' the search.
        For i = 0 To pTblColl.StandaloneTableCount - 1
            pStandaloneTable = pTblColl.StandaloneTable(i)
            pDs = pStandaloneTable
            ' The dataset name of the standalone table is compared, not its display name in the
            ' table of contents.
            If UCase(pDs.Name) = UCase(sTableName) Then
                IsTableInTOC = True
                Exit Function
            End If
        Next

        Exit Function
L0:
        IsTableInTOC = False
    End Function

    ''' <summary>
    ''' Builds the Velocities point layer. For each cut line it finds the VelocityData rows with the
    ''' same river, reach and station, and places a point at each row's AlongF fraction of the line,
    ''' copying the row's values. An existing Velocities class is emptied first, so reruns replace
    ''' points. It returns True on success and False when inputs are missing or an error occurs,
    ''' discarding that session's edits.
    ''' </summary>
    Private Function CreateVelocityPoints() As Boolean

        On Error GoTo L0

        ' Without an output folder nothing can be opened; exiting returns the default False.
        If GeoRasNetConfig.g_sOutDirFullName = "" Then
            MsgBox("Failed to get output location", , m_sTitle)
            Exit Function
        End If

        ' When neither import path set the workspace, for example after ReadRASData on an existing
        ' import, it is opened from the output folder.
        If m_pWS Is Nothing Then m_pWS = ApConfigWork.pApProgMgr.pUtils.OpenAccessWorkSpace(GeoRasNetConfig.g_sOutDirFullName)
        If m_pFWS Is Nothing Then m_pFWS = m_pWS
        Dim pTable As ITable
        ' A missing VelocityData table is not an error; the method returns False and the caller
        ' moves on.
        pTable = ApConfigWork.pApProgMgr.pUtils.GetpTableInWorkspace(m_pWS, "VelocityData")
        If pTable Is Nothing Then
            Return False
        End If
        'Cut line layer already loaded in XS simulation program
        GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClass(m_pFWS, "XSCutlines")
        ' The cut lines are reopened from the workspace here, and without them no points can be
        ' placed.
        If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            MsgBox("Failed to get XS cutlines layer!" & vbLf & "Can not create velocity layer", , m_sTitle)
            Return False
        End If

        Dim pCursor As IMouseCursor

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
            pCursor.SetCursor(2)
        End If

        ' Loop through the cut line 
        Dim pFCur As IFeatureCursor
        ' The feature cursor is opened before the count check and walked in the main loop below.
        pFCur = GeoRasNetConfig.g_pXSectionFC.Search(Nothing, False)
        Dim iCount As Integer
        ' A cut line class with no features stops the method before any output class is created or
        ' emptied.
        iCount = GeoRasNetConfig.g_pXSectionFC.FeatureCount(Nothing)
        If iCount = 0 Then
            MsgBox("No features found in the XS Cutline layer!" & vbLf & "Failed to create velocity layer", , m_sTitle)
            Return False
        End If

        ' Create Velocity Features(points)
        Dim pFC As IFeatureClass

        Dim m_sVelFCName As String
        m_sVelFCName = "Velocities"

        Dim pFDS As IFeatureDataset
        ' The output class is looked up in the workspace of the cut line dataset and created
        ' inside that dataset, so the points share its spatial reference.
        pFDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
        Dim pWorkspace As IWorkspace
        pWorkspace = pFDS.Workspace
        ' Velocities is looked up through the cut line dataset's workspace; the other three
        ' builders use m_pWS.
        pFC = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(pWorkspace, m_sVelFCName)
        Dim pTab As ITable

        If pFC Is Nothing Then
            pFC = ApConfigWork.pApProgMgr.pUtils.CreateDatasetFeatureClass(pFDS, m_sVelFCName, esriFeatureType.esriFTSimple, esriGeometryType.esriGeometryPoint, Nothing)
        Else
            ' DeleteSearchedRows with no filter removes every existing point, so each run rebuilds
            ' the layer from the current table.
            pTab = pFC
            pTab.DeleteSearchedRows(Nothing)
        End If
        ' The output class is published in GeoRasNetConfig so other code can find the velocity
        ' points.
        GeoRasNetConfig.g_pVelPointsFC = pFC
        Dim i As Integer, pOIDs As ILongArray
        ' The table's fields are copied onto the output class so CopyRow2RowValue can match them
        ' by name.
        dbUtil.CopyFieldsFromTable2FeatureClass(pTable, pFC, i, pOIDs)

        'Get Index of River, Reach and Station in XS Layer
        m_iRiverFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sRiverFieldInXS)
        ' These indexes are taken on the cut line class and must be valid before the loop reads
        ' river, reach and station from each feature.
        m_iReachFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sReachFieldInXS)
        m_iStationFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sStationFieldInXS)
        ' Each validator shows which field is missing; False here leaves the emptied output class
        ' without points.
        If ValidateFieldsInXSLayer() = False Then Return False

        'Get Velocity Index
        m_iRiverField = pTable.FindField(m_sRiverField)
        ' Indexes on VelocityData. All six, including the velocity and profile columns, are
        ' checked by ValidateFieldsInVelTable.
        m_iReachField = pTable.FindField(m_sReachField)
        m_iStationField = pTable.FindField(m_sStationField)
        m_iAlongField = pTable.FindField(m_sAlongField)
        m_iVelocityField = pTable.FindField(m_sVelocityField)
        m_iProfileField = pTable.FindField(m_sProfileField)

        ' A missing result column stops the method before editing starts.
        If ValidateFieldsInVelTable() = False Then Return False

        Dim s As UID
        s = New UID
        Dim pWE As IWorkspaceEdit
        pWE = m_pWS
        ' Editing is started only when not already active, so a session opened elsewhere is reused
        ' and is still stopped with a save at the end.
        If pWE.IsBeingEdited = False Then
            pWE.StartEditing(False)
        End If

        Dim pQF As IQueryFilter
        pQF = New QueryFilter
        Dim pCursor2 As ICursor
        Dim vFeat As IFeature, pResultFeature As IFeature
        Dim pPolyline As ICurve2, pPnt As IPoint
        Dim dTestVal As Double, pVelRow As IRow
        ' Every cut line is visited. A line with no matching rows produces no points, and one with
        ' several rows (one per profile, say) produces one point per row.
        vFeat = pFCur.NextFeature
        While Not vFeat Is Nothing
            'Get values from the cut line feature
            Dim sRiver, sReach As String
            Dim dStation As Double
            sRiver = vFeat.Value(m_iRiverFieldInXS)
            sReach = vFeat.Value(m_iReachFieldInXS)
            dStation = vFeat.Value(m_iStationFieldInXS)
            'Get velocity value associated with cut line
            pQF.WhereClause = m_sRiverField & "='" & Replace(sRiver, "'", "''") & "'" & " AND " & _
                              m_sReachField & "='" & Replace(sReach, "'", "''") & "'" & " AND " & _
                              m_sStationField & "=" & Convert.ToString(dStation, System.Globalization.CultureInfo.InvariantCulture)
            ' River and reach codes are quoted, with any embedded single quote doubled so the SQL
            ' literal stays valid. The station must equal the cut line's ProfileM value, written in
            ' the invariant culture (a dot decimal).
            pCursor2 = pTable.Search(pQF, False)

            ' For river Bear, reach Upper and station 1250.5 the filter becomes RiverCode='Bear'
            ' AND ReachCode='Upper' AND ProfileM=1250.5, and every matching velocity row becomes
            ' one point.
            If Not pCursor2 Is Nothing Then
                pVelRow = pCursor2.NextRow
                While Not pVelRow Is Nothing
                    ' AlongF is read as a fraction because QueryPoint is called with asRatio True.
                    ' On a 200 m cut line, 0.25 places the point 50 m from the start. With no
                    ' extension, values outside 0 to 1 land on the nearest endpoint.
                    dTestVal = pVelRow.Value(m_iAlongField)
                    pPolyline = vFeat.Shape
                    pPnt = New Point
                    ' QueryPoint fills the supplied point, which is why a new Point is made for
                    ' every row.
                    pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, dTestVal, True, pPnt)
                    pResultFeature = pFC.CreateFeature
                    pResultFeature.Shape = pPnt
                    ' CopyRow2RowValue copies the values onto the new feature by field name and
                    ' stores it; the Store call after it writes the same feature again.
                    CopyRow2RowValue(pVelRow, pResultFeature)
                    pResultFeature.Store()
                    pVelRow = pCursor2.NextRow
                End While
            End If
            vFeat = pFCur.NextFeature
        End While

        'Stop editing workspace'
        If pWE.IsBeingEdited = True Then
            ' Saves all new points in one commit.
            pWE.StopEditing(True)
        End If

        Dim pFieldLayer As IFeatureLayer
        ' The layer is added only when the map has none for this class and workspace, so reruns
        ' refresh data without duplicating layers.
        pFieldLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(m_pMap, pFC.AliasName, pWorkspace.PathName)
        If pFieldLayer Is Nothing Then
            pFieldLayer = New FeatureLayer
            pFieldLayer.FeatureClass = pFC
            pFieldLayer.Name = pFC.AliasName
            m_pMap.AddLayer(pFieldLayer)
            'Expand the new layer
            tinUtil.ExpandLayer(pFieldLayer, False)
        End If

        ' Runs for a new or an existing layer, so its legend ends in the same state either way.
        If Not pFieldLayer Is Nothing Then
            'Expand the old layer
            tinUtil.ExpandLayer(pFieldLayer, False)
        End If


        If Not pCursor Is Nothing Then
            pCursor.SetCursor(0)
            pCursor = Nothing
        End If

        Return True

        Exit Function
L0:
        ' On any error the session is stopped without saving, discarding that run's points, and
        ' the method returns False.
        If pWE.IsBeingEdited = True Then
            pWE.StopEditing(False)
        End If
        Return False

    End Function

    ''' <summary>
    ''' Builds the IceThickness point layer from IceThicknessData with the same matching and
    ''' placement rules as CreateVelocityPoints. The output class is looked up in m_pWS and created
    ''' in the cut line dataset.
    ''' </summary>
    Private Function CreateIcePoints() As Boolean

        On Error GoTo L0

        If GeoRasNetConfig.g_sOutDirFullName = "" Then
            MsgBox("Failed to get output location", , m_sTitle)
            Exit Function
        End If

        ' Same fallback as the velocity builder: the output folder workspace is opened when none
        ' is set.
        If m_pWS Is Nothing Then m_pWS = ApConfigWork.pApProgMgr.pUtils.OpenAccessWorkSpace(GeoRasNetConfig.g_sOutDirFullName)
        If m_pFWS Is Nothing Then m_pFWS = m_pWS
        Dim pTable As ITable
        ' A missing ice table just returns False.
        pTable = ApConfigWork.pApProgMgr.pUtils.GetpTableInWorkspace(m_pWS, "IceThicknessData")
        If pTable Is Nothing Then
            Return False
        End If

        'Cut line layer already loaded in XS simulation program

        If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            ' Unlike the velocity builder, the cut lines aren't reopened; the class already stored
            ' in GeoRasNetConfig is used.
            MsgBox("XS cutlines layer is missing!" & vbLf & "Failed to create Ice layer", , m_sTitle)
            Return False
        End If

        Dim pCursor As IMouseCursor

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
            pCursor.SetCursor(2)
        End If

        ' Loop through the cut line 
        Dim pFCur As IFeatureCursor
        ' Every cut line is visited, and empty classes stop before any output is changed.
        pFCur = GeoRasNetConfig.g_pXSectionFC.Search(Nothing, False)
        Dim iCount As Integer
        iCount = GeoRasNetConfig.g_pXSectionFC.FeatureCount(Nothing)
        If iCount = 0 Then
            MsgBox("No features found in the XS Cutline layer!" & vbLf & "Failed to create Ice layer", , m_sTitle)
            Return False
        End If

        ' Create Ice Features(points)
        Dim pFC As IFeatureClass

        Dim m_sIceFCName As String
        m_sIceFCName = "IceThickness"

        Dim pFDS As IFeatureDataset
        pFDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
        Dim pWorkspace As IWorkspace
        ' The output class lookup uses m_pWS here, not the cut line dataset's workspace.
        pWorkspace = m_pWS
        pFC = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(pWorkspace, m_sIceFCName)
        Dim pTab As ITable

        ' Existing points are deleted first so each run reflects the current table.
        If pFC Is Nothing Then
            pFC = ApConfigWork.pApProgMgr.pUtils.CreateDatasetFeatureClass(pFDS, m_sIceFCName, esriFeatureType.esriFTSimple, esriGeometryType.esriGeometryPoint, Nothing)
        Else
            pTab = pFC
            pTab.DeleteSearchedRows(Nothing)
        End If
        ' Published in GeoRasNetConfig so the ice points class can be found after this run.
        GeoRasNetConfig.g_pIcePointsFC = pFC
        Dim i As Integer, pOIDs As ILongArray
        dbUtil.CopyFieldsFromTable2FeatureClass(pTable, pFC, i, pOIDs)

        'Get Index of River, Reach and Station in XS Layer
        m_iRiverFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sRiverFieldInXS)
        m_iReachFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sReachFieldInXS)
        m_iStationFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sStationFieldInXS)
        ' Same cut-line field check as the velocity builder.
        If ValidateFieldsInXSLayer() = False Then Return False

        'Get Ice Index
        m_iRiverField = pTable.FindField(m_sRiverField)
        m_iReachField = pTable.FindField(m_sReachField)
        m_iStationField = pTable.FindField(m_sStationField)
        m_iAlongField = pTable.FindField(m_sAlongField)
        ' The ice value column index goes into m_iIceField.
        m_iIceField = pTable.FindField(m_sIceField)
        m_iProfileField = pTable.FindField(m_sProfileField)

        ' The validation also reads m_iVelocityField, which only CreateVelocityPoints sets. This
        ' method therefore relies on that one having run first in the same instance.
        If ValidateFieldsInVelTable() = False Then Return False

        Dim pWE As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit
        pWE = m_pWS
        ' An existing edit session is reused; otherwise one is started without undo.
        If pWE.IsBeingEdited = False Then
            pWE.StartEditing(False)
        End If

        Dim pQF As IQueryFilter
        pQF = New QueryFilter
        Dim pCursor2 As ICursor
        Dim vFeat As IFeature, pResultFeature As IFeature
        Dim pPolyline As ICurve2, pPnt As IPoint
        Dim dTestVal As Double, pVelRow As IRow
        vFeat = pFCur.NextFeature
        While Not vFeat Is Nothing
            'Get values from the cut line feature
            Dim sRiver, sReach As String
            Dim dStation As Double
            sRiver = vFeat.Value(m_iRiverFieldInXS)
            sReach = vFeat.Value(m_iReachFieldInXS)
            dStation = vFeat.Value(m_iStationFieldInXS)
            'Get ice value associated with cut line
            pQF.WhereClause = m_sRiverField & "='" & Replace(sRiver, "'", "''") & "'" & " AND " & _
                              m_sReachField & "='" & Replace(sReach, "'", "''") & "'" & " AND " & _
                              m_sStationField & "=" & Convert.ToString(dStation, System.Globalization.CultureInfo.InvariantCulture)
            ' Same filter form as the velocity builder: quoted river and reach codes plus the
            ' station in the invariant culture.
            pCursor2 = pTable.Search(pQF, False)

            If Not pCursor2 Is Nothing Then
                pVelRow = pCursor2.NextRow
                While Not pVelRow Is Nothing
                    dTestVal = pVelRow.Value(m_iAlongField)
                    pPolyline = vFeat.Shape
                    pPnt = New Point
                    ' AlongF is again a fraction of the cut line length, clamped to the line's
                    ' endpoints.
                    pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, dTestVal, True, pPnt)
                    pResultFeature = pFC.CreateFeature
                    pResultFeature.Shape = pPnt
                    CopyRow2RowValue(pVelRow, pResultFeature)
                    pResultFeature.Store()
                    pVelRow = pCursor2.NextRow
                End While
            End If
            vFeat = pFCur.NextFeature
        End While

        'Stop editing workspace'
        If pWE.IsBeingEdited = True Then
            pWE.StopEditing(True)
        End If

        Dim pFieldLayer As IFeatureLayer, pLayer As ILayer
        pFieldLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(m_pMap, pFC.AliasName, pWorkspace.PathName)
        ' Layer added only when absent, then expanded like the velocity layer.
        If pFieldLayer Is Nothing Then
            pFieldLayer = New FeatureLayer
            pFieldLayer.FeatureClass = pFC
            pFieldLayer.Name = pFC.AliasName
            m_pMap.AddLayer(pFieldLayer)
            'Expand the new layer
            pLayer = pFieldLayer
            tinUtil.ExpandLayer(pLayer, False)
        End If

        If Not pFieldLayer Is Nothing Then
            'Expand the old layer
            pLayer = pFieldLayer
            tinUtil.ExpandLayer(pFieldLayer, False)
        End If


        If Not pCursor Is Nothing Then
            pCursor.SetCursor(0)
            pCursor = Nothing
        End If

        Return True

        Exit Function
L0:
        ' On error, unsaved ice points are discarded and False is returned.
        If pWE.IsBeingEdited = True Then
            pWE.StopEditing(False)
        End If
        Return False

    End Function

    ''' <summary>
    ''' Builds the Stress point layer from ShearStressData with the same rules as the other
    ''' builders. The shear stress column index is kept in m_iIceField.
    ''' </summary>
    Private Function CreateStressPoints() As Boolean

        On Error GoTo L0

        If GeoRasNetConfig.g_sOutDirFullName = "" Then
            MsgBox("Failed to get output location", , m_sTitle)
            Exit Function
        End If

        If m_pWS Is Nothing Then m_pWS = ApConfigWork.pApProgMgr.pUtils.OpenAccessWorkSpace(GeoRasNetConfig.g_sOutDirFullName)
        If m_pFWS Is Nothing Then m_pFWS = m_pWS
        Dim pTable As ITable
        ' A missing ShearStressData table returns False without a message.
        pTable = ApConfigWork.pApProgMgr.pUtils.GetpTableInWorkspace(m_pWS, "ShearStressData")
        If pTable Is Nothing Then
            Return False
        End If

        'Cut line layer already loaded in XS simulation program

        If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            MsgBox("XS cutlines layer is missing!" & vbLf & "Failed to create Ice layer", , m_sTitle)
            Return False
        End If

        Dim pCursor As IMouseCursor

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
            pCursor.SetCursor(2)
        End If

        ' Loop through the cut line 
        Dim pFCur As IFeatureCursor
        pFCur = GeoRasNetConfig.g_pXSectionFC.Search(Nothing, False)
        Dim iCount As Integer
        iCount = GeoRasNetConfig.g_pXSectionFC.FeatureCount(Nothing)
        If iCount = 0 Then
            MsgBox("No features found in the XS Cutline layer!" & vbLf & "Failed to create Ice layer", , m_sTitle)
            Return False
        End If

        ' Create Stress Features(points)
        Dim pFC As IFeatureClass

        ' The output class is named Stress; ApplySymbology has no case for that alias, so symbols
        ' come from ApplySymbology2RASResultLayers or the defaults.
        Dim sStressFCName As String
        sStressFCName = "Stress"

        Dim pFDS As IFeatureDataset
        pFDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
        Dim pWorkspace As IWorkspace
        ' Like the ice builder, the output class is looked up in m_pWS.
        pWorkspace = m_pWS
        pFC = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(pWorkspace, sStressFCName)
        Dim pTab As ITable

        If pFC Is Nothing Then
            pFC = ApConfigWork.pApProgMgr.pUtils.CreateDatasetFeatureClass(pFDS, sStressFCName, esriFeatureType.esriFTSimple, esriGeometryType.esriGeometryPoint, Nothing)
        Else
            pTab = pFC
            ' All earlier stress points are removed before rebuilding.
            pTab.DeleteSearchedRows(Nothing)
        End If
        GeoRasNetConfig.g_pStressPointsFC = pFC
        Dim i As Integer, pOIDs As ILongArray
        dbUtil.CopyFieldsFromTable2FeatureClass(pTable, pFC, i, pOIDs)

        'Get Index of River, Reach and Station in XS Layer
        m_iRiverFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sRiverFieldInXS)
        m_iReachFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sReachFieldInXS)
        m_iStationFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sStationFieldInXS)
        If ValidateFieldsInXSLayer() = False Then
            Return False
        End If

        'Get Stress Index
        m_iRiverField = pTable.FindField(m_sRiverField)
        m_iReachField = pTable.FindField(m_sReachField)
        m_iStationField = pTable.FindField(m_sStationField)
        m_iAlongField = pTable.FindField(m_sAlongField)
        ' The ShearStres column index is stored in the shared m_iIceField.
        m_iIceField = pTable.FindField(m_sStressField)
        m_iProfileField = pTable.FindField(m_sProfileField)

        ' Validation covers the shared columns and relies on m_iVelocityField from an earlier
        ' CreateVelocityPoints call.
        If ValidateFieldsInVelTable() = False Then Return False

        Dim pWE As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit
        pWE = m_pWS
        If pWE.IsBeingEdited = False Then
            pWE.StartEditing(False)
        End If

        Dim pQF As IQueryFilter
        pQF = New QueryFilter
        Dim pCursor2 As ICursor
        Dim vFeat As IFeature, pResultFeature As IFeature
        Dim pPolyline As ICurve2, pPnt As IPoint
        Dim dTestVal As Double, pVelRow As IRow
        vFeat = pFCur.NextFeature
        While Not vFeat Is Nothing
            'Get values from the cut line feature
            Dim sRiver, sReach As String
            Dim dStation As Double
            sRiver = vFeat.Value(m_iRiverFieldInXS)
            sReach = vFeat.Value(m_iReachFieldInXS)
            dStation = vFeat.Value(m_iStationFieldInXS)
            'Get stress value associated with cut line
            pQF.WhereClause = m_sRiverField & "='" & Replace(sRiver, "'", "''") & "'" & " AND " & _
                              m_sReachField & "='" & Replace(sReach, "'", "''") & "'" & " AND " & _
                              m_sStationField & "=" & Convert.ToString(dStation, System.Globalization.CultureInfo.InvariantCulture)
            pCursor2 = pTable.Search(pQF, False)

            If Not pCursor2 Is Nothing Then
                pVelRow = pCursor2.NextRow
                While Not pVelRow Is Nothing
                    dTestVal = pVelRow.Value(m_iAlongField)
                    pPolyline = vFeat.Shape
                    pPnt = New Point
                    ' Placement uses AlongF as a fraction of the cut line, as in the other
                    ' builders.
                    pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, dTestVal, True, pPnt)
                    pResultFeature = pFC.CreateFeature
                    pResultFeature.Shape = pPnt
                    CopyRow2RowValue(pVelRow, pResultFeature)
                    pResultFeature.Store()
                    pVelRow = pCursor2.NextRow
                End While
            End If
            vFeat = pFCur.NextFeature
        End While

        'Stop editing workspace'
        If pWE.IsBeingEdited = True Then
            pWE.StopEditing(True)
        End If

        Dim pFieldLayer As IFeatureLayer, pLayer As ILayer
        pFieldLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(m_pMap, pFC.AliasName, pWorkspace.PathName)
        If pFieldLayer Is Nothing Then
            pFieldLayer = New FeatureLayer
            pFieldLayer.FeatureClass = pFC
            pFieldLayer.Name = pFC.AliasName
            m_pMap.AddLayer(pFieldLayer)
            'Expand the new layer
            pLayer = pFieldLayer
            tinUtil.ExpandLayer(pLayer, False)
        End If

        If Not pFieldLayer Is Nothing Then
            'Expand the old layer
            pLayer = pFieldLayer
            tinUtil.ExpandLayer(pFieldLayer, False)
        End If

        If Not pCursor Is Nothing Then
            pCursor.SetCursor(0)
            pCursor = Nothing
        End If
        Return True

        Exit Function
L0:
        If pWE.IsBeingEdited = True Then
            pWE.StopEditing(False)
        End If
        Return False

    End Function
    ''' <summary>
    ''' Makes sure a polygon class named sLayerName exists in the cut line dataset, creating it when
    ''' missing. The pFDS argument is replaced by the cut line dataset before use. Errors are
    ''' swallowed and no value is returned.
    ''' </summary>
    Private Function CreateTempFeatureClass(ByVal pFDS As IFeatureDataset, ByVal sLayerName As String) As Boolean
        Try

            '9-18-07 pCutlineFC temporarily
            pFDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset

            ' The lookup uses the dataset's workspace, so an existing class of that name anywhere
            ' in it counts as present.
            Dim pWorkspace As IWorkspace = pFDS.Workspace
            Dim pFC2 As IFeatureClass

            pFC2 = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(pWorkspace, sLayerName)

            ' The new class is a simple polygon class created inside the cut line dataset.
            If pFC2 Is Nothing Then
                pFC2 = ApConfigWork.pApProgMgr.pUtils.CreateDatasetFeatureClass(pFDS, sLayerName, esriFeatureType.esriFTSimple, esriGeometryType.esriGeometryPolygon, Nothing)
            Else
            End If

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Builds the Power point layer from StreamPowerData with the same rules as the other builders.
    ''' The stream power column index is kept in m_iIceField.
    ''' </summary>
    Private Function CreatePowerPoints() As Boolean

        On Error GoTo L0

        If GeoRasNetConfig.g_sOutDirFullName = "" Then
            MsgBox("Failed to get output location", , m_sTitle)
            Exit Function
        End If

        If m_pWS Is Nothing Then m_pWS = ApConfigWork.pApProgMgr.pUtils.OpenAccessWorkSpace(GeoRasNetConfig.g_sOutDirFullName)
        If m_pFWS Is Nothing Then m_pFWS = m_pWS
        Dim pTable As ITable
        ' A missing StreamPowerData table returns False without a message.
        pTable = ApConfigWork.pApProgMgr.pUtils.GetpTableInWorkspace(m_pWS, "StreamPowerData")
        If pTable Is Nothing Then
            Return False
        End If

        'Cut line layer already loaded in XS simulation program

        If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            MsgBox("XS cutlines layer is missing!" & vbLf & "Failed to create Ice layer", , m_sTitle)
            Return False
        End If

        Dim pCursor As IMouseCursor

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
            pCursor.SetCursor(2)
        End If

        ' Loop through the cut line 
        Dim pFCur As IFeatureCursor
        pFCur = GeoRasNetConfig.g_pXSectionFC.Search(Nothing, False)
        Dim iCount As Integer
        iCount = GeoRasNetConfig.g_pXSectionFC.FeatureCount(Nothing)
        If iCount = 0 Then
            MsgBox("No features found in the XS Cutline layer!" & vbLf & "Failed to create Ice layer", , m_sTitle)
            Return False
        End If

        ' Create Power Features(points)
        Dim pFC As IFeatureClass

        Dim sPowerFCName As String
        ' The output class is named Power and lives in the cut line dataset.
        sPowerFCName = "Power"

        Dim pFDS As IFeatureDataset
        pFDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
        Dim pWorkspace As IWorkspace
        pWorkspace = m_pWS
        pFC = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(pWorkspace, sPowerFCName)
        Dim pTab As ITable

        If pFC Is Nothing Then
            pFC = ApConfigWork.pApProgMgr.pUtils.CreateDatasetFeatureClass(pFDS, sPowerFCName, esriFeatureType.esriFTSimple, esriGeometryType.esriGeometryPoint, Nothing)
        Else
            pTab = pFC
            pTab.DeleteSearchedRows(Nothing)
        End If
        GeoRasNetConfig.g_pPowerPointsFC = pFC
        Dim i As Integer, pOIDs As ILongArray
        dbUtil.CopyFieldsFromTable2FeatureClass(pTable, pFC, i, pOIDs)

        'Get Index of River, Reach and Station in XS Layer
        m_iRiverFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sRiverFieldInXS)
        m_iReachFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sReachFieldInXS)
        m_iStationFieldInXS = GeoRasNetConfig.g_pXSectionFC.FindField(m_sStationFieldInXS)
        If ValidateFieldsInXSLayer() = False Then
            Return False
        End If

        'Get Power Index
        m_iRiverField = pTable.FindField(m_sRiverField)
        m_iReachField = pTable.FindField(m_sReachField)
        m_iStationField = pTable.FindField(m_sStationField)
        m_iAlongField = pTable.FindField(m_sAlongField)
        ' The StreamPwr column index is stored in the shared m_iIceField.
        m_iIceField = pTable.FindField(m_sPowerField)
        m_iProfileField = pTable.FindField(m_sProfileField)

        ' Same shared-column validation, relying on m_iVelocityField from CreateVelocityPoints.
        If ValidateFieldsInVelTable() = False Then Return False

        Dim pWE As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit
        pWE = m_pWS
        If pWE.IsBeingEdited = False Then
            pWE.StartEditing(False)
        End If

        Dim pQF As IQueryFilter
        pQF = New QueryFilter
        Dim pCursor2 As ICursor
        Dim vFeat As IFeature, pResultFeature As IFeature
        Dim pPolyline As ICurve2, pPnt As IPoint
        Dim dTestVal As Double, pVelRow As IRow
        vFeat = pFCur.NextFeature
        While Not vFeat Is Nothing
            'Get values from the cut line feature
            Dim sRiver, sReach As String
            Dim dStation As Double
            sRiver = vFeat.Value(m_iRiverFieldInXS)
            sReach = vFeat.Value(m_iReachFieldInXS)
            dStation = vFeat.Value(m_iStationFieldInXS)
            'Get power value associated with cut line
            pQF.WhereClause = m_sRiverField & "='" & Replace(sRiver, "'", "''") & "'" & " AND " & _
                              m_sReachField & "='" & Replace(sReach, "'", "''") & "'" & " AND " & _
                              m_sStationField & "=" & Convert.ToString(dStation, System.Globalization.CultureInfo.InvariantCulture)
            pCursor2 = pTable.Search(pQF, False)

            If Not pCursor2 Is Nothing Then
                pVelRow = pCursor2.NextRow
                While Not pVelRow Is Nothing
                    dTestVal = pVelRow.Value(m_iAlongField)
                    pPolyline = vFeat.Shape
                    pPnt = New Point
                    ' Same fractional placement along the cut line as the other builders.
                    pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, dTestVal, True, pPnt)
                    pResultFeature = pFC.CreateFeature
                    pResultFeature.Shape = pPnt
                    CopyRow2RowValue(pVelRow, pResultFeature)
                    pResultFeature.Store()
                    pVelRow = pCursor2.NextRow
                End While
            End If
            vFeat = pFCur.NextFeature
        End While

        'Stop editing workspace'
        If pWE.IsBeingEdited = True Then
            pWE.StopEditing(True)
        End If

        Dim pFieldLayer As IFeatureLayer, pLayer As ILayer
        pFieldLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(m_pMap, pFC.AliasName, pWorkspace.PathName)
        If pFieldLayer Is Nothing Then
            pFieldLayer = New FeatureLayer
            pFieldLayer.FeatureClass = pFC
            pFieldLayer.Name = pFC.AliasName
            m_pMap.AddLayer(pFieldLayer)
            'Expand the new layer
            pLayer = pFieldLayer
            tinUtil.ExpandLayer(pLayer, False)
        End If

        If Not pFieldLayer Is Nothing Then
            'Expand the old layer
            pLayer = pFieldLayer
            tinUtil.ExpandLayer(pFieldLayer, False)
        End If

        If Not pCursor Is Nothing Then
            pCursor.SetCursor(0)
            pCursor = Nothing
        End If
        Return True

        Exit Function
L0:
        If pWE.IsBeingEdited = True Then
            pWE.StopEditing(False)
        End If
        Return False

    End Function
    ''' <summary>
    ''' Copies values from one row to another by field name without regard to case, writing each
    ''' source value into the first editable target field with that name. Fields without a match are
    ''' ignored and the target is stored once at the end. An error ends the copy silently, possibly
    ''' part-way.
    ''' </summary>
    Private Sub CopyRow2RowValue(ByVal pSourceRow As IRow, ByVal pTargetRow As IRow)
        On Error GoTo L0

        Dim i, j As Integer, pSourceFields, pTargetFields As IFields, pSField, pTField As IField, sSName, sTName As String
        pSourceFields = pSourceRow.Fields
        pTargetFields = pTargetRow.Fields
        ' Each source field is compared with every target field, so the cost grows with the
        ' product of the two field counts.
        For i = 0 To pSourceFields.FieldCount - 1
            pSField = pSourceFields.Field(i)
            sSName = pSField.Name
            ' Exit For stops at the first matching target field, so a value is written at most
            ' once per source field.
            For j = 0 To pTargetFields.FieldCount - 1
                pTField = pTargetFields.Field(j)
                sTName = pTField.Name
                ' The name comparison ignores case, so RiverCode and RIVERCODE are treated as the
                ' same field. A field that can't be edited (the object ID) is left to the target.
                If UCase(sSName) = UCase(sTName) And pTField.Editable Then
                    pTargetRow.Value(j) = pSourceRow.Value(i)
                    Exit For
                End If
            Next
        Next
        ' Store persists the copied values, so callers that store again write the same values
        ' twice.
        pTargetRow.Store()
        Exit Sub
' Errors are dropped and the caller isn't told; the target may hold part of the values.
L0:

    End Sub

    ''' <summary>
    ''' Creates two bank points per cut line in the BankPoints class, at the LeftBank and RightBank
    ''' fractions of the line, storing each fraction in Position. It edits through the ArcMap
    ''' editor, adds a layer when none exists, and returns 0 on success or -99 when inputs are
    ''' missing or an error occurs.
    ''' </summary>
    Private Function CreateBankPoints() As Integer
        On Error GoTo L0

        Dim pApLayer As ApLayer, pApLayers As ApLayers
        Dim pApFields As ApFields, pFC As IFeatureClass

        ' Without cut lines there is nothing to place the banks on.
        If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            Return -99

        End If

        Dim pCursor As IMouseCursor

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
            pCursor.SetCursor(2)
        End If


        ' The bank class lives in the same workspace as the cut line dataset.
        Dim pWs As IWorkspace = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
        pFC = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(pWs, sBankPointLayerName)

        Dim pTab As ITable
        Dim pFLayer As IFeatureLayer

        ' A missing BankPoints class is created through the framework's layer helper; an existing
        ' one is emptied so each run replaces all bank points.
        If pFC Is Nothing Then

            pApLayers = New ApLayers
            pApFields = New ApFields

            ' The helper is expected to return the new layer in pApLayer; its layer and feature
            ' class are used below.
            ApConfigWork.pApProgMgr.pUtils.CreateFeatureLayerFromApLayer(pApLayer, pWs, "OID", "SHAPE", Nothing, Nothing, Nothing, Nothing, "", 0.0, False)
            pFLayer = pApLayer.pLayer
            pFC = pFLayer.FeatureClass

        Else
            ' All existing bank points are deleted before new ones are written.
            pTab = pFC
            pTab.DeleteSearchedRows(Nothing)
            pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(m_pMap, pFC.AliasName, pWs.PathName)

        End If

        Dim iPositionFld, iLeftBankFld, iRightBankFld As Integer

        ' The bank class must have a Position field and the cut lines both bank fields; any of
        ' them missing returns -99 before editing starts.
        iPositionFld = pFC.FindField(sBankPosition)
        If iPositionFld < 0 Then
            MsgBox("Position field not found in the BankPoints layer, exiting", , m_sTitle)
            Return -99
        End If
        ' LeftBank and RightBank are read as fractions of the cut line length in the loop below.
        iLeftBankFld = GeoRasNetConfig.g_pXSectionFC.FindField(sLeftBank)
        iRightBankFld = GeoRasNetConfig.g_pXSectionFC.FindField(sRightBank)
        If iLeftBankFld < 0 Then
            MsgBox("LeftBank field not found in the XS Cutline layer, exiting", , m_sTitle)
            Return -99
        End If

        If iRightBankFld < 0 Then
            MsgBox("RightBank field not found in the XS Cutline layer, exiting", , m_sTitle)
            Return -99
        End If

        'Set up the editor workspace and start editor
        Dim s As UID
        ' The editor extension is found by its ProgID and editing starts on the cut line workspace
        ' only when no edit session is active.
        s = New UID
        s.Value = "esriEditor.Editor"
        m_pEditor = m_pApp.FindExtensionByCLSID(s)
        ' A session already open is reused and is stopped with a save at the end.
        If m_pEditor.EditState = esriEditState.esriStateNotEditing Then
            m_pEditor.StartEditing(pWs)
        End If

        Dim pFC1 As IFeatureCursor
        Dim pBkF, pRightF As IFeature, pCurve As ICurve2
        Dim pLeftPnt, pRightPnt As IPoint, dLeftReachLen As Double
        Dim dRightReachLen As Double

        ' The cursor is opened before the count check; an empty class returns -99.
        pFC1 = GeoRasNetConfig.g_pXSectionFC.Search(Nothing, False)
        Dim iCount As Integer
        iCount = GeoRasNetConfig.g_pXSectionFC.FeatureCount(Nothing)
        If iCount = 0 Then
            MsgBox("No features found in the XS Cutline layer, exiting", , m_sTitle)
            Return -99

        End If

        ' Every cut line gets exactly two points, even when both bank values are equal.
        pRightF = pFC1.NextFeature

        While Not pRightF Is Nothing

            ' On a 300 m cut line with LeftBank 0.4 and RightBank 0.6, the points fall at 120 m
            ' and 180 m from the start, and Position stores 0.4 and 0.6.
            dLeftReachLen = pRightF.Value(iLeftBankFld)
            dRightReachLen = pRightF.Value(iRightBankFld)
            pCurve = pRightF.Shape
            pLeftPnt = New Point
            ' asRatio True reads the bank value as a fraction; without extension, values outside 0
            ' to 1 land on the endpoints.
            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, dLeftReachLen, True, pLeftPnt)
            pRightPnt = New Point
            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, dRightReachLen, True, pRightPnt)
            ' The left and right points are separate features, each with its own Position value.
            pBkF = pFC.CreateFeature
            pBkF.Shape = pLeftPnt
            pBkF.Value(iPositionFld) = dLeftReachLen
            pBkF.Store()
            pBkF = pFC.CreateFeature
            pBkF.Shape = pRightPnt
            pBkF.Value(iPositionFld) = dRightReachLen
            pBkF.Store()

            pRightF = pFC1.NextFeature
        End While
        ' Stops and saves only when the editor is in an editing state.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(True)
        End If
        Dim pTmpFieldLayer As IFeatureLayer

        ' When the map lacks a layer for the class, the helper's layer is added if there is one;
        ' otherwise a new layer named by the class alias is added.
        pTmpFieldLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(m_pMap, pFC.AliasName, pWs.PathName)
        If pTmpFieldLayer Is Nothing Then
            If Not pFLayer Is Nothing Then
                m_pMap.AddLayer(pFLayer)
            Else
                pFLayer = New FeatureLayer
                pFLayer.FeatureClass = pFC
                pFLayer.Name = pFC.AliasName
                m_pMap.AddLayer(pFLayer)
            End If

        End If

        ' The wait cursor set at the start is restored only on success.
        If Not pCursor Is Nothing Then
            pCursor.SetCursor(0)
            pCursor = Nothing
        End If

        ' 0 signals success to the caller.
        Return 0

' Any error lands here; editing is left as it was.
L0:
        Return -99

    End Function

    ''' <summary>
    ''' Opens a feature class by name. A missing class or any other error returns Nothing, which
    ''' callers use to tell required classes from optional ones.
    ''' </summary>
    Private Function GetFeatureClass(ByVal pFWS As IFeatureWorkspace, ByVal sFCName As String) As IFeatureClass
        On Error GoTo L0
        ' OpenFeatureClass raises for a missing name; the handler turns that into Nothing.
        GetFeatureClass = pFWS.OpenFeatureClass(sFCName)

        Exit Function
L0:
        GetFeatureClass = Nothing

    End Function

    ''' <summary>
    ''' Opens a table by name and returns Nothing on any failure, such as a missing table.
    ''' </summary>
    Private Function GetTable(ByVal pFWS As IFeatureWorkspace, ByVal sTableName As String) As ITable
        On Error GoTo L0
        GetTable = pFWS.OpenTable(sTableName)

        Exit Function
L0:
        GetTable = Nothing


    End Function

    ''' <summary>
    ''' Sets fixed symbols on known layers by feature class alias: green cut lines, filled boundary
    ''' and storage polygons, blue rivers, red bank markers and navy extent points. Velocities and
    ''' IceThickness get graduated colors in five classes. Each layer is refreshed in the contents
    ''' view and the map is redrawn. An error ends the loop silently.
    ''' </summary>
    Private Sub ApplySymbology()
        On Error GoTo L21

        Dim pFeatureLayer As IFeatureLayer
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pColor, pOutlineColor As IColor
        Dim pLineSym As ILineSymbol
        Dim pSMS As ISimpleMarkerSymbol
        Dim pRenderer As ISimpleRenderer
        Dim pSFS As ISimpleFillSymbol
        Dim pLayer As ILayer
        Dim i As Integer
        Dim sName As String
        Dim iClassNum As Integer
        Dim pFromColor, pToColor As IColor
        iClassNum = 5

        ' Every layer in the focus map is visited, matched by the alias of its feature class
        ' rather than by layer name.
        For i = 0 To m_pMap.LayerCount - 1
            pLayer = m_pMap.Layer(i)

            ' Invalid layers, such as ones with broken data sources, are skipped before their
            ' feature class is read.
            If pLayer.Valid Then
                If TypeOf pLayer Is IFeatureLayer Then
                    pFeatureLayer = pLayer
                    pGeoFeatureLayer = pFeatureLayer
                    sName = pFeatureLayer.FeatureClass.AliasName
                    ' The match is exact and case-sensitive; an alias not listed keeps its current
                    ' renderer.
                    Select Case sName
                        Case "XSCutlines"
                            'set xs cutlines to green
                            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 255, 0)
                            pLineSym = New SimpleLineSymbol
                            pLineSym.Color = pColor
                            pLineSym.Width = 2
                            If Not pGeoFeatureLayer Is Nothing Then
                                pRenderer = pGeoFeatureLayer.Renderer
                                pRenderer.Symbol = pLineSym
                            End If
                        Case "XSCutlines3D"
                            'set xs cutlines to green
                            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 255, 0)
                            pLineSym = New SimpleLineSymbol
                            pLineSym.Color = pColor
                            pLineSym.Width = 2
                            If Not pGeoFeatureLayer Is Nothing Then
                                pRenderer = pGeoFeatureLayer.Renderer
                                pRenderer.Symbol = pLineSym
                            End If
                        Case "BoundingPolygons"
                            'set outlines magenta

                            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(255, 0, 255)
                            pOutlineColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(255, 255, 190)
                            pLineSym = New SimpleLineSymbol

                            pLineSym.Color = pColor
                            pLineSym.Width = 1

                            If Not pGeoFeatureLayer Is Nothing Then
                                ' The fill symbol uses the light fill color with the magenta line
                                ' as outline.
                                pSFS = ApConfigWork.pApProgMgr.pUtils.CreateSimpleFillSymbol(pOutlineColor, pLineSym, esriSimpleFillStyle.esriSFSSolid)

                                pRenderer = pGeoFeatureLayer.Renderer
                                pRenderer.Symbol = pSFS
                            End If

                        Case "StorageAreas"
                            'Storage area outline color blue
                            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(151, 219, 242)
                            pOutlineColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(151, 219, 242)
                            pLineSym = New SimpleLineSymbol

                            pLineSym.Color = pColor
                            pLineSym.Width = 1

                            If Not pGeoFeatureLayer Is Nothing Then
                                pSFS = ApConfigWork.pApProgMgr.pUtils.CreateSimpleFillSymbol(pOutlineColor, pLineSym, esriSimpleFillStyle.esriSFSSolid)

                                pRenderer = pGeoFeatureLayer.Renderer
                                pRenderer.Symbol = pSFS
                            End If

                        Case "River2D"
                            'river line color blue
                            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 128, 255)


                            pLineSym = New SimpleLineSymbol
                            pLineSym.Color = pColor
                            pLineSym.Width = 1

                            If Not pGeoFeatureLayer Is Nothing Then

                                pRenderer = pGeoFeatureLayer.Renderer
                                pRenderer.Symbol = pLineSym
                            End If

                        Case "River3D"
                            'river line color blue
                            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 128, 255)


                            pLineSym = New SimpleLineSymbol
                            pLineSym.Color = pColor
                            pLineSym.Width = 1

                            If Not pGeoFeatureLayer Is Nothing Then

                                pRenderer = pGeoFeatureLayer.Renderer
                                pRenderer.Symbol = pLineSym
                            End If

                        ' Bank points get a red size 6 marker set directly on the layer's simple
                        ' renderer.
                        Case sBankPointLayerName
                            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(255, 0, 0)

                            pSMS = New SimpleMarkerSymbol
                            pSMS.Color = pColor
                            pSMS.Size = 6
                            pRenderer = pGeoFeatureLayer.Renderer
                            pRenderer.Symbol = pSMS

                        Case "WaterSurfaceExtents_Points"
                            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 0, 128)

                            pSMS = New SimpleMarkerSymbol
                            pSMS.Color = pColor
                            pSMS.Size = 6
                            pRenderer = pGeoFeatureLayer.Renderer
                            pRenderer.Symbol = pSMS

                            tinUtil.ExpandLayer(pLayer, False)

                        ' Velocities ramp from green for low classes to red for high ones, using
                        ' circles of size 8.
                        Case "Velocities"
                            pFromColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 255, 0)
                            pToColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(255, 0, 0)
                            'apply velocity symbology to records
                            ApplyGraduatedColorSymbology2PointLayer(pGeoFeatureLayer, m_sVelocityField, iClassNum, pFromColor, pToColor, esriSimpleMarkerStyle.esriSMSCircle, 8)
                            ' Expanding shows the class breaks under the layer in the table of
                            ' contents.
                            tinUtil.ExpandLayer(pLayer, False)
                        Case "IceThickness"
                            pFromColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(225, 225, 225)
                            pToColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(160, 170, 255)
                            'apply ice symbology to records
                            ApplyGraduatedColorSymbology2PointLayer(pGeoFeatureLayer, m_sIceField, iClassNum, pFromColor, pToColor, esriSimpleMarkerStyle.esriSMSSquare, 6)
                            tinUtil.ExpandLayer(pLayer, False)
                    End Select
                End If
            End If
            ' Each layer is refreshed individually so its legend reflects the new renderer.
            m_pMXDoc.CurrentContentsView.Refresh(pLayer)
        Next
        ' Contents and the active view are refreshed once after all layers are processed.
        If Not m_pMXDoc Is Nothing Then
            m_pMXDoc.UpdateContents()
            m_pMXDoc.ActiveView.Refresh()
        End If

        Exit Sub
L21:

    End Sub

    ''' <summary>
    ''' Checks the six result-table field indexes in order and reports the first one that is
    ''' missing. All must be 0 or more for True.
    ''' </summary>
    Private Function ValidateFieldsInVelTable() As Boolean
        On Error GoTo L0

        ' -1 from FindField means the column is absent; the message names it and the check stops
        ' there.
        If m_iRiverField < 0 Then
            MsgBox("RiverCode field not found in the velocity table, exiting", , m_sTitle)
            Return False
        End If

        If m_iReachField < 0 Then
            MsgBox("ReachCode field not found in the velocity table, exiting", , m_sTitle)
            Return False
        End If


        If m_iStationField < 0 Then
            MsgBox("Station field not found in the velocity table, exiting", , m_sTitle)
            Return False
        End If

        If m_iAlongField < 0 Then
            MsgBox("AlongF field not found in the velocity table, exiting", , m_sTitle)
            Return False
        End If

        If m_iVelocityField < 0 Then
            MsgBox("Velocity field not found in the velocity table, exiting", , m_sTitle)
            Return False
        End If

        If m_iProfileField < 0 Then
            MsgBox("Profile field not found in the velocity table, exiting", , m_sTitle)
            Return False
        End If

        Return True
L0:
        Return False

    End Function

    ''' <summary>
    ''' Checks the three cut-line field indexes and reports the first missing one. All must be 0 or
    ''' more for True.
    ''' </summary>
    Private Function ValidateFieldsInXSLayer() As Boolean
        On Error GoTo L0

        If m_iRiverFieldInXS < 0 Then
            MsgBox("RiverCode field not found in the XS layer, exiting", , m_sTitle)
            Return False
        End If

        If m_iReachFieldInXS < 0 Then
            MsgBox("ReachCode field not found in the XS layer, exiting", , m_sTitle)
            Return False
        End If


        If m_iStationFieldInXS < 0 Then
            MsgBox("Station field not found in the XS layer, exiting", , m_sTitle)
            Return False
        End If

        Return True
L0:
        Return False

    End Function
    ''' <summary>
    ''' Replaces a point layer's renderer with an equal-interval class-breaks renderer on one
    ''' numeric field. Colors run along an HSV ramp from pFromColor to pToColor, and markers use the
    ''' given style and size. Any error, such as a missing field or an empty layer, leaves the
    ''' current renderer in place.
    ''' </summary>
    Private Sub ApplyGraduatedColorSymbology2PointLayer(ByVal pGeoFeatureLayer As IGeoFeatureLayer, _
                                                        ByVal strPopField1 As String, _
                                                        ByVal numDesiredClasses As Integer, _
                                                        ByVal pFromColor As IColor, _
                                                        ByVal pToColor As IColor, _
                                                        ByVal pStyle As esriSimpleMarkerStyle, _
                                                        ByVal iSize As Integer)
        On Error GoTo L0


        Dim pTable As ITable
        ' The feature layer is used directly as the table for the histogram, so the classes are
        ' computed from the layer's features.
        pTable = pGeoFeatureLayer

        Dim pClassify As IClassify
        Dim pTableHistogram As ITableHistogram
        Dim pHistogram As IHistogram

        ' The histogram gathers the field's distinct values and their counts for the classifier.
        pTableHistogram = New TableHistogram
        pHistogram = pTableHistogram
        pTableHistogram.Field = strPopField1
        pTableHistogram.Table = pTable

        Dim vBreaks As Object
        Dim vCounts As Object
        ' The breaks and counts come back as variant arrays that are passed straight to the
        ' classifier.
        pHistogram.GetHistogram(vBreaks, vCounts)

        ' Equal interval splits the field's range into classes of the same width.
        pClassify = New EqualInterval
        pClassify.SetHistogramData(vBreaks, vCounts)
        pClassify.Classify(numDesiredClasses)

        Dim dbBreaks() As Double

        ' ClassBreaks starts with the minimum value. For values from 0 to 10 in 5 classes the
        ' breaks are 0, 2, 4, 6, 8 and 10.
        dbBreaks = pClassify.ClassBreaks

        Dim numBreaks As Integer
        Dim sLB As String


        ' UBound of that array is the number of classes: the six breaks 0 to 10 give 5.
        numBreaks = UBound(dbBreaks)

        'Create new renderer
        Dim pClassRen As IClassBreaksRenderer
        pClassRen = New ClassBreaksRenderer
        pClassRen.Field = strPopField1
        ' One break per class, sorted ascending so low values get the first colors.
        pClassRen.BreakCount = numBreaks
        pClassRen.SortClassesAscending = True

        'Create color ramp
        Dim pAlgColorRamp As IAlgorithmicColorRamp
        Dim pColor As IColor
        Dim pMarkerSym As ISimpleMarkerSymbol

        pAlgColorRamp = New AlgorithmicColorRamp
        ' The HSV algorithm moves through hue between the two end colors, not in a straight RGB
        ' line.
        pAlgColorRamp.Algorithm = esriColorRampAlgorithm.esriHSVAlgorithm
        pAlgColorRamp.FromColor = pFromColor
        pAlgColorRamp.ToColor = pToColor
        ' The ramp has one color per class, so the loop below takes exactly numBreaks colors.
        pAlgColorRamp.Size = numBreaks
        Dim pOK As Boolean
        pAlgColorRamp.CreateRamp(pOK)
        Dim pEnumColor As IEnumColors


        pEnumColor = pAlgColorRamp.Colors

        ' Class i uses the i-th ramp color and its upper bound is break i+1; with the breaks 0 to
        ' 10 the classes end at 2, 4, 6, 8 and 10.
        For ClassIndex As Integer = 0 To numBreaks - 1

            pColor = pEnumColor.Next
            pMarkerSym = New SimpleMarkerSymbol
            pMarkerSym.Size = iSize
            pMarkerSym.Color = pColor
            pMarkerSym.Style = pStyle

            pClassRen.Symbol(ClassIndex) = pMarkerSym
            ' The upper bound skips the leading minimum, which is why the index is shifted by one.
            pClassRen.Break(ClassIndex) = dbBreaks(ClassIndex + 1)
            sLB = sLB & "- " & dbBreaks(ClassIndex + 1) & vbCrLf


        Next
        ' The new renderer takes effect once assigned; the caller refreshes the view.
        pGeoFeatureLayer.Renderer = pClassRen

        Exit Sub
L0:

    End Sub


    ''' <summary>
    ''' Builds an HsvColor with hue 0, saturation 100 and value 96. An error returns Nothing.
    ''' </summary>
    Private Function GetHsvColor(ByVal Hue As Integer, ByVal Saturation As Integer, ByVal Value As Integer) As IHsvColor
        On Error GoTo L0

        Dim pHSVColor As IHsvColor
        pHSVColor = New HsvColor
        pHSVColor.Hue = 0
        pHSVColor.Saturation = 100
        pHSVColor.Value = 96

        GetHsvColor = pHSVColor

        Exit Function
L0:

    End Function
End Class
