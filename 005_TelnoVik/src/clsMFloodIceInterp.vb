' Adds an ArcMap command that turns ice thickness data from a RAS export XML into raster layers
' for the flood profiles the user picks. OnClick checks the saved document, the analysis name and
' the presence of ice data, opens a log and a message window, then calls IceInterpol. IceInterpol
' loads the terrain grid and hands off to CreateIceSurface or to CreateIceSurface4Tile, depending
' on the tiled setting. Each of those two methods shows the profile dialog and writes
' Floodplains.xml through WriteXML and Floodplain2XML. For every selected profile it then writes a
' parameters XML, runs the external interpolator through InterpolateData, and converts the
' resulting .flt output into a grid or into a raster catalog. State passes between these steps
' through fields: the cached geodatabase workspace, the terrain grid, the selected-profile table
' filled by the dialog's event, the log stream, the message form and m_Error, which OnClick reads
' when a step fails.
Imports ESRI.APWR.ApFramework.ApConfigWork
Imports ESRI.APWR.ApFramework

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcScene

Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO

''' <summary>
''' ComClass ties the class, its interface and its events to the three fixed GUIDs below, and ProgId
''' is the name COM uses to create the class. Changing a GUID makes COM treat the command as a
''' different component, so ArcMap customizations that refer to the old one no longer find it.
''' </summary>
<ComClass(clsMFloodIceInterp.ClassId, clsMFloodIceInterp.InterfaceId, clsMFloodIceInterp.EventsId), ProgId("TelnoVik.clsMFloodIceInterp")> _
Public NotInheritable Class clsMFloodIceInterp
    Inherits BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "86b858d2-1d23-4e61-9f36-eb9dbdd8432b"
    Public Const InterfaceId As String = "2ec81121-361e-4fdc-97e9-527151199b0f"
    Public Const EventsId As String = "388a537f-7e08-46a7-8e13-f9d65eec7bff"
#End Region

#Region "Class constants"
    Const sGRIDPREFIX As String = "GRD"
#End Region

    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Int32, ByVal dwMilliseconds As Int32) As Int32
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Int32, ByVal bInheritHandle As Int32, ByVal dwProcessId As Int32) As Int32
    Const INFINITE As Long = -1  'Infinite timeout

#Region "ComRegister"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and places the class in ArcMap's command
    ''' category, so the command shows up in the Customize dialog. UnregisterFunction below undoes
    ''' this when the assembly is unregistered.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are escapes for literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid}. MxCommands uses this key to add the class to the
        ' category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' The key must be built in exactly the same way as in ArcGISCategoryRegistration, or the
        ' unregistration step will not match the entry that registration created.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Holds the hook passed to OnCreate. OnClick copies it into m_pApp at the start of every run,
    ''' so both fields point to the same application object.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' m_bDrawLayers and m_bAddLayers are read from the dialog's two check boxes once the user
    ''' confirms. They decide whether output layers are added to the map and whether those layers
    ''' start out visible.
    ''' </summary>
    Private m_bDrawLayers As Boolean
    Private m_bAddLayers As Boolean

    ''' <summary>
    ''' Carries a failure message from IsIceDataInXML, InterpolateData or the surface builders back
    ''' to OnClick. If it is empty when the run fails, OnClick shows a generic failure text instead.
    ''' </summary>
    Private m_Error As String

    ''' <summary>
    ''' Modeless message window whose grid GxDEMsgsDGV receives every WriteLine entry next to the
    ''' log file. It must exist before IceInterpol runs, because each logging call reads
    ''' frmMsg.GxDEMsgsDGV.
    ''' </summary>
    Dim frmMsg As frmMessageBox

    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap

    ''' <summary>
    ''' Declared WithEvents so that the form's SelectedProfiles event reaches
    ''' m_pFrmProfileSelect_SelectedProfiles. That handler fills m_pSelectedProfiles while the
    ''' dialog is open.
    ''' </summary>
    Private WithEvents m_pFrmProfileSelect As frmProfileSelect
    ''' <summary>
    ''' The Hashtable handed over by the dialog; its values are profile names. Both builders
    ''' enumerate it, so profiles are processed in hashtable order, which is not necessarily the
    ''' order the user picked them in.
    ''' </summary>
    Private m_pSelectedProfiles As Hashtable

    Private m_bDlgOK As Boolean
    Private m_sHelpTopic As String

    Private Const ccAliasField As String = "Description"
    Private Const ccProfile As String = "Profile"

    ''' <summary>
    ''' Geodatabase workspace cached by CreateIceSurface or CreateIceSurface4Tile. WriteXML,
    ''' WriteParametersXML and WriteParametersXML4Tile reuse it, and they look up a workspace of
    ''' their own only while this field is still Nothing.
    ''' </summary>
    Private m_pGDBWS As IFeatureWorkspace
    Private Const m_sTitle As String = "Ice Mapping"

    ''' <summary>
    ''' Set by IceInterpol before either builder runs. WriteParametersXML reads this grid's
    ''' lower-left corner and its row and column counts; if the field is Nothing, that method shows
    ''' a message and returns False.
    ''' </summary>
    Private m_pTerrainGrid As IGeoDataset


    Dim pSbar As IStatusBar

    ''' <summary>
    ''' Set by OnClick once the log file exists on disk. Only IceInterpol's own log lines check this
    ''' flag; the other methods call WriteLine without checking it.
    ''' </summary>
    Dim bLogFileExists As Boolean

    Dim m_pTable As ITable

    ''' <summary>
    ''' Log writer opened in OnClick and closed in OnClick's Finally block. Any method called after
    ''' the Finally block has run must not write to it.
    ''' </summary>
    Dim TStream As IO.StreamWriter
    Dim fSys As IO.FileInfo
    Dim GeoRasNetConfig As GeoRasNetConfig

    Private m_pUtils As ApUtilsGen

#Region "Class constants"
    Const ccIce As String = "ice"
#End Region

    ''' <summary>
    ''' Sets the category, caption, status message, tooltip and name from the same title. The
    ''' category decides the group under which ArcMap lists the command.
    ''' </summary>
    Public Sub New()
        MyBase.m_category = "GeoRasNet"
        MyBase.m_caption = m_sTitle
        MyBase.m_message = m_sTitle
        MyBase.m_toolTip = m_sTitle 'Get the tooltip string
        MyBase.m_name = m_sTitle
    End Sub


    ''' <summary>
    ''' The hook is the host application. The command is enabled only when the host is ArcMap
    ''' (IMxApplication), because the run needs an ArcMap document and its focus map. If the hook is
    ''' Nothing, the enabled flag is left as it is.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)
            m_pApp = m_application

            'Disable if it is not IMxApplication
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole ice mapping workflow. The preconditions are a saved document, a configured
    ''' analysis name and ice data in the RAS export. Once they hold, it builds the dialog, the log
    ''' and the message window, calls IceInterpol, and reports the result only if the user confirmed
    ''' the dialog. Every exit from the Try block, including Exit Sub and GoTo ExitSub, passes
    ''' through Finally, which resets the ice flag, closes the log and disposes the dialog.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' Raised for the length of the run so that code reading this shared flag treats the
            ' current run as an ice run. Finally lowers it again, whether the run succeeds, fails
            ' or throws.
            GeoRasNetConfig.g_velIceProfiles = True

            m_pApp = m_application
            If m_pApp Is Nothing Then Return
            ' Stores the document and its focus map in fields, because the builders later use them
            ' to remove and add layers and to refresh the contents view.
            m_pMxDoc = m_pApp.Document
            m_pMap = m_pMxDoc.FocusMap 'get the current map focused in the display

            'Set up the RAS-GIS application
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            '
            m_pUtils = New ApUtilsGen

            Dim bSaved As Boolean
            ' If the helper reports that the document is not saved, the run jumps to ExitSub.
            ' Nothing has been created at that point, so Finally has nothing to close.
            bSaved = apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If bSaved = False Then GoTo ExitSub


            'check the config options
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            'Check if analysis input and inputs have been done
            If Len(GeoRasNetConfig.g_sAnalysisName) = 0 Then
                MsgBox("Please setup analysis for post-processing first!", MsgBoxStyle.OkOnly, "RAS Postprocessing")
                Exit Sub
            End If

            ' This check runs before any form or log is created, so a RAS export without ice data
            ' stops the command at once. m_Error holds the reason set by IsIceDataInXML.
            If IsIceDataInXML(GeoRasNetConfig.g_sRASOFileFullName) = False Then
                MsgBox(m_Error, MsgBoxStyle.OkOnly, "TelnoVik")
                GoTo ExitSub
            End If

            ' A new dialog is created on every click and disposed in Finally, so a dialog never
            ' carries over from one run to the next. CreateIceSurface and CreateIceSurface4Tile
            ' show it later with ShowDialog.
            m_pFrmProfileSelect = New frmProfileSelect()

            m_pFrmProfileSelect.MyApp = m_pApp

            m_pFrmProfileSelect.FormCaption = "Ice Interpolation"

            'Get help file and topic
            m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "IceInterpolation", pApProgMgr.GetResString(CType(102, ApKeyConstants)), "", "")
            ' If the configuration returns no help topic, the command caption is used as the
            ' topic.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            m_pFrmProfileSelect.FormHelpFilename = GeoRasNetConfig.g_sHelpFileName
            m_pFrmProfileSelect.FormHelpTopic = m_sHelpTopic

            'Start log file
            Dim sLogFileName As String
            Dim strDate As String

            ' Now is turned into text in the current culture's format. Slashes and colons are
            ' replaced with hyphens because Windows does not allow those characters in file names.
            ' The result is "ice " followed by the hyphenated timestamp and ".log", placed in the
            ' output folder.
            strDate = Now
            strDate = Replace(strDate, "/", "-")
            strDate = Replace(strDate, ":", "-")

            sLogFileName = "ice "
            sLogFileName = sLogFileName & strDate
            sLogFileName = sLogFileName & ".log"
            sLogFileName = IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sLogFileName)
            TStream = MiscUtil.CreateLogFile(sLogFileName)

            ' The flag reflects whether CreateLogFile actually produced the file. A failed
            ' creation therefore mutes IceInterpol's own log lines instead of stopping the run.
            If System.IO.File.Exists(sLogFileName) Then
                bLogFileExists = True
            Else
                bLogFileExists = False
            End If

            ' Only created here; the builders show it after the user confirms the profile dialog,
            ' so cancelling never opens the message window.
            frmMsg = New frmMessageBox
            frmMsg.Text = m_sTitle

            Dim bDone As Boolean
            bDone = IceInterpol()

            ' When the user cancelled the dialog, no completion message is shown, even though
            ' bDone is False. If the run failed, m_Error takes priority over the generic failure
            ' text.
            If m_pFrmProfileSelect.UserOK Then
                If bDone = True Then
                    MsgBox("Ice mapping completed successfully!", MsgBoxStyle.OkOnly, "TelnoVik")
                Else
                    If Not String.IsNullOrEmpty(m_Error) Then
                        MsgBox(m_Error, MsgBoxStyle.OkOnly, "TelnoVik")
                    Else
                        MsgBox("Failed to complete ice mapping successfully!", MsgBoxStyle.OkOnly, "TelnoVik")
                    End If
                End If
            End If

            fSys = Nothing
        Catch ex As Exception
            ' Any exception that escapes the workflow is shown as its message. Finally still runs
            ' afterwards.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "TelnoVik")
        Finally
            GeoRasNetConfig.g_velIceProfiles = False

            ' Closing the stream writes buffered log lines to disk. Setting the field to Nothing
            ' marks the log as closed for the next click.
            If Not TStream Is Nothing Then
                TStream.Close()
                TStream = Nothing
            End If

            If Not m_pFrmProfileSelect Is Nothing Then
                m_pFrmProfileSelect.Dispose()
                m_pFrmProfileSelect = Nothing
            End If
        End Try
