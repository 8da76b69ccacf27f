' Implements an ArcMap tool that, on click, builds cross-section cut lines perpendicular to stream
' centerlines and writes them into an XS cut line layer, after deleting that layer's existing
' features. OnClick checks that the document is saved and closes any open edit session. It then
' calls DrawXSLineWp, which uses frmCreateCross to pick the two layers and read the spacing and
' width. DrawXSlineWk validates the layers and the RiverCode field, gets the geometry from
' XSCutlines, and rewrites the cut line feature class inside one edit session. Errors pass through
' On Error labels and GeoRasNetConfig.g_oAppErr, where an error message of 20000 suppresses the
' dialog.
Imports System.IO

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports System.Diagnostics.Process
Imports ESRI.APWR.ApFramework

''' <summary>
''' The COM attribute exposes the tool under the three GUIDs below, and Reg/Unreg add or remove it
''' in the ArcMap commands category when the assembly is registered.
''' </summary>
<ComClass(clsToolDrawXS.ClassId, clsToolDrawXS.InterfaceId, clsToolDrawXS.EventsId)> _
Public Class clsToolDrawXS
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' Changing any of these GUIDs makes this a different COM class, so existing registrations and
    ''' toolbar placements would no longer find it.
    ''' </summary>
    Public Const ClassId As String = "20653D28-F735-436D-9A50-918D809E475B"
    Public Const InterfaceId As String = "306E3E69-8779-4D57-8CF0-7F6D4EBEB259"
    Public Const EventsId As String = "FBA77EE4-DBAA-4E91-B872-709D35207DAC"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)

    End Sub
#End Region

    ''' <summary>
    ''' m_pApp is set in OnCreate or Init and m_pMap in OnClick or Init; DeactivateTool and
    ''' DrawXSlineWk use both without checking, so one of those must have run first.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer

    Private m_ApConfig As ApConfig
    ''' <summary>
    ''' The dialog's txtInter and txtWidth boxes are read as the cut line spacing and width once
    ''' GetApLayersByWrapper returns.
    ''' </summary>
    Private m_pForm As frmCreateCross
    ''' <summary>
    ''' Created in OnClick and used by XSCutlines to derive the table name, so XSCutlines depends on
    ''' OnClick having run first.
    ''' </summary>
    Private m_pUtils As ApUtilsGen

    Private m_pActiveView As IActiveView
    Private m_sTitle As String

    Public Sub New()
        Try
            m_caption = "Construct XS Cut Line" 'localizable text
            m_category = "GeoRasNet" 'localizable text
            m_message = "Construct XS Cut Lines" 'localizable text 
            m_toolTip = "Construct XS Cut Lines" 'localizable text
            m_name = "Construct XS Cut Lines"  'unique id, non-localizable (e.g. "MyCategory_MyTool")
            m_helpID = 55
            m_helpFile = GeoRasNetConfig.g_sHelpFileName

            Dim frmResource As New frmResource
            ' The icon is the sixth image of frmResource's image list; MakeTransparent with no
            ' argument makes the colour of its lower-left pixel transparent.
            m_bitmap = frmResource.ImgPictures.Images(5)
            m_bitmap.MakeTransparent()
        Catch ex As Exception
            ' A failure here only shows a warning, so the tool is still created, possibly without
            ' its bitmap or help file.
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only ArcMap hooks are accepted; with any other hook m_pApp stays Nothing and
            ' OnClick's first use of it lands in its Catch block.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_pMXDoc = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
                Return
            End If
        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The configuration XML is loaded on every click, not only at creation.
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' prevent accidental click
            Dim bSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
              "Please save the ArcMap document before continuing.", _
              m_toolTip, False)

            If Not bSaved Then Exit Sub

            m_pEditor = ApConfigWork.Editor

            m_pUtils = New ApUtilsGen
            If Not GeoRasNetConfig.g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If
            ' The help topic comes from the framework configuration for the CreateCrossSection
            ' function and falls back to the tool caption when it is empty.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateCrossSection", _
                ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyText), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", _
                m_caption, m_sHelpTopic)

            m_sTitle = "Assign RiverCode/ReachCode"

            ' Any open edit session is closed, saving or discarding it as the user chooses, so
            ' that DrawXSlineWk can start its own session on the cut line workspace.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, m_sTitle) = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            m_pActiveView = m_pMXDoc.ActiveView
            ' Passing 1 makes DrawXSLineWp re-run Init and suppresses its success message box.
            Call DrawXSLineWp(1, m_pApp)

        Catch ex As Exception
            ApConfigBasic.ShowMsg(m_caption & " activation failure:" & vbCrLf & Me.GetType().ToString & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Cursor() As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The mouse handlers do nothing; all the work happens in OnClick.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Function Deactivate() As Boolean
        'If you want to control whether your tool deactivates... 
        Return True
    End Function

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        ITool_OnKeyDown(keyCode, Shift)
    End Sub

    Private Sub ITool_OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        ' Key code 27 is Escape; it only refreshes the focus map and leaves the tool active.
        If keyCode = 27 Then
            DeactivateTool()
        End If
    End Sub

    Private Sub DeactivateTool()
        Dim pActiveView As IActiveView
        pActiveView = CType(m_pMap, IActiveView)
        pActiveView.Refresh()
    End Sub

    ''' <summary>
    ''' Reloads the application, document, focus map and editor from the hook; any error is shown as
    ''' number and description rather than raised to the caller.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo errHandler
        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor

        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
        End If
        Exit Sub
