' Adds an ArcMap command that builds stream power grids for flood profiles by running an external
' interpolator program and loading its output into the map. OnClick loads the configuration,
' requires a saved document and StreamPowerData in the RAS export XML, opens a timestamped log and
' the message window, then calls VelInterpol, which takes the workspace and terrain grid and hands
' off to CreateVelSurface or CreateVelSurface4Tile according to g_bIsTiled. Both paths list the
' delineated profiles and let the user pick some in frmProfileSelect, whose SelectedProfiles event
' fills m_pSelectedProfiles. They then write Floodplains.xml and a Parameters.xml for each
' profile, run the interpolator and turn its .flt output into grids or raster catalogs with a
' stretch renderer. The log stream, message form, status bar, workspace and terrain grid are
' shared fields, so the surface methods depend on OnClick and VelInterpol having set them first.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.APWR.ApFramework

''' <summary>
''' These GUIDs identify the command to COM, so changing them
''' makes ArcMap treat it as a different command.
''' </summary>
<ComClass(clsMFloodPowerInterp.ClassId, clsMFloodPowerInterp.InterfaceId, clsMFloodPowerInterp.EventsId), ProgId("TelnoVik.clsMFloodPowerInterp")> _
Public NotInheritable Class clsMFloodPowerInterp
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM interop calls this when the assembly is registered for COM. It puts the class into the
    ''' ArcMap commands category so the command can be found there. ComVisible(False) keeps the
    ''' helper itself out of the COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Counterpart of RegisterFunction, run on COM unregistration, so no category entry remains for
    ''' a class that is no longer registered.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces in the format string become literal braces, so a GUID g gives the key
    ''' HKEY_CLASSES_ROOT\CLSID\{g}. MxCommands.Register then files that class under the ArcMap
    ''' commands component category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Builds exactly the same key text as registration, so the entry removed is the one that was
    ''' added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These three constants feed the ComClass attribute on the class. ClassId becomes the class
    ''' GUID, so it is also the value that registerType.GUID supplies to the registry key built
    ''' above.
    ''' </summary>
    Public Const ClassId As String = "9be3f0d9-6810-4525-8b9d-f5343b99637d"
    Public Const InterfaceId As String = "28d96665-996e-4fe4-afa0-939533d92609"
    Public Const EventsId As String = "193caae3-94dc-4a3e-b0bd-77e3d53ce348"

    ''' <summary>
    ''' Host application. OnCreate sets it, and OnClick sets it again from m_application. Every
    ''' later step reaches the document, the focus map and the status bar through it.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Declared WithEvents so that m_pFrmProfileSelect_SelectedProfiles receives the user's choice.
    ''' A new dialog is created on each click, and OnClick's Finally disposes it.
    ''' </summary>
    Private WithEvents m_pFrmProfileSelect As frmProfileSelect
    ''' <summary>
    ''' Set only by the SelectedProfiles event handler, which stores the dictionary the dialog
    ''' passes. Both surface methods enumerate its Values as profile IDs and read nothing from its
    ''' keys.
    ''' </summary>
    Private m_pSelectedProfiles As Hashtable
    ''' <summary>
    ''' The event handler sets this to True, but each surface method overwrites it with the dialog's
    ''' UserOK after ShowDialog returns, so UserOK is the value that decides whether the run
    ''' continues.
    ''' </summary>
    Private m_bDlgOK As Boolean
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Field names in the ProfileDefinition table. Description supplies the layer alias. Profile
    ''' supplies the ID from which names such as b&lt;profile&gt;, p&lt;profile&gt; and
    ''' power&lt;profile&gt; are built.
    ''' </summary>
    Const ccAliasField As String = "Description"
    Const ccProfile As String = "Profile"
    ''' <summary>
    ''' m_pGDBWS and m_pWS hold the same geodatabase through two interfaces and are set in
    ''' VelInterpol. When m_pGDBWS is Nothing, WriteXML and the parameter writers find the workspace
    ''' from a feature class instead and store it back here. OnClick's Finally clears m_pGDBWS, so
    ''' each click resolves it again.
    ''' </summary>
    Dim m_pGDBWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
    Dim m_pWS As ESRI.ArcGIS.Geodatabase.IWorkspace
    Const m_sTitle As String = "Stream Power Mapping"
    ''' <summary>
    ''' Set in VelInterpol from MiscUtil.GetTerrainGrid. The non-tiled WriteParametersXML takes the
    ''' lower-left corner from its extent and the row and column counts from its default raster.
    ''' </summary>
    Dim m_pTerrainGrid As ESRI.ArcGIS.Geodatabase.IGeoDataset
    Dim pSbar As ESRI.ArcGIS.esriSystem.IStatusBar
    ''' <summary>
    ''' Holds the text "Stress". It is used as a message box title in the field checks and as the
    ''' last argument of AddRasterCatalog and of one ApplyStretchRenderer2VelRasterCatalog call.
    ''' </summary>
    Const ccVelocity As String = "Stress"
    ''' <summary>
    ''' Set by OnClick right after the log is created. VelInterpol and the tiled catalog step check
    ''' it before writing their start, end and catalog messages.
    ''' </summary>
    Dim bLogFileExists As Boolean
    Dim m_pTable As ESRI.ArcGIS.Geodatabase.ITable
    ''' <summary>
    ''' Log writer opened in OnClick and closed in its Finally. Each MiscUtil.WriteLine call here
    ''' passes it together with frmMsg's grid, so one message goes to both.
    ''' </summary>
    Dim TStream As StreamWriter
    Dim fSys As FileInfo
    ''' <summary>
    ''' Shared configuration. Its g_ members hold the output folder, geodatabase name, RAS export
    ''' path, tiled flag, cell size, profile table and tile feature class that every step reads, and
    ''' some steps set them.
    ''' </summary>
    Dim GeoRasNetConfig As GeoRasNetConfig
    Dim m_pUtils As ESRI.APWR.ApFramework.ApUtilsGen
    ''' <summary>
    ''' Holds "power". It is the prefix of the interpolator output files, such as
    ''' power&lt;profile&gt;.flt, and the GridAbr value written into Parameters.xml. The surface
    ''' methods look for files with this prefix, so both uses must agree.
    ''' </summary>
    Const ccPower As String = "power"
    Const sGRIDPREFIX As String = "GRD"
    Const INFINITE As Long = -1
    ''' <summary>
    ''' Set only in OnCreate. OnClick copies it to m_pApp and ends quietly when it is Nothing.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    ''' <summary>
    ''' Both flags are copied from the dialog's check boxes. m_bAddLayers decides whether outputs
    ''' are added to the map and given symbology. m_bDrawLayers sets the visibility of the added
    ''' layers.
    ''' </summary>
    Private m_bDrawLayers As Boolean
    Private m_bAddLayers As Boolean
    ''' <summary>
    ''' Failure text set by IsStressDataInXML, by the empty-selection checks and by InterpolateData.
    ''' OnClick shows it in place of its generic failure message when it is not empty.
    ''' </summary>
    Private m_Error As String
    ''' <summary>
    ''' Message window. Every MiscUtil.WriteLine call here dereferences its GxDEMsgsDGV grid, so
    ''' OnClick creates it before VelInterpol writes anything.
    ''' </summary>
    Dim frmMsg As frmMessageBox

