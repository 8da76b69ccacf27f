' Adds an ArcMap command that rebuilds a table of blocked-obstruction positions along
' cross-section cut lines, using elevations from a TIN, a DEM or a set of terrain tiles. OnCreate
' keeps the application reference. OnClick checks that the document is saved, closes any open edit
' session and calls BlockedObsPositionsWp. That method describes the needed layers and fields,
' gathers them through the framework dialog, and passes them to one of two worker functions,
' chosen by the tiled-preprocessing flag. Each worker clears the positions table inside an edit
' session. It then writes one row for each stretch of a cross-section that lies inside an
' obstruction polygon, and can carry forward user elevations read before the clear.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.APWR.ApFramework
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.CartoUI


''' <summary>
''' COM-visible command class; the three GUID constants below give it a fixed class, interface and
''' events identity, and BaseCommand supplies the caption, category and help fields that the
''' constructor fills.
''' </summary>
<ComClass(clsMGeomBlockedPositions.ClassId, clsMGeomBlockedPositions.InterfaceId, clsMGeomBlockedPositions.EventsId)> _
Public Class clsMGeomBlockedPositions
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Registration keys this class by these GUIDs, so changing any of them makes ArcMap treat the
    ''' command as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "6D19AFC8-805A-41C1-9507-B8A0403A841A"
    Public Const InterfaceId As String = "8CF26919-ECF2-4040-8004-68B69B841811"
    Public Const EventsId As String = "8523407D-FA37-4714-8AEC-8E4D1E41C665"
