' Adds an ArcMap command that creates a "LandUse" polygon layer through the ApFramework and gives
' it a solid dark-red symbol. OnCreate keeps the application and its document when the host is
' ArcMap. OnClick requires a saved document, loads the GeoRasNet configuration, reads the help
' topic and calls CreateLanduseAreaWp. That method describes the layer and its two extra fields,
' gets the layer from the framework wrapper and passes it to CreateLanduseAreaWk, which draws it.
' Errors go through On Error labels, and an ApError whose message is "20000" stops the prompt from
' appearing.
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework

''' <summary>
''' The ComClass attribute takes ClassId below, so the COM registration and the ComClass
''' identity agree.
''' </summary>
<ComClass(clsMGeomCreateLanduse.ClassId, clsMGeomCreateLanduse.InterfaceId, clsMGeomCreateLanduse.EventsId)> _
Public Class clsMGeomCreateLanduse
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "49AE3B0D-6D69-448F-952A-67E0CA57A359"
    Public Const InterfaceId As String = "0362D820-0ABE-42F8-BDE0-F960AF9C7793"
    Public Const EventsId As String = "DD03C173-8FEC-4CD9-83C5-7DF44DC2D394"
#End Region


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration calls this with the class registry key, and MxCommands.Register files the
    ''' class under the ArcMap commands component category so ArcMap can list it.
    ''' </summary>
    <Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Register(regKey)


    End Sub

    ''' <summary>
    ''' Runs on COM unregistration and removes the class from the ArcMap commands category, undoing
    ''' Reg.
    ''' </summary>
    <Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Unregister(regKey)


    End Sub

#End Region
#Region "Class Define Data"
    ''' <summary>
    ''' Set only in OnCreate when the hook is ArcMap. OnClick and CreateLanduseAreaWk use it
    ''' directly, so a click without that setup raises an error, which is caught and reported.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Dim GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Filled in OnClick from the framework function parameters and passed to the wrapper as the
    ''' help topic.
    ''' </summary>
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Sets the texts that BaseCommand shows for the command. The category "GeoRasNet" sets where
    ''' the command is listed among ArcMap commands.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Landuse Areas"
            m_category = "GeoRasNet"
            m_message = "Landuse Areas"
            m_toolTip = "Landuse Areas"
            m_name = "Landuse Areas"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, vbExclamation, "Warning")
        Finally
        End Try

    End Sub
