' Adds an ArcMap command that, once the document is saved and the configuration is loaded, gets a
' LeveePoints layer with LeveeID, ProfileM and Elevation fields from the framework's layer wrapper
' and reports the outcome in a message box. OnCreate keeps the application and document when
' ArcMap is the host. OnClick reloads the configuration, checks the save state, resolves the help
' topic and calls CreateLeveePointsWp. That one method builds the layer, parameter and attribute
' lists, checks the keyed collection the wrapper returns and shows the closing message, using
' Try/Catch with an empty ErrHandler label as its exit point.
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

<ComClass(clsMGeomCreateLeveePoints.ClassId, clsMGeomCreateLeveePoints.InterfaceId, clsMGeomCreateLeveePoints.EventsId)> _
Public Class clsMGeomCreateLeveePoints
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
    Public Const ClassId As String = "DA79EB4D-A62A-4671-9CB2-E3ABFE7427E6"
    Public Const InterfaceId As String = "2EC82252-FFFB-4D1D-83DE-C2D3BF33E5A3"
    Public Const EventsId As String = "68204DB9-3186-4C1A-9253-14A828185F51"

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
            m_caption = "Levee Points"
            m_category = "GeoRasNet"
            m_message = "Levee Points"
            m_toolTip = "Levee Points"
            m_name = "Levee Points"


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
            ' The document and focus map are read again on each click, so the command works on the
            ' document open at that moment.
            m_pMXDoc = DirectCast(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            Dim bDocSaved As Boolean

            ' Save the current document
            bDocSaved = _
                apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                                                        "Please save the ArcMap document " & _
                                                        "before continuing.", m_toolTip, False)

            ' No work is done unless IsDocumentSaved reports the document as saved.
            If Not bDocSaved Then Exit Sub

            ' Initialize configuration
            If Not GeoRasNetConfig.g_bXmlLoaded Then
                ' Runs only if the call at the top of OnClick did not leave the XML marked as
                ' loaded.
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")
                ApConfig.ConfigNodeName("") = ApConfig.ConfigNodeName("")

            End If

            ' if file is not loaded
            If pApProgMgr Is Nothing Then Exit Sub

            ' find the help context
            m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateLeveePoints", _
                             pApProgMgr.GetResString(ApKeyConstants.UserInput_ErrorMsg_InvalidIDConfigNodeForSheboygan), "", "")

            ' Falls back to the caption when the configuration has no CreateLeveePoints entry, so
            ' the parameter list always carries a non-empty help topic.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' call the function that does the work
            CreateLeveePointsWp(0)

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
    ''' boxes.
    ''' </summary>
    Private Sub CreateLeveePointsWp(ByVal isilent As Integer)
        Dim sErrMsg As String
        Dim lRet As Integer
        Dim sTitle As String
        Dim cApLayers As dCollection
        Dim cApLayersLocal As ApLayers
        Dim [paramArray] As ArrayList
        Dim attrArray As Collection
        Dim layerArray As ArrayList
        Dim sBaseDirectory As String

        Try
            If pApProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Start processing
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            '''''''''''''''''''''''''''''''''''''''''''''''
            ' Initialize themes array
            '''''''''''''''''''''''''''''''''''''''''''''''
            layerArray = MiscUtil.Layers2ArrayList( _
                                    "LeveePoints", "0", "8", "0", "1", "1", "False", "LeveePoints", "Levee Points", "LeveePoints" _
                                        )
            ' Initialize params array
            sTitle = "Create Leveepoints Layer"
            ' Parameters in order: dialog title, help file, the help topic resolved in OnClick,
            ' "0", the focus map's element name and the configuration node name.
            [paramArray] = MiscUtil.Params2ArrayList( _
                sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, _
                        CStr(0), pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName("") _
                                                                    )
            '
            ' Initialize attributes array
            attrArray = New Collection
            With attrArray
                ' Each string describes one LeveePoints field: the layer tag, the field name,
                ' numeric settings, then three names; all three go to the wrapper along with the
                ' layer list.
                Call .Add("LeveePoints, LeveeID, 0, 1, 8, 0, 0, LeveeID, LeveeID, LeveeID")
                Call .Add("LeveePoints, ProfileM, 0, 2, 10, 3, 0, ProfileM, Station, ProfileM")
                Call .Add("LeveePoints, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")
            End With
            '
            ' Get layers collection from the themes in the table of contents
            cApLayers = MiscUtil.GetApLayersByWrapper(pApProgMgr, layerArray, [paramArray], attrArray, Nothing, Nothing)
            '
            ' Validate the layers collection
            If cApLayers Is Nothing Then
                ' When the wrapper returns nothing, the message is shown and GoTo leaves the Try
                ' for the empty ErrHandler label, which ends the sub.
                sBaseDirectory = "Problem with input themes. Operation cancelled!"
                MsgBox(sBaseDirectory, vbOKOnly, sTitle)
                GoTo ErrHandler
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
                    ' An error whose Message is "20000" stays silent; any other is shown along
                    ' with the cancel text.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        sErrMsg = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrMsg & " " & sBaseDirectory, , sTitle)
                    End If
                End If

                Exit Sub
            End If

            ' lRet is never assigned in this method and keeps its default of 0, so with isilent =
            ' 0 the success box follows any valid layer set.
            If lRet <> 20000 Then
                ' everything we needed to create the shapefile
                If isilent = 0 Then
                    If lRet = 0 Then
                        MsgBox("LeveePoints layer created successfully!" & vbLf & _
                                        "Complete layer by digitizing features.", vbOKOnly, sTitle)
                    Else
                        MsgBox("Error occurred while creating LeveePoints layer!", vbOKOnly, sTitle)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception shows its message under the dialog title and then jumps to the empty
            ' ErrHandler, so the sub returns with no further reporting.
            MsgBox(ex.Message, vbOKOnly, sTitle)
            GoTo ErrHandler
        End Try
        Exit Sub
' This label is the shared exit point for the wrapper failure and the Catch block.
ErrHandler:
    End Sub
#Region "Event Handlers"
#End Region
End Class
