' Adds an ArcMap command that has the framework build a StorArea polygon layer and then fills it
' with a solid color and a matching outline. OnCreate keeps the application and loads the XML
' configuration. OnClick reloads that configuration, stops unless the document is saved, reads the
' help topic and calls CreateStoreAreaWp. That routine describes the layer, parameters and schema,
' gets an ApLayers collection from MiscUtil.GetApLayersByWrapper and passes it to
' CreateStoreAreaWk, whose integer result chooses the message. Errors are shared through
' GeoRasNetConfig.g_oAppErr, where the message "20000" keeps error boxes hidden.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.Utils

''' <summary>
''' The three GUID constants give this command its own COM identity, separate from the other
''' commands of the category.
''' </summary>
<ComClass(clsMGeomCreateStoreArea.ClassId, clsMGeomCreateStoreArea.InterfaceId, clsMGeomCreateStoreArea.EventsId)> _
Public Class clsMGeomCreateStoreArea
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "52942C48-8B99-42E7-9EDE-2719376ACE03"
    Public Const InterfaceId As String = "4BC9CC35-0387-4F14-B726-48BC1CF2C472"
    Public Const EventsId As String = "59402B57-FCA2-46D1-808F-F330EA4F718A"
#End Region

    ''' <summary>
    ''' Set only by OnCreate for an ArcMap hook and then used by OnClick and CreateStoreAreaWk
    ''' without a null check.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap

    Private GeoRasNetConfig As TelnoVik.GeoRasNetConfig

    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' Set in OnClick and carried into the parameter list built by CreateStoreAreaWp.
    ''' </summary>
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

    ''' <summary>
    ''' COM registration hook that files the class under the ArcMap command category.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    Sub New()
        Try

            m_caption = "Storage Areas" 'localizable text 
            m_category = "GeoRasNet"  'localizable text 
            m_message = "Storage Areas" 'localizable text 
            m_toolTip = "Storage Areas" 'localizable text 
            m_name = "Storage Areas" 'unique id, non localizable (e.g. "MyCategory_MyCommand")

        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Fields stay Nothing for any hook that is not an ArcMap application.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
                '---------------------------------------------------------------------------------------
            End If
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try

            'define config object if not previously done
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            Dim bReturnResult As Boolean

            ' Re-reading the document on each click follows any document opened since OnCreate.
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' An unsaved document ends the command before any layer is made.
            bReturnResult = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bReturnResult = False Then
                Exit Sub
            End If

            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If


            If pApProgMgr Is Nothing Then
                Exit Sub
            End If
            ' Reads the help topic for "CreateStorageAreas" and falls back to the caption "Storage
            ' Areas" when it is empty.
            m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateStorageAreas", pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KeyHelpTopic), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' 0 means not silent, so the outcome is shown.
            CreateStoreAreaWp(0)

        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Enabled = True
        End Get
    End Property


    ''' <summary>
    ''' Gathers the StorArea layer request, gets the layers from the framework and reports the
    ''' result of CreateStoreAreaWk.
    ''' </summary>
    Private Sub CreateStoreAreaWp(ByVal isilent As Integer)

        ''*******************************************************************************
        ''Routine:   CreateStoreAreaWp
        ''
        ''Purpose:   Create new Storage Areas layer
        ''
        ''Calling Sub:   OnClick
        ''
        ''Input:     isilent-(int) flag to show message boxes
        ''
        ''Output:    Nothing
        ''*******************************************************************************
        Dim sMsg As String

        ' Runtime errors jump to ErrorHandler, which shows a message and exits.
        On Error GoTo ErrorHandler

        If pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        ' ---------------------------------------------------------------------------------------------------------
        ' Storage Areas
        Dim c2SetLayerParams As ArrayList = MiscUtil.Layers2ArrayList("StorArea", "0", "8", "0", "4", "1", "False", "StorArea", "Storage Areas", "StorArea")

        Dim sTitle As String = "Create Storage Areas"

        ' The focus map's element name is passed in the parameter list as the hide value.
        Dim sHide As String = pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap)
        Dim sParent As String = 0

        Dim cParams As ArrayList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sParent, sHide, ApConfig.ConfigNodeName(""))

        ' The schema entry starts with the tag "StorArea", the same tag given to Layers2ArrayList.
        Dim c2SchemaMap As New Collection

        With c2SchemaMap
            .Add("StorArea, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
        End With

        ' Index 0 of the result holds the ApLayers collection; index 1 holds an error object when
        ' no layers are returned.
        Dim cApp As dCollection = MiscUtil.GetApLayersByWrapper(pApProgMgr, c2SetLayerParams, cParams, c2SchemaMap, Nothing, Nothing)

        ' A missing result is logged by ApErrorHandler and then falls through into ErrorHandler.
        If cApp Is Nothing Then
            sMsg = "Problem with input themes. Operation cancelled!"
            GoTo ReportError
        Else
            Dim pApLayers As ApLayers = cApp.GetValue(0)

            If pApLayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                ' Stored in the shared g_oAppErr; a "20000" message or no error object ends
                ' quietly at Exit Sub.
                GeoRasNetConfig.g_oAppErr = cApp.GetValue(1)
                If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
                    If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                        Dim serr As String = Err.Description
                        MsgBox(serr & " " & sMsg, vbOKOnly, sTitle)
                        Exit Sub
                    End If
                End If
            Else
                ' 0 means success, 20000 shows nothing, and any other code, such as 91, shows the
                ' error box.
                Dim iret As Integer = CreateStoreAreaWk(pApProgMgr, pApLayers, sTitle) ''Create Polygon layer
                If iret <> 20000 Then
                    If isilent = 0 Then
                        If iret = 0 Then
                            MsgBox("Storage Area layer created successfully!" + vbLf + "Complete layer by digitizing features.", vbOKOnly, sTitle)
                        Else
                            MsgBox("Error occurred while creating Storage Area layer!", vbOKOnly, sTitle)
                        End If
                    End If
                End If
            End If
        End If

        ' Keeps the normal path out of the error labels.
        Exit Sub

' No Exit follows this label, so ErrorHandler always runs after the report.
ReportError:
        GeoRasNetConfig.ApErrorHandler(20001, "CreateIneffFlowAreaWp", sMsg)
ErrorHandler:
        ' Shows Err.Description for a non-"20000" shared error, or number and description when no
        ' shared error is set.
        If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                Dim serr As String = Err.Description
                MsgBox(serr, vbOKOnly, sTitle)
                Exit Sub
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sTitle)
        End If
        Exit Sub


    End Sub


    ''' <summary>
    ''' Checks the layers, shows an optional debug dump and sets a solid fill symbol with a
    ''' one-point outline on the StorArea layer; it returns 0 on success or the trapped error
    ''' number.
    ''' </summary>
    Private Function CreateStoreAreaWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        ''*******************************************************************************
        ''Routine:   CreateStoreAreaWk
        ''
        ''Purpose:   Set the symbology of the new Storage Areas layer
        ''
        ''Calling Sub:   CreateStoreAreaWp
        ''
        ''Input:     pApProgMgr-(ApProgworkMgr) Application Framed Program Manager Object
        ''           cApLayers-(ApLayers Collection Object) Collection of all neeeded layers.
        ''           sTitle-(string) Message Box Title
        ''
        ''Output:    Integer Result code.
        ''*******************************************************************************
        Dim sMsg As String
        Dim lErr As Integer
        ' Created only when debugging is off, which is the same test that guards SetCursor below.
        Dim ipMouseCursor As IMouseCursor = Nothing
        'Storage Areas
        Dim pApLayer As ApLayer
        On Error GoTo ErrorHandler
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            ipMouseCursor = New ESRI.ArcGIS.Framework.MouseCursorClass
        End If

        ' A Nothing or empty collection reaches ErrorHandler through ReportError and returns the
        ' trapped Err.Number.
        If cApLayers Is Nothing Then
            lErr = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ReportError
        End If

        If cApLayers.Count = 0 Then
            lErr = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo ReportError
        End If

        ' At a debug level above zero, a message box repeats the StorArea layer's tag and text
        ' once for each layer in the collection, so two layers give two entries.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            Dim sDebug As String
            Dim i As Integer
            pApLayer = cApLayers.GetApLayerByTagName("StorArea")
            For i = 1 To cApLayers.Count
                sDebug = sDebug + "Layer" & i & "=" & pApLayer.TagName & vbCrLf
                sDebug = sDebug & "  " & pApLayer.ToString & vbCrLf
            Next
            MsgBox(sDebug, vbOKOnly, sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            ipMouseCursor.SetCursor(2)
        End If
        ' Clears the first status bar pane.
        m_pApp.StatusBar.Message(0) = ""

        '---------------------------------------------------------------------------------
        Dim player As ILayer
        Dim pFeatureLayer As IFeatureLayer
        ''change layer symbol
        pApLayer = cApLayers.GetApLayerByTagName("StorArea")
        ' Late-bound casts under Option Strict Off; a layer without geo feature support raises an
        ' error that ends in ErrorHandler.
        player = pApLayer.pLayer
        pFeatureLayer = player
        Dim pGeoFeatureLayer As IGeoFeatureLayer = pFeatureLayer
        ' Outline and fill use the same RGB components, so the polygons show no separate border
        ' color.
        Dim cLineColor As IColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(151, 219, 242)
        Dim cFillColor As IColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(151, 219, 242)

        Dim pLinesym As ESRI.ArcGIS.Display.ILineSymbol = New ESRI.ArcGIS.Display.SimpleLineSymbol
        pLinesym.Color = cLineColor
        pLinesym.Width = 1
        ' The current renderer must be a simple renderer; its symbol is replaced by a solid fill
        ' built from the fill color and the line symbol above.
        Dim pSimpleRenderer As ESRI.ArcGIS.Carto.ISimpleRenderer = pGeoFeatureLayer.Renderer
        pSimpleRenderer.Symbol = ApConfigWork.pApProgMgr.pUtils.CreateSimpleFillSymbol(cFillColor, pLinesym, esriSimpleFillStyle.esriSFSSolid)

        ' Refresh ArcMap
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ' Redraws the view after the contents update so the new fill shows at once.
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        ' No error trapped on this path, so 0 is returned as the success code.
        Return Err.Number
' After logging the message, control continues into ErrorHandler.
ReportError:
        GeoRasNetConfig.ApErrorHandler(20001, "CreateStoreAreaWk", sMsg)
ErrorHandler:
        ' This number goes back to CreateStoreAreaWp, where 20000 is silent and any value other
        ' than 0 shows the failure box.
        Dim ierr As Integer = Err.Number
        If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                Dim serr As String = Err.Description
            End If
        Else
        End If
        Return ierr
    End Function

End Class
