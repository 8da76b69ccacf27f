' Provides an ArcMap toolbar command that prepares the Ineffective Flow Areas polygon layer and
' gives it a green hatched fill. OnCreate keeps the application hook. OnClick reloads the
' TelnoVik.xml configuration, insists the map document is saved, looks up a help topic and then
' calls CreateIneffFlowAreaWp. That wrapper describes the InEffAreas layer, hands the descriptions
' to MiscUtil.GetApLayersByWrapper, and passes the resulting layer set to CreateIneffFlowAreaWk,
' which sets the symbol and refreshes the view. Results travel back as integer codes: 0 means
' success, 20000 ends quietly, and any other value is reported as a failure.
Option Strict Off
Option Explicit On


' ************************************************************************************************************
' Name: clsMGeoRasGeomCreateIneffFlowAreas.cls
' Description: Adds the Ineffective Flow area theme to the ArcMap Table and Table of Contents.
' Version: ArcGIS 10.2.2, ArcGIS Pro, Visual Studio .Net 2017 or higher
'
' Caveats: none
'
' ************************************************************************************************************


Imports System.Runtime.InteropServices

Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.ArcGISMisc
Imports ESRI.APWR.GISXDE.XDE

Imports ESRI.APWR.ApUniqueIDMgr

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoDatabaseExtensions
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.SystemUI

Imports ESRI.ArcGIS.ArcScene
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.Analyst3D


Imports TelnoVik.GeoRasNetConfig
Imports System.IO
Imports Microsoft.VisualBasic

''' <summary>
''' The three GUID constants below give the command a fixed COM identity, so ArcMap finds the same
''' registered command each time.
''' </summary>
<ComClass(clsMGeomCreateIneff.ClassId, clsMGeomCreateIneff.InterfaceId, clsMGeomCreateIneff.EventsId)>
Public Class clsMGeomCreateIneff
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "772150B3-9F12-4E45-BF88-4CDD0E723654"
    Public Const InterfaceId As String = "5395660C-EC4C-42CA-9507-5702C99BE76E"
    Public Const EventsId As String = "D8D638C4-065B-49F9-9A99-B3FDEDEBF679"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration; placing the class in the MxCommands category is what lets
    ''' ArcMap offer it as a command.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor

    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer

    Private m_ApConfig As ApConfig
    Private m_VBMsg As MsgBoxResult

    ''' <summary>
    ''' Fills the BaseCommand text fields that ArcMap shows for the button; the same caption later
    ''' serves as the fallback help topic in OnClick.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Ineffective Flow Areas"
            m_category = "GeoRasNet"
            m_message = "Ineffective Flow Areas"
            m_toolTip = "Ineffective Flow Areas"
            m_name = "Ineffective Flow Areas"


        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, vbExclamation, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try

            ' Only an ArcMap hook sets m_pApp; OnClick reads m_pApp.Document, so under any other
            ' host a click raises an error that its handler reports as an activation failure.
            If TypeOf hook Is IMxApplication Then
                ' Set the hook
                m_pApp = CType(hook, IApplication)

                m_pMXDoc = CType(m_pApp.Document, IMxDocument)

                'initialize the framework. This one has a different signature than the one in AsGUIScript
                'because the methods work so much differently from AaObjectMenuManagerEx. We can actually 
                'standardize these three as time passes, but for now just copy what works
                TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If


        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        Finally
        End Try

    End Sub

    Public Overrides Sub OnClick()
        Try

            TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            ' The document and focus map are read again on every click, so the command follows
            ' whichever map is active when it is pressed.
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap


            'Check if ArcMap Document is saved
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) = False Then GoTo ExitSub

            ' A second initConfig runs only when the XML flag still reports the file as not
            ' loaded.
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                ' Name the configuration file. The default is "Ap"
                TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
                ApConfig.ConfigNodeName = ApConfig.ConfigNodeName
                ApConfig.ConfigNodeName = ApConfig.ConfigNodeName
            End If



            ' Without a program manager the click ends silently here, while the wrapper below has
            ' its own check that warns instead.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub



            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "CreateIneffectiveFlowAreas", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyHelpFile), "", "")


            ' Example: when the configuration holds no topic the lookup returns "", so
            ' m_sHelpTopic becomes the caption "Ineffective Flow Areas".
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' Passing 0 makes the wrapper show the success or failure message box at the end.
            CreateIneffFlowAreaWp(0)