' Target of the GoTo jumps. Jumping here from inside the Try block still runs Finally first.
ExitSub:
    End Sub

    ''' <summary>
    ''' Sets a wait cursor when debugging is off, logs the start, and checks that post setup
    ''' produced a geodatabase name. It then loads the terrain grid and runs the tiled or untiled
    ''' builder, refreshes the contents view, and logs the elapsed time. Any runtime error goes to
    ''' ErrorHandler and returns False.
    ''' </summary>
    Public Function IceInterpol() As Boolean
        Dim bDone As Boolean
        Dim pMousePointer As IMouseCursor

        Dim startTime As Date
        Dim stopTime As Date
        Dim nHrs As Integer
        Dim nMin As Integer
        Dim nSec As Integer
        'Error handling
        On Error GoTo ErrorHandler
        'set wait cursor
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMousePointer = New ESRI.ArcGIS.Framework.MouseCursor
            pMousePointer.SetCursor(2)
        End If

        'start time of profile processing
        startTime = System.DateTime.Now
        ' Messages here are written only when the log file exists. Each WriteLine call writes both
        ' to the log stream and to frmMsg's grid.
        If bLogFileExists Then
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Ice Interpolation started...")
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Reference to ArcMap document and focus map obtained.")
        End If

        'set profile flag to true
        GeoRasNetConfig.g_bProfileProcessed = True

        ' An empty geodatabase name means post setup has not been run. Exit Function here returns
        ' the default False.
        If Len(GeoRasNetConfig.g_sGDBShortName) = 0 Then
            MsgBox("Please run RAS post setup first!", MsgBoxStyle.Critical)
            Exit Function
        End If

        ' Stored in a field because WriteParametersXML reads the grid's extent and size once for
        ' every profile later in the run.
        m_pTerrainGrid = MiscUtil.GetTerrainGrid(m_pApp)

        If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Terrain grid obtained")

        ' The status bar is kept in pSbar because both builders post each step's progress to panel
        ' 0.
        pSbar = m_pApp.StatusBar
        pSbar.Visible = True

        ' The tiled setting decides the output form: the untiled builder makes one grid per
        ' profile, and the tiled builder makes one raster catalog per profile with one raster per
        ' tile polygon.
        If GeoRasNetConfig.g_bIsTiled = False Then bDone = CreateIceSurface() Else bDone = CreateIceSurface4Tile()

        'refresh the map
        m_pMxDoc.CurrentContentsView.Refresh(m_pMap)

        stopTime = System.DateTime.Now
        ' GetHrMinSec fills nHrs, nMin and nSec through its ByRef parameters from the start and
        ' stop times. The log line then prints them as hours, minutes and seconds.
        Call MiscUtil.GetHrMinSec(startTime, stopTime, nHrs, nMin, nSec)
        If bLogFileExists Then
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Ice interpolation completed for all profiles")
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Execution time: " + CStr(nHrs) + " hr " + CStr(nMin) + " min " + CStr(nSec) + " s")
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMousePointer.SetCursor(0)
            pMousePointer = Nothing
        End If


        ' Return leaves the function before the label, so ErrorHandler's False applies only when a
        ' runtime error jumped there.
        Return bDone
ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' Builds one ice grid per selected profile when the terrain is not tiled. It opens the
    ''' geodatabase, lists processed profiles, shows the dialog, and writes Floodplains.xml. It then
    ''' copies the RAS export next to it and, for each profile, writes the parameters, runs the
    ''' interpolator, converts the .flt output to a grid, and replaces or adds the map layer.
    ''' Finally it applies a stretch symbology to all new layers. Exit Function without an
    ''' assignment returns False.
    ''' </summary>
    Private Function CreateIceSurface() As Boolean
        Dim pFeatWS As IFeatureWorkspace
        Dim pWorkspace As IWorkspace
        Dim i As Integer
        Dim pFeatClass As IFeatureClass
        Dim sShortName As String
        Dim pCollFeatClass As Collection
        Dim pProfileCollection As Collection
        Dim whereClause As String
        Dim sProfileName As String

        'set error handling
        On Error GoTo ErrorHandler

        'open the reference geodatabase to get a ref to the profile line feature class
        pFeatWS = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, True, GeoRasNetConfig.g_sOutDirFullName)
        ' Caching the workspace here lets WriteXML and WriteParametersXML skip their fallback
        ' lookup through the cross-section feature class.
        m_pGDBWS = pFeatWS
        pWorkspace = pFeatWS

        If pFeatWS Is Nothing Then
            MsgBox("Failed to get workspace at location of floodplain layers")
            CreateIceSurface = False

            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to obtain valid workspace at: " & GeoRasNetConfig.g_sOutDirFullName & " with GDB name: " & GeoRasNetConfig.g_sGDBShortName)
            Exit Function
        Else
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Workspace obtained at: " & pWorkspace.PathName)
        End If

        ' The same filter that WriteXML uses, so the dialog, the floodplain XML and the profile
        ' list all draw on rows with Processed = 2.
        whereClause = "Processed = 2"
        pProfileCollection = GetProfileCollection(pFeatWS, whereClause)
        ' Nothing means GetProfileCollection failed to open the table or find its fields; that
        ' method already showed any message.
        If pProfileCollection Is Nothing Then Return False

        ' An empty collection means no rows matched. The method returns False without setting
        ' m_Error, so OnClick shows its generic failure text.
        If pProfileCollection.Count = 0 Then
            MsgBox("No flow profile found with floodplain delineated", MsgBoxStyle.OkOnly, m_sTitle)
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "No flow profile found with floodplain delineated")
            Exit Function
        End If

        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Flow profiles obtained with floodplains delineated")

        'collect the water grid layers
        pCollFeatClass = New Collection

        ' Collection indexes start at 1. This first collection only feeds the count in the log
        ' line below; it is replaced by a new collection once the user has chosen profiles.
        For i = 1 To pProfileCollection.Count

            'We need to make sure that it matches the valid file names
            sShortName = pProfileCollection.Item(i)
            ' Feature class names are the profile name with "b" in front, for example profile PF1
            ' becomes bPF1. A profile without such a class is skipped without a message.
            sShortName = "b" + sShortName

            'get the base grid of each feat class
            pFeatClass = m_pUtils.GetpFeatureClassInWorkspace(pFeatWS, sShortName)

            If Not pFeatClass Is Nothing Then
                pCollFeatClass.Add(pFeatClass)
            End If
        Next

        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of floodplain layers obtained. Total layers: " & CStr(pCollFeatClass.Count))

        'display the profile selector
        m_bDlgOK = False

        'Setting g_bProfileProcessed true combo box will be populated with completed profiles
        GeoRasNetConfig.g_bProfileProcessed = True
        ' ShowDialog is modal and blocks until the dialog closes. While it is open, the
        ' SelectedProfiles event fills m_pSelectedProfiles. Afterwards m_bDlgOK is overwritten
        ' with the form's UserOK, so the form's own result decides whether the run continues.
        m_pFrmProfileSelect.Height = 277
        m_pFrmProfileSelect.ShowDialog()
        'wait for the dlg to get disposed
        m_bDlgOK = m_pFrmProfileSelect.UserOK

        If m_bDlgOK = False Then
            CreateIceSurface = False
            Exit Function
        End If
        ' The message window appears only now, after the user has confirmed, so cancelling leaves
        ' nothing on screen.
        frmMsg.Show()

        ' The check boxes can still be read because the dialog is only hidden by ShowDialog;
        ' OnClick disposes it in Finally.
        m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked
        m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked

        If m_bDlgOK = False Then Exit Function

        pCollFeatClass = Nothing
        pCollFeatClass = New Collection

        'need to prepare pointer cell val tables for each profile...
        Dim myEnumerator As System.Collections.IDictionaryEnumerator
        ' Relies on the SelectedProfiles event having stored the dictionary. The values of its
        ' entries are profile names.
        myEnumerator = m_pSelectedProfiles.GetEnumerator()

        If m_bDlgOK = True Then
            ' Rebuilds the feature-class collection for the selected profiles only, using the same
            ' "b" prefix rule as above.
            While myEnumerator.MoveNext()
                'get profile name
                sShortName = myEnumerator.Value
                sShortName = "b" + sShortName

                'get the floodplain grid of each feat class
                pFeatClass = m_pUtils.GetpFeatureClassInWorkspace(pFeatWS, sShortName)

                If Not pFeatClass Is Nothing Then
                    pCollFeatClass.Add(pFeatClass)
                End If
            End While
        End If

        ' A non-empty selection with no matching "b" feature classes lands here. m_Error lets
        ' OnClick show this exact reason.
        If pCollFeatClass.Count = 0 Then
            m_Error = "No floodplain layer found for selected profile, exiting!"
            Return False
        End If

        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of selected profiles obtained. Number of profiles: " & CStr(pCollFeatClass.Count))
        pSbar.Message(0) = "Collection of selected profiles obtained. Number of profiles: " & CStr(pCollFeatClass.Count)

        Dim sTransXML As String
        Dim sFloodXML As String
        Dim sParamXML As String

        ' All three XML files share the output folder. The parameters file lists the RAS export
        ' and Floodplains.xml by file name only, never by full path.
        sFloodXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Floodplains.xml"
        sTransXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Transitions.xml"
        sParamXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Parameters.xml"

        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to write floodplain XML at: " & sFloodXML)
        pSbar.Message(0) = "Starting to write floodplain XML"
        ' WriteXML's return value is not checked; whether the step succeeded is judged only by
        ' whether the output file exists.
        Call WriteXML(GeoRasNetConfig.g_sRASOFileFullName, sFloodXML)

        If Not System.IO.File.Exists(sFloodXML) Then
            MsgBox("Error! Floodplain XML not created at following location: " & vbLf & sFloodXML, MsgBoxStyle.OkOnly, m_sTitle)
            Exit Function
        Else
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Completed writing floodplain XML at: " & sFloodXML)
            pSbar.Message(0) = "Completed writing floodplain XML"
        End If

        ''Read XML containing transitions and output parameters
        Dim pRasWorkspace As IRasterWorkspace
        Dim sIceGridName As String
        Dim pRasWSFact As IWorkspaceFactory
        Dim pRasDataset As IRasterDataset
        Dim pLayer As ILayer
        Dim sIceFullPath As String
        Dim sIceProfFullPath As String
        Dim pWaterRasLyrColl As Collection
        Dim bDone As Boolean
        Dim sExportXML As String
        Dim pThisColor As IColor
        Dim nColRGB1 As IColor

        'open a workspace
        pRasWSFact = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactoryClass
        pRasWorkspace = pRasWSFact.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)

        pWaterRasLyrColl = New Collection

        ' Copies the RAS export into the output folder under its own file name, overwriting any
        ' older copy. For example, an export named Export.xml ends up as the output folder plus
        ' Export.xml, next to the parameters file that names it.
        sExportXML = IO.Path.GetFileName(GeoRasNetConfig.g_sRASOFileFullName)
        sExportXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) + sExportXML

        File.Copy(GeoRasNetConfig.g_sRASOFileFullName, sExportXML, True)
        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "RAS Export file copied at: " & sExportXML)
        pSbar.Message(0) = "RAS Export file copied at output location"

        myEnumerator = m_pSelectedProfiles.GetEnumerator()

        ' One pass per selected profile. Parameters.xml is rewritten on every pass, so the
        ' interpolator call for one profile has to finish before the next pass overwrites the
        ' file; Shell waits for it.
        While myEnumerator.MoveNext()

            'get profile name
            sProfileName = myEnumerator.Value

            If GeoRasNetConfig.g_bIsTiled = False Then

                ' False selects the ice thickness transition instead of the velocity transition.
                bDone = WriteParametersXML(False, GeoRasNetConfig.g_sRASOFileFullName, sFloodXML, sTransXML, sParamXML, sProfileName)
            Else
                'get related tile layer
                bDone = WriteParametersXML4Tile(False, GeoRasNetConfig.g_sRASOFileFullName, sFloodXML, sTransXML, sParamXML, sProfileName)
            End If

            ' Exit Function returns the default False. WriteParametersXML has already shown its
            ' own message.
            If Not bDone Then Exit Function
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters XML created for profile " & sProfileName)
            pSbar.Message(0) = "Parameters XML created for profile " & sProfileName

            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Calling Ice interpolator for profile " & sProfileName)
            pSbar.Message(0) = "Calling Ice interpolator for profile " & sProfileName

            'call the interpolator to get the ice grid in float format
            bDone = InterpolateData("""" & sParamXML & """")

            If Not bDone Then Return False

            pSbar.Message(0) = "Ice interpolation for profile " & sProfileName & " completed..."
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Ice interpolation for profile " & sProfileName & " completed...")

            'now we can convert it to an ESRI grid

            'check if the grid in float format exists
            sIceFullPath = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & ccIce & sProfileName & ".flt"

            If File.Exists(sIceFullPath) = True Then
                pSbar.Message(0) = "Ice grid in float point format obtained from " & sIceFullPath
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Ice grid in float point format obtained from " & sIceFullPath)
            Else
                pSbar.Message(0) = "Float point Ice raster found for profile " & sProfileName & "..."
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find Ice grid in float point format for profile " & sProfileName & "...")

                Exit Function
            End If

            ' The grid is named "i" plus the profile name. An ESRI grid is stored as a folder,
            ' which is why the check below uses Directory.Exists. If the folder already exists,
            ' GetUniqueFileName provides a fresh name and the old grid is left as it is.
            sIceGridName = "i" & sProfileName

            'must use g_sOutDirFullName
            sIceProfFullPath = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sIceGridName

            'check if the grid already exists
            If Directory.Exists(sIceProfFullPath) = True Then
                'not safe to delete the file, use a different file name
                sIceGridName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "i" & sProfileName)
                sIceProfFullPath = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sIceGridName
            End If

            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to convert float point data to ESRI grid for profile " & sProfileName & "...")

            ' Float2GridGP converts the .flt file into a grid in the output folder. If it returns
            ' Nothing, the method stops with False for the whole run, not just for this profile.
            pRasDataset = MiscUtil.Float2GridGP(m_pApp, sIceFullPath, sIceGridName, GeoRasNetConfig.g_sOutDirFullName)

            If Not pRasDataset Is Nothing Then
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully converted float point data to ESRI grid for profile " & sProfileName & "...")
                pSbar.Message(0) = "Successfully converted float point data to ESRI grid for profile " & sProfileName
            Else
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to convert float point data to ESRI grid for profile " & sProfileName & "...")
                pSbar.Message(0) = "Failed to convert float point data to ESRI grid for profile " & sProfileName
                Return False
            End If

            Dim sAlias As String
            ' The layer name is "i " followed by the profile's Description value. If the profile
            ' has no description, or the lookup fails, the name is just "i ". The name is also
            ' added to pWaterRasLyrColl so that the renderer below can find the layer.
            sAlias = GetWaterGRIDAlias(sProfileName)

            ' new layer name is based on the alias of WS layer of the selected profile
            '' the layer name will change for each profile
            pWaterRasLyrColl.Add("i" + " " + sAlias)

            'check if the ice grid layer is already in the display, remove it, and add the updated grid layer
            pLayer = m_pUtils.GetpLayerByName(m_pMap, "i" + " " + sAlias, False)

            ' Removing the old layer with the same name keeps repeated runs from piling up copies
            ' of the same profile in the table of contents.
            If Not pLayer Is Nothing Then
                pSbar.Message(0) = "Removing Ice layer from map..."
                m_pMap.DeleteLayer(pLayer)
                pLayer = Nothing

                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed Ice grid layer for profile " & sProfileName & "to replace it with new layer")
            End If

            'also remove the original raster layer if it already exists
            pLayer = m_pUtils.GetpLayerByName(m_pMap, "i" + sProfileName, False)

            ' Also removes a layer still named "i" plus the profile name with no space, which is
            ' the name AddRasterLayer gives before the rename below.
            If Not pLayer Is Nothing Then
                pSbar.Message(0) = "Removing Ice layer from map..."
                m_pMap.DeleteLayer(pLayer)
                pLayer = Nothing

                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed Ice grid layer for profile " & sProfileName & "to replace it with new layer")
            End If


            ' Runs only when the add-layers check box was ticked; otherwise the grid is written to
            ' disk and nothing is added to the map.
            If m_bAddLayers Then
                'add the resulting rasterlayer to the document
                pRasDataset = m_pUtils.OpenRasterDataset(sIceGridName, GeoRasNetConfig.g_sOutDirFullName, Nothing)

                If Not pRasDataset Is Nothing Then
                    Dim pRasLyr As IRasterLayer

                    Dim pRaster As IRaster
                    pRaster = pRasDataset.CreateDefaultRaster

                    ' AddRasterLayer adds the layer under the grid name. The layer is then found
                    ' again by that name and renamed to the alias-based name.
                    m_pUtils.AddRasterLayer(m_pApp, pRaster, sIceGridName, m_bDrawLayers, True)
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Ice GRID named " & sIceGridName + " added to map for profile " & sProfileName)
                    pSbar.Message(0) = "Ice GRID added to map for profile " & sProfileName

                    'set the name
                    pRasLyr = MiscUtil.GetRasterLayer(m_pMap, sIceGridName)

                    ' If the added layer cannot be found by name, the run stops with False,
                    ' although the layer has already been added to the map.
                    If Not pRasLyr Is Nothing Then
                        pRasLyr.Name = "i" + " " + sAlias
                    Else
                        MsgBox("Failed to open raster at " & sIceProfFullPath)
                        CreateIceSurface = False
                        Exit Function
                    End If

                    If Not pRasLyr Is Nothing Then
                        Call tinUtil.ExpandLayer(pRasLyr, False)

                        'display it the double buffered
                        pRasLyr.Visible = m_bDrawLayers
                    End If
                End If
            End If
        End While

        'apply same symbology to the ice raster layers
        pThisColor = New RgbColor   'should be light yellow
        ' Both colors are created once and passed to the renderer helper for every layer named in
        ' pWaterRasLyrColl.
        With pThisColor
            .RGB = RGB(211, 229, 232)
        End With

        nColRGB1 = New RgbColor
        With nColRGB1
            .RGB = RGB(46, 100, 140)
        End With

        If m_bAddLayers Then
            ' IceInterpol calls this method only when tiling is off, so the grid renderer branch
            ' is the one reached from there.
            If GeoRasNetConfig.g_bIsTiled = False Then
                Call MiscUtil.ApplyStretchRenderer2VelGrids(m_pMap, m_pMxDoc, pWaterRasLyrColl, pThisColor, nColRGB1)
            Else
                Call MiscUtil.ApplyStretchRenderer2VelRasterCatalog(m_pMap, m_pMxDoc, pWaterRasLyrColl, pThisColor, nColRGB1, ccIce)
            End If
        End If

        pSbar.Message(0) = "Symbology applied to Ice GRIDs "
        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Symbology applied to Ice GRIDs")

        ' Set just before Exit Function, so a True result means every selected profile went
        ' through without an early exit.
        CreateIceSurface = True

        fSys = Nothing
        pProfileCollection = Nothing
        pWaterRasLyrColl = Nothing
        pCollFeatClass = Nothing
        pThisColor = Nothing
        nColRGB1 = Nothing

        Exit Function
