' An ArcMap toolbar command that, when clicked, asks the framework to build a BankPoints layer and
' reports the outcome in message boxes. The COM registration hooks add the class to the ArcMap and
' controls command categories so ArcMap can list it. OnCreate keeps the application and document
' from the hook. OnClick refreshes the document and focus map, requires a saved document, closes
' any open edit session, then calls CreateBankPointsWp. That method packs the layer description
' and help parameters into array lists, passes them to the layer wrapper, and reads either an
' ApLayers object or an ApError from the returned collection.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports System.Windows.Forms
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.ConversionTools


<ComClass(clsMGeomCreateBankPts.ClassId, clsMGeomCreateBankPts.InterfaceId, clsMGeomCreateBankPts.EventsId),
 ProgId("TelnoVik.clsMGeomCreateBankPts")>
Public NotInheritable Class clsMGeomCreateBankPts
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "10eaf4b4-51ab-441a-80c7-e33db4b9a3cf" 'Guid
    Public Const InterfaceId As String = "c89b096b-9e0d-4a2b-88f0-b464b0f75b47" 'Guid
    Public Const EventsId As String = "b1c4aa88-66af-44c7-804c-6a2d9cc3b980" 'Guid
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support 
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support 
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string emit literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid} for the GUID of the type being registered.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ControlsCommands.Register(regKey)
        GMxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ControlsCommands.Unregister(regKey)
        GMxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region
    Private m_application As IApplication
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As New GeoRasNetConfig
    Private m_pUtils As New ApUtilsGen
    Private m_pBitmap As Image
    Private m_sHelpTopic As String
    Private m_pEditor As IEditor
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Public Sub New()
        MyBase.New()
        m_category = "GeoRasNet"
        m_caption = "Bank Points"
        m_message = "Create Bank Points"
        m_toolTip = "Create Bank Points"
        m_name = "Create Bank Points"

    End Sub

    ''' <summary>
    ''' The hook is kept only when it is an ArcMap application. For any other host m_pApp stays
    ''' Nothing, and the later OnClick dereference throws into its catch handler.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then

                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

        Catch exc As Exception
            Call ApConfigBasic.ShowMsg("ApCommand creation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            ' The document and focus map are re-read on every click, since the active document or
            ' map can change after OnCreate.
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' A False result ends the click before any edit session or layer is touched.
            Dim resp As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip)
            If resp = False Then
                Exit Sub
            End If
           
            m_pEditor = ApConfigWork.Editor
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
                ApConfig.ConfigNodeName() = ApConfig.ConfigNodeName()
                ApConfig.ConfigNodeName() = ApConfig.ConfigNodeName()
            End If
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' The help topic comes from the XSCutLinesBankStations parameter of the current
            ' configuration node, with the framework's not-available resource string as the
            ' fallback value.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(), "XSCutLinesBankStations", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apResNotAvailable))
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' Any open edit session is ended before the layer is created: Yes keeps the edits and
            ' No discards them.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", vbYesNo, "Bank Stations") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            Dim lResp As Boolean = CreateBankPointsWp()
            Dim lNum As Integer
            lNum = CInt(lResp)
        Catch exc As Exception
            Call ApConfigBasic.ShowMsg("ApCommand activation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' A non-zero isilent suppresses the created-layer messages, but the input-theme problem
    ''' messages still show. Returns True when the end of the Try block is reached. It returns
    ''' False, the default, when the framework check fails, when the wrapper returns Nothing, or
    ''' after an exception.
    ''' </summary>
    Private Function CreateBankPointsWp(Optional ByVal isilent As Integer = 0) As Boolean
        Dim sHelpTopic As String
        Dim lErr As Integer
        Try
            If ApConfigWork.pApProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Function
            End If

            ' These strings describe the one layer to request: its name, identifiers, category and
            ' the theme, geometry type, template, default, editable and extension values, all
            ' passed as text.
            Dim sLayerName As String = "BankPoints"
            Dim lTheme As String = "0"
            Dim lGeomType As String = "8"
            Dim lTemplate As String = "0"
            Dim lDefault As String = "1"
            Dim lEditable As String = "1"
            Dim lExtension As String = "False"
            Dim pID As String = "BankPoints"
            Dim pID2 As String = "Bank Points"
            Dim pCategory As String = "BankPoints"

            Dim pApLayersArr As ArrayList = MiscUtil.Layers2ArrayList(sLayerName, lTheme, lGeomType, lTemplate, lDefault, lEditable, lExtension, pID, pID2, pCategory)
            sHelpTopic = "Create bank points Layer"
            Dim pApMapName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
            ' The map name is passed as the text "0", while the focus map's framework element name
            ' travels separately in pApMapName.
            Dim pMapName As String = CStr(0)
            Dim pParamsArr As ArrayList = MiscUtil.Params2ArrayList(sHelpTopic, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, pMapName, pApMapName, ApConfig.ConfigNodeName())
            Dim pParamsCol As New Collection

            ' The returned collection holds the ApLayers result first and, when that result is
            ' missing, an ApError second. A Nothing collection cancels the whole operation.
            Dim pApLayers As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, pApLayersArr, pParamsArr, pParamsCol, Nothing, Nothing)

            Dim sErr As String
            If pApLayers Is Nothing Then
                sErr = "Problem with input themes. Operation cancelled!"
                MsgBox(sErr, MsgBoxStyle.OkOnly, sHelpTopic)
                GoTo ExitSub
            End If

            Dim cApLayers As ApLayers = CType(pApLayers.GetValue(0), ApLayers)

            If cApLayers Is Nothing Then
                sErr = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = CType(pApLayers.GetValue(1), ApError)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' An error whose message is the text 20000 is passed over silently. Any other
                    ' error is shown ahead of the cancellation notice.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim strErrTmp As String
                        strErrTmp = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(strErrTmp & " " & sErr, MsgBoxStyle.OkOnly, sHelpTopic)
                    End If
                End If

            Else
                ' lErr is local and not assigned in this method, so it is zero here and the
                ' success message is the one shown when isilent is zero.
                If lErr <> 20000 Then
                    If isilent = 0 Then
                        If lErr = 0 Then
                            MsgBox("BankPoints layer created successfully!" & vbLf & "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, sHelpTopic)
                        Else
                            MsgBox("Error occurred while creating BankPoints layer!" & vbLf & m_err, MsgBoxStyle.OkOnly, sHelpTopic)
                        End If
                    End If
                End If
            End If
            ' Reached both when layers were returned and when cApLayers was Nothing, so True does
            ' not by itself mean the layer exists.
            CreateBankPointsWp = True
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.OkOnly, sHelpTopic)
            GoTo ExitSub
        End Try
' VB labels ignore case, so this is the target of the GoTo ExitSub jumps, which leave the return
' value at False.
Exitsub:
    End Function

End Class
