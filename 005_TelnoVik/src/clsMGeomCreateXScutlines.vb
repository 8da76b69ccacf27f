' Provides an ArcMap command that prepares a cross-sectional cut line layer. On click it loads the
' XML configuration and requires the document to be saved. It then asks the framework wrapper for
' the XSCutLines layer, described by ten fields, and gives that layer a green line renderer.
' OnCreate stores the application and document, and OnClick refreshes them and the focus map
' before calling CreateXSCutLinesWp, which builds the request lists and hands the resulting layer
' set to CreateXSCutLinesWk. Results travel as numeric codes: the worker returns Err.Number, where
' 0 means success and 20000 suppresses the result messages.
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApFramework
''' <summary>
''' The three GUID constants below give the COM class, interface and events identity; changing them
''' makes ArcMap see a new, unregistered command.
''' </summary>
<ComClass(clsMGeomCreateXScutlines.ClassId, clsMGeomCreateXScutlines.InterfaceId, _
clsMGeomCreateXScutlines.EventsId)> _
Public Class clsMGeomCreateXScutlines
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "933346F3-08AE-42DD-A565-93C6C6AED68F"
    Public Const InterfaceId As String = "E2F2F1E2-4019-4BDF-AB03-EDD2CA82FAB7"
    Public Const EventsId As String = "3E3167A7-913A-4C1B-9BAF-D8E64BBE81C5"
#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Int32
    Private m_ApConfig As ApConfig

