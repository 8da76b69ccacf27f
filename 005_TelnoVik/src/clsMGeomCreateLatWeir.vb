' Adds an ArcMap command that, once the document is saved and the configuration is loaded, gets a
' LateralStructures layer with five described fields from the framework's layer wrapper and draws
' it with a gray simple line symbol. OnCreate keeps the application and document when ArcMap is
' the host. OnClick reloads the configuration, checks the save state, resolves the help topic and
' calls CreateLateralStructuresWp. That method builds the layer, parameter and attribute lists,
' checks the keyed collection the wrapper returns, and passes the layer set to
' CreateLateralStructuresWk, whose integer result picks the closing message. Both workers handle
' errors through On Error labels that report via GeoRasNetConfig and message boxes.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Output
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApFramework.ApConfigWork
Imports ESRI.APWR.ApFramework.ApConfigBasic
Imports ESRI.APWR.GISXDE.ArcGISCommun
<ComClass(clsMGeomCreateLatWeir.ClassId, clsMGeomCreateLatWeir.InterfaceId, clsMGeomCreateLatWeir.EventsId)> _
Public Class clsMGeomCreateLatWeir
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap commands
    ''' component category, so the command can be placed on a toolbar or menu.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Runs on COM unregistration and removes the class from the ArcMap commands category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' The ComClass attribute uses these three GUIDs as the class, interface and events
    ''' identifiers, so changing any of them gives the command a new registered identity.
    ''' </summary>
    Public Const ClassId As String = "27A2BFF8-F7FE-4727-A160-FF6A0DC12BA9"
    Public Const InterfaceId As String = "3C9CDCDD-91CD-47A0-A430-F5952B1BA65D"
    Public Const EventsId As String = "4AE206B5-6177-4349-A28B-05037248FC6E"

#Region "Class Variables"
    ''' <summary>
    ''' Set in OnCreate from the hook and used in OnClick to reach the document; if the hook was not
    ''' an ArcMap application it stays Nothing, and OnClick then fails into its Catch.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