#End Region

    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application; OnClick, Enabled and both
    ''' worker functions read the document, extensions and status bar through it, so they fail if it
    ''' stays Nothing.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Filled from ApConfigWork.Editor in OnClick, so OnClick must run before either worker
    ''' function, which start, save and abandon edit sessions through this reference.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Help topic taken from the function parameters in OnClick, with the caption as the fallback;
    ''' it is passed to the dialog form and to the parameter list.
    ''' </summary>
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_pLayer As ILayer
    ''' <summary>
    ''' Message shown by BlockedObsPositionsWp when a worker returns a nonzero code other than
    ''' 20000; the workers' error paths write it, and so does the tile count check.
    ''' </summary>
    Private m_errMsg As String

    ''' <summary>
    ''' Registers the class in the ArcMap commands component category so it can be added from the
    ''' Customize dialog; Unreg below removes that entry.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Overloads Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Overloads Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' The caption, category, message, tooltip and name all read "Positions"; m_toolTip is reused
    ''' later as the title of the unsaved-document prompt.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_caption = "Positions"
            MyBase.m_category = "GeoRasNet"
            MyBase.m_message = "Positions"
            MyBase.m_toolTip = "Positions"
            MyBase.m_name = "Positions"
            MyBase.m_helpID = 29
            ' The help file name comes from the shared configuration; any exception here is
            ' reported in a message box, so construction itself still finishes.
            MyBase.m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Only an IMxApplication hook is accepted, so in any other host m_pApp and m_pMXDoc stay
    ''' Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = m_pApp.Document
                ' Loads the TelnoVik.xml configuration as soon as the command is created, so that
                ' later lookups of flags and the help file name have values.
                GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Entry point when the user clicks the button: reloads the configuration, refreshes the focus
    ''' map, requires a saved document and an open framework, ends any edit session, then runs the
    ''' calculation with messages enabled.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            Dim bDocSaved As Boolean
            ' IsDocumentSaved shows the given prompt with the tooltip as its title; when it
            ' reports the document unsaved, the command stops before touching any data.
            bDocSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", MyBase.m_toolTip, False)
            If Not bDocSaved Then Exit Sub

            ' Second load with extra arguments, done only when the XML is still not marked as
            ' loaded after the call above.
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' Reads the BlockedObstructionsPositions help-topic parameter from the configuration
            ' node, with the framework's help-topic resource string as the default; an empty
            ' result falls back to the caption on the next line.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "BlockedObstructionsPositions", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.kHelpTopic))
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            m_pEditor = ApConfigWork.Editor
            ' The workers call StartEditing on their own workspace, so an edit session that is
            ' already open is closed first; the user chooses whether its pending edits are saved
            ' or discarded.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Blocked Obstruction Positions") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Passing 0 makes BlockedObsPositionsWp show the success or error message when the
            ' worker returns.
            BlockedObsPositionsWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Enables the command only when the 3D Analyst extension exists; if the extension is present
    ''' but off, this getter switches it on as a side effect.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            On Error GoTo ErrorHandler
            Dim pExtCfg As IExtensionConfig
            m_enabled = False
            ' FindExtensionByName returns Nothing when the extension is not installed; the branch
            ' below then exits with the return value still False.
            pExtCfg = CType(m_pApp.FindExtensionByName("3D Analyst"), IExtensionConfig)
            If Not pExtCfg Is Nothing Then
                If pExtCfg.State = esriExtensionState.esriESEnabled Then
                    Enabled = True
                Else
                    ' Setting State turns the extension on before the command is reported as
                    ' enabled.
                    pExtCfg.State = esriExtensionState.esriESEnabled
                    Enabled = True
                End If
            Else
                Exit Property
            End If
            Exit Property
' Any error here, including a Nothing m_pApp when OnCreate got a non-ArcMap hook, leaves the
' command disabled.
ErrorHandler:
            Enabled = False
        End Get
    End Property

    ''' <summary>
    ''' Builds the layer and field requests for the current terrain mode and gets the user's layer
    ''' choices through MiscUtil.GetApLayersByWrapper with a frmBlockedObs form. It then runs the
    ''' matching worker and reports its result; isilent = 0 turns on the final message boxes.
    ''' </summary>
    Private Sub BlockedObsPositionsWp(ByVal isilent As Integer)
        On Error GoTo ErrHand
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        ' Refreshes the preprocessing terrain options, which set the g_bIsTiledPrePro and
        ' g_bIsTINPrePro flags tested below.
        MiscUtil.GetPreProTerrainOptions()

        Dim sMsg As String
        Dim sErr As String
        Dim lErr As Integer
        Dim cApLayers As ApLayers
        Dim cAllLayers, cCreateOptions, cRasterOptions As String
        Dim cAllLayerUserID, cEditVisible As String
        Dim sInputLayerTagNames, sOutputLayerTagNames As String
        Dim sInConfigFilename, sInConfigLayer, sOutConfigFilename As String
        Dim ParamOptionsArcList, ParamOutUserIDArcList As ArrayList
        Dim pApLayers As dCollection
        Dim oDictionary As Collection
        Dim oLayerCol As dCollection
        Dim pApDictionary As System.Collections.Hashtable
        Dim oForm As frmBlockedObs
        Dim sTitle As String
        ' Each list has four comma-separated entries in the same order as cAllLayers:
        ' obstructions, cut lines, terrain, positions. Only the terrain entry changes with the
        ' mode (TIN, DEM or tiles), and the tag chosen here is the one the worker looks up later.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
          If GeoRasNetConfig.g_bIsTINPrePro Then
            cAllLayers = "BlockedObs,XSCutLines,TerrainTin,BlockedPositions"
            cAllLayerUserID = "1,1,1,0"
            cEditVisible = "0,0,0,9"
          Else
            cAllLayers = "BlockedObs,XSCutLines,TerrainDEM,BlockedPositions"
            cAllLayerUserID = "1,1,1,0"
            cEditVisible = "0,0,0,9"
          End If
        Else
          cAllLayers = "BlockedObs,XSCutLines,TerrainTiles,BlockedPositions"
          cAllLayerUserID = "1,1,1,0"
          cEditVisible = "0,0,0,9"
        End If
        ' These option lists follow the same four-entry order; the mode changes only the terrain
        ' entry, for example the third create option is 4 for a TIN, 1 for a DEM and 0 for tiles.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
          If GeoRasNetConfig.g_bIsTINPrePro Then
            cCreateOptions = "0,0,4,10"
            cRasterOptions = "4,3,7,7"
            sInputLayerTagNames = ""
            sOutputLayerTagNames = ""
            sInConfigFilename = "BlockedObs,XSCutLines,TerrainTin,BlockedPositions"
            sInConfigLayer = "Blocked Obstructions,XS Cut Lines,Terrain Tin,Blocked Positions"
            sOutConfigFilename = "BlockedObs,XSCutLines,TerrainTin,BlockedPositions"
          Else
            cCreateOptions = "0,0,1,10"
            cRasterOptions = "4,3,7,7"
            sInputLayerTagNames = ""
            sOutputLayerTagNames = ""
            sInConfigFilename = "BlockedObs,XSCutLines,TerrainDEM,BlockedPositions"
            sInConfigLayer = "Blocked Obstructions,XS Cut Lines,Terrain DEM,Blocked Positions"
            sOutConfigFilename = "BlockedObs,XSCutLines,TerrainDEM,BlockedPositions"
          End If
        Else
          cCreateOptions = "0,0,0,10"
          cRasterOptions = "4,3,4,7"
          sInputLayerTagNames = ""
          sOutputLayerTagNames = ""
          sInConfigFilename = "BlockedObs,XSCutLines,TerrainTiles,BlockedPositions"
          sInConfigLayer = "Blocked Obstructions,XS Cut Lines,Terrain Tiles,Blocked Positions"
          sOutConfigFilename = "BlockedObs,XSCutLines,TerrainTiles,BlockedPositions"
        End If

        ' Combines the parallel lists into one ArrayList of layer descriptions for the wrapper;
        ' all lists must keep the same entry count and order.
        ParamOutUserIDArcList = MiscUtil.Layers2ArrayList(cAllLayers, cAllLayerUserID, cEditVisible, cCreateOptions, _
                                                 cRasterOptions, sInputLayerTagNames, sOutputLayerTagNames, _
                                                 sInConfigFilename, sInConfigLayer, sOutConfigFilename)

        sTitle = "Blocked Obstructions"
        ' Parameter list for the dialog: title, help file, help topic, the value 1, the focus
        ' map's element name and the configuration node name.
        ParamOptionsArcList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 1, ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName)

        ' Each entry names a layer tag, a field tag, a set of numeric field settings and three
        ' names for the field; the workers later resolve their fields by these tags.
        oDictionary = New Collection()
        With oDictionary
          .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
          .Add("BlockedObs, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
          .Add("BlockedPositions, XS2DID, 0, 1, 8, 0, 0, XS2DID, XS2DID, XS2DID")
          .Add("BlockedPositions, BO2DID, 0, 1, 8, 0, 0, BO2DID, BO2DID, BO2DID")
          .Add("BlockedPositions, BegFrac, 0, 2, 7, 5, 0, BegFrac, BegFrac, BegFrac")
          .Add("BlockedPositions, EndFrac, 0, 2, 7, 5, 0, EndFrac, EndFrac, EndFrac")
          .Add("BlockedPositions, BegElev, 0, 2, 8, 3, 0, BegElev, BegElev, Begin Elevation")
          .Add("BlockedPositions, EndElev, 0, 2, 8, 3, 0, EndElev, EndElev, End Elevation")
          .Add("BlockedPositions, UserElev, 0, 2, 8, 3, 0, UserElev, UserElev, User Elevation")
          ' The tile fields are requested only in tiled mode; BlockedObsPositionsWk4TerrainTiles
          ' looks up TileDirectory, TileName and TerrainType by these tags.
          If GeoRasNetConfig.g_bIsTiledPrePro Then
            .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
            .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
            .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
          End If
        End With

        ' The form is both shown by the wrapper and handed to the worker through the hashtable,
        ' where its chkElevation box decides whether user elevations are kept.
        oForm = New frmBlockedObs
        oForm.FormHelpFile = GeoRasNetConfig.g_sHelpFileName
        oForm.FormHelpTopic = m_sHelpTopic

        pApDictionary = New System.Collections.Hashtable
        ' The workers read the form back under the key "CustomForm", so this key must match
        ' theirs.
        pApDictionary.Add("CustomForm", oForm)

        oLayerCol = New dCollection
        ' The returned dCollection holds the chosen ApLayers at index 0 and, when that is Nothing,
        ' an error object at index 1.
        pApLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, ParamOutUserIDArcList, ParamOptionsArcList, oDictionary, oForm, _
                                         oLayerCol)

        If pApLayers Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GoTo ErrorHandler
        Else
            ' A Nothing result at index 0 means the dialog did not produce layers; the error
            ' object at index 1 then explains why.
            cApLayers = pApLayers.GetValue(0)
            If cApLayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"

                ' The error is stored in the shared g_oAppErr so the same suppression rule applies
                ' here as in the error handlers below.
                GeoRasNetConfig.g_oAppErr = pApLayers.GetValue(1)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' An error whose Message is "20000" is ended without a message box; any other
                    ' error is shown with the cancel notice.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        sErr = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErr & " " & sMsg, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
                Exit Sub
            End If
            ' Tiled preprocessing needs one terrain surface per tile, so it goes to the tile
            ' worker; TIN and DEM modes share the single-surface worker.
            If Not GeoRasNetConfig.g_bIsTiledPrePro Then
                lErr = BlockedObsPositionsWk(ApConfigWork.pApProgMgr, cApLayers, sTitle, pApDictionary)
            Else
                lErr = BlockedObsPositionsWk4TerrainTiles(ApConfigWork.pApProgMgr, cApLayers, sTitle, pApDictionary)
            End If

            ' 20000 is the code used for user cancellation and data problems already reported, so
            ' it ends quietly; 0 is success, and anything else, including -99 from the tile
            ' worker, shows m_errMsg.
            If lErr = 20000 Then Exit Sub
            If isilent = 0 Then
                If lErr = 0 Then
                    MsgBox("Blocked Obstruction positions calculated successfully!", MsgBoxStyle.OkOnly, sTitle)
                Else
                    MsgBox(m_errMsg, MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
        End If
        Exit Sub
' Reached by GoTo when the layer collection is Nothing; the shared handler is given code 20001 and
' sMsg.
ErrorHandler:
        GeoRasNetConfig.ApErrorHandler(20001, "BlockedObsPositionsWp", sMsg)

' Whether ApErrorHandler returns or raises an error, control lands here: the message box is
' skipped only when g_oAppErr's Message is "20000".
ErrHand:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErr = Err.Description
                MsgBox(sErr, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If
    End Sub

    ''' <summary>
    ''' Single-surface worker. It checks the three layers and the HydroID values, builds an ISurface
    ''' from the TIN or DEM, and optionally saves the current user elevations. It then empties the
    ''' positions table and writes one row for each cross-section stretch that falls inside an
    ''' obstruction polygon. It returns Err.Number, which is 0 on success.
    ''' </summary>
    Private Function BlockedObsPositionsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal pHashtable As System.Collections.Hashtable) As Integer
      On Error GoTo ErrHand
      Dim pMouseCursor As IMouseCursor
      Dim cSolveError As String
      Dim lSolveError As Integer
      Dim j As Integer
      Dim sValue As String
      Dim pLayer As ApLayer
      Dim pLayer1 As ApLayer
      Dim pLayer2 As ApLayer
      Dim pWorkspace As IWorkspace
      Dim pBlockedObsFC As IFeatureClass
      Dim pXSLineFC As IFeatureClass
      Dim pBOTable As ITable
      Dim pFeatureCur As IFeatureCursor
      Dim pFeature As IFeature
      Dim pXSTable As ITable
      Dim iFeatCount As Integer
      Dim pXSFeature As IFeature
      Dim pXSPolyline As ICurve
      Dim pXSPoint As IPoint
      Dim pXSTopoOp As ITopologicalOperator
      Dim pXSCollection As IGeometryCollection
      Dim pPoint As IPoint
      Dim dBegDist As Double
      Dim dEndDist As Double
      Dim dMinDist As Double
      Dim dMaxDist As Double
      Dim dTotLen As Double
      Dim lSide As Boolean
      Dim OrderedValueList() As Double
      Dim OrderedIndexList() As Integer
      Dim pXSIDField As ApField, pBOIDField As ApField, pBOBegFracField As ApField
      Dim pBOEndFracField As ApField, pXSHydroField As ApField, pBOHydroField As ApField
      Dim pBOBegElevField As ApField, pBOEndElevField As ApField, pBOOldElevField As ApField
      Dim iBOBegElevField As Integer, iBOEndElevField As Integer
      Dim iXSIDField As Integer, iBOIDField As Integer, iBOBegFracField As Integer
      Dim iBOEndFracField As Integer, iXSHydroField As Integer, iBOHydroField As Integer
      Dim iBOOldElevField As Integer
      Dim pBOTableCur As ICursor
      Dim pRow As IRow
      Dim sElev As String
      Dim sUserElev(,) As String
      Dim pBODataset As IDataset
      Dim iTemp As Integer
      Dim pTrackCancel As ITrackCancel
      Dim pStatusBar As IStatusBar
      Dim pStepProg As IStepProgressor
      Dim dTmpDist As Double
      Dim pFeatureLayer As IFeatureLayer
      Dim pXSFeatureLayer As IFeatureLayer
      Dim pFeatureCur1 As IFeatureCursor
      Dim pSurface As ISurface
      Dim pSpaFilter As ISpatialFilter
      Dim pCol2 As ESRI.APWR.ApFramework.dCollection
      Dim iCount1st As Integer
      Dim iCount2ndary As Integer
      Dim oCol2ndKeys As System.Object
      Dim pCol1 As Collection
      Dim Fraction1, Fraction2 As Double
      Dim dBlkElev, dXSElev, dUserElev As Double
      Dim XSHydroID As Integer, BlkHydroID As Integer
      Dim UserElevFlag As Boolean
      Dim pSelSet As ISelectionSet
      Dim pIFeatureSelection As IFeatureSelection

      ' The wait cursor is created and set only when debugging is off; with debugging on,
      ' pMouseCursor stays Nothing and the matching SetCursor call is also skipped.
      If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor

      If cApLayers Is Nothing Then
        lSolveError = 20003
        cSolveError = "Problem with the input layers,Operation cancelled!"
        GoTo ErrorHandler
      End If
      If cApLayers.Count = 0 Then
        lSolveError = 20003
        cSolveError = "Problem with input layers,Operation cancelled!"
        GoTo ErrorHandler
      End If

      ' With a framework debug level above zero, every chosen layer's tag and description are
      ' gathered into one message box before work starts.
      If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
        For Each pLayer In cApLayers.Values
          j = j + 1
          cSolveError = cSolveError & "Layer" & j & "=" & pLayer.TagName & vbCr & vbLf
          cSolveError = cSolveError & pLayer.ToString("  ") & vbCr & vbLf
        Next

        MsgBox(cSolveError, MsgBoxStyle.OkOnly, sTitle)
      End If

      If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)
      m_pApp.StatusBar.Message(0) = "Extracting Blocked Obstruction positions..."

      Dim pHForm As frmBlockedObs
      ' The dialog form passed in by BlockedObsPositionsWp; only its chkElevation state is used
      ' here.
      pHForm = pHashtable("CustomForm")

      'Get the Blocked Obstructions Polygon Layer
      pLayer = cApLayers.GetApLayerByTagName("BlockedObs")
      pFeatureLayer = pLayer.pLayer
      ' Each failed check sets code 20003 and a message, then jumps to ErrorHandler, so no edit
      ' session has been opened yet for these early exits.
      If Not pFeatureLayer.Valid Then
        lSolveError = 20003
        cSolveError = "Blocked Obstructions layer is invalid."
        GoTo ErrorHandler
      End If
      pBlockedObsFC = pFeatureLayer.FeatureClass
      ' A layer with no features cannot produce any positions, so it is treated as an input error.
      If pBlockedObsFC.FeatureCount(Nothing) = 0 Then
        lSolveError = 20003
        cSolveError = "No features found in Blocked Obstructions layer."
        GoTo ErrorHandler
      End If
      pBOTable = pFeatureLayer.FeatureClass

      'Get the Cross-Section Layer
      pLayer1 = cApLayers.GetApLayerByTagName("XSCutLines")
      pXSFeatureLayer = pLayer1.pLayer
      If Not pXSFeatureLayer.Valid Then
        lSolveError = 20003
        cSolveError = "Cross-Section layer is invalid."
        GoTo ErrorHandler
      End If
      pXSLineFC = pXSFeatureLayer.FeatureClass
      If pXSLineFC.FeatureCount(Nothing) = 0 Then
        lSolveError = 20003
        cSolveError = "No features found in Cross-Section layer."
        GoTo ErrorHandler
      End If
      pXSTable = pXSFeatureLayer.FeatureClass

      'Get Blocked Postions table for the edit layer
      pLayer2 = cApLayers.GetApLayerByTagName("BlockedPositions")
      ' From here on pBOTable is the positions table chosen in the dialog, and all the position
      ' field indices below are resolved against it.
      pBOTable = pLayer2.pTable

      ' Both branches end with pSurface as an ISurface, so the loop below can call GetElevation
      ' and IsVoidZ in the same way for a TIN or a DEM.
      If GeoRasNetConfig.g_bIsTINPrePro Then
        Dim pInputTIN As ApLayer
        pInputTIN = cApLayers.GetApLayerByTagName("TerrainTin")
        Dim pTinLayer As ITinLayer
        pTinLayer = pInputTIN.pLayer
        pSurface = pTinLayer.Dataset       '** Need an explicit cast for calling the GetElevation method
      Else
        Dim pInputDEM As ApLayer
        pInputDEM = cApLayers.GetApLayerByTagName("TerrainDEM")
        Dim pRasterLayer As IRasterLayer
        pRasterLayer = pInputDEM.pLayer
        Dim pRaster As IRaster
        pRaster = pRasterLayer.Raster
        pRaster = pRasterLayer.Raster
        Dim pRasterSurface As IRasterSurface
        pRasterSurface = New RasterSurface
        ' The raster surface is built on the first band of the DEM; any other bands are ignored.
        pRasterSurface.RasterBand = CType(pRaster, IRasterBandCollection).Item(0)    '** Use the RasterBand method to set the pRasterSurface object
        pSurface = pRasterSurface          '** Need an explicit cast for calling the GetElevation method
      End If

      'Get the XS ID field from the edit layer
      pXSIDField = pLayer2.Fields.GetApFieldByTagName("XS2DID")
      pBOIDField = pLayer2.Fields.GetApFieldByTagName("BO2DID")
      pBOBegFracField = pLayer2.Fields.GetApFieldByTagName("BegFrac")
      pBOEndFracField = pLayer2.Fields.GetApFieldByTagName("EndFrac")
      pBOBegElevField = pLayer2.Fields.GetApFieldByTagName("BegElev")
      pBOEndElevField = pLayer2.Fields.GetApFieldByTagName("EndElev")
      pBOOldElevField = pLayer2.Fields.GetApFieldByTagName("UserElev")
      'get the hydrod ID from the XSLayer
      pXSHydroField = pLayer1.Fields.GetApFieldByTagName("HydroID")
      pBOHydroField = pLayer.Fields.GetApFieldByTagName("HydroID")

      'Get the field numbers for all fields
      iXSIDField = pBOTable.FindField(pXSIDField.Name)
      iBOIDField = pBOTable.FindField(pBOIDField.Name)
      iBOBegFracField = pBOTable.FindField(pBOBegFracField.Name)
      iBOEndFracField = pBOTable.FindField(pBOEndFracField.Name)
      iBOBegElevField = pBOTable.FindField(pBOBegElevField.Name)
      iBOEndElevField = pBOTable.FindField(pBOEndElevField.Name)
      iBOOldElevField = pBOTable.FindField(pBOOldElevField.Name)
      iXSHydroField = pXSLineFC.FindField(pXSHydroField.Name)
      iBOHydroField = pBlockedObsFC.FindField(pBOHydroField.Name)

      ' CheckHydroID returning 0 means every HydroID is usable; -99 reports the field as invalid,
      ' and any other value is taken as the OID of a feature whose HydroID is null.
      iTemp = MiscUtil.CheckHydroID(pBlockedObsFC, iBOHydroField)
      If iTemp <> 0 Then
        If iTemp = -99 Then
          lSolveError = 20003
          cSolveError = "HydroID for blocked obstruction features are invalid."
          GoTo ErrorHandler
        Else
          lSolveError = 20003
          cSolveError = "HydroID for blocked obstruction feature OID " & iTemp & " is null."
          GoTo ErrorHandler
        End If
      End If
      iTemp = MiscUtil.CheckHydroID(pXSLineFC, iXSHydroField)
      If iTemp <> 0 Then
        If iTemp = -99 Then
          lSolveError = 20003
          cSolveError = "HydroID for cross-section features are invalid."
          GoTo ErrorHandler
        Else
          lSolveError = 20003
          cSolveError = "HydroID for cross-section feature OID " & iTemp & " is null."
          GoTo ErrorHandler
        End If
      End If

      'Read the Old Elevation attribute from edit layer
      '**Load the existing values into string array
      If pHForm.chkElevation.Checked = True Then
        ' The user elevations are read before DeleteSearchedRows below empties the table; without
        ' this order, nothing could be carried forward to the rebuilt rows.
        iTemp = pBOTable.RowCount(Nothing)
        If iTemp > 0 Then
          ' The first bound is the row count, which gives one spare row; GetUserElevation stops
          ' one short of the upper bound, so it scans exactly the filled rows 0 to count-1.
          ReDim sUserElev(iTemp, 2)
          pBOTableCur = pBOTable.Search(Nothing, False)
          pRow = pBOTableCur.NextRow
          For j = 0 To iTemp - 1
            ' Each saved row holds BO2DID, XS2DID and the UserElev text; concatenating with ""
            ' turns a null elevation into an empty string, which GetUserElevation later treats as
            ' no value.
            sElev = "" & pRow.Value(iBOOldElevField)
            sUserElev(j, 0) = pRow.Value(iBOIDField)
            sUserElev(j, 1) = pRow.Value(iXSIDField)
            sUserElev(j, 2) = sElev
            pRow = pBOTableCur.NextRow
          Next
          If Not pBOTableCur Is Nothing Then MiscUtil.ReleaseComObject(pBOTableCur) : pBOTableCur = Nothing
        End If
      End If

      '***** The Blocked Obstructions feature is now Intersected with the Terrain Layer to query the elevation of the
      '***** crossing point.  For the Blocked Positions table, store the XS ID, Blocked Obs ID, the fractional positions
      '***** of the crossing point measured from the upstream point of the cross-section.
      '***** Measure the begining station of the blocked obstruction relative to the upstream point of the XS line
      pBODataset = pBlockedObsFC
      ' The edit session opens on the obstruction class's workspace, and all new position rows are
      ' written within it.
      pWorkspace = pBODataset.Workspace
      '***** Start Editing
      m_pEditor.StartEditing(pWorkspace)
      ' Every existing position row is removed, not just the rows of the obstructions about to be
      ' processed, so a run on a selection leaves rows only for the selected features.
      pBOTable.DeleteSearchedRows(Nothing)
      ' The cancel tracker is checked once for each obstruction; pressing Esc ends the run with
      ' code 20000 and abandons the edits.
      pTrackCancel = New CancelTracker
      pStatusBar = m_pApp.StatusBar
      pStepProg = pStatusBar.ProgressBar
      pStepProg.Show()


      'Get the Bjected Obstructions feature layer. Populate the new blocked positions table
      pIFeatureSelection = pFeatureLayer
      ' When the layer has a selection, only the selected obstructions are processed and counted
      ' for the progress bar; with no selection, all features are.
      pSelSet = pIFeatureSelection.SelectionSet
      If pSelSet.Count > 0 Then
        pSelSet.Search(Nothing, False, pFeatureCur)
        iFeatCount = pSelSet.Count
      Else
        pFeatureCur = pBlockedObsFC.Search(Nothing, False)
        iFeatCount = pBlockedObsFC.FeatureCount(Nothing)
      End If


      ' The progress bar range is the number of obstructions to process, and it advances by one
      ' step for each of them.
      If iFeatCount > 0 Then
        pStepProg.MaxRange = iFeatCount
        pStepProg.MinRange = 0
        pStepProg.Message = "Extracting Blocked Obstruction positions..."
        pStepProg.StepValue = 1
        pStepProg.Position = 0
      End If

      pFeature = pFeatureCur.NextFeature
      pCol2 = New dCollection
      iCount2ndary = 0
      ' Outer loop over obstructions; for each one the inner loop visits every cut line that
      ' intersects it.
      Do While Not (pFeature Is Nothing)
        If Not pTrackCancel.Continue Then
          lSolveError = 20000
          cSolveError = "Operation cancelled by the user!"
          GoTo ErrorHandler
        End If

        ' A null HydroID stops the whole run, because every position row keys on it.
        If MiscUtil.IsDataNull(pFeature, iBOHydroField) Then
          lSolveError = 20000
          cSolveError = vbCr & vbLf & "HydroID attribute is not populated " & vbCr & vbLf & "for Blocked Obstructions feature OID = " & pFeature.OID
          GoTo ErrorHandler
        End If

        iCount2ndary = iCount2ndary + 1
        pStepProg.Step()
        pStepProg.Message = "Adding row to Blocked Obstructions table " & iCount2ndary & " ... Hit Esc to Cancel"

        'Using the Spatial Query, find all the intersecting cross-sections with the Blocked Obstructions feature
        pSpaFilter = New SpatialFilter
        ' The cut lines are searched through their SHAPE field with the obstruction polygon as the
        ' query shape, so only lines touching that polygon are returned.
        With pSpaFilter
          '**** pSpaFilter does not allow the use of pPolyFeature.ShapeCopy so just link to the FC
          .Geometry = pFeature.Shape
          .GeometryField = "SHAPE"
          .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        End With
        pFeatureCur1 = pXSLineFC.Search(pSpaFilter, False)
        iFeatCount = pXSLineFC.FeatureCount(pSpaFilter)
        pXSFeature = pFeatureCur1.NextFeature
        'Get the intersection point of the current XS with the Blocked Obstructions feature.
        pXSTopoOp = pFeature.Shape
        Do While Not (pXSFeature Is Nothing)
          If MiscUtil.IsDataNull(pXSFeature, iXSHydroField) Then
            lSolveError = 20000
            cSolveError = vbCr & vbLf & "HydroID attribute is not populated " & vbCr & vbLf & "for XS CutLine feature OID = " & pXSFeature.OID
            GoTo ErrorHandler
          End If
          pXSPolyline = pXSFeature.Shape
          dTotLen = pXSPolyline.Length
          ' Rebuilt for each cut line: values are points and keys are their distances from the
          ' line's start as strings, beginning with the start point at 0 and the end point at the
          ' full length.
          pCol2 = New ESRI.APWR.ApFramework.dCollection
          pXSPoint = New ESRI.ArcGIS.Geometry.Point
          pXSPolyline.QueryFromPoint(pXSPoint)
          dMaxDist = 0
          pCol2.Add(pXSPoint, CStr(dMaxDist))
          'Get the begining point of the XS
          pXSPoint = New ESRI.ArcGIS.Geometry.Point
          pXSPolyline.QueryToPoint(pXSPoint)
          dMaxDist = dTotLen
          pCol2.Add(pXSPoint, CStr(dMaxDist))
          'Get all the intersecting points of the XS with the BO
          'and then populate the collection with distance to add
          'into Blocked Position table as the feature is created
          pXSCollection = pXSTopoOp.Intersect(pXSFeature.Shape, esriGeometryDimension.esriGeometry0Dimension)
          ' A 0-dimension intersect returns the points where the cut line crosses the polygon
          ' boundary; each is measured along the line without extension, and dMaxDist receives its
          ' distance from the start.
          For j = 0 To pXSCollection.GeometryCount - 1
            pXSPoint = pXSCollection.Geometry(j)
            pXSPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pXSPoint, False, pPoint, dMaxDist, dMinDist, lSide)
            pCol2.Add(pXSPoint, CStr(dMaxDist))
          Next

          'Sort the points by their distance along the cross-section
          iCount1st = pCol2.Count
          ' The keys are copied into a value array, and the index array holds the matching 1-based
          ' positions of the values in pCol2.
          ReDim OrderedValueList(iCount1st - 1)
          ReDim OrderedIndexList(iCount1st - 1)
          j = 0
          dMaxDist = -1
          For Each oCol2ndKeys In pCol2.ReturnKeys
            OrderedValueList(j) = CDbl(oCol2ndKeys)
            OrderedIndexList(j) = j + 1
            j = j + 1
          Next
          ' SortAsc reorders both arrays together in place, so OrderedIndexList(k) still points to
          ' the point whose distance is OrderedValueList(k).
          Call SortAsc(OrderedValueList, OrderedIndexList, iCount1st)
          pCol1 = New Collection
          For j = 0 To iCount1st - 1
            ' pCol1 is a 1-based Collection holding the points in ascending distance, so
            ' pCol1.Item(j) is the point at OrderedValueList(j - 1).
            pCol1.Add(pCol2.ReturnValues(OrderedIndexList(j)))
          Next j

          '** Blocked obs feature will be cut into multiple feature by the XS intersection points
          For j = 1 To pCol1.Count - 1
            'Add the feature only if the point lies within the blocked obstruction polygon
            dBegDist = OrderedValueList(j - 1)
            dEndDist = OrderedValueList(j)
            dTmpDist = (OrderedValueList(j - 1) + OrderedValueList(j)) / 2
            pXSPoint = New ESRI.ArcGIS.Geometry.Point
            ' The midpoint is used as the inside/outside test because the end points lie on the
            ' polygon boundary, where a within test could not decide.
            Call pXSPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, dTmpDist, False, pXSPoint)
            If IsWithin(pXSPoint, pFeature) Then
              pXSPoint = pCol1.Item(j)
              ' Item(j) is the stretch's start point and Item(j + 1) its end point, matching
              ' dBegDist and dEndDist; their surface heights become BegElev and EndElev.
              dBlkElev = pSurface.GetElevation(pXSPoint)
              pXSPoint = pCol1.Item(j + 1)
              dXSElev = pSurface.GetElevation(pXSPoint)
              ' A void height means a stretch end lies off the terrain surface; the run stops and
              ' the message gives both OIDs.
              If pSurface.IsVoidZ(dBlkElev) Or pSurface.IsVoidZ(dXSElev) Then
                lSolveError = 20003
                cSolveError = "The intersection point is not located on terrain surface!" & vbCr & vbLf & "Blocked Obstructions OID = " & pFeature.OID & vbCr & vbLf & "XS CutLine OID = " & vbCr & vbLf & pXSFeature.OID
                GoTo ErrorHandler
              End If
              If Not MiscUtil.IsDataNull(pXSFeature, iXSHydroField) Then
                XSHydroID = pXSFeature.Value(iXSHydroField)
              Else
                cSolveError = "HydroID missing for XS cutline OID " & pXSFeature.OID
                GoTo ErrorHandler
              End If
              If Not MiscUtil.IsDataNull(pFeature, iBOHydroField) Then
                BlkHydroID = pFeature.Value(iBOHydroField)
              Else
                cSolveError = "HydroID missing for blocked obstruction OID " & pFeature.OID
                GoTo ErrorHandler
              End If
              Fraction1 = dBegDist / dTotLen
              Fraction2 = dEndDist / dTotLen
              ' The saved elevation is matched on both HydroIDs; when the checkbox was clear,
              ' sUserElev is unset and the lookup returns "", so UserElev is left empty.
              sElev = GetUserElevation(sUserElev, XSHydroID, BlkHydroID)
              If sElev <> "" Then
                dUserElev = CDbl(sElev)
                UserElevFlag = True
              Else
                UserElevFlag = False
              End If
              ' Each stored row holds the cut line's HydroID, the obstruction's HydroID, both
              ' fractions, both end heights and, when found, the carried-forward user elevation.
              pRow = pBOTable.CreateRow
              pRow.Value(iXSIDField) = XSHydroID
              pRow.Value(iBOIDField) = BlkHydroID
              pRow.Value(iBOBegFracField) = Fraction1
              pRow.Value(iBOEndFracField) = Fraction2
              pRow.Value(iBOBegElevField) = dBlkElev
              pRow.Value(iBOEndElevField) = dXSElev
              If UserElevFlag Then
                pRow.Value(iBOOldElevField) = dUserElev
              End If
              pRow.Store()
            End If
          Next

          pXSFeature = pFeatureCur1.NextFeature
        Loop
        ' The cut-line cursor is released for each obstruction before the next one, so cursors do
        ' not build up over a long loop.
        If Not pFeatureCur1 Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur1) : pFeatureCur1 = Nothing
        pFeature = pFeatureCur.NextFeature
      Loop

      If Not pFeatureCur1 Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur1) : pFeatureCur1 = Nothing
      If Not pFeatureCur Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur) : pFeatureCur = Nothing
      ' Reached only when every obstruction has been processed; the edits are saved, and the
      ' return value is Err.Number, which is 0 here.
      m_pEditor.StopEditing(True)
      ' The return value tells BlockedObsPositionsWp which message to show.
      BlockedObsPositionsWk = Err.Number
      pStepProg.Hide()

      Exit Function