#Region "Component Category Registration"
    ''' <summary>
    ''' Called during COM registration to add the class to the ArcMap commands component category,
    ''' which is how ArcMap finds it; Unreg removes it again.
    ''' </summary>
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
    ''' Caption, category, message, tooltip and name are the BaseCommand fields ArcMap reads for
    ''' display; m_caption is also the fallback help topic in OnClick.
    ''' </summary>
    Public Sub New()
        Try
            Me.m_caption = "XS Cut Lines"
            'This is so we do not have to localized everything, categories should be localized!!!
            Me.m_category = "GeoRasNet"  'localizable text
            Me.m_message = "XS Cut Lines"   'localizable text
            Me.m_toolTip = "XS Cut Lines"   'localizable text
            Me.m_name = "XS Cut Lines"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")             
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

#Region "override members"
    ''' <summary>
    ''' Only an IMxApplication hook is stored; in any other host m_pApp stays Nothing, and OnClick's
    ''' read of m_pApp.Document raises an error that its Catch reports.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                ' initialize export configuration
                Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' initialize export configuration only if not initialized already
            Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            ' Document and focus map are read again on every click, since the open document or
            ' active data frame can change after OnCreate.
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            'Check if document has made some changes and asks to save these changes before continuing
            Dim bOK As Boolean
            ' Nothing below runs unless IsDocumentSaved returns True, so an unsaved document ends
            ' the click without touching any layer.
            bOK = apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                    "Please save the ArcMap document before continuing.", _
                     m_toolTip, _
                     False)
            If bOK = True Then
                ' Set Progress wizard configuration (retrieve XML configuration)
                If GeoRasNetConfig.g_bXmlLoaded = False Then
                    GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
                End If

                If pApProgMgr Is Nothing Then
                Else

                    ' Set help topic for exported geometry
                    m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateXSCutLines", pApProgMgr.GetResString(ApKeyConstants.apConfigHelpTopic), "", "")
                    ' An empty configured topic falls back to the caption, e.g. an empty result
                    ' gives the topic "XS Cut Lines".
                    m_sHelpTopic = IIf(m_sHelpTopic = "", Me.m_caption, m_sHelpTopic)

                    ' Passing 0 means not silent, so the success or error box after the worker
                    ' runs is shown.
                    CreateXSCutLinesWp(0)
                End If

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Builds the request for the framework: one tag description for the XSCutLines layer, the run
    ''' parameters and the field list; then asks for matching layers and passes them to the worker.
    ''' A non-zero isilent hides the final success or error box.
    ''' </summary>
    Private Sub CreateXSCutLinesWp(isilent As Integer)
        ' Create cross-sectional cut lines layer
        On Error GoTo errHandler

        If pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        ' load input layers from Wrapper xml configuration file
        Dim strTagNames As String
        Dim strTagDataTypes, strTagFieldNames As String
        Dim strTagSelectable As String
        Dim strTypeNames As String
        Dim strTypeDescriptions As String
        Dim strClassIDs As String
        Dim lTagDataTypes As String
        Dim lTagSelectable As String
        Dim lTagVisible As String

        ' The worker looks up the layer by this same literal tag, and every field string below
        ' begins with it, so the three must be kept in step.
        strTagNames = "XSCutLines"
        strTagDataTypes = "0"
        lTagDataTypes = "8"
        strTagFieldNames = "0"
        lTagSelectable = "3"
        lTagVisible = "1"
        strTagSelectable = "False"
        strTypeNames = "XSCutLines"
        strTypeDescriptions = "Cross-sectional Cut Lines"
        strClassIDs = ""

        Dim aTags, aParams As ArrayList
        aTags = MiscUtil.Layers2ArrayList(strTagNames, _
                strTagDataTypes, lTagDataTypes, strTagFieldNames, lTagSelectable, lTagVisible, strTagSelectable, _
                strTypeNames, strTypeDescriptions, strClassIDs)

        Dim sCreateLayer As String = "Create XS Cut Lines"

        ' Parameters carry the dialog title, help file and topic, the string "0", the focus map's
        ' element name and the configuration node name.
        aParams = MiscUtil.Params2ArrayList(sCreateLayer, _
            GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(0), pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        ' Each entry is one comma-separated field description: the layer tag, the field name, five
        ' numeric values and three names. The ten entries are the fields handed to the framework
        ' for the cut line layer.
        Dim cFields As New Collection
        cFields.Add("XSCutLines, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
        cFields.Add("XSCutLines, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
        cFields.Add("XSCutLines, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
        cFields.Add("XSCutLines, ReachCode, 0, 4, 16, 0, 0, ReachCode, River, ReachCode")
        cFields.Add("XSCutLines, NodeName, 0, 4, 32, 0, 0, NodeName, NodeName, NodeName")
        cFields.Add("XSCutLines, LeftBank, 0, 2, 7, 5, 0, LeftBank, LeftBank, LeftBank")
        cFields.Add("XSCutLines, RightBank, 0, 2, 7, 5, 0, RightBank, RightBank, RightBank")
        cFields.Add("XSCutLines, LLength, 0, 2, 10, 3, 0, LLength, LLength, LLength")
        cFields.Add("XSCutLines, ChLength, 0, 2, 10, 3, 0, ChLength, ChLength, ChLength")
        cFields.Add("XSCutLines, RLength, 0, 2, 10, 3, 0, RLength, RLength, RLength")

        ' The result is read as a keyed collection: key "0" holds the layer set and, when that is
        ' Nothing, key "1" holds the error object; a Nothing collection means the request itself
        ' failed.
        Dim cApLayers As dCollection = MiscUtil.GetApLayersByWrapper(pApProgMgr, aTags, aParams, cFields, Nothing, Nothing)
        If cApLayers Is Nothing Then
            GeoRasNetConfig.ApErrorHandler(20001, _
                                        "CreateXSCutLinesWk", _
                                        "Problem with input themes. Operation cancelled!")
            ' After logging error 20001, control jumps to errHandler, which picks its message
            ' according to GeoRasNetConfig.g_oAppErr.
            GoTo errHandler
        Else
            ' get input layer
            Dim pInputLayer As ApLayers
            pInputLayer = cApLayers.GetValue(CStr(0))
            If pInputLayer Is Nothing Then
                GeoRasNetConfig.g_oAppErr = cApLayers.GetValue(CStr(1))
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' An error whose message is "20000" is not shown, so that code passes
                    ' silently; any other is shown with the cancel notice.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim m_sApErrorMsg As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(m_sApErrorMsg & " " & "Problem with input themes.  Operation cancelled!", vbOKOnly, sCreateLayer)
                    End If
                End If
            Else
                ' create cut lines layer
                Dim lreturnCode As Int32
                ' The worker returns 0 when no runtime error occurred and the error number
                ' otherwise; a return of 20000 skips both messages below.
                lreturnCode = CreateXSCutLinesWk(pApProgMgr, pInputLayer, sCreateLayer)
                If Not lreturnCode = 20000 Then
                    ' isilent is an Integer compared with False, which converts to 0, so the boxes
                    ' appear only when isilent is 0.
                    If isilent = False Then
                        If lreturnCode = 0 Then
                            MsgBox("Cross-sectional Cut Lines layer created successfully!" & vbLf & "Complete layer by digitizing features.", vbOKOnly, sCreateLayer)
                        Else
                            MsgBox("Error occurred while creating Cross-sectional Cut Lines layer!", vbOKOnly, sCreateLayer)
                        End If
                    End If
                End If
            End If
        End If

        ' Leaving here keeps the normal path out of errHandler.
        Exit Sub

        ' error handling code
errHandler:
        ' Same choice as the worker's handler: with a stored error, show Err.Description unless
        ' its message is "20000"; without one, show number and description.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim m_sApErrorMsg As String = Err.Description
                MsgBox(m_sApErrorMsg, vbOKOnly, sCreateLayer)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sCreateLayer)
        End If


    End Sub

    ''' <summary>
    ''' Styles the layer supplied by the framework. On Error resets Err on entry, so the Return
    ''' below yields 0 after a clean run; after a failure, errHandler returns the failing error
    ''' number.
    ''' </summary>
    Private Function CreateXSCutLinesWk(ByVal pApProgMgr As ApProgworkMgr, _
                               ByVal cApLayers As ApLayers, _
                               ByVal sTitle As String) As Int32
        ' implementation of the wrappers: implement all code in here
        On Error GoTo errHandler

        Dim pMouseCursor As IMouseCursor
        Dim sErrMsg As String
        Dim pInputLayer As ApLayer
        ' The cursor object is created only when run-debug is off, and SetCursor below is guarded
        ' by the same test, so the two checks must stay matched.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New MouseCursor

        ' Both a Nothing and an empty layer set jump to errInput with a message for
        ' ApErrorHandler.
        If cApLayers Is Nothing Then
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GoTo errInput
        Else
            If cApLayers.Count = 0 Then
                sErrMsg = "Problem with input layers,Operation cancelled!"
                GoTo errInput
            End If
        End If

        Dim pXSCutLinesLayer As IFeatureLayer
        Dim pXSCutLinesFLayer As IGeoFeatureLayer

        ' When the framework debug level is above none, a box describing the XSCutLines layer is
        ' shown before any styling.
        If pApProgMgr.pUtils.ProgDebugLevel > ApUtils.DebugLevels.apNone Then
            ' quick debug info to test addlayer methods
            Dim sDebug As String
            Dim i As Integer

            pInputLayer = cApLayers.GetApLayerByTagName("XSCutLines")
            For i = 0 To cApLayers.Count
                i = i + 1
                sDebug = sDebug & "Layer" & i & "=" & pInputLayer.TagName & vbCrLf
                sDebug = sDebug & pInputLayer.ToString() & "  " & vbCrLf
            Next
            MsgBox(sDebug, vbOKOnly, sTitle)
        End If

        ' set cursor to busy
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)

        ' clear status bar
        m_pApp.StatusBar.Message(0) = ""

        ' --------------------------------------------------------------
        ' get cut lines layer from layer list
        pInputLayer = cApLayers.GetApLayerByTagName("XSCutLines")
        ' The same layer object is used as an IFeatureLayer and, through implicit conversion, as
        ' an IGeoFeatureLayer whose renderer is edited; a layer without those interfaces raises an
        ' error that goes to errHandler.
        pXSCutLinesLayer = pInputLayer.pLayer
        pXSCutLinesFLayer = pXSCutLinesLayer

        ' set cut lines color
        Dim pColor As IColor
        ' RGB 0, 255, 0 is pure green; the 2-wide simple line symbol replaces whatever symbol the
        ' renderer held.
        pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 255, 0)
        Dim pLineSym As ILineSymbol
        Dim pSimpleRenderer As ISimpleRenderer
        pLineSym = New SimpleLineSymbol()
        pLineSym.Color = pColor
        pLineSym.Width = 2
        ' The current renderer is converted to ISimpleRenderer, so a layer drawn with another
        ' renderer type fails here and ends in errHandler unstyled.
        pSimpleRenderer = pXSCutLinesFLayer.Renderer
        pSimpleRenderer.Symbol = pLineSym

        ' UpdateContents redraws the table of contents and Refresh redraws the map, so the new
        ' symbol shows at once.
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        Return Err.Number

' No exit separates errInput from errHandler, so after ApErrorHandler logs 20001 the handler below
' also runs and supplies the return value.
errInput:
        GeoRasNetConfig.ApErrorHandler(20001, "CreateXSCutLinesWk", sErrMsg)

errHandler:
        Dim iLastError As Integer = Err.Number
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim m_sApErrorMsg As String = Err.Description
                MsgBox(m_sApErrorMsg, vbOKOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sTitle)
        End If
        ' Returning the captured number lets CreateXSCutLinesWp show its error box for any
        ' non-zero value other than 20000.
        Return iLastError
    End Function
End Class
