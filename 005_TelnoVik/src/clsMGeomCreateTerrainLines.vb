' Adds an ArcMap command that prepares the Terrain Line layer and gives it a line symbol. OnCreate
' keeps the application when ArcMap hosts the command and loads the TelnoVik.xml settings. OnClick
' reloads those settings and stops unless the document is saved and the framework manager exists.
' It then looks up a help topic and calls CreateTerrainLineLayerWp. That wrapper describes the
' wanted layer to the ApFramework helpers and gets back an ApLayers set or an ApError. It passes
' the set to CreateTerrainLineLayerWk, which sets the symbol and refreshes the map. Both helpers
' use On Error GoTo and report through integer codes, where 20000 means show no message.
Option Strict Off
Option Explicit On


Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.ApFramework
Imports System.CodeDom
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools

''' <summary>
''' The three GUID constants give the command its COM identity; changing ClassId gives a new CLSID,
''' so anything registered under the old one no longer finds this command.
''' </summary>
<ComClass(clsMGeomCreateTerrainLines.ClassId, clsMGeomCreateTerrainLines.InterfaceId, clsMGeomCreateTerrainLines.EventsId), _
ProgId("TelnoVik.clsMGeomCreateTerrainLines")> _
Public NotInheritable Class clsMGeomCreateTerrainLines
    Inherits BaseCommand
#Region "GUID"

    Public Const ClassId As String = "e0302429-aeed-4636-9597-92287fccc4d7"
    Public Const InterfaceId As String = "1910b14c-e93d-40bf-a417-59027ca1da7d"
    Public Const EventsId As String = "29eb6298-9556-4e22-bf39-1e084a1e45be"

#End Region

