' Implements an ArcMap command in the GeoRasNet category that prepares a "BankPoints" layer for
' the user to digitize. OnCreate keeps the host application only when it is ArcMap and publishes a
' GeoRasNetConfig through a shared field. OnClick rebuilds that config and insists the document
' has been saved. It loads the XML configuration once per session, stops out when no program
' manager is loaded, and resolves a help topic. It then ends any open edit session and calls
' CreateBankPointsWp. That function describes the layer and its dialog parameters, hands them to
' MiscUtil.GetApLayersByWrapper, and reports the outcome in message boxes.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO.Path
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ApFWNet
Imports ApUniqueIDMgr
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports Microsoft.Win32
Imports System.Collections
<ComClass(clsMGeomCreateBankPoints.ClassId, clsMGeomCreateBankPoints.InterfaceId, clsMGeomCreateBankPoints.EventsId), _
 ProgId("TelnoVik.Command1")> _
Public NotInheritable Class clsMGeomCreateBankPoints
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration calls this with the class's Type; it delegates to
    ''' ArcGISCategoryRegistration so the command is listed in the ArcMap command category.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    ''' <summary>
    ''' Mirror of RegisterFunction, run when the assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces in String.Format, so the GUID from ClassId gives
        ' "HKEY_CLASSES_ROOT\CLSID\{058ccfe7-a69d-4a9f-b2a4-7d02d294fac3}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands is the command category, unlike the menu classes, which register in
        ' MxCommandBars.
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key string as registration so the same entry is removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These three GUIDs form the COM identity named in the ComClass attribute; changing them makes
    ''' it a different COM class that must be registered again.
    ''' </summary>
    Public Const ClassId As String = "058ccfe7-a69d-4a9f-b2a4-7d02d294fac3"
    Public Const InterfaceId As String = "f6db348a-708f-42f5-a1fc-80ca3307aeb2"
    Public Const EventsId As String = "c8949d85-157e-407e-9b3c-19d660e9959a"

#Region "Private Variables"
    Private m_application As IApplication
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    ''' <summary>
    ''' Built here with no application; OnCreate replaces it, and OnClick builds a new one on every
    ''' click.
    ''' </summary>
    Private m_pGeoRasNetConfig As New GeoRasNetConfig(Nothing, True, "ApN")
    Private m_pUtils As New ApFramework9.ApUtilsGen
    Private m_pBitmap As System.Drawing.Image
    Private m_sHelpTopic As String


    '- for Editor use
    Private m_pEditor As Esri.ArcGIS.Editor.IEditor
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        ' m_caption also serves as the fallback help topic in OnClick, and m_toolTip is reused as
        ' the title of the unsaved-document prompt.
        m_caption = "Create Bank Points"
        m_category = "GeoRasNet"
        m_message = "Create Bank Points"
        m_toolTip = "Create Bank Points"
        m_name = "Create Bank Points" 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub

#End Region

    ''' <summary>
    ''' The hook is the host application; for any host other than ArcMap, m_pApp stays Nothing, so a
    ''' later click fails at m_pApp.Document and lands in OnClick's Catch.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'only set up when hosted in ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                m_pGeoRasNetConfig = New GeoRasNetConfig(m_pApp, True, "ApN")
                ' The shared g_GeoRASNetConfig field lets other code reach this configuration
                ' without a reference to the command.
                GeoRasNetConfig.g_GeoRASNetConfig = m_pGeoRasNetConfig
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, _
            "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            Dim bContinue As Boolean
            Dim iRet As Integer

            Try
                ' Document and focus map are reread on each click, so a document opened after
                ' OnCreate is used.
                m_pGeoRasNetConfig = New GeoRasNetConfig(m_pApp, True, "ApN")
                m_pMXDoc = m_pApp.Document
                m_pMap = m_pMXDoc.FocusMap

                'check that the document has been saved (has a name)
                bContinue = ApFWNet.ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                "Please save the ArcMap document before continuing.", m_toolTip, False)

                ' An unsaved document ends the click here, before any configuration is loaded or
                ' edits are touched.
                If Not bContinue Then Exit Sub

                m_pEditor = ApFWNet.ApConfig.Editor
                ' g_bXmlLoaded is shared, so the XML is read once per session; a failed read
                ' leaves it False and the next click tries again.
                If GeoRasNetConfig.g_bXmlLoaded = False Then
                    GeoRasNetConfig.g_bXmlLoaded = GeoRasNetConfig.ReadXmlFile(m_pApp, "GARNEMEX-GeoRAS.xml")
                End If

                ' Without the shared program manager nothing below can run, so the click ends
                ' silently.
                If GeoRasNetConfig.g_pApProgMgr Is Nothing Then
                    Return
                End If

                ' The help topic comes from the "XSCutLinesBankStations" entry under the
                ' configured node, with the HTML help file from the resource strings passed along
                ' and "" as the default.
                m_sHelpTopic = GeoRasNetConfig.g_pApProgMgr.GetFunctionParam(GeoRasNetConfig.g_sConfigNodeName, "XSCutLinesBankStations", GeoRasNetConfig.g_pApProgMgr.GetResString(ApFramework9.ApKeyConstants.g_sHTMLHelpFile), "")
                ' An empty lookup falls back to the caption, giving "Create Bank Points"; IIf
                ' returns Object, which is converted back to String.
                m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

                ' Any open edit session is closed before the layer is created, saving edits only
                ' when the user answers Yes.
                If m_pEditor.EditState = esriEditState.esriStateEditing Then
                    If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Bank Stations") = MsgBoxResult.Yes Then
                        m_pEditor.StopEditing(True)
                    Else
                        m_pEditor.StopEditing(False)
                    End If
                End If

                ' isilent 0 allows the result message boxes; CInt turns the Boolean into -1 for
                ' True and 0 for False.
                iRet = CInt(CreateBankPointsWp(0))

            Catch ex As System.Exception
                ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, _
                "Warning", False, -1)
            End Try

        Finally

        End Try

    End Sub

