' An ArcMap command that asks the framework for a "Bridges" vector layer with HydroID, ProfileM,
' USDistance, TopWidth and NodeName fields, then draws it with a grey line symbol 2 points wide.
' OnCreate stores the ArcMap hook and loads the XML configuration. OnClick reloads it, requires a
' saved document, resolves the help topic and calls CreateBridgesCulvertsWp. That method builds
' the layer, parameter and field lists, calls MiscUtil.GetApLayersByWrapper and hands the resolved
' ApLayers to CreateBridgesCulvertsWk. The worker returns 0 on success or -1 and leaves error text
' in m_err.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.APWR.ApFramework


''' <summary>
''' COM identity for the command; registering the assembly places it among the ArcMap commands
''' through the functions below.
''' </summary>
<ComClass(clsMGeomCreateBridge.ClassId, clsMGeomCreateBridge.InterfaceId, clsMGeomCreateBridge.EventsId)> _
  Public Class clsMGeomCreateBridge
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class and its COM interfaces.
    ' If you change them, existing clients will no longer be able to access the class.
    Public Const ClassId As String = "771E030F-EB95-4EF6-8B0C-BAED844393DA" 'CLSID for this class
    Public Const InterfaceId As String = "7C41BB19-9B40-4F2B-899B-4ED3712C8104" 'Interface
    Public Const EventsId As String = "9B13B8BF-5B0C-4C72-89CF-997FCB4D3BEA" 'Events interface
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and adds the class to the ArcMap commands category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the category with ArcGIS Commands category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Runs during COM unregistration and removes the category entry added by Reg.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'UnregisterFunction
        'Unregister the category with ArcGIS Commands category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Assigned in OnCreate only for ArcMap hooks; the click path and the worker both read it, so
    ''' an unset value ends in their catch blocks.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    'Locals
    Private m_pEditor As IEditor

    Private m_sHelpTopic As String
    ''' <summary>
    ''' Filled by the worker on every path except an early exception before its first check.
    ''' </summary>
    Private m_err As String  'used to pass error message between private methods
    Private m_lErr As Integer  'used to pass error number
    Private m_ApConfig As ApConfig


