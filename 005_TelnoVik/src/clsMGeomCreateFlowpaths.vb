' An ArcMap command that builds a flow-path line layer through the framework's layer wrapper and
' can fill it with copies of stream centerline shapes. OnCreate keeps the application hook.
' OnClick reloads the XML configuration, requires a saved document, works out the help topic and
' calls CreateFlowPathsWp. That method asks whether stream shapes should be copied, builds
' parallel comma-separated layer and field descriptions, passes them to the wrapper and hands the
' returned layers to CreateFlowPathsWk, which sets the flowpath symbol and copies features inside
' an edit session. The user's answer is kept in m_VBMsg and read again by CreateFlowPathsWk, so
' the two must run in that order.
Option Strict Off
Option Explicit On

Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

<ComClass(clsMGeomCreateFlowpaths.ClassId, clsMGeomCreateFlowpaths.InterfaceId, clsMGeomCreateFlowpaths.EventsId)> _
Public Class clsMGeomCreateFlowpaths
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed COM identities used by the ComClass attribute above; changing them makes COM register
    ''' the command as a different class.
    ''' </summary>
    Public Const ClassId As String = "232E5FB8-1D16-4AFB-BFFB-A66900894551"
    Public Const InterfaceId As String = "37894064-E03A-436E-B3C9-B40627C84639"
    Public Const EventsId As String = "C0CE98B0-2798-4F1F-9A20-F9B51E444589"
#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application; OnClick,
    ''' CreateFlowPathsWk and IsLayerInMapWp all dereference it.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Message text filled by CreateFlowPathsWk and shown by CreateFlowPathsWp when it reports the
    ''' result code.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    ''' <summary>
    ''' The answer to the copy prompt. CreateFlowPathsWp sets it, and CreateFlowPathsWk reads it to
    ''' decide whether to copy stream features, so it carries state between the two calls.
    ''' </summary>
    Private m_VBMsg As MsgBoxResult

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        ' Adds the class to the ArcMap commands component category, so it is listed among the
        ' commands that can be added to the ArcMap interface.
        MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ' Removes the class from the ArcMap commands category when the assembly is unregistered.
        MxCommands.Unregister(regKey)

    End Sub
