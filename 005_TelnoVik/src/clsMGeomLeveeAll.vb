' Runs the levee profile step and then the levee position step as one batch command in ArcMap, so
' both work from one selection of input layers. OnClick loads the configuration, requires the map
' document to be saved, ends any edit session and resolves a help topic before calling
' LeveesAllWp. LeveesAllWp builds aligned layer and attribute descriptions for one of three
' terrain setups (TIN, DEM or tiled terrain) and has the framework resolve the layers through a
' form. It then passes the resulting ApLayers to clsMGeomLeveeProfile and then to
' clsMGeomLeveePositions, and an error from either step stops the batch before the success
' message. The Enabled property depends on the 3D Analyst extension.
Imports ESRI.APWR.ApFramework

' Levee All runs Levee Profiles and Levee Positions, for the purpose of batch processing
' If it employs tiled terrain, the levee profile theme and Leeve Positions theme will be updated from the terrain tile theme.
<ComClass(clsMGeomLeveeAll.ClassId, clsMGeomLeveeAll.InterfaceId, clsMGeomLeveeAll.EventsId)> _
Public Class clsMGeomLeveeAll
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "C792DBFE-E86C-4909-B07F-0CDD427901B1"
    Public Const InterfaceId As String = "68837594-B914-40B3-8D7A-871E863783BC"
    Public Const EventsId As String = "C8FF6087-B4E6-4191-B8E8-77BFAB88CF15"

#End Region

#Region "Class Instance Declarations"
    ''' <summary>
    ''' Application hook stored by OnCreate and Init; OnClick and Enabled dereference it, so the
    ''' command needs an IMxApplication hook before it is clicked or queried.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Every configuration member used in this class is reached through this name: the XML setup
    ''' call, the load flag, the tiled and TIN terrain flags, the help file name, the shared error
    ''' object and the error handler.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from ApConfigWork in OnClick and Init; OnClick uses it to end any open edit
    ''' session before the batch runs.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' Help topic read from the "LeveesAll" function parameter in OnClick; it is passed both to the
    ''' parameter list and to the form.
    ''' </summary>
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
#End Region

    ''' <summary>
    ''' COM registration hook that adds the class to the ArcMap commands category so ArcMap can list
    ''' it.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

    ''' <summary>
    ''' Caption, message, tooltip and name are all "All" within the GeoRasNet category; a failure
    ''' here is shown in a message box instead of being thrown, so the object is still created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            MyBase.m_caption = "All"
            MyBase.m_category = "GeoRasNet"  'localizable text
            MyBase.m_message = "All"  'localizable text
            MyBase.m_toolTip = "All" 'localizable text
            MyBase.m_name = "All"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

            MyBase.m_helpID = 27
            MyBase.m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            'Trap any errors here and add them to the error object if desired
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application is accepted; for any other hook m_pApp stays Nothing and
            ' the later uses of it in OnClick and Enabled would fail.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                '--- initialize variables
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                '--- initialize parameters
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ' Creation errors are reported through ApConfigBasic.ShowMsg instead of reaching
            ' ArcMap.
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Try
            ' initConfig is called unconditionally here; the later call below runs only when the
            ' load flag is still false.
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            ' Document and focus map are read again on each click rather than kept from OnCreate,
            ' so the click works on whichever document is open now.
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            ' An unsaved document ends the command here, before any editor or layer work.
            Dim lRetVal As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)


            If lRetVal = False Then
                Exit Sub
            End If

            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pEditor = ApConfigWork.Editor
            ' An open edit session is always stopped before the batch; the user only chooses
            ' whether pending edits are saved or discarded.
            If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "All Levee Tools") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Looks up the help topic under the "LeveesAll" function in the configuration node,
            ' keyed by the resource string for help topics.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "LeveesAll", _
                ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.sHelpTopic), "", "")
            ' An empty result falls back to the caption, so an unset parameter gives the topic
            ' "All".
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)


            ' LeveesAllWp runs its own Init with the same application, so the editor and hook are
            ' set again there.
            LeveesAllWp(0, m_pApp)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Starts disabled; only a found 3D Analyst extension can enable the command.
            m_enabled = False


            Dim pExt2 As ESRI.ArcGIS.esriSystem.IExtensionConfig

            ' pExt2 is freshly declared and therefore Nothing here, so the extension is looked up
            ' on every query of Enabled.
            If pExt2 Is Nothing Then pExt2 = m_pApp.FindExtensionByName("3D Analyst")
            If Not pExt2 Is Nothing Then
                If pExt2.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                    m_enabled = True
                Else
                    ' When the extension exists but is not enabled, the getter switches it on and
                    ' reports the command as enabled.
                    pExt2.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
                    m_enabled = True
                End If

                ' The state is read again after that attempt; an unavailable extension leaves the
                ' command disabled.
                If pExt2.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESUnavailable Then
                    m_enabled = False
                End If
            End If
            Return m_enabled
        End Get
    End Property

    ' PRIVATE  FUNCTIONS **************************************************************
    '-------------------------------------------------------------------------
    '   Sub: Init
    'Descr:  Initialize forms level variables, etc.
    '-------------------------------------------------------------------------
    Private Sub Init(ByVal hook As Object)

        ' Errors in Init show their number and description and then return normally, so
        ' LeveesAllWp carries on after the call.
        On Error GoTo L0
        m_pApp = hook

        If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

        '--- initialize parameters
        m_pEditor = ApConfigWork.Editor
        Exit Sub