#Region "Windows API Routines"
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
#End Region

    ''' <summary>
    ''' Sets category, caption, message, tooltip and name from m_sTitle. Loads the button image from
    ''' an embedded resource named after the class, clsMFloodPowerInterp.bmp. If that fails, the
    ''' error goes to trace output and the command is still created, just without an image.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = "GeoRasNet"
        m_caption = m_sTitle
        m_message = m_sTitle
        m_toolTip = m_sTitle
        m_name = m_sTitle
        Try
            Dim bitmapResourceName As String
            ' Bitmap(Type, String) looks the resource up in the type's assembly, scoped by the
            ' type's namespace, so the .bmp must be embedded under that name.
            bitmapResourceName = Me.GetType().Name & ".bmp"
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    ''' <summary>
    ''' hook is the host application. The command is enabled only when the host is ArcMap
    ''' (IMxApplication). A null hook leaves both the application field and m_enabled as they were.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            m_pApp = m_application
            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one complete mapping session. Any GoTo TerminateResources or Exit Sub inside the Try
    ''' still passes through Finally, so the flag reset, log close and dialog disposal always
    ''' happen. The result message appears only when the user confirmed the profile dialog.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' Held True only for the length of this run. Finally sets it back to False on every
            ' exit path.
            GeoRasNetConfig.g_velIceProfiles = True
            m_pApp = m_application
            If m_pApp Is Nothing Then
                GoTo TerminateResources
            End If
            m_pMxDoc = m_pApp.Document
            m_pMap = m_pMxDoc.FocusMap
            ' Loads TelnoVik.xml. The later g_bXmlLoaded check repeats the load only when this
            ' call did not mark the XML as loaded.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            m_pUtils = New ESRI.APWR.ApFramework.ApUtilsGen()
            ' IsDocumentSaved receives the prompt text and the tooltip as title. A False result
            ' ends the run before any output file is written.
            Dim bIsSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", Me.m_toolTip)
            If bIsSaved = False Then
                GoTo TerminateResources
            End If
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            End If
            ' An empty analysis name means setup has not been done. Exit Sub skips the log and the
            ' dialog, and Finally still resets the flag.
            If Len(GeoRasNetConfig.g_sAnalysisName) = 0 Then
                MsgBox("Please setup analysis for post-processing first!", vbOKOnly, "RAS Postprocessing")
                Exit Sub
            End If
            ' Checks the RAS export for StreamPowerData before anything is written. On failure
            ' m_Error already holds the reason shown here.
            If Not IsStressDataInXML(GeoRasNetConfig.g_sRASOFileFullName) Then
                MsgBox(m_Error, vbOKOnly, "TelnoVik")
                GoTo TerminateResources
            End If

            m_pFrmProfileSelect = New frmProfileSelect
            m_pFrmProfileSelect.MyApp = m_pApp
            m_pFrmProfileSelect.FormCaption = "Stream Power Interpolation"
            ' Reads the help topic from the StressInterpolation function parameter in the
            ' configuration, passing the default function description resource string. An empty
            ' result falls back to the command caption.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "StressInterpolation", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApDefaultConfigFunctionDescription))
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            m_pFrmProfileSelect.FormHelpFilename = GeoRasNetConfig.g_sHelpFileName
            m_pFrmProfileSelect.FormHelpTopic = m_sHelpTopic
            '8. Open Log file
            Dim sFileName As String
            ' The log name comes from the current time as text in the current culture. Slashes and
            ' colons are replaced because Windows file names cannot contain them, so a time such
            ' as 10:05:07 becomes 10-05-07. The file becomes "Stress <time>.log" in the output
            ' folder.
            sFileName = Now()
            sFileName = Replace(sFileName, "/", "-")
            sFileName = Replace(sFileName, ":", "-")

            sFileName = "Stress " & sFileName & ".log"
            sFileName = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sFileName)
            TStream = MiscUtil.CreateLogFile(sFileName)
            ' Testing existence after creation lets later code know whether a log file was really
            ' produced.
            If System.IO.File.Exists(sFileName) Then
                bLogFileExists = True
            Else
                bLogFileExists = False
            End If
            ' Created before VelInterpol because every log write fills its grid. It is shown only
            ' after the user confirms the profile dialog.
            frmMsg = New frmMessageBox
            frmMsg.Text = m_sTitle
            Dim bretVal As Boolean
            bretVal = VelInterpol()
            ' A cancelled dialog leaves UserOK False, so a cancel produces no message at all. A
            ' failure shows m_Error when it is set, and otherwise shows the generic text.
            If m_pFrmProfileSelect.UserOK Then
                If bretVal = True Then
                    MsgBox("Stream Power mapping completed successfully!", vbOKOnly, "TelnoVik")
                Else
                    If Len(m_Error) > 0 Then
                        MsgBox(m_Error, vbOKOnly, "TelnoVik")
                    Else
                        MsgBox("Failed to complete Stream Power mapping successfully!", vbOKOnly, "TelnoVik")
                    End If
                End If
            End If

            fSys = Nothing
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, m_sTitle)
        Finally
            GeoRasNetConfig.g_velIceProfiles = False
            If Not TStream Is Nothing Then
                TStream.Close()
                TStream = Nothing
            End If
            m_pGDBWS = Nothing
            If Not m_pFrmProfileSelect Is Nothing Then
                m_pFrmProfileSelect.Dispose()
                m_pFrmProfileSelect = Nothing
            End If
        End Try
TerminateResources:
    End Sub

    ''' <summary>
    ''' Prepares shared state for the surface builders and times the run. It sets the wait cursor,
    ''' checks the geodatabase name, loads the terrain grid, the status bar and the workspace, and
    ''' delegates by g_bIsTiled. On success it refreshes the table of contents, then logs the
    ''' elapsed time. Any runtime error jumps to Errhand and returns False.
    ''' </summary>
    Public Function VelInterpol() As Boolean
        On Error GoTo Errhand
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        ' The cursor is changed only when debugging is off, and it is restored later under the
        ' same test.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursorClass
            pMouseCursor.SetCursor(2)
        End If
        Dim st0 As Date
        Dim st1 As Date
        Dim iHr As Integer
        Dim iMin As Integer
        Dim iSec As Integer
        st0 = Now
        If bLogFileExists Then
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Stream Power Interpolation started...")
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Reference to ArcMap document and focus map obtained.")
        End If
        GeoRasNetConfig.g_bProfileProcessed = True
        ' With no geodatabase name, Exit Function returns the default False, and OnClick shows its
        ' generic failure text.
        If Len(GeoRasNetConfig.g_sGDBShortName) = 0 Then
            MsgBox("Please run RAS post setup first!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            Exit Function
        End If
        ' The non-tiled parameter writer reads extent and size from this grid. The tiled writer
        ' opens each tile's raster instead.
        m_pTerrainGrid = MiscUtil.GetTerrainGrid(m_pApp)
        If bLogFileExists Then
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Terrain grid obtained")
        End If
        pSbar = m_pApp.StatusBar
        pSbar.Visible = True
        ' Opens the geodatabase named g_sGDBShortName in the output folder. Failure is logged with
        ' the folder and the name, and the function returns False.
        m_pWS = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, True, GeoRasNetConfig.g_sOutDirFullName)
        If m_pWS Is Nothing Then
            MsgBox("Failed to get workspace at location of floodplain layers")
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to obtain valid workspace at: " & GeoRasNetConfig.g_sOutDirFullName & " with GDB name: " & GeoRasNetConfig.g_sGDBShortName)
            Exit Function
        Else
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Workspace obtained at: " & m_pWS.PathName)
        End If
        ' The same object is stored as a feature workspace. The surface methods read the profile
        ' table and the b<profile> floodplain classes from it.
        m_pGDBWS = m_pWS
        Dim bRetVal As Boolean
        If Not GeoRasNetConfig.g_bIsTiled Then
            bRetVal = CreateVelSurface()
        Else
            bRetVal = CreateVelSurface4Tile()
        End If
        If bRetVal Then
            Dim pcontentsview As ESRI.ArcGIS.ArcMapUI.IContentsView
            ' The contents view is refreshed only on success, so the table of contents shows the
            ' layers the run added or removed.
            pcontentsview = m_pMxDoc.CurrentContentsView
            pcontentsview.Refresh(m_pMap)
        End If
        VelInterpol = bRetVal
        st1 = Now

        ' The hours, minutes and seconds returned for the span from st0 to st1 are joined into log
        ' text such as "Execution time: 1 hr 2 min 5 s".
        MiscUtil.GetHrMinSec(st0, st1, iHr, iMin, iSec)

        If bLogFileExists Then
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Stream Power interpolation completed for all profiles")
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Execution time: " & iHr & " hr " & iMin & " min " & iSec & " s")
        End If
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(0)
            pMouseCursor = Nothing
        End If
        Return bRetVal
Errhand:
        Return False
    End Function

    ''' <summary>
    ''' Non-tiled builder. It lists profiles, shows the selection dialog, writes Floodplains.xml and
    ''' copies the RAS export to the output folder. For each selected profile it writes
    ''' Parameters.xml, runs the interpolator, converts power&lt;profile&gt;.flt to a grid and
    ''' replaces the map layer "p &lt;alias&gt;". It then applies one stretch renderer to all output
    ''' layers. The first failing step returns False and leaves outputs of earlier profiles in
    ''' place.
    ''' </summary>
    Private Function CreateVelSurface() As Boolean
        On Error GoTo Errhand
        Dim pWSpace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pGDBWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        pWSpace = m_pGDBWS
        pGDBWS = m_pGDBWS
        ' Only ProfileDefinition rows whose Processed field equals 2 take part. WriteXML uses the
        ' same filter, so the choice list and Floodplains.xml cover the same rows.
        Dim whereClause As String = "Processed = 2"
        Dim colProfiles As Collection = GetProfileCollection(pGDBWS, whereClause)
        ' Nothing means the table or one of its fields is missing, and GetProfileCollection has
        ' already shown a message.
        If colProfiles Is Nothing Then Return False
        If colProfiles.Count = 0 Then
            MsgBox("No flow profile found with floodplain delineated", vbOKOnly, m_sTitle)
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "No flow profile found with floodplain delineated")
            Return False
        Else
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Flow profiles obtained with floodplains delineated")
        End If
        Dim pLayers As Microsoft.VisualBasic.Collection
        pLayers = New Collection
        Dim k As Integer
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        ' A floodplain class is named "b" plus the profile ID, so profile "3" gives "b3". Profiles
        ' without such a class are skipped. This first list is used only for the logged count and
        ' is rebuilt below from the user's selection.
        For k = 1 To colProfiles.Count
            Dim sProfile As String = colProfiles(k)
            sProfile = "b" & sProfile
            pFeatureClass = m_pUtils.GetpFeatureClassInWorkspace(pGDBWS, sProfile)
            If Not pFeatureClass Is Nothing Then
                pLayers.Add(pFeatureClass)
            End If
        Next
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of floodplain layers obtained. Total layers: " & pLayers.Count)

        ' Reset before the dialog opens, so only this dialog's answer counts.
        m_bDlgOK = False
        GeoRasNetConfig.g_bProfileProcessed = True

        'change visible status of form to create selection list
        m_pFrmProfileSelect.Height = 277
        ' Modal dialog. While it is open, the form raises SelectedProfiles, handled at the end of
        ' this class, to hand back its dictionary. UserOK False means the user cancelled, and the
        ' method returns False without a message.
        m_pFrmProfileSelect.ShowDialog()
        m_bDlgOK = m_pFrmProfileSelect.UserOK
        If Not m_bDlgOK Then
            Return False
        End If
        frmMsg.Show()
        m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked
        m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked
        If m_bDlgOK = False Then Exit Function
        pLayers = Nothing
        pLayers = New Collection
        Dim selProf As IDictionaryEnumerator
        ' Enumerates the chosen profile IDs in Hashtable order, which need not match the order of
        ' rows in the table.
        selProf = m_pSelectedProfiles.GetEnumerator
        If m_bDlgOK Then
            While selProf.MoveNext()
                Dim sProfile As String = selProf.Value
                sProfile = "b" & sProfile
                pFeatureClass = m_pUtils.GetpFeatureClassInWorkspace(pGDBWS, sProfile)
                If Not pFeatureClass Is Nothing Then
                    pLayers.Add(pFeatureClass)
                End If
            End While
        End If
        ' When no selected profile has a b-class, m_Error carries the reason back to OnClick.
        If pLayers.Count = 0 Then
            m_Error = "No floodplain layer found for selected profile, exiting!"
            Return False
        Else
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of selected profiles obtained. Number of profiles: " & pLayers.Count)
            pSbar.Message(0) = "Collection of selected profiles obtained. Number of profiles: " & pLayers.Count
        End If
        Dim sTransitionsXML As String
        Dim sFloodXML As String
        Dim sParmsXML As String
        ' Fixed file names in the output folder, overwritten on each run. Parameters.xml is
        ' rewritten for each profile and copied to Parameters_<profile>.xml.
        sFloodXML = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Floodplains.xml"

        sTransitionsXML = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Transitions.xml"

        sParmsXML = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Parameters.xml"

        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to write floodplain XML at: " & sFloodXML)
        pSbar.Message(0) = "Starting to write floodplain XML"
        ' WriteXML copies the export first, so the file exists as soon as that copy succeeds.
        WriteXML(GeoRasNetConfig.g_sRASOFileFullName, sFloodXML)
        If System.IO.File.Exists(sFloodXML) = False Then
            MsgBox("Error! Floodplain XML not created at following location: " + vbLf + sFloodXML, MsgBoxStyle.OkOnly, m_sTitle)
            Return False
        Else
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Completed writing floodplain XML at: " & sFloodXML)
            pSbar.Message(0) = "Completed writing floodplain XML"
        End If
        Dim pWSF As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Dim pRWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
        pRWSF = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
        pWSF = pRWSF.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)

        'ADD Scalar LAYERS
        Dim pLayerColl As Collection = New Collection
        ' Parameters.xml refers to the RAS export by file name only. Copying it, with overwrite,
        ' into the output folder puts a file of that name beside Parameters.xml and
        ' Floodplains.xml.
        Dim sExport As String
        sExport = System.IO.Path.GetFileName(GeoRasNetConfig.g_sRASOFileFullName)
        sExport = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sExport
        System.IO.File.Copy(GeoRasNetConfig.g_sRASOFileFullName, sExport, True)
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "RAS Export file copied at: " & sExport)
        pSbar.Message(0) = "RAS Export file copied at output location"
        Dim sWaterGrid As String
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim sFileName As String
        Dim bRes As Boolean
        Dim velProf As IDictionaryEnumerator
        velProf = m_pSelectedProfiles.GetEnumerator
        ' One pass per selected profile: parameters, interpolation, output check, grid conversion,
        ' then the map layer.
        While velProf.MoveNext
            Dim sProfile As String = velProf.Value
            If Not GeoRasNetConfig.g_bIsTiled Then
                bRes = WriteParametersXML(False, GeoRasNetConfig.g_sRASOFileFullName, sFloodXML, sTransitionsXML, sParmsXML, sProfile)
            Else
                bRes = WriteParametersXML4Tile(False, GeoRasNetConfig.g_sRASOFileFullName, sFloodXML, sTransitionsXML, sParmsXML, sProfile)
            End If
            If bRes = False Then Return False

            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters XML created for profile " & sProfile)
            pSbar.Message(0) = "Parameters XML created for profile " & sProfile
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Calling Stream Power interpolator for profile " & sProfile)
            pSbar.Message(0) = "Calling Stream Power interpolator for profile " & sProfile
            Dim retVal As Boolean
            ' The path is wrapped in quotes so a folder with spaces stays one command-line
            ' argument. Each profile reuses the Parameters.xml file that was just rewritten for
            ' it.
            retVal = InterpolateData("""" + sParmsXML + """")
            If retVal = False Then Return False
            pSbar.Message(0) = "Stream Power interpolation for profile " & sProfile & " completed..."
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Stream Power interpolation for profile " & sProfile & " completed...")
            ' Expected interpolator output, for example profile "3" gives power3.flt in the output
            ' folder. If the file is missing, the method returns False.
            sWaterGrid = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & ccPower & sProfile & ".flt"
            If System.IO.File.Exists(sWaterGrid) Then
                pSbar.Message(0) = "Stream Power grid in float point format obtained from " & sWaterGrid
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Stream Power grid in float point format obtained from " & sWaterGrid)
            Else
                pSbar.Message(0) = "Float point Stream Power raster found for profile " & sProfile & "..."
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find Stream Power grid in float point format for profile " & sProfile & "...")
                Return False
            End If

            ' Esri grids are stored as folders, so an existing p<profile> folder means an earlier
            ' grid. A unique name based on p<profile> is used in that case instead of overwriting
            ' it.
            sFileName = "p" & sProfile
            Dim sFullRasterName As String = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sFileName
            If System.IO.Directory.Exists(sFullRasterName) Then
                sFileName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "p" & sProfile)
                sFullRasterName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sFileName
            End If
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to convert float point data to ESRI grid for profile " & sProfile & "...")
            ' Converts the .flt file into a grid named sFileName in the output folder. Nothing
            ' ends the run with False.
            pRaster = MiscUtil.Float2GridGP(m_pApp, sWaterGrid, sFileName, GeoRasNetConfig.g_sOutDirFullName)
            If Not pRaster Is Nothing Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully converted float point data to ESRI grid for profile " & sProfile & "...")
                pSbar.Message(0) = "Successfully converted float point data to ESRI grid for profile " & sProfile
            Else
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to convert float point data to ESRI grid for profile " & sProfile & "...")
                pSbar.Message(0) = "Failed to convert float point data to ESRI grid for profile " & sProfile
                Return False
            End If
            ' The alias is the profile row's Description, so the layer is named "p <alias>", for
            ' example "p 100yr". An alias that is not found gives "p ". pLayerColl gathers these
            ' names for the renderer.
            Dim sAlias As String = GetWaterGRIDAlias(sProfile)
            pLayerColl.Add("p " & sAlias)
            Dim pLayer As ESRI.ArcGIS.Carto.ILayer
            ' An existing layer with the target name is removed, even when adding is off, so a
            ' later add replaces it instead of duplicating it.
            pLayer = m_pUtils.GetpLayerByName(m_pMap, "p " & sAlias, False)
            If pLayer IsNot Nothing Then
                pSbar.Message(0) = "Removing Stream Power layer from map..."
                m_pMap.DeleteLayer(pLayer)
                pLayer = Nothing
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed Stream Power grid layer for profile " & sProfile & "to replace it with new layer")
            End If
            If m_bAddLayers Then
                ' Reopens the new grid by name and adds its default raster under the file name.
                ' The layer is then found by that name and renamed to "p <alias>" so it matches
                ' the name the renderer looks for.
                pRaster = m_pUtils.OpenRasterDataset(sFileName, GeoRasNetConfig.g_sOutDirFullName)
                If pRaster IsNot Nothing Then
                    Dim pGrid As ESRI.ArcGIS.Geodatabase.IRaster
                    pGrid = pRaster.CreateDefaultRaster
                    m_pUtils.AddRasterLayer(m_pApp, pGrid, sFileName, m_bDrawLayers, True)
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Stream Power GRID named " & sFileName & " added to map for profile " & sProfile)
                    pSbar.Message(0) = "Stream Power GRID added to map for profile " & sProfile
                    Dim pRLayer As ESRI.ArcGIS.Carto.IRasterLayer
                    pRLayer = MiscUtil.GetRasterLayer(m_pMap, sFileName)
                    If Not pRLayer Is Nothing Then
                        pRLayer.Name = "p " & sAlias
                    Else
                        ' If the added layer cannot be found by file name, a message is shown and
                        ' the method returns False.
                        MsgBox("Failed to open raster at " & sFullRasterName)
                        Return False
                    End If
                    If Not pRLayer Is Nothing Then
                        tinUtil.ExpandLayer(pRLayer, False)
                        pRLayer.Visible = m_bDrawLayers
                    End If
                End If
            End If
        End While
        'BEGIN MODIFICATION 10/13/16 - CHANGE COLOR SCHEME
        'Apply Stretch symbology
        Dim lightColor As ESRI.ArcGIS.Display.IColor
        ' Colour ramp from LightYellow to Khaki. ColorTranslator.ToWin32 gives the Win32 colour
        ' integer that the RGB property takes.
        lightColor = New ESRI.ArcGIS.Display.RgbColor
        lightColor.RGB = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.LightYellow)
        Dim darkColor As ESRI.ArcGIS.Display.IColor
        darkColor = New ESRI.ArcGIS.Display.RgbColor
        darkColor.RGB = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.Khaki)
        ' Symbology is applied only to layers that were added. The renderer finds them through the
        ' names in pLayerColl.
        If m_bAddLayers Then
            If Not GeoRasNetConfig.g_bIsTiled Then
                MiscUtil.ApplyStretchRenderer2VelGrids(m_pMap, m_pMxDoc, pLayerColl, lightColor, darkColor)
            Else
                MiscUtil.ApplyStretchRenderer2VelRasterCatalog(m_pMap, m_pMxDoc, pLayerColl, lightColor, darkColor, ccVelocity)
            End If
        End If
        'END MODIFICATION
        pSbar.Message(0) = "Symbology applied to Stream Power GRIDs "
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Symbology applied to Stream Power GRIDs")

        '7. Complete interpolation for all profiles
        CreateVelSurface = True
        fSys = Nothing
        colProfiles = Nothing
        pLayerColl = Nothing
        pLayers = Nothing
        lightColor = Nothing
        darkColor = Nothing
        Exit Function
' Any runtime error shows Err.Description with the method name and returns False.
Errhand:
        CreateVelSurface = False
        MsgBox("CreateVelSurface " & vbLf & Err.Description)
    End Function

    ''' <summary>
    ''' Tiled builder. Its selection and XML steps match CreateVelSurface, but each profile yields
    ''' one tile file power&lt;profile&gt;_&lt;tileID&gt;.flt under &lt;outdir&gt;&lt;profile&gt;.
    ''' Each tile is converted and stored in the raster catalog p&lt;profile&gt; in the geodatabase,
    ''' and the catalog is added as layer "p &lt;alias&gt;". A GoTo TidyUpAndExit leaves with
    ''' whatever return value has been set, which is the default False where none has been set.
    ''' </summary>
    Private Function CreateVelSurface4Tile() As Boolean
        Dim pGDBWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pWSpace As ESRI.ArcGIS.Geodatabase.IWorkspace

        Try
            pGDBWS = m_pGDBWS
            pWSpace = m_pWS

            ' m_pGDBWS was set by VelInterpol. If it is Nothing, the method logs the folder and
            ' geodatabase name and returns False.
            If pGDBWS Is Nothing Then
                MsgBox("Failed to get workspace at location of floodplain layers")
                CreateVelSurface4Tile = False
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to obtain valid workspace at: " & GeoRasNetConfig.g_sOutDirFullName & " with GDB name: " & GeoRasNetConfig.g_sGDBShortName)
                Exit Function
            Else
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Workspace obtained at: " & pWSpace.PathName)
            End If

            ' The tiles come from g_pTerrainTileFC. Without it there is nothing to iterate, so the
            ' run ends.
            If GeoRasNetConfig.g_bIsTiled Then
                If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                    MsgBox("Failed to find tile polygon layer, exiting", vbOKOnly, m_sTitle)
                    GoTo TidyUpAndExit
                End If
            End If
            Dim whereClause As String = "Processed = 2"
            Dim colProfiles As Collection = GetProfileCollection(pGDBWS, whereClause)
            If colProfiles Is Nothing Then Return False
            If colProfiles.Count = 0 Then
                MsgBox("No flow profile found with floodplain delineated", vbOKOnly, m_sTitle)
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "No flow profile found with floodplain delineated")
                CreateVelSurface4Tile = False
                GoTo TidyUpAndExit
            Else
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Flow profiles obtained with floodplains delineated")
            End If
            Dim pLayers As Microsoft.VisualBasic.Collection
            pLayers = New Collection
            Dim k As Integer
            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            For k = 1 To colProfiles.Count
                Dim sProfile As String = colProfiles(k)
                sProfile = "b" & sProfile
                pFeatureClass = m_pUtils.GetpFeatureClassInWorkspace(pGDBWS, sProfile)
                If Not pFeatureClass Is Nothing Then
                    pLayers.Add(pFeatureClass)
                End If
            Next
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of floodplain layers obtained. Total layers: " & pLayers.Count)

            m_bDlgOK = False
            GeoRasNetConfig.g_bProfileProcessed = True

            'change visible status of form to create selection list
            m_pFrmProfileSelect.Height = 277
            m_pFrmProfileSelect.ShowDialog()
            m_bDlgOK = m_pFrmProfileSelect.UserOK
            If Not m_bDlgOK Then
                CreateVelSurface4Tile = False
                GoTo TidyUpAndExit
            End If
            frmMsg.Show()
            m_bDrawLayers = m_pFrmProfileSelect.chkDrawLayers.Checked
            m_bAddLayers = m_pFrmProfileSelect.chkAddOutLayers.Checked
            If Not m_bDlgOK Then GoTo TidyUpAndExit
            pLayers = Nothing
            pLayers = New Collection
            Dim selProf As IDictionaryEnumerator
            Dim sProfFlt As String
            ' sProfFlt keeps the last enumerated profile ID without the "b" prefix. It is used
            ' below to open the TIN "t<profile>".
            selProf = m_pSelectedProfiles.GetEnumerator
            If m_bDlgOK Then
                While selProf.MoveNext()
                    Dim sProfile As String = selProf.Value
                    sProfFlt = sProfile
                    sProfile = "b" & sProfile
                    pFeatureClass = m_pUtils.GetpFeatureClassInWorkspace(pGDBWS, sProfile)
                    If Not pFeatureClass Is Nothing Then
                        pLayers.Add(pFeatureClass)
                    End If
                End While
            End If
            If pLayers.Count = 0 Then
                m_Error = "No floodplain layer found for selected profile, exiting!"
                CreateVelSurface4Tile = False
                GoTo TidyUpAndExit
            Else
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Collection of selected profiles obtained. Number of profiles: " & pLayers.Count)
                pSbar.Message(0) = "Collection of selected profiles obtained. Number of profiles: " & pLayers.Count
            End If
            Dim sTransitionsXML As String
            Dim sFloodXML As String
            Dim sParmsXML As String
            sFloodXML = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Floodplains.xml"
            sTransitionsXML = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Transitions.xml"
            sParmsXML = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Parameters.xml"
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to write floodplain XML at: " & sFloodXML)
            pSbar.Message(0) = "Starting to write floodplain XML"
            WriteXML(GeoRasNetConfig.g_sRASOFileFullName, sFloodXML)
            If System.IO.File.Exists(sFloodXML) = False Then
                MsgBox("Error! Floodplain XML not created at following location: " + vbLf + sFloodXML, MsgBoxStyle.OkOnly, m_sTitle)
                GoTo TidyUpAndExit
            Else
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Completed writing floodplain XML at: " & sFloodXML)
                pSbar.Message(0) = "Completed writing floodplain XML"
            End If
            Dim pWSF As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
            Dim pRWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            pRWSF = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
            pWSF = pRWSF.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)
            Dim pLayerColl As Collection = New Collection

            Dim sExport As String
            sExport = System.IO.Path.GetFileName(GeoRasNetConfig.g_sRASOFileFullName)
            sExport = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sExport
            System.IO.File.Copy(GeoRasNetConfig.g_sRASOFileFullName, sExport, True)
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "RAS Export file copied at: " & sExport)
            pSbar.Message(0) = "RAS Export file copied at output location"
            Dim sWaterGrid As String
            Dim pRaster As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim sLocation As String
            Dim sFileName As String
            Dim bRes As Boolean
            Dim fidxTile As Integer
            Dim iTileNameIndex As Integer
            Dim iTileLocationIndex As Integer
            Dim iFlagIndex As Integer
            Dim pTin As ESRI.ArcGIS.Geodatabase.ITin
            ' Returns, through its ByRef arguments, the field indexes of the tile layer. fidxTile
            ' is the tile ID that names each tile's files.
            MiscUtil.GetFieldIndexes4TileLayer(GeoRasNetConfig.g_pTerrainTileFC, fidxTile, iTileNameIndex, iTileLocationIndex, iFlagIndex)
            Dim sFullRasterName As String
            Dim ipGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim uExtent As ESRI.ArcGIS.Geometry.IEnvelope
            Dim SpaRef As ESRI.ArcGIS.Geometry.ISpatialReference
            ' Any failure while opening the TIN or reading its spatial reference is caught and
            ' ignored, so the run continues.
            Try
                sFullRasterName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "t" & sProfFlt
                pTin = dbUtil.OpenTin(GeoRasNetConfig.g_sOutDirFullName, "t" & sProfFlt)
                ipGeoDS = pTin
                SpaRef = ipGeoDS.SpatialReference
            Catch ex As Exception

            End Try

            Dim rasterCatalog As ESRI.ArcGIS.Geodatabase.IRasterCatalog
            Dim pFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pTableRC As ESRI.ArcGIS.Geodatabase.ITable
            Dim sRasterCatalog As String
            Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim iTileID As Integer
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim sTileName As String
            Dim sfullTileName As String
            Dim bisNull As Boolean
            Dim velProf As IDictionaryEnumerator
            velProf = m_pSelectedProfiles.GetEnumerator
            ' One pass per selected profile: parameters, interpolation, catalog refresh, tiles,
            ' then the catalog layer.
            While velProf.MoveNext
                Dim sProfile As String = velProf.Value
                If Not GeoRasNetConfig.g_bIsTiled Then
                    bRes = WriteParametersXML(False, GeoRasNetConfig.g_sRASOFileFullName, sFloodXML, sTransitionsXML, sParmsXML, sProfile)
                Else
                    bRes = WriteParametersXML4Tile(False, GeoRasNetConfig.g_sRASOFileFullName, sFloodXML, sTransitionsXML, sParmsXML, sProfile)
                End If
                If bRes = False Then
                    CreateVelSurface4Tile = False
                    GoTo TidyUpAndExit
                End If
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters XML created for profile " & sProfile)
                pSbar.Message(0) = "Parameters XML created for profile " & sProfile
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Calling Stream Power interpolator for profile " & sProfile)
                pSbar.Message(0) = "Calling Stream Power interpolator for profile " & sProfile
                Dim retVal As Boolean
                retVal = InterpolateData("""" + sParmsXML + """")
                If retVal = False Then
                    CreateVelSurface4Tile = False
                    GoTo TidyUpAndExit
                End If
                pSbar.Message(0) = "Stream Power interpolation for profile " & sProfile & " completed..."
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Stream Power interpolation for profile " & sProfile & " completed...")

                Dim sExportCatalog As String
                sExportCatalog = "d" & sProfile
                rasterCatalog = MiscUtil.OpenRasterCatalog(MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, sExportCatalog)
                ' The catalog p<profile> lives in the output geodatabase. If missing, it is
                ' created with the spatial reference of the tile feature dataset. If present,
                ' DeleteSearchedRows with no filter removes all its rows, so it holds only this
                ' run's tiles.
                Dim sCatalog As String = "p" & sProfile
                rasterCatalog = MiscUtil.OpenRasterCatalog(MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, sCatalog)
                If rasterCatalog Is Nothing Then
                    Dim pFD As ESRI.ArcGIS.Geodatabase.IFeatureDataset
                    pFD = GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset
                    Dim pgds As ESRI.ArcGIS.Geodatabase.IGeoDataset
                    pgds = pFD
                    rasterCatalog = MiscUtil.CreateRasterCatalog(sCatalog, MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, pgds.SpatialReference)
                Else
                    pFeatCls = rasterCatalog
                    pTableRC = pFeatCls
                    pTableRC.DeleteSearchedRows(Nothing)
                    pTableRC.DeleteSearchedRows(Nothing)
                End If
                ' If the catalog still cannot be obtained, a message is shown and the method exits
                ' with False.
                If rasterCatalog Is Nothing Then
                    MsgBox("Failed to create raster catalog for Stream Power profile " & sProfile, vbOKOnly, m_sTitle)
                    GoTo TidyUpAndExit
                End If

                Dim sCatalogPath As String
                Dim sCatalogRaster As String
                ' The folder where the interpolator writes this profile's tile files, for example
                ' <outdir>7 for profile "7".
                sCatalogPath = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sProfile
                ' Walks every tile feature. A non-recycling cursor returns a separate feature
                ' object each time, so pFeature stays valid while it is passed to
                ' AddRaster2RasterCatalogUpdated.
                pFCursor = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)
                Dim icount As Integer
                icount = 0
                pFeature = pFCursor.NextFeature
                While Not pFeature Is Nothing
                    ' Tiles whose ID field is null are skipped. Profile "7" with tile 4 is
                    ' expected at <outdir>7\power7_4.flt.
                    If MiscUtil.IsDataNull(pFeature, fidxTile) = False Then
                        iTileID = pFeature.Value(fidxTile)
                        sWaterGrid = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sProfile & "\" & ccPower & sProfile & "_" & iTileID & ".flt"
                        If System.IO.File.Exists(sWaterGrid) Then
                            pSbar.Message(0) = "Stream Power grid in float point format obtained from " & sWaterGrid
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Stream Power grid in float point format obtained from " & sWaterGrid)
                        Else
                            pSbar.Message(0) = "Float point Stream Power raster found for profile " & sProfile & "..."
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find Stream Power grid in float point format for profile " & sProfile & "...")
                            ' The cursor is released before the jump, because the release after
                            ' the loop is skipped by GoTo.
                            CreateVelSurface4Tile = False
                            MiscUtil.ReleaseComObject(pFCursor)
                            pFCursor = Nothing
                            GoTo TidyUpAndExit
                        End If
                        ' The tile grid is named p<profile>_<tileID>. If that folder already
                        ' exists, the unique name is built from p<profile> alone, without the tile
                        ' ID.
                        sFileName = "p" & sProfile & "_" & iTileID
                        sFullRasterName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sFileName
                        If System.IO.Directory.Exists(sFullRasterName) Then
                            sFileName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "p" & sProfile)
                            sFullRasterName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sFileName
                        End If
                        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to convert float point data to ESRI grid for profile " & sProfile & "...")
                        Dim sNameF As String

                        '*******************Begin testing raster catalog pyramid for tiles portion*************************
                        Dim pRD As ESRI.ArcGIS.Geodatabase.IRaster
                        Dim pRDS As ESRI.ArcGIS.Geodatabase.IRasterDataset
                        Dim ipgds As ESRI.ArcGIS.Geodatabase.IGeoDataset
                        Dim sCFile As String
                        Dim pRWs As ESRI.ArcGIS.Geodatabase.IWorkspace
                        ' The raster passed to AddRaster2RasterCatalogUpdated below is pRD. It is
                        ' the interpolator's tile grid read from <outdir>\<profile>, e.g.
                        ' power3_12.flt. If that dataset cannot be opened, CreateDefaultRaster
                        ' raises and the outer Catch ends the run.
                        pRWs = ESRI.APWR.ApFramework.ApConfigWork.apProgMgr.pUtils.OpenRasterWorkspace(GeoRasNetConfig.g_sOutDirFullName & sProfile)
                        sCFile = ccPower & sProfile & "_" & iTileID & ".flt"
                        sNameF = "d" & sProfile & "_" & iTileID
                        pRDS = ESRI.APWR.ApFramework.ApConfigWork.apProgMgr.pUtils.OpenRasterDataset(sCFile, MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sProfile)
                        ipgds = pRDS
                        pRD = pRDS.CreateDefaultRaster
                        '*******************End testing raster catalog pyramid for tiles portion*************************

                        pRaster = MiscUtil.Float2GridGP(m_pApp, sWaterGrid, sFileName, GeoRasNetConfig.g_sOutDirFullName)
                        If Not pRaster Is Nothing Then
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully converted float point data to ESRI grid for profile " & sProfile & "...")
                            pSbar.Message(0) = "Successfully converted float point data to ESRI grid for profile " & sProfile
                        Else
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to convert float point data to ESRI grid for profile " & sProfile & "...")
                            pSbar.Message(0) = "Failed to convert float point data to ESRI grid for profile " & sProfile
                        End If
                        Dim pNameC As String
                        pNameC = "p" & sProfile & "_" & iTileID
                        sRasterCatalog = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\" & sCatalog
                        sCatalogRaster = MiscUtil.FixDirectoryName(sCatalogPath) & "p" & sProfile & "_" & iTileID
                        pSbar.Message(0) = "Adding raster dataset to raster catalog: " & "p" & sProfile & "_" & iTileID & " -> " & sCatalog
                        ' Adds the tile raster to the catalog under the name p<profile>_<tileID>,
                        ' together with its tile feature.
                        MiscUtil.AddRaster2RasterCatalogUpdated(pNameC, pRD, pFeature, rasterCatalog)
                        pFeatCls = rasterCatalog
                        pTableRC = pFeatCls
                    End If
                    pFeature = pFCursor.NextFeature
                End While

                ' Releases the tile cursor after a full pass.
                If Not pFCursor Is Nothing Then
                    MiscUtil.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If

                'add to map
                Dim sLayerName As String
                ' Removes both "p <alias>" and "p<profile>" from the map, so neither an older
                ' renamed layer nor one left under the catalog's own name stays beside the new
                ' one.
                Dim sAlias As String = GetWaterGRIDAlias(sProfile)
                sLayerName = "p " & sAlias
                pLayerColl.Add(sLayerName)
                Dim pLayer As ESRI.ArcGIS.Carto.ILayer
                pLayer = m_pUtils.GetpLayerByName(m_pMap, sLayerName, False)
                If pLayer IsNot Nothing Then
                    pSbar.Message(0) = "Removing Stream Power layer from map..."
                    m_pMap.DeleteLayer(pLayer)
                    pLayer = Nothing
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed Stream Power grid layer for profile " & sProfile & " to replace it with new layer")
                End If
                pLayer = m_pUtils.GetpLayerByName(m_pMap, "p" & sProfile, False)
                If pLayer IsNot Nothing Then
                    pSbar.Message(0) = "Removing Stream Power layer from map..."
                    m_pMap.DeleteLayer(pLayer)
                    pLayer = Nothing
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed Stream Power grid layer for profile " & sProfile & " to replace it with new layer")
                End If
                Dim pRCatLayer As ESRI.ArcGIS.Carto.ILayer
                If m_bAddLayers Then
                    pSbar.Message(0) = "Adding Stream Power raster catalog to map for profile " & sProfile & "..."
                    ' Adds the catalog as a layer and renames it when the add succeeds. The log
                    ' lines are written only when the log file exists.
                    pRCatLayer = MiscUtil.AddRasterCatalog(m_pMxDoc, m_pMap, rasterCatalog, sLayerName, True, ccVelocity, Me.m_bDrawLayers)
                    If Not pRCatLayer Is Nothing Then pRCatLayer.Name = sLayerName
                    If bLogFileExists Then
                        If Not pRCatLayer Is Nothing Then
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Stream Power raster catalog added to map.")
                        Else
                            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to add Stream Power raster catalog to map.")
                        End If
                    End If
                End If

            End While

            'BEGIN MODIFICATION 10/13/16 - CHANGE COLOR SCHEME
            'Apply Stretch symbology
            Dim lightColor As ESRI.ArcGIS.Display.IColor
            lightColor = New ESRI.ArcGIS.Display.RgbColor
            lightColor.RGB = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.LightYellow)
            Dim darkColor As ESRI.ArcGIS.Display.IColor
            darkColor = New ESRI.ArcGIS.Display.RgbColor
            darkColor.RGB = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.Khaki)
            If m_bAddLayers Then
                ' On this path the stretch renderer receives ccPower as its last argument, and it
                ' runs only when layers were added.
                MiscUtil.ApplyStretchRenderer2VelRasterCatalog(m_pMap, m_pMxDoc, pLayerColl, lightColor, darkColor, ccPower)
                pSbar.Message(0) = "Symbology applied to Stream Power GRIDs "
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Symbology applied to Stream Power GRIDs")
            End If
            'END MODIFICATION

            '7. Complete interpolation for all profiles
            CreateVelSurface4Tile = True
            fSys = Nothing
            colProfiles = Nothing
            pLayerColl = Nothing
            pLayers = Nothing
        Catch ex As Exception
            ' Any exception shows its full text under the title CreateVelSurface and returns
            ' False.
            CreateVelSurface4Tile = False
            MsgBox("CreateVelSurface " & vbLf & ex.ToString)
        End Try