#End Region


    Public Sub New()
        MyBase.New()

        Try

            'Set the properties of the ApCommand

            m_caption = "Flow Path Centerlines"
            ' The category groups this command with the other GeoRasNet commands in the ArcMap
            ' command list.
            m_category = "GeoRasNet"
            m_message = "Flow Path Centerlines"
            m_toolTip = "Flow Path Centerlines"
            m_name = "Flow Path Centerlines"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")

        Finally

        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ' Any other kind of hook leaves m_pApp as Nothing, and a later click then fails inside
            ' OnClick's Try block.
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                ' Read from XML File
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally

        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try

            ' Get Xml Config File at onclick event
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            ' The document and map are read again on each click because the user can open another
            ' document after OnCreate has run.
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' If the ArcMap document hasn't been saved return immediately
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                                   "Please save the ArcMap document before continuing.", _
                                   m_toolTip, False) Then
                Exit Sub
            End If
            ' Is this to see whether the config file been loaded ??

            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")
                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")
            End If

            m_pEditor = ApConfigWork.Editor()

            ' Without the framework manager there is nowhere to look up the help topic or build
            ' layers, so the click ends without a message.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                           "CreateFlowPathCenterlines", _
                                            ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apkHelpTopicAdvancedEditingTool), "", "")

            ' When no help topic is configured for CreateFlowPathLayers, the caption "Flow Path
            ' Centerlines" is used as the topic.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' An argument of 0 means the result message boxes are shown.
            CreateFlowPathsWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally

        End Try
    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled; the checks for a saved document and a loaded framework happen in
            ' OnClick.
            Return True
        End Get
    End Property


    Private Sub CreateFlowPathsWp(ByVal isilent As Integer)

        Dim sTitle As String
        Dim sType As String, sLayerNames As String
        Dim sFieldNames As String, sRequiredYN As String, sDefaultValues As String
        Dim sSizeWidths As String, sPrecisions As String, sFieldTypes As String
        Dim sFieldAliases As String, sScales As String
        Dim sMsg As String

        Try

            If ApConfigWork.pApProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' The copy prompt is offered only when IsLayerInMapWp returns True for the Stream2d
            ' tag; otherwise the answer is forced to No, and only the flowpath layer is built.
            If IsLayerInMapWp("Stream2d") Then
                m_VBMsg = MsgBox("The stream centerline is defined." & Chr(13) & _
                    Chr(10) & "Do you want to copy the existing stream" & Chr(13) & _
                    Chr(10) & "centerline shapes into the flowpath layer?", _
                    MsgBoxStyle.YesNoCancel, _
                    "Create Flowpath Layer")
            Else
                m_VBMsg = MsgBoxResult.No
            End If


            If m_VBMsg = MsgBoxResult.Yes Then
                ' Each description string has one comma-separated entry per layer, in the order of
                ' sLayerNames. For Yes there are two entries, so "Flowpaths,Stream2d" pairs with
                ' types "0,1" and scales "8,0".
                sLayerNames = "Flowpaths" & "," & "Stream2d"

                sType = "0" & "," & "1"
                sScales = "8" & "," & "0"

            ElseIf m_VBMsg = MsgBoxResult.No Then
                sLayerNames = "Flowpaths"

                sType = "0"
                sScales = "8"

            ElseIf m_VBMsg = MsgBoxResult.Cancel Then
                ' Cancel returns before any layer is created or changed.
                Exit Sub
            End If


            If m_VBMsg = MsgBoxResult.Yes Then
                sRequiredYN = "0" & "," & "0"
                sSizeWidths = "3" & "," & "3"
                sDefaultValues = "1" & "," & "1"
                sPrecisions = "False" & "," & "false"
                sFieldNames = "Flowpaths" & "," & "River"
                sFieldAliases = "Flow Paths" & ", " & "Stream Centerline"
                ' sFieldTypes is empty in the Yes case, while the No case below sets it to
                ' "Flowpaths,StreamCenterline".
                sFieldTypes = ""
            ElseIf m_VBMsg = MsgBoxResult.No Then

                sRequiredYN = "0"
                sSizeWidths = "3"
                sDefaultValues = "1"
                sPrecisions = "False"
                sFieldNames = "Flowpaths"
                sFieldAliases = "Flow Paths"
                sFieldTypes = "Flowpaths,StreamCenterline"

            ElseIf m_VBMsg = MsgBoxResult.Cancel Then
                Exit Sub
            End If

            Dim args As ArrayList
            'layer names to process
            Dim themeNameArray As ArrayList

            ' Packs the parallel description strings into the list of themes that the wrapper
            ' resolves or creates.
            themeNameArray = MiscUtil.Layers2ArrayList(sLayerNames, sType, _
                    sScales, sRequiredYN, sSizeWidths, sDefaultValues, _
                    sPrecisions, sFieldNames, sFieldAliases, sFieldTypes)


            Dim sCurrentMap As String, sMultiBuffer As String

            sTitle = "Create Flow Paths"
            sCurrentMap = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
            ' The number 0 is stored as the string "0" through implicit conversion, which Option
            ' Strict Off allows.
            sMultiBuffer = 0

            ' Bundles the dialog title, help file, help topic, multi-buffer flag, current map name
            ' and configuration node for the wrapper.
            args = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, _
                m_sHelpTopic, sMultiBuffer, sCurrentMap, ApConfig.ConfigNodeName(""))

            Dim argsLayerSchema As Collection
            argsLayerSchema = New Collection
            With argsLayerSchema
                ' One comma-separated schema entry that describes the LineType field on the
                ' Flowpaths layer; CreateFlowPathsWk later looks up that field by the tag
                ' LineType.
                .Add("Flowpaths, LineType, 0, 4, 7, 0, 0, LineType, LineType, LineType")
            End With

            Dim apLayers_result As dCollection

            ' The returned collection holds the resolved ApLayers at index 0 and an error object
            ' at index 1.
            apLayers_result = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, themeNameArray, _
                args, argsLayerSchema, Nothing, Nothing)

            If apLayers_result Is Nothing Then
                sMsg = "Problem with input themes. Operation cancelled!"
                MsgBox(sMsg, MsgBoxStyle.OkOnly, Title:=sTitle)
                Exit Sub
            End If

            Dim theApLayers As ApLayers
            theApLayers = apLayers_result.GetValue(0)

            ' An error whose message is "20000" closes the operation without a message box; any
            ' other error is shown together with Err.Description.
            If theApLayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = apLayers_result.GetValue(1)

                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    If Not (GeoRasNetConfig.g_oAppErr.Message = "20000") Then
                        Dim sErr As String
                        sErr = Err.Description
                        MsgBox(sErr & Chr(32) & sMsg, _
                               MsgBoxStyle.OkOnly, Title:=sTitle)
                    End If
                End If
                Exit Sub
            End If

            Dim ilResult As Integer

            ilResult = CreateFlowPathsWk(ApConfigWork.pApProgMgr, theApLayers, sTitle)

            ' Each result maps to one message. 0 means success. -99 means the layer was
            ' created but no stream shapes were copied, and m_err explains why. Any other
            ' value except 20000 is reported as an error with m_err, and 20000 shows nothing.
            If ilResult <> 20000 Then
                If isilent = 0 Then
                    If ilResult = 0 Then
                        MsgBox("Flow Path layer created successfully!", MsgBoxStyle.OkOnly, Title:=sTitle)
                    ElseIf ilResult = -99 Then
                        MsgBox(m_err & Chr(10) & "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, Title:=sTitle)
                    Else
                        MsgBox("Error occurred while creating Flow Path layer!" & Chr(10) & m_err, MsgBoxStyle.OkOnly, Title:=sTitle)
                    End If

                End If
            End If

        Catch ex As Exception
            ' Any exception in the setup is shown to the user, and the command ends without a
            ' result message.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Title:=sTitle)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 on success, -99 when there were no stream features to copy, and -1 on bad
    ''' input, cancellation or an error. m_err holds the text shown to the user.
    ''' </summary>
    Private Function CreateFlowPathsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        Dim theCursor As IMouseCursor, sMsg As String, theStepProg As IStepProgressor

        Try

            ' The wait cursor is created only when debugging is off, and the later SetCursor call
            ' checks the same flag.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                theCursor = New MouseCursorClass()
            End If

            Dim lErr As Integer

            ' Both a missing and an empty layer set return -1 with the message in m_err, before
            ' any layer is touched.
            If cApLayers Is Nothing Then
                lErr = 20003
                sMsg = "Problem with the input layers,Operation cancelled!"

                m_err = sMsg
                CreateFlowPathsWk = -1
                Exit Function
            End If

            If cApLayers.Count = 0 Then
                lErr = 20003
                sMsg = "Problem with input layers,Operation cancelled!"

                m_err = sMsg
                CreateFlowPathsWk = -1
                Exit Function
            End If

            Dim theStatusBar As IStatusBar
            Dim theApLayer As ApLayer, agsFeatureLayer As IFeatureLayer
            Dim agsFeatureClass As IFeatureClass, agsGeoLayer As IGeoFeatureLayer
            Dim pColor As IColor, pLineSymbol As ILineSymbol, pRenderer As ISimpleRenderer
            ' The flowpath layer is found by its tag. Its renderer is cast to ISimpleRenderer, so
            ' a layer drawn with another renderer type throws, and the Catch block returns -1.
            theApLayer = cApLayers.GetApLayerByTagName("Flowpaths")
            agsFeatureLayer = theApLayer.pLayer
            agsFeatureClass = agsFeatureLayer.FeatureClass
            agsGeoLayer = agsFeatureLayer

            ' The layer is drawn as a blue line one point wide, and the table of contents and view
            ' are refreshed so the new symbol shows before any copying starts.
            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 0, 255)
            pLineSymbol = New SimpleLineSymbol
            pLineSymbol.Color = pColor
            pLineSymbol.Width = 1
            pRenderer = agsGeoLayer.Renderer
            pRenderer.Symbol = pLineSymbol
            ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
            ' Only a Yes answer reaches this block, because Cancel has already returned. When the
            ' answer was No, the block is skipped and the function returns its default value of 0,
            ' which the caller reports as success.
            If Not m_VBMsg = MsgBoxResult.No Then
                Dim theApLayerR As ApLayer
                Dim agsFeatureLayerR As IFeatureLayer
                Dim agsFeatureClassR As IFeatureClass
                Dim theApField As ApField
                Dim iFieldIdxRiver As Integer
                theApLayerR = cApLayers.GetApLayerByTagName("Stream2d")
                agsFeatureLayerR = theApLayerR.pLayer
                agsFeatureClassR = agsFeatureLayerR.FeatureClass
                ' The flowpath field to fill is found through the ApField tagged LineType; every
                ' copied feature gets the value "Channel" in it.
                theApField = theApLayer.Fields.GetApFieldByTagName("LineType")
                iFieldIdxRiver = agsFeatureClass.FindField(theApField.Name)
                theStatusBar = m_pApp.StatusBar()
                theStepProg = theStatusBar.ProgressBar
                theStepProg.Show()
                Dim featCur As IFeatureCursor, feat As IFeature, pfeat As IFeature
                Dim iFeatCount As Integer, i As Integer
                iFeatCount = agsFeatureClassR.FeatureCount(Nothing)
                iFeatCount = agsFeatureClassR.FeatureCount(Nothing)

                ' An empty stream layer leaves the new flowpath layer empty and returns -99, so
                ' the caller asks the user to digitize the features.
                If iFeatCount = 0 Then
                    m_err = "Flowpath layer created successfully. No river feature" & vbLf & "was copied because river layer has no feature."
                    m_pApp.StatusBar().Message(0) = ""
                    theStepProg.Hide()
                    CreateFlowPathsWk = -99
                    Exit Function
                ElseIf iFeatCount > 0 Then
                    ' The progressor range follows the feature count. For example, 25 stream
                    ' features give a range of 0 to 25, and each loop pass steps it forward by 1.
                    theStepProg.MaxRange = iFeatCount
                    theStepProg.MinRange = 0
                    theStepProg.Message = "Copying stream centerline to flowpath..."
                    theStepProg.StepValue = 1
                    theStepProg.Position = 0
                End If

                If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                    theCursor.SetCursor(2)
                End If
                m_pApp.StatusBar().Message(0) = "Copying stream centerline to flowpath..."

                Dim workspace As IWorkspace, dataset As IDataset
                dataset = agsFeatureClass
                workspace = dataset.Workspace
                ' The session is opened on the flowpath class's workspace. The flowpath features
                ' are stored inside this session and saved by StopEditing(True).
                m_pEditor.StartEditing(workspace)

                Dim TCancel As ITrackCancel
                ' The tracker is checked once per feature. When Continue returns False, the
                ' StopEditing(False) call below discards every feature copied so far and the
                ' function returns -1.
                TCancel = New CancelTracker
                ' A non-recycling cursor with no filter visits every stream feature.
                featCur = agsFeatureClassR.Search(Nothing, False)
                pfeat = featCur.NextFeature
                i = 0
                Do Until pfeat Is Nothing
                    i = i + 1
                    theStepProg.Step()
                    theStepProg.Message = "Copying stream centerline to flowpath" & CStr(i) & " ... Hit Esc to Cancel"
                    If Not TCancel.Continue() Then
                        lErr = 20000
                        sMsg = "Operation cancelled by the user!"
                        m_err = sMsg
                        CreateFlowPathsWk = -1
                        theStepProg.Hide()
                        m_pEditor.StopEditing(False)
                        Exit Function
                    End If
                    ' ShapeCopy gives each new flowpath feature its own copy of the stream
                    ' geometry.
                    feat = agsFeatureClass.CreateFeature
                    feat.Shape = pfeat.ShapeCopy
                    feat.Value(iFieldIdxRiver) = "Channel"
                    feat.Store()
                    pfeat = featCur.NextFeature
                Loop
                feat = Nothing
                ' Saving the edits here commits all copied features at once.
                m_pEditor.StopEditing(True)
                m_err = sMsg
                CreateFlowPathsWk = 0
            End If
        Catch ex As Exception
            ' The progressor is hidden only if the copy block had already obtained it.
            If Not theStepProg Is Nothing Then theStepProg.Hide()
            ' Edits are discarded only while an edit session is active; -1 and the error text are
            ' returned either way.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                m_pEditor.StopEditing(False)
            End If
            ' The message joins any earlier context text with the exception message on separate
            ' lines.
            m_err = sMsg + System.Environment.NewLine + ex.Message
            CreateFlowPathsWk = -1
        End Try

    End Function

    ''' <summary>
    ''' Returns True whenever the tag is defined among the configured ApLayers of the current
    ''' configuration node. FindCandidateLayersInMap is called, but its result does not change the
    ''' return value.
    ''' </summary>
    Public Function IsLayerInMapWp(ByVal sLayerTagName As String) As Boolean

        Dim sSearchString As String, sCurrentMap As String
        Dim pMxDoc As IMxDocument
        Dim sTitle As String

        Try

            sCurrentMap = ApConfigWork.pApProgMgr.GetElementName(m_pMap)
            ' XPath to every ApLayer definition under the MapViews of the active configuration
            ' node, searched by its TagName attribute.
            sSearchString = "//FrameworkConfig/" & ApConfig.ConfigNodeName("") & "/MapViews/MapView" & _
                    "/ApLayers/ApLayer"

            pMxDoc = m_pApp.Document()
            sTitle = "Create Flowpath Layer"

            'See if the Editing Layers have been set-up and defined
            Dim oApLayer As ApLayer, agsLayer As ESRI.ArcGIS.Carto.ILayer
            oApLayer = ApConfigWork.pApProgMgr.GetApLayerByTagName(sLayerTagName, _
                                                   "TagName", sSearchString)
            If oApLayer Is Nothing Then

                Return False
            Else
                'Get the defined layer, then look for it in this map

                Dim cApLayers As New ApLayers
                Dim sLayerName As String

                sLayerName = oApLayer.Name
                cApLayers = oApLayer.FindCandidateLayersInMap(pMxDoc.FocusMap)
            End If

            Return True
        Catch ex As Exception
            ' On any error the message is shown and False is returned, so CreateFlowPathsWp then
            ' builds only the flowpath layer.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Title:="GARNEMEX-GeoRAS")
            Return False
        End Try
    End Function
End Class