ErrorHandler:
        ' Any runtime error lands here: the result is False and the error text is shown with the
        ' method name.
        CreateIceSurface = False

        MsgBox("CreateIceSurface " & vbLf & Err.Description)
    End Function

    ''' <summary>
    ''' The tiled version of CreateIceSurface, with the same front half: workspace, profile list,
    ''' dialog and floodplain XML. Per profile, it builds a raster catalog in the geodatabase named
    ''' "i" plus the profile name. For every tile polygon, it reads that tile's .flt output from the
    ''' profile subfolder, converts it to a grid, and adds a raster row to the catalog together with
    ''' the tile feature. It finishes by adding the catalogs to the map and applying the catalog
    ''' stretch renderer. Exceptions are caught at the end, shown with ToString and turned into
    ''' False.
    ''' </summary>
    Private Function CreateIceSurface4Tile() As Boolean
        Dim pFeatWS As IFeatureWorkspace
        Dim pWorkspace As IWorkspace
        Dim i As Integer
        Dim pFeatClass As IFeatureClass
        Dim sShortName As String
        Dim pCollFeatClass As Collection
        Dim pProfileCollection As Collection
        Dim whereClause As String
        Dim sProfileName As String
        Dim fldIndexID As Integer
        Dim fldIndexPRIMARY_O As Integer
        Dim fldIndexFOLDER As Integer
        Dim fldTileRasIsMosaic As Integer

        Try
            'open the reference geodatabase to get a ref to the profile line feature class
            pFeatWS = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, True, GeoRasNetConfig.g_sOutDirFullName)
            m_pGDBWS = pFeatWS
            pWorkspace = pFeatWS

            If pFeatWS Is Nothing Then
                MsgBox("Failed to get workspace at location of floodplain layers")
                CreateIceSurface4Tile = False

                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to obtain valid workspace at: " & GeoRasNetConfig.g_sOutDirFullName & " with GDB name: " & GeoRasNetConfig.g_sGDBShortName)
                Exit Function
            Else
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Workspace obtained at: " & pWorkspace.PathName)
            End If

            ' The tile feature class must already be loaded, because both the parameters writer
            ' and the per-tile loop below read their polygons from it.
            If GeoRasNetConfig.g_bIsTiled Then
                If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                    MsgBox("Failed to find tile polygon layer, exiting", MsgBoxStyle.OkOnly, m_sTitle)
                    CreateIceSurface4Tile = False
                    Exit Function
                End If
            End If

            ' The same processed-profile filter as in the untiled path.
            whereClause = "Processed = 2"
            pProfileCollection = GetProfileCollection(pFeatWS, whereClause)
            If pProfileCollection Is Nothing Then Return False

            If pProfileCollection.Count = 0 Then
                MsgBox("No flow profile found with floodplain delineated", MsgBoxStyle.OkOnly, m_sTitle)
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "No flow profile found with floodplain delineated")
                CreateIceSurface4Tile = False
                Exit Function
            End If

            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Flow profiles obtained with floodplains delineated")

            'collect the water grid layers
            pCollFeatClass = New Collection

            For i = 1 To pProfileCollection.Count

                'We need to make sure that it matches the valid file names
                sShortName = pProfileCollection.Item(i)
                sShortName = "b" + sShortName

                'get the base grid of each feat class
                pFeatClass = m_pUtils.GetpFeatureClassInWorkspace(pFeatWS, sShortName)

                If Not pFeatClass Is Nothing Then
                    pCollFeatClass.Add(pFeatClass)
                End If
            Next

            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of floodplain layers obtained. Total layers: " & CStr(pCollFeatClass.Count))

            'display the profile selector
            m_bDlgOK = False

            'Setting g_bProfileProcessed true combo box will be populated with completed profiles
            GeoRasNetConfig.g_bProfileProcessed = True
            m_pFrmProfileSelect.Height = 277
            ' Modal, like the untiled path: the SelectedProfiles event fills m_pSelectedProfiles,
            ' and UserOK decides whether the run continues.
            m_pFrmProfileSelect.ShowDialog()
            'wait for the dlg to get disposed
            m_bDlgOK = m_pFrmProfileSelect.UserOK

            If m_bDlgOK = False Then
                CreateIceSurface4Tile = False
                Exit Function
            End If
            frmMsg.Show()

            m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked
            m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked

            If m_bDlgOK = False Then Exit Function

            pCollFeatClass = Nothing
            pCollFeatClass = New Collection

            'need to prepare pointer cell val tables for each profile...
            Dim myEnumerator As System.Collections.IDictionaryEnumerator
            myEnumerator = m_pSelectedProfiles.GetEnumerator()

            If m_bDlgOK = True Then
                While myEnumerator.MoveNext()
                    'get profile name
                    sShortName = myEnumerator.Value
                    sShortName = "b" + sShortName

                    'get the floodplain grid of each feat class
                    pFeatClass = m_pUtils.GetpFeatureClassInWorkspace(pFeatWS, sShortName)

                    If Not pFeatClass Is Nothing Then
                        pCollFeatClass.Add(pFeatClass)
                    End If
                End While
            End If

            ' Returns False with m_Error set, so OnClick reports this reason instead of the
            ' generic failure text.
            If pCollFeatClass.Count = 0 Then
                m_Error = "No floodplain layer found for selected profile, exiting!"
                CreateIceSurface4Tile = False
                Exit Function
            End If

            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of selected profiles obtained. Number of profiles: " & CStr(pCollFeatClass.Count))
            pSbar.Message(0) = "Collection of selected profiles obtained. Number of profiles: " & CStr(pCollFeatClass.Count)

            Dim sTransXML As String
            Dim sFloodXML As String
            Dim sParamXML As String

            ' The parameters file written for the tiles refers to the export and Floodplains.xml
            ' by file name only, so both must sit in the output folder.
            sFloodXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Floodplains.xml"
            sTransXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Transitions.xml"
            sParamXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Parameters.xml"

            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to write floodplain XML at: " & sFloodXML)
            pSbar.Message(0) = "Starting to write floodplain XML"
            Call WriteXML(GeoRasNetConfig.g_sRASOFileFullName, sFloodXML)

            If Not System.IO.File.Exists(sFloodXML) Then
                MsgBox("Error! Floodplain XML not created at following location: " & vbLf & sFloodXML, MsgBoxStyle.OkOnly, m_sTitle)
                Exit Function
            Else
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Completed writing floodplain XML at: " & sFloodXML)
                pSbar.Message(0) = "Completed writing floodplain XML"
            End If

            ''Read XML containing transitions and output parameters
            Dim pRasWorkspace As IRasterWorkspace
            Dim cnt As Int32
            Dim sIceGridName As String
            Dim pRasWSFact As IWorkspaceFactory
            Dim pRasDataset As IRasterDataset
            Dim pLayer As ILayer
            Dim sIceProfFullPath As String
            Dim pWaterRasLyrColl As Collection
            Dim bDone As Boolean
            Dim sExportXML As String
            Dim nPolyID As Integer
            Dim pVelDataset As IDataset
            Dim pVelGeoDataset As IGeoDataset
            Dim pVelFeatClass As IFeatureClass
            Dim pVelTable As ITable
            Dim sIceFlt As String
            Dim sVelGrdName As String
            Dim sTinName As String
            Dim pRasCat As IRasterCatalog
            Dim sVelocityPath As String

            'open a workspace
            pRasWSFact = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactoryClass
            pRasWorkspace = pRasWSFact.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)

            pWaterRasLyrColl = New Collection

            sExportXML = IO.Path.GetFileName(GeoRasNetConfig.g_sRASOFileFullName)
            sExportXML = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) + sExportXML

            ' Copies the RAS export next to the parameters file, overwriting any older copy, in
            ' the same way as the untiled path.
            File.Copy(GeoRasNetConfig.g_sRASOFileFullName, sExportXML, True)
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "RAS Export file copied at: " & sExportXML)
            pSbar.Message(0) = "RAS Export file copied at output location"

            ' Fills the four column indexes through ByRef: tile ID, file name, folder and catalog
            ' flag. The ID index is used in the tile loop below.
            Call MiscUtil.GetFieldIndexes4TileLayer(GeoRasNetConfig.g_pTerrainTileFC, fldIndexID, fldIndexPRIMARY_O, fldIndexFOLDER, fldTileRasIsMosaic)

            Dim pSpRef As ESRI.ArcGIS.Geometry.ISpatialReference

            Try
                ' sShortName still holds the last value set by the selection loop above. Any
                ' failure while opening this TIN is swallowed, and pSpRef then stays Nothing.
                sTinName = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "t" & sShortName
                Dim pTin As ITin = dbUtil.OpenTin(GeoRasNetConfig.g_sOutDirFullName, "t" & sShortName)
                Dim pGD As IGeoDataset = pTin
                pSpRef = pGD.SpatialReference
            Catch ex As Exception
            End Try

            myEnumerator = m_pSelectedProfiles.GetEnumerator()

            'delete the contents of raster catalog

            While myEnumerator.MoveNext()

                'get profile name
                sProfileName = myEnumerator.Value

                ' IceInterpol reaches this method only when tiling is on, so the tile writer,
                ' which emits one Raster node per tile polygon, is the branch taken.
                If GeoRasNetConfig.g_bIsTiled = False Then
                    bDone = WriteParametersXML(False, GeoRasNetConfig.g_sRASOFileFullName, sFloodXML, sTransXML, sParamXML, sProfileName)
                Else
                    'get related tile layer
                    bDone = WriteParametersXML4Tile(False, GeoRasNetConfig.g_sRASOFileFullName, sFloodXML, sTransXML, sParamXML, sProfileName)
                End If

                ' Stops the run as soon as any profile's parameters fail to write; profiles
                ' already processed keep their outputs.
                If Not bDone Then
                    CreateIceSurface4Tile = False
                    Exit Function
                End If
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters XML created for profile " & sProfileName)
                pSbar.Message(0) = "Parameters XML created for profile " & sProfileName

                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Calling Ice interpolator for profile " & sProfileName)
                pSbar.Message(0) = "Calling Ice interpolator for profile " & sProfileName

                'call the interpolator to get the ice grid in float format
                bDone = InterpolateData("""" & sParamXML & """")

                If Not bDone Then
                    CreateIceSurface4Tile = False
                    Exit Function
                End If

                pSbar.Message(0) = "Ice interpolation for profile " & sProfileName & " completed..."
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Ice interpolation for profile " & sProfileName & " completed...")

                sIceGridName = "i" & sProfileName

                ' Each profile has its own catalog, named "i" plus the profile name, inside the
                ' geodatabase found at the output folder plus the geodatabase short name.
                pRasCat = MiscUtil.OpenRasterCatalog(FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, sIceGridName)

                If pRasCat Is Nothing Then
                    ' A new catalog takes its spatial reference from the feature dataset that
                    ' holds the tile polygons, so the tile footprints and the catalog share a
                    ' coordinate system.
                    pVelDataset = GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset
                    pVelGeoDataset = pVelDataset
                    ''create raster catalog
                    pRasCat = MiscUtil.CreateRasterCatalog(sIceGridName, FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, pVelGeoDataset.SpatialReference, Nothing, Nothing)
                Else
                    ' A raster catalog is a feature class, so it can be cast to ITable.
                    ' DeleteSearchedRows with no filter removes every row, which clears the
                    ' previous run's tiles before new ones are added.
                    pVelFeatClass = pRasCat
                    pVelTable = pVelFeatClass

                    'delete all the rows
                    pVelTable.DeleteSearchedRows(Nothing)
                    pVelTable.DeleteSearchedRows(Nothing)

                End If


                ' Exit Function here returns the default False without setting m_Error.
                If pRasCat Is Nothing Then
                    MsgBox("Failed to create raster catalog for Ice profile " & sProfileName, MsgBoxStyle.OkOnly, m_sTitle)
                    Exit Function
                End If

                ''open tile layer polygon feature class
                Dim pFCurTile As IFeatureCursor
                Dim pFeatureTile As IFeature

                ' The profile subfolder of the output folder; the tiled interpolator output is
                ' read from here and the converted grids are written here.
                sVelocityPath = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sProfileName

                ' Walks every tile polygon with a non-recycling cursor. The cursor is released on
                ' both the normal exit and the early exit below.
                pFCurTile = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)

                cnt = 0

                'get the tile feature
                pFeatureTile = pFCurTile.NextFeature

                ' Tiles with a null ID are skipped, because no file name can be built for them.
                While Not pFeatureTile Is Nothing
                    'check if grid data is not null for tile polygon feature
                    If Not MiscUtil.IsDataNull(pFeatureTile, fldIndexID) Then

                        'read the value of a point feature
                        nPolyID = pFeatureTile.Value(fldIndexID)     'should be the attribute of the feature

                        ' Expected tile output: the profile subfolder plus "ice", the profile, an
                        ' underscore and the tile ID, then ".flt". For profile PF1 and tile 7 that
                        ' is PF1\icePF1_7.flt.
                        sIceFlt = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sProfileName & "\ice" & sProfileName & "_" & CStr(nPolyID) & ".flt"

                        If File.Exists(sIceFlt) = True Then
                            pSbar.Message(0) = "Ice grid in float point format obtained from " & sIceFlt
                            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Ice grid in float point format obtained from " & sIceFlt)
                        Else
                            pSbar.Message(0) = "Float point Ice raster found for profile " & sProfileName & "..."
                            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find Ice grid in float point format for profile " & sProfileName & "...")

                            ' A single missing tile output ends the whole run with False, after
                            ' the cursor has been released.
                            CreateIceSurface4Tile = False
                            Call MiscUtil.ReleaseComObject(pFCurTile)
                            Exit Function
                        End If

                        ' The tile grid is named "i" plus the profile, an underscore and the tile
                        ' ID, for example iPF1_7. If a grid folder with that name already exists,
                        ' a unique name is used instead.
                        sVelGrdName = "i" & sProfileName & "_" & CStr(nPolyID)

                        'must use the profile folder, where the tile grid is written
                        sIceProfFullPath = FixDirectoryName(sVelocityPath) & sVelGrdName

                        'check if the grid already exists
                        If Directory.Exists(sIceProfFullPath) = True Then
                            'not safe to delete the file, use a different file name
                            sVelGrdName = m_pUtils.GetUniqueFileName(sVelocityPath, "i" & sProfileName & "_" & CStr(nPolyID))
                            sIceProfFullPath = FixDirectoryName(sVelocityPath) & sVelGrdName
                        End If

                        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to convert float point data to ESRI grid for profile " & sProfileName & "...")

                        Dim pRasterDataset As IRasterDataset
                        Dim pWorkspace3 As IWorkspace
                        '' We need to have a specific workspace for each profile

                        pWorkspace3 = ApConfigWork.apProgMgr.pUtils.OpenRasterWorkspace(GeoRasNetConfig.g_sOutDirFullName & sProfileName)

                        Dim sIceGrid As String
                        Dim sVelName_tile As String

                        sIceGrid = ccIce & sProfileName & "_" & CStr(nPolyID) & ".flt"
                        sVelName_tile = "d" & sProfileName & "_" & CStr(nPolyID)
                        ' Opens the tile's .flt file directly as a raster dataset from the profile
                        ' folder. pRaster, made from it, is the raster later passed to
                        ' AddRaster2RasterCatalogUpdated.
                        pRasterDataset = ApConfigWork.apProgMgr.pUtils.OpenRasterDataset(sIceGrid, FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sProfileName, Nothing)
                        Dim pGeoDataset As IGeoDataset
                        pGeoDataset = pRasterDataset
                        Dim pRaster As IRaster
                        pRaster = pRasterDataset.CreateDefaultRaster

                        ' The conversion result is only logged: when it fails, the loop goes on to
                        ' add the tile to the catalog instead of stopping, unlike the untiled
                        ' path.
                        pRasDataset = MiscUtil.Float2GridGP(m_pApp, sIceFlt, sVelGrdName, sVelocityPath)

                        If Not pRasDataset Is Nothing Then
                            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully converted float point data to ESRI grid for profile " & sProfileName & "...")
                            pSbar.Message(0) = "Successfully converted float point data to ESRI grid for profile " & sProfileName
                        Else
                            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to convert float point data to ESRI grid for profile " & sProfileName & "...")
                            pSbar.Message(0) = "Failed to convert float point data to ESRI grid for profile " & sProfileName
                        End If

                        'need to connect to the ice grid in each tile
                        'add the resulting raster to the raster catalog
                        Dim sNewVelLayerName As String
                        ' Catalog rows are named "v" plus the profile, an underscore and the tile
                        ' ID.
                        sNewVelLayerName = "v" & sProfileName & "_" & CStr(nPolyID)
                        Dim sVelRasCatName As String
                        sVelRasCatName = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\" & sIceGridName
                        Dim sVelGridPathName As String

                        sVelGridPathName = FixDirectoryName(sVelocityPath) & "i" & sProfileName & "_" & CStr(nPolyID)

                        ' Adds the tile's raster to the profile's catalog. The tile feature is
                        ' passed along with the raster.
                        MiscUtil.AddRaster2RasterCatalogUpdated(sNewVelLayerName, pRaster, pFeatureTile, pRasCat)

                        pVelFeatClass = pRasCat
                        pVelTable = pVelFeatClass

                    End If

                    ' Moves to the next tile. The loop ends when the cursor returns Nothing.
                    pFeatureTile = pFCurTile.NextFeature

                End While

                If Not pFCurTile Is Nothing Then
                    Call MiscUtil.ReleaseComObject(pFCurTile)
                    pFCurTile = Nothing
                End If

                ''get ice layer display alias
                Dim sAlias As String
                ' The catalog layer takes the name "i " followed by the profile's Description
                ' value, in the same way as the untiled layer names.
                sAlias = GetWaterGRIDAlias(sProfileName)

                ' new layer name is based on the alias of WS layer of the selected profile
                '' the layer name will change for each profile
                Dim WaterGrid As String = "i " & sAlias

                ' Collected so that the catalog renderer below can find every profile's layer by
                ' name.
                pWaterRasLyrColl.Add(WaterGrid)

                'check if the ice layer is already in the display, remove it, and add the updated layer
                pLayer = m_pUtils.GetpLayerByName(m_pMap, WaterGrid, False)

                ' Removes an existing layer with the same name so that a repeated run replaces the
                ' layer instead of adding a second one.
                If Not pLayer Is Nothing Then
                    pSbar.Message(0) = "Removing Ice layer from map..."
                    m_pMap.DeleteLayer(pLayer)
                    pLayer = Nothing

                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed Ice grid layer for profile " & sProfileName & "to replace it with new layer")
                End If

                If m_bAddLayers Then

                    pSbar.Message(0) = "Adding Ice raster catalog to map for profile " & sProfileName & "..."
                    Dim pRasCatLyr As ILayer
                    ' AddRasterCatalog receives the draw-layers flag for visibility. The name is
                    ' set again afterwards so the layer carries the alias-based name whatever the
                    ' helper assigned.
                    pRasCatLyr = MiscUtil.AddRasterCatalog(m_pMxDoc, m_pMap, pRasCat, WaterGrid, True, ccIce, m_bDrawLayers)
                    If Not pRasCatLyr Is Nothing Then pRasCatLyr.Name = WaterGrid
                    If bLogFileExists Then
                        If Not pRasCatLyr Is Nothing Then
                            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Ice raster catalog added to map.")
                        Else
                            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to add Ice raster catalog to map.")
                        End If
                    End If
                End If

            End While


            'apply same symbology to the ice raster layers
            Dim nColor As IColor
            nColor = New RgbColor   'should be light yellow
            With nColor
                .RGB = RGB(211, 229, 232)
            End With

            Dim nColRamp As IColor
            nColRamp = New RgbColor
            With nColRamp
                .RGB = RGB(46, 100, 140)
            End With

            If m_bAddLayers Then
                ' In the tiled path the catalog renderer is always used, and only when layers were
                ' added.
                Call MiscUtil.ApplyStretchRenderer2VelRasterCatalog(m_pMap, m_pMxDoc, pWaterRasLyrColl, nColor, nColRamp, ccIce)

                pSbar.Message(0) = "Symbology applied to Ice GRIDs "
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Symbology applied to Ice GRIDs")
            End If

            CreateIceSurface4Tile = True

            fSys = Nothing
            pProfileCollection = Nothing
            pWaterRasLyrColl = Nothing
            pCollFeatClass = Nothing

        Catch ex As Exception
            ' Catch covers the whole method. ex.ToString shows the exception type and stack along
            ' with the message.
            CreateIceSurface4Tile = False

            MsgBox("CreateIceSurface " & vbLf & ex.ToString)

            'write into the message file
        End Try

    End Function

    ''' <summary>
    ''' Copies the RAS export to sOutFilename, loads the copy, and appends a FloodplainBoundaries
    ''' element to its root. It then writes one FloodplainBoundary per processed profile that has a
    ''' "b" feature class, and saves the copy over itself. The original export is never modified.
    ''' The Integer result is never assigned, so it is 0 on every path; callers check whether the
    ''' file exists instead.
    ''' </summary>
    Private Function WriteXML(ByVal sFilename As String, ByVal sOutFilename As String) As Integer
        'set error handling
        On Error GoTo ErrorHandler

        ' The copy comes first because the XML is loaded from, and saved back to, the output path.
        ' The True argument overwrites an older Floodplains.xml.
        File.Copy(sFilename, sOutFilename, True)

        'load the transitions xml
        Dim xmldoc As XmlDocument
        xmldoc = New XmlDocument
        xmldoc.Load(sOutFilename)

        'get the root element of the document
        Dim xmlroot As XmlElement
        xmlroot = xmldoc.DocumentElement

        'create the root node for the floodplain boundaries
        Dim xmlNewNode As XmlNode
        xmlNewNode = xmldoc.CreateElement("FloodplainBoundaries")
        Dim xmlTransElem As XmlNode
        ' The new element is added as the last child of the export's root element.
        xmlTransElem = xmlroot.AppendChild(xmlNewNode)

        Dim xmlParent As XmlNode
        xmlParent = xmlNewNode

        'use profile definition to list the polygon features

        'get the profile definition class
        Dim pFeatDS As IFeatureDataset
        Dim pFeatWS As IFeatureWorkspace

        ' If no builder has cached the workspace, it is found through the cross-section feature
        ' class at the output folder, the geodatabase, then RasResults\XSCutlines. That feature
        ' class is kept in shared configuration for later calls.
        If m_pGDBWS Is Nothing Then
            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                Dim sXSFileName As String
                sXSFileName = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\" & "RasResults\XSCutlines"
                GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClassFromPath(sXSFileName)

                If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                    MsgBox("XSCutLines layer at following path not found :" & vbLf & sXSFileName, MsgBoxStyle.OkOnly, "RAS Postprocessing")
                    Exit Function
                End If
            End If

            pFeatDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
            pFeatWS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            m_pGDBWS = pFeatWS
        Else
            pFeatWS = m_pGDBWS
        End If

        '    'now loop through individual profiles and populate individual extents
        Dim pTable As ITable
        pTable = pFeatWS.OpenTable("ProfileDefinition")

        m_pTable = pTable

        If pTable Is Nothing Then
            MsgBox("ProfileDefinition table not found in the geodatabase", MsgBoxStyle.OkOnly, "RAS Postprocessing")
            Exit Function
        End If

        'loop through all the profiles and write their floodplain boundaries

        Dim nProfIndex As Integer
        Dim nGridNameIndex As Integer

        ' Both the Description and the Profile fields must exist, or the method stops with a
        ' message before writing anything.
        nGridNameIndex = pTable.FindField(ccAliasField)

        If nGridNameIndex < 0 Then
            MsgBox("Failed to find Description field in ProfileDefinition table", MsgBoxStyle.OkOnly, ccIce)
            Exit Function
        End If

        nProfIndex = pTable.FindField(ccProfile)

        If nProfIndex < 0 Then
            MsgBox("Failed to find Profile field in ProfileDefinition table", MsgBoxStyle.OkOnly, ccIce)
            Exit Function
        End If

        Dim pCur As ICursor
        Dim pRow As IRow
        Dim sShortName As String
        Dim sGrdName As String
        Dim pQFilter As IQueryFilter

        pQFilter = New QueryFilter
        'only search for the profiles that have been processed for the floodplains
        pQFilter.WhereClause = "Processed = 2"
        ' The filter is not limited to the selected profiles, so Floodplains.xml lists the
        ' boundaries of every processed profile.
        pCur = pTable.Search(pQFilter, False)
        pRow = pCur.NextRow()

        While Not pRow Is Nothing
            sGrdName = pRow.Value(nGridNameIndex)
            sShortName = pRow.Value(nProfIndex)

            'get the base grid of each feat class
            Dim pFeatClass As IFeatureClass
            Dim sTmpName As String

            ' Uses the same "b" prefix rule as the builders. Profiles without a matching feature
            ' class produce no boundary entry.
            sTmpName = "b" + sShortName

            pFeatClass = m_pUtils.GetpFeatureClassInWorkspace(pFeatWS, sTmpName)

            If Not pFeatClass Is Nothing Then
                ' Leaving here happens before Save, so none of the appended boundaries reach the
                ' file.
                If Not Floodplain2XML(xmldoc, xmlTransElem, sShortName, pFeatClass) Then
                    MsgBox("Failed to write floodplain boundary for profile " & sShortName, MsgBoxStyle.OkOnly, "RAS Postprocessing")
                    Exit Function
                End If
            End If
            pRow = pCur.NextRow()
        End While

        ' Saving over the copy turns it into the export contents plus the new boundaries.
        xmldoc.Save(sOutFilename)
        'Return to calling program
        Exit Function
