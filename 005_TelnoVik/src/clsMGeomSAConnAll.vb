Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt
''' <summary>
''' ClassId, InterfaceId and EventsId identify this class to COM. Changing them makes the registered
''' command a different one.
''' </summary>
<ComClass(clsMGeomSAConnAll.ClassId, clsMGeomSAConnAll.InterfaceId, clsMGeomSAConnAll.EventsId)> _
Public Class clsMGeomSAConnAll
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "DED81E50-7A86-481B-8098-2317651823A8"
    Public Const InterfaceId As String = "3694595B-B6C6-42EB-B183-D7297FECA56B"
    Public Const EventsId As String = "943AB9E5-6C79-49EE-A6C3-F3BFBDD50977"
#End Region

#Region "Component Category Registration"
    ''' <summary>
    ''' Registering in the MxCommands category is what lists this command in ArcMap's Customize
    ''' dialog.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Shadows Sub Reg(ByVal regKey As String)

        'Register
        MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Shadows Sub Unreg(ByVal regKey As String)

        'Unregister
        MxCommands.Unregister(regKey)

    End Sub

#End Region

#Region "set global variables"

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String


    'Error Handling variables
    Private m_Err As String
    Private m_lErr As Integer

    'ApConfig
    Private m_ApConfig As ApConfig

    'other frequently used variables
    Private m_pLayer As ILayer
    Private m_pInputGDS As IGeoDataset 'gds = geodataset
    Private m_pInputSurfGDS As IGeoDataset 'gds = geodataset
    Private m_pOutFClass As IFeatureClass 'fc = featureclass
    Private m_pUniqueIDExt As ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean


#End Region

#Region "Class-level Components"
#End Region

#Region "Constructor"
    Public Sub New()

        MyBase.New()

        Try

            m_caption = "All"
            ' The category groups this command with the other GeoRasNet commands in the Customize
            ' dialog.
            m_category = "GeoRasNet"
            m_message = "All"
            m_toolTip = "All"
            m_name = "All"

            m_helpFile = GeoRasNetConfig.g_sHelpFileName

        Catch ex As Exception

            MsgBox("ApCommand construction failure: " & ex.Message, vbExclamation, "Warning")
        Finally
        End Try

    End Sub

#End Region

#Region "Catch and Report Error Handling"

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            '  initialize the configuration environment and create the ApProgMgr class object
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                ' Configuration is loaded only for an IMxApplication hook; for any other hook
                ' m_pApp stays Nothing.
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If
        Catch ex As Exception

            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Dim bIsDocSaved As Boolean, lRet As Integer
        Try
            '  initialize the configuration environment and create the ApProgMgr class object
            ' Call the new config environment 
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            ' m_pApp is set only in OnCreate and only when the hook is an IMxApplication.
            ' Otherwise this line throws and the Catch below reports it.
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' The command stops here if the document has not been saved.
            bIsDocSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bIsDocSaved = False Then Exit Sub

            m_pEditor = ApConfigWork.Editor

            ' initConfig was already called above, and this call repeats it only if the XML is
            ' still not loaded.
            If GeoRasNetConfig.g_bXmlLoaded = False Then

                ' Call the new config environment
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If

            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            Else
                m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "SACAll", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ceHelpTopic), "", "") ' help topic id is stored as HelpTopic param in ArcMap mxt file 
                ' If the config has no help topic, the caption "All" is used instead.
                m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            End If

            '^ stop edit operations first of it is still active
            If m_pEditor.EditState = esriEditState.esriStateEditing Then

                Select Case MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Convert 2D XS Layer to 3D")

                    Case MsgBoxResult.Yes
                        m_pEditor.StopEditing(True) ' Save changes

                    Case Else
                        m_pEditor.StopEditing(False) ' DoNot save changes.

                End Select

            End If

            ' Start Analysis here

            SACAllWp(0, m_pApp)

        Catch ex As Exception

            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Occurs when the state of the command changes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            On Error GoTo ErrorHandler
            Dim eExt As IExtensionConfig
            m_enabled = False ' Default state, enable below
            ' eExt is always Nothing at this point, so the extension is looked up on every call.
            If eExt Is Nothing Then
                eExt = m_pApp.FindExtensionByName("3D Analyst")
            End If

            ' If 3D Analyst is found but not enabled, the getter turns it on and reports the
            ' command as enabled. The check itself changes the extension state.
            If Not eExt Is Nothing Then
                If eExt.State = esriExtensionState.esriESEnabled Then
                    Return True
                Else
                    eExt.State = esriExtensionState.esriESEnabled
                    Return True
                End If
            End If

            ' Reaching this line means the extension was not found, and the property returns
            ' False. Any error also returns False.
            Exit Property
ErrorHandler:
            Return False
        End Get

    End Property

#End Region

#Region "Methods"

#End Region

#Region "_clsMGeomSAConnAll Members"

    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrHandler
        Dim isilent As Integer

        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        'set editor
        m_pEditor = ApConfigWork.Editor
        '^ Start new config environment 
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            '^ Start new config environment 
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

        End If
        If ApConfigWork.pApProgMgr Is Nothing Then
            Exit Sub
        Else
            ' An empty topic falls back to the caption on the next line.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "SACAll", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ceHelpTopic), "", "") ' help topic id is stored as HelpTopic param in ArcMap mxt file 
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
        End If
        Exit Sub

ErrHandler:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)

    End Sub

    Public Sub SACAllWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication)
        Dim oInApLayersColl As dCollection
        On Error GoTo Err1
        Dim lret As Integer
        Dim sErrorTool As String
        Dim sMsgTitle As String
        Dim sMsg As String
        Dim oApLayers As ApLayers
        Dim oApLayersColl As dCollection

        'initialize GeoRAS environment and ArcMap variables
        '^ initialize globals and members for this dialog
        Init(pApp)

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        'to set the global variables 
        'g_bIsTiledPrePro and g_bIsTINPrePro
        'that determine what kind of dataset is used as terrain
        Call MiscUtil.GetPreProTerrainOptions()

        Dim sLayerNames As String, sLayerSearchTypes As String
        Dim sLayerUsageTypes As String, sMinRequiredToLoads As String
        Dim sLayerCreationOptions As String, sLayerContentsOptions As String 'update
        Dim sLayerTitlesCreate As String, sLayerTitlesContents As String 'update
        Dim sLayerGeomTypes As String, sLayerKeyNames As String

        'layer information for the original analysis to obtain the layer wrappers
        'the Usage parameter is no longer used
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                sLayerNames = "SAConnections" & "," & "StorArea" & "," & "TerrainTin" & "," & "SAConnections3D"
                ' The output layer SAConnections3D is the only one with search type 0 and creation
                ' option 8.
                sLayerSearchTypes = "1" & "," & "1" & "," & "1" & "," & "0"
                sLayerCreationOptions = "0,0,0,8"
                sLayerContentsOptions = "0,0,4,0" 'not used for creation
                sLayerGeomTypes = "3,4,7,3"
                sLayerUsageTypes = ""
                sMinRequiredToLoads = ""
                sLayerKeyNames = "SAConnections" & "," & "StorArea" & "," & "TerrainTin" & "," & "SAConnections3D"
                sLayerTitlesContents = "SA Connections, Storage Area, Terrain TIN, SA Connections Profile"
                sLayerTitlesCreate = "SAConnections, StorArea, TerrainTin, SAConnections3D"
            Else
                sLayerNames = "SAConnections" & "," & "StorArea" & "," & "TerrainDEM" & "," & "SAConnections3D"
                sLayerSearchTypes = "1" & "," & "1" & "," & "1" & "," & "0"
                sLayerCreationOptions = "0,0,0,8"
                sLayerContentsOptions = "0,0,1,0" 'not used for creation
                sLayerGeomTypes = "3,4,7,3"
                sLayerUsageTypes = ""
                sMinRequiredToLoads = ""
                sLayerKeyNames = "SAConnections" & "," & "StorArea" & ", " & "TerrainDEM" & "," & "SAConnections3D"
                sLayerTitlesContents = "SAConnections, Storage Area, Terrain DEM, SA Connections Profile"
                sLayerTitlesCreate = "SAConnections, StorArea, TerrainDEM, SAConnections3D"
            End If
        Else
            sLayerNames = "SAConnections" & "," & "StorArea" & "," & "TerrainTiles" & "," & "SAConnections3D"
            sLayerSearchTypes = "1" & "," & "1" & "," & "1" & "," & "0"
            sLayerCreationOptions = "0,0,0,8"
            sLayerContentsOptions = "0,0,0,0" 'not used for creation
            sLayerGeomTypes = "3,4,4,3"
            sLayerUsageTypes = ""
            sMinRequiredToLoads = ""
            sLayerKeyNames = "SAConnections" & "," & "StorArea" & ", " & "TerrainTiles" & "," & "SAConnections3D"
            sLayerTitlesContents = "SAConnections, Storage Area, Terrain Tiles, SA Connections Profile"
            sLayerTitlesCreate = "SAConnections, StorArea, TerrainTiles, SAConnections3D"
        End If

        'add any other required layer names to this list to ensure that 
        'the analysis is performed on the selected layer as needed
        Dim oLayerNamesAry As ArrayList
        oLayerNamesAry = MiscUtil.Layers2ArrayList(sLayerNames, sLayerSearchTypes, _
                                                        sLayerCreationOptions, sLayerContentsOptions, sLayerGeomTypes, _
                                                        sLayerUsageTypes, sMinRequiredToLoads, sLayerKeyNames, sLayerTitlesContents, sLayerTitlesCreate)

        'parameter value information for the function
        Dim sToolTitle As String, sHelpFil As String, sHelpTop As String
        Dim sIsSilent As String, sMapName As String, sConfigKey As String
        Dim oParamsAry As ArrayList

        sToolTitle = "All SA Connections Tools" 'sTitle
        sMapName = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        sIsSilent = CStr(0)
        sConfigKey = ApConfig.ConfigNodeName("")

        oParamsAry = MiscUtil.Params2ArrayList(sToolTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, _
                    sIsSilent, sMapName, sConfigKey)


        'parameter value information for other required cursors and subfeatures layers
        Dim sFldNames As String, sExistsStop As String, sCatPaths As String, sReqToLoads As String
        Dim iFldNameColl As Collection

        Dim sKey As String, iExistsStop As Integer, sReqToLoad As Integer, sFldName As String
        Dim iCatPath As Integer
        Dim bExcludeFromPrompts As Boolean

        iFldNameColl = New Collection

        ' Each entry starts with a layer name that must match a name in sLayerNames, followed by
        ' the field name.
        With iFldNameColl 'prevent exists stop = "1" (hide if does not exist)

            'StorArea only valid if treated as feature layer. The search type: ceStrucPath is needed!
            .Add("StorArea, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("SAConnections, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("SAConnections, USSA, 0, 1, 8, 0, 0, USSA, USSA, USSA")
            .Add("SAConnections, DSSA, 0, 1, 8, 0, 0, DSSA, DSSA, DSSA")
            .Add("SAConnections3D, SAC2DID, 0, 1, 8, 1, 0, SAC2DID, SAC2DID, SAC2DID")

            ' The tile fields are requested only when the terrain is tiled, matching the
            ' TerrainTiles entry in the layer lists.
            If GeoRasNetConfig.g_bIsTiledPrePro = True Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                'path names are necessary to ensure that everything works right
                'should not be a direct reference to the specific path name !!!
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If

        End With

        Dim frmSAConAllWk As frmSAConAll
        frmSAConAllWk = New frmSAConAll
        frmSAConAllWk.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        frmSAConAllWk.m_sHelpTopic = m_sHelpTopic

        ' The form is passed in with its help file and topic already set, so both must be assigned
        ' before this call.
        oApLayersColl = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, oLayerNamesAry, oParamsAry, iFldNameColl, frmSAConAllWk, oInApLayersColl)

        'verify that the layer wrappers, field information and 
        'appropriate terrain format options were successfully found
        If oApLayersColl Is Nothing Then
            sErrorTool = "Problem with input layers.  Operation cancelled!"
        Else
            ' The wrapper returns its results under string keys: "0" holds the final ApLayers and
            ' "1" holds the error information read below.
            oApLayers = oApLayersColl.GetValue(CStr(0)) 'always update with final layers

            'verify that the terrain was loaded and found 
            'TIN datasets are a problem here (layers and tables are not loaded yet)
            If oApLayers Is Nothing Then
                'problem with input layers
                sErrorTool = "Problem with input layers.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = oApLayersColl.GetValue(CStr(1)) 'apError information
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' An error whose message is "20000" is not shown to the user.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then 'report error
                        sMsgTitle = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sMsgTitle & " " & sErrorTool, MsgBoxStyle.OkOnly, sToolTitle)

                    End If
                End If
            Else
                '================================================================================
                'begin the operation using the original single output functions in the wrapper

                '^ feature - begin
                Dim tSACNearestWc As clsMGeomSAConnNearest 'class module instance
                ' Storage areas are assigned first, and the elevation step runs only if this
                ' assignment did not fail.
                tSACNearestWc = New clsMGeomSAConnNearest

                'assign the nearest storage areas to the sa connections
                lret = tSACNearestWc.AssignNearestSAWk(ApConfigWork.pApProgMgr, oApLayers, sToolTitle)

                'check for error
                If lret <> 20000 Then
                    If lret <> 0 Then
                        sErrorTool = "Error occurred in Assign Nearest Storage Area tool!"
                        GoTo ErrTool
                    End If
                End If


                'call sac elevation wrapper to compute the elevations
                Dim tSACElevWc As clsMGeomSAConnElev
                tSACElevWc = New clsMGeomSAConnElev

                ' This uses the same flag that chose the terrain layer list above, so the tiled
                ' routine always gets the TerrainTiles layer and the other routine gets the TIN or
                ' DEM layer.
                If GeoRasNetConfig.g_bIsTiledPrePro = False Then
                    'compute river elevations along the sa connections layer
                    lret = tSACElevWc.CalcRiverElevationsWk(ApConfigWork.pApProgMgr, oApLayers, sToolTitle)
                Else
                    'compute river elevations along the sa connections layer (Tiled version)
                    lret = tSACElevWc.CalcRiverElevationsWk4TerrainTiles(ApConfigWork.pApProgMgr, oApLayers, sToolTitle)
                End If

                'check for error
                If lret <> 20000 Then
                    If lret <> 0 Then
                        sErrorTool = "Error occurred in SA Connections Elevation tool!"
                        GoTo ErrTool
                    End If
                End If

                'print a message indicating that the operation completed successfully
                sMsg = "Batch process on SA Connections tools completed successfully!"

                MsgBox(sMsg, MsgBoxStyle.OkOnly, sToolTitle)

            End If

            ' This Exit Sub is reached both after a successful batch and when the layers came back
            ' empty, so ErrTool only runs here when the whole collection was Nothing or a tool
            ' returned a failure code.
            Exit Sub
        End If

' There is no Exit Sub between this call and Err1, so after a tool error has been reported here
' the Err1 checks also run and may show a second message.
ErrTool:
        'print error message
        Call GeoRasNetConfig.ApErrorHandler(20003, sToolTitle, sErrorTool)
Err1:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then 'report error

                sMsgTitle = Err.Description
                Call MsgBox(sMsgTitle, MsgBoxStyle.OkOnly, sToolTitle)
            End If
        Else
            'program error
            Call MsgBox(CStr(Err.Number) & ", " & Err.Description, MsgBoxStyle.OkOnly, sToolTitle)

        End If

    End Sub

#End Region

End Class
