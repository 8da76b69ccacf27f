' Implements an ArcMap command that delineates floodplain polygons for each selected water-surface
' profile by differencing a water-surface TIN against the land-surface TIN. OnClick checks the
' GeoRasNetConfig settings and calls DelineateFloodplain. DelineateFloodplain opens the project
' geodatabase and shows the profile form, whose SelectedProfiles event fills m_pSelectedProfiles
' and sets m_bDlgOK. For every chosen profile it runs WaterAndLandTinDifferenceGP and clips the
' result with the BPSA polygons built by MergeBoundingPolygonAndStorageArea. It then copies the
' result into a "b"-prefixed feature class, keeps only CODE = 1 rows and adds a symbolized layer.
' A log opened through TStream at the start of each run is closed in the Finally block, and a
' tiled variant repeats the difference once per terrain tile.
Option Explicit On
Imports ESRI.ArcGIS.Framework
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports System.Math
Imports ESRI.ArcGIS.Editor

''' <summary>
''' The three GUID constants below feed this attribute, giving COM a fixed class, interface and
''' events identity for the command; changing any of them registers it as a different component.
''' </summary>
<ComClass(clsMFloodTINIntersection.ClassId, clsMFloodTINIntersection.InterfaceId, clsMFloodTINIntersection.EventsId)> _
Public Class clsMFloodTINIntersection
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Kept constant so that re-registering the assembly keeps the command's identity stable for
    ''' ArcMap customizations that reference it.
    ''' </summary>
    Public Const ClassId As String = "C29B4DA2-CCBF-481C-987E-A5455C9E8930"
    Public Const InterfaceId As String = "8698FAF6-D7BD-4A32-8952-7E1D273376B4"
    Public Const EventsId As String = "846B13D2-E28B-4482-B9C0-ED6C9BDE4E55"
