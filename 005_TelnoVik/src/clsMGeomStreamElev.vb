' Adds Z values to 2D stream centerlines by draping each one over a terrain surface and writing
' the result as a new feature into a 3D stream layer, as an ArcMap command. OnClick confirms with
' the user, requires a saved document and closes any open edit session. It then calls
' CalcRiverElevationsWp, which describes the three layers and their fields, has the user confirm
' them in a form, and hands them to CalcRiverElevationsWk. The work drivers open an edit session
' on the output workspace and copy attributes. They store the source HydroID in Riv2DID and give
' each output feature a newly issued ID, then save the edits on success or discard them on
' failure. The unique ID extension's events stay off during a run and are turned back on at the
' success and error exits; PolygonToMultiPatch and AssignSymbol are helpers for geometry and
' styling.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.APWR.GISXDE
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Environment
Imports ESRI.APWR.ApFramework

Imports System.Xml
''' <summary>
''' Exposes the command to COM under the three GUIDs below so ArcMap can create it; BaseCommand
''' supplies the caption, category, message, tooltip and name fields that New fills in.
''' </summary>
<ComClass(clsMGeomStreamElev.ClassId, clsMGeomStreamElev.InterfaceId, clsMGeomStreamElev.EventsId)> _
Public Class clsMGeomStreamElev
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These identify the class, its default interface and its event interface to COM; changing any
    ''' of them makes registration treat the command as a different component.
    ''' </summary>
    Public Const ClassId As String = "6C558985-1FB5-4C87-8FA6-2C0A8AB54A9C"
    Public Const InterfaceId As String = "5F28BFFF-EE9E-4ED1-BB53-D8569462C957"
    Public Const EventsId As String = "E38EE904-F7C8-46C1-9062-BDC33C73BF2D"
#End Region

#Region "Global vars"
    ''' <summary>
    ''' Set from the hook in OnCreate or Init; the status bar, document and extension lookups all go
    ''' through it, so Enabled and OnClick depend on OnCreate or Init having run first.
    ''' </summary>
    Dim m_pApp As ESRI.ArcGIS.Framework.IApplication
    Dim m_pMXDoc As IMxDocument
    Dim m_pMap As IMap
    ''' <summary>
    ''' Never assigned in this class; its members are read for the tiled, TIN and XML-loaded flags,
    ''' the help file name and the last application error.
    ''' </summary>
    Dim GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from ApConfigWork; OnClick closes its session before a run, and the work
    ''' drivers open a new one on the output workspace.
    ''' </summary>
    Dim m_pEditor As IEditor
    Dim m_sHelpTopic As String

    Dim m_pLayer As ILayer
    Dim m_pInputGDS As IGeoDataset
    Dim m_pInputSurfGDS As IGeoDataset
    ''' <summary>
    ''' The 3D stream class that receives the new features; the work drivers add the 2D class's
    ''' fields to it, and its shape field must have Z.
    ''' </summary>
    Dim m_pOutFClass As IFeatureClass
    ''' <summary>
    ''' Found on the editor by UID at the start of each run; while it is set, its ID events are
    ''' disabled, and the success and error exits of the drivers turn them back on.
    ''' </summary>
    Dim m_pUniqueIDExt As UniqueIDMgr
    ''' <summary>
    ''' The message CalcRiverElevationsWp shows when the driver returns a nonzero code other than
    ''' 20000; the drivers' error paths and the tiled branch set it.
    ''' </summary>
    Dim m_err As String

    ''' <summary>
    ''' ID generator for the tile-by-tile driver, taken from the unique ID extension when one is
    ''' present and otherwise created from its ProgID.
    ''' </summary>
    Dim pUIDGen As ApUIDGen


#End Region

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunctionAttribute()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the class with the Control Category ID
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'unregister the class with the Control Category ID
        MxCommands.Unregister(regKey)

    End Sub

    ''' <summary>
    ''' A COM class can specify a constructor to perform instance initialization.
    ''' This constructor is invoked during the construction of each instance of
    ''' the COM class, prior to the instance being made available to COM clients.
    ''' </summary>
    Public Sub New()
        ' Only plain assignments to BaseCommand fields happen here; the handler shows a message
        ' box instead of letting the exception reach a COM client.
        Try
            m_caption = "Elevations"
            m_category = "GeoRasNet"   'localizable text
            m_message = "Elevations" 'localizable text
            m_toolTip = "Elevations" 'localizable text
            m_name = "Elevations"  'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")


        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ' Only an ArcMap hook is kept; in any other host m_pApp stays Nothing, so Enabled
            ' fails into its error handler and returns False.
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                ' Loads the XML configuration at creation so HelpFile and the tiled and TIN flags
                ' have values before the first click.
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")


            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        'arcmap
        Try
            ' Reloads the configuration and the terrain options on every click so the tiled check
            ' below sees the current settings.
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            MiscUtil.GetPreProTerrainOptions()

            ' Tiled terrain is refused here, before any prompt; this command never calls the
            ' tile-by-tile driver.
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                MsgBox("The DTM tiles option for this tool is not implemented, exiting.", vbOKOnly + vbInformation, "Convert 2D River Layer to 3D")
                Exit Sub
            End If

            ' GoTo 1 jumps to the empty label at the end of the sub, leaving without doing any
            ' work; both the No answer and an unsaved document use it.
            Dim f As MsgBoxResult = MsgBox("This is not required for GARNEMEX-RAS.  Would you like to extract the Elevations along " & vbLf & "the stream centerline anyway? (This is time consuming!)", MsgBoxStyle.YesNo, "Warning")
            If f = MsgBoxResult.No Then GoTo 1
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            ' IsDocumentSaved prompts with the given text, and a False result stops the command
            ' before any editing state is touched.
            Dim bDocSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                "Please save the ArcMap document before continuing.", m_toolTip, False)

            If Not bDocSaved Then GoTo 1
            m_pEditor = ApConfigWork.Editor

            If Not GeoRasNetConfig.g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If
            ' The help topic is read from the StreamCenterlineElevations function parameter of the
            ' config node; an empty value falls back to the caption.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "StreamCenterlineElevations", _
                                                     ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.APHELP_TOPIC), "", "")

            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' Any open edit session is closed first, saved or discarded as the user chooses,
            ' because the driver starts its own session on the output workspace.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", vbYesNo, "Stream Elevation") = vbYes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Passing isilent 0 skips Init and makes Wp show the result message itself; the
            ' returned code is not used further here.
            Dim iRC As Integer = CalcRiverElevationsWp(0, m_pApp)
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()


        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally
        End Try
1:

    End Sub

#Region "Overriden Class Methods"
    ''' <summary>
    ''' Gets a value that determines whether this command is enabled
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            Dim IsEnabled As Boolean
            Dim pExtensionConfig As IExtensionConfig


            ' Any error, including a Nothing m_pApp, jumps to QuitFunction and disables the
            ' command.
            On Error GoTo QuitFunction
            m_enabled = False

            If (pExtensionConfig Is Nothing) Then

                ' Looks up the 3D Analyst extension by name. When it is found but switched off,
                ' setting its State turns it on as a side effect of this check, and the command
                ' reports enabled in both cases.
                pExtensionConfig = m_pApp.FindExtensionByName("3D Analyst")

            End If

            If (Not pExtensionConfig Is Nothing) Then
                If pExtensionConfig.State = esriExtensionState.esriESEnabled Then

                    IsEnabled = True
                Else


                    pExtensionConfig.State = esriExtensionState.esriESEnabled
                    IsEnabled = True

                End If
                Return IsEnabled

            End If
' Reached when the extension is not found or when an error is raised above.
QuitFunction:
            Return False

        End Get
    End Property
    ''' <summary>
    ''' Specifies the Help Context ID to be associated with this command
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property HelpContextID() As Integer
        Get
            ' Fixed context ID inside the help file named by the configuration.
            Return 15
        End Get
    End Property

    Public Overrides ReadOnly Property HelpFile() As String
        Get
            Return GeoRasNetConfig.g_sHelpFileName
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Rebinds the application, document, focus map and editor from a hook, so the silent path of
    ''' Wp and both work drivers can run without OnClick having done this first.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)

        On Error GoTo QuitSub  ' if Module addin is not alone or loaded with MGeomRiver command 

        m_pApp = hook

        m_pMXDoc = m_pApp.Document

        m_pMap = m_pMXDoc.FocusMap ' important to get the current data frame 


        m_pEditor = ApConfigWork.Editor

        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            Exit Sub
        End If
        ' Reads the help topic from the RivElevations3D parameter, unlike OnClick, which reads
        ' StreamCenterlineElevations; both fall back to the caption when the value is empty.
        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "RivElevations3D", _
                                                     ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.APHELP_TOPIC), "", "")

        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

        Exit Sub