errHandler:
        MsgBox(Err.Number & ", " & Err.Description)

    End Sub

    ''' <summary>
    ''' Gathers the two input layers and the spacing and width through frmCreateCross and hands them
    ''' to DrawXSlineWk. With isilent = 1 it refreshes state through Init and shows no success
    ''' message; with 0 it shows success or m_err. It returns Err.Number, which is 0 when no runtime
    ''' error was raised.
    ''' </summary>
    Public Function DrawXSLineWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer
        Const FUNC_NAME As String = "DrawXSLine"
        Const APLAYER_COUNT As Integer = 2

        Const MIN_PARAM_CNT As Integer = 9

        Const STR_BED_LINE As String = "Bed Line"
        Const STR_JPC_LINE As String = "Junction Pane"

        Dim sMsg As String
        Dim cApLayers As ApLayers
        Dim sErr As String

        Dim sTag As String
        On Error GoTo labelExit
        If isilent = 1 Then
            Init(pApp)
        End If
        ' The program manager is needed both for the layer lookup and for the dialog parameters
        ' below.
        If ApConfigWork.pApProgMgr Is Nothing Then
            sMsg = "ApFramework is not loaded, load the framework and try again!"
            MsgBox(sMsg)
            Exit Function
        End If

        Dim sLayers As String
        Dim sLayersType As String
        Dim layerAliases As String
        Dim sndParam As String
        Dim sndAliases As String
        Dim rvTag As String
        Dim rvLayers As String
        Dim rvAlias As String
        Dim stTag As String
        Dim stLayers As String

        ' These strings are parallel comma-separated lists with one entry per layer, the first for
        ' the cut lines and the second for the stream centerlines; the names in sLayers match the
        ' tags DrawXSlineWk later passes to GetApLayerByTagName.
        sLayers = "XSCutLines,Stream2d"
        sLayersType = "1,1"
        sndParam = "0,0"
        sndAliases = "0,0"
        rvTag = "3,3"
        rvLayers = ""
        rvAlias = ""

        stTag = "XSCutLines,River"
        stLayers = "XS Cut Lines,Stream Centerline"
        layerAliases = "XSCutLines, StreamCenterline"

        Dim apLayersArr As ArrayList = MiscUtil.Layers2ArrayList(sLayers, sLayersType, sndParam, sndAliases, rvTag, rvLayers, rvAlias, stTag, stLayers, layerAliases)

        Dim sCommand = "Create Cross Sections"
        ' Packs the command name, help file and topic, the focus map's element name and the
        ' configuration node for the layer-picking wrapper.
        Dim apParamsArr As ArrayList = MiscUtil.Params2ArrayList(sCommand, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 1, ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        Dim wParams As Collection
        wParams = New Collection
        Dim wc As Collection
        wc = Nothing

        m_pForm = New frmCreateCross
        m_pForm.FormHelpFile = GeoRasNetConfig.g_sHelpFileName
        m_pForm.FormHelpTopic = m_sHelpTopic
        m_pForm.GetApp = m_pApp
        Dim vDic As dCollection
        vDic = Nothing
        Dim arDic As dCollection
        ' As read below, the returned dictionary holds the matched ApLayers under key "0" and an
        ' ApError under key "1"; a Nothing result takes the cancel path.
        arDic = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, apLayersArr, apParamsArr, wParams, m_pForm, vDic)

        If arDic Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
        Else
            cApLayers = CType(arDic.GetValue("0"), ApLayers)
            If cApLayers Is Nothing Then
                sErr = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = CType(arDic.GetValue("1"), ApError)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' An ApError whose message is "20000" is treated as a quiet cancel, so no
                    ' dialog is shown.
                    If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                        sTag = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sTag & " " & sErr, MsgBoxStyle.OkOnly, sCommand)
                    End If
                End If
            Else
                ' The text is passed unparsed; DrawXSlineWk converts it with CDbl, so non-numeric
                ' input raises an error there.
                Dim sDist As String = m_pForm.txtInter.Text
                Dim sWidth As String = m_pForm.txtWidth.Text
                Dim lngError As Integer
                lngError = DrawXSlineWk(ApConfigWork.pApProgMgr, cApLayers, sDist, sWidth)
                ' A result of 20000 never shows a dialog, and the OnClick path (isilent = 1) shows
                ' none either way.
                If lngError <> 20000 Then
                    If isilent = 0 Then
                        If lngError = 0 Then
                            MsgBox("River and Reach attributes have been successfully assigned!", MsgBoxStyle.OkOnly, sCommand)
                        Else
                            MsgBox(m_err, MsgBoxStyle.OkOnly, sCommand)
                        End If
                    End If
                End If
            End If
            ' Both outcomes of the ApLayers check refresh the map and return here, so the lines
            ' below run only when arDic is Nothing or a runtime error jumps to labelExit.
            DeactivateTool()
            Return Err.Number

        End If

        ' Reports the cancel through the shared handler and then falls through into labelExit,
        ' which shows a second message.
        GeoRasNetConfig.ApErrorHandler(20001, "River/Reach Names", sErr)
