' Adds an ArcMap command that, when clicked, builds or selects a Storage Area Connections line
' layer through the ApFramework wrapper and then gives it a grey simple-line symbol. OnCreate
' keeps the application hook and loads the TelnoVik.xml configuration. OnClick loads it again,
' requires a saved document, looks up a help topic and hands control to CreateStorConnLayerWp.
' That method describes the layer and its required fields, gets the layers from
' MiscUtil.GetApLayersByWrapper and passes them to CreateStorConnLayerWk, whose integer result
' decides which message the user sees. m_pApp and m_sHelpTopic are set by the earlier calls and
' read by the later ones, so OnCreate must run before OnClick.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.APWR.GISXDE.ArcGISComm
Imports ESRI.APWR.ApFramework

Imports System.IO
Imports System.Data
Imports System.Runtime.InteropServices

Imports Microsoft.VisualBasic

''' <summary>
''' The ComClassAttribute IDs must stay identical to the ClassId, InterfaceId
''' and EventsId constants below. ArcMap finds and creates the command through these IDs.
''' </summary>
<ComClassAttribute("B68455CC-C6E1-4322-9944-22F6C6E0B283", "F941FB04-A7B8-4AC8-B3C7-0DFFC3277B15", "A4533169-7985-4E07-BBBD-A82401ECDAAC")> _
Public Class clsMGeomCreateStoreConn
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "B68455CC-C6E1-4322-9944-22F6C6E0B283"
    Public Const InterfaceId As String = "F941FB04-A7B8-4AC8-B3C7-0DFFC3277B15"
    Public Const EventsId As String = "A4533169-7985-4E07-BBBD-A82401ECDAAC"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Register the class with the ArcGIS component category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Unregister the class with the ArcGIS component category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "class members"

    'Class Variables
    ''' <summary>The ArcGIS application</summary>
    ''' <remarks></remarks>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>Accessor to the current IMap</summary>
    ''' <remarks></remarks>
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>Accessor to the current map</summary>
    ''' <remarks></remarks>
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    ''' <summary> The TelnoVik configuration object</summary>
    ''' <remarks>This variable is global</remarks>
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>Accessor to the Editor</summary>
    ''' <remarks></remarks>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>Help file topic number</summary>
    ''' <remarks></remarks>
    Private m_sHelpTopic As String
    ''' <summary>Error Captured</summary>
    ''' <remarks></remarks>
    Private m_err As String
    Private m_lErr As Integer
    ''' <summary>The ApFramework configuration object</summary>
    ''' <remarks></remarks>
    Private m_ApConfig As ApConfig

#End Region 'class members

    ''' <summary>
    ''' The caption, category, message, tooltip and name set here are what ArcMap shows for the
    ''' command, and m_caption is also the fallback help topic in OnClick.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            MyBase.m_caption = "Storage Area Connections"
            MyBase.m_category = "GeoRasNet"
            MyBase.m_message = "Storage Area Connections"
            MyBase.m_toolTip = "Storage Area Connections"
            MyBase.m_name = "Storage Area Connections"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Only an ArcMap hook is stored. For any other host m_pApp stays Nothing, and OnClick then
    ''' fails at m_pApp.Document and ends in its Catch with the activation-failure message.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                'Get a reference to the ArcMap application
                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                'initialize Ap Config
                GeoRasNetConfig.initConfig("TelnoVik.xml", _
                                            False, _
                                            "Ap", 0, "")

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1L)

        Finally

        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            'initialize Ap Config
            GeoRasNetConfig.initConfig("TelnoVik.xml", _
                                            False, _
                                            "Ap", 0, "")

            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            Dim bIsDocSaved As Boolean
            ' The command stops here when the document is not saved; the prompt text and the
            ' tooltip are handed to IsDocumentSaved for it to use.
            bIsDocSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bIsDocSaved = False Then GoTo SubExit

            ' A further load is attempted only if the XML-loaded flag is still false after the
            ' call above.
            If GeoRasNetConfig.g_bXmlLoaded = False Then GeoRasNetConfig.initConfig("TelnoVik.xml", _
                                                         False, _
                                                         "Ap", 0, "")

            ' Without a program manager the click ends quietly here, before the help lookup and
            ' before CreateStorConnLayerWp could show its own framework message.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' Reads this command's help topic from the project configuration under the key
            ' CreateStorConn. An empty result falls back to the caption, so the topic becomes
            ' "Storage Area Connections".
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateStorConn", _
                    ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_COMMENT_PRJ_CONFIG), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' Passing zero means not silent, so the result of CreateStorConnLayerWk is reported to
            ' the user unless it equals 20000.
            CreateStorConnLayerWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1L)

        Finally

        End Try

