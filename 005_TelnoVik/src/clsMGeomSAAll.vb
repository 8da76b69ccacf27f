' An ArcMap command that runs three storage-area steps as one batch: the Elevation Range,
' Elevation-Volume Data and TIN Point Extraction tools, with separate variants for tiled terrain.
' A click reloads the configuration, requires a saved document, closes any open edit session, and
' then calls StorageAreaAllWp. That method builds parallel comma-separated layer descriptions and
' a field list, passes them with a dialog to the framework to resolve the input layers, and runs
' the three steps in that order on the same resolved layers, stopping at the first step that
' fails. Throughout, code or message 20000 is treated as a non-error outcome. The command is
' enabled only when the 3D Analyst extension is found, and it switches that extension on if
' needed.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.CATIDs                  'Used in com registration. This namespace is for COM Category Registrar Component
Imports ESRI.ArcGIS.ADF.BaseClasses             'Used in class declaration (BaseClass inheritance)
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.APWR.GISXDE

#End Region


<ComClass(clsMGeomSAAll.ClassId, clsMGeomSAAll.InterfaceId, clsMGeomSAAll.EventsId)> _
Public Class clsMGeomSAAll
    Inherits BaseCommand 'ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs are the identities used by the ComClass attribute above; changing any of
    ''' them makes the command register under new COM identities.
    ''' </summary>
    Public Const ClassId As String = "CC128990-9334-415B-B12C-E9F3F3B1AADB"
    Public Const InterfaceId As String = "6762723A-82AA-44D7-9668-AA8D6731FCF7"
    Public Const EventsId As String = "E1E1A70B-6711-4E40-BCF3-8D0967C156CA"
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Sets the caption, category, tooltip, name and help entry inherited from BaseCommand; any
    ''' exception is shown in a message box rather than thrown, so construction still completes.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "All"
            m_category = "GeoRasNet" 'localizable text 
            m_message = "All" 'localizable text
            m_toolTip = "All" 'localizable text 
            m_name = "All" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")
            m_helpID = 45
            m_helpFile = TelnoVik.GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub


#End Region

#Region "Class Utility Functions"
#Region "ESRI Registration Code"
    'ESRI-specific registration code (DO NOT MODIFY!)
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'add the class to the Commands category
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Runs on COM unregistration and mirrors Reg, removing the class from the ArcMap commands
    ''' category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'remove the class from the Commands category
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Overriden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap hook is kept. With any other host m_pApp stays unset, and Enabled
            ' then reaches its error handler and reports False.
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                ' Loads the XML configuration once at creation; OnClick and Init load it again.
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' The configuration, document and focus map are re-read on every click, because
            ' another document or map may be active since OnCreate.
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' When the document is unsaved, IsDocumentSaved is given the prompt text and the
            ' tooltip; a False result stops the command before edit handling or any processing.
            Dim bSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)

            If bSaved = False Then Return

            m_pEditor = ApConfigWork.Editor

            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
            ' Without the framework's program manager, the help lookup and the batch cannot run,
            ' so the click ends quietly here.
            If (ApConfigWork.pApProgMgr Is Nothing) Then Exit Sub

            ' Reads the help topic from the "StorageAreasAll" function entry of the configuration
            ' node.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam( _
                                ApConfig.ConfigNodeName(""), _
                                "StorageAreasAll", _
                                ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apConstFunctionNode), _
                                "", _
                                "")
            ' An empty topic falls back to the caption, so the dialog always has a non-empty help
            ' topic.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' An open edit session is always ended before the batch: Yes saves the pending edits
            ' and No discards them.
            If (m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
                Dim response As Microsoft.VisualBasic.MsgBoxResult
                response = MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "All Storage Area Tools")
                If response = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If

            End If

            ' Passes 0 as isilent and the stored application, which StorageAreaAllWp
            ' re-initialises from through Init.
            Call StorageAreaAllWp(0, m_pApp)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub


    ''' <summary>
    ''' Occurs to determine this command's state (enabled = true, disabled = false)
    ''' </summary>
    ''' 
    Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' pExtConfig is a fresh local on each call, so the "3D Analyst" lookup runs every time
            ' the framework polls this property.
            On Error GoTo ErrorHandler
            Dim pExtConfig As IExtensionConfig
            m_enabled = False
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If
            ' A found extension that is not enabled is switched on here, so querying Enabled can
            ' change the extension state.
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    Return True
                Else
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    Return True
                End If
            End If
            ' Reached when the extension is not found; the property then returns its default
            ' value, False.
            Exit Property