' Reached by GoTo for all checked failures; the shared handler receives code 20001 and the
' message, and then control moves into ErrHand.
ErrorHandler:
      GeoRasNetConfig.ApErrorHandler(20001, "BlockedObsPositionsWk", cSolveError)
ErrHand:
      ' Both cursors are released on every error path, whichever loop was running.
      If Not pFeatureCur1 Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur1) : pFeatureCur1 = Nothing
      If Not pFeatureCur Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur) : pFeatureCur = Nothing

      BlockedObsPositionsWk = Err.Number
      If Not pStepProg Is Nothing Then pStepProg.Hide()
      ' Any open edit session is stopped without saving, so the cleared table and any rows already
      ' written are discarded together.
      If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
        m_pEditor.StopEditing(False)
      End If

      ' m_errMsg is filled for the caller unless g_oAppErr carries "20000"; in that case the old
      ' text remains, but the caller also skips the message for code 20000.
      If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
        If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
          sValue = Err.Description
          m_errMsg = sValue
        End If
      Else
        m_errMsg = Err.Number & ", " & Err.Description
      End If
    End Function

    ''' <summary>
    ''' Tiled-terrain worker: it does the same checks, user-elevation save and table clear as
    ''' BlockedObsPositionsWk, then loops over tile features. Each tile opens its own raster or TIN
    ''' surface and processes the obstructions it contains with the same stretch logic. It ignores
    ''' any selection and returns -99 when some obstructions were not processed.
    ''' </summary>
    Private Function BlockedObsPositionsWk4TerrainTiles(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal pHashtable As System.Collections.Hashtable) As Integer
      On Error GoTo ErrHand
      Dim pMouseCursor As IMouseCursor
      Dim cSolveError As String
      Dim lSolveError As Integer
      Dim j As Integer
      Dim sValue As String
      Dim pLayer As ApLayer
      Dim pLayer1 As ApLayer
      Dim pLayer2 As ApLayer
      Dim pWorkspace As IWorkspace
      Dim pBlockedObsFC As IFeatureClass
      Dim pXSLineFC As IFeatureClass
      Dim pBOTable As ITable
      Dim pFeatureCur As IFeatureCursor
      Dim pXSTable As ITable
      Dim iFeatCount As Integer
      Dim pXSFeature As IFeature
      Dim pXSPolyline As ICurve
      Dim pXSPoint As IPoint
      Dim pXSTopoOp As ITopologicalOperator
      Dim pXSCollection As IGeometryCollection
      Dim pPoint As IPoint
      Dim dBegDist As Double
      Dim dEndDist As Double
      Dim dMinDist As Double
      Dim dMaxDist As Double
      Dim dTotLen As Double
      Dim lSide As Boolean
      Dim OrderedValueList() As Double
      Dim OrderedIndexList() As Integer
      Dim pXSIDField As ApField, pBOIDField As ApField, pBOBegFracField As ApField
      Dim pBOEndFracField As ApField, pXSHydroField As ApField, pBOHydroField As ApField
      Dim pBOBegElevField As ApField, pBOEndElevField As ApField, pBOOldElevField As ApField
      Dim iBOBegElevField As Integer, iBOEndElevField As Integer
      Dim iXSIDField As Integer, iBOIDField As Integer, iBOBegFracField As Integer
      Dim iBOEndFracField As Integer, iXSHydroField As Integer, iBOHydroField As Integer
      Dim iBOOldElevField As Integer
      Dim pBOTableCur As ICursor
      Dim pRow As IRow
      Dim sElev As String
      Dim sUserElev(,) As String
      Dim pBODataset As IDataset
      Dim iTemp As Integer
      Dim pTrackCancel As ITrackCancel
      Dim pStatusBar As IStatusBar
      Dim pStepProg As IStepProgressor
      Dim dTmpDist As Double
      Dim pApField As ApField
      Dim pFeatureLayer As IFeatureLayer
      Dim pXSFeatureLayer As IFeatureLayer
      Dim pFeatureCur1 As IFeatureCursor
      Dim pFeature1 As IFeature
      Dim iNumSecs As Integer
      Dim cTerrainDir As String
      Dim cTerrainName As String
      Dim iTerrainType As Integer
      Dim iTerrainNameField As Integer
      Dim iTerrainTypeField As Integer
      Dim iTerrainDirField As Integer
      Dim pTerrainFC As IFeatureClass
      Dim pSurface As ISurface
      Dim pTin As ITin
      Dim pRaster As IRaster
      Dim pSpaFilter As ISpatialFilter
      Dim pFeatureCurTile As IFeatureCursor
      Dim pCurTileFeature As IFeature
      Dim pCol2 As ESRI.APWR.ApFramework.dCollection
      Dim iCount1st As Integer
      Dim iCount2ndary As Integer
      Dim oCol2ndKeys As System.Object
      Dim i2nd As Integer
      Dim pCol1 As Collection
      Dim pColDone As New Collection
      Dim Fraction1, Fraction2 As Double
      Dim dBlkElev, dXSElev, dUserElev As Double
      Dim XSHydroID As Integer, BlkHydroID As Integer
      Dim UserElevFlag As Boolean

      If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor

      If cApLayers Is Nothing Then
        lSolveError = 20003
        cSolveError = "Problem with the input layers,Operation cancelled!"
        GoTo ErrorHandler
      End If
      If cApLayers.Count = 0 Then
        lSolveError = 20003
        cSolveError = "Problem with input layers,Operation cancelled!"
        GoTo ErrorHandler
      End If

      If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
        For Each pLayer In cApLayers.Values
          j = j + 1
          cSolveError = cSolveError & "Layer" & j & "=" & pLayer.TagName & vbCr & vbLf
          cSolveError = cSolveError & pLayer.ToString("  ") & vbCr & vbLf
        Next

        MsgBox(cSolveError, MsgBoxStyle.OkOnly, sTitle)
      End If

      If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)
      m_pApp.StatusBar.Message(0) = "Extracting Blocked Obstruction positions..."

      Dim pHForm As frmBlockedObs
      pHForm = pHashtable("CustomForm")

      'Get the Blocked Obstructions Polygon Layer
      pLayer = cApLayers.GetApLayerByTagName("BlockedObs")
      pFeatureLayer = pLayer.pLayer
      If Not pFeatureLayer.Valid Then
        lSolveError = 20003
        cSolveError = "Blocked Obstructions layer is invalid."
        GoTo ErrorHandler
      End If

      pBlockedObsFC = pFeatureLayer.FeatureClass
      If pBlockedObsFC.FeatureCount(Nothing) = 0 Then
        lSolveError = 20003
        cSolveError = "No features found in Blocked Obstructions layer."
        GoTo ErrorHandler
      End If
      pBOTable = pFeatureLayer.FeatureClass

      'Get the Cross-Section Layer
      pLayer1 = cApLayers.GetApLayerByTagName("XSCutLines")
      pXSFeatureLayer = pLayer1.pLayer
      If Not pXSFeatureLayer.Valid Then
        lSolveError = 20003
        cSolveError = "Cross-Section layer is invalid."
        GoTo ErrorHandler
      End If
      pXSLineFC = pXSFeatureLayer.FeatureClass
      If pXSLineFC.FeatureCount(Nothing) = 0 Then
        lSolveError = 20003
        cSolveError = "No features found in Cross-Section layer."
        GoTo ErrorHandler
      End If
      pXSTable = pXSFeatureLayer.FeatureClass

      'Get Blocked Postions table for the edit layer
      pLayer2 = cApLayers.GetApLayerByTagName("BlockedPositions")
      pBOTable = pLayer2.pTable

      'Get the XS ID field from the edit layer
      pXSIDField = pLayer2.Fields.GetApFieldByTagName("XS2DID")
      pBOIDField = pLayer2.Fields.GetApFieldByTagName("BO2DID")
      pBOBegFracField = pLayer2.Fields.GetApFieldByTagName("BegFrac")
      pBOEndFracField = pLayer2.Fields.GetApFieldByTagName("EndFrac")
      pBOBegElevField = pLayer2.Fields.GetApFieldByTagName("BegElev")
      pBOEndElevField = pLayer2.Fields.GetApFieldByTagName("EndElev")
      pBOOldElevField = pLayer2.Fields.GetApFieldByTagName("UserElev")
      'get the hydrod ID from the XSLayer
      pXSHydroField = pLayer1.Fields.GetApFieldByTagName("HydroID")
      pBOHydroField = pLayer.Fields.GetApFieldByTagName("HydroID")

      'Get the field numbers for all fields
      iXSIDField = pBOTable.FindField(pXSIDField.Name)
      iBOIDField = pBOTable.FindField(pBOIDField.Name)
      iBOBegFracField = pBOTable.FindField(pBOBegFracField.Name)
      iBOEndFracField = pBOTable.FindField(pBOEndFracField.Name)
      iBOBegElevField = pBOTable.FindField(pBOBegElevField.Name)
      iBOEndElevField = pBOTable.FindField(pBOEndElevField.Name)
      iBOOldElevField = pBOTable.FindField(pBOOldElevField.Name)
      iXSHydroField = pXSLineFC.FindField(pXSHydroField.Name)
      iBOHydroField = pBlockedObsFC.FindField(pBOHydroField.Name)

      iTemp = MiscUtil.CheckHydroID(pBlockedObsFC, iBOHydroField)
      If iTemp <> 0 Then
        If iTemp = -99 Then
          lSolveError = 20003
          cSolveError = "HydroID for blocked obstruction features are invalid."
          GoTo ErrorHandler
        Else
          lSolveError = 20003
          cSolveError = "HydroID for blocked obstruction feature OID " & iTemp & " is null."
          GoTo ErrorHandler
        End If
      End If
      iTemp = MiscUtil.CheckHydroID(pXSLineFC, iXSHydroField)
      If iTemp <> 0 Then
        If iTemp = -99 Then
          lSolveError = 20003
          cSolveError = "HydroID for cross-section features are invalid."
          GoTo ErrorHandler
        Else
          lSolveError = 20003
          cSolveError = "HydroID for cross-section feature OID " & iTemp & " is null."
          GoTo ErrorHandler
        End If
      End If

      'Read the Old Elevation attribute from edit layer
      '**Load the existing values into string array
      If pHForm.chkElevation.Checked = True Then
        iTemp = pBOTable.RowCount(Nothing)
        If iTemp > 0 Then
          ReDim sUserElev(iTemp, 2)
          pBOTableCur = pBOTable.Search(Nothing, False)
          pRow = pBOTableCur.NextRow
          For j = 0 To iTemp - 1
            sElev = "" & pRow.Value(iBOOldElevField)
            sUserElev(j, 0) = pRow.Value(iBOIDField)
            sUserElev(j, 1) = pRow.Value(iXSIDField)
            sUserElev(j, 2) = sElev
            pRow = pBOTableCur.NextRow
          Next
          If Not pBOTableCur Is Nothing Then MiscUtil.ReleaseComObject(pBOTableCur) : pBOTableCur = Nothing
        End If
      End If

      '***** The Blocked Obstructions feature is now Intersected with the Terrain Layer to query the elevation of the
      '***** crossing point.  For the Blocked Positions table, store the XS ID, Blocked Obs ID, the fractional positions
      '***** of the crossing point measured from the upstream point of the cross-section.
      '***** Measure the begining station of the blocked obstruction relative to the upstream point of the XS line
      pBODataset = pBlockedObsFC
      pWorkspace = pBODataset.Workspace
      '***** Start Editing
      m_pEditor.StartEditing(pWorkspace)
      ' As in the single-surface worker, the table is emptied only after any user elevations have
      ' been copied into sUserElev above.
      pBOTable.DeleteSearchedRows(Nothing)
      pTrackCancel = New CancelTracker
      pStatusBar = m_pApp.StatusBar
      pStepProg = pStatusBar.ProgressBar
      pStepProg.Show()

      '***** Get the TerrainTiles Feature layer
      '**** Cross-section feature class APField Fields collection does not include TerrainTiles
      If GeoRasNetConfig.g_bIsTiledPrePro Then
        ' The tile layer and its TerrainTiles fields are requested by BlockedObsPositionsWp only
        ' in tiled mode, and this function is called only in that mode.
        Dim pTerrainTileLayer As ApLayer
        pTerrainTileLayer = cApLayers.GetApLayerByTagName("TerrainTiles")
        Dim pFeatureLayerT As IFeatureLayer
        pFeatureLayerT = pTerrainTileLayer.pLayer
        If Not pFeatureLayerT.Valid Then
          cSolveError = "Terrain Tile feature layer invalid."
          lSolveError = 20003
          GoTo ErrorHandler
        End If
        pTerrainFC = pFeatureLayerT.FeatureClass
        If pTerrainFC.FeatureCount(Nothing) = 0 Then
          lSolveError = 20003
          cSolveError = "No features found in terrain tile layer."
          GoTo ErrorHandler
        End If
        ' A single cursor walks the tile features in order; the loop below takes one feature from
        ' it per pass.
        pFeatureCurTile = pTerrainFC.Search(Nothing, False)
        Dim pApField2, pApField3 As ApField
        pApField2 = pTerrainTileLayer.Fields.GetApFieldByTagName("TileDirectory")
        iTerrainDirField = pTerrainFC.FindField(pApField2.Name)
        pApField3 = pTerrainTileLayer.Fields.GetApFieldByTagName("TileName")
        iTerrainNameField = pTerrainFC.FindField(pApField3.Name)
        pApField = pTerrainTileLayer.Fields.GetApFieldByTagName("TerrainType")
        iTerrainTypeField = pTerrainFC.FindField(pApField.Name)
        ' The tile count sets how many passes the loop makes, so it must match the number of rows
        ' the tile cursor returns.
        iNumSecs = pTerrainFC.FeatureCount(Nothing)
      Else
        iNumSecs = 1
      End If

      ' The progress range is the total number of obstructions, because each one is counted once
      ' through pColDone whichever tile handles it.
      iFeatCount = pBlockedObsFC.FeatureCount(Nothing)
      If iFeatCount > 0 Then
        pStepProg.MaxRange = iFeatCount
        pStepProg.MinRange = 0
        pStepProg.Message = "Extracting Blocked Obstruction positions..."
        pStepProg.StepValue = 1
        pStepProg.Position = 0
      End If

      i2nd = 0
      iCount2ndary = 0
      For i2nd = 0 To iNumSecs - 1
        '***** Define Terrain Surface
        pCurTileFeature = pFeatureCurTile.NextFeature
        cTerrainDir = pCurTileFeature.Value(iTerrainDirField)
        cTerrainName = pCurTileFeature.Value(iTerrainNameField)
        iTerrainType = pCurTileFeature.Value(iTerrainTypeField)
        '***** Define Terrain Surface, T/F Tin or Grid
        If iTerrainType = 0 Then
          ' Type 0 opens a grid through MiscUtil.GetRaster and uses its first band as a
          ' RasterSurface; any other value opens a TIN with dbUtil.OpenTin.
          pRaster = MiscUtil.GetRaster(cTerrainDir, cTerrainName)
          If pRaster Is Nothing Then
            lSolveError = 20000
            cSolveError = "Failed to open GRID at following location:" & vbLf & "Directory: " & cTerrainDir & vbLf & "Name: " & cTerrainName
            GoTo ErrorHandler
          End If
          Dim pRasterSurface As IRasterSurface
          pRasterSurface = New RasterSurface
          pRasterSurface.RasterBand = CType(pRaster, IRasterBandCollection).Item(0)    '** Use the RasterBand method to set the pRasterSurface object
          pSurface = pRasterSurface          '** Need an explicit cast for calling the GetElevation method
        Else
          ' The TIN is used through its IGeoDataset and ISurface interfaces, so GetElevation and
          ' IsVoidZ work as they do for a raster.
          pTin = dbUtil.OpenTin(cTerrainDir, cTerrainName)
          Dim pGeoDataset As IGeoDataset
          pGeoDataset = pTin
          pSurface = pGeoDataset
        End If

        '***** For each XS intersect the BlockedObs with Terrain surface
        '**** Collect all the BO that intersect with Terrain Tile
        pSpaFilter = New SpatialFilter
        With pSpaFilter
          ' The tile shape is the query geometry, and obstructions are searched on their own shape
          ' field name.
          .Geometry = pCurTileFeature.Shape
          ' The shape field name is taken from the obstruction class instead of the hard-coded name
          ' used for the cross-section search.
          .GeometryField = UCase(pBlockedObsFC.ShapeFieldName)
          .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
        End With

        ' With Contains and the tile as the query shape, only obstructions lying wholly inside
        ' this tile are returned. An obstruction that crosses a tile edge matches no tile, gets
        ' no rows and is counted as not converted after the loop. One lying inside two
        ' overlapping tiles is processed for the first only (pColDone holds the OIDs done).
        pFeatureCur1 = pBlockedObsFC.Search(pSpaFilter, False)
        pFeature1 = pFeatureCur1.NextFeature
        pCol2 = New dCollection

        Do While Not (pFeature1 Is Nothing)
          If Not pTrackCancel.Continue Then
            lSolveError = 20000
            cSolveError = "Operation cancelled by the user!"
            GoTo ErrorHandler
          End If
          ' The cursor is moved on before Continue Do; otherwise the same feature would be checked
          ' again without end.
          If pColDone.Contains(CStr(pFeature1.OID)) Then pFeature1 = pFeatureCur1.NextFeature : Continue Do
          pColDone.Add(pFeature1.OID, CStr(pFeature1.OID))

          If MiscUtil.IsDataNull(pFeature1, iBOHydroField) Then
            lSolveError = 20000
            cSolveError = vbCr & vbLf & "HydroID attribute is not populated " & vbCr & vbLf & "for Blocked Obstructions feature OID = " & pFeature1.OID
            GoTo ErrorHandler
          End If

          iCount2ndary = iCount2ndary + 1
          pStepProg.Step()
          pStepProg.Message = "Adding row to Blocked Obstructions table " & iCount2ndary & " ... Hit Esc to Cancel"

          'Using the Spatial Query, find all the intersecting cross-sections with the Blocked Obstructions feature
          pSpaFilter = New SpatialFilter
          With pSpaFilter
            '**** pSpaFilter does not allow the use of pPolyFeature.ShapeCopy so just link to the FC
            .Geometry = pFeature1.Shape
            .GeometryField = "SHAPE"
            .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
          End With
          ' In this function pFeatureCur holds the cut-line search and pFeatureCur1 the
          ' obstruction search, the reverse of BlockedObsPositionsWk.
          pFeatureCur = pXSLineFC.Search(pSpaFilter, False)
          iFeatCount = pXSLineFC.FeatureCount(pSpaFilter)
          pXSFeature = pFeatureCur.NextFeature
          'Get the intersection point of the current XS with the Blocked Obstructions feature.
          pXSTopoOp = pFeature1.Shape
          Do While Not (pXSFeature Is Nothing)
            If MiscUtil.IsDataNull(pXSFeature, iXSHydroField) Then
              lSolveError = 20000
              cSolveError = vbCr & vbLf & "HydroID attribute is not populated " & vbCr & vbLf & "for XS CutLine feature OID = " & pXSFeature.OID
              GoTo ErrorHandler
            End If
            ' From here the stretch building, sorting, midpoint test and row writing are the same
            ' as in BlockedObsPositionsWk, except that heights come from the current tile's
            ' surface.
            pXSPolyline = pXSFeature.Shape
            dTotLen = pXSPolyline.Length
            pCol2 = New ESRI.APWR.ApFramework.dCollection
            pXSPoint = New ESRI.ArcGIS.Geometry.Point
            pXSPolyline.QueryFromPoint(pXSPoint)
            dMaxDist = 0
            pCol2.Add(pXSPoint, CStr(dMaxDist))
            'Get the begining point of the XS
            pXSPoint = New ESRI.ArcGIS.Geometry.Point
            pXSPolyline.QueryToPoint(pXSPoint)
            dMaxDist = dTotLen
            pCol2.Add(pXSPoint, CStr(dMaxDist))
            'Get all the intersecting points of the XS with the BO
            'and then populate the collection with distance to add
            'into Blocked Position table as the feature is created
            pXSCollection = pXSTopoOp.Intersect(pXSFeature.Shape, esriGeometryDimension.esriGeometry0Dimension)
            For j = 0 To pXSCollection.GeometryCount - 1
              pXSPoint = pXSCollection.Geometry(j)
              pXSPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pXSPoint, False, pPoint, dMaxDist, dMinDist, lSide)
              pCol2.Add(pXSPoint, CStr(dMaxDist))
            Next

            'Sort the points by their distance along the cross-section
            iCount1st = pCol2.Count
            ReDim OrderedValueList(iCount1st - 1)
            ReDim OrderedIndexList(iCount1st - 1)
            j = 0
            dMaxDist = -1
            For Each oCol2ndKeys In pCol2.ReturnKeys
              OrderedValueList(j) = CDbl(oCol2ndKeys)
              OrderedIndexList(j) = j + 1
              j = j + 1
            Next
            Call SortAsc(OrderedValueList, OrderedIndexList, iCount1st)
            pCol1 = New Collection
            For j = 0 To iCount1st - 1
              pCol1.Add(pCol2.ReturnValues(OrderedIndexList(j)))
            Next j

            '** Blocked obs feature will be cut into multiple feature by the XS intersection points
            For j = 1 To pCol1.Count - 1
              'Add the feature only if the point lies within the blocked obstruction polygon
              dBegDist = OrderedValueList(j - 1)
              dEndDist = OrderedValueList(j)
              ' Example: with sorted distances 0, 30, 60 and 100, this is 45 for the middle
              ' stretch, and only stretches whose midpoint lies inside the polygon produce rows.
              dTmpDist = (OrderedValueList(j - 1) + OrderedValueList(j)) / 2
              pXSPoint = New ESRI.ArcGIS.Geometry.Point
              Call pXSPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, dTmpDist, False, pXSPoint)
              If IsWithin(pXSPoint, pFeature1) Then
                pXSPoint = pCol1.Item(j)
                dBlkElev = pSurface.GetElevation(pXSPoint)
                pXSPoint = pCol1.Item(j + 1)
                dXSElev = pSurface.GetElevation(pXSPoint)
                If pSurface.IsVoidZ(dBlkElev) Or pSurface.IsVoidZ(dXSElev) Then
                  lSolveError = 20003
                  cSolveError = "The intersection point is not located on terrain surface!" & vbCr & vbLf & "Blocked Obstructions OID = " & pFeature1.OID & vbCr & vbLf & "XS CutLine OID = " & vbCr & vbLf & pXSFeature.OID
                  GoTo ErrorHandler
                End If
                If Not MiscUtil.IsDataNull(pXSFeature, iXSHydroField) Then
                  XSHydroID = pXSFeature.Value(iXSHydroField)
                Else
                  cSolveError = "HydroID missing for XS cutline OID " & pXSFeature.OID
                  GoTo ErrorHandler
                End If
                If Not MiscUtil.IsDataNull(pFeature1, iBOHydroField) Then
                  BlkHydroID = pFeature1.Value(iBOHydroField)
                Else
                  cSolveError = "HydroID missing for blocked obstruction OID " & pFeature1.OID
                  GoTo ErrorHandler
                End If
                Fraction1 = dBegDist / dTotLen
                Fraction2 = dEndDist / dTotLen
                sElev = GetUserElevation(sUserElev, XSHydroID, BlkHydroID)
                If sElev <> "" Then
                  dUserElev = CDbl(sElev)
                  UserElevFlag = True
                Else
                  UserElevFlag = False
                End If
                pRow = pBOTable.CreateRow
                pRow.Value(iXSIDField) = XSHydroID
                pRow.Value(iBOIDField) = BlkHydroID
                pRow.Value(iBOBegFracField) = Fraction1
                pRow.Value(iBOEndFracField) = Fraction2
                pRow.Value(iBOBegElevField) = dBlkElev
                pRow.Value(iBOEndElevField) = dXSElev
                If UserElevFlag Then
                  pRow.Value(iBOOldElevField) = dUserElev
                End If
                pRow.Store()
              End If
            Next
            pXSFeature = pFeatureCur.NextFeature
          Loop
          If Not pFeatureCur Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur) : pFeatureCur = Nothing
          pFeature1 = pFeatureCur1.NextFeature
        Loop
        ' The obstruction cursor is released after each tile, because a new search is opened for
        ' the next tile.
        If Not pFeatureCur1 Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur1) : pFeatureCur1 = Nothing
      Next

      If Not pFeatureCur Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur) : pFeatureCur = Nothing
      If Not pFeatureCur1 Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur1) : pFeatureCur1 = Nothing

      ' The tile cursor is released only after all tiles are done, because the loop reads from it
      ' on every pass.
      If Not pFeatureCurTile Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCurTile) : pFeatureCurTile = Nothing
      ' The edits are saved before the shortfall check below, so a -99 result still leaves the
      ' rows that were written.
      m_pEditor.StopEditing(True)
      BlockedObsPositionsWk4TerrainTiles = Err.Number
      ' An obstruction in no single tile was not converted: the positions of the others are
      ' kept, and -99 makes the caller show m_errMsg.
      If iCount2ndary < pBlockedObsFC.FeatureCount(Nothing) Then
        BlockedObsPositionsWk4TerrainTiles = -99
        m_errMsg = "Failed to convert " & (pBlockedObsFC.FeatureCount(Nothing) - iCount2ndary) & " blocked obstruction features" & vbLf & _
        "You may have blocked obstructions intersecting multiple tiles." & vbLf & _
        "TelnoVik requires that each blocked obstruction be completely contained in single tile."
      End If
      pStepProg.Hide()

      Exit Function
