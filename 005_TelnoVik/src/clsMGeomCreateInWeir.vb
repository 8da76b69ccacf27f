' Adds an ArcMap command that sets up an InlineStructures layer and draws it as a gray line layer.
' Clicking the command loads the GeoRasNet XML configuration, requires a saved map document, looks
' up a help topic and then calls a wrapper routine. The wrapper describes the layer and its five
' fields as strings and asks the framework helper for the layer set. It then passes that set to a
' worker routine, which sets the layer's line symbol and refreshes the view. The worker returns an
' error number, and the wrapper turns that number into a user message.
#Region "Imports"

Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing

#End Region

''' <summary>
''' ComClass exposes the class to COM under the three GUIDs below, which is how ArcMap creates the
''' command. Changing any GUID leaves earlier registrations pointing at an identifier that no longer
''' exists.
''' </summary>
<ComClass(clsMGeomCreateInWeir.ClassId, clsMGeomCreateInWeir.InterfaceId, clsMGeomCreateInWeir.EventsId)> _
Public Class clsMGeomCreateInWeir
    Inherits BaseCommand

#Region "COM GUIDs"

    Public Const ClassId As String = "52EBE599-856A-46B5-8205-FBE62CE10B49"
    Public Const InterfaceId As String = "AE833D8F-31D5-4EF0-A065-42BDFAA07DCD"
    Public Const EventsId As String = "A353EA53-280E-49FA-A6DB-783C4C8A77D1"

#End Region

#Region "Component Category Registration"

    ''' <summary>
    ''' Runs during COM registration with the class's registry key, so ArcMap can list the command
    ''' for menus and toolbars.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ' Register the class with the menus and toolbars

        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses Reg during COM unregistration, so both must use the same command category.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Class Members Declaration "

    ''' <summary>
    ''' Set only in OnCreate when the hook is an ArcMap application. OnClick and the worker's status
    ''' bar call both depend on it.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Filled in OnClick before the wrapper runs, and passed into the wrapper's argument list as
    ''' the help topic.
    ''' </summary>
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Int32
    Dim m_ApConfig As ApConfig


#End Region

    ''' <summary>
    ''' Sets the texts that BaseCommand shows in ArcMap. The caption also serves as the fallback
    ''' help topic in OnClick.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Inline Structures"
            m_category = "GeoRasNet"
            m_message = "Inline Structures"
            m_toolTip = "Inline Structures"
            m_name = "Inline Structures"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