ErrorHandler:
        ' Any runtime error shows its description. The file on disk is then whatever the copy step
        ' left there.
        MsgBox(Err.Description)
    End Function

    ''' <summary>
    ''' Appends one FloodplainBoundary element, tagged with the profile ID, under oRoot. Inside it,
    ''' Polygons holds one Polygon per feature, one Part per geometry in the feature's shape, and
    ''' one Point with X and Y attributes per vertex. For example, a feature whose shape has two
    ''' parts of five points each gives one Polygon with two Parts and ten Points. The result is
    ''' True only when the loop finishes, because the cleanup block is reached on both paths.
    ''' </summary>
    Private Function Floodplain2XML(ByRef oDoc As XmlDocument, ByRef oRoot As XmlNode, ByVal sProfileID As String, _
                        ByVal pFClass As IFeatureClass) As Boolean

        ''setting error handling'
        On Error GoTo ErrorHandler

        ''create floodplain boundary node in the xml file
        Dim xmlChildroot As XmlNode
        Dim xmlElem As XmlElement
        Dim xmlNewNode As XmlNode

        xmlNewNode = oDoc.CreateElement("FloodplainBoundary")
        xmlElem = xmlNewNode
        xmlElem.SetAttribute("ProfileID", sProfileID)
        ' The boundary element is appended before it is filled, so a failure partway through
        ' leaves a partly filled element in the document.
        oRoot.AppendChild(xmlNewNode)

        '' Add the points in the polygon
        Dim oBoundaryNode As XmlNode
        oBoundaryNode = xmlNewNode
        xmlNewNode = oDoc.CreateElement("Polygons")
        oBoundaryNode.AppendChild(xmlNewNode)

        Dim oPolyNode As XmlNode
        oPolyNode = xmlNewNode

        'get the point node features
        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pGeomCol As IGeometryCollection

        Dim pPart As XmlNode
        Dim pPartNode As XmlNode

        Dim i As Integer   'iterator for Geometries
        Dim j As Integer   'iter for points
        Dim pPoint As IPoint

        Dim dX As Double 'X coord of the point
        Dim dY As Double
        Dim pCol As ESRI.ArcGIS.Geometry.IPointCollection


        ' Reads every feature of the class, with no filter and a non-recycling cursor.
        pFeatCursor = pFClass.Search(Nothing, False)

        pFeature = pFeatCursor.NextFeature

        'get the geometry collection
        While Not pFeature Is Nothing
            xmlNewNode = oDoc.CreateElement("Polygon")
            oPolyNode.AppendChild(xmlNewNode)
            pPart = xmlNewNode

            ' The shape is cast to IGeometryCollection so that each part can be read separately
            ' and then cast to IPointCollection for its vertices.
            pGeomCol = pFeature.Shape

            For i = 0 To pGeomCol.GeometryCount - 1
                xmlNewNode = oDoc.CreateElement("Part")
                pPart.AppendChild(xmlNewNode)
                pPartNode = xmlNewNode

                pCol = pGeomCol.Geometry(i)

                For j = 0 To pCol.PointCount - 1
                    pPoint = pCol.Point(j)
                    dX = pPoint.X
                    dY = pPoint.Y
                    xmlNewNode = oDoc.CreateElement("Point")
                    xmlElem = xmlNewNode
                    ' The Double coordinates are turned into attribute text using the current
                    ' culture's number format.
                    xmlElem.SetAttribute("X", dX)
                    xmlElem.SetAttribute("Y", dY)
                    pPartNode.AppendChild(xmlNewNode)

                Next
            Next
            pFeature = pFeatCursor.NextFeature
        End While
        ' Set just before the cleanup label. A runtime error jumps past this line, so on that path
        ' the function returns its default False.
        Floodplain2XML = True

ErrorHandler:
        xmlElem = Nothing
        xmlNewNode = Nothing
        xmlChildroot = Nothing
        oBoundaryNode = Nothing
        oPolyNode = Nothing
        pPart = Nothing
        pPartNode = Nothing
        pFeatCursor = Nothing
        pFeature = Nothing
        pGeomCol = Nothing
        pPoint = Nothing
        pCol = Nothing
    End Function

    ''' <summary>
    ''' Creates an element named sChildNodeName and appends it under pParentNode, returning the
    ''' appended node. Any error returns Nothing instead.
    ''' </summary>
    Private Function AddChildNode(ByVal xmldoc As XmlDocument, ByVal _
                                     sChildNodeName As String, ByVal pParentNode As XmlNode) As XmlNode

        '** PURPOSE: Adds a given element to the XML file as a child node under the given parent node

        '' If error occurs then exit
        On Error GoTo ErrorHandler

        ''create a new child node to be added
        Dim xmlNodeElement As XmlElement

        xmlNodeElement = xmldoc.CreateElement(sChildNodeName)

        '' Add the new node and return the added node
        AddChildNode = pParentNode.AppendChild(xmlNodeElement)

        Exit Function

ErrorHandler:

        AddChildNode = Nothing

        Exit Function
    End Function

    Private Function Interpolate() As Boolean

        'set error handling
        On Error GoTo ErrorHandler

        Return True
ErrorHandler:
        Return False
    End Function


    ''' <summary>
    ''' Formats dValue with the ESRI NumericFormat: left-aligned in a width of 15, rounded to
    ''' iRounding decimal places, with no plus sign, no thousands separators and no zero padding.
    ''' Returns an empty string if any step fails.
    ''' </summary>
    Private Function FormatNumber(ByVal dValue As Double, iRounding As Integer) As String

        'set error handling
        On Error GoTo ErrorHandler

        Dim pNumericFormat As INumericFormat
        pNumericFormat = New NumericFormat
        Dim pNumberFormat As INumberFormat

        With pNumericFormat
            .AlignmentOption = esriNumericAlignmentEnum.esriAlignLeft
            .RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals
            .AlignmentWidth = 15
            .RoundingValue = iRounding
            .ShowPlusSign = False
            .UseSeparator = False
            .ZeroPad = False
        End With

        pNumberFormat = pNumericFormat

        FormatNumber = pNumberFormat.ValueToString(dValue)

        Exit Function