' Every GoTo exit arrives here with the return value already set, or with the default False.
TidyUpAndExit:

    End Function

    ''' <summary>
    ''' Copies the RAS export to sOutFilename, loads the copy and appends a FloodplainBoundaries
    ''' element to its root. It adds one FloodplainBoundary for each profile row with Processed = 2
    ''' that has a b&lt;profile&gt; class, then saves over the copy. Callers check that the output
    ''' file exists rather than using the returned value.
    ''' </summary>
    Private Function WriteXML(ByVal sFilename As String, ByVal sOutFilename As String) As Integer
        On Error GoTo Errhand
        Dim xmldoc As System.Xml.XmlDocument
        System.IO.File.Copy(sFilename, sOutFilename, True)

        xmldoc = New System.Xml.XmlDocument()
        xmldoc.Load(sOutFilename)

        Dim xmlelem As System.Xml.XmlElement
        xmlelem = xmldoc.DocumentElement

        Dim xmlnode As System.Xml.XmlNode
        Dim pnewChild As System.Xml.XmlNode

        Dim xmlroot As System.Xml.XmlNode

        pnewChild = xmldoc.CreateElement("FloodplainBoundaries")
        xmlroot = xmlelem.AppendChild(pnewChild)
        xmlnode = pnewChild
        Dim pWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        ' Fallback when no workspace is cached: XSCutlines under <outdir><gdb>\RasResults. It is
        ' cached in g_pXSectionFC, and its workspace is stored in m_pGDBWS for later calls.
        If m_pGDBWS Is Nothing Then
            Dim sFCName As String
            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                sFCName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\RasResults\XSCutlines"
                GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClassFromPath(sFCName)
                If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                    MsgBox("XSCutLines layer at following path not found :" & vbLf & sFCName, vbOKOnly, "RAS Postprocessing")
                    Exit Function
                End If
            End If
            Dim pFD As ESRI.ArcGIS.Geodatabase.IFeatureDataset
            pFD = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
            pWS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            m_pGDBWS = pWS
        Else
            pWS = m_pGDBWS
        End If
        ' The ProfileDefinition table is cached in the configuration and opened only when not
        ' already loaded.
        If GeoRasNetConfig.g_pProfileTable Is Nothing Then
            GeoRasNetConfig.g_pProfileTable = m_pGDBWS.OpenTable("ProfileDefinition")
        End If
        If GeoRasNetConfig.g_pProfileTable Is Nothing Then
            MsgBox("Profile Definition table not found in the geodatabase", vbOKOnly, "RAS Postprocessing")
            Exit Function
        End If
        Dim iAliasIndex As Integer
        iAliasIndex = GeoRasNetConfig.g_pProfileTable.FindField(ccAliasField)
        If iAliasIndex < 0 Then
            MsgBox("Failed to find Description field in ProfileDefinition table", vbOKOnly, ccVelocity)
            Exit Function
        End If
        Dim iPIndex As Integer
        iPIndex = GeoRasNetConfig.g_pProfileTable.FindField(ccProfile)
        If iPIndex < 0 Then
            MsgBox("Failed to find Profile field in ProfileDefinition table", vbOKOnly, ccVelocity)
            Exit Function
        End If
        Dim pProfileRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim sProfileName As String
        Dim pQF As ESRI.ArcGIS.Geodatabase.IQueryFilter
        pQF = New ESRI.ArcGIS.Geodatabase.QueryFilter
        ' Same filter as GetProfileCollection, so the XML covers the same rows as the choice list.
        pQF.WhereClause = "Processed = 2"
        pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQF, False)
        Dim sProfile As String
        Dim sFloodFCName As String
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        pProfileRow = pCursor.NextRow

        While Not pProfileRow Is Nothing
            sProfileName = pProfileRow.Value(iAliasIndex)
            sProfile = pProfileRow.Value(iPIndex)

            sFloodFCName = "b" & sProfile
            ' A profile without a b<profile> class gets no boundary element.
            pFC = m_pUtils.GetpFeatureClassInWorkspace(pWS, sFloodFCName)
            If Not pFC Is Nothing Then
                Floodplain2XML(xmldoc, xmlroot, sProfile, pFC)
            End If
            pProfileRow = pCursor.NextRow
        End While

        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        ' The save overwrites the copy. If an error occurs before this point, the output stays a
        ' plain copy of the export.
        xmldoc.Save(sOutFilename)
        Exit Function