#End Region


    ''' <summary>
    ''' ArcMap calls this once when it creates the command, and hook is the host application.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If TypeOf hook Is IMxApplication Then

                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                ' Loads the configuration at startup. OnClick loads it again before each run.
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        Finally
        End Try

    End Sub


    ''' <summary>
    ''' Runs the whole workflow on each click. Exceptions are caught and reported as an activation
    ''' failure.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            ' If the document is unsaved, GoTo CommandExit skips all remaining work, including the
            ' help topic lookup and the layer creation.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", Me.m_toolTip, False) = False Then GoTo CommandExit
            ' A second load attempt, made only if the g_bXmlLoaded flag still shows no XML after
            ' the first call.
            If (GeoRasNetConfig.g_bXmlLoaded = False) Then GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            ' Without the framework program manager none of the calls below can run, so the
            ' command stops with no message.
            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateLandUse", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apTopic), "", "")

            ' An empty lookup falls back to the caption, so with no configured topic the help
            ' topic becomes "Landuse Areas".
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' 0 means not silent, so CreateLanduseAreaWp shows its result messages.
            CreateLanduseAreaWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        Finally
        End Try
CommandExit:
    End Sub


    ''' <summary>
    ''' Always enabled, even with no document or editor state checked.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    '=================================================================
    ' Procedure:  CreateLanduseAreaWP
    ' Purpose:    Creates LandUse layer
    '=================================================================
    Private Sub CreateLanduseAreaWp(ByVal isilent As Integer)
        ' Runtime errors anywhere below jump to ErrBranch.
        On Error GoTo ErrBranch
        Dim sMsg As String
        If (ApConfigWork.pApProgMgr Is Nothing) Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If
        Dim iError As Integer
        Dim cAplayers As DCollection
        Dim cLyrCollection As Collection
        Dim sLLyrTag As String = "LandUse"
        Dim sLLyrType As String = "0"
        Dim sLLyrSubFeat As String
        Dim sLLyrFeat As String = "8"
        sLLyrSubFeat = "0"
        Dim sLLyrZFlag As String = "4"
        Dim sLLyrOpt As String = "1"
        Dim sLLyrEditable As String = "False"
        Dim sLFileName As String = "LandUse"
        Dim sLFileAlias As String = "Land Use"
        Dim sLMdlName As String = "LandUse"
        ' Packs the layer tag, type, feature and flag settings, file name, alias and model name
        ' into the descriptor list, as strings, for the wrapper.
        Dim cTagsArray As ArrayList = MiscUtil.Layers2ArrayList(sLLyrTag, sLLyrType, sLLyrFeat, sLLyrSubFeat, sLLyrZFlag, sLLyrOpt, sLLyrEditable, sLFileName, sLFileAlias, sLMdlName)
        Dim cCmdArray As ArrayList
        Dim sCaption As String = "Create Landuse Areas"
        Dim sASMDoc As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        ' The wrapper always gets "0" as its silent flag. The isilent argument only controls the
        ' result messages further down.
        Dim sIsilent As String = CStr(0)
        cCmdArray = MiscUtil.Params2ArrayList(sCaption, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sIsilent, sASMDoc, ApConfig.ConfigNodeName(""))
        'create a required specialized fields for landuse layer
        cLyrCollection = New Collection
        With cLyrCollection
            ' Each entry is one comma-separated field spec that starts with the layer tag
            ' "LandUse" and the field name. N_Value takes the alias "Manning Coefficient".
            .Add("LandUse, LUCode, 0, 4, 32, 0, 0, LUCode, LUCode, LUCode")
            .Add("LandUse, N_Value, 0, 2, 5, 3, 1, N_Value, N_Value, Manning Coefficient")
        End With
        ' Returns Nothing on failure. Otherwise the collection holds the ApLayers under key "0"
        ' and an ApError under key "1".
        cAplayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, cTagsArray, cCmdArray, cLyrCollection, Nothing, Nothing)
        If cAplayers Is Nothing Then
            sMsg = "Problem with input themes. Operation cancelled!"
        Else
            Dim cApEvmandlayers As ApLayers = CType(cAplayers.GetValue(CStr(0)), ApLayers)
            If cApEvmandlayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                ' Stores the wrapper's ApError in shared state so the error checks here and in
                ' ErrBranch can read it.
                GeoRasNetConfig.g_oAppErr = CType(cAplayers.GetValue(CStr(1)), ApError)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' An ApError message of "20000" suppresses the prompt, but the method still
                    ' exits.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        'Standard MessageBox, there is no global error handler in this tool.
                        Dim PromptText As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(PromptText & " " & sMsg, , sCaption)
                    End If
                End If
                Exit Sub
            End If
            iError = CreateLanduseAreaWk(ApConfigWork.pApProgMgr, cApEvmandlayers, sCaption)
            ' A result of 20000 shows no message. Otherwise 0 reports success and any other value
            ' reports failure.
            If iError <> 20000 Then
                If isilent = 0 Then
                    If iError = 0 Then
                        MsgBox("Landuse Area layer created successfully!" & vbLf & "Complete layer by digitizing features.", , sCaption)
                    Else
                        MsgBox("Error occurred while creating Landuse Area layer!", , sCaption)
                    End If
                End If
            End If
            ' Leaves before ErrBranch so a normal run shows no error box.
            Exit Sub
        End If
        ' Reached only when the wrapper returned Nothing. After reporting, execution falls through
        ' into ErrBranch.
        GeoRasNetConfig.ApErrorHandler(20001, "CreateLanduseAreaWp", sMsg)

' With an ApError present, shows Err.Description unless the ApError message is "20000". Without
' one, it shows the error number and description.
ErrBranch:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                'Standard MessageBox, there is no global error handler in this tool.
                Dim PromptText As String = Err.Description
                MsgBox(PromptText, , sCaption)
            End If
            Exit Sub
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, , sCaption)
        End If
    End Sub
    '=================================================================
    'Procedure:  CreateLanduseAreaWk(cApplayer)
    'Purpose:    Symbolizes the new landuse layer
    '=================================================================
    Private Function CreateLanduseAreaWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        ' Returns 0 when symbolizing succeeds and Err.Number otherwise. It expects cApLayers to
        ' contain a layer tagged "LandUse".
        Dim pMouseCursor As IMouseCursor
        Dim sMsg As String
        Dim pApLayer As ApLayer
        On Error GoTo ErrorHandler
        Dim iCnt As Integer
        Dim iError As Integer

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If
        ' A Nothing or empty layer set both set code 20003 and a message, then continue to
        ' ApErrorHandler below.
        If cApLayers Is Nothing Then
            iError = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
        Else
            If cApLayers.Count = 0 Then
                iError = 20003
                sMsg = "Problem with input layers,Operation cancelled!"
            Else

                'list the layers if in debug mode
                If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
                    ' In debug mode, builds a message box listing the LandUse layer's tag and its
                    ' text form.
                    pApLayer = cApLayers.GetApLayerByTagName("LandUse")
                    For iCnt = 0 To cApLayers.Count
                        iCnt = iCnt + 1
                        sMsg = sMsg & "Layer" & CStr(iCnt) & "=" & pApLayer.TagName & vbCrLf
                        sMsg = sMsg & "  " & pApLayer.ToString() & vbCrLf
                    Next
                    MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
                End If

                If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                    pMouseCursor.SetCursor(2)
                End If
                ' Clears the first status bar pane before drawing.
                m_pApp.StatusBar.Message(0) = ""

                'Set selectable for result layer in ArcMap
                Dim m_pResultsApLayer As ApLayer = cApLayers.GetApLayerByTagName("LandUse")
                Dim m_pResultsFLayer As IFeatureLayer = CType(m_pResultsApLayer.pLayer, IFeatureLayer)
                ' The IGeoFeatureLayer cast gives access to the layer renderer.
                Dim m_pResultsGFLayer As IGeoFeatureLayer = CType(m_pResultsFLayer, IGeoFeatureLayer)

                ' RGB 128,0,0 is used for both the outline and the fill, so polygons draw solid
                ' dark red with a 1-point dark-red border.
                Dim pColor As IColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 0, 0)

                Dim pSSym As ILineSymbol = New SimpleLineSymbol
                pSSym.Color = pColor
                pSSym.Width = 1
                Dim pSFillSym As ISimpleFillSymbol = ApConfigWork.pApProgMgr.pUtils.CreateSimpleFillSymbol(pColor, pSSym, esriSimpleFillStyle.esriSFSSolid)
                ' Assumes the layer has a simple renderer. Any other renderer makes CType raise an
                ' error, which jumps to ErrorHandler.
                Dim pSRend As ISimpleRenderer = CType(m_pResultsGFLayer.Renderer, ISimpleRenderer)
                pSRend.Symbol = CType(pSFillSym, ISymbol)
                'Update the TOC
                ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
                ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()


                ' No error has occurred on this path, so Err.Number is 0, which the caller treats
                ' as success.
                CreateLanduseAreaWk = Err.Number
                Exit Function
            End If
        End If
        ' Reports the 20003 case with code 20001, then falls into ErrorHandler.
        GeoRasNetConfig.ApErrorHandler(20001, "CreateLanduseAreaWk", sMsg)
ErrorHandler:
        ' Returns the pending error number to the caller. CreateLanduseAreaWp shows the failure
        ' message for any nonzero value except 20000.
        CreateLanduseAreaWk = Err.Number

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim PromptText As String = Err.Description
            End If
        Else
        End If
        Exit Function


    End Function
    '=================================================================
End Class