ErrorHandler:

        FormatNumber = ""

        Exit Function
    End Function


    ''' <summary>
    ''' Writes the parameters file for one profile on untiled terrain. Under a Parameters root it
    ''' writes: a Rasters node with one Raster sized from the terrain grid; a Files node naming the
    ''' RAS export and Floodplains.xml; and a Transitions node with one Transition chosen by
    ''' bVelocity. It saves this as ParametersXML and copies it to a name with the profile suffix.
    ''' Any runtime error shows its description and returns False.
    ''' </summary>
    Private Function WriteParametersXML(ByVal bVelocity As Boolean, ByVal RASExportXML As String, ByVal FloodXML As String, _
                                    ByVal TransitionsXML As String, ByVal ParametersXML As String, ByVal sProfile As String) As Boolean

        'set errors
        On Error GoTo ErrorHandler

        'create parameter xml
        'get root element
        'add children nodes and the attributes for each node
        'Add Rasters node and children raster operations for each GRID to be made

        Dim sRASExportFile As String

        sRASExportFile = IO.Path.GetFileName(RASExportXML)

        Dim xmlParamDoc As XmlDocument
        Dim xmlProcInst As XmlNode
        Dim xmlroot As XmlElement
        Dim nodeParent As XmlNode
        Dim xmlCurNode As XmlNode
        Dim pFeatDS As IFeatureDataset
        Dim pFeatWS As IFeatureWorkspace
        Dim pQFilter As IQueryFilter
        Dim pCur As ICursor
        Dim pTable As ITable
        Dim pFeatClass As IFeatureClass

        xmlParamDoc = New XmlDocument

        ' add the processing instruction at the beginning
        xmlProcInst = xmlParamDoc.CreateProcessingInstruction("xml", "version='1.0'")
        ' The document is still empty, so ChildNodes(0) is Nothing. InsertBefore with a Nothing
        ' reference simply adds the declaration, which becomes the first node.
        xmlProcInst = xmlParamDoc.InsertBefore(xmlProcInst, xmlParamDoc.ChildNodes(0))

        'Comment: Write the opening definition for the project
        xmlroot = xmlParamDoc.CreateElement("Parameters")
        xmlParamDoc.InsertAfter(xmlroot, xmlProcInst)

        ' Create node Project and options for it
        Dim XMin As Double
        Dim YMin As Double

        ' The raster's lower-left corner is the XMin and YMin of the terrain grid's extent, so the
        ' ice grid lines up with the terrain.
        If Not m_pTerrainGrid Is Nothing Then
            XMin = m_pTerrainGrid.Extent.XMin
            YMin = m_pTerrainGrid.Extent.YMin
        Else
            MsgBox("Failed to get terrain/tile layer", MsgBoxStyle.OkOnly, m_sTitle)
            Exit Function
        End If

        Dim pRasDS As IRasterDataset
        Dim pRaster As IRaster
        Dim pRastProps As IRasterProps
        Dim nRows As Integer
        Dim nCols As Integer

        ' The terrain grid is read as a raster dataset. Height gives the row count and Width the
        ' column count written into the Raster node.
        pRasDS = m_pTerrainGrid
        pRaster = pRasDS.CreateDefaultRaster
        pRastProps = pRaster

        ' 'get the number of rows and columns
        nRows = pRastProps.Height
        nCols = pRastProps.Width

        'Comment: Add a raster node for each GRID

        'create the Rasters node under project
        xmlCurNode = xmlParamDoc.CreateElement("Rasters")
        Dim xmlParElem As XmlNode
        Dim myElem As XmlElement
        xmlParElem = xmlroot.AppendChild(xmlCurNode)


        ''Add floodplain layer

        'Add Raster node for the Floodplain layer

        xmlCurNode = xmlParamDoc.CreateElement("Raster")
        myElem = xmlCurNode
        ' The profile name identifies the Raster node. The coordinates and counts become attribute
        ' text in the current culture's number format.
        myElem.SetAttribute("Name", sProfile)
        myElem.SetAttribute("LowerLeftX", XMin)
        myElem.SetAttribute("LowerLeftY", YMin)
        myElem.SetAttribute("NumberRows", nRows)
        myElem.SetAttribute("NumberColumns", nCols)
        myElem.SetAttribute("CellSize", GeoRasNetConfig.g_cellSize)
        myElem.SetAttribute("NoDataValue", "-9999")

        'Add this to xml document
        xmlParElem.AppendChild(xmlCurNode)

        'add it to the document
        xmlParElem.AppendChild(xmlCurNode)


        'Add two nodes Files and Transitions

        xmlCurNode = xmlParamDoc.CreateElement("Files")
        Dim xmlFileNode As XmlNode
        xmlFileNode = xmlroot.AppendChild(xmlCurNode)

        xmlCurNode = xmlParamDoc.CreateElement("Transitions")
        Dim xmlTransNode As XmlNode
        xmlTransNode = xmlroot.AppendChild(xmlCurNode)

        'Add a file node for each file
        xmlCurNode = xmlParamDoc.CreateElement("File")
        myElem = xmlCurNode
        myElem.SetAttribute("Type", "RASExports")
        ' Only the file name is written, so the export copy has to sit in the same folder as the
        ' parameters file.
        myElem.SetAttribute("Name", sRASExportFile)

        xmlFileNode.AppendChild(xmlCurNode)

        'Add a file node for floodplain xml file
        xmlCurNode = xmlParamDoc.CreateElement("File")
        myElem = xmlCurNode
        myElem.SetAttribute("Type", "Floodplains")
        myElem.SetAttribute("Name", "Floodplains.xml")


        xmlFileNode.AppendChild(xmlCurNode)

        'Finally add the transtions in the xml document

        If m_pGDBWS Is Nothing Then
            ' The workspace found here is not used further in this method. The lookup has the side
            ' effect of filling m_pGDBWS and the cross-section feature class, and if the
            ' XSCutlines class is missing the method returns False.
            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                Dim sXSFileName As String
                sXSFileName = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\" & "RasResults\XSCutlines"
                GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClassFromPath(sXSFileName)

                If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                    MsgBox("XSCutLines layer at following path not found :" & vbLf & sXSFileName, MsgBoxStyle.OkOnly, "RAS Postprocessing")
                    Exit Function
                End If
            End If

            pFeatDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
            pFeatWS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            m_pGDBWS = pFeatWS
        Else
            pFeatWS = m_pGDBWS
        End If

        ' Exactly one Transition is written: velocity values when bVelocity is True, and ice
        ' thickness values when it is False. The builders in this class pass False.
        If bVelocity = True Then
            xmlCurNode = xmlParamDoc.CreateElement("Transition")
            myElem = xmlCurNode
            myElem.SetAttribute("ProfileID", sProfile)
            myElem.SetAttribute("Parameter", "Velocities")
            myElem.SetAttribute("Values", "VelocityValues")
            myElem.SetAttribute("Value", "Velocity")
            myElem.SetAttribute("GridAbr", "vel")
            xmlTransNode.AppendChild(xmlCurNode)

        End If
        If bVelocity = False Then
            xmlCurNode = xmlParamDoc.CreateElement("Transition")
            myElem = xmlCurNode
            myElem.SetAttribute("ProfileID", sProfile)
            myElem.SetAttribute("Parameter", "IceThicknessData")
            myElem.SetAttribute("Values", "IceThicknessValues")
            myElem.SetAttribute("Value", "IceThickness")
            ' GridAbr uses the same ccIce constant that the builders use as the prefix of the .flt
            ' file names they look for after the interpolator runs.
            myElem.SetAttribute("GridAbr", ccIce)
            xmlTransNode.AppendChild(xmlCurNode)
        End If

        'save the document
        xmlParamDoc.Save(ParametersXML)

        'make a copy for profile based name as well
        Dim sProfXML As String
        ' Strips the last four characters (".xml") and adds the profile suffix. For example,
        ' Parameters.xml with profile PF1 gives Parameters_PF1.xml, which keeps a copy for each
        ' profile while Parameters.xml itself is rewritten on every pass.
        sProfXML = ParametersXML.Substring(0, ParametersXML.Length - 4)
        sProfXML = sProfXML & "_" & sProfile & ".xml"

        File.Copy(ParametersXML, sProfXML, True)

        '' Clean object

        xmlParamDoc = Nothing
        myElem = Nothing
        xmlroot = Nothing
        xmlCurNode = Nothing
        nodeParent = Nothing
        pFeatDS = Nothing
        pQFilter = Nothing
        pCur = Nothing
        pTable = Nothing
        pFeatClass = Nothing
        Return True
ErrorHandler:
        ' Shows the error description and returns False; the calling builder then stops its
        ' profile loop.
        MsgBox(Err.Description)
        xmlParamDoc = Nothing
        myElem = Nothing
        xmlroot = Nothing
        xmlCurNode = Nothing
        nodeParent = Nothing
        pFeatDS = Nothing
        pQFilter = Nothing
        pCur = Nothing
        pTable = Nothing
        pFeatClass = Nothing
        Return False
    End Function

    ''' <summary>
    ''' The tiled version of WriteParametersXML. It writes one Raster node per tile polygon, named
    ''' by the tile ID and sized from that tile's own grid extent, rows and columns. The Files and
    ''' Transitions sections are the same as in the untiled version. Any exception returns False
    ''' without a message, and Finally clears the locals on every path.
    ''' </summary>
    Private Function WriteParametersXML4Tile(ByVal bVelocity As Boolean, ByVal RASExportXML As String, ByVal FloodXML As String, _
                                    ByVal TransitionsXML As String, ByVal ParametersXML As String, ByVal sProfile As String) As Boolean


        'create parameter xml
        'get root element
        'add children nodes and the attributes for each node
        'Add Rasters node and children raster operations for each GRID to be made
        Dim sRASExportFile As String

        Dim xmlParamDoc As XmlDocument
        Dim myElem As XmlElement
        Dim xmlroot As XmlElement
        Dim xmlCurNode As XmlNode
        Dim nodeParent As XmlNode
        Dim pFeatDS As IFeatureDataset
        Dim pQFilter As IQueryFilter
        Dim pCur As ICursor
        Dim pTable As ITable
        Dim pFeatClass As IFeatureClass
        Dim fldIndexID As Integer
        Dim fldIndexPRIMARY_O As Integer
        Dim fldIndexFOLDER As Integer
        Dim fldTileRasIsMosaic As Integer

        Try
            Dim pFeatWS As IFeatureWorkspace
            ' The tile feature class is loaded from the configured tile layer path only when no
            ' workspace is cached. Otherwise it must already be loaded, which
            ' CreateIceSurface4Tile checks before calling here.
            If m_pGDBWS Is Nothing Then
                If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                    Dim sTileFilename As String
                    sTileFilename = GeoRasNetConfig.g_sTileLayerFullName
                    GeoRasNetConfig.g_pTerrainTileFC = MiscUtil.GetFeatureClassFromPath(sTileFilename)

                    If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                        MsgBox("Tile layer at following path not found :" & vbLf & sTileFilename, MsgBoxStyle.OkOnly, "RAS Postprocessing")
                        Exit Function
                    End If
                End If
                pFeatDS = GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset
                pFeatWS = GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset.Workspace
                m_pGDBWS = pFeatWS
            Else
                pFeatWS = m_pGDBWS
            End If
            sRASExportFile = IO.Path.GetFileName(RASExportXML)

            xmlParamDoc = New XmlDocument

            ' add the processing instruction at the beginning
            xmlCurNode = xmlParamDoc.CreateProcessingInstruction("xml", "version='1.0'")
            xmlCurNode = xmlParamDoc.InsertBefore(xmlCurNode, xmlParamDoc.ChildNodes(0))

            'Comment: Write the opening definition for the project
            xmlroot = xmlParamDoc.CreateElement("Parameters")
            xmlParamDoc.InsertAfter(xmlroot, xmlCurNode)

            'We will read the tile layer for this functionality
            'As the number of rasters will be determined from the number of tile polygons
            Dim XMin As Double
            Dim YMin As Double

            'Comment: Add a raster node for each GRID

            'create the Rasters node under project
            xmlCurNode = xmlParamDoc.CreateElement("Rasters")
            Dim xmlParElem As XmlNode
            xmlParElem = xmlroot.AppendChild(xmlCurNode)

            'Add Raster node for each tile layer

            'read the tile layer feature class
            'add the tile layer raster node
            Call MiscUtil.GetFieldIndexes4TileLayer(GeoRasNetConfig.g_pTerrainTileFC, fldIndexID, fldIndexPRIMARY_O, fldIndexFOLDER, fldTileRasIsMosaic)
            'open tile layer polygon feature class
            Dim pFCurTile As IFeatureCursor
            Dim pFeatureTile As IFeature
            Dim nPolyID As Integer
            Dim nCnt As Integer
            Dim sTileName As String
            Dim sTileFolder As String
            Dim sTileGridFullPath As String
            Dim pRasterTile As IRasterDataset
            Dim nTileRow As Integer
            Dim nTileCol As Integer


            'get the tile feature
            pFCurTile = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)
            nCnt = 0
            pFeatureTile = pFCurTile.NextFeature

            ' Every tile adds one Raster node. The IDs written here are the same ones the builder
            ' later appends to the .flt file names it looks for.
            While Not pFeatureTile Is Nothing
                nCnt = nCnt + 1
                'read the value of a point feature
                nPolyID = pFeatureTile.Value(fldIndexID)     'should be the attribute of the feature
                sTileName = pFeatureTile.Value(fldIndexPRIMARY_O)      'should be the file name for the TIN/Grid
                sTileFolder = pFeatureTile.Value(fldIndexFOLDER)      'folder of the TIN/Grid
                ' Builds the tile's full path from its folder and file name columns. For example,
                ' folder T and name g7 give the path T followed by g7.
                sTileGridFullPath = FixDirectoryName(sTileFolder) & sTileName 'this is full path for each of the tile polygon feature (it can be both raster or raster catalog)
                'this needs to be read from the feature
                Dim lTileIsRasCatalog As Integer
                lTileIsRasCatalog = pFeatureTile.Value(fldTileRasIsMosaic)

                ' A catalog flag of 1 means the tile's terrain is a raster catalog. Ice
                ' interpolation needs plain grids, so the whole run stops here and the cursor is
                ' released first.
                If lTileIsRasCatalog = 1 Then
                    MsgBox("Ice interpolation requires tiled grids." & vbLf & _
                            "Convert TINs to grids and try again!", MsgBoxStyle.OkOnly, m_sTitle)
                    WriteParametersXML4Tile = False
                    Call MiscUtil.ReleaseComObject(pFCurTile)
                    Exit Function
                End If

                ' A flag of 0 opens the tile's grid by its name and folder; the extent and size
                ' below are read from that grid.
                If lTileIsRasCatalog = 0 Then _
                pRasterTile = m_pUtils.OpenRasterDataset(sTileName, sTileFolder, Nothing)

                Dim pGDSTile As IGeoDataset
                pGDSTile = pRasterTile
                ' A tile whose grid could not be opened stops the method with a message, after
                ' releasing the cursor.
                If Not pGDSTile Is Nothing Then
                    XMin = pGDSTile.Extent.XMin
                    YMin = pGDSTile.Extent.YMin
                Else
                    MsgBox("Failed to get terrain tile layer at:" & vbLf & sTileFolder, MsgBoxStyle.OkOnly, m_sTitle)
                    Call MiscUtil.ReleaseComObject(pFCurTile)
                    Exit Function
                End If

                Dim pyTileRDS As IRasterDataset
                pyTileRDS = pGDSTile
                'could also use System.Runtime.InteropServices.Marshal.ReleaseComObject()
                Dim pyTileRstr As IRaster
                ' Rows and columns come from the tile's default raster, so each Raster node
                ' matches its own tile rather than the full terrain.
                pyTileRstr = pyTileRDS.CreateDefaultRaster

                'get the raster properties
                Dim pRastProp As IRasterProps
                pRastProp = pyTileRstr
                ' 'get the number of rows and columns
                nTileRow = pRastProp.Height
                nTileCol = pRastProp.Width

                'add the "Raster" node as a child of "Rasters"
                xmlCurNode = xmlParamDoc.CreateElement("Raster")
                myElem = xmlCurNode
                ' The tile ID is the Raster name, which links each tile's output back to its
                ' polygon.
                myElem.SetAttribute("Name", nPolyID)
                myElem.SetAttribute("LowerLeftX", XMin)
                myElem.SetAttribute("LowerLeftY", YMin)
                myElem.SetAttribute("NumberRows", nTileRow)
                myElem.SetAttribute("NumberColumns", nTileCol)
                myElem.SetAttribute("CellSize", GeoRasNetConfig.g_cellSize)
                myElem.SetAttribute("NoDataValue", "-9999")

                'Add this to xml document

                xmlParElem.AppendChild(xmlCurNode)
                pFeatureTile = pFCurTile.NextFeature
            End While

            ' Releases the tile cursor once all tiles have been written.
            If Not pFCurTile Is Nothing Then
                Call MiscUtil.ReleaseComObject(pFCurTile)
                pFCurTile = Nothing
            End If

            'Add two nodes Files and Transitions

            xmlCurNode = xmlParamDoc.CreateElement("Files")
            Dim xmlFileNode As XmlNode
            xmlFileNode = xmlroot.AppendChild(xmlCurNode)

            xmlCurNode = xmlParamDoc.CreateElement("Transitions")
            Dim xmlTransNode As XmlNode
            xmlTransNode = xmlroot.AppendChild(xmlCurNode)

            'Add a file node for each file
            xmlCurNode = xmlParamDoc.CreateElement("File")
            myElem = xmlCurNode
            myElem.SetAttribute("Type", "RASExports")
            myElem.SetAttribute("Name", sRASExportFile)

            xmlFileNode.AppendChild(xmlCurNode)

            'Add a file node for floodplain xml file
            xmlCurNode = xmlParamDoc.CreateElement("File")
            myElem = xmlCurNode
            myElem.SetAttribute("Type", "Floodplains")
            myElem.SetAttribute("Name", "Floodplains.xml")
            xmlFileNode.AppendChild(xmlCurNode)

            'Finally add the transtions in the xml document
            If bVelocity = True Then
                xmlCurNode = xmlParamDoc.CreateElement("Transition")
                myElem = xmlCurNode
                myElem.SetAttribute("ProfileID", sProfile)
                myElem.SetAttribute("Parameter", "Velocities")
                myElem.SetAttribute("Values", "VelocityValues")
                myElem.SetAttribute("Value", "Velocity")
                myElem.SetAttribute("GridAbr", "vel")

                'add it to the document
                xmlTransNode.AppendChild(xmlCurNode)

            End If

            If bVelocity = False Then
                xmlCurNode = xmlParamDoc.CreateElement("Transition")
                myElem = xmlCurNode
                myElem.SetAttribute("ProfileID", sProfile)
                myElem.SetAttribute("Parameter", "IceThicknessData")
                myElem.SetAttribute("Values", "IceThicknessValues")
                myElem.SetAttribute("Value", "IceThickness")
                myElem.SetAttribute("GridAbr", ccIce)


                'add it to the document
                xmlTransNode.AppendChild(xmlCurNode)

            End If
            'save the document
            xmlParamDoc.Save(ParametersXML)

            'make a copy for profile based name as well
            Dim sProfXML As String
            ' Same naming rule as the untiled writer: for example, Parameters.xml with profile PF1
            ' gives the copy Parameters_PF1.xml.
            sProfXML = ParametersXML.Substring(0, ParametersXML.Length - 4)
            sProfXML = sProfXML & "_" & sProfile & ".xml"

            File.Copy(ParametersXML, sProfXML, True)

            Return True

        Catch ex As Exception
            ' Returns False with no message; the calling builder stops, and OnClick shows m_Error
            ' or its generic failure text.
            Return False
        Finally
            '' Clean object
            xmlParamDoc = Nothing
            myElem = Nothing
            xmlroot = Nothing
            xmlCurNode = Nothing
            nodeParent = Nothing
            pFeatDS = Nothing
            pQFilter = Nothing
            pCur = Nothing
            pTable = Nothing
            pFeatClass = Nothing
        End Try
    End Function

    Private Sub CreateVelIceGDB(ByVal sTransXML As String, ByVal sTransXSLT As String, ByVal sGenericXML As String)

    End Sub

    ''' <summary>
    ''' Returns a Collection of Profile values from the ProfileDefinition rows that match
    ''' whereClause. The table is opened once and cached in shared configuration, so later runs
    ''' reuse it. Returns Nothing if the table or either the Description or the Profile field is
    ''' missing, or on any runtime error. An empty Collection means the table is readable but no row
    ''' matched.
    ''' </summary>
    Private Function GetProfileCollection(ByVal pGDBWS As IFeatureWorkspace, ByVal whereClause As String) As Collection
        On Error GoTo ErrorHandler

        If GeoRasNetConfig.g_pProfileTable Is Nothing Then
            GeoRasNetConfig.g_pProfileTable = pGDBWS.OpenTable("ProfileDefinition")

            If GeoRasNetConfig.g_pProfileTable Is Nothing Then
                MsgBox("ProfileDefinition table not found in the geodatabase", MsgBoxStyle.OkOnly, "RAS Postprocessing")
                Exit Function
            End If
        End If

        Dim nProfIndex As Integer
        Dim nGridNameIndex As Integer

        ' Description must exist even though only the Profile value ends up in the result; a
        ' missing field ends the call with Nothing.
        nGridNameIndex = GeoRasNetConfig.g_pProfileTable.FindField(ccAliasField)

        If nGridNameIndex < 0 Then
            MsgBox("Failed to find Description field in ProfileDefinition table", MsgBoxStyle.OkOnly, ccIce)
            Exit Function
        End If

        nProfIndex = GeoRasNetConfig.g_pProfileTable.FindField(ccProfile)

        If nProfIndex < 0 Then
            MsgBox("Failed to find Profile field in ProfileDefinition table", MsgBoxStyle.OkOnly, ccIce)
            Exit Function
        End If

        Dim pCur As ICursor
        Dim pQFilter As IQueryFilter
        pQFilter = New QueryFilter
        pQFilter.WhereClause = whereClause
        pCur = GeoRasNetConfig.g_pProfileTable.Search(pQFilter, False)

        Dim pRow As IRow
        Dim sGrdName As String
        Dim sShortName As String

        ' The result is created before the loop, so no matching rows yields an empty Collection
        ' rather than Nothing.
        GetProfileCollection = New Collection

        pRow = pCur.NextRow()

        While Not pRow Is Nothing
            sGrdName = pRow.Value(nGridNameIndex)
            sShortName = pRow.Value(nProfIndex)

            GetProfileCollection.Add(sShortName)

            pRow = pCur.NextRow()
        End While
        ' The cursor is released explicitly so the table is not held open after the loop finishes.
        If Not pCur Is Nothing Then
            Call MiscUtil.ReleaseComObject(pCur)
            pCur = Nothing
        End If

        pRow = Nothing
        pQFilter = Nothing

        Exit Function