ExitSub:

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Always enabled; preconditions such as a saved document are checked in OnClick instead.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Gathers the input layer set and reports the outcome of the worker. The isilent argument only
    ''' controls the final success or failure messages; layer-loading problems and raised errors are
    ''' still shown.
    ''' </summary>
    Private Sub CreateIneffFlowAreaWp(ByVal isilent As Integer)
        On Error GoTo ErrorHandler

        Dim cApLayers As ApLayers
        Dim cApFLayers As dCollection

        Dim aApLayers As ArrayList
        Dim aApParams As ArrayList
        Dim colApVecLayers As Collection
        Dim sErrorContinue As String
        Dim sTitle As String


        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        ' The tag InEffAreas here must match the name the worker later looks up with
        ' GetApLayerByTagName, and the first field of the vector-layer entry added below.
        aApLayers = MiscUtil.Layers2ArrayList("InEffAreas", "0", "8", "0", "4", "1", "False", "InEffAreas", "Ineffective Flow Areas", "InEffAreas")

        '*****************************************************
        sTitle = "Create Ineffective Flow Areas"
        aApParams = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 0,
                                              ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName)

        colApVecLayers = New Collection
        With colApVecLayers
            .Add("InEffAreas, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")

        End With

        ' The returned collection holds the layer set at index 0 and, when that is missing, an
        ' error object at index 1.
        cApFLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aApLayers, aApParams, colApVecLayers, Nothing, Nothing)

        Call Debug.Print(TimeOfDay & "  " & "CreateIneffFlowAreaWp - layers loaded.")
        If cApFLayers Is Nothing Then
            sErrorContinue = "Problem with input themes. Operation cancelled!"
            GoTo ReportError
        Else
            cApLayers = cApFLayers.GetValue(0)
            If cApLayers Is Nothing Then
                sErrorContinue = "Problem with input themes.  Operation cancelled!"
                g_oAppErr = cApFLayers.GetValue(1)
                If Not g_oAppErr Is Nothing Then
                    ' An error whose message is 20000 is passed over without a message box,
                    ' matching the code the worker result uses for a quiet exit.
                    If Not g_oAppErr.Message = CStr(20000) Then
                        Dim Description As String = g_oAppErr.ToString()
                        MsgBox(Description + " " + sErrorContinue, vbOKOnly, sTitle)
                    End If
                End If
                Exit Sub
            End If
        End If

        Call Debug.Print(TimeOfDay & "  " & "CreateIneffFlowAreaWp - layers opened.")

        Dim lErr As Integer

        lErr = (CreateIneffFlowAreaWk(ApConfigWork.pApProgMgr, cApLayers, sTitle))

        ' Example: a worker result of 0 with isilent 0 shows the success message asking the user
        ' to digitize features, 20000 shows nothing, and any other value shows the failure
        ' message.
        If lErr = 20000 Then
            Exit Sub
        Else
            If isilent = 0 Then
                If lErr = 0 Then
                    MsgBox("Ineffective Flow Area layer created successfully!" & vbLf &
        "Complete layer by digitizing features.", vbOKOnly, sTitle)
                Else
                    MsgBox("Error occurred while creating Ineffective Flow Area layer!", vbOKOnly, sTitle)
                End If
            End If
        End If
        Exit Sub

' ReportError has no Exit Sub, so after ApErrorHandler runs, control continues into ErrorHandler
' and one more message box can follow.
ReportError:

        Call GeoRasNetConfig.ApErrorHandler(20001, "CreateIneffFlowAreaWp", sErrorContinue)

ErrorHandler:

        ' With an application error object present, its 20000 code suppresses the box; otherwise
        ' the VB error number and description are shown.
        If Not g_oAppErr Is Nothing Then
            If Not g_oAppErr.Message = CStr(20000) Then
                Dim Description As String = Err.Description
                MsgBox(Description, vbOKOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sTitle)
        End If
    End Sub
    ''' <summary>
    ''' Applies the display symbol to the InEffAreas layer and refreshes the map, returning the VB
    ''' error number, which is 0 when every step ran without raising an error.
    ''' </summary>
    Private Function CreateIneffFlowAreaWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo ErrorHandler

        Dim lErr As Integer
        Dim Description As String
        Dim i As Integer
        Dim cApLayer As ApLayer
        Dim sMessage As String

        Dim cInEffAreApLayer As ApLayer
        Dim pInEffAreLayer As IFeatureLayer
        Dim pInEffAreGeoFeatureLayer As IGeoFeatureLayer

        Dim pColor As IColor
        Dim pOutline As ILineSymbol
        Dim pSimpleRenderer As ISimpleRenderer

        Dim pMouseCursor As IMouseCursor


        ' The busy cursor object exists only when debugging is off, and the later SetCursor call
        ' is guarded by the same test so it never touches a missing object.
        If g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If


        ' A missing or empty layer set gives code 20003 and goes through ReportError, which falls
        ' into ErrorHandler.
        If cApLayers Is Nothing Then
            lErr = 20003
            sMessage = "Problem with the input layers,Operation cancelled!"
            GoTo ReportError
        ElseIf cApLayers.Count = 0 Then
            lErr = 20003
            sMessage = "Problem with input layers,Operation cancelled!"
            GoTo ReportError
        End If

        ' Above the alerts progress level, each layer's tag and description are numbered and
        ' listed in one message box, e.g. Layer1=InEffAreas followed by its indented details.
        If pApProgMgr.pUtils.ProgDebugLevel > XDEProgressLevel.XDEProgressAlerts Then
            For Each cApLayer In cApLayers.Values
                i = i + 1
                sMessage = sMessage & "Layer" & i & "=" & cApLayer.TagName & vbCrLf
                sMessage = sMessage & cApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sMessage, vbOKOnly, sTitle)
        End If


        If g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If

        ' Clears the text of the first status bar pane.
        m_pApp.StatusBar.Message(0) = ""


        'Prepare input layers
        cInEffAreApLayer = cApLayers.GetApLayerByTagName("InEffAreas")
        pInEffAreLayer = cInEffAreApLayer.pLayer
        pInEffAreGeoFeatureLayer = pInEffAreLayer
        ' Green, RGB 0,255,0, colours both the one-point outline and the forward-diagonal hatch,
        ' so the areas appear as green hatched polygons.
        pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(0, 255, 0)
        pOutline = New SimpleLineSymbol
        pOutline.Color = pColor
        pOutline.Width = 1
        Dim pInEffAreFillSymbol As ISimpleFillSymbol = ApConfigWork.pApProgMgr.pUtils.CreateSimpleFillSymbol(pColor,
                                                                             pOutline, esriSimpleFillStyle.esriSFSForwardDiagonal)

        ' The renderer is taken as a simple renderer; a layer drawn with another renderer type
        ' raises an error here and returns its number through ErrorHandler.
        pSimpleRenderer = pInEffAreGeoFeatureLayer.Renderer
        pSimpleRenderer.Symbol = pInEffAreFillSymbol

        ' UpdateContents refreshes the table of contents and Refresh redraws the view, so the new
        ' symbol shows without user action.
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        CreateIneffFlowAreaWk = Err.Number

        Exit Function
' As in the wrapper, ReportError continues into ErrorHandler, and both paths end by returning
' Err.Number.
ReportError:

        Call GeoRasNetConfig.ApErrorHandler(20001, "CreateIneffFlowAreaWk", sMessage)

ErrorHandler:

        ' Description is only captured here and no message is shown; the wrapper decides what to
        ' display from the returned number.
        If Not g_oAppErr Is Nothing Then
            If Not g_oAppErr.Message = CStr(20000) Then
                Description = Err.Description
            End If
        Else
        End If

        CreateIneffFlowAreaWk = Err.Number
    End Function


End Class