ErrorHandler:
      GeoRasNetConfig.ApErrorHandler(20001, "BlockedObsPositionsWk", cSolveError)
ErrHand:
      If Not pFeatureCur Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur) : pFeatureCur = Nothing
      If Not pFeatureCur1 Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCur1) : pFeatureCur1 = Nothing

      If Not pFeatureCurTile Is Nothing Then MiscUtil.ReleaseComObject(pFeatureCurTile) : pFeatureCurTile = Nothing
      BlockedObsPositionsWk4TerrainTiles = Err.Number
      If Not pStepProg Is Nothing Then pStepProg.Hide()
      If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
        m_pEditor.StopEditing(False)
      End If

      If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
        If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
          sValue = Err.Description
          m_errMsg = sValue
        End If
      Else
        m_errMsg = Err.Number & ", " & Err.Description
      End If
    End Function

    ''' <summary>
    ''' Tests whether a point lies within the feature's polygon through IRelationalOperator; on
    ''' error it shows the error and returns False, so the stretch is skipped.
    ''' </summary>
    Private Function IsWithin(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal pPolyFeature As IFeature) As Boolean
        On Error GoTo ErrorHandler
        Dim pRelOpt As IRelationalOperator
        pRelOpt = pPoint
        IsWithin = pRelOpt.Within(pPolyFeature.Shape)
        Exit Function