#Region "Create Bank Points"
    ''' <summary>
    ''' Classic On Error handling: a runtime error, or the explicit GoTo when no layers come back,
    ''' reaches ErrorHandler and returns False. Every other path, including the cancelled-input
    ''' case, returns True.
    ''' </summary>
    Private Function CreateBankPointsWp(ByVal isilent As Integer) As Boolean
        On Error GoTo ErrorHandler

        If GeoRasNetConfig.g_pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim pLayer As ApFramework9.ApLayers
        Dim pColl As Microsoft.VisualBasic.Collection
        Dim pLayers As ApFramework9.dCollection
        Dim sMsg As String
        Dim sTemp As String
        Dim pLayersUsedByWrap As ArrayList
        Dim pParams As ArrayList

        ' These ten values are passed positionally to Layers2ArrayList, so their order must match
        ' that function's parameter order.
        Dim sName As String = "BankPoints"
        Dim sDrawOrder As String = "0"
        Dim sFeatureType As String = "8"
        Dim sLyrClassType As String = "0"
        Dim sHide As String = "1"
        Dim sRenderingProp As String = "1"
        Dim sReturnWhenMissing As String = "False"
        Dim sCatalogName As String = "BankPoints"
        Dim sDisplayName As String = "Bank Points"
        Dim sWrapperName As String = "BankPoints"

        'Set Parameters  (these params are used if no xml is passed to GetAppLayers Function

        pLayersUsedByWrap = MiscUtil.Layers2ArrayList(sName, sDrawOrder, sFeatureType, sLyrClassType, sHide, sRenderingProp, sReturnWhenMissing, sCatalogName, sDisplayName, sWrapperName)

        Dim sCaption As String = "Create bank points Layer"
        ' The dialog parameters are the caption, help file, help topic, 0, the focus map's element
        ' name and the configured node name.
        pParams = MiscUtil.Params2ArrayList(sCaption, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 0, GeoRasNetConfig.g_pApProgMgr.GetElementName(GeoRasNetConfig.g_pApProgMgr.pMxDoc.FocusMap), GeoRasNetConfig.g_sConfigNodeName)

        pColl = New Microsoft.VisualBasic.Collection

        'currently for both selected and available layers, pColl will be used

        pLayers = MiscUtil.GetApLayersByWrapper(GeoRasNetConfig.g_pApProgMgr, pLayersUsedByWrap, pParams, pColl, Nothing, Nothing)

        ' A Nothing result is first logged through ApErrorHandler with a format-error code, then
        ' reported by ErrorHandler.
        If pLayers Is Nothing Then
            sMsg = "Problem with input themes. Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(ApFramework9.ApErrorCode.eFormatError, "CreateBankPointsWp", sMsg)
            GoTo ErrorHandler
        End If
        'Set Input Themes
        pLayer = pLayers.GetValue(CStr(0))
        If pLayer Is Nothing Then 'first value is the main input feature class
            sMsg = "Problem with input themes.  Operation cancelled!"
            ' The shared g_oAppErr is overwritten with this call's error, which is shown only when
            ' its Number differs from eNoError.
            GeoRasNetConfig.g_oAppErr = pLayers.GetValue(CStr(1))
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                If GeoRasNetConfig.g_oAppErr.Number <> ApFramework9.ApErrorCode.eNoError Then
                    sTemp = GeoRasNetConfig.g_oAppErr.toString()
                    MsgBox(sTemp & " " & sMsg, MsgBoxStyle.OkOnly, sCaption)
                End If
            End If
            Return True
        End If

        If Not pLayer Is Nothing Then
            ' Only in non-silent mode does the user see a result; the success text also asks them
            ' to digitize the features.
            If isilent = 0 Then
                If Err.Number = 0 Then
                    MsgBox("BankPoints layer created successfully!" & vbLf & "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, sCaption)
                Else
                    MsgBox("Error occurred while creating BankPoints layer!", MsgBoxStyle.OkOnly, sCaption)
                End If
            End If
        End If

        Return True

' The framework error object takes precedence over the VB Err object when deciding what to show.
ErrorHandler:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Number <> ApFramework9.ApErrorCode.eNoError Then
                sTemp = GeoRasNetConfig.g_oAppErr.toString()
                MsgBox(sTemp, MsgBoxStyle.OkOnly, sCaption)
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, MsgBoxStyle.OkOnly, sCaption)
        End If

        Return False
    End Function
#End Region
End Class