ErrorHandler:
        ' On error the cursor is released and Nothing is returned; callers treat that as a
        ' failure.
        If Not pCur Is Nothing Then
            Call MiscUtil.ReleaseComObject(pCur)
            pCur = Nothing
        End If

        GetProfileCollection = Nothing

        Exit Function
    End Function

    ''' <summary>
    ''' Looks up the Description value of the ProfileDefinition row whose Profile equals
    ''' sProfileName; the builders use it to name the layers. The table is opened through the
    ''' cross-section feature class's workspace. Returns an empty string when the field is missing,
    ''' no row matches, or any error occurs, including a null Description, which cannot be converted
    ''' to String.
    ''' </summary>
    Private Function GetWaterGRIDAlias(ByVal sProfileName As String) As String
        'set error handling
        On Error GoTo ErrorHandler
        Dim pTable As ITable
        Dim nFieldIndex As Integer

        Dim pFeatWS As IFeatureWorkspace
        pFeatWS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
        pTable = pFeatWS.OpenTable("ProfileDefinition")

        nFieldIndex = pTable.FindField(ccAliasField)   '"Description"

        If nFieldIndex < 0 Then
            GetWaterGRIDAlias = ""
            Exit Function
        End If

        Dim pQFilter As IQueryFilter
        pQFilter = New QueryFilter
        ' Single quotes in the name are doubled so the SQL literal stays intact. For example, a
        ' profile named A'B gives the filter Profile = 'A''B'.
        pQFilter.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"

        If Not pTable Is Nothing Then
            Dim pCur As ICursor
            Dim pRow As IRow

            pCur = pTable.Search(pQFilter, False)

            pRow = pCur.NextRow()
            If Not pRow Is Nothing Then
                ' Only the first matching row is used, even if several rows share the same profile
                ' name.
                GetWaterGRIDAlias = pRow.Value(nFieldIndex)
            Else
                GetWaterGRIDAlias = ""
            End If
            pRow = Nothing
            Call MiscUtil.ReleaseComObject(pCur)
            pCur = Nothing
        Else
            Exit Function
        End If

        ' The table is released on the normal path. The error path below releases it too, so no
        ' lookup leaves it held.
        Call MiscUtil.ReleaseComObject(pTable)
        pTable = Nothing

        Exit Function
ErrorHandler:
        If Not pTable Is Nothing Then
            Call MiscUtil.ReleaseComObject(pTable)
            pTable = Nothing
        End If
        GetWaterGRIDAlias = ""

        Exit Function
    End Function

    ''' <summary>
    ''' Runs XSTransitionEXE.exe, which must sit in the same folder as this assembly, and passes it
    ''' the already quoted parameters path. A missing executable sets m_Error and returns False.
    ''' Otherwise the result is True once the program has exited, whatever its outcome, and the
    ''' caller checks the output files. Runtime errors return False.
    ''' </summary>
    Private Function InterpolateData(ByVal sParamsXML As String) As Boolean
        On Error GoTo ErrorHandler

        'invoke the interpolator by calling the command line program with the parameter file as input

        Dim sParamStr As String
        Dim sEXEPath As String
        Dim nResp As Integer

        sEXEPath = FixDirectoryName(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)) & "XSTransitionEXE.exe"

        If File.Exists(sEXEPath) Then
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Interpolator program is located at: " & sEXEPath)
        Else
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find Interpolator at: " & sEXEPath)
            InterpolateData = False
            m_Error = "Failed to find Interpolator program at: " & sEXEPath

            Exit Function
        End If

        ' The executable path is quoted here and the parameters path was quoted by the caller. The
        ' command line therefore reads the quoted exe path, a space, and the quoted Parameters.xml
        ' path, so spaces in either path stay intact.
        sParamStr = """" & sEXEPath & """ " & sParamsXML

        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters file being used is located at: " & sParamsXML)
        ' Shell with Wait set to True blocks ArcMap until the interpolator exits, and it waits
        ' with no time limit. In that case Shell returns zero, not a process ID, so nothing here
        ' shows whether the interpolation worked. Callers find out by checking for the expected
        ' .flt output afterwards.
        ' The command line goes to the system as it is: its paths take the platform's separator.
        nResp = Shell(sParamStr.Replace("\", IO.Path.DirectorySeparatorChar), AppWinStyle.NormalFocus, True)
        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Interpolation completed...")
        Return True
ErrorHandler:
        Return False

    End Function

    'Now to populate the list of completed profiles, use frmProfileSelect.
    Private Sub m_pFrmProfileSelect_SelectedProfiles(ByRef pDict As System.Collections.Hashtable) Handles m_pFrmProfileSelect.SelectedProfiles
        ' Stores the dictionary the dialog raised. The builders overwrite m_bDlgOK with the form's
        ' UserOK afterwards, so this flag alone does not decide whether they continue.
        m_pSelectedProfiles = pDict
        m_bDlgOK = True
    End Sub

    ''' <summary>
    ''' Checks that the RAS export XML holds at least one IceThicknessData element under a cross
    ''' section. Returns False with m_Error set when there is none; a file that fails to load also
    ''' returns False and sets m_Error to the load error.
    ''' </summary>
    Private Function IsIceDataInXML(ByVal RasXMLFile As String) As Boolean

        Try
            Dim xmlRasDoc As XmlDocument
            xmlRasDoc = New XmlDocument
            xmlRasDoc.Load(RasXMLFile)
            Dim sXPath As String
            ' An absolute XPath: only IceThicknessData elements under CrossSection, under
            ' CrossSections, directly under a root named RAS2GIS are counted, and only when these
            ' elements have no namespace.
            sXPath = "/RAS2GIS/CrossSections/CrossSection/IceThicknessData"

            Dim vListOfNodes As XmlNodeList
            vListOfNodes = xmlRasDoc.SelectNodes(sXPath)

            'If ice thickness data exists in the xml then we'll have a node list
            'greater than 0
            If vListOfNodes.Count = 0 Then
                'no ice thickness data found in the file
                m_Error = "No ice thickness data found in XML, exiting!"
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' A file that cannot be read or parsed stops the run here with the load error as the
            ' message.
            m_Error = ex.Message
            Return False
        End Try
    End Function
End Class