' An error shows its number and description and leaves the fields in whatever state they had
' reached.
QuitSub:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Returns 0 on success and -1 for tiled terrain. Other values come from the input checks or the
    ''' work driver, and 20000 is treated as a cancel with no message. isilent 1 also runs Init with
    ''' pApp, and any value other than 0 suppresses the result message.
    ''' </summary>
    Public Function CalcRiverElevationsWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer 'process driver 
        Dim iRC As Integer
        ' Errors that are not trapped land in QuitWithErr, which returns iRC as set so far (0
        ' before the driver has run) and reports the error.
        On Error GoTo QuitWithErr

        Dim sRC As String

        If isilent = 1 Then
            Me.Init(pApp)
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Return 0
        End If
        MiscUtil.GetPreProTerrainOptions()

        Dim sLayerTags As String
        ' The layer tags are listed in the order Stream2d, terrain, Stream3d, and each nonempty
        ' comma-separated list below has three entries that line up with them by position.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sLayerTags = "Stream2d,TerrainTin,Stream3d"
            Else
                sLayerTags = "Stream2d,TerrainDEM,Stream3d"
            End If

        Else
            sLayerTags = "Stream2d,TerrainTiles,Stream3d"
        End If

        Dim sSetDefinitionQueries As String = "1,1,0"

        Dim sSetSelections As String = "0,0,8"


        'update new GeoRAS naming convention
        Dim sReportTagNames As String
        Dim sReportTypes As String
        Dim sReportDuplicates As String
        Dim sReportMultiples As String
        Dim sReportLayerNames As String
        Dim sReportShortNames As String
        Dim sReportLongNames As String

        ' Only the middle (terrain) entry of these report lists changes between the TIN, DEM and
        ' tiled cases; the two stream entries stay the same.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sReportTagNames = "0,4,0" 'if the name doesn't match this list a new layer will be created in the layer list
                sReportTypes = "3,7,3"
                sReportDuplicates = ""
                sReportMultiples = ""
                sReportLayerNames = "River,TerrainTin,Stream3d"
                sReportShortNames = "Stream Centerline, Terrain TIN, Stream Profile"
                sReportLongNames = "StreamCenterline, TerrainTin, StreamProfile"
            Else
                sReportTagNames = "0,1,0" 'if the name doesn't match this list a new layer will be created in the layer list
                sReportTypes = "3,7,3"
                sReportDuplicates = ""
                sReportMultiples = ""
                sReportLayerNames = "River,TerrainDEM,Stream3d"
                sReportShortNames = "Stream Centerline, Terrain DEM, Stream Profile"
                sReportLongNames = "StreamCenterline, TerrainDEM, StreamProfile"
            End If
        Else
            sReportTagNames = "0,0,0"
            sReportTypes = "3,4,3"
            sReportDuplicates = ""
            sReportMultiples = ""
            sReportLayerNames = "River,TerrainTiles,Stream3d"
            sReportShortNames = "Stream Centerline, Terrain Tiles, Stream Profile"
            sReportLongNames = "StreamCenterline, TerrainTiles, StreamProfile"
        End If
        Dim aLayers As ArrayList = MiscUtil.Layers2ArrayList(sLayerTags, sSetDefinitionQueries, sSetSelections, sReportTagNames, _
                                                sReportTypes, sReportDuplicates, sReportMultiples, _
                                                sReportLayerNames, sReportShortNames, sReportLongNames)


        'check new layer fields if necessary before proceeding

        Dim colLayerFieldNames As Collection
        ' The process name becomes the title of every message box in the run and is passed to the
        ' layer form together with the help data and the map name.
        Dim sProcessLongName As String = "River Profiles"
        Dim sMapName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sSilent As String = CStr(0)
        Dim aParams As ArrayList = MiscUtil.Params2ArrayList(sProcessLongName, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sSilent, sMapName, ApConfig.ConfigNodeName(""))
        ' Each string names one required field: the layer tag, the field tag, numeric settings and
        ' three names. The tiled case adds four fields on the tile index layer, and the drivers
        ' later look fields up by these tags (HydroID, Riv2DID, TileDirectory and others).
        colLayerFieldNames = New Collection

        With colLayerFieldNames

            .Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Stream3d, Riv2DID, 0, 1, 8, 1, 0, Riv2DID, Riv2DID, Riv2DID")
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")


                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If

        End With



        Dim pGrid2nd As dCollection = New dCollection

        ' The form is where the user confirms the layers; it receives the help file and topic so
        ' help opened from it uses the same entry as the command.
        Dim pElevationForm As New frmStreamElev

        pElevationForm.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        pElevationForm.m_sHelpTopic = m_sHelpTopic
        ' Returns a pair: item 0 holds the chosen ApLayers, or Nothing with the error in item 1. A
        ' Nothing pair goes to InputError instead.
        Dim aGrids As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aLayers, aParams, colLayerFieldNames, pElevationForm, pGrid2nd)


        If aGrids Is Nothing Then
            sRC = "Problem with input themes.  Operation cancelled!"
            GoTo InputError
        End If
        Dim pLyrCol As ApLayers = aGrids.GetValue(0)
        If pLyrCol Is Nothing Then
            sRC = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = aGrids.GetValue(1)
            If GeoRasNetConfig.g_oAppErr IsNot Nothing Then
                ' An error whose message is 20000 marks a user cancel and ends quietly; any other
                ' error is shown together with the generic input text.
                If Not GeoRasNetConfig.g_oAppErr.Message = 20000 Then
                    Dim sErrorMsg As String
                    sErrorMsg = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErrorMsg & " " & sRC, , sProcessLongName)

                End If
            End If
            GoTo CleanExit
        End If
        ' Only the single-surface driver is called here; tiled terrain gets -1 and the message
        ' stored in m_err.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            iRC = CalcRiverElevationsWk(ApConfigWork.pApProgMgr, pLyrCol, sProcessLongName) 'this is main program
        Else

            m_err = "River profile for multiple tiled terrain is not supported!"
            iRC = -1
        End If

        ' A return of 20000 means cancel and shows nothing; otherwise the success or m_err message
        ' appears only when isilent is 0.
        If Not iRC = 20000 Then
            If isilent = 0 Then
                If iRC = 0 Then
                    MsgBox("River features converted to 3D successfully!", vbOKOnly, sProcessLongName)
                Else
                    MsgBox(m_err, vbOKOnly, sProcessLongName)
                End If
            End If
        End If

' The normal path and the input-cancel path both pass here, so the ID events are turned back on
' whatever the driver did.
CleanExit:
        CalcRiverElevationsWp = iRC
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        Exit Function

' An input failure returns 20001; ApErrorHandler reports sRC, and execution then falls through
' into QuitWithErr, which stores iRC and does the same cleanup.
InputError:
        iRC = 20001
        GeoRasNetConfig.ApErrorHandler(20001, "Elevations", sRC)

QuitWithErr:

        CalcRiverElevationsWp = iRC

        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        ' When an application error is set, its text is suppressed for a cancel (20000); when none
        ' is set, the raw error number and description are shown.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then

            If Not GeoRasNetConfig.g_oAppErr.Message = 20000 Then 'the user selected not to proceed - searching for empty grids

                Dim sErrorMsg As String
                sErrorMsg = Err.Description

                MsgBox(sErrorMsg, , sProcessLongName)

            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, , sProcessLongName)
        End If
    End Function


    ''' <summary>
    ''' Converts every 2D centerline in one pass against a single surface (the TIN dataset or band 0
    ''' of the DEM raster). Returns 0 on success, 20000 on cancel, 20003 for bad layers, a missing Z
    ''' or a null HydroID, and otherwise the number of the raised error.
    ''' </summary>
    Public Function CalcRiverElevationsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer 'work driver
        Dim pCursor As IMouseCursor
        Dim iMinIndex As Integer
        Dim pIndexArray As ILongArray
        Dim pSearchCursor As IFeatureCursor
        Dim pStepPro As IStepProgressor
        On Error GoTo ErrorHandler
        ' Rebinds the application, map and editor from the framework's application, so the driver
        ' also works when it is called without OnClick.
        Init(ApConfigWork.pApProgMgr.pApp)
        ' The wait cursor is created only when debugging is off, and the later SetCursor call
        ' repeats the same test before using it.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
        End If

        Dim iErrNum As Integer
        Dim sErrMsg As String

        Dim pPolylineLayer As IFeatureLayer

        ' A missing or empty layer set fails with 20003 before anything is edited.
        If cApLayers Is Nothing Then
            iErrNum = 20003
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GoTo DoCleanScript
        Else
            If cApLayers.Count = 0 Then ' this condition works for loading layer into Canvas
                iErrNum = 20003
                sErrMsg = "Problem with input layers,Operation cancelled!"
                GoTo DoCleanScript
            End If
        End If

        Dim riverIntersectCnt As Integer = 0 'number of intersected rivers in Find River Intersection with 2d grids

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pCursor.SetCursor(2)

        Dim pSurface As ISurface
        Dim pNewFeature As IFeature
        Dim iCounter As Integer
        ' Finds the unique ID extension on the editor by its ProgID. When it is present, its
        ' events are disabled for the run and its server issues the IDs; when it is absent, a
        ' standalone generator is created.
        Dim uid As New UID
        uid.Value = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        m_pUniqueIDExt = CType(m_pEditor.FindExtension(uid), UniqueIDMgr)

        Dim pUIDServer As ApUIDGen
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDServer = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDServer = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Converting River features ..."
        Dim cLayer As ApLayer
        cLayer = cApLayers.GetApLayerByTagName("Stream2d")

        pPolylineLayer = cLayer.pLayer

        If Not pPolylineLayer.Valid Then
            iErrNum = 20003
            sErrMsg = "The 2D Stream feature layer is invalid."
            GoTo DoCleanScript
        End If

        Dim pStrmCntr2DFC As IFeatureClass = pPolylineLayer.FeatureClass

        Dim cLayer3D As ApLayer = cApLayers.GetApLayerByTagName("Stream3d")

        Dim pStrmCntr3DLyr As IFeatureLayer = cLayer3D.pLayer

        Dim pStrmCntr3DFC As IFeatureClass

        If Not pStrmCntr3DLyr.Valid Then
            iErrNum = 20003
            sErrMsg = "The 3D Stream feature layer is invalid."
            GoTo DoCleanScript
        Else
            ' Restyles the 3D layer before writing to it; any failure inside AssignSymbol is
            ' ignored.
            AssignSymbol(pStrmCntr3DLyr) 'set the symbol of the 3D profile layer
            pStrmCntr3DFC = pStrmCntr3DLyr.FeatureClass

            m_pInputGDS = pStrmCntr2DFC
            m_pOutFClass = pStrmCntr3DFC

            ' TIN mode uses the TIN dataset directly as the surface, while DEM mode wraps band 0
            ' of the layer's raster in a RasterSurface, so only the first band supplies heights.
            If GeoRasNetConfig.g_bIsTINPrePro Then
                Dim pTinApLayer As ApLayer = cApLayers.GetApLayerByTagName("TerrainTin")
                Dim pTinLayer As ITinLayer = pTinApLayer.pLayer
                m_pInputSurfGDS = pTinLayer.Dataset
                pSurface = m_pInputSurfGDS
            Else
                Dim pDEMApLayer As ApLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
                Dim pRasterLayer As IRasterLayer = pDEMApLayer.pLayer
                Dim pRStSurf As IRasterSurface
                Dim pRaster As IRaster = pRasterLayer.Raster
                pRaster = pRasterLayer.Raster
                pRStSurf = New RasterSurfaceClass
                Dim pRasterBandCol As IRasterBandCollection = pRaster
                pRStSurf.RasterBand = pRasterBandCol.Item(0)
                pSurface = pRStSurf
            End If

            Dim pInputDS As IDataset = pStrmCntr3DFC
            Dim pWorkspace As IWorkspace = pInputDS.Workspace

            Dim pInputFCls As IFeatureClass = pStrmCntr2DFC ' input feature class
            ' The output class gets the 2D class's fields before StartEditing, so these schema
            ' changes happen outside the edit session.
            dbUtil.CopyFeatureClassFields(pInputFCls, m_pOutFClass, iMinIndex, pIndexArray)
            ' Every feature below is created inside this session: success saves it and any failure
            ' path discards it, so a failed run leaves no partial output.
            m_pEditor.StartEditing(pWorkspace)

            Dim pStr3DFld As ApField = cLayer3D.Fields.GetApFieldByTagName("Riv2DID")

            ' RivIndxOut is the output column that receives the source HydroID. StrmInd2D is the
            ' output column with the same name as the 2D HydroID field, and it receives a newly
            ' issued ID instead of the copied one.
            Dim RivIndxOut As Integer = pStrmCntr3DFC.FindField(pStr3DFld.Name)

            Dim StrmIDfld2D As String = cLayer.Fields.GetApFieldByTagName("HydroID").Name
            Dim StrmInd2D As Integer = pStrmCntr3DFC.FindField(StrmIDfld2D)

            ' A non-recycling cursor over all 2D features; it is released after the loop, or in
            ' ErrorHandler if the run fails.
            pSearchCursor = pInputFCls.Search(Nothing, False)
            Dim pFeat As IFeature = pSearchCursor.NextFeature

            Dim pNewGeom As IGeometry
            Dim nShapeType As esriGeometryType = m_pOutFClass.ShapeType
            If nShapeType = esriGeometryType.esriGeometryPolygon Then nShapeType = esriGeometryType.esriGeometryMultiPatch
            Dim bIs3DPoly As Boolean = (nShapeType = esriGeometryType.esriGeometryMultiPatch) And TypeOf pSurface Is ITin

            ' The cancel tracker is polled once per feature, and the progress message tells the
            ' user that Esc cancels.
            Dim pTrackCan As ITrackCancel = New CancelTracker

            Dim pStatusBar As IStatusBar = m_pApp.StatusBar
            pStepPro = pStatusBar.ProgressBar
            pStepPro.Show()

            Dim pTable As ITable = pStrmCntr2DFC
            ' The progress range equals the 2D row count with a step of 1; for an empty class the
            ' bar is shown unconfigured and the loop does not run.
            Dim nCount As Integer = pTable.RowCount(Nothing)
            If nCount > 0 Then
                pStepPro.MaxRange = nCount
                pStepPro.MinRange = 0
                pStepPro.Message = "Converting River features from 2D to 3D..."
                pStepPro.StepValue = 1
                pStepPro.Position = 0
            End If

            Dim strShape As String = m_pOutFClass.ShapeFieldName
            Dim pFields As IFields
            pFields = m_pOutFClass.Fields
            Dim nShapeIdx As Integer
            nShapeIdx = pFields.FindField(strShape)
            Dim pField As IField
            pField = pFields.Field(nShapeIdx)
            Dim pGeoDef As IGeometryDef
            pGeoDef = pField.GeometryDef

            ' The output shape field must have Z; otherwise the run stops with 20003 before any
            ' feature is created.
            If Not pGeoDef.HasZ Then
                iErrNum = 20003
                sErrMsg = "HasZ is false for 3D stream feature class!" & vbNewLine & _
                               "Operation terminated."
                GoTo DoCleanScript
            End If

            ' Requests one new HYDROID value per 2D feature; uidValues starts with two elements
            ' and is handed to GetUniqueIDs to hold the IDs.
            Dim uidCount As Integer = pStrmCntr2DFC.FeatureCount(Nothing)
            Dim uidValues(1) As Double
            pUIDServer.GetUniqueIDs(pStrmCntr2DFC.AliasName, pStrmCntr2DFC, uidCount, uidValues, "HYDROID", "", "")

            Dim pStreamCntr2DFields As IFields = pStrmCntr2DFC.Fields
            Dim pStreamCntr3DFields As IFields = pStrmCntr3DFC.Fields

            Dim key As String
            iCounter = 0

            ' Each 2D feature yields at most one 3D feature. When InterpolateShape returns
            ' Nothing, the feature is skipped without an error, but iCounter has already advanced,
            ' so the ID index moves on as well.
            Do Until pFeat Is Nothing
                If Not pTrackCan.Continue Then
                    iErrNum = 20000
                    sErrMsg = "Operation cancelled by the user!"
                    GoTo DoCleanScript
                End If
                iCounter += 1
                pStepPro.Step()
                pStepPro.Message = "Processing River " & CStr(iCounter) & " ... Hit Esc to Cancel"
                pNewGeom = MiscUtil.InterpolateShape(pSurface, pFeat.Shape)
                If (Not (pNewGeom Is Nothing)) Then
                    ' The draped curve and its 2D source both go through CheckDirectionOnGeometry,
                    ' and its result replaces the draped curve.
                    pNewGeom = MiscUtil.CheckDirectionOnGeometry(CType(pFeat.Shape, ICurve), CType(pNewGeom, ICurve), m_pMXDoc)

                End If
                If Not pNewGeom Is Nothing Then
                    Dim pNewZAwareGeom As IZAware = CType(pNewGeom, IZAware)
                    ' The geometry is marked Z-aware before assignment so the Z-enabled output
                    ' class keeps its Z values.
                    pNewZAwareGeom.ZAware = True

                    pNewFeature = m_pOutFClass.CreateFeature
                    pNewFeature.Shape = pNewGeom
                    ' Copies attributes by field name, skipping the shape, the object ID and the
                    ' length and area fields in both naming styles. FindField gives -1 for any
                    ' name the output class lacks.
                    For i As Integer = 0 To pStreamCntr2DFields.FieldCount - 1
                        key = pStreamCntr2DFields.Field(i).Name
                        If Not pStreamCntr2DFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry And _
                           Not pStreamCntr2DFields.Field(i).Type = esriFieldType.esriFieldTypeOID And _
                           Not key = "Shape_Length" And _
                           Not key = "Shape_Area" And _
                           Not key = "SHAPE.LEN" And _
                           Not key = "SHAPE.AREA" Then
                            pNewFeature.Value(pStreamCntr3DFields.FindField(key)) = pFeat.Value(i)


                            ' The HydroID column is handled specially: the source value is copied
                            ' into Riv2DID, and the output's own HydroID is then replaced by a
                            ' newly issued ID.
                            If (UCase(key) = UCase(StrmIDfld2D)) Then 'populate fields where needed
                                ' A null source HydroID aborts the run with 20003, which discards
                                ' every feature created so far.
                                If (MiscUtil.IsDataNull(pFeat, i)) Then
                                    sErrMsg = "HydroID for river 2D feature OID " & pFeat.OID & " is null. Operation cancelled."
                                    iErrNum = 20003
                                    GoTo DoCleanScript
                                End If

                                pNewFeature.Value(RivIndxOut) = pFeat.Value(i)
                                pNewFeature.Value(StrmInd2D) = 0
                                ' Takes the ID at position iCounter - 1 when the array is long
                                ' enough and otherwise keeps 0. For example, with 5 IDs the 3rd
                                ' feature gets uidValues(2), while a 6th feature would keep 0.
                                If Not uidValues.Length < iCounter Then
                                    pNewFeature.Value(StrmInd2D) = CInt(uidValues(iCounter - 1))
                                End If
                            End If
                        End If
                    Next

                    ' Store writes the row within the open edit session.
                    pNewFeature.Store()

                End If
                pFeat = pSearchCursor.NextFeature
            Loop

            If Not pSearchCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pSearchCursor)
                pSearchCursor = Nothing
            End If


            ' Saves the edit session before the uniqueness check reads the output class.
            m_pEditor.StopEditing(True)

            Dim bUniqueHydroID As Boolean = MiscUtil.VerifyUniqueHydroID(pStrmCntr3DFC, RivIndxOut, StrmInd2D) 'check for unique HydroIDs

            ' With On Error GoTo in force, reaching this line means no error was raised, so the
            ' function returns 0.
            CalcRiverElevationsWk = Err.Number


            pStepPro.Hide()
            If Not (m_pUniqueIDExt Is Nothing) Then m_pUniqueIDExt.DisableEvent(False)

            Exit Function

        End If