#Region "BaseCommand Overrides"

    ''' <summary>
    ''' ArcMap calls this once with the application as hook. Any other hook type leaves the
    ''' application and document fields unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                ' Set the hook
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, _
                                  MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Runs each step in order and leaves early when the document is unsaved or the framework
    ''' manager is absent. In those cases the wrapper never runs.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Dim bSuccess As Boolean
            Dim lCount As Int32
            Dim sLayerName As String
            Dim sLayerTitle As String

            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            ' make sure document is saved
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            ' Returns False when the user has not saved the document, which cancels the command.
            bSuccess = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved( _
                m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)

            If bSuccess = False Then
                Exit Sub
            End If

            If Not GeoRasNetConfig.g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

            If (ApConfigWork.pApProgMgr Is Nothing) Then
                Exit Sub
            End If

            ' Looks up the help topic for the CreateInlineStructures function under the current
            ' configuration node and the catalog resource string.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""),
                                                                    "CreateInlineStructures",
                                                                    ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.CatalogResID),
                                                                    "", "")

            ' An empty lookup result falls back to the caption, so the help topic becomes "Inline
            ' Structures".
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            '*** CreateInlineStructures
            CreateInlineStructuresWp(0)


        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message,
                                  MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Always reports enabled, so OnClick itself must guard against an unsaved document or a
    ''' missing framework.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    ' *******************************************************************************************
    Private Sub CreateInlineStructuresWp(isilent As Integer)
        ' This is a GeoRasNet Wrapper for Create Inline Structures
        ' Parameters:
        ' isilent - 0 shows the result messages
        ' Returns:
        ' None
        ' *******************************************************************************************

        Dim lErr As Int32
        Dim sMsg As String
        Dim sErrDesc As String

        Dim sLayerName As String
        Dim sCoverage As String
        Dim sFieldList As String
        Dim sTYpeList As String
        Dim sScaleList As String
        Dim sEditable As String
        Dim sLayerTitle As String
        Dim sTitleField As String
        Dim sTitleRes As String
        Dim cArlLayers As ArrayList

        Dim cArlArgIn As ArrayList
        Dim cColKeys As Collection
        Dim sKey As String

        Dim sTitle As String
        Dim sFGDBFeatureClassNameStandAlone As String
        Dim sFcName As String

        Dim iParamCount As Int32
        Dim iArgCount As Integer
        Dim sArgString As String

        Dim cApResult As dCollection
        Dim cApLayers As ApLayers

        On Error GoTo errHandler

        ' Checked here as well as in OnClick, because the wrapper reads the manager's map document
        ' directly.
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        '*** Define parameters for LayersInit
        sLayerName = "InlineStructures"
        ' The layer settings are kept as strings, in the order that Layers2ArrayList packs them
        ' for LayersInit.
        sCoverage = "0"
        sFieldList = "8"
        sTYpeList = "0"
        sScaleList = "3"
        sEditable = "1"
        sLayerTitle = "False"
        sTitleField = sLayerName
        sTitleRes = "Inline Structures "
        sFGDBFeatureClassNameStandAlone = sLayerName

        ' Prepare parameters array for LayersInit
        cArlLayers = MiscUtil.Layers2ArrayList(sLayerName, sCoverage, sFieldList,
                                               sTYpeList, sScaleList, sEditable,
                                               sLayerTitle, sTitleField, sTitleRes, sFGDBFeatureClassNameStandAlone)

        '*** Prepare parameters needed by CreateInlineStructuresWk
        sTitle = "Create Inline Structures"
        ' The name of the focus map becomes the argument string that is passed along with the
        ' title and help data.
        sArgString = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        cArlArgIn = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName,
                                              m_sHelpTopic, iParamCount, sArgString, ApConfig.ConfigNodeName(""))

        '*** Define collection containing info for all fields
        ' Format for each field info = LayerName, FieldName, CopyField?, FieldType, FieldWidth,
        '                              FieldScale, FieldEditable, FieldTitle, TitleRes
        '                              TitleResPrefix
        cColKeys = New Collection
        With cColKeys
            ' Reading ProfileM against the format above gives: not copied (0), type code 2, width
            ' 13, scale 4, not editable, field title ProfileM, title resource Station and prefix
            ' ProfileM.
            .Add("InlineStructures, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("InlineStructures, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
            .Add("InlineStructures, USDistance, 0, 2, 5, 1, 0, USDistance, USDistance, Upstream Distance")
            .Add("InlineStructures, TopWidth, 0, 2, 6, 1, 0, TopWidth, TopWidth, Top Width")
            .Add("InlineStructures, NodeName, 0, 4, 32, 0, 0, NodeName, NodeName, NodeName")
        End With
        '*** Create layers
        cApResult = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, cArlLayers, cArlArgIn, cColKeys, Nothing, Nothing)

        ' A Nothing result jumps to errReport, which logs error 20001 and then falls through to
        ' errHandler.
        If cApResult Is Nothing Then
            sMsg = "Problem with input themes. Operation cancelled!"
            GoTo errReport
        End If

        cApLayers = CType(cApResult.GetValue(CStr(0)), ApLayers)

        If cApLayers Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = CType(cApResult.GetValue(CStr(1)), ApError)
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' When the error object's message is 20000, no dialog is shown. Any other message
                ' is shown together with the cancel text.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sErrDesc = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErrDesc & " " & sMsg,
                           MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
        Else
            ' The worker's result decides the message. 0 shows the success text, 20000 shows
            ' nothing and any other number shows the error text. When isilent is non-zero, no
            ' result message is shown.
            lErr = CreateInlineStructuresWk(ApConfigWork.pApProgMgr, cApLayers, sTitle)
            If lErr <> 20000 Then
                If isilent = 0 Then
                    If lErr = 0 Then
                        MsgBox("Inline Structures layer created successfully!" & vbLf &
                               "Complete layer by digitizing features.",
                               MsgBoxStyle.OkOnly, sTitle)
                    Else
                        MsgBox("Error occurred while creating Inline Structures layer!",
                               MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
            End If
        End If

        ' Keeps the normal path from falling into the error labels below.
        Exit Sub

' Has no Exit, so after the error is recorded, control continues into errHandler and its message
' logic.
errReport:
        GeoRasNetConfig.ApErrorHandler(20001, "CreateInlineStructuresWp", sMsg)
errHandler:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErrDesc = Err.Description
                MsgBox(sErrDesc, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            ' When the framework holds no error object, the raw VB error number and description
            ' are shown instead.
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If
    End Sub

#End Region

    ' *******************************************************************************************
    Private Function CreateInlineStructuresWk(pApProgMgr As ApProgworkMgr,
                                              cApLayers As ApLayers,
                                              sTitle As String) As Int32
        ' CreateInlineStructuresWk = 0 success
        ' Error number              failure
        ' *******************************************************************************************
        Dim lErr As Int32
        ' Returns 0 when every step succeeds. Otherwise it returns the number of the runtime error
        ' that was raised.
        Dim sMsg As String
        Dim pMouseCursor As IMouseCursor

        Dim pAplayer As ApLayer
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pGeoFeatureLayer As ESRI.ArcGIS.Carto.IGeoFeatureLayer
        Dim pColor As ESRI.ArcGIS.Display.IColor
        Dim pLineSym As ESRI.ArcGIS.Display.ILineSymbol
        Dim pSimpleRenderer As ESRI.ArcGIS.Carto.ISimpleRenderer
        Dim i As Int32
        Dim sOut As String


        On Error GoTo errHandler

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        End If

        If cApLayers Is Nothing Then
            lErr = 20003
            sOut = "Problem with the input layers,Operation cancelled!"
            GoTo errReport
        End If

        ' An empty layer set is rejected in the same way as a missing one, before any layer lookup
        ' can fail.
        If cApLayers.Count = 0 Then
            lErr = 20003
            sOut = "Problem with input layers,Operation cancelled!"
            GoTo errReport
        End If

        '*** Set up debug environement
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            pAplayer = cApLayers.GetApLayerByTagName("InlineStructures")
            For i = 1 To cApLayers.Count
                sOut = sOut & "Layer" & CStr(i) & "=" & pAplayer.TagName & vbNewLine
                sOut = sOut & pAplayer.ToString("  ") & vbNewLine
            Next i

            MsgBox(sOut, MsgBoxStyle.OkOnly, sTitle)
        End If

        ' Show the wait cursor
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If
        ' Clears the text of status bar pane 0 before the layer is restyled.
        m_pApp.StatusBar.Message(0) = ""

        ' The layer is found by its tag name, which must match the name defined in the wrapper.
        pAplayer = cApLayers.GetApLayerByTagName("InlineStructures")
        pFeatureLayer = _
            CType(pAplayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
        pGeoFeatureLayer = CType(pFeatureLayer, IGeoFeatureLayer)

        '*** Change layer rendering
        pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 128, 128)
        pLineSym = New ESRI.ArcGIS.Display.SimpleLineSymbol
        pLineSym.Color = pColor
        pLineSym.Width = 2
        ' This cast assumes the layer already has a simple renderer. Any other renderer raises an
        ' error, and errHandler then returns a non-zero number.
        pSimpleRenderer = CType(pGeoFeatureLayer.Renderer, ESRI.ArcGIS.Carto.ISimpleRenderer)
        pSimpleRenderer.Symbol = CType(pLineSym, ESRI.ArcGIS.Display.ISymbol)
        ' Updating the contents redraws the table of contents, and refreshing the active view
        ' redraws the map with the new symbol.
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        ' No error was raised on this path, so Err.Number is 0 and the wrapper reports success.
        CreateInlineStructuresWk = Err.Number
        Exit Function

errReport:
        GeoRasNetConfig.ApErrorHandler(20001, "CreateInlineStructuresWk", sOut)
errHandler:
        ' After errReport the number comes from the error that ApErrorHandler raised or recorded.
        ' After a direct runtime error it is that error's number.
        CreateInlineStructuresWk = CInt(Err.Number)

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sMsg = Err.Description
            End If
        Else
        End If
        Exit Function

    End Function '** CreateInLineStructuresWk

End Class