#Region "Constructor"

    'construcor
    Public Sub New()
        ' Inherited command fields are filled after the base constructor; caption, message,
        ' tooltip and name all read "Bridges/Culverts".
        MyBase.new()

        Try
            m_caption = "Bridges/Culverts"
            m_category = "GeoRasNet"
            m_message = "Bridges/Culverts"
            m_toolTip = "Bridges/Culverts"
            m_name = "Bridges/Culverts"

        Catch e As Exception
            MsgBox("ApCommand construction failure: " & e.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

#End Region
#Region "Overriden Class Methods"

    'Occurse when the command is created
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Other host applications leave m_pApp and m_pMXDoc as Nothing.
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook    'need for the Ap function calls
                m_pMXDoc = m_pApp.Document
                Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

        Catch e As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & e.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    'Occurs when the command is clicked
    Public Overrides Sub OnClick()
        Try
            ' Configuration and focus map are refreshed on each click instead of being cached from
            ' OnCreate.
            Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' An unsaved document ends the command before any layer work begins.
            Dim bIsSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bIsSaved = False Then Exit Sub

            If GeoRasNetConfig.g_bXmlLoaded = False Then
                Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")

                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")


            End If

            'link to the existing Framework
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' The help topic comes from the "CreateBridgesCulverts" key of the current
            ' configuration node.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateBridgesCulverts", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpButtonText), "", "")

            ' Falls back to the caption when the lookup is empty, e.g. "" becomes
            ' "Bridges/Culverts".
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' 0 requests the visible success or failure message.
            CreateBridgesCulvertsWp(0)

        Catch e As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & e.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Reports enabled unconditionally.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' isilent controls only the closing success or failure box; any nonzero value hides it.
    ''' </summary>
    Private Sub CreateBridgesCulvertsWp(ByVal isilent As Integer)


        Dim sTitle As String


        Try
            If ApConfigWork.pApProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' Positional layer description for Layers2ArrayList; the name, alias and tag are
            ' "Bridges", "Bridges/Culverts" and "Bridges".
            Dim sTheme1 As String = "Bridges"
            Dim iTheme1 As String = "0"      'layertype - 0=ApVectorLayer, 1=ApRasterLayer
            Dim iTheme1a As String = "8"   'layerdef
            Dim iTheme2 As String = "0"     'file
            Dim ilayerloadtype As String = "3"  'file
            Dim iVisib As String = "1"     '0=invisible, 1=visible
            Dim iActive As String = "False"     '0=nonactive, 1=active
            Dim sName As String = "Bridges"
            Dim sAlias As String = "Bridges/Culverts"
            Dim sTag As String = "Bridges"

            Dim myArray As ArrayList

            myArray = MiscUtil.Layers2ArrayList(sTheme1, iTheme1, iTheme1a, iTheme2, ilayerloadtype, iVisib, iActive, sName, sAlias, sTag)

            sTitle = "Create Bridges/Culverts"

            Dim sActiveMapName As String, sActiveMapTable As String
            sActiveMapName = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
            ' The map table argument is the string "0".
            sActiveMapTable = CStr(0)

            Dim sParamArray As ArrayList
            sParamArray = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sActiveMapTable, sActiveMapName, ApConfig.ConfigNodeName(""))

            Dim colLayerFields As Collection
            colLayerFields = New Collection()


            With colLayerFields
                ' Five field specifications for the Bridges layer, one comma-separated string
                ' each, all keyed by the layer name "Bridges".
                .Add("Bridges, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("Bridges, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
                .Add("Bridges, USDistance, 0, 2, 5, 1, 0, USDistance, USDistance, Upstream Distance")
                .Add("Bridges, TopWidth, 0, 2, 6, 1, 0, TopWidth, TopWidth, Top Width")
                .Add("Bridges, NodeName, 0, 4, 32, 0, 0, NodeName, NodeName, NodeName")

            End With
            '0 -integer, 1-double, 2-text 3-shapefile


            Dim myApLayers As dCollection
            ' Item 0 of the result holds the resolved layers and item 1 an error object; a Nothing
            ' result cancels with a message.
            myApLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, myArray, sParamArray, colLayerFields, Nothing, Nothing)
            If myApLayers Is Nothing Then
                Dim MsgToUser = "Problem with input themes. Operation cancelled!"
                MsgBox(MsgToUser, , sTitle)
                Exit Sub
            End If


            Dim cApLayers As ApLayers = myApLayers.GetValue(0)
            If cApLayers Is Nothing Then
                Dim MsgToUser = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = myApLayers.GetValue(1)
                If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
                    ' A "20000" message means the user cancelled, so no box appears; every path
                    ' through this block exits.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then  'user cancelled

                        Dim msg2 As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(msg2 & " " & MsgToUser, , sTitle)

                        Exit Sub
                    End If
                    Exit Sub
                End If
                Exit Sub
            End If
            Dim iRet As Integer
            ' 0 means the Bridges layer was symbolized; -1 means it was not.
            iRet = CreateBridgesCulvertsWk(ApConfigWork.pApProgMgr, cApLayers, sTitle)
            If iRet = 20000 Then
                Exit Sub
            End If

            If isilent = 0 Then
                If iRet = 0 Then
                    MsgBox("Bridges/Culverts layer created successfully!" & vbLf & "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, sTitle)
                Else
                    MsgBox("Error occurred while creating Bridges/Culverts layer!", MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.OkOnly, sTitle)
            Exit Sub
        Finally


        End Try

    End Sub

    ''' <summary>
    ''' Validates the layer set, optionally lists it in debug mode, then assigns the grey line
    ''' symbol to the layer's simple renderer.
    ''' </summary>
    Private Function CreateBridgesCulvertsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        Dim m_pCursor As IMouseCursor
        Try
            ' Cursor creation and the later SetCursor share this debug test, so the cursor is only
            ' used when it exists.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then

                m_pCursor = New MouseCursor
            End If
            Dim i As Integer
            Dim MsgToUser As String
            ' Both a missing and an empty layer set return -1 with m_err set.
            If cApLayers Is Nothing Then
                i = 20003
                MsgToUser = "Problem with the input layers,Operation cancelled!"
                m_err = MsgToUser
                Return -1
            End If
            If cApLayers.Count() = 0 Then
                i = 20003
                MsgToUser = "Problem with input layers,Operation cancelled!"
                m_err = MsgToUser
                Return -1
            End If
            Dim l, iLayerCount As Integer
            Dim pALayerCrtBoundary As ApLayer
            Dim pFeatLayerCrtBoundary As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pLayerCrtBoundary As ESRI.ArcGIS.Carto.ILayer
            Dim pGeoLayerCrtBoundary As ESRI.ArcGIS.Carto.IGeoFeatureLayer
            Dim pColor As IColor
            Dim pOutLine As ILineSymbol
            Dim pRenderer As ISimpleRenderer
            Dim sLayerClassName As String

            Dim sLayerCrtBoundary As String = ""
            ' In debug mode the box repeats the Bridges layer's tag and text once per layer; with
            ' a count of 3 it lists Layer1 to Layer3.
            If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
                iLayerCount = cApLayers.Count()
                pALayerCrtBoundary = cApLayers.GetApLayerByTagName("Bridges")
                For l = 1 To iLayerCount
                    sLayerCrtBoundary = sLayerCrtBoundary & "Layer" & l & "=" & pALayerCrtBoundary.TagName & vbLf
                    sLayerCrtBoundary = sLayerCrtBoundary & "  " & pALayerCrtBoundary.ToString() & vbLf
                Next
                MsgBox(sLayerCrtBoundary, , sTitle)
            End If

            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                m_pCursor.SetCursor(2)
            End If
            ' Clears the first status bar pane.
            m_pApp.StatusBar.Message(0) = ""


            ' The tag must match sTag in CreateBridgesCulvertsWp; a failed lookup raises on the
            ' next line and returns -1.
            pALayerCrtBoundary = cApLayers.GetApLayerByTagName("Bridges")

            pLayerCrtBoundary = pALayerCrtBoundary.pLayer
            ' Implicit casts under Option Strict Off; a layer that is not a geo feature layer ends
            ' in the catch block.
            pFeatLayerCrtBoundary = pLayerCrtBoundary
            pGeoLayerCrtBoundary = pFeatLayerCrtBoundary

            ' Mid grey (128,128,128) line symbol, 2 points wide, set directly as the renderer's
            ' symbol.
            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 128, 128)
            pOutLine = New SimpleLineSymbol
            pOutLine.Color = pColor
            pOutLine.Width = 2.0
            pRenderer = pGeoLayerCrtBoundary.Renderer
            pRenderer.Symbol = pOutLine
            ' Refreshes the table of contents and redraws the view so the new symbol shows at
            ' once.
            ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
            m_err = MsgToUser

            Return 0
        Catch ex As Exception
            ' On any exception m_err holds the title and the message on separate lines, and the
            ' function returns -1.
            m_err = sTitle & System.Environment.NewLine & ex.Message
            Return -1
        End Try

    End Function

End Class 'clsMGeomCreateBridge