Errhand:
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        MsgBox(Err.Description)
        Exit Function
    End Function

    ''' <summary>
    ''' Writes one FloodplainBoundary element carrying a ProfileID, with a single Polygons child. It
    ''' holds one Polygon per feature, one Part per geometry part and one Point with X and Y per
    ''' vertex. For example, a feature with one ring of five vertices gives one Polygon, one Part
    ''' and five Points.
    ''' </summary>
    Private Function Floodplain2XML(ByRef oDoc As System.Xml.XmlDocument, ByRef oRoot As System.Xml.XmlNode, ByVal sProfileID As String, ByVal pFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Boolean
        On Error GoTo Errhand
        Dim pNewElem As System.Xml.XmlElement
        Dim pnewChild As System.Xml.XmlNode

        pnewChild = oDoc.CreateElement("FloodplainBoundary")
        pNewElem = pnewChild
        pNewElem.SetAttribute("ProfileID", sProfileID)
        oRoot.AppendChild(pnewChild)

        Dim pnewPartnode As System.Xml.XmlNode
        Dim xmlnode As System.Xml.XmlNode
        pnewPartnode = pnewChild
        pnewChild = oDoc.CreateElement("Polygons")
        pnewPartnode.AppendChild(pnewChild)

        Dim pPolygonsNode As System.Xml.XmlNode
        Dim pPolygonNode As System.Xml.XmlNode
        Dim pPartNode As System.Xml.XmlNode

        pPolygonsNode = pnewChild
        Dim pCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        pCursor = pFClass.Search(Nothing, False)

        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        pFeature = pCursor.NextFeature

        Dim pGeometryColl As ESRI.ArcGIS.Geometry.IGeometryCollection
        Dim pSegColl As ESRI.ArcGIS.Geometry.ISegmentCollection
        Dim iPart As Integer
        Dim pPt As ESRI.ArcGIS.Geometry.IPoint
        Dim d1 As Double
        Dim d2 As Double
        Dim pZ As ESRI.ArcGIS.Geometry.IZAware
        Dim pPointColl4 As ESRI.ArcGIS.Geometry.IPointCollection
        While Not pFeature Is Nothing
            pnewChild = oDoc.CreateElement("Polygon")
            pPolygonsNode.AppendChild(pnewChild)
            pPolygonNode = pnewChild
            ' Each shape is read as a geometry collection, and each part is read as a point
            ' collection so its vertices can be listed in order.
            pGeometryColl = pFeature.Shape
            Dim iPoint As Integer
            For iPart = 0 To pGeometryColl.GeometryCount - 1
                pnewChild = oDoc.CreateElement("Part")
                pPolygonNode.AppendChild(pnewChild)
                pPartNode = pnewChild
                pPointColl4 = pGeometryColl.Geometry(iPart)
                For iPoint = 0 To pPointColl4.PointCount - 1
                    pPt = pPointColl4.Point(iPoint)
                    d1 = pPt.X
                    d2 = pPt.Y
                    pnewChild = oDoc.CreateElement("Point")
                    pNewElem = pnewChild
                    ' The doubles become attribute text through VB string conversion, which uses
                    ' the current culture's decimal separator.
                    pNewElem.SetAttribute("X", d1)
                    pNewElem.SetAttribute("Y", d2)
                    pPartNode.AppendChild(pnewChild)
                Next

            Next
            pFeature = pCursor.NextFeature
        End While

' Normal completion also falls through to this label. The Err.Number test tells errors apart from
' success, and the cursor release runs in both cases.
Errhand:
        If Err.Number <> 0 Then
            MsgBox("Floodplain2XML " & vbLf & Err.Description, vbOKOnly, m_sTitle)
        End If
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        pNewElem = Nothing
        pnewChild = Nothing
        xmlnode = Nothing
        pnewPartnode = Nothing
        pPolygonsNode = Nothing
        pPolygonNode = Nothing
        pPartNode = Nothing
        pCursor = Nothing
        pFeature = Nothing
        pGeometryColl = Nothing
        pSegColl = Nothing
        pPt = Nothing
        pZ = Nothing
        pPointColl4 = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Creates an element named sChildNodeName, appends it to pParentNode, and returns the appended
    ''' node. Any error returns Nothing.
    ''' </summary>
    Private Function AddChildNode(ByVal xmldoc As System.Xml.XmlDocument, ByVal sChildNodeName As String, ByVal pParentNode As System.Xml.XmlNode) As System.Xml.XmlNode
        'Returns null if fails                  
        On Error GoTo Errhand
        Dim pNewElem As System.Xml.XmlElement
        pNewElem = xmldoc.CreateElement(sChildNodeName)
        Return pParentNode.AppendChild(pNewElem)
Errhand:
        Return Nothing
    End Function

    Private Function Interpolate() As Boolean
        On Error GoTo Errhand
        Interpolate = True
        Exit Function
Errhand:
        Interpolate = False
    End Function

    ''' <summary>
    ''' Formats dValue with a left-aligned NumericFormat of width 15, rounded to iRounding decimals,
    ''' with no plus sign, separators or zero padding. For example, 3.14159 with iRounding 2 rounds
    ''' to 3.14. Any error returns an empty string.
    ''' </summary>
    Private Function FormatNumber(ByVal dValue As Double, ByVal iRounding As Integer) As String
        On Error GoTo Errhand
        Dim pNF As ESRI.ArcGIS.esriSystem.INumericFormat
        pNF = New ESRI.ArcGIS.esriSystem.NumericFormat
        Dim pNumFor As ESRI.ArcGIS.esriSystem.INumberFormat
        With pNF
            .AlignmentOption = ESRI.ArcGIS.esriSystem.esriNumericAlignmentEnum.esriAlignLeft
            .RoundingOption = ESRI.ArcGIS.esriSystem.esriRoundingOptionEnum.esriRoundNumberOfDecimals
            .AlignmentWidth = 15
            .RoundingValue = iRounding
            .ShowPlusSign = False
            .UseSeparator = False
            .ZeroPad = False
        End With 'pNF
        pNumFor = pNF
        FormatNumber = pNumFor.ValueToString(dValue)
        Exit Function

Errhand:
        FormatNumber = ""
    End Function

    ''' <summary>
    ''' Builds Parameters.xml for one profile on the non-tiled path. A single Raster element
    ''' describes the terrain grid. Files lists the RAS export and Floodplains.xml. One Transition
    ''' is chosen by bStress. The file is saved and then copied to a per-profile name. An exception
    ''' returns False, and a GoTo exit returns the default False.
    ''' </summary>
    Private Function WriteParametersXML(ByVal bStress As Boolean, ByVal RASExportXML As String, _
                        ByVal FloodXML As String, ByVal TransitionsXML As String, _
                        ByVal ParametersXML As String, ByVal sProfile As String) As Boolean
        Dim xmldoc As System.Xml.XmlDocument
        Dim pNewElem As System.Xml.XmlElement
        Dim sphNode As System.Xml.XmlNode
        Dim xmlnode As System.Xml.XmlNode
        Dim snode As System.Xml.XmlNode
        Dim pFD As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Try
            Dim sWorkDir As String
            Dim sFileDir As String
            Dim sFileName As String
            Dim iExt As Integer
            Dim sRaster As String
            sFileName = System.IO.Path.GetFileName(RASExportXML)
            Dim bcontinue As Boolean

            '1. Create the Parameters.xml file
            xmldoc = New System.Xml.XmlDocument()
            ' The document is still empty, so ChildNodes.Item(0) is Nothing, and InsertBefore with
            ' a null reference node simply appends the declaration as the first node.
            xmlnode = xmldoc.CreateProcessingInstruction("xml", "version='1.0'")
            xmlnode = xmldoc.InsertBefore(xmlnode, xmldoc.ChildNodes.Item(0))
            sphNode = xmldoc.CreateElement("Parameters")
            xmldoc.InsertAfter(sphNode, xmlnode)
            '2. Add raster info to XML file
            Dim rasterNode As System.Xml.XmlNode
            Dim dLowerLeftX As Double
            Dim dLowerLeftY As Double
            ' The lower-left corner is the terrain extent's XMin and YMin. Without a terrain grid,
            ' a message is shown and the method returns False. The Finally block still runs.
            If Not m_pTerrainGrid Is Nothing Then
                dLowerLeftX = m_pTerrainGrid.Extent.XMin
                dLowerLeftY = m_pTerrainGrid.Extent.YMin
            Else
                MsgBox("Failed to get terrain/tile layer", vbOKOnly, m_sTitle)
                GoTo TidyUpAndExit
            End If

            Dim pRD As ESRI.ArcGIS.Geodatabase.IRasterDataset
            ' The terrain geodataset must also be a raster dataset. Otherwise this cast raises and
            ' the Catch returns False.
            pRD = m_pTerrainGrid
            Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
            pRaster = pRD.CreateDefaultRaster
            Dim iNumberOfRows As Integer
            Dim iNumberOfColumns As Integer
            Dim pRProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
            pRProps = pRaster
            ' Height gives the row count and Width gives the column count of the default raster.
            iNumberOfRows = pRProps.Height
            iNumberOfColumns = pRProps.Width
            '3. Add Child nodes for raster elements
            rasterNode = xmldoc.CreateElement("Rasters")
            Dim pRasterNode As System.Xml.XmlNode
            pRasterNode = sphNode.AppendChild(rasterNode)
            rasterNode = xmldoc.CreateElement("Raster")
            pNewElem = rasterNode
            pNewElem.SetAttribute("Name", sProfile) 'Creates Stress<Profile>Grid
            pNewElem.SetAttribute("LowerLeftX", dLowerLeftX)
            pNewElem.SetAttribute("LowerLeftY", dLowerLeftY)
            pNewElem.SetAttribute("NumberRows", iNumberOfRows)
            pNewElem.SetAttribute("NumberColumns", iNumberOfColumns)
            ' The cell size comes from the configuration, not from the terrain raster itself.
            pNewElem.SetAttribute("CellSize", GeoRasNetConfig.g_cellSize)
            pNewElem.SetAttribute("NoDataValue", "-9999")

            'Adding child node for Raster
            pRasterNode.AppendChild(rasterNode)
            pRasterNode.AppendChild(rasterNode)


            rasterNode = xmldoc.CreateElement("Files")
            Dim pFilesNode As System.Xml.XmlNode
            pFilesNode = sphNode.AppendChild(rasterNode)

            rasterNode = xmldoc.CreateElement("Transitions")
            Dim pTransNode As System.Xml.XmlNode
            pTransNode = sphNode.AppendChild(rasterNode)

            rasterNode = xmldoc.CreateElement("File")
            pNewElem = rasterNode
            pNewElem.SetAttribute("Type", "RASExports")
            ' Only the file name of the RAS export is written, which is why the surface methods
            ' copy the export into the output folder.
            pNewElem.SetAttribute("Name", sFileName)
            pFilesNode.AppendChild(rasterNode)
            rasterNode = xmldoc.CreateElement("File")
            pNewElem = rasterNode
            pNewElem.SetAttribute("Type", "Floodplains")
            pNewElem.SetAttribute("Name", "Floodplains.xml")
            pFilesNode.AppendChild(rasterNode)
            '5. Add file and transition nodes
            Dim pFCName As String
            ' Same workspace fallback as WriteXML, through the XSCutlines feature class.
            If m_pGDBWS Is Nothing Then
                If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                    pFCName = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\RasResults\XSCutlines"
                    GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClassFromPath(pFCName)
                    If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                        MsgBox("XSCutLines layer at following path not found :" & vbLf & pFCName, vbOKOnly, "RAS Postprocessing")
                        GoTo TidyUpAndExit
                    End If
                End If
                pFD = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
                pWS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
                m_pGDBWS = pWS
            Else
                pWS = m_pGDBWS
            End If

            '---For each stress profile
            If bStress = True Then
                rasterNode = xmldoc.CreateElement("Transition")
                pNewElem = rasterNode
                pNewElem.SetAttribute("ProfileID", sProfile)
                pNewElem.SetAttribute("Parameter", "ShearStressData")
                pNewElem.SetAttribute("Values", "ShearStressValues")
                pNewElem.SetAttribute("Value", "ShearStress")
                pNewElem.SetAttribute("GridAbr", "shear")

                pTransNode.AppendChild(rasterNode)
            End If
            '---For each stress power profile
            If bStress = False Then
                rasterNode = xmldoc.CreateElement("Transition")
                pNewElem = rasterNode
                pNewElem.SetAttribute("ProfileID", sProfile)
                pNewElem.SetAttribute("Parameter", "StreamPowerData")
                pNewElem.SetAttribute("Values", "StreamPowerValues")
                pNewElem.SetAttribute("Value", "StreamPower")
                ' GridAbr is set to ccPower, the same prefix the surface methods use when they
                ' look for the interpolator output.
                pNewElem.SetAttribute("GridAbr", ccPower)
                pTransNode.AppendChild(rasterNode)
            End If

            xmldoc.Save(ParametersXML)
            Dim sProfileXML As String
            ' Drops the last four characters (".xml") and adds the profile, so ...\Parameters.xml
            ' with profile "3" is copied to ...\Parameters_3.xml. The copy survives when
            ' Parameters.xml is rewritten for the next profile.
            sProfileXML = ParametersXML.Substring(0, ParametersXML.Length - 4)
            sProfileXML = sProfileXML & "_" & sProfile & ".xml"
            System.IO.File.Copy(ParametersXML, sProfileXML, True)
            WriteParametersXML = True
        Catch ex As Exception
            WriteParametersXML = False
            Exit Function
        Finally
            'Release the focus on the xmldoc
            xmldoc = Nothing
            pNewElem = Nothing
            sphNode = Nothing
            xmlnode = Nothing
            snode = Nothing
            pFD = Nothing
            pQFilter = Nothing
            pCursor = Nothing
            pTable = Nothing
            pFC = Nothing
        End Try

TidyUpAndExit:

    End Function

    ''' <summary>
    ''' Tiled variant of WriteParametersXML. It writes one Raster element per tile feature, named by
    ''' tile ID, with corner and size read from that tile's own DEM raster. The Files and Transition
    ''' elements, the save and the per-profile copy match the non-tiled writer.
    ''' </summary>
    Private Function WriteParametersXML4Tile(ByVal bStress As Boolean, ByVal RASExportXML As String, _
                    ByVal FloodXML As String, ByVal TransitionsXML As String, _
                    ByVal ParametersXML As String, ByVal sProfile As String) As Boolean
        Dim xmldoc As System.Xml.XmlDocument
        Dim pNewElem As System.Xml.XmlElement
        Dim sphNode As System.Xml.XmlNode
        Dim xmlnode As System.Xml.XmlNode
        Dim snode As System.Xml.XmlNode
        Dim pFD As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Try
            Dim sWorkDir As String
            Dim sFileDir As String
            Dim sFileName As String
            Dim iExt As Integer
            Dim sRaster As String
            ' When no workspace is cached, the tile feature class is loaded from
            ' g_sTileLayerFullName and supplies the workspace. The tiled caller has already
            ' checked g_pTerrainTileFC before reaching this method.
            If m_pGDBWS Is Nothing Then
                If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                    Dim sTerrainTileFCName As String
                    sTerrainTileFCName = GeoRasNetConfig.g_sTileLayerFullName
                    GeoRasNetConfig.g_pTerrainTileFC = MiscUtil.GetFeatureClassFromPath(sTerrainTileFCName)
                    If GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
                        MsgBox("Tile layer at following path not found :" & vbLf & sTerrainTileFCName, vbOKOnly, "RAS Postprocessing")
                        GoTo TidyUpAndExit
                    End If
                End If
                pFD = GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset
                pWS = GeoRasNetConfig.g_pTerrainTileFC.FeatureDataset.Workspace
                m_pGDBWS = pWS
            Else
                pWS = m_pGDBWS
            End If

            sFileName = System.IO.Path.GetFileName(RASExportXML)
            Dim bcontinue As Boolean
            '1. Create the Parameters.xml file
            xmldoc = New System.Xml.XmlDocument()
            xmlnode = xmldoc.CreateProcessingInstruction("xml", "version='1.0'")
            xmlnode = xmldoc.InsertBefore(xmlnode, xmldoc.ChildNodes.Item(0))
            sphNode = xmldoc.CreateElement("Parameters")
            xmldoc.InsertAfter(sphNode, xmlnode)
            '2. Add raster info to XML file
            Dim rasterNode As System.Xml.XmlNode
            Dim dLowerLeftX As Double
            Dim dLowerLeftY As Double
            '3. Add Child nodes for raster elements
            rasterNode = xmldoc.CreateElement("Rasters")
            Dim pRasterNode As System.Xml.XmlNode
            pRasterNode = sphNode.AppendChild(rasterNode)
            Dim irows As Integer

            Dim fidxTile As Integer
            Dim iTileNameIndex As Integer
            Dim iTileLocationIndex As Integer
            Dim iTileFlagIndex As Integer
            Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim iTileID As Integer
            Dim sTileName As String
            Dim sLocationDir As String
            Dim sFullTileName As String
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim iFlag As Integer
            Dim bisNull As Boolean

            MiscUtil.GetFieldIndexes4TileLayer(GeoRasNetConfig.g_pTerrainTileFC, fidxTile, iTileNameIndex, iTileLocationIndex, iTileFlagIndex)
            Dim pDEMRaster As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim pGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            pFCursor = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)
            irows = 0
            pFeature = pFCursor.NextFeature
            While Not pFeature Is Nothing
                irows = irows + 1
                ' A null tile ID cannot convert to Integer, so it raises and ends in the Catch
                ' with False. The surface method skips such tiles instead.
                iTileID = pFeature.Value(fidxTile)
                sTileName = pFeature.Value(iTileNameIndex)
                sLocationDir = pFeature.Value(iTileLocationIndex)
                sFullTileName = MiscUtil.FixDirectoryName(sLocationDir) & sTileName
                iFlag = pFeature.Value(iTileFlagIndex)
                ' A tile whose flag is 1 stops the run with a request to convert TINs to grids. A
                ' flag of 0 opens the tile's raster from its location folder and tile name.
                If iFlag = 1 Then
                    MsgBox("Stream power interpolation requires tiled grids." & vbLf & _
                            "Convert TINs to grids and try again!", vbOKOnly, m_sTitle)
                    WriteParametersXML4Tile = False
                    MiscUtil.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                    GoTo TidyUpAndExit
                End If
                If iFlag = 0 Then
                    pDEMRaster = m_pUtils.OpenRasterDataset(sTileName, sLocationDir)
                End If

                pGDS = pDEMRaster

                ' If the tile raster cannot be read, a message names the folder, the cursor is
                ' released and the method returns False.
                If Not pGDS Is Nothing Then
                    dLowerLeftX = pGDS.Extent.XMin
                    dLowerLeftY = pGDS.Extent.YMin
                Else
                    MsgBox("Failed to get terrain tile layer at:" & vbLf & sLocationDir, vbOKOnly, m_sTitle)
                    MiscUtil.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                    GoTo TidyUpAndExit
                End If

                Dim pRD As ESRI.ArcGIS.Geodatabase.IRasterDataset
                pRD = pGDS

                Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
                pRaster = pRD.CreateDefaultRaster
                Dim pRProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
                pRProps = pRaster
                Dim iNRows As Integer
                Dim iNCols As Integer

                iNRows = pRProps.Height
                iNCols = pRProps.Width

                rasterNode = xmldoc.CreateElement("Raster")
                pNewElem = rasterNode
                ' Each Raster element carries the tile ID as its name, not the profile ID that the
                ' non-tiled writer uses.
                pNewElem.SetAttribute("Name", iTileID) 'Creates Stress<Profile>Grid
                pNewElem.SetAttribute("LowerLeftX", dLowerLeftX)
                pNewElem.SetAttribute("LowerLeftY", dLowerLeftY)
                pNewElem.SetAttribute("NumberRows", iNRows)
                pNewElem.SetAttribute("NumberColumns", iNCols)
                pNewElem.SetAttribute("CellSize", GeoRasNetConfig.g_cellSize)
                pNewElem.SetAttribute("NoDataValue", "-9999")

                pRasterNode.AppendChild(rasterNode)
                pFeature = pFCursor.NextFeature
            End While
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            '5. Add file and transition nodes
            rasterNode = xmldoc.CreateElement("Files")
            Dim pFilesNode As System.Xml.XmlNode
            pFilesNode = sphNode.AppendChild(rasterNode)

            rasterNode = xmldoc.CreateElement("Transitions")
            Dim pTransNode As System.Xml.XmlNode
            pTransNode = sphNode.AppendChild(rasterNode)

            rasterNode = xmldoc.CreateElement("File")
            pNewElem = rasterNode
            pNewElem.SetAttribute("Type", "RASExports")
            pNewElem.SetAttribute("Name", sFileName)
            pFilesNode.AppendChild(rasterNode)
            rasterNode = xmldoc.CreateElement("File")
            pNewElem = rasterNode
            pNewElem.SetAttribute("Type", "Floodplains")
            pNewElem.SetAttribute("Name", "Floodplains.xml")
            pFilesNode.AppendChild(rasterNode)
            If bStress = True Then
                rasterNode = xmldoc.CreateElement("Transition")
                pNewElem = rasterNode
                pNewElem.SetAttribute("ProfileID", sProfile)
                pNewElem.SetAttribute("Parameter", "ShearStressData")
                pNewElem.SetAttribute("Values", "ShearStressValues")
                pNewElem.SetAttribute("Value", "ShearStress")
                pNewElem.SetAttribute("GridAbr", "shear")

                pTransNode.AppendChild(rasterNode)
            End If
            '---For each stress power profile
            If bStress = False Then
                rasterNode = xmldoc.CreateElement("Transition")
                pNewElem = rasterNode
                pNewElem.SetAttribute("ProfileID", sProfile)
                pNewElem.SetAttribute("Parameter", "StreamPowerData")
                pNewElem.SetAttribute("Values", "StreamPowerValues")
                pNewElem.SetAttribute("Value", "StreamPower")
                pNewElem.SetAttribute("GridAbr", ccPower)
                pTransNode.AppendChild(rasterNode)
            End If

            xmldoc.Save(ParametersXML)
            Dim sProfileXML As String
            ' Same per-profile copy as the non-tiled writer, so Parameters.xml with profile "3" is
            ' also kept as Parameters_3.xml.
            sProfileXML = ParametersXML.Substring(0, ParametersXML.Length - 4)
            sProfileXML = sProfileXML & "_" & sProfile & ".xml"
            System.IO.File.Copy(ParametersXML, sProfileXML, True)
            WriteParametersXML4Tile = True
        Catch ex As Exception
            WriteParametersXML4Tile = False
            Exit Function
        Finally
            'Release the focus on the xmldoc
            xmldoc = Nothing
            pNewElem = Nothing
            sphNode = Nothing
            xmlnode = Nothing
            snode = Nothing
            pFD = Nothing
            pQFilter = Nothing
            pCursor = Nothing
            pTable = Nothing
            pFC = Nothing
        End Try