#Region "Variable"
    ''' <summary>
    ''' Set only in OnCreate when the hook is an ArcMap application; OnClick and the worker's status
    ''' bar call depend on it.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap

    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor

    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Int32
    Private m_ApConfig As ApConfig

#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in the format string produce literal braces, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{guid} for the command category registrar.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands is the ArcMap commands category, so the class appears in the Customize dialog
        ' as a command rather than a menu.
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    Public Sub New()

        MyBase.m_category = "GeoRasNet" 'localize text 
        MyBase.m_caption = "Terrain Split Lines"  'localize text
        MyBase.m_message = "Terrain Split Lines"
        MyBase.m_toolTip = "Terrain Split Lines"
        MyBase.m_name = "Terrain Split Lines"

    End Sub
    ''' <summary>
    ''' Any exception here is caught and shown as a warning, so a failed load does not stop ArcMap
    ''' from creating the button.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = m_pApp.Document

                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Steps run in order: load settings, check the document is saved, confirm the framework
    ''' manager, read the help topic, then build the layer; any step can end the click early.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            'code from here to "if" is just preparation don't remove it
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            'prepare for working with arcGIS object
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            'this is PAT standard to check if document is saved before doing anything
            Dim bIsDocSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            ' An unsaved document ends the click with no further message.
            If bIsDocSaved = False Then
                Exit Sub
            End If
            'check that Ap parameters are loaded
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            ' Copies the framework manager into apProgMgr so later helper calls use the same
            ' instance; the Nothing check that follows stops the command when the framework is not
            ' loaded.
            ApConfigWork.apProgMgr = ApConfigWork.pApProgMgr                      'ApUtils.pUtils is hook to key utils, e.g.Progressor, default language for warning messages, aoInitialize....

            'arcGis object pointer
            If ((ApConfigWork.pApProgMgr Is Nothing)) Then
                Exit Sub
            End If

            'Get help file topic for linked to the button on the form
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateStreamCenterline", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyErrHelpTopic), "", "")
            ' When the configured help topic is blank, the button caption is used as the topic
            ' instead.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)


            'activate command button
            CreateTerrainLineLayerWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled; the saved-document and framework checks happen at click time
            ' instead.
            Return True

        End Get
    End Property
    'this is to create TerrainLine Layer
    Private Sub CreateTerrainLineLayerWp(ByVal isilent As Integer)
        ' Passing 0 for isilent shows the success or failure message at the end.
        On Error GoTo L0
        If ((ApConfigWork.pApProgMgr Is Nothing)) Then Call MsgBox("ApFramework is not loaded, load the framework and try again!") : Exit Sub


        Dim sErr As String
        Dim sCommand As String = "TerrainLine"

        Dim loTerrainLineLayers As ApLayers

        Dim lTerrainLineIndex As String = "0"
        Dim lTerrainLineType As String = "8"
        Dim lTerrainLineNetwork As String = "0"        'undefined
        Dim lTerrainLineDirection As String = "3" '1=forward, 2=backward, 3=both
        Dim lTerrainLineStatus As String = "1" 'on
        Dim lTerrainLineVisible As String = "False" 'hidden
        Dim sTerrainLineTagName As String = "TerrainLine"
        Dim lTerrainLineTitle As String = "Terrain Line"
        Dim sTerrainLineInitPath As String = ""

        ' The layer description is packed positionally into an ArrayList, so the argument order
        ' must match what Layers2ArrayList expects.
        Dim alTerrainLineAtts As ArrayList = MiscUtil.Layers2ArrayList(sCommand, lTerrainLineIndex, lTerrainLineType, lTerrainLineNetwork, lTerrainLineDirection, lTerrainLineStatus, lTerrainLineVisible, sTerrainLineTagName, lTerrainLineTitle, sTerrainLineInitPath)

        Dim sTitle As String = "Create Terrain Split Line Layer"
        Dim sMxDoc As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        ' Assigning 0 to a String gives "0" under Option Strict Off; it goes into the parameter
        ' list as the silent flag.
        Dim iIsSilent As String = 0
        Dim alParams As ArrayList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, iIsSilent, sMxDoc, ApConfig.ConfigNodeName(""))
        Dim Feat_Type_Fields_DomVal As New Collection

        ' A single comma-separated entry tied to the TerrainLine feature type, passed whole to the
        ' layer wrapper.
        Feat_Type_Fields_DomVal.Add("TerrainLine, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")

        ' The returned collection holds the ApLayers set at index 0 and an ApError at index 1; a
        ' Nothing result means the wrapper could not run at all.
        Dim lTerrainLineFeatureLayers As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, alTerrainLineAtts, alParams, Feat_Type_Fields_DomVal, Nothing, Nothing)
        If lTerrainLineFeatureLayers Is Nothing Then
            sErr = "Problem with input themes. Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "CreateTerrainLineLayerWk", sErr)
            GoTo L0 'this return doesn't work, still goes through UserErr
        End If

        loTerrainLineLayers = CType(lTerrainLineFeatureLayers.GetValue(0), ApLayers)

        'first check the above retrieved components for validity
        If loTerrainLineLayers Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = CType(lTerrainLineFeatureLayers.GetValue(1), ApError)
            If (GeoRasNetConfig.g_oAppErr Is Nothing) = False Then
                ' An error whose message is "20000" is treated as already handled, so no box is
                ' shown.
                If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                    Dim myerr = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(myerr & " " & sErr, MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
            Exit Sub
        End If

        Dim lTerrainLineCreateError As Integer
        lTerrainLineCreateError = CreateTerrainLineLayerWk(ApConfigWork.pApProgMgr, loTerrainLineLayers, sTitle)
        ' Worker results: 0 means success, 20000 means stay silent, any other value is a failure;
        ' for example, an empty layer set returns 20003 and shows the error box.
        If lTerrainLineCreateError <> 20000 Then
            If isilent = 0 Then
                If lTerrainLineCreateError = 0 Then
                    MsgBox("Terrain Line layer created successfully!" & vbLf & "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, sTitle)
                Else
                    MsgBox("Error occurred while creating Terrain Line layer!", MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
        End If
        Exit Sub
' Shows only Err.Description when a framework error other than 20000 is recorded, or the error
' number and description when none is recorded.
L0:
        'error handling 
        'error outside of the worker function- in "caller"
        If (GeoRasNetConfig.g_oAppErr Is Nothing) = False Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim myerr = Err.Description
                MsgBox(myerr, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If
    End Sub
    ''' <summary>
    ''' Returns 0 on success, or the runtime error number, or the code held in j when a check jumps
    ''' to L0 with no runtime error.
    ''' </summary>
    Private Function CreateTerrainLineLayerWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo L0
        Dim sErr As String
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim j As Integer
        ' The wait cursor is created and later set only when debugging is off, so both lines must
        ' keep the same condition.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor

        If cApLayers Is Nothing Then
            j = 20003
            sErr = "Problem with the input layers,Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "CreateTerrainLineLayerWk", sErr)
            GoTo L0
        End If
        If cApLayers.Count = 0 Then
            j = 20003
            sErr = "Problem with input layers,Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "CreateTerrainLineLayerWk", sErr)
            GoTo L0
        End If
        Dim i As Integer
        Dim pApLayer As ApLayer
        ' At a debug level above zero, a text listing of the TerrainLine layer is shown in a
        ' message box before any styling.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            pApLayer = cApLayers.GetApLayerByTagName("TerrainLine")
            For i = 0 To cApLayers.Count
                i += 1
                sErr &= "Layer" & CStr(i) & "=" & pApLayer.TagName & vbNewLine
                sErr &= "  " & pApLayer.ToString & vbNewLine
            Next i

            MsgBox(sErr, , sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)
        ' Clears the first status bar pane.
        m_pApp.StatusBar.Message(0) = ""

        pApLayer = cApLayers.GetApLayerByTagName("TerrainLine")
        ' The layer object is used as both IFeatureLayer and IGeoFeatureLayer through implicit
        ' casts allowed by Option Strict Off.
        Dim pFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer = pApLayer.pLayer
        Dim pGeoFeatureLayer As ESRI.ArcGIS.Carto.IGeoFeatureLayer = pFeatLayer

        Dim pColorLine As IColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(230, 30, 255)

        'Create a line symbol
        Dim sls As ILineSymbol
        sls = New SimpleLineSymbol
        sls.Color = pColorLine
        ' A width of 2 is in points, giving a 2-point line of RGB 230, 30, 255.
        sls.Width = 2

        'Set up line symbol
        Dim sLineRender As ISimpleRenderer
        ' The current renderer is cast to ISimpleRenderer; a layer with another renderer type
        ' raises an error here, which jumps to L0 and returns that error number.
        sLineRender = pGeoFeatureLayer.Renderer
        sLineRender.Symbol = sls

        ' UpdateContents refreshes the table of contents and Refresh redraws the map so the new
        ' symbol shows at once.
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        ' Err.Number is 0 here when no error occurred, so a normal run returns 0.
        CreateTerrainLineLayerWk = Err.Number
        Exit Function
L0:
        'module level Error handler
        CreateTerrainLineLayerWk = IIf(Err.Number <> 0, Err.Number, j)

        If (GeoRasNetConfig.g_oAppErr Is Nothing) = False Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim myerr = Err.Description
            End If
        Else
        End If
    End Function
End Class
