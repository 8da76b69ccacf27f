' Adds an ArcMap command that builds or selects a Stream Centerline line layer through the
' ApFramework wrapper and gives it a blue simple-line symbol. OnCreate stores the application hook
' and loads TelnoVik.xml. OnClick requires a saved document, reloads the configuration only when
' it is not yet loaded, reads a help topic and calls CreateStreamLayerWp. That method describes
' the Stream2d layer and its fields, gets the layers from MiscUtil.GetApLayersByWrapper and passes
' them to CreateStreamLayerWk. That function returns 0 or -1 and leaves its text in the shared
' m_err field for the caller to show.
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
''' and EventsId constants below.
''' </summary>
<ComClassAttribute("972A5EB8-C448-4BB3-8C25-404F3403974B", "010471B2-03F9-4E44-A49B-40096504745B", "747EDB43-FAB8-4F16-AD8D-A3E83EC3089E")> _
Public Class clsMGeomCreateStream
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "972A5EB8-C448-4BB3-8C25-404F3403974B"
    Public Const InterfaceId As String = "010471B2-03F9-4E44-A49B-40096504745B"
    Public Const EventsId As String = "747EDB43-FAB8-4F16-AD8D-A3E83EC3089E"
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
    ''' The names set here are what ArcMap shows for the command, and m_caption is also the fallback
    ''' help topic in OnClick.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            MyBase.m_caption = "Stream Centerline"
            MyBase.m_category = "GeoRasNet"
            MyBase.m_message = "Stream Centerline"
            MyBase.m_toolTip = "Stream Centerline"
            MyBase.m_name = "Stream Centerline"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Only an ArcMap hook is stored. For any other host m_pApp stays Nothing, and OnClick then
    ''' ends in its Catch with the activation-failure message.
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
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            Dim bIsDocSaved As Boolean
            ' The command stops here when the document is not saved; the prompt text and the
            ' tooltip are handed to IsDocumentSaved for it to use.
            bIsDocSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bIsDocSaved = False Then GoTo SubExit

            ' The configuration is reloaded only while its XML-loaded flag is false, so a
            ' configuration already loaded in OnCreate is reused.
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", _
                                             False, _
                                             "Ap", 0, "")
                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")
                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")
            End If

            ' Without a program manager the click ends quietly, before the help lookup.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' Looks up this command's help topic under the key CreateStreamCenterline. An empty
            ' result falls back to the caption "Stream Centerline".
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                            "CreateStreamCenterline", _
                            ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_COMMENT_PRJ_CONFIG), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' Zero means not silent, so any result other than 20000 is reported to the user.
            CreateStreamLayerWp(0)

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

    ''' <summary>Creates new Stream Centerline layer</summary>
    ''' <remarks></remarks>
    Private Sub CreateStreamLayerWp(ByVal isilent As Integer)

        Dim sErrMsg As String
        Dim sTitle As String
        Dim sAppName As String

        ' Exceptions raised in this workflow are caught below and shown in full under the dialog
        ' title, so they do not reach OnClick's handler.
        Try
            If ApConfigWork.pApProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'Layer Parameters
            Dim sLayerTag As String = "Stream2d", sGrpIndex As String = "0", sIdxInGrp As String = "8"
            ' Stream2d is the tag that the constraints and the lookup in CreateStreamLayerWk use.
            ' The layer is created with the prefix River and the display name Stream Centerline.
            Dim sLineType As String = "0", sArcType As String = "3"
            Dim sNodeType As String = "1", sIsTable As String = "False", sLayerPrefix As String = "River"
            Dim sLayerName As String = "Stream Centerline", sLayerPath As String = ""
            Dim cSelectedLayers As ArrayList = _
              MiscUtil.Layers2ArrayList(sLayerTag, sGrpIndex, sIdxInGrp, sLineType, _
                                       sArcType, sNodeType, sIsTable, sLayerPrefix, _
                                       sLayerName, sLayerPath)

            sTitle = "Create Stream Centerline Layer"
            ' The focus map's element name is passed on as one of the script parameters.
            sAppName = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)

            'Get a reference to the ApLayers class
            Dim cScriptParams As ArrayList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(0), sAppName, ApConfig.ConfigNodeName(""))

            'Collection field constraints
            Dim cConstraints As Collection
            cConstraints = New Collection
            ' Each string starts with the layer tag and a field name, then numeric settings and
            ' three names. RiverCode and ReachCode list an underscored spelling among those names,
            ' while the other fields repeat one name.
            cConstraints.Add("Stream2d, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            cConstraints.Add("Stream2d, RiverCode, 0, 4, 16, 0, 0, RiverCode, River_Code, RiverCode")
            cConstraints.Add("Stream2d, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach_Code, ReachCode")
            cConstraints.Add("Stream2d, FromNode, 0, 0, 5, 0, 0, FromNode, FromNode, FromNode")
            cConstraints.Add("Stream2d, ToNode, 0, 0, 5, 0, 0, ToNode, ToNode, ToNode")

            Dim zLayers As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, cSelectedLayers, cScriptParams, cConstraints, Nothing, Nothing)
            ' If the wrapper returns nothing, a plain message box is shown and the command stops.
            If zLayers Is Nothing Then
                sErrMsg = "Problem with input themes. Operation cancelled!"
                MessageBox.Show(sErrMsg)
                Exit Sub
            End If
            Dim theApLayers As ApLayers = zLayers.GetValue(CStr(0))

            If theApLayers Is Nothing Then
                sErrMsg = "Problem with input themes.  Operation cancelled!"
                ' Key "1" of the wrapper's collection is read for an error object only when key
                ' "0" gave no layers. An error whose Message is "20000" is shown to no one.
                GeoRasNetConfig.g_oAppErr = zLayers.GetValue(CStr(1))
                If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim sErrVal As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrVal & " " & sErrMsg, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
                Exit Sub
            End If

            'Create the streamlines layer
            Dim lRetVal As Integer = CreateStreamLayerWk(ApConfigWork.pApProgMgr, theApLayers, sTitle)
            ' A result of 20000 shows nothing. On -1 the error message appends m_err, which holds
            ' either the empty-collection text or the exception text.
            If lRetVal <> 20000 Then
                If isilent = 0 Then
                    If lRetVal = 0 Then
                        MsgBox("Stream Centerline layer created successfully!" & vbLf & _
                                "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, sTitle)
                    Else
                        MsgBox("Error occurred while creating Stream Centerline layer!" & vbLf & m_err, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, sTitle)
            Exit Sub
        End Try

    End Sub

    ''' <summary>Creates new Stream Centerline with default symbology</summary>
    ''' <param name="pApProgMgr">The program manager object</param>
    ''' <param name="cApLayers">The themes object</param>
    ''' <param name="sTitle">Title for error message display</param>
    ''' <returns>Integer value; Zero indicating success, otherwise the error value is returned</returns>
    ''' <remarks></remarks>
    Private Function CreateStreamLayerWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        'Turn on the wait cursor
        Dim pCursor As ESRI.ArcGIS.Framework.IMouseCursor

        Dim sErrMsg As String, sErrVal As String
        Dim lErrNo As Integer
        Try
            ' The wait cursor is created only when debugging is off, and SetCursor below checks
            ' the same flag, so it is never called on Nothing.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pCursor = New ESRI.ArcGIS.Framework.MouseCursorClass

            'Check input layers
            If cApLayers Is Nothing Then
                lErrNo = 20003
                sErrMsg = "Problem with the input layers,Operation cancelled!"
                GoTo ErrorHandler
            End If

            ' An empty collection stores its message in m_err and returns -1, which
            ' CreateStreamLayerWp shows after its generic error text.
            If cApLayers.Count = 0 Then
                lErrNo = 20003
                sErrMsg = "Problem with input layers,Operation cancelled!"
                m_err = sErrMsg
                CreateStreamLayerWk = -1
                GoTo SubExit
            End If

            'For debugging
            If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
                Dim I As Integer
                Dim ApLayer As ApLayer = cApLayers.GetApLayerByTagName("Stream2d")
                For I = 0 To cApLayers.Count - 1

                    sErrMsg = sErrMsg & "Layer" & (I + 1) & "=" & ApLayer.TagName & vbNewLine
                    sErrMsg = sErrMsg & "  " & ApLayer.ToString() & vbNewLine
                Next
                MsgBox(sErrMsg, MsgBoxStyle.OkOnly, sTitle)
            End If

            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pCursor.SetCursor(2)

            m_pApp.StatusBar.Message(0) = ""

            ' The layer is found by its tag. If its renderer is not an ISimpleRenderer, the CType
            ' throws and the Catch returns -1 with the exception text in m_err.
            Dim pApLayer As ApLayer = cApLayers.GetApLayerByTagName("Stream2d")
            Dim pFeatLayer As IFeatureLayer = pApLayer.pLayer()
            Dim pGeoFeatLayer As IGeoFeatureLayer = pFeatLayer
            ' Builds a blue line with RGB 0,128,255 and width 1 and makes it the symbol of the
            ' layer's renderer, then redraws so it shows.
            Dim pColor As IColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 128, 255)
            Dim pLineSymbol As ILineSymbol = New SimpleLineSymbol()
            pLineSymbol.Color = pColor
            pLineSymbol.Width = 1
            Dim pSimpleRenderer As ISimpleRenderer = CType(pGeoFeatLayer.Renderer, ISimpleRenderer)
            pSimpleRenderer.Symbol = pLineSymbol

            ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

            ' On success m_err keeps only the debug listing, if any, so text left in this field by
            ' an earlier failed run is replaced.
            m_err = sErrMsg
            CreateStreamLayerWk = 0

        Catch ex As Exception
            ' The exception message is added after whatever sErrMsg held, such as the debug
            ' listing, before -1 is returned.
            m_err = sErrMsg & Environment.NewLine & ex.Message
            CreateStreamLayerWk = -1
        End Try

SubExit:
        Exit Function

ErrorHandler:
    End Function

#End Region 'Workflow functions

End Class