#End Region

    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application; OnClick, Enabled and the
    ''' delineation routines dereference it, so they rely on OnCreate having received that kind of
    ''' hook.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Never assigned in this class; every use goes through its members (g_sOutDirFullName,
    ''' g_pXSectionFC, g_bIsTiled and others), which carry the configuration and feature classes
    ''' that OnClick, DelineateFloodplain and the TIN helpers read and write between them.
    ''' </summary>
    Private GeoRasNetConfig As TelnoVik.GeoRasNetConfig
    ''' <summary>
    ''' Replaced with a fresh instance on each OnClick, so helper state never carries over from a
    ''' previous run of the command.
    ''' </summary>
    Private m_pUtils As New ESRI.APWR.ApFramework.ApUtilsGen
    Private m_pBitmap As System.Drawing.Image
    ''' <summary>
    ''' Declared WithEvents so that m_pFrmProfileSelect_SelectedProfiles receives the form's
    ''' selection; OnClick creates a new form on each click and disposes of it in its Finally block.
    ''' </summary>
    Private WithEvents m_pFrmProfileSelect As frmProfileSelect
    ''' <summary>
    ''' Filled only by the form's SelectedProfiles event; the delineation loops read its values, not
    ''' its keys, as profile names.
    ''' </summary>
    Private m_pSelectedProfiles As System.Collections.Hashtable
    ''' <summary>
    ''' Reset to False just before the dialog is shown and set True only by the SelectedProfiles
    ''' handler, so closing the dialog without raising that event makes the delineation return False
    ''' without processing.
    ''' </summary>
    Private m_bDlgOK As Boolean
    Private m_sHelpTopic As String
    Private m_bWaterTinGenerated As Boolean  'flag to denote if the water surface tin was generated successfully or not.
    ''' <summary>
    ''' Field name in the ProfileDefinition table that GetProfileDescription reads to get the
    ''' readable profile label used in messages and layer names.
    ''' </summary>
    Private Const ccAlias As String = "Description"
    Private Const m_sTitle As String = "Water TIN Intersection"
    ''' <summary>
    ''' Copied from the form's check boxes after the dialog closes: m_bAddLayers decides whether the
    ''' result layer is put in the map, m_bDrawLayers sets that layer's visibility.
    ''' </summary>
    Private m_bAddLayers As Boolean
    Private m_bDrawLayers As Boolean
    ''' <summary>
    ''' Taken from ApConfig.Editor in the delineation routines; MergeBoundingPolygonAndStorageArea
    ''' starts and stops editing through it, so that method must only run after this field is set.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' Workspace of the cross-section dataset, kept so the union step can write merged floodplain
    ''' polygons into the same geodatabase.
    ''' </summary>
    Private m_pFeatWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

    ''' <summary>
    ''' Assigned at the start of each delineation run; the Create*Tin helpers write progress to it,
    ''' so they need a run to have set it first.
    ''' </summary>
    Dim pSbar As ESRI.ArcGIS.esriSystem.IStatusBar    'status bar control

    ''' <summary>
    ''' Opened per run by MiscUtil.CreateLogFile and closed and disposed in the delineation
    ''' routine's Finally block; every write goes through MiscUtil.WriteLine1 together with
    ''' bLogFileExists.
    ''' </summary>
    Dim TStream As System.IO.StreamWriter   'for writing time-stamp data to text file
    Dim fSys As System.IO.FileInfo
    Const ccFilename As String = "Floods"
    ''' <summary>
    ''' True only when the log file was found on disk right after creation; passed into every
    ''' WriteLine1 call and also decides whether the total run time is written.
    ''' </summary>
    Dim bLogFileExists As Boolean

    ''' <summary>
    ''' Holds the clip polygon class most recently produced by a Create*Tin helper.
    ''' </summary>
    Private m_pClipFC As IFeatureClass
    ''' <summary>
    ''' Name of the merged clip feature class; MergeBoundingPolygonAndStorageArea reuses an existing
    ''' class of this name and empties it before refilling it for each profile.
    ''' </summary>
    Private Const ccClipFCName As String = "BPSA"

    ''' <summary>
    ''' Runs during COM registration and lists the command under ArcMap's command category so it can
    ''' be found in the customize dialog.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Counterpart of Reg; removes the command from the ArcMap command category when the assembly
    ''' is unregistered.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Fills the BaseCommand text fields shown in ArcMap; m_category groups the command under
    ''' "GeoRasNet" and m_name must stay unique among commands.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Floodplain Delineation Using TINs"
            m_category = "GeoRasNet" 'localizable text
            m_message = "Floodplain Delineation Using TINs" 'localizable text
            m_toolTip = "Floodplain Delineation Using TINs" 'localizable text
            m_name = "Floodplain Delineation Using TINs" ' unique id, non-localizable
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    ''' <summary>
    ''' ArcMap calls this once when the command is created; without an ArcMap hook the fields stay
    ''' Nothing and later calls that use m_pApp fail.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_pApp = hook

                m_pMXDoc = m_pApp.Document
                ' Loads the settings from TelnoVik.xml so that configuration values exist before
                ' the first click.
                TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfig.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point on button click: resets and reloads configuration, checks that a saved document,
    ''' an analysis name and a single non-tiled TIN surface are present, prepares the help settings
    ''' of the profile form, then runs DelineateFloodplain and reports success.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try

            ' Cleared before the configuration is reloaded so this command never runs with the
            ' ice-profile setting left from another run.
            GeoRasNetConfig.g_velIceProfiles = False
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' A new form per click means the selection and check boxes always start from the
            ' form's defaults.
            m_pUtils = New ESRI.APWR.ApFramework.ApUtilsGen
            m_pFrmProfileSelect = New frmProfileSelect
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            ' Despite the variable's name, processing continues only when this call returns True;
            ' on False the method goes straight to Finally without delineating anything.
            Dim bDocModified As Boolean = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If (bDocModified = True) Then
                ' An empty analysis name means the post-processing setup has not been run, so
                ' there is nothing to delineate.
                If (Len(GeoRasNetConfig.g_sAnalysisName) = 0) Then
                    MsgBox("Please setup analysis for post-processing first!", MsgBoxStyle.OkOnly, "RAS Postprocessing")
                    Exit Sub
                End If

                ' Tiled terrains are refused here because this command differences one land TIN;
                ' the tiled case is handled by the raster method per the message.
                If GeoRasNetConfig.g_bIsTiled Then
                    MsgBox("Tin difference works on single tin surface!" & vbLf & "For tiled surface, use raster method.", MsgBoxStyle.OkOnly, "TelnoVik")
                    Exit Sub
                End If
                ' The land surface must be a TIN, since the difference tool takes the TIN path
                ' from g_sTINFullName.
                If Not GeoRasNetConfig.g_bTIN Then
                    MsgBox("Tin intersection requires a tin surface on layer setup!", MsgBoxStyle.OkOnly, "TelnoVik")
                    Exit Sub
                End If

                m_pFrmProfileSelect.MyApp = m_pApp
                m_pFrmProfileSelect.FormCaption = "Floodplain Delineation Using TINs"
                ' Reloads the XML only when the earlier load did not complete, so the help topic
                ' lookup below has a configuration to read.
                If Not (GeoRasNetConfig.g_bXmlLoaded) Then TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
                ' Reset before the run; DelineateFloodplain sets it back to True once the profile
                ' table is open.
                GeoRasNetConfig.g_bIsTiledAndTin = False
                'Extract the help topic from the .xml file.
                m_sHelpTopic = ApConfig.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "FloodWaterTIN", ApConfig.pApProgMgr.GetResString(ApConfig.ApKeyConstants.cApHelpTopicID), "", "")
                ' Falls back to the command caption when the XML gives no help topic; for example
                ' an empty lookup makes the topic "Floodplain Delineation Using TINs".
                m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
                m_pFrmProfileSelect.FormHelpFilename = GeoRasNetConfig.g_sHelpFileName
                m_pFrmProfileSelect.FormHelpTopic = m_sHelpTopic

                Dim bSucc As Boolean
                If Not GeoRasNetConfig.g_bIsTiled Then
                    bSucc = DelineateFloodplain()
                Else
                    MsgBox("TIN difference tool does not work on tiled TINs!", MsgBoxStyle.OkOnly, "TelnoVik")
                    Exit Sub
                End If

                ' Only success is reported here; the failure paths inside DelineateFloodplain show
                ' their own messages.
                If bSucc Then
                    MsgBox("Floodplain delineation done successfully!", MsgBoxStyle.OkOnly, "TelnoVik")
                Else

                End If
            End If
        Catch ex As Exception
            ApConfig.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
            ' Runs on every exit path, including the early Exit Sub branches, so the modal form
            ' never outlives the click.
            If Not m_pFrmProfileSelect Is Nothing Then
                m_pFrmProfileSelect.Dispose()
                m_pFrmProfileSelect = Nothing
            End If
        End Try


    End Sub

    ''' <summary>
    ''' ArcMap polls this to enable the button: the result is True once either the 3D Analyst or,
    ''' failing that, the Spatial Analyst extension ends up enabled, switching a found but disabled
    ''' extension on along the way.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean

        Get
            ' The value returned below is bCheckedStatus, not m_enabled; this assignment does not
            ' decide the result.
            m_enabled = False
            Dim pExtend3dC As IExtensionConfig = Nothing
            Dim bCheckedStatus As Boolean

            ''''''''''''''''3D Analyst License'''''''''''''
            'Check out 3d Analyst extension NOT as last option

            If (pExtend3dC Is Nothing) Then pExtend3dC = m_pApp.FindExtensionByName("3D Analyst")
            ' A found 3D Analyst extension is enabled if needed and yields True; Spatial Analyst
            ' is only tried when 3D Analyst is not found at all.
            If Not (pExtend3dC Is Nothing) Then
                'If the Extension is already loaded, checking if its in the loaded state
                If (pExtend3dC.State = esriExtensionState.esriESEnabled) Then
                    bCheckedStatus = True
                Else
                    'Extension is Loaded but unchecked. Setting it to Checked
                    pExtend3dC.State = esriExtensionState.esriESEnabled
                    bCheckedStatus = True
                End If
            Else
                MsgBox("Problems encountered activating 3D Analyst license.", MsgBoxStyle.Critical, "Floodplain Delineation Using GRID")

                ''''''''''''''''Spatial Analyst License'''''''''''''
                'Check out Spatial Analyst extension as last option

                pExtend3dC = m_pApp.FindExtensionByName("Spatial Analyst")
                ' Spatial Analyst states: enabled gives True, disabled is switched on and gives
                ' True, unavailable warns and gives False, any other state leaves False.
                If Not (pExtend3dC Is Nothing) Then

                    If (pExtend3dC.State = esriExtensionState.esriESEnabled) Then
                        bCheckedStatus = True
                    ElseIf (pExtend3dC.State = esriExtensionState.esriESDisabled) Then
                        pExtend3dC.State = esriExtensionState.esriESEnabled
                        bCheckedStatus = True
                    ElseIf (pExtend3dC.State = esriExtensionState.esriESUnavailable) Then
                        MsgBox("Spatial Analyst license not available." & _
                               vbLf & "Process terminated.", MsgBoxStyle.Critical, "Floodplain Delineation Using GRID")
                        bCheckedStatus = False
                    Else

                    End If
                Else
                    MsgBox("Problems encountered activating Spatial Analyst license.", MsgBoxStyle.Critical, "Floodplain Delineation Using GRID")
                End If
            End If
            ' False unless one of the branches above set it, for example when neither extension is
            ' found.
            Return bCheckedStatus
        End Get

    End Property

    ''' <summary>
    ''' Rebuilds the BPSA clip class inside the bounding polygons' feature dataset: it empties the
    ''' class, copies the shapes of the bounding polygons whose Profile matches, then copies every
    ''' storage area shape, all within one edit session. Returns the class, or Nothing on failure.
    ''' </summary>
    Private Function MergeBoundingPolygonAndStorageArea(ByVal sProfileName As String, ByVal pBPFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                                        ByVal pSAFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal sWSTinPath As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Try
            ' Defaults the result to Nothing so that every early exit reports failure.
            MergeBoundingPolygonAndStorageArea = Nothing

            If pBPFC Is Nothing Then
                MsgBox("No bounding polygon layer found!", MsgBoxStyle.OkOnly, m_sTitle)
                Exit Function
            End If

            ' The workspace comes from the bounding polygons' feature dataset, so this class must
            ' live inside a feature dataset.
            Dim pWS As ESRI.ArcGIS.Geodatabase.IWorkspace = pBPFC.FeatureDataset.Workspace
            Dim pFeatWorkspace As IFeatureWorkspace = pWS

            ' Edits are saved by StopEditing(True) after both copy loops, or discarded by the
            ' Catch block if anything throws in between.
            m_pEditor.StartEditing(pWS)

            Dim pFDataset As IFeatureDataset = pBPFC.FeatureDataset

            'create clip polygon feature class
            Dim pOutFC As IFeatureClass = Nothing
            ' An existing BPSA class is reused; a new one is created in the same dataset as a
            ' simple polygon class with OID and Shape fields.
            pOutFC = MiscUtil.GetFeatureClass(pFeatWorkspace, ccClipFCName)
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Trying to open merged feature class BPSA")
            If pOutFC Is Nothing Then
                pOutFC = m_pUtils.CreateDatasetFeatureClass(pFDataset, _
                                                            ccClipFCName, esriFeatureType.esriFTSimple, esriGeometryType.esriGeometryPolygon, Nothing, Nothing, Nothing, "", "OID", "Shape", Nothing, False, False, 0)
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Creating merged feature class BPSA")
            Else
                Dim pClipTable As ITable = pOutFC
                ' Deleting every row keeps only this profile's shapes; without it, polygons from
                ' earlier profiles would pile up and widen the clip.
                pClipTable.DeleteSearchedRows(Nothing)
            End If

            Dim pQueryFilter As IQueryFilter = New QueryFilter
            ' Single quotes are doubled so the profile name stays one SQL string; a name like A'B
            ' becomes Profile = 'A''B'.
            pQueryFilter.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"

            MiscUtil.WriteLine1(bLogFileExists, TStream, "Add all features from bounding polygon to BPSA")
            ' Non-recycling cursor, so each NextFeature returns its own feature object while new
            ' rows are being inserted.
            Dim pFCur As IFeatureCursor = pBPFC.Search(pQueryFilter, False)
            Dim pFeature As IFeature = pFCur.NextFeature
            Dim pGeometry As IGeometry
            Dim pNewFeature As IFeature
            Do While Not (pFeature Is Nothing)
                ' ShapeCopy gives the new feature its own geometry instead of sharing the source
                ' feature's shape.
                pGeometry = pFeature.ShapeCopy
                pNewFeature = pOutFC.CreateFeature
                pNewFeature.Shape = pGeometry
                pNewFeature.Store()
                pFeature = pFCur.NextFeature
            Loop

            If Not (pFCur Is Nothing) Then
                ' Released explicitly so the cursor's hold on the bounding polygon class ends
                ' before the storage areas are read.
                MiscUtil.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If

            'now merge overlapping storage area
            Dim pSCurs As IFeatureCursor = Nothing
            If Not (pSAFC Is Nothing) Then
                pSCurs = pSAFC.Search(Nothing, False)
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Add all features from storage area to BPSA")

                pSCurs = pSAFC.Search(Nothing, False)
                ' Storage areas are copied without a Profile filter, so every storage area polygon
                ' joins every profile's clip set.
                pFeature = pSCurs.NextFeature
                Dim pSFeature As IFeature
                Do While Not (pFeature Is Nothing)
                    pGeometry = pFeature.ShapeCopy
                    pSFeature = pOutFC.CreateFeature
                    pSFeature.Shape = pGeometry
                    pSFeature.Store()
                    pFeature = pSCurs.NextFeature
                Loop

                If Not (pSCurs Is Nothing) Then
                    MiscUtil.ReleaseComObject(pSCurs)
                    pSCurs = Nothing
                End If
            End If

            ' Saves both copy loops as one edit operation on the workspace.
            m_pEditor.StopEditing(True)

            If pOutFC Is Nothing Then
                MsgBox("Failed to create clip polygon layer " & ccClipFCName & "!", MsgBoxStyle.OkOnly, "TelnoVik")
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Failed to create clip polygon layer " & ccClipFCName & "!")
                MergeBoundingPolygonAndStorageArea = Nothing
                Exit Function
            Else
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Successfully created clip polygon layer " & ccClipFCName & "!")
                MergeBoundingPolygonAndStorageArea = pOutFC
                Exit Function
            End If

        Catch ex As Exception
            ' On any error the edits are discarded and Nothing is returned without a message, so
            ' callers must check for Nothing.
            m_pEditor.StopEditing(False)
            MergeBoundingPolygonAndStorageArea = Nothing
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Builds a clipped water TIN from an existing one: it copies the input TIN to the output path,
    ''' rebuilds the BPSA clip class for the profile and passes the output TIN and the clip class's
    ''' catalog path to MiscUtil.EditTin. Returns True and sets m_bWaterTinGenerated when all steps
    ''' finish.
    ''' </summary>
    Private Function CreateXSAndStorageTin(ByVal pXSFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pBPFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                           ByVal sInputTinName As String, ByVal sOutputTinName As String, ByVal sProfileName As String, _
                                           Optional ByVal pSAFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing) As Boolean
        Try
            ' Cleared first so that any failure, including the early exit below, leaves the flag
            ' False; that early exit also returns False, the Boolean default.
            m_bWaterTinGenerated = False
            If (pXSFC Is Nothing) Then
                MsgBox("XS CutLine features not found", MsgBoxStyle.Critical, "Water Surface TIN")
                Exit Function
            End If

            Dim sProfDescName As String
            sProfDescName = sProfileName

            'Get the current ArcMap document and focus Map
            Dim pMxDoc As IMxDocument
            Dim pMap As IMap
            pMxDoc = m_pApp.Document
            pMap = pMxDoc.FocusMap
            Dim pSpatialReference As ISpatialReference

            'determine the spatial reference system of the feature class
            Dim pGeoDataset As IGeoDataset
            ' The spatial reference comes from the shared cross-section class, so g_pXSectionFC
            ' must already be set by the delineation routine.
            pGeoDataset = GeoRasNetConfig.g_pXSectionFC
            pSpatialReference = pGeoDataset.SpatialReference

            pSbar.Message(0) = "Creating water surface TIN for profile " & sProfileName & " ..."

            Dim pTinEdit As ITinEdit
            Dim pEnv As IEnvelope
            Dim pQTable As ITable
            Dim pFCFields As IFields
            Dim pSurrField As IField
            Dim pUserTin As ITin
            Dim pInTin As Tin
            pUserTin = MiscUtil.GetTinFromPath(sInputTinName)
            pInTin = pUserTin
            ' Saving under the output name works on a copy, leaving the input TIN untouched by the
            ' clip edit that follows; Missing.Value leaves the optional argument out.
            pInTin.SaveAs(sOutputTinName, Missing.Value)
            Dim pPolyFC As IFeatureClass
            pPolyFC = Nothing

            'create the polyfc from cutlines and storage areas
            pSbar.Message(0) = "Creating clip polygon by merging cutlines and storage areas for profile " & sProfileName & " ..."
            ' The input TIN path is passed through, but the clip content depends only on the
            ' profile name and the two feature classes.
            pPolyFC = MergeBoundingPolygonAndStorageArea(sProfileName, pBPFC, pSAFC, sInputTinName)
            m_pClipFC = pPolyFC

            If pPolyFC Is Nothing Then
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Failed to create clip polygon for profile " & sProfileName & " ...")
                CreateXSAndStorageTin = False
                Exit Function
            Else
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Created clip polygon for profile " & sProfileName & " ...")
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Clip polygon count: " & pPolyFC.FeatureCount(Nothing))
            End If

            Dim sPolyFCPath As String
            sPolyFCPath = MiscUtil.GetArcCatalogPath(pPolyFC)

            ' EditTin receives a path for the TIN and one for the clip polygons, so the clip class
            ' must be saved before this call.
            pUserTin = MiscUtil.EditTin(sOutputTinName, sPolyFCPath)

            pSbar.Message(0) = "Saving water surface TIN for profile " & sProfileName & " ..."

            MiscUtil.WriteLine1(bLogFileExists, TStream, "Save edits to clipped tin for profile " & sProfileName & " ...")
            pSpatialReference = Nothing
            pEnv = Nothing
            pSurrField = Nothing
            pFCFields = Nothing
            pQTable = Nothing
            pGeoDataset = Nothing
            pTinEdit = Nothing

            ' Set only after every step has returned without throwing.
            m_bWaterTinGenerated = True
            CreateXSAndStorageTin = True
        Catch ex As Exception
            m_bWaterTinGenerated = False
            MsgBox("Failed to create water surface tin:" & vbNewLine & ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
            CreateXSAndStorageTin = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new water TIN from the cross-section cutlines, using the column named after the
    ''' profile as height, then adds storage areas as a soft clip and rebuilds the BPSA clip class.
    ''' An existing TIN at the output path is left as is and the method returns False.
    ''' </summary>
    Private Function CreateXSAndStorageTin1(ByVal pXSFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pBPFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                           ByVal sOutputTINName As String, ByVal sProfileName As String, _
                                           Optional ByVal pSAFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing) As Boolean
        Try
            m_bWaterTinGenerated = False
            If (pXSFC Is Nothing) Then
                MsgBox("XS CutLine features not found", MsgBoxStyle.Critical, "Water Surface TIN")
                Exit Function
            End If

            Dim sProfDescName As String
            sProfDescName = sProfileName

            'Get the current ArcMap document and focus Map
            Dim pMxDoc As IMxDocument
            Dim pMap As IMap
            pMxDoc = m_pApp.Document
            pMap = pMxDoc.FocusMap
            Dim pSpatialReference As ISpatialReference

            'determine the spatial reference system of the feature class
            Dim pGeoDataset As IGeoDataset
            pGeoDataset = GeoRasNetConfig.g_pXSectionFC
            pSpatialReference = pGeoDataset.SpatialReference

            pSbar.Message(0) = "Creating water surface TIN for profile " & sProfileName & " ..."

            Dim pTinEdit As ITinEdit
            Dim pTinEnv As IEnvelope
            Dim pQTable As ITable
            Dim pFCFields As IFields
            Dim pSurrField As IField
            Dim pUserTin As ITin
            'If the water surface tin already exists, no need to create it (existing tin might have been created intentionally outside GIS)
            pUserTin = MiscUtil.GetTinFromPath(sOutputTINName)
            ' With the TIN already on disk the method exits before building anything; the result
            ' is False and m_bWaterTinGenerated stays False.
            If Not (pUserTin Is Nothing) Then
                Exit Function
            End If

            'create tin from cutlines and storage areas
            pGeoDataset = pXSFC
            pQTable = pXSFC
            pTinEnv = pGeoDataset.Extent
            ' The new TIN's extent is the whole cutline class's extent, so every cutline falls
            ' inside it.
            pTinEdit = New Tin
            pTinEdit.InitNew(pTinEnv)
            'new tin, so coordinate system is not set by default, so set it on the tin
            pTinEdit.SetSpatialReference(pSpatialReference)

            pFCFields = pQTable.Fields
            ' The profile's height column on the cutlines supplies each line's height; for profile
            ' PF1 the cutline field named PF1 is read.
            pSurrField = pFCFields.Field(pQTable.FindField(sProfDescName))

            'first add the cutlines
            pSbar.Message(0) = "Adding crosssections as soft breaklines to TIN for profile " & sProfileName & " ..."
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Add crosssections as soft breaklines for profile " & sProfileName & " ...")
            ' Cutlines go in as soft breaklines, so their heights shape the surface while the
            ' lines do not act as hard edges.
            pTinEdit.AddFromFeatureClass(pXSFC, Nothing, pSurrField, Nothing, esriTinSurfaceType.esriTinSoftLine, Missing.Value)
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Completed adding crosssections as soft breaklines for profile " & sProfileName & " ...")

            ' After saving, the TIN is reopened from disk and further edits go to that copy, so
            ' the later Save writes back into the same output folder.
            pTinEdit.SaveAs(sOutputTINName, Missing.Value)
            pUserTin = MiscUtil.GetTinFromPath(sOutputTINName)
            pTinEdit = pUserTin

            'Don't add storage areas as soft values, add them as soft clips. (i.e. no elev. values are taken off)
            If Not (pSAFC Is Nothing) Then
                ' Storage area edits need an open edit session on the reopened TIN; it is closed
                ' with StopEditing(True) before Save.
                pTinEdit.StartEditing()
                pSbar.Message(0) = "Adding storage area as soft clip to TIN for profile " & sProfileName & " ..."

                'check for invalid or null storage area elevations
                Dim bElevOK As Boolean
                Dim iSAElevFldIdx As Integer = pSAFC.FindField(sProfileName)
                ' The storage area elevation column has the profile's name; any null or invalid
                ' value stops the build and returns False.
                bElevOK = MiscUtil.CheckNullElevations(pSAFC, iSAElevFldIdx)
                If Not (bElevOK) Then
                    MsgBox("Storage Area layer has invalid or null elevation values, exiting!", MsgBoxStyle.OkOnly, "Floodplain Delineation")
                    CreateXSAndStorageTin1 = False
                    Exit Function
                End If

                ' Uses the same field index that the null check just validated.
                pSurrField = pSAFC.Fields.Field(iSAElevFldIdx)
                pTinEdit.AddFromFeatureClass(pSAFC, Nothing, pSurrField, Nothing, esriTinSurfaceType.esriTinSoftClip, Missing.Value)
                pTinEdit.StopEditing(True)
                pTinEdit.Save()
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Completed adding storage areas as soft clip for profile " & sProfileName & " ...")
            End If

            Dim pPolyFC As IFeatureClass
            pPolyFC = Nothing

            'create the polyfc from cutlines and storage areas
            pSbar.Message(0) = "Creating clip polygon by merging cutlines and storage areas for profile " & sProfileName & " ..."
            ' The clip class is built after the TIN is saved and is kept in m_pClipFC.
            pPolyFC = MergeBoundingPolygonAndStorageArea(sProfileName, pBPFC, pSAFC, sOutputTINName)
            m_pClipFC = pPolyFC

            If pPolyFC Is Nothing Then
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Failed to create clip polygon for profile " & sProfileName & " ...")
                CreateXSAndStorageTin1 = False
                Exit Function
            Else
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Created clip polygon for profile " & sProfileName & " ...")
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Clip polygon count: " & pPolyFC.FeatureCount(Nothing))
            End If

            Dim sPolyFCPath As String
            sPolyFCPath = MiscUtil.GetArcCatalogPath(pPolyFC)

            pSbar.Message(0) = "Saving water surface TIN for profile " & sProfileName & " ..."

            MiscUtil.WriteLine1(bLogFileExists, TStream, "Save edits to clipped tin for profile " & sProfileName & " ...")
            pSpatialReference = Nothing
            pTinEnv = Nothing
            pSurrField = Nothing
            pFCFields = Nothing
            pQTable = Nothing
            pGeoDataset = Nothing
            pTinEdit = Nothing

            m_bWaterTinGenerated = True
            CreateXSAndStorageTin1 = True
        Catch ex As Exception
            m_bWaterTinGenerated = False
            MsgBox("Failed to create water surface tin:" & vbNewLine & ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
            CreateXSAndStorageTin1 = False
        End Try

    End Function

    ''' <summary>
    ''' Per-tile version of the water TIN build: cutlines become soft breaklines, then storage
    ''' areas, the BPSA clip polygons and the tile outline are each added as masks before the TIN is
    ''' saved at the output path. As in CreateXSAndStorageTin1, an existing output TIN makes it
    ''' return False.
    ''' </summary>
    Private Function CreateXSAndStorageTin4Tiles(ByVal pTileFeature As ESRI.ArcGIS.Geodatabase.IFeature, ByVal pXSFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                           ByVal pSAFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pBPFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                           ByVal sOutputTINName As String, ByVal sProfileName As String) As Boolean
        Try
            m_bWaterTinGenerated = False
            If (pXSFC Is Nothing) Then
                MsgBox("XS CutLine features not found", MsgBoxStyle.Critical, "Water Surface TIN")
                Exit Function
            End If

            Dim sProfDescName As String
            sProfDescName = sProfileName

            'Get the current ArcMap document and focus Map
            Dim pMxDoc As IMxDocument
            Dim pMap As IMap
            pMxDoc = m_pApp.Document
            pMap = pMxDoc.FocusMap
            Dim pSpatialReference As ISpatialReference

            'determine the spatial reference system of the feature class
            Dim pGeoDataset As IGeoDataset
            ' Spatial reference from the shared cross-section class, as in the untiled builders.
            pGeoDataset = GeoRasNetConfig.g_pXSectionFC
            pSpatialReference = pGeoDataset.SpatialReference

            pSbar.Message(0) = "Creating water surface TIN for profile " & sProfileName & " ..."

            Dim pTinEdit As ITinEdit
            Dim pTinEnv As IEnvelope
            Dim pQTable As ITable
            Dim pFCFields As IFields
            Dim pSurrField As IField
            Dim pUserTin As ITin
            'If the water surface tin already exists, no need to create it (existing tin might have been created intentionally outside GIS)
            pUserTin = MiscUtil.GetTinFromPath(sOutputTINName)
            ' An existing TIN at this path is kept; DelineateFloodplain4Tiles then finds the
            ' folder and differences it as is.
            If Not (pUserTin Is Nothing) Then
                Exit Function
            End If

            'create tin from cutlines and storage areas
            pGeoDataset = pXSFC
            pQTable = pXSFC
            pTinEnv = pGeoDataset.Extent
            pTinEdit = New Tin
            pTinEdit.InitNew(pTinEnv)
            'new tin, so coordinate system is not set by default, so set it on the tin
            pTinEdit.SetSpatialReference(pSpatialReference)

            pFCFields = pQTable.Fields

            ' The height column is the one named after the profile.
            pSurrField = pFCFields.Field(pQTable.FindField(sProfDescName))

            'first add the cutlines
            pSbar.Message(0) = "Adding crosssections as soft breaklines to TIN for profile " & sProfileName & " ..."
            ' Cutlines added as soft breaklines using the profile heights.
            pTinEdit.AddFromFeatureClass(pXSFC, Nothing, pSurrField, Nothing, esriTinSurfaceType.esriTinSoftLine, Missing.Value)
            pTinEdit.SaveAs(sOutputTINName, Missing.Value)
            pTinEdit.StopEditing(True)  'this is required

            ' Storage areas are optional; without them only the cutline surface and the masks
            ' below shape the TIN.
            If Not (pSAFC Is Nothing) Then
                pSbar.Message(0) = "Adding storage area as soft clip to TIN for profile " & sProfileName & " ..."
                Dim bElevOK As Boolean
                Dim iSAElevFldIdx As Integer = pSAFC.FindField(sProfileName)

                'check for invalid or null storage area elevations
                bElevOK = MiscUtil.CheckNullElevations(pSAFC, iSAElevFldIdx)
                ' Despite the message, the method returns False here and skips the clip and tile
                ' masks.
                If Not (bElevOK) Then
                    MsgBox("Storage Area layer has invalid or null elevation values." & vbLf & _
                           "Proceeding to delineate floodplain without storage areas.", MsgBoxStyle.OkOnly, "Floodplain Delineation")
                    CreateXSAndStorageTin4Tiles = False
                    Exit Function
                End If

                'for delineate floodplain feature, only storage area layer contributes to the ground elevation
                'the bounding polygon is just clip polygon
                pTinEdit.StartEditing()
                pSurrField = pSAFC.Fields.Field(iSAElevFldIdx)
                ' Storage area polygons go in as a mask, with their profile elevation field passed
                ' along.
                pTinEdit.AddFromFeatureClass(pSAFC, Nothing, pSurrField, Nothing, esriTinSurfaceType.esriTinMask, Missing.Value)
                pTinEdit.StopEditing(True)
            End If

            Dim pPolyFC As IFeatureClass
            pPolyFC = Nothing

            'create the polyfc from cutlines and storage areas
            pSbar.Message(0) = "Creating clip polygon by merging cutlines and storage areas for profile " & sProfileName & " ..."
            ' The BPSA class for this profile is rebuilt and then added whole as a mask.
            pPolyFC = MergeBoundingPolygonAndStorageArea(sProfileName, pBPFC, pSAFC, sOutputTINName)
            'add the clip polygon as masklayer so that 3D Analyst doesn't extrapolate outside the 
            'cross-sections when interpolating tin.
            pTinEdit.StartEditing()
            pTinEdit.AddFromFeatureClass(pPolyFC, Nothing, Nothing, Nothing, esriTinSurfaceType.esriTinMask, Missing.Value)
            pTinEdit.StopEditing(True)

            'clip the tin with the tile polygon
            pSbar.Message(0) = "Clip water surface TIN with tile polygon for profile " & sProfileName & " ..."
            Dim pTileGeom As IGeometry
            ' The tile's shape is copied so the mask geometry does not share the feature's own
            ' shape.
            pTileGeom = pTileFeature.ShapeCopy
            pTinEdit.StartEditing()
            ' The tile outline is added as a mask with tag value 0, limiting this water TIN to the
            ' tile being processed.
            pTinEdit.AddShape(pTileGeom, esriTinSurfaceType.esriTinMask, 0, Missing.Value)
            pTinEdit.StopEditing(True)

            pSbar.Message(0) = "Saving water surface TIN for profile " & sProfileName & " ..."
            ' A single Save writes the cutlines and every mask step to the output folder.
            pTinEdit.Save()

            pSpatialReference = Nothing
            pTinEnv = Nothing
            pSurrField = Nothing
            pFCFields = Nothing
            pQTable = Nothing
            pGeoDataset = Nothing
            pTinEdit = Nothing

            m_bWaterTinGenerated = True
            CreateXSAndStorageTin4Tiles = True
        Catch ex As Exception
            m_bWaterTinGenerated = False
            MsgBox("Failed to create water surface tin:" & vbNewLine & ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
            CreateXSAndStorageTin4Tiles = False
        End Try

    End Function

    ''' <summary>
    ''' Raised by the profile form while ShowDialog is running; stores the selection and marks the
    ''' dialog as accepted.
    ''' </summary>
    Private Sub m_pFrmProfileSelect_SelectedProfiles(ByRef pDict As System.Collections.Hashtable) Handles m_pFrmProfileSelect.SelectedProfiles
        m_pSelectedProfiles = pDict
        m_bDlgOK = True
    End Sub

    ''' <summary>
    ''' Main untiled run: it opens a log and the project geodatabase, loads the cutline, bounding
    ''' polygon, optional storage area and ProfileDefinition data, and shows the profile dialog. For
    ''' each chosen profile it differences the water TIN against the land TIN, clips the result and
    ''' stores it as b&lt;profile&gt;, then adds the layer and marks the profile processed. Returns
    ''' True only when the loop completes.
    ''' </summary>
    Private Function DelineateFloodplain() As Boolean
        'Run difference tin tool on the 2 tins within some geodatabase

        Dim dtStart As DateTime = DateTime.Now
        Dim iHr As Integer
        Dim iMin As Integer
        Dim iSec As Integer


        Try
            pSbar = m_pApp.StatusBar
            pSbar.Visible = True


            ' The log name is built from the current date-time text with slashes and colons turned
            ' into dashes, since Windows file names cannot hold those characters.
            Dim sLogfileName As String
            sLogfileName = CStr(Now())
            sLogfileName = Replace(sLogfileName, "/", "-")
            sLogfileName = Replace(sLogfileName, ":", "-")

            sLogfileName = "Floods " & sLogfileName & ".log"
            sLogfileName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sLogfileName)

            ' Everything logged afterwards depends on this stream; the Finally block closes it on
            ' every exit path.
            TStream = MiscUtil.CreateLogFile(sLogfileName)

            ' The flag is derived from the file actually existing and travels into every
            ' WriteLine1 call below.
            If System.IO.File.Exists(sLogfileName) Then
                bLogFileExists = True
            Else
                bLogFileExists = False
            End If
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Logfile created.")

            ' Marks in the shared configuration that profile processing has started.
            GeoRasNetConfig.g_bProfileProcessed = True

            'First check if optional RAS SDF layers XS cutlines  and bounding polygons are present in the map.
            'If so grab them but don't remove because they may be used by the rest of the PELBEVO Mapper tools. 
            'Receives: Expected RAS4 data layers (cutish lines, storage area, bounding polygons)
            'Returns: Nothing
            If (Len(GeoRasNetConfig.g_sGDBShortName) = 0) Then
                ' Without the geodatabase short name no input or output location can be built.
                MsgBox("Please run RAS post setup first!", MsgBoxStyle.Critical)
                Return False
            End If

            Dim bCreated As Boolean = False
            Dim myGDBWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

            ' Opens the project geodatabase in the output folder; bCreated is passed by reference
            ' to the helper.
            myGDBWorkspace = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, bCreated, GeoRasNetConfig.g_sOutDirFullName)

            If (myGDBWorkspace Is Nothing) Then
                MsgBox("Failed to get workspace for geodatabase " & GeoRasNetConfig.g_sGDBShortName & _
                       " at location:" & vbLf & GeoRasNetConfig.g_sOutDirFullName & _
                       vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                Return False
            Else
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Workspace obtained.")
            End If

            pSbar.Message(0) = "Verify if the RAS SDF file is read ..."

            'check if the expected input cutlines exist
            GeoRasNetConfig.g_pXSectionFC = m_pUtils.GetpFeatureClassInWorkspace(myGDBWorkspace, "XSCutlines")
            ' Cutlines are required: they supply the spatial reference, the results dataset and
            ' the workspace used below.
            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                MsgBox("Failed to find XS Cut lines layer in geodatabase " & GeoRasNetConfig.g_sGDBShortName & _
                       " at location:" & vbLf & GeoRasNetConfig.g_sOutDirFullName & _
                       vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                Return False
            End If

            ' Bounding polygons are required because every profile's clip set starts from them.
            GeoRasNetConfig.g_pBoundaryFC = MiscUtil.GetFeatureClass(myGDBWorkspace, "BoundingPolygons")
            If GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
                MsgBox("Failed to find bounding polygon layer in geodatabase " & GeoRasNetConfig.g_sGDBShortName & _
                       " at location:" & vbLf & GeoRasNetConfig.g_sOutDirFullName & _
                       vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                Return False
            End If

            'No error if storage area is missing
            GeoRasNetConfig.g_pStorAreaFC = m_pUtils.GetpFeatureClassInWorkspace(myGDBWorkspace, "StorageAreas")

            ' Storage areas were looked up without a check; a Nothing value simply leaves them out
            ' of later steps.
            pSbar.Message(0) = "Cutlines and bounding polygon obtained ..."

            Dim pRasResultsDS As IFeatureDataset
            ' The cutlines' dataset is used as the results dataset, so outputs sit beside the
            ' inputs.
            pRasResultsDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset

            ' HOLDER is a working copy of the bounding polygons, made only when absent and reused
            ' on later runs.
            GeoRasNetConfig.g_pWorkBoundaryFC = m_pUtils.GetpFeatureClassInWorkspace(myGDBWorkspace, "HOLDER")

            If GeoRasNetConfig.g_pWorkBoundaryFC Is Nothing Then
                'copy the boundary layer to RasResults folder
                GeoRasNetConfig.g_pWorkBoundaryFC = ApConfig.pApProgMgr.pUtils.CopyFeatureClass2Dataset(pRasResultsDS, _
                                                        GeoRasNetConfig.g_pBoundaryFC, "HOLDER", Nothing)
            End If

            ' Records in the shared configuration that the imported data has been verified.
            GeoRasNetConfig.g_bImported = True

            MiscUtil.WriteLine1(bLogFileExists, TStream, "Verification done on reading the RAS SDF file.")

            'change mouse cursor
            Dim pMouseCursor1 As IMouseCursor
            ' The busy cursor is set only with debugging off; it is reset to the arrow (0) after
            ' the loop.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                pMouseCursor1 = New MouseCursor
                pMouseCursor1.SetCursor(2)
            End If

            'create the output feature class, init the list of available profiles..
            Dim pFeatWorkspace As IFeatureWorkspace
            m_bDlgOK = False  'flag to check for the OK button

            Dim pFeatureDS As IFeatureDataset

            pFeatureDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
            pFeatWorkspace = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            ' Kept so the union step writes merged polygons into this workspace.
            m_pFeatWS = pFeatWorkspace

            Dim pTable As ITable
            ' OpenTable throws if ProfileDefinition is missing; the Catch then returns False.
            pTable = pFeatWorkspace.OpenTable("ProfileDefinition")
            GeoRasNetConfig.g_pProfileTable = pTable

            pSbar.Message(0) = "Profile definition table obtained ..."
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Profile definition table obtained.")

            Dim pQFilter As IQueryFilter = New QueryFilter

            ' Set True here after OnClick reset it to False.
            GeoRasNetConfig.g_bIsTiledAndTin = True

            ' With no profile rows the dialog would have nothing to list, so the run stops.
            If (pTable.RowCount(Nothing) = 0) Then
                MsgBox("No profile available for processing", MsgBoxStyle.Information, m_sTitle)
                Return False
            End If

            'show and handle user interface for profile selections
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Starting to show the dialog for user to select profiles.")
            ' Modal call; the SelectedProfiles event sets m_pSelectedProfiles and m_bDlgOK before
            ' it returns.
            m_pFrmProfileSelect.ShowDialog()  'handle any events

            ' The form is still alive here; OnClick disposes of it only after this method returns.
            m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked
            m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked

            Dim sWSTinName As String = Nothing
            Dim sWaterTinPath As String = Nothing
            Dim sFloodPolyFCPath As String = Nothing
            Dim pFloodPolyFC As IFeatureClass = Nothing
            ' Cancelling the dialog ends the run with False and no edits started.
            If Not (m_bDlgOK) Then
                Return False
            End If

            'Clipping should be done only when storage area is smaller than the floodplain
            'Else it could be a runaway floodplain.  
            Dim pClipFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            ' This lookup only gives the clip path its starting value; inside the loop both are
            ' replaced by the class MergeBoundingPolygonAndStorageArea returns.
            pClipFC = m_pUtils.GetpFeatureClassInWorkspace(pFeatWorkspace, ccClipFCName)
            Dim sClipFCPath As String
            sClipFCPath = MiscUtil.GetArcCatalogPath(pClipFC)

            ' Editing starts only if the editor is idle; the end of the method saves, the Catch
            ' discards.
            m_pEditor = ApConfig.Editor
            If (m_pEditor.EditState = esriEditState.esriStateNotEditing) Then
                m_pEditor.StartEditing(pFeatWorkspace)
            End If
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Start editing the workspace.")

            Dim keyEnum As System.Collections.IDictionaryEnumerator
            ' A Hashtable enumerates in hash order, so profiles are processed in that order, not
            ' in selection order.
            keyEnum = m_pSelectedProfiles.GetEnumerator
            Dim sProfileName As String
            Dim sProfDescName As String
            Dim sLayerName As String
            Dim sFloodFCName As String
            Dim pFeatLayer As IFeatureLayer
            Dim pFloodFC As IFeatureClass
            Dim pClippedFC As IFeatureClass
            Dim sGPMessage As String
            Dim sClippedFCPath As String
            Dim pTableDefs As ITable
            Dim pCursor As ICursor
            Dim pRow As IRow

            While (keyEnum.MoveNext())

                'get the next value
                sProfileName = CStr(keyEnum.Value)
                ' The description is only used in messages and layer names; it is empty when the
                ' Description field or the row is missing.
                sProfDescName = GetProfileDescription(sProfileName)

                pSbar.Message(0) = "Starting floodplain delineation for profile " & sProfDescName & " ..."
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Starting floodplain delineation for profile " & sProfDescName & " ...")

                'check if the water surface tin exists
                sWSTinName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, "td" & sProfileName)
                ' An existing folder of that name gets a unique alternative from
                ' GetUniqueFileName; this td-prefixed path is only logged before the name is
                ' reassigned below.
                If (System.IO.Directory.Exists(sWSTinName)) Then
                    sWSTinName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "td" & sProfileName)
                    sWSTinName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sWSTinName)

                End If
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Water surface TIN path is " & sWSTinName)

                pSbar.Message(0) = "Creating water surface TIN from cutlines and storage areas for profile " & sProfDescName & " ..."
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Creating water surface TIN from cutlines and storage areas for profile " & sProfDescName & " ...")

                'Get the full path of the h-tin created from PELBEVO
                Dim sHTin As String
                ' A TIN is stored as a folder, so the check looks for a directory; for profile PF1
                ' the path is the output folder plus "tPF1".
                sHTin = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, "t" & sProfileName)
                ' A missing profile TIN ends the whole run with False, skipping the remaining
                ' profiles and the final save of edits.
                If Not (System.IO.Directory.Exists(sHTin)) Then
                    MsgBox("Failed to find water surface tin for profile " & sProfileName, MsgBoxStyle.OkOnly, "TelnoVik")
                    Return False
                End If

                ' Without storage areas the TIN named t<profile> is differenced, with them the one
                ' named ti<profile>; profile PF1 gives tPF1 or tiPF1.
                If (GeoRasNetConfig.g_pStorAreaFC Is Nothing) Then
                    sWSTinName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, "t" & sProfileName)
                Else
                    'storage areas are there
                    sWSTinName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, "ti" & sProfileName)
                End If

                'create floodplain perimeter feature class name
                sFloodPolyFCPath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\RasResults\b" & sProfileName
                ' The geodatabase path is logged only; the next line replaces it with a unique
                ' FDTEMP shapefile name in the output folder, for example FDTEMPPF1.
                MiscUtil.WriteLine1(bLogFileExists, TStream, "The output floodplain layer path is " & sFloodPolyFCPath & " for profile " & sProfDescName & " ...")
                sFloodPolyFCPath = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "FDTEMP" & sProfileName)
                sFloodPolyFCPath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sFloodPolyFCPath

                Dim sFloodFC As String
                Dim sLandTinPath As String
                Dim pClipTable As ITable
                ' The difference runs only when the chosen water TIN folder exists.
                If (System.IO.Directory.Exists(sWSTinName)) Then
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Calculating difference between land and water surface TIN for profile " & sProfDescName & " ...")
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Land surface TIN path is " & GeoRasNetConfig.g_sTINFullName & " for profile " & sProfDescName & " ...")
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Output floodplain feature layer path is " & sFloodPolyFCPath & " for profile " & sProfDescName & " ...")
                    pSbar.Message(0) = "Calculating difference between land and water surface TIN for profile " & sProfDescName & " ..."
                    sGPMessage = ""
                    sLandTinPath = GeoRasNetConfig.g_sTINFullName
                    ' Water TIN is the input surface and g_sTINFullName the reference; the
                    ' messages from the tool come back through sGPMessage.
                    pFloodFC = WaterAndLandTinDifferenceGP(sWSTinName, sLandTinPath, sFloodPolyFCPath, sGPMessage)
                    If Not (pFloodFC Is Nothing) Then
                        MiscUtil.WriteLine1(bLogFileExists, TStream, "Difference shapefile FDTEMP created")
                    End If
                    ' Tool messages are logged whether or not the output opened.
                    MiscUtil.WriteLine1(bLogFileExists, TStream, sGPMessage)
                    sGPMessage = "Difference feature count: " & pFloodFC.FeatureCount(Nothing)
                    MiscUtil.WriteLine1(bLogFileExists, TStream, sGPMessage)

                    ' Rebuilds BPSA for this profile: its bounding polygons plus all storage
                    ' areas.
                    pClipFC = MergeBoundingPolygonAndStorageArea(sProfileName, GeoRasNetConfig.g_pBoundaryFC, GeoRasNetConfig.g_pStorAreaFC, "")
                    pClipTable = pClipFC
                    ' The catalog path of the new clip class is what the clip tool receives.
                    sClipFCPath = MiscUtil.GetCatalogPath(pClipTable)

                    pSbar.Message(0) = "Clipiing floodplain layer for profile " & sProfDescName & " ..."
                    ' The clipped output gets its own unique .shp name so it never overwrites the
                    ' unclipped difference.
                    sClippedFCPath = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "FDTEMP" & sProfileName & ".shp")
                    sClippedFCPath = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sClippedFCPath)
                    ' Clips the difference shapefile by the BPSA polygons so flooding outside the
                    ' modeled area is dropped.
                    pClippedFC = MiscUtil.ClipFeaturesGP(sFloodPolyFCPath, sClipFCPath, sClippedFCPath)
                    sGPMessage = "Clipped feature count: " & pClippedFC.FeatureCount(Nothing)
                    MiscUtil.WriteLine1(bLogFileExists, TStream, sGPMessage)
                    ' From here on the clipped class is treated as the flood result.
                    pFloodFC = pClippedFC
                End If

                ' No result means the run stops with False, showing any tool messages.
                If (pFloodFC Is Nothing) Then
                    MsgBox("Failed to create difference TIN!" & sGPMessage, MsgBoxStyle.OkOnly, "TelnoVik")
                    Return False
                End If

                'First read the tin based difference polygon
                sFloodFC = "b" & sProfileName
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Opening floodplain feature layer for profile " & sProfDescName & " ...")
                pSbar.Message(0) = "Opening floodplain feature layer  at " & _
                                    sFloodFC & " for profile " & sProfDescName & " ..."
                ' An existing b<profile> class in the workspace is reused rather than recreated.
                pFloodPolyFC = m_pUtils.GetpFeatureClassInWorkspace(pFeatWorkspace, sFloodFC)

                pSbar.Message(0) = "Copying features from temporary shapefile " & sClippedFCPath & " for profile " & sProfDescName & " ..."
                ' A missing class is created by the copy and then reopened by name.
                If pFloodPolyFC Is Nothing Then
                    m_pUtils.CopyFeatureClassWithData(m_pApp, pFloodFC, pFeatureDS.Name, sFloodFC, pFeatWorkspace, 1, Nothing)
                    pFloodPolyFC = MiscUtil.GetFeatureClass(pFeatWorkspace, sFloodFC)
                Else
                    ' An existing class is emptied first so the copy leaves only this run's
                    ' features.
                    pTableDefs = pFloodPolyFC
                    pTableDefs.DeleteSearchedRows(Nothing)
                    m_pUtils.CopyFeatureClassWithData(m_pApp, pFloodFC, pFeatureDS.Name, sFloodFC, pFeatWorkspace, 1, Nothing)
                End If

                MiscUtil.WriteLine1(bLogFileExists, TStream, "Calculating flooded areas for profile " & sProfDescName & " ...")
                pSbar.Message(0) = "Calculating flooded areas for profile " & sProfDescName & " ..."

                'remove all values other than 1 from the difference so that it represents flooded areas
                pQFilter.WhereClause = "CODE<>1"
                ' Only rows whose CODE is 1 remain; for example rows with CODE 0 or -1 are deleted
                ' from the stored class.
                pTableDefs = pFloodPolyFC
                pTableDefs.DeleteSearchedRows(pQFilter)

                'merge as needed
                If m_pFrmProfileSelect.chkMergeFeatures.Checked Then
                    ' The union helper returns the class that replaces the unmerged one for the
                    ' layer step.
                    If Not (pFloodPolyFC Is Nothing) Then
                        MiscUtil.WriteLine1(bLogFileExists, TStream, "Merging floodplain features into one feature for profile " & sProfDescName & " ...")
                        pSbar.Message(0) = "Merging floodplain features into one feature for profile " & sProfDescName & " ..."
                        pFloodPolyFC = MiscUtil.UnionFloodPolygons(pFloodPolyFC, m_pFeatWS, sProfDescName)
                    End If
                End If

                If Not (pFloodPolyFC Is Nothing) Then
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Adding floodplain feature class to map for profile " & sProfDescName & "...")
                    pSbar.Message(0) = "Adding floodplain feature class to map for profile " & sProfDescName & "..."
                    ' Layer names use the description with a space, class names the profile name
                    ' without one; profile PF1 with description 100yr gives layer "b 100yr" and
                    ' class "bPF1".
                    sLayerName = "b " & sProfDescName
                    sFloodFCName = "b" & sProfileName
                    ' Looks up an existing layer by display name so reruns replace it instead of
                    ' adding a duplicate.
                    pFeatLayer = ApConfig.pApProgMgr.pUtils.GetpFeatureLayer(m_pMap, sLayerName, False)
                    ' A new layer is only created when the user asked for output layers.
                    If pFeatLayer Is Nothing Then
                        If m_bAddLayers Then
                            pFeatLayer = New FeatureLayer
                            pFeatLayer.FeatureClass = pFloodPolyFC
                            pFeatLayer.Name = sLayerName
                            m_pMap.AddLayer(pFeatLayer)
                            tinUtil.ExpandLayer(pFeatLayer, False)
                            ApplySymbology2Floodplain(pFeatLayer)
                            pFeatLayer.Visible = m_bDrawLayers
                        End If
                    Else
                        ' An existing layer is removed and pointed at the new class; it is
                        ' re-added with symbology when layers are wanted, else it stays removed.
                        m_pMap.DeleteLayer(pFeatLayer)
                        pFeatLayer.FeatureClass = pFloodPolyFC
                        pFeatLayer.Name = sLayerName
                        If Not m_bAddLayers Then
                            m_pMap.DeleteLayer(pFeatLayer)
                        Else
                            m_pMap.AddLayer(pFeatLayer)
                            tinUtil.ExpandLayer(pFeatLayer, False)
                            ApplySymbology2Floodplain(pFeatLayer)
                            pFeatLayer.Visible = m_bDrawLayers
                        End If
                    End If

                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Updating processed status in ProfileDefinition table for profile " & sProfDescName & "...")
                    ' A new filter is built because pQFilter still holds the CODE<>1 clause.
                    pQFilter = New QueryFilter
                    pQFilter.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"
                    pCursor = pTable.Search(pQFilter, False)
                    pRow = pCursor.NextRow
                    ' The profile's row gets 2 in its Processed field.
                    pRow.Value(pTable.Fields.FindField("Processed")) = 2
                    pRow.Store()
                    If Not (pCursor Is Nothing) Then
                        MiscUtil.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                End If

                MiscUtil.WriteLine1(bLogFileExists, TStream, "Floodplain delineation complete for profile " & sProfDescName & "...")
                MiscUtil.WriteLine1(bLogFileExists, TStream, " ")
            End While

            pTable = Nothing
            pFeatureDS = Nothing
            pFeatWorkspace = Nothing

            If Not (pMouseCursor1 Is Nothing) Then
                pMouseCursor1.SetCursor(0)  'arrow cursor
            End If

            pMouseCursor1 = Nothing

            'set the workspace editing setting to 'false'
            If Not (m_pEditor Is Nothing) Then
                ' Saves all edits made in the workspace during the run.
                m_pEditor.StopEditing(True)
            End If

            pRasResultsDS = Nothing
            myGDBWorkspace = Nothing

            DelineateFloodplain = True
        Catch ex As Exception
            ' Any exception discards the editor's unsaved edits and returns False.
            If Not (m_pEditor Is Nothing) Then
                m_pEditor.StopEditing(False)
            End If
            DelineateFloodplain = False
        Finally
            ' Runs on success, failure and early returns alike, so the log always gets the elapsed
            ' time.
            Dim dtEnd As DateTime = DateTime.Now

            ' Splits the elapsed time into hours, minutes and seconds for the summary line.
            Call MiscUtil.GetHrMinSec(dtStart, dtEnd, iHr, iMin, iSec)

            If bLogFileExists Then
                MiscUtil.WriteLine1(bLogFileExists, TStream, "")
                MiscUtil.WriteLine1(bLogFileExists, _
                    TStream, "Total execution time for all profiles: " & CStr(iHr) & _
                    " hr " & CStr(iMin) & " min " & CStr(iSec) & " s")
            End If

            'Flush the text file and close it.
            TStream.Close()
            ' Releases the log file handle so the file can be opened by other programs.
            TStream.Dispose()
            ' Redraws the map so layer changes show.
            m_pMXDoc.ActiveView.Refresh()
        End Try


    End Function

    ''' <summary>
    ''' Tiled run: for each selected profile it empties b&lt;profile&gt; and walks every tile in
    ''' g_pTerrainTileFC. For each tile it builds a water TIN limited to that tile, differences it
    ''' against the tile's own TIN, keeps CODE = 1 rows and copies them into b&lt;profile&gt;. It
    ''' then merges, adds the layer and marks the profile processed; any tile failure ends the run
    ''' with False.
    ''' </summary>
    Private Function DelineateFloodplain4Tiles() As Boolean
        'Run difference tin tool on the 2 tins within some geodatabase

        Dim dtStart As DateTime = DateTime.Now
        Dim iHr As Integer
        Dim iMin As Integer
        Dim iSec As Integer
        Dim iHydroID As Integer
        Dim sTileFolder As String
        Dim sTileName As String
        Dim iTerrainCode As Integer

        ' The setup steps up to the dialog mirror DelineateFloodplain; the differences are noted
        ' where they occur.
        Try
            pSbar = m_pApp.StatusBar
            pSbar.Visible = True

            Dim sLogfileName As String
            sLogfileName = CStr(Now())
            sLogfileName = Replace(sLogfileName, "/", "-")
            sLogfileName = Replace(sLogfileName, ":", "-")

            sLogfileName = "Floods " & sLogfileName & ".log"
            sLogfileName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sLogfileName)

            TStream = MiscUtil.CreateLogFile(sLogfileName)

            If System.IO.File.Exists(sLogfileName) Then
                bLogFileExists = True
            Else
                bLogFileExists = False
            End If
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Logfile created.")

            GeoRasNetConfig.g_bProfileProcessed = True

            'First check if optional RAS SDF layers XS cutlines  and bounding polygons are present in the map.
            'If so grab them but don't remove because they may be used by the rest of the PELBEVO Mapper tools. 
            'Receives: Expected RAS4 data layers (cutish lines, storage area, bounding polygons)
            'Returns: Nothing
            If (Len(GeoRasNetConfig.g_sGDBShortName) = 0) Then
                MsgBox("Please run RAS post setup first!", MsgBoxStyle.Critical)
                Return False
            End If

            Dim bCreated As Boolean = False
            Dim myGDBWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

            myGDBWorkspace = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, bCreated, GeoRasNetConfig.g_sOutDirFullName)

            If (myGDBWorkspace Is Nothing) Then
                MsgBox("Failed to get workspace for geodatabase " & GeoRasNetConfig.g_sGDBShortName & _
                       " at location:" & vbLf & GeoRasNetConfig.g_sOutDirFullName & _
                       vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                Return False
            Else
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Workspace obtained.")
            End If

            pSbar.Message(0) = "Verify if the RAS SDF file is read ..."

            'check if the expected input cutlines exist
            GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClass(myGDBWorkspace, "XSCutlines")
            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                MsgBox("Failed to find XS Cut lines layer in geodatabase " & GeoRasNetConfig.g_sGDBShortName & _
                       " at location:" & vbLf & GeoRasNetConfig.g_sOutDirFullName & _
                       vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                Return False
            End If

            GeoRasNetConfig.g_pBoundaryFC = MiscUtil.GetFeatureClass(myGDBWorkspace, "BoundingPolygons")
            If GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
                MsgBox("Failed to find bounding polygon layer in geodatabase " & GeoRasNetConfig.g_sGDBShortName & _
                       " at location:" & vbLf & GeoRasNetConfig.g_sOutDirFullName & _
                       vbLf & "Make sure that the geodatabase is created correctly", MsgBoxStyle.OkOnly, m_sTitle)
                Return False
            End If

            ' Storage areas are optional here too; a Nothing value leaves them out of the per-tile
            ' TIN builds.
            GeoRasNetConfig.g_pStorAreaFC = MiscUtil.GetFeatureClass(myGDBWorkspace, "StorageAreas")

            'must have a holder bounding polygon
            Dim pRasResultsDS As IFeatureDataset
            ' The results dataset is found by the name RasResults here instead of from the cutline
            ' class.
            pRasResultsDS = ApConfig.pApProgMgr.pUtils.GetDatasetByName(ApGxDatasetWorkType.esriGxAny, "", "", "RasResults", esriDatasetType.esriDTFeatureDataset, myGDBWorkspace)
            ' HOLDER is copied into RasResults only when the dataset does not already contain it.
            If Not (MiscUtil.IsFeatureClassInDataset("HOLDER", pRasResultsDS)) Then
                'copy the boundary layer to RasResults folder
                GeoRasNetConfig.g_pWorkBoundaryFC = ApConfig.pApProgMgr.pUtils.CopyFeatureClass2Dataset(pRasResultsDS, _
                                                        GeoRasNetConfig.g_pBoundaryFC, "HOLDER", Nothing)
            End If
            GeoRasNetConfig.g_bImported = True

            MiscUtil.WriteLine1(bLogFileExists, TStream, "Verification done on reading the RAS SDF file.")

            'change mouse cursor
            Dim pMouseCursor1 As IMouseCursor
            ' Busy cursor only with debugging off, reset to the arrow afterwards.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                pMouseCursor1 = New MouseCursor
                pMouseCursor1.SetCursor(2)
            End If

            'create the output feature class, init the list of available profiles..
            Dim pFeatWorkspace As IFeatureWorkspace
            ' Reset before the dialog so only the SelectedProfiles event can allow processing.
            m_bDlgOK = False  'flag to check for the OK button

            m_pFrmProfileSelect.Height = 323

            Dim pFeatureDS As IFeatureDataset

            pFeatureDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
            pFeatWorkspace = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            m_pFeatWS = pFeatWorkspace

            Dim pTable As ITable
            pTable = pFeatWorkspace.OpenTable("ProfileDefinition")
            GeoRasNetConfig.g_pProfileTable = pTable

            MiscUtil.WriteLine1(bLogFileExists, TStream, "Profile definition table obtained.")

            Dim pQFilter As IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter

            ' Both shared flags are set before the dialog, as in the untiled run.
            GeoRasNetConfig.g_bIsTiledAndTin = True
            GeoRasNetConfig.g_bProfileProcessed = True

            If (pTable.RowCount(Nothing) = 0) Then
                MsgBox("No profile available for processing", MsgBoxStyle.Information, m_sTitle)
                Return False
            End If

            'show and handle user interface for profile selections
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Starting to show the dialog for user to select profiles.")
            m_pFrmProfileSelect.ShowDialog()  'handle any events

            m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked
            m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked

            Dim sWSTinName As String = Nothing   'this will contain the water surface terrain model for this profile
            Dim sWaterTinPath As String = Nothing
            Dim sFloodPolyFCPath As String = Nothing
            Dim pFloodPolyFC As IFeatureClass = Nothing
            If Not (m_bDlgOK) Then
                Return False
            End If

            ' Declared outside the profile loop; a new tile cursor is opened for each profile.
            Dim pTileCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Dim pTileFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
            Dim pTableDefs As ESRI.ArcGIS.Geodatabase.ITable
            Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim sFloodTempFC As String
            Dim sFDTempFCPath As String
            Dim pFloodFC As IFeatureClass
            Dim sGPMessage As String

            Dim iHydroIDIdx As Integer
            Dim iTileNameIdx As Integer
            Dim iTilePathIdx As Integer
            Dim iTerrCodeIdx As Integer

            'get the right tile layer to work with
            Call MiscUtil.GetFieldIndexes4TileLayer(GeoRasNetConfig.g_pTerrainTileFC, iHydroIDIdx, iTileNameIdx, iTilePathIdx, iTerrCodeIdx)

            ' Editing is started only if idle; saved at the end or discarded in the Catch.
            m_pEditor = ApConfig.Editor
            If (m_pEditor.EditState = esriEditState.esriStateNotEditing) Then
                m_pEditor.StartEditing(pFeatWorkspace)
            End If
            MiscUtil.WriteLine1(bLogFileExists, TStream, "Start editing the workspace.")

            ' Paths held here are deleted as shapefiles at the start of each profile and after its
            ' tile loop.
            Dim arrayClipFiles As New ArrayList
            Dim keyEnum As System.Collections.IDictionaryEnumerator
            keyEnum = m_pSelectedProfiles.GetEnumerator

            Dim sProfileName As String
            Dim sProfDescName As String
            Dim sLayerName As String
            Dim sFloodFCName As String
            Dim pFeatLayer As IFeatureLayer
            While (keyEnum.MoveNext())

                'get the next value
                sProfileName = CStr(keyEnum.Value)
                sProfDescName = GetProfileDescription(sProfileName)

                pSbar.Message(0) = "Starting floodplain delineation for profile " & sProfDescName & " ..."
                MiscUtil.WriteLine1(bLogFileExists, TStream, "Starting floodplain delineation for profile " & sProfDescName & " ...")

                ' The per-profile result class is b<profile>, for example bPF1.
                sFloodTempFC = "b" & sProfileName
                pFloodPolyFC = m_pUtils.GetpFeatureClassInWorkspace(pFeatWorkspace, sFloodTempFC)

                ' Emptied before the tile loop so per-tile results from earlier runs do not mix
                ' with this run's.
                If Not (pFloodPolyFC Is Nothing) Then
                    pTableDefs = pFloodPolyFC
                    pTableDefs.DeleteSearchedRows(Nothing)
                End If

                'Now remove all temporary clipped XS tin files from the output folder
                For Each sFile As String In arrayClipFiles
                    ' DeleteShapeFile is called for each listed path before the list is cleared.
                    Call MiscUtil.DeleteShapeFile(sFile)
                Next
                arrayClipFiles.Clear()

                ' The initializer runs on every profile pass, so each profile starts with no tile
                ' TIN.
                Dim pSubTin As ITin = Nothing
                'to find the tile intersecting a user selected cross-section, use a feature cursor 
                'to iterate through each tile. 

                pTileCursor = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)
                ' Non-recycling search over every tile; each tile is processed in turn for the
                ' current profile.
                pTileFeature = pTileCursor.NextFeature
                Do While Not (pTileFeature Is Nothing)
                    ' Field positions come from GetFieldIndexes4TileLayer, called once before the
                    ' loop.
                    iHydroID = pTileFeature.Value(iHydroIDIdx)
                    sTileName = pTileFeature.Value(iTileNameIdx)
                    sTileFolder = pTileFeature.Value(iTilePathIdx)
                    iTerrainCode = pTileFeature.Value(iTerrCodeIdx)

                    ' Terrain code 0 stops the whole run at this tile with False.
                    If (iTerrainCode = 0) Then
                        MsgBox("Failed to open tile TIN at: " & vbLf & _
                               sTileName & vbLf & sTileFolder, MsgBoxStyle.OkOnly, "TelnoVik")
                        DelineateFloodplain4Tiles = False
                        Exit Function
                    End If

                    ' Code 1 opens the tile TIN stored at folder plus tile name.
                    If (iTerrainCode = 1) Then
                        sFDTempFCPath = System.IO.Path.Combine(sTileFolder, sTileName)
                        pSubTin = dbUtil.OpenTin(sTileFolder, sTileName)
                    End If


                    ' A tile TIN that fails to open ends the run with False.
                    If (pSubTin Is Nothing) Then
                        MsgBox("Failed to open tile TIN at: " & vbLf & _
                               sTileName & vbLf & sTileFolder, MsgBoxStyle.OkOnly, "TelnoVik")
                        DelineateFloodplain4Tiles = False
                        Exit Function
                    End If

                    ' Per-tile water TIN name is tt plus HydroID plus profile; HydroID 12 and
                    ' profile PF1 give tt12PF1, made unique if that folder exists.
                    sWSTinName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, "tt" & CStr(iHydroID) & sProfileName)
                    If (System.IO.Directory.Exists(sWSTinName)) Then
                        sWSTinName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "tt" & CStr(iHydroID) & sProfileName)
                        sWSTinName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sWSTinName)

                    End If
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Water surface TIN path is " & sWSTinName)

                    pSbar.Message(0) = "Creating water surface TIN from cutlines and storage areas for profile " & sProfDescName & " ..."
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Creating water surface TIN from cutlines and storage areas for profile " & sProfDescName & " ...")

                    ' The Boolean result is not checked; the folder existence test below decides
                    ' whether a difference runs.
                    CreateXSAndStorageTin4Tiles(pTileFeature, GeoRasNetConfig.g_pXSectionFC, GeoRasNetConfig.g_pStorAreaFC, GeoRasNetConfig.g_pBoundaryFC, sWSTinName, sProfileName)

                    'create floodplain perimeter feature class name
                    sFloodPolyFCPath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\RasResults\b" & sProfileName
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "The output floodplain layer path is " & sFloodPolyFCPath & " for profile " & sProfDescName & " ...")

                    ' The temporary output name carries the HydroID, so each tile writes its own
                    ' FDTEMP shapefile.
                    sFloodPolyFCPath = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "FDTEMP" & sProfileName & CStr(iHydroID))
                    sFloodPolyFCPath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sFloodPolyFCPath
                    MsgBox(sFloodPolyFCPath)

                    ' Difference runs only when the water TIN folder exists.
                    If (System.IO.Directory.Exists(sWSTinName)) Then
                        MiscUtil.WriteLine1(bLogFileExists, TStream, "Calculating difference between land and water surface TIN for profile " & sProfDescName & " ...")
                        MiscUtil.WriteLine1(bLogFileExists, TStream, "Land surface TIN path is " & GeoRasNetConfig.g_sTINFullName & " for profile " & sProfDescName & " ...")
                        MiscUtil.WriteLine1(bLogFileExists, TStream, "Output floodplain feature layer path is " & sFloodPolyFCPath & " for profile " & sProfDescName & " ...")
                        pSbar.Message(0) = "Calculating difference between land and water surface TIN for profile " & sProfDescName & " ..."
                        ' The reference surface for a tile is that tile's own TIN, not
                        ' g_sTINFullName.
                        sFDTempFCPath = System.IO.Path.Combine(sTileFolder, sTileName)
                        ' Water TIN as input surface, tile TIN as reference, output to the
                        ' per-tile FDTEMP path.
                        pFloodFC = WaterAndLandTinDifferenceGP(sWSTinName, sFDTempFCPath, sFloodPolyFCPath, sGPMessage)
                        MiscUtil.WriteLine1(bLogFileExists, TStream, sGPMessage)
                    End If


                    ' A tile with no difference result ends the whole run with False.
                    If (pFloodFC Is Nothing) Then
                        MsgBox("Failed to process tile HydroID " & CStr(iHydroID) & vbLf & sGPMessage, MsgBoxStyle.OkOnly, "TelnoVik")
                        DelineateFloodplain4Tiles = False
                        Exit Function
                    End If

                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Opening floodplain feature layer for profile " & sProfDescName & " ...")
                    pSbar.Message(0) = "Opening floodplain feature layer  at " & _
                                        sFloodTempFC & " for profile " & sProfDescName & " ..."

                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Calculating flooded areas for profile " & sProfDescName & " ...")
                    pSbar.Message(0) = "Calculating flooded areas for profile " & sProfDescName & " ..."

                    'first remove all 0/1s and -1 values fromm thhe difference
                    pQFilter.WhereClause = "CODE<>1"
                    ' Non-flooded rows are removed from the temporary shapefile before copying, so
                    ' only CODE = 1 rows are copied.
                    pTableDefs = pFloodFC
                    pTableDefs.DeleteSearchedRows(pQFilter)

                    ' Each tile's remaining rows are copied under the same target name b<profile>
                    ' in the workspace.
                    If Not (pFloodFC Is Nothing) Then
                        m_pUtils.CopyFeatureClassWithData(m_pApp, pFloodFC, pFeatureDS.Name, _
                                        sFloodTempFC, pFeatWorkspace, 1, Nothing)
                    End If
                    pTileFeature = pTileCursor.NextFeature
                Loop

                For Each sFile As String In arrayClipFiles
                    Call MiscUtil.DeleteShapeFile(sFile)
                Next

                ' Reopened by name after all tiles so the merge and layer steps see the class as
                ' stored.
                pFloodPolyFC = m_pUtils.GetpFeatureClassInWorkspace(pFeatWorkspace, sFloodTempFC)

                'merge as needed
                If m_pFrmProfileSelect.chkMergeFeatures.Checked Then
                    If Not (pFloodPolyFC Is Nothing) Then
                        MiscUtil.WriteLine1(bLogFileExists, TStream, "Merging floodplain features into one feature for profile " & sProfDescName & " ...")
                        pSbar.Message(0) = "Merging floodplain features into one feature for profile " & sProfDescName & " ..."
                        pFloodPolyFC = MiscUtil.UnionFloodPolygons(pFloodPolyFC, m_pFeatWS, sProfDescName)
                    End If
                End If

                ' Layer handling and the Processed update follow the same rules as in
                ' DelineateFloodplain.
                If Not (pFloodPolyFC Is Nothing) Then
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Adding floodplain feature class to map for profile " & sProfDescName & "...")
                    pSbar.Message(0) = "Adding floodplain feature class to map for profile " & sProfDescName & "..."
                    sLayerName = "b " & sProfDescName
                    sFloodFCName = "b" & sProfileName
                    pFeatLayer = ApConfig.pApProgMgr.pUtils.GetpFeatureLayer(m_pMap, sLayerName, False)
                    If pFeatLayer Is Nothing Then
                        If m_bAddLayers Then
                            pFeatLayer = New FeatureLayer
                            pFeatLayer.FeatureClass = pFloodPolyFC
                            pFeatLayer.Name = sLayerName
                            m_pMap.AddLayer(pFeatLayer)
                            tinUtil.ExpandLayer(pFeatLayer, False)
                            ApplySymbology2Floodplain(pFeatLayer)
                            pFeatLayer.Visible = m_bDrawLayers
                        End If
                    Else
                        m_pMap.DeleteLayer(pFeatLayer)
                        pFeatLayer.FeatureClass = pFloodPolyFC
                        pFeatLayer.Name = sLayerName
                        If Not m_bAddLayers Then
                            m_pMap.DeleteLayer(pFeatLayer)
                        Else
                            m_pMap.AddLayer(pFeatLayer)
                            tinUtil.ExpandLayer(pFeatLayer, False)
                            ApplySymbology2Floodplain(pFeatLayer)
                            pFeatLayer.Visible = m_bDrawLayers
                        End If
                    End If

                    ' The filter is rebuilt because pQFilter still holds the CODE clause.
                    MiscUtil.WriteLine1(bLogFileExists, TStream, "Updating processed status in ProfileDefinition table for profile " & sProfDescName & "...")
                    pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    pQFilter.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"
                    pCursor = pTable.Search(pQFilter, False)
                    pRow = pCursor.NextRow
                    pRow.Value(pTable.Fields.FindField("Processed")) = 2
                    pRow.Store()
                    If Not (pCursor Is Nothing) Then
                        MiscUtil.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                End If

                MiscUtil.WriteLine1(bLogFileExists, TStream, "Floodplain delineation complete for profile " & sProfDescName & "...")
                MiscUtil.WriteLine1(bLogFileExists, TStream, " ")
            End While

            pTable = Nothing
            pFeatureDS = Nothing
            pFeatWorkspace = Nothing

            If Not (pMouseCursor1 Is Nothing) Then
                pMouseCursor1.SetCursor(0)  'arrow cursor
            End If

            pMouseCursor1 = Nothing

            'set the workspace editing setting to 'false'
            If Not (m_pEditor Is Nothing) Then
                ' Saves all edits from the tiled run.
                m_pEditor.StopEditing(True)
            End If

            pRasResultsDS = Nothing
            myGDBWorkspace = Nothing

            DelineateFloodplain4Tiles = True
        Catch ex As Exception
            If Not (m_pEditor Is Nothing) Then
                ' Discards unsaved edits when anything throws.
                m_pEditor.StopEditing(False)
            End If
            DelineateFloodplain4Tiles = False
        Finally
            Dim dtEnd As DateTime = DateTime.Now

            ' Elapsed time is written to the log on every exit path.
            Call MiscUtil.GetHrMinSec(dtStart, dtEnd, iHr, iMin, iSec)

            If bLogFileExists Then
                MiscUtil.WriteLine1(bLogFileExists, TStream, "")
                MiscUtil.WriteLine1(bLogFileExists, _
                    TStream, "Total execution time for all profiles: " & CStr(iHr) & _
                    " hr " & CStr(iMin) & " min " & CStr(iSec) & " s")
            End If

            'Flush the text file and close it.
            TStream.Close()
            TStream.Dispose()
            m_pMXDoc.ActiveView.Refresh()
        End Try

    End Function


    ''' <summary>
    ''' Runs the 3D Analyst Surface Difference tool on two TIN paths and opens the output as a
    ''' shapefile; gpMessage returns the tool's messages joined by line feeds. Returns the shapefile
    ''' class, or Nothing after showing an error.
    ''' </summary>
    Private Function WaterAndLandTinDifferenceGP(ByVal waterTinPath As String, ByVal landTinPath As String, _
                                                 ByVal floodplainFeatClassPath As String, ByRef gpMessage As String) As IFeatureClass
        Dim pDiffGp As ESRI.ArcGIS.Analyst3DTools.SurfaceDifference
        Dim pFloodFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pGp As ESRI.ArcGIS.Geoprocessor.Geoprocessor

        Try
            Dim iIdx As Integer
            'Begin License management
            Dim aolicstatus As esriLicenseStatus
            ' Tries to check out the 3D Analyst extension license before the tool runs.
            aolicstatus = MiscUtil.g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)

            ' When the first checkout does not succeed, a second attempt goes through
            ' MiscUtil.CheckOutSpatial3DAnalystLicense.
            If Not aolicstatus = esriLicenseStatus.esriLicenseCheckedOut Then
                aolicstatus = MiscUtil.CheckOutSpatial3DAnalystLicense()
            End If
            'End License management 


            pGp = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            ' Outputs stay off the map and an existing output at the same path is overwritten.
            pGp.AddOutputsToMap = False
            pGp.OverwriteOutput = True
            pDiffGp = New ESRI.ArcGIS.Analyst3DTools.SurfaceDifference()

            ' The water TIN is the input surface and the land TIN the reference, so the output
            ' classifies water against land.
            pDiffGp.in_surface = waterTinPath
            pDiffGp.in_reference_surface = landTinPath
            pDiffGp.out_feature_class = floodplainFeatClassPath

            Dim pResult As Object
            ' Runs the tool synchronously; a failure raises an exception that the Catch below
            ' handles.
            pResult = pGp.Execute(pDiffGp, Nothing)

            gpMessage = ""
            ' Every message is appended with a line feed, for example two messages give "first" LF
            ' "second" LF.
            If pGp.MessageCount > 0 Then
                For iIdx = 0 To pGp.MessageCount - 1
                    gpMessage = gpMessage & pGp.GetMessage(iIdx) & vbLf
                Next
            End If

            If gpMessage.Length > 0 Then
            End If

            ' The output path is split into file name and folder to open it as a shapefile;
            ' out\FDTEMPPF1 opens FDTEMPPF1 in folder out.
            pFloodFC = MiscUtil.GetShapeFileByName(System.IO.Path.GetFileName(floodplainFeatClassPath), System.IO.Path.GetDirectoryName(floodplainFeatClassPath))

            Return pFloodFC

        Catch ex As Exception
            ' After the message the function ends without a Return, so the caller receives
            ' Nothing.
            MsgBox(ex.Message)
        Finally
            pGp = Nothing
            pDiffGp = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a TIN to the named map, creating the map if missing. The layer takes the alias or, when
    ''' the alias is empty, the dataset name, and is added only if no layer for that dataset name
    ''' exists; its visibility follows drawLayer.
    ''' </summary>
    Public Sub AddTinToArcMap( _
        ByVal sTINFullName As String, _
        ByVal sAliasName As String, _
        ByVal sMapName As String, _
        ByVal pApp As ESRI.ArcGIS.Framework.IApplication, _
        Optional ByVal drawLayer As Boolean = True _
  )
        '---------------------------------------------------------------------------
        'Summary: add a tin to an arcmap session
        'Receives sTINFullName - file name of the TIN
        '         mapName - Input name of the map to work with
        '         pApp - handle to the ArcMap application
        'Returns: nothing. If successful, tin will be added to the current active arcmap session
        '---------------------------------------------------------------------------
        Err.Clear()
        Dim pTin As ITinEdit
        Dim pTinAdv2 As ITinAdvanced
        Dim pTinLayer As ITinLayer
        Dim pTempLayer As ILayer
        Dim pExpLayer As ILayer
        Dim pDs As IDataset

        On Error GoTo errorHandler

        ' Errors anywhere below jump to errorHandler, which shows Err.Description and leaves the
        ' map unchanged from that point.
        Dim pmxDoc As IMxDocument = pApp.Document
        Dim pMap As IMap = ApConfig.pApProgMgr.pUtils.GetMapByName(pmxDoc, sMapName)
        ' A missing map is added and then the focus map is used as the target.
        If pMap Is Nothing Then
            m_pUtils.AddNewMap(pmxDoc, sMapName)
            pMap = pmxDoc.FocusMap
        End If

        pTinAdv2 = New ESRI.ArcGIS.Geodatabase.Tin

        ' Opens the TIN stored at the given folder path.
        pTinAdv2.Init(sTINFullName)
        pTin = pTinAdv2
        pTinLayer = New TinLayer
        pTinLayer.Dataset = pTin
        pTempLayer = pTinLayer

        pDs = pTin

        ' An empty alias falls back to the dataset name.
        If sAliasName <> "" Then
            pTempLayer.Name = sAliasName
        Else
            pTempLayer.Name = pDs.Name
        End If

        ' A layer already showing this dataset blocks a second copy.
        pExpLayer = ApConfig.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pDs.Name, "")
        If pExpLayer Is Nothing Then
            'try adding this to the 'top' of all layers so that it is visible.
            pMap.AddLayer(pTempLayer)
            tinUtil.ExpandLayer(pTempLayer, False)
        End If
        pTempLayer.Visible = drawLayer

        Dim pCV As IContentsView
        ' Refreshes the table of contents so the new layer appears.
        pCV = pmxDoc.CurrentContentsView
        pCV.Refresh(pMap)

        pDs = Nothing
        pExpLayer = Nothing
        pTempLayer = Nothing
        pTin = Nothing
        pTinAdv2 = Nothing
        pTinLayer = Nothing
        pMap = Nothing
        pmxDoc = Nothing

        Exit Sub

errorHandler:
        MsgBox("error in AddTinToArcMap..." & vbNewLine & Err.Description)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns True only when an FDTEMP shapefile exists in the output folder and cannot be
    ''' deleted; it deletes one that can be and returns False. If opening raises, the Catch returns
    ''' False as well.
    ''' </summary>
    Private Function GetShapeFile() As Boolean
        'this function checks for the existence of a file called FDTEMP.shp in the TelnoVik folder
        'The app. attempts to delete such a file, if it exists.  Delete failure will result errors.  In case delete fails, let the
        'user know that process can not continue
        Try
            Dim pWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            Dim pFeatWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

            ' Opens the output folder as a shapefile workspace; 0 is the window handle argument.
            pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
            pFeatWorkspace = pWorkspaceFactory.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)

            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass

            ' Opens the shapefile named FDTEMP in that workspace.
            pFC = pFeatWorkspace.OpenFeatureClass("FDTEMP")

            If Not (pFC Is Nothing) Then
                pDataset = pFC

                ' Deletion is attempted only when the dataset reports it can be deleted.
                If (pDataset.CanDelete()) Then
                    pDataset.Delete()
                    GetShapeFile = False
                Else
                    'shapefile exists but it can not be deleted.
                    GetShapeFile = True
                    MsgBox("Failed to delete residual 'FDTEMP' shapefile at the location: " & vbLf & _
                           GeoRasNetConfig.g_sOutDirFullName & vbLf & _
                           "Delete it manually from ArcCatalog, and retry floodplain delineation", MsgBoxStyle.Information, "Floodplain Delineation")
                End If

            Else
                'no shapefile exists.
                GetShapeFile = False
            End If

        Catch ex As Exception
            ' Any exception, including from the open call, is treated as "nothing blocking".
            GetShapeFile = False
        End Try


    End Function

    ''' <summary>
    ''' Gives a floodplain layer a solid pale blue fill (165,165,255) with a dark blue 1-point
    ''' outline (0,0,128) and 50 percent transparency, then refreshes the document.
    ''' </summary>
    Private Sub ApplySymbology2Floodplain(ByVal pFeatureLayer As IFeatureLayer)

        Try
            Dim pGeoFeatureLayer As IGeoFeatureLayer
            ' The renderer cast below needs the layer's current renderer to be a simple renderer;
            ' any other renderer throws and the Catch reports it.
            pGeoFeatureLayer = pFeatureLayer

            Dim sLayerName As String
            Dim pSymbolColor As IColor
            sLayerName = pFeatureLayer.FeatureClass.AliasName
            'outline color
            pSymbolColor = m_pUtils.GetRGBColor(0, 0, 128)
            'pale fill color
            Dim pColor As IColor
            ' Fill color, while the outline uses the navy color made just before.
            pColor = m_pUtils.GetRGBColor(165, 165, 255)

            Dim pLineSymbol As ILineSymbol
            pLineSymbol = New SimpleLineSymbol
            pLineSymbol.Color = pSymbolColor
            pLineSymbol.Width = 1

            If Not pGeoFeatureLayer Is Nothing Then
                ' Builds the solid fill from the pale color and the navy outline.
                Dim pSimpleFillSymbol As ISimpleFillSymbol = m_pUtils.CreateSimpleFillSymbol(pColor, pLineSymbol, esriSimpleFillStyle.esriSFSSolid)
                ' The new symbol is set on the existing renderer, so the layer keeps its renderer
                ' object.
                Dim pRenderer As ISimpleRenderer = pGeoFeatureLayer.Renderer
                pRenderer.Symbol = pSimpleFillSymbol
            End If

            Dim pLayer As ILayer = pFeatureLayer
            Dim pLayerEffects As ILayerEffects = pLayer
            ' Transparency is a percentage: 50 draws the fill half see-through over the land
            ' surface.
            pLayerEffects.Transparency = 50

            ' Updates the table of contents and redraws so the new symbol shows at once.
            If Not m_pMXDoc Is Nothing Then
                m_pMXDoc.UpdateContents()
                m_pMXDoc.ActiveView.Refresh()
            End If
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the Description value of the ProfileDefinition row whose Profile equals the name. It
    ''' gives "" when the field is missing, when no row matches or on any error, and releases its
    ''' cursor in every case.
    ''' </summary>
    Private Function GetProfileDescription(ByVal sProfileName As String) As String
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

        Try
            Dim iFldIdx As Integer
            Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace

            ' A missing Description field makes every lookup return "" without searching.
            iFldIdx = GeoRasNetConfig.g_pProfileTable.FindField(ccAlias)

            ' FindField gives -1 when the field is absent.
            If (iFldIdx < 0) Then
                GetProfileDescription = ""
                Exit Function
            End If

            Dim pQFilter As IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' Quotes in the name are doubled so the SQL string stays intact.
            pQFilter.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"
            Dim pRow As IRow
            If Not (GeoRasNetConfig.g_pProfileTable Is Nothing) Then
                pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQFilter, False)
                ' Only the first matching row is used.
                pRow = pCursor.NextRow
                If Not (pRow Is Nothing) Then
                    GetProfileDescription = pRow.Value(iFldIdx)
                Else
                    GetProfileDescription = ""
                End If
            End If
        Catch ex As Exception
            GetProfileDescription = ""
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
        Finally
            ' Runs on every path so the cursor never keeps the table open.
            If Not (pCursor Is Nothing) Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Unions all clip polygons into one geometry, draws it on the map and counts the flood
    ''' features it contains. Returns True when that count is below the total, False when every
    ''' feature is contained or on any error. With 10 flood features of which 8 lie inside, it
    ''' returns True.
    ''' </summary>
    Private Function IsClippingNeeded(ByVal pClipFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pFloodFC As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Boolean
        'function checks if flood area is smaller than the clip polygon created from 
        'storage areas and cross-sections.
        'if all flood features lie within the clip polygon then NO CLIPPING IS REQUIRED.
        'else CLIPPING IS REQUIRED.

        Try
            Dim pPTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator = Nothing
            Dim pFloodPolyGeom As IGeometry
            Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pGeom As ESRI.ArcGIS.Geometry.IGeometry
            ' A single clip polygon is used as is, without a union.
            If (pClipFC.FeatureCount(Nothing) = 1) Then
                'no need to union
                pFeatCursor = pClipFC.Search(Nothing, False)
                ' Casting the copied shape to a topological operator lets the union below be
                ' called on it.
                pPTopoOp = pFeatCursor.NextFeature.ShapeCopy
            Else
                'now union the polygons
                pFeatCursor = pClipFC.Search(Nothing, False)
                pFeat = pFeatCursor.NextFeature
                ' The first shape seeds the union; the loop then folds in each remaining polygon.
                pPTopoOp = pFeat.ShapeCopy
                pFeat = pFeatCursor.NextFeature

                Do While Not (pFeat Is Nothing)
                    ' Union returns a new geometry, so the running result is reassigned each pass.
                    pGeom = pPTopoOp.Union(pFeat.ShapeCopy)
                    pPTopoOp = pGeom
                    pFeat = pFeatCursor.NextFeature
                Loop

            End If

            pFloodPolyGeom = pPTopoOp

            Dim pGraphic As IPolygonElement
            ' Adds the combined clip area to m_pMap as a diagonal-cross graphic, which stays on
            ' the map after the check.
            pGraphic = m_pUtils.AddGraphicPolygon(pFloodPolyGeom, m_pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", False, 0, False)

            Dim pSFilter As ISpatialFilter
            pSFilter = New SpatialFilter
            pSFilter = New SpatialFilter
            Dim iFloodFeatCount As Integer

            ' With Contains, a feature counts only when the combined clip polygon fully contains
            ' it; the flood class's shape field must be named SHAPE.
            With pSFilter
                .Geometry = pFloodPolyGeom
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
            End With

            ' Features that cross or lie outside the clip polygon are left out of this count.
            iFloodFeatCount = pFloodFC.FeatureCount(pSFilter)

            ' Any difference between contained and total counts means some flood area reaches past
            ' the clip polygon.
            If Not (iFloodFeatCount = pFloodFC.FeatureCount(Nothing)) Then
                Return True
            End If
            Return False

        Catch ex As Exception
            ' Errors, such as an empty clip class, are reported as no clipping needed.
            Return False
        End Try


    End Function


End Class