TidyUpAndExit:

    End Function

    ''' <summary>
    ''' Opens ProfileDefinition from the given workspace and replaces the cached table each time. It
    ''' checks that the Description and Profile fields exist, then collects the Profile value of
    ''' every row matching whereClause. It returns Nothing on a missing table or field or on any
    ''' error, and an empty collection when no row matches.
    ''' </summary>
    Private Function GetProfileCollection(ByVal pGDBWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal whereClause As String) As Collection
        'Purpose: Get collection of profiles meeting specified filter
        'Input: Filter
        'Output: Collection of feature class names
        On Error GoTo Errhand
        ' Any failure to open the table goes to Errhand, which also returns Nothing.
        GeoRasNetConfig.g_pProfileTable = pGDBWS.OpenTable("ProfileDefinition")
        If GeoRasNetConfig.g_pProfileTable Is Nothing Then
            MsgBox("ProfileDefinition table not found in the geodatabase", vbOKOnly, "RAS Postprocessing")
            Return Nothing
        End If
        Dim iAliasIndex As Integer
        iAliasIndex = GeoRasNetConfig.g_pProfileTable.FindField(ccAliasField)
        If iAliasIndex < 0 Then
            MsgBox("Failed to find Description field in ProfileDefinition table", vbOKOnly, ccVelocity)
            Return Nothing
        End If
        Dim iPIndex As Integer
        iPIndex = GeoRasNetConfig.g_pProfileTable.FindField(ccProfile)
        If iPIndex < 0 Then
            MsgBox("Failed to find Profile field in ProfileDefinition table", vbOKOnly, ccVelocity)
            Return Nothing
        End If
        Dim pProfileRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim sProfileName As String
        Dim pQF As ESRI.ArcGIS.Geodatabase.IQueryFilter
        pQF = New ESRI.ArcGIS.Geodatabase.QueryFilter
        pQF.WhereClause = whereClause
        pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQF, False)
        Dim colProfiles As Collection
        colProfiles = New Collection
        Dim sProfile As String
        pProfileRow = pCursor.NextRow
        While Not pProfileRow Is Nothing
            sProfileName = pProfileRow.Value(iAliasIndex)
            sProfile = pProfileRow.Value(iPIndex)
            ' Values are added without keys, so duplicates are kept. The Collection is 1-based,
            ' which matches the callers' For k = 1 To Count loops.
            colProfiles.Add(sProfile)
            pProfileRow = pCursor.NextRow
        End While
        GetProfileCollection = colProfiles
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        pProfileRow = Nothing
        pQF = Nothing

        Exit Function