ErrorHandler:
        MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, "IsWithin")
    End Function

    ''' <summary>
    ''' Exchange sort in ascending order on inValue, applying every swap to SrtIndex too so that
    ''' each value keeps its original position. Arrays are reference types, so changes made through
    ''' ByVal are seen by the caller. With values 0, 100, 30, 60 and indices 1, 2, 3, 4, the result
    ''' is 0, 30, 60, 100 and 1, 3, 4, 2.
    ''' </summary>
    Public Sub SortAsc(ByVal inValue() As Double, ByVal SrtIndex() As Integer, ByVal n As Integer)
        Dim inTmp, cr, inNext As Integer
        Dim ValCur As Double
        For cr = 0 To n - 1
            For inNext = cr + 1 To n - 1
                ' Only strictly greater values are swapped, so equal distances keep their order
                ' and n values take at most n(n-1)/2 comparisons.
                If inValue(cr) > inValue(inNext) Then
                    ValCur = inValue(cr)
                    inValue(cr) = inValue(inNext)
                    inValue(inNext) = ValCur
                    inTmp = SrtIndex(cr)
                    SrtIndex(cr) = SrtIndex(inNext)
                    SrtIndex(inNext) = inTmp
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Scans the whole table for a row whose two ID fields equal the given IDs and whose begin and
    ''' end fractions match after rounding to four decimals. It returns False when the table is
    ''' Nothing, when nothing matches, or when an error occurs.
    ''' </summary>
    Private Function DoesExist(ByVal pTable As ITable, ByVal iXSID2D As Integer, ByVal iIAID2D As Integer, ByVal iBegFrac As Integer, ByVal iEndFrac As Integer, ByVal lXSID2D As Integer, ByVal lIAID2D As Integer, ByVal dBegFrac As Double, ByVal dEndFrac As Double) As Boolean
        On Error GoTo ErrorHandler
        Dim pCur As ICursor
        Dim pRow As IRow
        If pTable Is Nothing Then
            DoesExist = False
            Exit Function
        End If
        Dim sVal As String
        Dim sBf, sEf, sEndFrac As String
        ' Fractions are compared as formatted strings, so values that round to the same four
        ' decimals, such as 0.30001 and 0.3, count as equal.
        sVal = FormatNumber(dBegFrac)
        sEndFrac = FormatNumber(dEndFrac)
        pCur = pTable.Search(Nothing, False)
        pRow = pCur.NextRow
        Do While Not pRow Is Nothing
            If Not MiscUtil.IsDataNull(pRow, iXSID2D) Then
                If pRow.Value(iXSID2D) = lXSID2D Then
                    If Not MiscUtil.IsDataNull(pRow, iIAID2D) Then
                        If pRow.Value(iIAID2D) = lIAID2D Then
                            If Not (MiscUtil.IsDataNull(pRow, iBegFrac)) Then
                                sBf = FormatNumber(pRow.Value(iBegFrac))
                                If sVal = sBf Then
                                    If Not (MiscUtil.IsDataNull(pRow, iEndFrac)) Then
                                        sEf = FormatNumber(pRow.Value(iEndFrac))
                                        If sEndFrac = sEf Then
                                            DoesExist = True
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            pRow = pCur.NextRow
        Loop
        DoesExist = False
        Exit Function
' The handler sets no value, so an error returns the Boolean default, False.
ErrorHandler:
    End Function
    ''' <summary>
    ''' Formats a Double with ArcGIS NumericFormat, left-aligned in width 15 and rounded to four
    ''' decimals, without a plus sign, thousands separator or zero padding; it returns "" if
    ''' formatting fails.
    ''' </summary>
    Private Function FormatNumber(ByVal dValue As Double) As String
        On Error GoTo ErrorHandler
        Dim pNumericFormat As INumericFormat
        pNumericFormat = New NumericFormat
        With pNumericFormat
            .AlignmentOption = esriNumericAlignmentEnum.esriAlignLeft
            .RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals
            .AlignmentWidth = 15
            ' With esriRoundNumberOfDecimals, this value is the number of decimals kept.
            .RoundingValue = 4
            .ShowPlusSign = False
            .UseSeparator = False
            .ZeroPad = False
        End With
        Dim pNumFmt As INumberFormat
        pNumFmt = pNumericFormat
        FormatNumber = pNumFmt.ValueToString(dValue)
        Exit Function
ErrorHandler:
        FormatNumber = ""
    End Function
    ''' <summary>
    ''' Returns the saved UserElev text for the pair (obstruction HydroID, cut-line HydroID), or ""
    ''' when there is no match, the saved value was null, or the array was never filled.
    ''' </summary>
    Private Function GetUserElevation(ByVal sUserElev(,) As String, ByVal lXSID2D As Integer, ByVal lIAID2D As Integer) As String
        On Error GoTo ErrorHandler
        GetUserElevation = ""
        Dim i As Integer
        Dim iItems As Integer
        ' ReDim gave the array one more row than was filled, so the search stops at UBound - 1; an
        ' unset array raises an error here, and the handler turns that into "".
        iItems = UBound(sUserElev, 1) - 1
        For i = 0 To iItems
            ' Column 0 holds BO2DID and is compared with the third argument; callers pass the
            ' obstruction HydroID there and the cut-line HydroID second.
            If sUserElev(i, 0) = CStr(lIAID2D) Then
                If sUserElev(i, 1) = CStr(lXSID2D) Then
                    GetUserElevation = sUserElev(i, 2)
                    Exit Function
                End If
            End If
        Next i
        Exit Function
ErrorHandler:
        GetUserElevation = ""
    End Function
End Class
