' An ArcMap command that asks the framework for a "BlockedObs" vector layer carrying a HydroID
' field, then gives that layer a black, forward-diagonal hatched fill. OnCreate keeps the ArcMap
' hook and loads the XML configuration. OnClick reloads it, requires a saved document, resolves
' the help topic and calls CreateBlockedWp. CreateBlockedWp packs the layer description, dialog
' parameters and field spec into lists for MiscUtil.GetApLayersByWrapper, unpacks the returned
' collection and passes the layers to CreateBlockedWk, which symbolizes them and returns 0 or -1.
' OnClick depends on m_pApp, which is only set when OnCreate receives an ArcMap application.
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
''' The ComClass attribute publishes the class to COM under the three identifiers below, and the
''' registration functions place it in the ArcMap command category so ArcMap can list it as a
''' command.
''' </summary>
<ComClass(clsMGeomCreateBlocked.ClassId, clsMGeomCreateBlocked.InterfaceId, clsMGeomCreateBlocked.EventsId)> _
  Public Class clsMGeomCreateBlocked
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class and its COM interfaces.
    ' If you change them, existing clients will no longer be able to access the class.
    Public Const ClassId As String = "CA8A95FE-7F7D-4518-B14A-CAFFFE7F2BA0" 'CLSID for this class
    Public Const InterfaceId As String = "7503264C-4AF6-4813-B375-A23682AD6730" 'Interface
    Public Const EventsId As String = "99AABCBC-51D3-4D0F-87C9-2CF002E94C5E" 'Events interface
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration calls this with the class's registry key and adds the class to the ArcMap
    ''' commands component category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the category with ArcGIS Commands category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Undoes Reg when the assembly is unregistered, removing the class from the ArcMap commands
    ''' category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'UnregisterFunction
        'Unregister the category with ArcGIS Commands category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Set only in OnCreate when the hook is an ArcMap application; OnClick and CreateBlockedWk
    ''' dereference it, so if it is unset the resulting exception ends in their catch blocks.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    'Locals
    Private m_pEditor As IEditor

    Private m_sHelpTopic As String
    ''' <summary>
    ''' Written by CreateBlockedWk: empty on success, and the title, a newline and the exception
    ''' text on failure.
    ''' </summary>
    Private m_err As String  'used to pass error message between private methods
    Private m_lErr As Integer  'used to pass error number
    Private m_ApConfig As ApConfig

#Region "Constructor"

    'construcor
    Public Sub New()
        ' BaseCommand's constructor runs first, then the inherited caption, category, message,
        ' tooltip and name fields are filled in; the category "GeoRasNet" groups this command with
        ' others that share it.
        MyBase.new()

        Try
            m_caption = "Blocked Obstructions"
            m_category = "GeoRasNet"
            m_message = "Blocked Obstructions"
            m_toolTip = "Blocked Obstructions"
            m_name = "Blocked Obstructions"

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
            ' Only ArcMap hooks are stored; in any other host the application and document fields
            ' stay Nothing.
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook    'need for the Ap function calls
                m_pMXDoc = m_pApp.Document
                ' Loads the XML configuration when the command is created, so configuration values
                ' exist before the first click.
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
            ' The configuration is reloaded on every click, and the focus map is read again,
            ' because the user may have switched documents or maps since creation.
            Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' Stops the command when the document is unsaved, showing the given prompt under the
            ' command's tooltip as title.
            Dim bIsSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bIsSaved = False Then Exit Sub

            ' Retries the configuration load if the loaded flag is still false after the earlier
            ' call.
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")

                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")


            End If

            'link to the existing Framework
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' Looks up the help topic under the "CreateBlockedObstructions" function key of the
            ' current configuration node.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateBlockedObstructions", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpButtonText), "", "")

            ' An empty lookup falls back to the caption, so "" becomes "Blocked Obstructions".
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' Passing 0 selects the non-silent mode, so the success or failure message box is
            ' shown.
            CreateBlockedWp(0)

        Catch e As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & e.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' The command is enabled whatever the document or editor state.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' A nonzero isilent suppresses only the final success or failure box; framework and
    ''' input-layer problems are reported either way.
    ''' </summary>
    Private Sub CreateBlockedWp(ByVal isilent As Integer)
        Dim sTitle As String

        Try
            If ApConfigWork.pApProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim sTheme1 As String = "BlockedObs"
            Dim iTheme1 As String = "0"      'layertype - 0=ApVectorLayer, 1=ApRasterLayer
            Dim iTheme1a As String = "8"   'layerdef
            Dim iTheme2 As String = "0"     'file
            Dim ilayerloadtype As String = "4"  'file
            Dim iVisib As String = "1"     '0=invisible, 1=visible
            Dim iActive As String = "False"     '0=nonactive, 1=active
            Dim sName As String = "BlockedObs"
            Dim sAlias As String = "Blocked Obstructions"
            Dim sTag As String = "BlockedObs"

            Dim myArray As ArrayList

            myArray = MiscUtil.Layers2ArrayList(sTheme1, iTheme1, iTheme1a, iTheme2, ilayerloadtype, iVisib, iActive, sName, sAlias, sTag)

            sTitle = "Create Blocked Obstructions"

            Dim sActiveMapName As String, sActiveMapTable As String
            sActiveMapName = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
            ' The active map table is passed as the string "0".
            sActiveMapTable = CStr(0)

            Dim sParamArray As ArrayList
            ' Dialog parameters for the wrapper: title, help file, help topic, map table, map name
            ' and configuration node.
            sParamArray = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sActiveMapTable, sActiveMapName, ApConfig.ConfigNodeName(""))

            Dim colLayerFields As Collection
            colLayerFields = New Collection()


            With colLayerFields
                ' One comma-separated specification per field, keyed by the layer name
                ' "BlockedObs"; this layer needs only HydroID.
                .Add("BlockedObs, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            End With
            '0 -integer, 1-double, 2-text 3-shapefile


            Dim myApLayers As dCollection
            ' Nothing here means the layers could not be resolved; otherwise item 0 holds the
            ' ApLayers and item 1 an error object.
            myApLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, myArray, sParamArray, colLayerFields, Nothing, Nothing)
            If myApLayers Is Nothing Then
                Dim MsgToUser = "Problem with input themes. Operation cancelled!"
                MsgBox(MsgToUser, , sTitle)
                Exit Sub
            End If


            Dim playerbridge As ApLayers = myApLayers.GetValue(0)
            If playerbridge Is Nothing Then
                Dim MsgToUser = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = myApLayers.GetValue(1)
                If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
                    ' An error message of "20000" marks a user cancel and produces no box; every
                    ' branch of this block exits.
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
            ' The worker returns 0 when the layer was symbolized and -1 when it failed.
            iRet = CreateBlockedWk(ApConfigWork.pApProgMgr, playerbridge, sTitle)
            If iRet = 20000 Then
                Exit Sub
            End If

            If isilent = 0 Then
                If iRet = 0 Then
                    MsgBox("Blocked Obstructions layer created successfully!" & vbLf & "Complete layer by digitizing features.", MsgBoxStyle.OkOnly, sTitle)
                Else
                    MsgBox("Error occurred while creating Blocked Obstructions layer! ", MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.OkOnly, sTitle)
            Exit Sub
        Finally


        End Try

    End Sub



    ''' <summary>
    ''' Symbolizes the layer tagged "BlockedObs" in cApLayers; it reports failure through its return
    ''' value and m_err rather than by raising.
    ''' </summary>
    Private Function CreateBlockedWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        Dim iret As Integer
        Dim m_pCursor As IMouseCursor
        Try
            ' The cursor object is created only when debugging is off, and the SetCursor call
            ' below uses the same test, so it is never called on Nothing.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then

                m_pCursor = New MouseCursor
            End If
            Dim i As Integer
            Dim MsgToUser As String
            If cApLayers Is Nothing Then
                i = 20003
                MsgToUser = "Problem with the input layers,Operation cancelled!"
                Exit Function
            End If
            ' An empty layer set returns -1 with m_err set, before any layer is touched.
            If cApLayers.Count() = 0 Then
                i = 20003
                MsgToUser = "Problem with input layers,Operation cancelled!"
                m_err = MsgToUser
                Return -1
            End If
            Dim l, iLayerCount As Integer
            Dim pALayerCrtBlocked As ApLayer
            Dim pFeatLayerCrtBeocked As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pLayerCrtBlocked As ESRI.ArcGIS.Carto.ILayer
            Dim pGeoLayerCrtBlocked As ESRI.ArcGIS.Carto.IGeoFeatureLayer
            Dim pColor As IColor
            Dim pOutLine As ILineSymbol
            Dim pRenderer As ISimpleRenderer
            Dim sLayerClassName As String

            Dim sLayerCrtBlocked As String = ""
            ' When the framework debug level is positive, a message box lists the BlockedObs
            ' layer's tag and text before symbolizing.
            If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
                pALayerCrtBlocked = cApLayers.GetApLayerByTagName("BlockedObs")
                iLayerCount = cApLayers.Count()
                For l = 0 To iLayerCount
                    l = l + 1
                    sLayerCrtBlocked = sLayerCrtBlocked & "Layer" & l & "=" & pALayerCrtBlocked.TagName & vbLf
                    sLayerCrtBlocked = sLayerCrtBlocked & "  " & pALayerCrtBlocked.ToString() & vbLf
                Next
                MsgBox(sLayerCrtBlocked, , sTitle)
            End If

            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                m_pCursor.SetCursor(2)
            End If
            ' Clears the first status bar pane.
            m_pApp.StatusBar.Message(0) = ""


            ' The lookup uses the same tag as sTag in CreateBlockedWp; if no layer has that tag,
            ' reading pLayer raises and the function returns -1.
            pALayerCrtBlocked = cApLayers.GetApLayerByTagName("BlockedObs")

            pLayerCrtBlocked = pALayerCrtBlocked.pLayer
            ' Option Strict Off allows these implicit interface casts; a layer that is not a
            ' feature layer fails here and returns -1.
            pFeatLayerCrtBeocked = pLayerCrtBlocked
            pGeoLayerCrtBlocked = pFeatLayerCrtBeocked

            pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 0, 0)
            pOutLine = New SimpleLineSymbol
            pOutLine.Color = pColor
            pOutLine.Width = 1
            ' The renderer is cast to ISimpleRenderer, so a layer that uses another renderer type
            ' ends in the catch block.
            pRenderer = pGeoLayerCrtBlocked.Renderer

            'create a simpleFillSymbol
            Dim pSimpleFillSymbol As ISimpleFillSymbol
            ' Black outline, 1 point wide, over a black forward-diagonal hatch.
            pSimpleFillSymbol = ApConfigWork.pApProgMgr.pUtils.CreateSimpleFillSymbol(pColor, pOutLine, esriSimpleFillStyle.esriSFSForwardDiagonal)
            pRenderer.Symbol = pSimpleFillSymbol
            ' UpdateContents refreshes the table of contents, and Refresh redraws the view so the
            ' new symbol appears at once.
            ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
            m_err = ""

            iret = 0
        Catch ex As Exception
            ' Failure text is the title, a newline, then the exception message, e.g. "Create
            ' Blocked Obstructions" followed by the error on its own line.
            m_err = sTitle & System.Environment.NewLine & ex.Message
            iret = -1
        End Try
        Return iret
    End Function


End Class 'clsMGeomCreateBlocked