ErrorHandler:
            Return False
        End Get
    End Property

#End Region

#Region "Class Level Member Variables"

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_dSliceArea As Double
    Private m_dSliceVolume As Double

#End Region

#Region "Class Properties"




#End Region

#Region "Class constants"

#End Region

#Region "Interface Implementations"

    ''' <summary>
    ''' Refreshes the application, document, focus map and editor from the hook so that
    ''' StorageAreaAllWp also works when called directly with another application; an error only
    ''' shows a message and does not stop the caller.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)

        On Error GoTo ErrorHandler
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor


        If GeoRasNetConfig.g_bXmlLoaded = False Then
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
        End If

        Exit Sub
ErrorHandler:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Any step result other than 0 or 20000 jumps to ErrHandler with a step-specific message;
    ''' every path ends at NormEnd, which disposes the dialog.
    ''' </summary>
    Public Sub StorageAreaAllWp(ByVal isilent As Integer, ByVal pApp As IApplication)
        Dim colResults As dCollection
        On Error GoTo ErrorHandler
        Dim h As Integer
        Dim sErr As String

        Init(pApp)

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        ' The branches below read g_bIsTiledPrePro and g_bIsTINPrePro after this call, choosing
        ' between TIN, DEM and tiled terrain.
        MiscUtil.GetPreProTerrainOptions()

        Dim sThemeNames As String
        Dim sThemeMinScales As String
        Dim sThemeMaxScales As String
        ' Each theme string lists four entries in the same order: storage areas, terrain, EV
        ' table, points. Only the terrain entry differs between the three variants.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                sThemeNames = "StorArea,TerrainTin,EV,StorageAreaPts"
                sThemeMinScales = "1,1,0,0"
                sThemeMaxScales = "0,0,2,2"
            Else
                sThemeNames = "StorArea,TerrainDEM,EV,StorageAreaPts"
                sThemeMinScales = "1,1,0,0"
                sThemeMaxScales = "0,0,2,2"
            End If
        Else
            sThemeNames = "StorArea,TerrainTiles,EV,StorageAreaPts"
            sThemeMinScales = "1,1,0,0"
            sThemeMaxScales = "0,0,2,2"
        End If

        Dim sThemeDefQueries As String
        Dim sThemeLabels As String
        Dim sThemeSelectFlags As String
        Dim sThemeEditFlags As String
        Dim sThemeWrapperNames As String
        Dim sThemeNicknames As String
        Dim sThemeLayerNames As String

        ' Position i in every one of these strings describes the same theme. For example, the
        ' second (terrain) definition query entry is 4 for TIN, 1 for DEM and 0 for tiles, while
        ' the EV entry stays 10 in all three.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then

            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                sThemeDefQueries = "0,4,10,0"
                sThemeLabels = "4,7,7,1"
                sThemeWrapperNames = ""
                sThemeSelectFlags = "False,False,False,False"

                sThemeEditFlags = "StorArea,TerrainTin,EV,StoragePts"
                sThemeNicknames = "Storage Area, Terrain Tin, Elevation Volume Table, Storage Area Points"
                sThemeLayerNames = "StorArea,TerrainTin,EV,StoragePts"
            Else
                sThemeDefQueries = "0,1,10,0"
                sThemeLabels = "4,7,7,1"
                sThemeWrapperNames = ""
                sThemeSelectFlags = "False,False,False,False"

                sThemeEditFlags = "StorArea,TerrainDEM,EV,StoragePts"
                sThemeNicknames = "Storage Area, Terrain DEM, Elevation Volume Table, Storage Area Points"
                sThemeLayerNames = "StorArea,TerrainDEM,EV,StoragePts"
            End If
        Else
            sThemeDefQueries = "0,0,10,0"
            sThemeLabels = "4,4,7,1"
            sThemeWrapperNames = ""
            sThemeSelectFlags = "False,False,False,False"

            sThemeEditFlags = "StorArea,TerrainTiles,EV,StoragePts"
            sThemeNicknames = "Storage Area, Terrain Tiles, Elevation Volume Table, Storage Area Points"
            sThemeLayerNames = "StorArea,TerrainTiles,EV,StoragePts"
        End If

        ' Combines the parallel strings position by position, so every string must keep exactly
        ' four entries in matching order.
        Dim alLayers As ArrayList = MiscUtil.Layers2ArrayList(sThemeNames, _
                                                        sThemeMinScales, _
                                                        sThemeMaxScales, _
                                                        sThemeDefQueries, _
                                                        sThemeLabels, _
                                                        sThemeWrapperNames, _
                                                        sThemeSelectFlags, _
                                                        sThemeEditFlags, _
                                                        sThemeNicknames, _
                                                        sThemeLayerNames)

        Dim sToolName As String = "All Storage Area Tools"
        ' The element name of the focus map is passed to the framework together with code "0" and
        ' the configuration node name.
        Dim sLibName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sCode As String = CStr(0)

        Dim alParams As ArrayList = MiscUtil.Params2ArrayList(sToolName, _
                                                GeoRasNetConfig.g_sHelpFileName, _
                                                m_sHelpTopic, _
                                                sCode, _
                                                sLibName, _
                                                ApConfig.ConfigNodeName(""))

        ' Each field spec starts with the theme name and the field name, followed by the
        ' framework's remaining comma-separated settings. The TerrainTiles fields are added only
        ' in the tiled case, matching the tiled theme list above.
        Dim colFields As New Microsoft.VisualBasic.Collection
        With colFields
            .Add("StorArea, MinElev, 0, 2, 8, 3, 0, MinElev, MinElev, Minimum Elevation")
            .Add("StorArea, MaxElev, 0, 2, 8, 3, 0, MaxElev, MaxElev, Maximum Elevation")
            .Add("StorArea, UserElev, 0, 2, 8, 3, 0, UserElev, UserElev, User Elevation")
            .Add("StorArea, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("EV, SAID, 0, 1, 8, 0, 0, SAID, SAID, SAID")
            .Add("EV, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")
            .Add("EV, Volume, 0, 2, 11, 1, 0, Volume, Volume,Volume")
            .Add("EV, Area, 0, 2, 11, 1, 0, Area, Area, Area")
            .Add("StorageAreaPts, SAID, 0, 1, 8, 0, 0, SAID, SAID, SAID")
            .Add("StorageAreaPts, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")
            If GeoRasNetConfig.g_bIsTiledPrePro = True Then
                'Any relates with terrain tiles theme, so far all use same and schema are same. See StorArea.vb
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        ' The dialog gets its help settings before it is handed to the framework. Its SliceFactor
        ' is read only after the layers are resolved.
        Dim frmDialog As New frmAllStorArea
        frmDialog.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        frmDialog.m_sHelpTopic = m_sHelpTopic

        Dim oLayers As ApLayers
        Dim colParams As dCollection

        ' On success, item 0 of the returned collection holds the resolved ApLayers and item 1
        ' holds an error object; a Nothing collection is treated as bad input.
        colParams = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, _
                                                  alLayers, _
                                                  alParams, colFields, frmDialog, colResults)

        If colParams Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
            GoTo ErrHandler
        End If
        oLayers = colParams.GetValue(0)
        ' No layers means the framework did not finish. Its error is kept in g_oAppErr and shown
        ' together with sErr, except when its message is "20000", which ends silently.
        If oLayers Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"

            GeoRasNetConfig.g_oAppErr = colParams.GetValue(1)
            If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    Dim sErrMsg As String = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErrMsg & " " & sErr, MsgBoxStyle.OkOnly, sToolName)
                Else
                    GoTo NormEnd
                End If
            End If
            GoTo NormEnd
        End If
        ' The three steps run in a fixed order on the same oLayers, and each step has a separate
        ' method for tiled terrain.
        Dim CalcElevationRange As New clsMGeomSAElevRange
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            h = CalcElevationRange.CalcElevationRangeWk(ApConfigWork.pApProgMgr, _
                                                        oLayers, _
                                                        sToolName)
        Else
            h = CalcElevationRange.CalcElevationRangeWk4TerrainTiles(ApConfigWork.pApProgMgr, _
                                                          oLayers, _
                                                          sToolName)
        End If
        ' 0 and 20000 both continue to the next step. For example, h = 20000 from the range step
        ' still runs the volume step, while any other nonzero h skips the later steps.
        If (h <> 20000) Then
            If h <> 0 Then
                sErr = "Error occurred in Elevation Range tool!"
                GoTo ErrHandler
            End If
        End If

        Dim dSliceFactor As Double = frmDialog.SliceFactor
        Dim sigCalcElevationvolume As New clsMGeomSAElevVolume

        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            h = sigCalcElevationvolume.CalcElevationVolumeWk(ApConfigWork.pApProgMgr, _
                                                             oLayers, _
                                                             sToolName)
        Else
            h = sigCalcElevationvolume.CalcElevationVolumeWk4TerrainTiles(ApConfigWork.pApProgMgr, _
                                                               oLayers, _
                                                               sToolName)
        End If
        If (h <> 20000) Then
            If h <> 0 Then
                sErr = "Error occurred in Elevation-Volume Data tool!"
                GoTo ErrHandler
            End If
        End If

        Dim sigCalctinpoints As New clsMGeomSATINPts

        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            h = sigCalctinpoints.TINPointExtractionWk(ApConfigWork.pApProgMgr, _
                                                      oLayers, _
                                                      sToolName)
        Else
            h = sigCalctinpoints.TINPointExtractionWk4TerrainTiles(ApConfigWork.pApProgMgr, _
                                                        oLayers, _
                                                        sToolName)
        End If
        If (h <> 20000) Then
            If h <> 0 Then
                sErr = "Error occurred in TIN Point Extraction tool!"
                GoTo ErrHandler
            End If
        End If

        ' Reached only when every step returned 0 or 20000.
        MsgBox("Batch process on storage area tools completed successfully!", MsgBoxStyle.OkOnly, sToolName)
        GoTo NormEnd
' After ApErrorHandler records code 20003 with the step message, control falls through into
' ErrorHandler, so the message logic below also runs.
ErrHandler:
        GeoRasNetConfig.ApErrorHandler(20003, sToolName, sErr)

' A g_oAppErr whose message is "20000" ends without a message; otherwise Err.Description is shown,
' or the error number and description when g_oAppErr is Nothing.
ErrorHandler:
        If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sErrMsg As String = Err.Description
                MsgBox(sErrMsg, MsgBoxStyle.OkOnly, sToolName)
            Else

                GoTo NormEnd
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, MsgBoxStyle.OkOnly, sToolName)
        End If
NormEnd:
        ' frmDialog is still Nothing when an error is raised before the dialog is created, so the
        ' check keeps cleanup from failing on that path.
        If frmDialog IsNot Nothing Then frmDialog.Dispose()
    End Sub
#End Region


End Class