#End Region

    ''' <summary>
    ''' Only sets the caption, category, message, tooltip and name that ArcMap shows for the
    ''' command.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Lateral Structures"
            m_category = "GeoRasNet"
            m_message = "Lateral Structures"
            m_toolTip = "Lateral Structures"
            m_name = "Lateral Structures"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
            'Nothing yet
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap host is accepted; any other hook leaves m_pApp and m_pMXDoc unset.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                ' Initialize configuration
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1L)
        Finally
            'Nothing yet
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Initialize configuration
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' The document and focus map are read again on each click, so the command works on
            ' whatever document is open at that moment rather than the one seen in OnCreate.
            m_pMXDoc = DirectCast(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            Dim bDocSaved As Boolean

            ' Save the current document
            bDocSaved = _
                apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                                                        "Please save the ArcMap document " & _
                                                        "before continuing.", m_toolTip, False)

            ' No work is done unless IsDocumentSaved reports the document as saved; the prompt
            ' text and m_toolTip are handed to it for its message.
            If Not bDocSaved Then Exit Sub

            ' Initialize configuration
            If Not GeoRasNetConfig.g_bXmlLoaded Then Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")


            ' if file is not loaded
            If pApProgMgr Is Nothing Then Exit Sub

            ' find the help context
            m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateLateralStructures", _
                             pApProgMgr.GetResString(ApKeyConstants.UserInput_ErrorMsg_InvalidIDConfigNodeForSheboygan), "", "")

            ' Falls back to the caption when the configuration has no CreateLateralStructures
            ' entry, so the parameter list always carries a non-empty help topic.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' call the function that does the work
            CreateLateralStructuresWp(0)

        Catch ex As Exception
            ShowMsg("ApCommand activation failure: " & ex.Message, vbExclamation, "Warning", False, -1L)
        Finally
            'Nothing yet
        End Try
    End Sub

    ''' <summary>
    ''' The command is always enabled, whatever the map or edit state.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' isilent = 0 shows the final success or failure box; any other value hides only those two
    ''' boxes, while input and error messages still appear.
    ''' </summary>
    Private Sub CreateLateralStructuresWp(ByVal isilent As Integer)

        Dim cApLayers As dCollection
        Dim cApLayersLocal As ApLayers
        Dim sBaseDirectory As String
        Dim sErrMsg As String


        ' Errors jump to ErrHandler; InputErr, reached by GoTo, logs through ApErrorHandler and
        ' then falls straight into ErrHandler because nothing separates the two labels.
        On Error GoTo ErrHandler


        If pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Start processing
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        ' Initialize themes array
        Dim layerArray As ArrayList = MiscUtil.Layers2ArrayList( _
                                "LateralStructures", "0", "8", "0", "3", "1", "False", "LateralStructures", "Lateral Structures", "LateralStructures" _
                                    )
        ' Initialize params array
        Dim sTitle As String = "Create Lateral Structures"
        ' Parameters in order: dialog title, help file, the help topic resolved in OnClick, "0",
        ' the focus map's element name and the configuration node name.
        Dim [paramArray] As ArrayList = MiscUtil.Params2ArrayList( _
            sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, _
                    CStr(0), pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName("") _
                                                                )
        '
        ' Initialize attributes array
        Dim attrArray As New Collection
        With attrArray
            ' Each string describes one field of the LateralStructures layer: the layer tag, the
            ' field name, a run of numeric settings, then three names; all five go to the wrapper
            ' along with the layer list.
            Call .Add("LateralStructures, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            Call .Add("LateralStructures, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
            Call .Add("LateralStructures, USDistance, 0, 2, 5, 1, 0, USDistance, USDistance, Upstream Distance")
            Call .Add("LateralStructures, TopWidth, 0, 2, 6, 1, 0, TopWidth, TopWidth, Top Width")
            Call .Add("LateralStructures, NodeName, 0, 4, 32, 0, 0, NodeName, NodeName, NodeName")
        End With
        '
        ' Get layers collection from the themes in the table of contents
        cApLayers = MiscUtil.GetApLayersByWrapper(pApProgMgr, layerArray, [paramArray], attrArray, Nothing, Nothing)
        '
        ' Validate the layers collection
        If cApLayers Is Nothing Then
            ' The message is carried in sBaseDirectory to InputErr, where ApErrorHandler receives
            ' it.
            sBaseDirectory = "Problem with input themes. Operation cancelled!"
            GoTo InputErr
        End If
        '
        ' Get all these themes out
        cApLayersLocal = cApLayers.GetValue(CStr(0))
        '
        ' Validate layers
        If cApLayersLocal Is Nothing Then
            sBaseDirectory = "Problem with input themes.  Operation cancelled!"
            '
            GeoRasNetConfig.g_oAppErr = cApLayers.GetValue(CStr(1))
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' An error whose Message is "20000" stays silent; any other is shown along with
                ' the cancel text before the method exits.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sErrMsg = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErrMsg & " " & sBaseDirectory, , sTitle)
                End If
            End If

            Exit Sub
        End If
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Finally the work
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim lRet As Integer
        ' The worker's result is 0 on success or an error number otherwise; the branch below reads
        ' 20000 as "show nothing".
        lRet = CreateLateralStructuresWk(pApProgMgr, cApLayersLocal, sTitle)
        '
        ' everything we needed to create the shapefile
        If lRet <> 20000 Then
            If isilent = 0 Then
                If lRet = 0 Then
                    MsgBox("Lateral Structures layer created successfully!" & vbLf & _
                                "Complete layer by digitizing features.", vbOKOnly, sTitle)
                Else
                    MsgBox("Error occurred while creating Lateral Structures layer!", vbOKOnly, sTitle)
                End If
            End If
        End If
        Exit Sub
InputErr:
        GeoRasNetConfig.ApErrorHandler(20001, "CreateLateralStructuresWp", sBaseDirectory)
ErrHandler:
        ' If an application error object is set, the current Err.Description is shown unless that
        ' object's Message is "20000"; without one, the error number and description are shown
        ' together.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErrMsg = Err.Description
                MsgBox(sErrMsg, vbOKOnly, sTitle)
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, vbOKOnly, sTitle)
        End If
    End Sub
    ''' <summary>
    ''' Styles and refreshes the LateralStructures layer. It needs a non-empty layer set containing
    ''' that tag, whose pLayer is a feature layer.
    ''' </summary>
    Private Function CreateLateralStructuresWk(ByVal pApProgMgr As ApProgworkMgr, _
                                           ByVal cApLayers As ApLayers, _
                                           ByVal sTitle As String) As Integer
        Dim sErrMsg As String
        Dim pMouseCursor As IMouseCursor
        Dim oApLayer As ApLayer

        On Error GoTo ErrHandler
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Create a hour glass cursor
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursorClass
        End If


        If cApLayers Is Nothing Then
            ' 20003 marks a missing or empty layer set. It is set before jumping to InputErr, and
            ' ErrHandler then assigns Err.Number as the result.
            CreateLateralStructuresWk = 20003
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GoTo InputErr
        End If

        If cApLayers.Count = 0 Then
            CreateLateralStructuresWk = 20003
            sErrMsg = "Problem with input layers,Operation cancelled!"
            GoTo InputErr
        End If

        ' At a debug level above zero, a message box lists the LateralStructures layer's details
        ' before any styling is done.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            Dim j As Integer

            oApLayer = cApLayers.GetApLayerByTagName("LateralStructures")
            For j = 0 To cApLayers.Count()
                j = j + 1
                sErrMsg = sErrMsg & "Layer" & j & "=" & oApLayer.TagName & vbCr & vbLf
                sErrMsg = sErrMsg & oApLayer.ToString("  ") & vbCr & vbLf
            Next j
            MsgBox(sErrMsg, vbOKOnly, sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If
        ' Clears the first status-bar pane before styling starts.
        m_pApp.StatusBar.Message(0) = ""

        oApLayer = cApLayers.GetApLayerByTagName("LateralStructures")
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer = oApLayer.pLayer
        Dim pGeoFLayer As IGeoFeatureLayer = pFLayer
        ' Mid-gray, with red, green and blue each at 128, used for a 2-point simple line.
        Dim pColor As IColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 128, 128)
        Dim pLineSymbol As ILineSymbol = New SimpleLineSymbolClass()
        pLineSymbol.Color = pColor
        pLineSymbol.Width = 2

        ' The implicit conversion needs the layer's current renderer to implement ISimpleRenderer;
        ' any other renderer raises a cast error, which goes to ErrHandler.
        Dim pSimpleRenderer As ISimpleRenderer = pGeoFLayer.Renderer
        pSimpleRenderer.Symbol = pLineSymbol

        ' UpdateContents refreshes the table of contents so it shows the new symbol, and Refresh
        ' redraws the map with it.
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        ' On this path no error has jumped away, so Err.Number is normally 0, which the caller
        ' reads as success.
        Return Err.Number
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
InputErr:
        GeoRasNetConfig.ApErrorHandler(20001, "CreateLateralStructuresWk", sErrMsg)
' The result becomes Err.Number; sErrMsg is only filled locally and nothing is shown here, so the
' caller's message does the reporting.
ErrHandler:
        '
        CreateLateralStructuresWk = Err.Number
        '
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
            Else
                sErrMsg = Err.Description
            End If
        End If

    End Function

#Region "Event Handlers"
#End Region
End Class