labelExit:
        DrawXSLineWp = Err.Number
        ' A pending ApError whose message is not 20000 leads to showing Err.Description; with no
        ' ApError, the number and description are shown.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                sTag = Err.Description
                MsgBox(sTag, MsgBoxStyle.OkOnly, sCommand)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sCommand)
        End If

        Exit Function
    End Function

    ''' <summary>
    ''' Returns 0 on success and when the user declines deleting the existing cut lines, because
    ''' neither path assigns a result. On errors it returns lErrNum or Err.Number, set in labelExit.
    ''' </summary>
    Private Function DrawXSlineWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sDist As String, ByVal sWidth As String) As Integer
        Dim lErrNum As Integer
        On Error GoTo labelExit
        ' Applying mouse cursor (hour glass)
        Dim pMouseCursor As IMouseCursor
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
        End If

        Dim iApLayerCount As Integer
        Dim sErr As String
        Dim iApLayer As ApLayer
        If cApLayers Is Nothing Then
            lErrNum = 20003
            sErr = "Problem with the input layers,Operation cancelled!"
            GoTo labelError
        End If

        ' An empty layer collection is treated like a missing one, with code 20003.
        If cApLayers.Count = 0 Then
            lErrNum = 20003
            sErr = "Problem with input layers,Operation cancelled!"
            GoTo labelError
        End If


        Dim iFieldIndex As Integer
        Dim pRiverLayer As IFeatureLayer
        Dim pRiverFC As IFeatureClass
        Dim pFC As IFeatureCursor
        Dim pCutLinesLayer As IFeatureLayer
        Dim pCutLinesFC As IFeatureClass

        ' At debug level 1 or above, a listing of every matched layer is built into sErr; each
        ' later error path replaces that text.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each iApLayer In cApLayers.Values
                iApLayerCount = iApLayerCount + 1
                sErr = sErr & "Layer" & CStr(iApLayerCount) & "=" & iApLayer.TagName & vbCrLf
                sErr = sErr & iApLayer.ToString("  ") & vbCrLf
            Next

        End If

        ' The Stream2d layer supplies both the river geometry and, through its ApLayer fields, the
        ' RiverCode field definition.
        iApLayer = cApLayers.GetApLayerByTagName("Stream2d")

        pRiverLayer = CType(iApLayer.pLayer, IFeatureLayer)
        pRiverFC = pRiverLayer.FeatureClass

        pCutLinesLayer = CType(cApLayers.GetApLayerByTagName("XSCutLines").pLayer, IFeatureLayer)
        pCutLinesFC = pCutLinesLayer.FeatureClass

        ' Existing cut lines require confirmation, because every one of them is deleted further
        ' down; answering No leaves the layer untouched.
        If pCutLinesFC.FeatureCount(Nothing) > 0 Then
            Dim iResp As MsgBoxResult = MsgBox("Do you want to delete all XS cutline features?", MsgBoxStyle.YesNo, "Create Cross Sections")
            If iResp = MsgBoxResult.No Then
                Return 0
            End If
        End If

        Dim pApField As ApField
        ' The RiverCode tag is mapped to the real field name and then to an index in the river
        ' feature class; if either lookup fails the run is cancelled.
        pApField = iApLayer.Fields.GetApFieldByTagName("RiverCode")

        If pApField Is Nothing Then
            sErr = "Problem with the field definition, operation cancelled!"
            GoTo labelError
        End If

        iFieldIndex = pRiverFC.FindField(pApField.Name)

        If iFieldIndex < 0 Then
            sErr = "Problem with the field definition, Operation cancelled!"
            MsgBox(sErr, MsgBoxStyle.OkOnly, "DrawXSLine")
            GoTo labelError
        End If

        Dim pDataset As IDataset
        pDataset = CType(pRiverFC, IDataset)
        Dim pWorkspace As IWorkspace = pDataset.Workspace

        Dim dDist As Double, dWidth As Double
        ' CDbl follows the current culture, and text it cannot parse raises a runtime error that
        ' jumps to labelExit before any edit starts.
        dDist = CDbl(sDist)
        dWidth = CDbl(sWidth)

        Dim colArcs As Collection
        colArcs = XSCutlines(CType(pWorkspace, IFeatureWorkspace), pRiverLayer, iFieldIndex, dDist, dWidth)

        Dim pCutlineDataset As IDataset

        pCutlineDataset = CType(pCutLinesFC, IDataset)
        Dim pCutlineWorkspace As IWorkspace = pCutlineDataset.Workspace
        ' The edit session is saved at StopEditing(True) below, or discarded in labelExit if an
        ' error occurs after this point.
        m_pEditor.StartEditing(pCutlineWorkspace)
        ' Let's delete the existing xs cut line features before we go
        Dim pSet As ISet = New ESRI.ArcGIS.esriSystem.Set
        ' All existing features are collected into an ISet and the cursor is released before the
        ' set is passed to DeleteSet.
        pFC = pCutLinesFC.Search(Nothing, False)
        Dim pTmpFeature As IFeature

        pTmpFeature = pFC.NextFeature
        While Not pTmpFeature Is Nothing
            pSet.Add(pTmpFeature)
            pTmpFeature = pFC.NextFeature
        End While

        If Not pFC Is Nothing Then
            MiscUtil.ReleaseComObject(pFC)
            pFC = Nothing
        End If

        ' delete
        pSet.Reset()
        Dim pEdit As IFeatureEdit = CType(pSet.Next, IFeatureEdit)
        While Not pEdit Is Nothing
            pEdit.DeleteSet(pSet)
            pEdit = CType(pSet.Next, IFeatureEdit)
        End While

        ' creating new features

        Dim pNewFeature As IFeature
        Dim pPoly As IPolyline

        Dim i As Integer
        ' The Collection is 1-based; each polyline becomes one new feature with only its shape set
        ' and other attributes left at their defaults.
        For i = 1 To colArcs.Count
            pPoly = CType(colArcs.Item(i), IPolyline)
            pNewFeature = pCutLinesFC.CreateFeature
            pNewFeature.Shape = pPoly
            pNewFeature.Store()
        Next i

        Dim pMxApp As IMxApplication
        pMxApp = CType(m_pApp, IMxApplication)

        Dim pMxDoc As IMxDocument
        pMxDoc = CType(m_pApp.Document, IMxDocument)

        Dim pMap As IMap
        pMap = m_pMap

        Dim pFselect As IFeatureSelection
        pFselect = CType(pRiverLayer, IFeatureSelection)

        pFselect.Clear()

        m_pEditor.StopOperation("Stop Drawing XS Cut line")
        ' The deletions and new features are saved together in this single StopEditing call.
        m_pEditor.StopEditing(True)

        Dim pActiveView As IActiveView
        Dim pContentView As IContentsView

        pActiveView = CType(m_pMap, IActiveView)
        pContentView = m_pMXDoc.CurrentContentsView
        ' Refreshing the contents view and toggling the layer's visibility around two refreshes
        ' forces the cut line layer to redraw with its new features.
        pContentView.Refresh(1)

        pCutLinesLayer.Visible = False
        pActiveView.Refresh()
        pCutLinesLayer.Visible = True
        pActiveView.Refresh()

        ' Leaving here returns 0, since this path never assigns the function's value.
        Exit Function