' Validation failures arrive here with iErrNum and sErrMsg set, are reported through
' ApErrorHandler, and then fall through into the ErrorHandler cleanup.
DoCleanScript:
        GeoRasNetConfig.ApErrorHandler(20001, "CalcRiverElevationsWk", sErrMsg)

' Shared cleanup: releases the cursor, turns ID events back on, hides the progress bar and
' discards any open edit session. The return value is iErrNum when it is set, otherwise the raised
' error number.
ErrorHandler:
        If Not pSearchCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pSearchCursor)
            pSearchCursor = Nothing
        End If
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False) 'Re-enable ID events in case of exception / userbreak  
        End If
        CalcRiverElevationsWk = IIf(iErrNum <> 0, iErrNum, Err.Number)
        If Not pStepPro Is Nothing Then pStepPro.Hide()

        If Not m_pEditor.EditState = esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If

        ' m_err is overwritten with the raw error text only when no application error object is
        ' set.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            Exit Function
        End If
        m_err = CStr(Err.Number) & ", " & Err.Description

    End Function

    ''' <summary>
    ''' Tile-by-tile variant: for each row of the terrain tile index, it opens that tile's GRID or
    ''' TIN and converts only the centerlines the tile polygon contains. It returns -99 when fewer
    ''' features were visited than the 2D class holds; otherwise its codes match the single-surface
    ''' driver.
    ''' </summary>
    Public Function CalcRiverElevationsWk4TerrainTiles(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer 'work driver
        Dim pCursor As IMouseCursor
        Dim pSurface As ISurface
        Dim iMinIndex As Integer
        Dim pIndexArray As ILongArray
        Dim pSearchCursor As IFeatureCursor
        Dim pStepPro As IStepProgressor
        Dim nTerrainTypeID As Integer
        Dim nTerrainTileDirID As Integer
        Dim nTerrainTileNameID As Integer
        Dim pTerrainTileFC As IFeatureClass
        Dim pTerrainTileCursor As IFeatureCursor
        On Error GoTo ErrorHandler
        Init(ApConfigWork.pApProgMgr.pApp)
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
        End If

        Dim iErrNum As Integer
        Dim sErrMsg As String

        If cApLayers Is Nothing Then
            iErrNum = 20003
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GoTo DoCleanScript
        Else
            If cApLayers.Count = 0 Then ' this condition works for loading layer into Canvas
                iErrNum = 20003
                sErrMsg = "Problem with input layers,Operation cancelled!"
                GoTo DoCleanScript
            End If
        End If

        Dim riverIntersectCnt As Integer = 0 'number of intersected rivers in Find River Intersection with 2d grids

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pCursor.SetCursor(2)

        Dim pNewFeature As IFeature
        Dim iCounter As Integer
        Dim uid As New UID
        uid.Value = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        m_pUniqueIDExt = CType(m_pEditor.FindExtension(uid), UniqueIDMgr)

        ' The same ID setup as the single-surface driver, except that the generator is stored in
        ' the pUIDGen field.
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Converting River features ..."
        Dim cLayer As ApLayer
        cLayer = cApLayers.GetApLayerByTagName("Stream2d")
        Dim pPolylineLayer As IFeatureLayer = cLayer.pLayer

        If Not pPolylineLayer.Valid Then
            iErrNum = 20003
            sErrMsg = "The 2D Stream feature layer is invalid."
            GoTo DoCleanScript
        End If

        Dim pStrmCntr2DFC As IFeatureClass = pPolylineLayer.FeatureClass

        Dim cLayer3D As ApLayer = cApLayers.GetApLayerByTagName("Stream3d")

        Dim pStrmCntr3DLyr As IFeatureLayer = cLayer3D.pLayer
        Dim pStrmCntr3DFC As IFeatureClass

        If Not pStrmCntr3DLyr.Valid Then
            iErrNum = 20003
            sErrMsg = "The 3D Stream feature layer is invalid."
            GoTo DoCleanScript
        Else
            AssignSymbol(pStrmCntr3DLyr) 'set the symbol of the 3D profile layer
            pStrmCntr3DFC = pStrmCntr3DLyr.FeatureClass

            m_pInputGDS = pStrmCntr2DFC
            m_pOutFClass = pStrmCntr3DFC

            Dim pInputDS As IDataset = pStrmCntr3DFC
            Dim pWorkspace As IWorkspace = pInputDS.Workspace

            Dim pInputFCls As IFeatureClass = pStrmCntr2DFC ' input feature class
            dbUtil.CopyFeatureClassFields(pInputFCls, m_pOutFClass, iMinIndex, pIndexArray)
            m_pEditor.StartEditing(pWorkspace)

            Dim pStr3DFld As ApField = cLayer3D.Fields.GetApFieldByTagName("Riv2DID")

            Dim RivIndxOut As Integer = pStrmCntr3DFC.FindField(pStr3DFld.Name)

            Dim StrmIDfld2D As String = cLayer.Fields.GetApFieldByTagName("HydroID").Name
            Dim StrmInd2D As Integer = pStrmCntr3DFC.FindField(StrmIDfld2D)

            pSearchCursor = pInputFCls.Search(Nothing, False)
            Dim pFeat As IFeature = pSearchCursor.NextFeature

            Dim pNewGeom As IGeometry
            Dim nShapeType As esriGeometryType = m_pOutFClass.ShapeType
            If nShapeType = esriGeometryType.esriGeometryPolygon Then nShapeType = esriGeometryType.esriGeometryMultiPatch
            Dim bIs3DPoly As Boolean = (nShapeType = esriGeometryType.esriGeometryMultiPatch) And TypeOf pSurface Is ITin

            Dim pTrackCan As ITrackCancel = New CancelTracker

            Dim pStatusBar As IStatusBar = m_pApp.StatusBar
            pStepPro = pStatusBar.ProgressBar
            pStepPro.Show()

            Dim pTable As ITable = pStrmCntr2DFC
            Dim nCount As Integer = pTable.RowCount(Nothing)
            If nCount > 0 Then
                pStepPro.MaxRange = nCount
                pStepPro.MinRange = 0
                pStepPro.Message = "Converting River features from 2D to 3D..."
                pStepPro.StepValue = 1
                pStepPro.Position = 0
            End If

            Dim strShape As String = m_pOutFClass.ShapeFieldName
            Dim pFields As IFields
            pFields = m_pOutFClass.Fields
            Dim nShapeIdx As Integer
            nShapeIdx = pFields.FindField(strShape)
            Dim pField As IField
            pField = pFields.Field(nShapeIdx)
            Dim pGeoDef As IGeometryDef
            pGeoDef = pField.GeometryDef

            If Not pGeoDef.HasZ Then
                iErrNum = 20003
                sErrMsg = "HasZ is false for 3D stream feature class!" & vbNewLine & _
                               "Operation terminated."
                GoTo DoCleanScript
            End If

            Dim uidCount As Integer = pStrmCntr2DFC.FeatureCount(Nothing)
            Dim uidValues(1) As Double
            pUIDGen.GetUniqueIDs(pStrmCntr2DFC.AliasName, pStrmCntr2DFC, uidCount, uidValues, "HYDROID", "", "")

            Dim pStreamCntr2DFields As IFields = pStrmCntr2DFC.Fields
            Dim pStreamCntr3DFields As IFields = pStrmCntr3DFC.Fields

            Dim key As String
            Dim pStreamCntr2DLyr As ApLayer 'terrain tiles layer
            Dim pStreamCntr2DLayer As IFeatureLayer
            Dim pStreamCntr2DFeat As IFeature
            Dim pTerrainTileDirFld As ApField
            Dim pTerrainTileNameFld As ApField
            Dim pTerrainTypeFld As ApField
            Dim nTileCount As Integer
            ' The tile layer must be valid and non-empty; the positions of the directory, name and
            ' type fields are found through their tags.
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                pStreamCntr2DLyr = cApLayers.GetApLayerByTagName("TerrainTiles")
                pStreamCntr2DLayer = pStreamCntr2DLyr.pLayer
                If Not pStreamCntr2DLayer.Valid Then
                    sErrMsg = "Terrain Tile feature layer invalid."
                    iErrNum = 20003
                    GoTo DoCleanScript
                End If

                pTerrainTileFC = pStreamCntr2DLayer.FeatureClass
                If pTerrainTileFC.FeatureCount(Nothing) = 0 Then
                    iErrNum = 20003
                    sErrMsg = "No features found in terrain tile layer."
                    GoTo DoCleanScript
                End If
                pTerrainTileCursor = pTerrainTileFC.Search(Nothing, False)
                pTerrainTileDirFld = pStreamCntr2DLyr.Fields.GetApFieldByTagName("TileDirectory")
                nTerrainTileDirID = pTerrainTileFC.FindField(pTerrainTileDirFld.Name)
                pTerrainTileNameFld = pStreamCntr2DLyr.Fields.GetApFieldByTagName("TileName")
                nTerrainTileNameID = pTerrainTileFC.FindField(pTerrainTileNameFld.Name)
                pTerrainTypeFld = pStreamCntr2DLyr.Fields.GetApFieldByTagName("TerrainType")
                nTerrainTypeID = pTerrainTileFC.FindField(pTerrainTypeFld.Name)
                nTileCount = pTerrainTileFC.FeatureCount(Nothing)
            Else
                nTileCount = 1
            End If
            Dim j As Integer = 0
            Dim pSpatFilt As ISpatialFilter = Nothing
            ' cDone is keyed by OID text and persists across tiles, so a centerline is written
            ' only once even when several tiles return it.
            Dim cDone As New Collection


            iCounter = 0
            ' Tile rows are read in cursor order, one per pass; the surface is replaced on each
            ' pass and holds only the current tile.
            For j = 0 To nTileCount - 1
                pStreamCntr2DFeat = pTerrainTileCursor.NextFeature
                Dim sTerrainDir As String = pStreamCntr2DFeat.Value(nTerrainTileDirID)
                Dim sTerrainName As String = pStreamCntr2DFeat.Value(nTerrainTileNameID)
                Dim nTerrainType As Integer = pStreamCntr2DFeat.Value(nTerrainTypeID)
                ' A TerrainType of 0 opens a GRID raster and uses its first band; any other value
                ' opens a TIN from the same directory and name.
                If nTerrainType = 0 Then
                    Dim pRaster As IRaster = MiscUtil.GetRaster(sTerrainDir, sTerrainName)
                    If pRaster Is Nothing Then
                        ' A GRID that cannot be opened ends the run with 20000, the same code used
                        ' for a cancel, and the message names the directory and the tile.
                        iErrNum = 20000
                        sErrMsg = "Failed to open GRID at following location:" & vbLf & "Directory: " & sTerrainDir & vbLf & "Name: " & sTerrainName
                        GoTo DoCleanScript
                    End If
                    Dim pRStSurf As IRasterSurface = New RasterSurfaceClass
                    Dim pRasterBandCol As IRasterBandCollection = pRaster
                    pRStSurf.RasterBand = pRasterBandCol.Item(0)
                    pSurface = pRStSurf
                Else
                    Dim pTin As ITin = dbUtil.OpenTin(sTerrainDir, sTerrainName)
                    Dim pGeoDS As IGeoDataset = pTin
                    pSurface = pGeoDS
                End If

                pSpatFilt = New SpatialFilter
                With pSpatFilt
                    .Geometry = pStreamCntr2DFeat.Shape
                    .GeometryField = UCase(pStrmCntr2DFC.ShapeFieldName)
                    ' Contains keeps only centerlines lying entirely within the tile. A line
                    ' crossing a tile boundary matches no tile, gets no 3D feature and is counted
                    ' as not converted after the loop; one inside two overlapping tiles is
                    ' converted for the first only (cDone holds the OIDs done).
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                End With
                ' A cursor per tile, released at the end of each pass so only one is open at a
                ' time.
                pSearchCursor = pStrmCntr2DFC.Search(pSpatFilt, False)
                pFeat = pSearchCursor.NextFeature

                Do Until pFeat Is Nothing
                    If Not pTrackCan.Continue Then
                        iErrNum = 20000
                        sErrMsg = "Operation cancelled by the user!"
                        GoTo DoCleanScript
                    End If
                    ' OIDs that were already converted are skipped before counting, so iCounter
                    ' and the progress bar count each centerline once.
                    If cDone.Contains(CStr(pFeat.OID)) Then pFeat = pSearchCursor.NextFeature : Continue Do
                    cDone.Add(pFeat.OID, CStr(pFeat.OID))
                    iCounter += 1
                    pStepPro.Step()
                    pStepPro.Message = "Processing River " & CStr(iCounter) & " ... Hit Esc to Cancel"
                    pNewGeom = MiscUtil.InterpolateShape(pSurface, pFeat.Shape)
                    If (Not (pNewGeom Is Nothing)) Then
                        pNewGeom = MiscUtil.CheckDirectionOnGeometry(CType(pFeat.Shape, ICurve), CType(pNewGeom, ICurve), m_pMXDoc)

                    End If
                    If Not pNewGeom Is Nothing Then
                        Dim pNewZAwareGeom As IZAware = CType(pNewGeom, IZAware)
                        pNewZAwareGeom.ZAware = True

                        pNewFeature = m_pOutFClass.CreateFeature
                        pNewFeature.Shape = pNewGeom
                        For i As Integer = 0 To pStreamCntr2DFields.FieldCount - 1
                            key = pStreamCntr2DFields.Field(i).Name
                            If Not pStreamCntr2DFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry And _
                               Not pStreamCntr2DFields.Field(i).Type = esriFieldType.esriFieldTypeOID And _
                               Not key = "Shape_Length" And _
                               Not key = "Shape_Area" And _
                               Not key = "SHAPE.LEN" And _
                               Not key = "SHAPE.AREA" Then
                                pNewFeature.Value(pStreamCntr3DFields.FindField(key)) = pFeat.Value(i)

                                If (UCase(key) = UCase(StrmIDfld2D)) Then 'populate fields where needed
                                    If (MiscUtil.IsDataNull(pFeat, i)) Then
                                        sErrMsg = "HydroID for river 2D feature OID " & pFeat.OID & " is null. Operation cancelled."
                                        iErrNum = 20003
                                        GoTo DoCleanScript
                                    End If

                                    pNewFeature.Value(RivIndxOut) = pFeat.Value(i)
                                    pNewFeature.Value(StrmInd2D) = 0
                                    ' IDs are indexed by iCounter, which runs across all tiles;
                                    ' for example, the first centerline of the second tile, after
                                    ' 4 from the first tile, gets uidValues(4).
                                    If Not uidValues.Length < iCounter Then
                                        pNewFeature.Value(StrmInd2D) = CInt(uidValues(iCounter - 1))
                                    End If
                                End If
                            End If
                        Next

                        pNewFeature.Store()

                    End If
                    pFeat = pSearchCursor.NextFeature
                Loop
                If Not pSearchCursor Is Nothing Then
                    MiscUtil.ReleaseComObject(pSearchCursor)
                    pSearchCursor = Nothing
                End If
            Next j
            ' The tile cursor is released once all passes are done.
            If Not pTerrainTileCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pTerrainTileCursor)
                pTerrainTileCursor = Nothing
            End If


            m_pEditor.StopEditing(True)

            CalcRiverElevationsWk4TerrainTiles = Err.Number
            ' Visited features are compared with the 2D feature count. For example, 10 centerlines
            ' with 8 visited return -99 and report 2 not converted, even though the edits above
            ' were already saved.
            If iCounter < uidCount Then
                CalcRiverElevationsWk4TerrainTiles = -99
                m_err = "Failed to convert " & CStr(uidCount - iCounter) & " river features" & vbNewLine & _
                    "You may have river reaches intersecting multiple tiles." & vbNewLine & _
                    "TelnoVik requires that each river reach be completely contained in single tile."
            End If


            pStepPro.Hide()
            If Not (m_pUniqueIDExt Is Nothing) Then m_pUniqueIDExt.DisableEvent(False)

            Exit Function

        End If