SubExit:
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return (True)
        End Get
    End Property

#Region " Workflow functions "

    ''' <summary>Creates new Storage Area Connections layer</summary>
    ''' <remarks></remarks>
    Private Sub CreateStorConnLayerWp(ByVal isilent As Integer)

        ' Runtime errors and the explicit jumps below all land in ErrorHandler, which shows
        ' sErrMsg when Err.Number is zero and the runtime error text otherwise.
        On Error GoTo ErrorHandler

        Dim sErrMsg As String
        Dim sTitle As String
        Dim theApLayers As ApLayers

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        'Layer Parameters
        Dim sLayerTag As String = "SAConnections", sGrpIndex As String = "0", sIdxInGrp As String = "8"
        ' These ten values go positionally to Layers2ArrayList. sLayerTag is the same
        ' SAConnections tag that the constraints below and the lookup in CreateStorConnLayerWk
        ' use.
        Dim sLineType As String = "0", sArcType As String = "3", sNodeType As String = "1"
        Dim sIsTable As String = "False", sLayerPrefix As String = "SAConnections", sLayerName As String = "Storage Area Connections"
        Dim sLayerPath As String = ""
        Dim cSelectedLayers As ArrayList = _
            MiscUtil.Layers2ArrayList(sLayerTag, sGrpIndex, sIdxInGrp, sLineType, _
                                     sArcType, sNodeType, sIsTable, sLayerPrefix, _
                                     sLayerName, sLayerPath)

        Dim cConstraints As Collection

        'Get the reference to the ApLayers
        sTitle = "Create Storage Area Connections Layer"
        ' The script parameters carry, in order, the dialog title, the help file, the help topic,
        ' the string "0", the focus map's element name and the configuration node name.
        Dim cScriptParams As ArrayList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(0), ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        'Collection field constraints
        cConstraints = New Collection
        ' Each constraint is one comma-separated string that starts with the layer tag and a field
        ' name, followed by numeric settings and three names. Five fields are described, HydroID
        ' through NodeName.
        cConstraints.Add("SAConnections, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
        cConstraints.Add("SAConnections, USSA, 0, 1, 8, 0, 0, USSA, USSA, USSA")
        cConstraints.Add("SAConnections, DSSA, 0, 1, 8, 0, 0, DSSA, DSSA, DSSA")
        cConstraints.Add("SAConnections, TopWidth, 0, 2, 6, 1, 0, TopWidth, TopWidth, Top Width")
        cConstraints.Add("SAConnections, NodeName, 0, 4, 32, 0, 0, NodeName, NodeName, NodeName")

        ' The returned collection holds the ApLayers under key "0"; key "1" is read for an error
        ' object only when key "0" gives Nothing.
        Dim zLayers As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, cSelectedLayers, cScriptParams, cConstraints, Nothing, Nothing)
        If zLayers Is Nothing Then
            sErrMsg = "Problem with input themes. Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "CreateStorConnLayerWp", sErrMsg)
            ' Arriving here with no runtime error makes ErrorHandler show sErrMsg. The exception
            ' is when g_oAppErr already holds an error whose Message is "20000"; then nothing is
            ' shown.
            GoTo ErrorHandler
        Else
            theApLayers = zLayers.GetValue(CStr(0))

            If theApLayers Is Nothing Then
                sErrMsg = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = zLayers.GetValue(CStr(1))
                If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
                    ' An error whose Message is "20000" produces no message, while any other is
                    ' shown together with sErrMsg.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim sErrVal As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrVal & " " & sErrMsg, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
            Else
                'Create the storage area connections layer
                Dim lRetVal As Integer = CreateStorConnLayerWk(ApConfigWork.pApProgMgr, theApLayers, sTitle)
                ' A result of 20000 shows nothing. Zero shows the success prompt to digitize
                ' features, and any other value shows the generic error.
                If lRetVal <> 20000 Then
                    If isilent = 0 Then
                        If lRetVal = 0 Then
                            MsgBox("Storage connections layer created successfully!" & vbLf & _
                                    "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, sTitle)
                        Else
                            MsgBox("Error occurred while creating Storage Area Connections layer!", MsgBoxStyle.OkOnly, sTitle)
                        End If
                    End If
                End If
            End If
        End If

SubExit:
        Exit Sub

ErrorHandler:
        ' With an application error recorded, the message is shown unless that error's Message is
        ' "20000".
        If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sErrVal As String = IIf(Err.Number = 0, sErrMsg, Err.Description)
                MsgBox(sErrVal, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            ' With no application error recorded, a runtime error appears as its number, a comma
            ' and its description; number 5, for example, gives "5, " followed by the description.
            MsgBox(IIf(Err.Number = 0, sErrMsg, CStr(Err.Number) & ", " & Err.Description), MsgBoxStyle.OkOnly, sTitle)
        End If
    End Sub

    ''' <summary>Creates new a Storage Area Connections Layer with default symbology</summary>
    ''' <param name="pApProgMgr">The program manager object</param>
    ''' <param name="cApLayers">The themes object</param>
    ''' <returns>Integer value; Zero indicating success, otherwise the error value is returned</returns>
    ''' <remarks></remarks>
    Private Function CreateStorConnLayerWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        ' Both exits return Err.Number, or lErrNo when an input check fails without a runtime error,
        ' so the result is zero only on success.
        On Error GoTo ErrorHandler

        Dim sErrMsg As String, sErrVal As String
        Dim lErrNo As Integer

        'Turn on the wait cursor
        Dim pCursor As ESRI.ArcGIS.Framework.IMouseCursor
        ' The wait cursor object exists only when debugging is off, and the later SetCursor call
        ' checks the same flag, so it is never used while Nothing.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pCursor = New ESRI.ArcGIS.Framework.MouseCursorClass

        'Check input layers
        If cApLayers Is Nothing Then
            ' Each of the two input checks records 20003 in lErrNo and reports through
            ' ApErrorHandler before jumping to ErrorHandler.
            lErrNo = 20003
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "CreateStorConnLayerWk", sErrMsg)
            GoTo ErrorHandler
        End If

        If cApLayers.Count = 0 Then
            lErrNo = 20003
            sErrMsg = "Problem with input layers,Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "CreateStorConnLayerWk", sErrMsg)
            GoTo ErrorHandler
        End If

        'For debugging
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            Dim I As Integer
            Dim ApLayer As ApLayer = cApLayers.GetApLayerByTagName("SAConnections")
            For I = 0 To cApLayers.Count
                I = I + 1

                sErrMsg = sErrMsg & "Layer" & I & "=" & ApLayer.TagName & vbNewLine
                sErrMsg = sErrMsg & "  " & ApLayer.ToString() & vbNewLine
            Next
            MsgBox(sErrMsg, MsgBoxStyle.OkOnly, sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pCursor.SetCursor(2)

        ' Clears the first pane of the ArcMap status bar.
        m_pApp.StatusBar.Message(0) = ""

        ' The layer is found by its tag. Its renderer must be an ISimpleRenderer, or the CType
        ' fails and ErrorHandler returns that error's number.
        Dim pApLayer As ApLayer = cApLayers.GetApLayerByTagName("SAConnections")
        Dim pFeatLayer As IFeatureLayer = pApLayer.pLayer()
        Dim pGeoFeatLayer As IGeoFeatureLayer = pFeatLayer
        ' Builds a grey line with RGB 128,128,128 and width 1 and makes it the symbol of the
        ' layer's simple renderer.
        Dim pColor As IColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 128, 128)
        Dim pLineSymbol As ILineSymbol = New SimpleLineSymbol()
        pLineSymbol.Color = pColor
        pLineSymbol.Width = 1
        Dim pSimpleRenderer As ISimpleRenderer = CType(pGeoFeatLayer.Renderer, ISimpleRenderer)
        pSimpleRenderer.Symbol = pLineSymbol

        ' Refreshing the table of contents and redrawing the active view makes the new symbol
        ' visible at once.
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        CreateStorConnLayerWk = Err.Number

SubExit:
        Exit Function

ErrorHandler:
        ' A runtime error returns its own number. A jump with Err.Number at zero returns lErrNo,
        ' which is 20003 after a failed input check.
        CreateStorConnLayerWk = IIf(Err.Number = 0, lErrNo, Err.Number)
        If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErrVal = Err.Description
            End If
        End If
        GoTo SubExit
    End Function

#End Region 'Workflow functions

End Class