Errhand:
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the Description of the first ProfileDefinition row whose Profile equals
    ''' sProfileName. It relies on g_pProfileTable having been loaded earlier. It returns an empty
    ''' string when the field is missing, no row matches, or an error occurs.
    ''' </summary>
    Private Function GetWaterGRIDAlias(ByVal sProfileName As String) As String
        On Error GoTo Errhand
        Dim iDIndex As Integer
        iDIndex = GeoRasNetConfig.g_pProfileTable.FindField(ccAliasField)
        If iDIndex < 0 Then
            GetWaterGRIDAlias = ""
            Exit Function
        End If
        Dim pProfileRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim sDescription As String
        Dim pQF As ESRI.ArcGIS.Geodatabase.IQueryFilter
        pQF = New ESRI.ArcGIS.Geodatabase.QueryFilter
        ' Single quotes are doubled for the SQL literal, so profile A'1 becomes Profile = 'A''1'.
        pQF.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"

        If Not GeoRasNetConfig.g_pProfileTable Is Nothing Then
            pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQF, False)
            pProfileRow = pCursor.NextRow
            If Not pProfileRow Is Nothing Then
                sDescription = pProfileRow.Value(iDIndex)
                GetWaterGRIDAlias = sDescription
            Else
                GetWaterGRIDAlias = ""
            End If
        End If
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        Exit Function
Errhand:
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        GetWaterGRIDAlias = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Runs XSTransitionEXE.exe from the folder of the executing assembly, with sParamsXML, already
    ''' quoted by the callers, as its argument. It returns False only when the program file is
    ''' missing, with m_Error set, or when Shell raises.
    ''' </summary>
    Private Function InterpolateData(ByVal sParamsXML As String) As Boolean
        On Error GoTo Errhand
        Dim iExcodeOut As Integer

        Dim sFullTransitionExeFileName As String
        ' The program must sit beside this assembly, so an assembly in folder D needs
        ' D\XSTransitionEXE.exe.
        sFullTransitionExeFileName = MiscUtil.FixDirectoryName(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)) & "XSTransitionEXE.exe"
        If System.IO.File.Exists(sFullTransitionExeFileName) Then
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Interpolator program is located at: " & sFullTransitionExeFileName)
        Else
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to find Interpolator program at: " & sFullTransitionExeFileName)
            m_Error = "Failed to find Interpolator program at: " & sFullTransitionExeFileName
            Return False
        End If
        ' The command line becomes "D\XSTransitionEXE.exe" "O\Parameters.xml", with the program
        ' path quoted here and the parameter path quoted by the callers.
        sFullTransitionExeFileName = """" & sFullTransitionExeFileName & """ " & sParamsXML
        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Parameters file being used is located at: " & sParamsXML)

        ' Shell waits for the interpolator to exit because Wait is True and the timeout is
        ' INFINITE (-1), so the UI thread blocks until the run finishes. The returned value is not
        ' inspected. Success is judged afterwards by whether the expected .flt output exists.
        ' The command line goes to the system as it is: its paths take the platform's separator.
        iExcodeOut = Shell(sFullTransitionExeFileName.Replace("\", IO.Path.DirectorySeparatorChar), AppWinStyle.NormalFocus, True, INFINITE)

        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Interpolation completed...")
        Return True
Errhand:
        Return False
    End Function

    ''' <summary>
    ''' Raised by the profile dialog. It keeps a reference to the dictionary and sets m_bDlgOK,
    ''' which the surface methods then overwrite with UserOK.
    ''' </summary>
    Private Sub m_pFrmProfileSelect_SelectedProfiles(ByRef pDict As System.Collections.Hashtable) Handles m_pFrmProfileSelect.SelectedProfiles
        Me.m_pSelectedProfiles = pDict
        m_bDlgOK = True
    End Sub

    ''' <summary>
    ''' Loads the RAS export and counts StreamPowerData nodes under
    ''' /RAS2GIS/CrossSections/CrossSection. Because the path starts at the RAS2GIS root, a file
    ''' with another root element counts as having no data. A zero count or any load or parse error
    ''' sets m_Error and returns False.
    ''' </summary>
    Private Function IsStressDataInXML(ByVal RasXMLFile As String) As Boolean
        Try
            Dim pXMLDoc As System.Xml.XmlDocument
            pXMLDoc = New System.Xml.XmlDocument()
            pXMLDoc.Load(RasXMLFile)
            Dim VelIceNodeName = "/RAS2GIS/CrossSections/CrossSection/StreamPowerData"
            Dim pVelIceNodes As System.Xml.XmlNodeList
            pVelIceNodes = pXMLDoc.SelectNodes(VelIceNodeName)
            If pVelIceNodes.Count = 0 Then
                m_Error = "No Stream Power data found in XML, exiting!"
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            m_Error = "Failed to read Stream Power data from XML: " & ex.Message
            Return False
        End Try
    End Function

End Class