DoCleanScript:
        ' Validation failures are reported here and then fall through into the cleanup below.
        GeoRasNetConfig.ApErrorHandler(20001, "CalcRiverElevationsWk", sErrMsg)

ErrorHandler:
        If Not pSearchCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pSearchCursor)
            pSearchCursor = Nothing
        End If
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False) 'Re-enable ID events in case of exception / userbreak  
        End If
        ' The tile cursor is also released here, because a failure can happen partway through the
        ' tile loop.
        If Not pTerrainTileCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pTerrainTileCursor)
            pTerrainTileCursor = Nothing
        End If
        CalcRiverElevationsWk4TerrainTiles = IIf(iErrNum <> 0, iErrNum, Err.Number)
        If Not pStepPro Is Nothing Then pStepPro.Hide()

        If Not m_pEditor.EditState = esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            Exit Function
        End If
        m_err = CStr(Err.Number) & ", " & Err.Description

    End Function

    'PolygonToMultiPatch uses a source polygon and an input TIN to create a multipatch
    'with the same shape as teh polygon but elevations from the TIN.
    Private Function PolygonToMultiPatch(ByVal pInPoly As IPolygon, ByVal pTinAdv As ITinAdvanced2) As IMultiPatch
        'get the input polygon to z aware separately
        Dim pTinFdEd As ITinFeatureEdit
        ' Starts in-memory editing of the TIN so the polygon rings can be added as tagged hard
        ' edges; StopEditing(False) at the end discards them and leaves the TIN unchanged.
        pTinFdEd = pTinAdv
        pTinFdEd.StartInMemoryEditing()
        Dim pSurface As ISurface
        pSurface = pTinAdv

        Dim pZpoly As IPolygon
        ' The polygon is draped first, and a Nothing drape makes the whole function return
        ' Nothing.
        pZpoly = MiscUtil.InterpolateShape(pSurface, pInPoly)
        If pZpoly Is Nothing Then Return Nothing

        'zpoly is the input polygon with vertex z values from TIN 
        Dim pPolygonGColl As IGeometryCollection = pZpoly
        ' nRings is the index of the last ring, so the loop covers every ring; 2 rings give nRings
        ' 1 and passes 0 and 1.
        Dim nRings As Integer = pPolygonGColl.GeometryCount - 1

        ' pMapGColl is a Z-aware scratch polygon that holds one ring at a time; pMapGeo is the
        ' same object and is emptied after each ring.
        Dim pMapGColl As IGeometryCollection = New Polygon
        Dim pAwareGeo2 As IZAware = pMapGColl
        pAwareGeo2.ZAware = True 'set z on grid collection also
        Dim pMapGeo As IGeometry = pMapGColl

        '////////////////////////////  start new set up ////////////////
        Dim nGenTagID As Integer = pTinAdv.GenerateUniqueTagValue(esriTinElementType.esriTinTriangle)
        Dim pTinTri As ITinFeatureSeed = New TinTriangle
        pTinTri.UseTagValue = True
        Dim pGeomColl As IGeometryCollection = New MultiPatch

        Dim pTinVaFi As ITinValueFilter = New TinValueFilter
        pTinVaFi.ActiveBound = esriTinBoundType.esriTinUniqueValue
        pTinVaFi.UniqueValue = nGenTagID

        'iterate the polygon and get rings to build multiple rings in the output multipatch
        Dim iGeo As Integer
        For iGeo = 0 To nRings
            pMapGColl.AddGeometry(pPolygonGColl.Geometry(iGeo)) ' insert and add

            ' Adds the current ring to the TIN as a hard-edge polygon with the tag, then extracts
            ' the tagged region as a TIN polygon.
            pTinFdEd.AddPolygonZ(pMapGColl, esriTinEdgeType.esriTinHardEdge, nGenTagID, 0, 0, pTinTri)

            Dim pTinPoly As ITinPolygon
            pTinPoly = pTinAdv.ExtractPolygon(pTinTri, pTinVaFi, False)

            Dim pTinTris As IEnumTinTriangle
            pTinTris = pTinPoly.AsTriangles
            Dim pTriList As ILongArray

            ' Strip indices arrive in batches until NextTriangleStripIndices returns Nothing, and
            ' each batch becomes one TriangleStrip appended to the multipatch.
            pTriList = pTinTris.NextTriangleStripIndices(512)
            Do While Not pTriList Is Nothing
                'make a tristrip
                Dim nVerts As Integer
                nVerts = pTriList.Count - 1

                Dim pPointC As IPointCollection = New TriangleStrip
                Dim pIter As Integer
                For pIter = 0 To nVerts
                    Dim pPoint As IPoint = New Point
                    ' Each index names a TIN node, whose point, with the node's Z, is appended to
                    ' the strip.
                    pTinAdv.QueryElementAsGeometry(esriTinElementType.esriTinNode, pTriList.Element(pIter), pPoint)
                    pPointC.AddPoint(pPoint)
                Next
                pGeomColl.AddGeometry(pPointC)
                pTriList = pTinTris.NextTriangleStripIndices(512)
            Loop
            pMapGeo.SetEmpty() 'empty at end of ring
        Next
        Dim pEedit As ITinEdit = pTinFdEd

        pEedit.StopEditing(False)

        Dim pGeo5 As IGeometry = pGeomColl
        ' An empty result returns Nothing rather than an empty multipatch.
        If pGeo5.IsEmpty Then
            pGeomColl = Nothing
        End If
        Return pGeomColl

    End Function

    ''' <summary>
    ''' Gives the layer a width-1 line of RGB 0,128,255 through its simple renderer, then refreshes
    ''' the table of contents and the view. Any error, such as a renderer that is not an
    ''' ISimpleRenderer, exits silently.
    ''' </summary>
    Private Sub AssignSymbol(ByVal pLineFeatureLayer As IFeatureLayer) 'modify symbol, color designed for visibility 
        On Error GoTo ErrorHandler
        Dim pLineGeoFeatLayer As IGeoFeatureLayer
        Dim pColor As IColor
        Dim pLineSymbol As ILineSymbol
        Dim pSimpleRenderer As ISimpleRenderer

        pLineGeoFeatLayer = pLineFeatureLayer

        pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 128, 255)
        pLineSymbol = New SimpleLineSymbol
        pLineSymbol.Color = pColor
        pLineSymbol.Width = 1
        pSimpleRenderer = pLineGeoFeatLayer.Renderer

        pSimpleRenderer.Symbol = pLineSymbol

        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
        Exit Sub
ErrorHandler:

    End Sub
End Class