L0:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)
    End Sub

    '-------------------------------------------------------------------------
    '   Function: LeveesAllWp
    'Descr:  Process a workspace for LeveesAllWp
    '-------------------------------------------------------------------------
    Public Sub LeveesAllWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication)

        On Error GoTo L1

        ' Re-binds m_pApp to the passed application, so this method can also run when called from
        ' outside OnClick.
        Init(pApp)
        ' Without the framework's program manager none of the layer lookups below can run, so the
        ' batch stops with a message.
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If
        ' Runs before the tiled and TIN flags below are read.
        MiscUtil.GetPreProTerrainOptions()
        '--- initialize variables
        Dim sResult, sInLayers, sInLayerDisplayCoord, sInMinGeomCoord As String
        Dim pApLayersColl As ArrayList
        Dim pAllApLayers As ESRI.APWR.ApFramework.ApLayers
        Dim sCalledFrom As String

        '--- make input theme list
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sInLayers = "Levees,LeveePoints,XSCutLines,TerrainTin,Levees3D,LeveePositions"
                sInLayerDisplayCoord = "1,1,1,1,0,0"
                sInMinGeomCoord = "0,0,0,0,8,8"
            Else
                sInLayers = "Levees,LeveePoints,XSCutLines,TerrainDEM,Levees3D,LeveePositions"
                sInLayerDisplayCoord = "1,1,1,1,0,0"
                sInMinGeomCoord = "0,0,0,0,8,8"
            End If
        Else
            sInLayers = "Levees,LeveePoints,XSCutLines,TerrainTiles,Levees3D,LeveePositions"
            sInLayerDisplayCoord = "1,1,1,1,0,0"
            sInMinGeomCoord = "0,0,0,0,8,8"
        End If

        Dim sInLayerPriorities, sInLayerGeometry, sInLayerSource, sInLayerOptional, sOutLayers, sOutLayerNames, sOutLayerFiles As String
        ' Across the branches only the terrain entry changes: its priority (4 for TIN, 1 for DEM,
        ' 0 for tiles), its geometry code (7, or 4 for tiles) and its names. The optional flags
        ' make LeveePoints, Levees3D and LeveePositions not required, and the source list is empty
        ' in all three.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sInLayerPriorities = "0,0,0,4,0,10"
                sInLayerGeometry = "3,1,3,7,3,0"
                sInLayerSource = ""
                sInLayerOptional = "False,True,False,False,True,True"
                sOutLayers = "Levees,LeveePoints,XSCutLines,TerrainTin,Levees3D,LeveePositions"
                sOutLayerNames = "Levee Alignment,Levee Points,XS Cut Lines,Terrain TIN,Levee Profiles,Levee Positions"
                sOutLayerFiles = "Levees,LeveePoints,XSCutLines,TerrainTin,Levees3D,LeveePositions"
            Else
                sInLayerPriorities = "0,0,0,1,0,10"
                sInLayerGeometry = "3,1,3,7,3,0"
                sInLayerSource = ""
                sInLayerOptional = "False,True,False,False,True,True"
                sOutLayers = "Levees,LeveePoints,XSCutLines,TerrainDEM,Levees3D,LeveePositions"
                sOutLayerNames = "Levee Alignment,Levee Points,XS Cut Lines,Terrain DEM,Levee Profiles,Levee Positions"
                sOutLayerFiles = "Levees,LeveePoints,XSCutLines,TerrainDEM,Levees3D,LeveePositions"
            End If

        Else
            sInLayerPriorities = "0,0,0,0,0,10"
            sInLayerGeometry = "3,1,3,4,3,0"
            sInLayerSource = ""
            sInLayerOptional = "False,True,False,False,True,True"
            sOutLayers = "Levees,LeveePoints,XSCutLines,TerrainTiles,Levees3D,LeveePositions"
            sOutLayerNames = "Levee Alignment,Levee Points,XS Cut Lines,Terrain Tiles DEM,Levee Profiles,Levee Positions"
            sOutLayerFiles = "Levees,LeveePoints,XSCutLines,TerrainTiles,Levees3D,LeveePositions"

        End If

        ' Combines the ten aligned lists into one collection of layer descriptions for the wrapper
        ' call below.
        pApLayersColl = MiscUtil.Layers2ArrayList(sInLayers, sInLayerDisplayCoord, sInMinGeomCoord, _
            sInLayerPriorities, sInLayerGeometry, sInLayerSource, sInLayerOptional, _
            sOutLayers, sOutLayerNames, sOutLayerFiles)

        Dim pArg As ESRI.APWR.ApFramework.dCollection
        Dim sAllLeveesAtt As Microsoft.VisualBasic.Collection
        Dim imax As Integer
        Dim sErrDesc As String
        Dim sTitle As String = "All Levees Tools"

        '--- take input argument values
        sCalledFrom = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)

        ' Packs the dialog title, help file, help topic, the focus map's name and the
        ' configuration node into the argument list the wrapper takes.
        Dim vInArgs As ArrayList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 0, sCalledFrom, ApConfig.ConfigNodeName(""))

        '--- set attributes Collection
        sAllLeveesAtt = New Collection
        ' Each entry starts with a layer and a field name, then numeric settings and three more
        ' names; LeveePoints ProfileM is the one field whose middle name differs (Station). The
        ' four TerrainTiles fields are added only for tiled terrain, matching the TerrainTiles
        ' layer chosen above.
        With sAllLeveesAtt
            .Add("LeveePoints, LeveeID, 1, 4, 5, 0, 0, LeveeID, LeveeID, LeveeID")
            .Add("LeveePoints, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")
            .Add("LeveePoints, ProfileM, 1, 2, 13, 4, 0, ProfileM, Station, ProfileM")

            .Add("Levees, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")

            .Add("Levees3D, Lev2DID, 0, 1, 8, 1, 0, Lev2DID, Lev2DID, Lev2DID")
            .Add("Levees3D, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")

            .Add("LeveePositions, Lev2DID, 0, 1, 8, 0, 0, Lev2DID, Lev2DID, Lev2DID")
            .Add("LeveePositions, XS2DID, 0, 1, 8, 0, 0, XS2DID, XS2DID, XS2DID")
            .Add("LeveePositions, Fraction, 0, 2, 8, 5, 0, Fraction, Fraction, Fraction")
            .Add("LeveePositions, GrndElev, 0, 2, 8, 3, 0, GrndElev, GrndElev, GrndElev")
            .Add("LeveePositions, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")

            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        '=== main computation begins here =========================================================
        Dim vbShowForm As New frmAllLeveeTools()
        vbShowForm.FormHelpFile = GeoRasNetConfig.g_sHelpFileName
        vbShowForm.FormHelpTopic = m_sHelpTopic

        ' The same form serves the wrapper's layer selection and is registered under "CustomForm"
        ' so the profile step can reach it through this table; the positions step does not receive
        ' it.
        Dim vDynaCalledForms As New Hashtable
        vDynaCalledForms.Add("CustomForm", vbShowForm)

        '--- assign layers
        Dim vHiddenLayers As New dCollection
        ' The wrapper returns Nothing on failure, or a collection whose item 0 holds the resolved
        ' ApLayers and whose item 1 holds an error object when item 0 is empty.
        pArg = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, pApLayersColl, vInArgs, sAllLeveesAtt, vbShowForm, vHiddenLayers)

        ' A Nothing result goes to the common error exit at L0 with the cancel message.
        If pArg Is Nothing Then
            sResult = "Problem with input themes.  Operation cancelled!"
            GoTo L0
        Else
            pAllApLayers = pArg.GetValue(0)
            If pAllApLayers Is Nothing Then
                sResult = "Problem with input themes.  Operation cancelled!"
                ' The error object is kept in the shared error field that the L1 handler also
                ' tests.
                GeoRasNetConfig.g_oAppErr = pArg.GetValue(1)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' An error whose message is "20000" is not shown, while any other is shown
                    ' with the cancel text; either way the method returns without reaching L0.
                    If Not CBool(GeoRasNetConfig.g_oAppErr.Message = CStr(20000)) Then
                        sErrDesc = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrDesc & " " & sResult, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
                Exit Sub
            Else

                '=== call all other levee tools here

                Dim inst As New clsMGeomLeveeProfile
                ' Marks the profile instance as run from this batch, then picks the tiled or
                ' non-tiled profile routine by the same flag that chose the terrain layer.
                inst.InvokedFromLeveeAllTool = True
                If GeoRasNetConfig.g_bIsTiledPrePro Then
                    imax = inst.ProfileCompletionWk4TiledTerrain(ApConfigWork.pApProgMgr, pAllApLayers, sTitle, vDynaCalledForms)
                Else
                    imax = inst.ProfileCompletionWk(ApConfigWork.pApProgMgr, pAllApLayers, sTitle, vDynaCalledForms)
                End If

                ' Both 0 and 20000 count as success; a return of 20000 continues, while a return
                ' of 1 skips the positions step and goes to L0.
                If imax <> 20000 And imax <> 0 Then
                    sResult = "Error occurred in Profile Completion tool!"
                    GoTo L0
                End If

                ' Positions run only after the profile step passed, on the same ApLayers, with the
                ' tiled variant chosen by the same flag.
                Dim inst3 As New clsMGeomLeveePositions
                If Not GeoRasNetConfig.g_bIsTiledPrePro Then
                    imax = inst3.LeveePositionsWk(ApConfigWork.pApProgMgr, pAllApLayers, sTitle)
                Else
                    imax = inst3.LeveePositionsWk4TerrainTiles(ApConfigWork.pApProgMgr, pAllApLayers, sTitle)
                End If
                ' Same rule as the profile step: any return other than 0 or 20000 stops before the
                ' success message.
                If imax <> 20000 And imax <> 0 Then
                    sResult = "Error occurred in Positions tool!"
                    GoTo L0
                End If


                ' Reached only when both steps returned 0 or 20000.
                MsgBox("Batch process on levees tools completed successfully!", MsgBoxStyle.OkOnly, sTitle)

            End If

        End If
        Exit Sub
L0:
        ' Reports the failure text with code 20003; no Exit Sub follows, so execution continues
        ' into the L1 block.
        GeoRasNetConfig.ApErrorHandler(20003, sTitle, sResult)

' Also the target of any runtime error raised in this method, since Init handles its own. With a
' shared error object, a "20000" message is suppressed and anything else shows Err.Description;
' without one, the error number and description are shown.
L1:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not CBool(GeoRasNetConfig.g_oAppErr.Message = CStr(20000)) Then
                sErrDesc = Err.Description
                MsgBox(sErrDesc, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If
    End Sub
End Class