' labelError reports a validation failure and then falls into the same cleanup that runtime errors
' reach through labelExit.
labelError:
        GeoRasNetConfig.ApErrorHandler(lErrNum, "DrawXSlineWk", sErr)
labelExit:
        If Not pFC Is Nothing Then
            MiscUtil.ReleaseComObject(pFC)
            pFC = Nothing
        End If

        ' If the handler left an ApError pending, the result is lErrNum; otherwise it is
        ' Err.Number, which is 0 when no runtime error occurred.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim sTag As String = Err.Description
            End If
            DrawXSlineWk = lErrNum
        Else
            DrawXSlineWk = Err.Number
        End If

        ' A session still open here means an error happened between StartEditing and the save, so
        ' discarding it keeps the cut line layer's previous features.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If
        ' Clearing the shared error keeps a later run from seeing a stale ApError.
        GeoRasNetConfig.g_oAppErr = Nothing

        'Reset at the end
        Dim pFselect1 As IFeatureSelection
        pFselect1 = CType(pRiverLayer, IFeatureSelection)
        pFselect1.Clear()

        Exit Function
    End Function

    ''' <summary>
    ''' For each distinct value of the key field, merges that river's features into one polyline and
    ''' places a cut line of length dWidth, centred on the river, every dDist along it. Returns the
    ''' lines as a Collection of polylines; on error it shows the message and returns Nothing.
    ''' </summary>
    Private Function XSCutlines(ByVal pFWS As IFeatureWorkspace, ByVal StreamFL As IFeatureLayer, ByVal intIndexOfRiverCode As Integer, ByVal dDist As Double, ByVal dWidth As Double) As Collection
        Dim pStreamFC As IFeatureClass
        Dim pFeature As IFeatureCursor
        Dim pArcFeature As IFeature
        Dim pSC As ISegmentCollection
        Dim pPolycurve As IPolycurve
        Dim pPoint As IPoint
        Dim pField As IField
        Dim pSpatialReference As ISpatialReference
        Dim sKeyField As String
        Dim pRivereachvalue As ICursor
        Dim pQueryDef As IQueryDef
        Dim pRow As IRow
        Dim pFilter As IQueryFilter
        Dim sRiverReach As String
        Dim pSE As IEnumSegment
        Dim pSeg As ISegment
        Dim iPartIndex As Integer
        Dim iSegmentIndex As Integer
        On Error GoTo errHandler
        Dim col As New Collection

        pStreamFC = StreamFL.FeatureClass
        pField = pStreamFC.Fields.Field(intIndexOfRiverCode)
        sKeyField = pField.Name

        Dim sTempTableName, sTableName As String

        sTableName = pStreamFC.AliasName

        ' The query table name is the base name derived from the feature class alias, and it must
        ' be resolvable in the given feature workspace.
        sTempTableName = m_pUtils.GetLayerBaseName(sTableName)

        ' find distinct the rivercode, reachcode
        pQueryDef = pFWS.CreateQueryDef
        With pQueryDef
            .Tables = sTempTableName
            ' DISTINCT on the key field yields one row per river code, whose value is read from
            ' column 0.
            .SubFields = "DISTINCT(" & sKeyField & ")"
            pRivereachvalue = .Evaluate
        End With

        pRow = pRivereachvalue.NextRow
        ' add the code for drawing the lines
        Do Until pRow Is Nothing
            ' Concatenating with "" turns a null code into an empty string instead of failing.
            sRiverReach = "" & pRow.Value(0)

            pFilter = New QueryFilter
            ' Single quotes are doubled so that a code such as A'B becomes the valid literal
            ' 'A''B'.
            pFilter.WhereClause = sKeyField & "='" & Replace(sRiverReach, "'", "''") & "'"
            pFeature = pStreamFC.Search(pFilter, False)

            ' The shapes are unioned into a polyline that starts empty; because each Union returns
            ' a new geometry, the topological operator is re-pointed at the latest result on every
            ' pass.
            pPolycurve = New Polyline
            pArcFeature = pFeature.NextFeature

            Dim pTmpPolyline As IPolycurve
            Dim pTopoOp As ITopologicalOperator

            pTopoOp = CType(pPolycurve, ITopologicalOperator)



            Do Until pArcFeature Is Nothing
                pTmpPolyline = CType(pArcFeature.Shape, IPolycurve)
                ' The spatial reference of the last feature read is assigned to every cut line
                ' made for this river.
                pSpatialReference = pArcFeature.Shape.SpatialReference
                pPolycurve = CType(pTopoOp.Union(pTmpPolyline), IPolycurve)
                pTopoOp = CType(pPolycurve, ITopologicalOperator)
                pArcFeature = pFeature.NextFeature
            Loop
            If Not pFeature Is Nothing Then
                MiscUtil.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If

            Dim d As Integer
            d = 1
            ' Reversing the merged line means station distances are measured from its former end
            ' point.
            pPolycurve.ReverseOrientation()
            ' Stations fall at dDist, 2·dDist and so on while they do not pass the length: for
            ' example, length 1050 and dDist 100 give 10 stations from 100 to 1000, and none at 0.
            While d * dDist <= pPolycurve.Length
                pPoint = New Point
                pPolycurve.QueryPoint(esriSegmentExtension.esriNoExtension, d * dDist, False, pPoint)

                Dim pLine1 As ILine
                Dim pLine2 As ILine
                pLine1 = New Line
                ' pLine1 is a tangent of length dWidth/2 that starts at the station point.
                pPolycurve.QueryTangent(esriSegmentExtension.esriNoExtension, d * dDist, False, dWidth / 2, pLine1)
                Dim pP As IPoint
                pP = New Point
                pP.X = pPoint.X
                pP.Y = pPoint.Y
                pSC = CType(pPolycurve, ISegmentCollection)
                pSE = pSC.EnumSegments
                pSE.Next(pSeg, iPartIndex, iSegmentIndex)

                pLine2 = New Line
                ' The normal taken at the tangent's start runs dWidth/2 from the station out to
                ' one side of the river.
                pLine1.QueryNormal(esriSegmentExtension.esriNoExtension, 0, False, dWidth / 2, pLine2)
                Dim OutLine As New Polyline
                ' The line runs from the normal's far end to the station, and its end is then
                ' mirrored through the station: with the station at (0,0), a normal end at (0,50)
                ' and width 100, the new end is (0,-50), giving a 100-unit line centred on the
                ' river.
                OutLine.FromPoint = pLine2.ToPoint
                OutLine.ToPoint = pLine2.FromPoint
                Dim oPoint As IPoint
                oPoint = New Point
                oPoint.X = OutLine.ToPoint.X + (OutLine.ToPoint.X - OutLine.FromPoint.X)
                oPoint.Y = OutLine.ToPoint.Y + (OutLine.ToPoint.Y - OutLine.FromPoint.Y)
                OutLine.ToPoint = oPoint

                OutLine.SpatialReference = pSpatialReference
                col.Add(OutLine)
                d += 1
            End While

            pRow = pRivereachvalue.NextRow
        Loop

        Return col

' After releasing the cursor and showing the error, the function returns Nothing, and
' DrawXSlineWk's use of colArcs then raises an error that its labelExit handles.
errHandler:
        If Not pFeature Is Nothing Then
            MiscUtil.ReleaseComObject(pFeature)
            pFeature = Nothing
        End If
        MsgBox(Err.Description)
    End Function

End Class
