' Copies an existing river-analysis setup, as recorded under the RASPostProcessSetup "Analyses"
' node of the application's XML configuration, into a newly named analysis folder, then loads the
' copied file geodatabase into ArcMap. On load, the combo box is filled from that node and the
' stored SelectedAnalysis is preselected. Choosing an entry runs SetAnalyticalVariables, which
' fills the text boxes and m_AnalHash from that analysis's child elements. When the new-name box
' loses focus, the destination folder and geodatabase name are derived from the old DesDirectory.
' OK validates the input, copies the .gdb directory, adds layers and tables, resets the Processed
' flags, may convert a TIN to a grid, applies symbology, raises UpdatePSetupVars and records
' SelectedAnalysis; shared state lives in GeoRasNetConfig globals.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ADF
Imports ESRI.APWR.ApFramework
Imports System.IO
Imports ESRI.ArcGIS.DataManagementTools

''' <summary>
''' OK and Cancel hide the form rather than close it, so the same instance and its field state carry
''' over between showings. MyApp must be assigned before the form loads, because Load and OK read
''' the document through m_pApp.
''' </summary>
Public Class frmCopyAnalysis
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Host application, set through MyApp. Load, OK, AddRASOutputDataToArcMap and AddTableLayer
    ''' all reach the map document through it.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Read by cmdHelp_Click, either as a WinHelp partial key or as the text of a message box.
    ''' </summary>
    Dim m_sHelpTopic As String
    ''' <summary>
    ''' When it contains ".HLP" it opens WinHelp; any other non-empty value is opened with
    ''' ShellExecute.
    ''' </summary>
    Dim m_sHelpFilename As String
    Dim m_sCaption As String
    Private Const CB_SETDROPPEDWIDTH As Integer = &H160&
    ''' <summary>
    ''' Raised only from cmdOK_Click, with bCanceled False and bNewAnalysis True, carrying the
    ''' control values; iGrid receives the cell size after CLng conversion.
    ''' </summary>
    Public Event UpdatePSetupVars(ByVal bCanceled As Boolean, ByVal bNewAnalysis As Boolean, _
                   ByVal strAnalysis As String, ByVal strROFile As String, ByVal bTIN As Boolean, _
                   ByVal strTIN As String, ByVal strGDB As String, ByVal strDS As String, _
                   ByVal strOutDir As String, ByVal iGrid As Integer, ByVal strTileName As String, _
                   ByVal bTiled As Boolean)

    ''' <summary>
    ''' ANSI user32 entry point declared with 32-bit integer handle and parameters.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Const c_sModuleFileName As String = "\\devhost.example\Programs\TELNOVIK81\Src\ArcMap\GeoRASTools\frmPostSetup.frm"

    ''' <summary>
    ''' Last numeric cell size typed, kept by txtCellSize_TextChanged; the single and tiled option
    ''' handlers write it back into the box when it is above zero.
    ''' </summary>
    Dim m_iCellSize As Integer
    ''' <summary>
    ''' Load and cmdOK_Click both set it to True, which steers ValidateInput, NewAnalysis and
    ''' cmdOutDir_Click down their new-name branches.
    ''' </summary>
    Dim m_IsAnalysisNew As Boolean 'indicates whether it's adding a new analysis or selecting existing one
    ''' <summary>
    ''' Holds the selected analysis's ExportFile, IsTin, TerrainTIN, DesDirectory, MDBFileName,
    ''' DatasetName, RasterCellSize, IsTiled and TerrainTile values as text. It is rebuilt on each
    ''' SetAnalyticalVariables call; OK and the new-name LostFocus handler read DesDirectory and
    ''' MDBFileName from it to locate the source.
    ''' </summary>
    Dim m_AnalHash As Hashtable
    ''' <summary>
    ''' Starts as the focus map at load and is replaced by the analysis map in
    ''' AddRASOutputDataToArcMap; ConvertTerrainTIN2GRID and IsTableInTOC work against it.
    ''' </summary>
    Dim m_pMap As IMap
    Private m_pMxDoc As IMxDocument

    ''' <summary>
    ''' Attribute names of the RAS result tables; of these, only the velocity and ice names are
    ''' passed on, to the symbology call in cmdOK_Click.
    ''' </summary>
    Private Const m_sRiverField As String = "RiverCode"
    Private Const m_sReachField As String = "ReachCode"
    Private Const m_sStationField As String = "ProfileM"
    Private Const m_sAlongField As String = "AlongF"
    Private Const m_sVelocityField As String = "Velocity"
    Private Const m_sProfileField As String = "Profile"
    Private Const m_sIceField As String = "IceThick"

    ''' <summary>
    ''' Picks the help route from the configured values. For a name such as "C:\docs\guide.hlp", the
    ''' upper-cased check finds ".HLP" and a WinHelp partial-key search on the topic runs. Any other
    ''' file is opened with ShellExecute. With no filename, the topic text is just shown. Errors are
    ''' swallowed.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFilename <> "" Then 'using filename
                If InStr(UCase(m_sHelpFilename), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFilename, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim lResult As Integer = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFilename, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Finds the Analyses child whose Name attribute matches the combo text, ignoring case and
    ''' outer spaces. Each recognised child element both fills its control and is stored in
    ''' m_AnalHash; unknown elements are ignored. Only the first match is read. With no match, the
    ''' controls keep their earlier values while the hash stays empty.
    ''' </summary>
    Private Sub SetAnalyticalVariables()
        Try
            Dim pAnalyticsNode As Xml.XmlNode
            Dim pAnalyticNode As Xml.XmlNode
            Dim pChildNode As Xml.XmlNode

            ' A fresh table on each call stops keys from a previously selected analysis from
            ' surviving into the new selection.
            m_AnalHash = New Hashtable

            'configure specific instance of the analyses node and set the global variables that are specified
            'for this application
            pAnalyticsNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "")
            For Each pAnalyticNode In pAnalyticsNode.ChildNodes
                ' For example, a Name of " Flood1 " matches combo text "flood1". A child without a
                ' Name attribute throws here, and the outer Catch then abandons the whole scan.
                If UCase(Trim(pAnalyticNode.Attributes.GetNamedItem("Name").Value)) = UCase(Trim(comboAnalysis.Text)) Then
                    For Each pChildNode In pAnalyticNode.ChildNodes
                        Select Case pChildNode.Name
                            Case "RGExportFile"
                                txtRASOFileName.Text = pChildNode.InnerText 'feature class
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "ExportFile", pChildNode.InnerText, False)
                            Case "IsTIN"
                                ' The comparison is exact and case-sensitive, so only "TRUE"
                                ' selects the TIN option; "true" or "1" selects DEM.
                                If pChildNode.InnerText = "TRUE" Then
                                    optTIN.Checked = True
                                Else
                                    optDEM.Checked = True
                                End If
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "IsTin", pChildNode.InnerText, False)
                            Case "TerrainTIN"
                                txtTINName.Text = pChildNode.InnerText
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "TerrainTIN", pChildNode.InnerText, False)
                            Case "DesDirectory"
                                txtOutDirName.Text = pChildNode.InnerText
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "DesDirectory", pChildNode.InnerText, False)
                            Case "MDBFileName"
                                txtGDBName.Text = pChildNode.InnerText
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "MDBFileName", pChildNode.InnerText, False)
                            Case "DatasetName"
                                txtDatasetName.Text = pChildNode.InnerText
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "DatasetName", pChildNode.InnerText, False)
                            Case "RasterCellSize"
                                txtCellSize.Text = pChildNode.InnerText
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "RasterCellSize", pChildNode.InnerText, False)
                            Case "IsTiled"
                                ' CBool accepts "True"/"False" in any case and numeric text
                                ' (non-zero is True); other text throws, and the remaining child
                                ' elements are skipped through the outer Catch.
                                If CBool(pChildNode.InnerText) Then
                                    optTiled.Checked = True
                                Else
                                    optSingle.Checked = True
                                End If
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "IsTiled", pChildNode.InnerText, False)
                            Case "TerrainTile"
                                txtFCName.Text = pChildNode.InnerText
                                ApConfigBasic.HashtableAddValue(m_AnalHash, "TerrainTile", pChildNode.InnerText, False)
                        End Select
                    Next

                    Exit For
                End If
            Next

            ' In tiled mode the tile feature class is opened now, through GetFeatureClass, into
            ' the shared global, so later processing has it without waiting for validation.
            If optTiled.Checked = True Then
                If Len(txtFCName.Text) > 0 Then
                    GeoRasNetConfig.g_pTerrainTileFC = GetFeatureClass(Trim(txtFCName.Text))
                End If
            End If

            pChildNode = Nothing
            pAnalyticNode = Nothing
            pAnalyticsNode = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user browse for the terrain tile feature class. The path is built from the parent
    ''' object's full name, a backslash and the dialog's Name, and then its final character is
    ''' dropped, the same as in the other browse handlers.
    ''' </summary>
    Private Sub cmdTiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTiles.Click
        Dim pDiag As IGxDialog
        Dim pFilt As IGxObjectFilter
        Dim pGxObject As IGxObject
        Dim pEnumGx As IEnumGxObject
        Dim sShortName As String
        Dim sFullName As String
        Try
            pDiag = New GxDialog
            pFilt = New GxFilterFeatureClasses
            With pDiag
                .ObjectFilter = pFilt
                .ButtonCaption = "Open"
                .Title = "Select DTM Tiles Layer"
            End With

            ' DoModalOpen is True only when the user confirms; only the first selected object is
            ' read.
            If (pDiag.DoModalOpen(Me.Handle.ToInt64, pEnumGx)) Then
                pEnumGx.Reset()
                pGxObject = pEnumGx.Next()
                sShortName = pDiag.Name
                sFullName = pGxObject.FullName & "\" & sShortName
                txtFCName.Text = MiscUtil.Left(sFullName, Len(sFullName) - 1)
            End If
            pEnumGx = Nothing
            pGxObject = Nothing
            pFilt = Nothing
            pDiag = Nothing
        Catch
            MessageBox.Show("Error in Copy Analysis!", "TelnoVik")
        Finally
            pEnumGx = Nothing
            pGxObject = Nothing
            pFilt = Nothing
            pDiag = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the new-name box raises its TextChanged handler, which also empties the
    ''' output-directory and geodatabase boxes before SetAnalyticalVariables refills them from the
    ''' configuration.
    ''' </summary>
    Private Sub comboAnalysis_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comboAnalysis.SelectedIndexChanged
        txtNewAnalysisDesc.Text = ""
        If Len(comboAnalysis.Text) > 0 Then
            SetAnalyticalVariables()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the analysis list each time the form loads and restores the last recorded
    ''' selection. Any failure, such as m_pApp being unset or the Analyses node missing, is
    ''' swallowed and leaves the form partly filled.
    ''' </summary>
    Private Sub frmPostSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'get the focus map of the document
        Try
            m_pMxDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMxDoc.FocusMap
            'ArcMap should have maximum of one map..so use this instad of looping thru maps.

            m_IsAnalysisNew = True
            Dim pAnalyticsNode As Xml.XmlNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "")
            ' A shared cell size of zero means it was never set, so 20 is used as the default for
            ' later TIN-to-grid conversion.
            If GeoRasNetConfig.g_cellSize = 0 Then
                GeoRasNetConfig.g_cellSize = 20
            End If
            Dim iIndex As Integer

            Dim pNode As Xml.XmlNode
            comboAnalysis.Items.Clear()

            comboAnalysis.Enabled = True

            iIndex = 0
            ' Entries appear in configuration order; iIndex only counts them, so that an empty
            ' list can be detected.
            For Each pNode In pAnalyticsNode.ChildNodes
                iIndex = iIndex + 1
                comboAnalysis.Items.Add(pNode.Attributes.GetNamedItem("Name").Value)
            Next
            If iIndex = 0 Then
                m_IsAnalysisNew = True
            Else
                Dim pXMLMgr As ApXmlMgr = ApConfigWork.pApProgMgr.XMLMgr
                Dim pSelectedAnalysis As Xml.XmlNode
                ' Setting SelectedIndex below raises SelectedIndexChanged, which loads that
                ' analysis's values into the controls.
                pSelectedAnalysis = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "SelectedAnalysis", "", "")
                If (pSelectedAnalysis IsNot Nothing) Then
                    'match
                    For iIndex = 0 To comboAnalysis.Items.Count - 1
                        ' The match ignores case but not surrounding spaces, and the first equal
                        ' entry wins.
                        If UCase(comboAnalysis.Items(iIndex)) = UCase(pSelectedAnalysis.InnerText) Then
                            comboAnalysis.SelectedIndex = iIndex
                            Exit For
                        End If
                    Next
                End If
            End If
            ' This runs after the preselection, so NewAnalysis clears the name box, and through
            ' its TextChanged handler the output-directory and geodatabase boxes too, while
            ' keeping the other loaded values.
            optTIN_Click()
            NewAnalysis()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs the copy end to end. It validates, copies the source .gdb folder to the new output
    ''' folder, loads its layers and tables into a map named after the analysis, prepares terrain
    ''' and symbology, notifies listeners through UpdatePSetupVars, stores the selection in
    ''' configuration and expands the matching map. Any exception shows the source path; Finally
    ''' re-enables the button on every exit, including the early validation return.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sFile As String = ""
        Dim sMessage As String = ""
        Try
            cmdOK.Enabled = False

            Dim pCur As ESRI.ArcGIS.Framework.IMouseCursor
            ' The wait cursor is set only outside debug mode; otherwise pCur stays Nothing, and
            ' the restore at the end checks for that.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                pCur = New ESRI.ArcGIS.Framework.MouseCursor
                pCur.SetCursor(2)
            End If

            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New CancelTracker
            Dim pStatBar As ESRI.ArcGIS.esriSystem.IStatusBar = m_pApp.StatusBar
            pStatBar.Visible = True

            Dim sNewAnalysis As String
            sNewAnalysis = txtNewAnalysisDesc.Text
            ' PackString normalises the typed name, and it is written back so that validation, the
            ' event and the configuration all see the same text.
            sNewAnalysis = MiscUtil.PackString(sNewAnalysis)
            txtNewAnalysisDesc.Text = sNewAnalysis

            Dim strMsg As String = ""
            Dim pflag As Boolean = ValidateInput(strMsg)
            Dim sPath, sGDB, sOutDir As String
            If (pflag = False) Then
                MsgBox(strMsg, , "Layer Setup")
                Exit Sub
            End If

            ' Source and destination are each a folder combined with a geodatabase name. For
            ' example, DesDirectory "D:\RAS\Flood1" with MDBFileName "Flood1.gdb" gives
            ' "D:\RAS\Flood1\Flood1.gdb", and output folder "D:\RAS\Flood2" with "Flood2.gdb"
            ' gives "D:\RAS\Flood2\Flood2.gdb".
            sPath = ApConfigBasic.HashtableGetString(m_AnalHash, "DesDirectory", "")
            sGDB = ApConfigBasic.HashtableGetString(m_AnalHash, "MDBFileName", "")
            sFile = System.IO.Path.Combine(sPath, sGDB)
            sOutDir = txtOutDirName.Text
            Dim sGDBName As String = txtGDBName.Text

            ' Directory.CreateDirectory also creates any missing parent folders.
            If Not Directory.Exists(sOutDir) Then
                Dim pFilInfor As DirectoryInfo
                pFilInfor = Directory.CreateDirectory(sOutDir)
            End If
            sMessage = System.IO.Path.Combine(sOutDir, sGDBName)
            ' The copy runs only when the source path contains lowercase "gdb". Otherwise nothing
            ' is copied, and the later open of the destination workspace depends on it already
            ' existing.
            If sFile.Contains("gdb") Then
                MiscUtil.CopyDirectory(sFile, sMessage, True)
            End If

            'Add Layer
            GeoRasNetConfig.g_bImported = True

            ' This must run before ResetProcessingFlag, because it sets
            ' GeoRasNetConfig.g_pProfileTable to the ProfileDefinition table of the copied
            ' geodatabase.
            AddRASOutputDataToArcMap()
            ResetProcessingFlag(GeoRasNetConfig.g_pProfileTable)


            pStatBar.Message(0) = "RAS output added to map..."

            ' Only a single-terrain TIN setup is handled. The conversion runs only when no DTMGRID
            ' raster already exists in the output folder, so repeated runs reuse the first grid.
            If GeoRasNetConfig.g_bIsTiled Then
                'for now do nothing
            Else
                If GeoRasNetConfig.g_bTIN Then
                    Dim pRasDataset As IRasterDataset = ApConfigWork.pApProgMgr.pUtils.OpenRasterDataset("DTMGRID", GeoRasNetConfig.g_sOutDirFullName, Nothing)
                    If pRasDataset Is Nothing Then
                        Dim iResult As Integer = ConvertTerrainTIN2GRID()
                        If iResult <> 0 Then
                            MsgBox("Terrain TIN conversion to GRID failed", , "Reading RAS Data")
                        End If
                    End If
                End If
            End If
            ' Five classes are requested. The focus map is read again because
            ' AddRASOutputDataToArcMap may have just added and focused a new analysis map.
            Dim iClassNum As Integer = 5
            m_pMap = m_pMxDoc.FocusMap
            MiscUtil.ApplySymbology2RASResultLayers(iClassNum, m_sVelocityField, m_sIceField, g_iVelMarkerSize, g_iIceMarkerSize, m_pMap, m_pMxDoc)
            'set form for new analysis variables
            Dim pActConfigNode As Xml.XmlNode
            Dim pSelectNode As Xml.XmlNode
            ' Makes sure a SelectedAnalysis element exists under the RASPostProcessSetup function
            ' node, creating and appending it when absent. If the function node itself is missing,
            ' pSelectNode stays Nothing and the selection is not recorded.
            pActConfigNode = ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "")
            If Not (pActConfigNode Is Nothing) Then
                Dim pXMLMgr As ApXmlMgr = ApConfigWork.pApProgMgr.XMLMgr
                pSelectNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "SelectedAnalysis", "", "")
                If pSelectNode Is Nothing Then
                    pSelectNode = pXMLMgr.CreateNode("SelectedAnalysis", Nothing, Xml.XmlNodeType.Element, Nothing)
                    pActConfigNode.AppendChild(pSelectNode)
                End If
            Else
                MsgBox("RASPostProcessSetup node not found" & vbLf & "User entered values may not be saved", MsgBoxStyle.Information, "Layer Setup")
            End If
            ' Blanks whichever terrain input the current mode does not use, so listeners get
            ' either a tile feature class or a TIN/grid path, not both.
            If optTiled.Checked Then
                txtTINName.Text = ""
            Else
                txtFCName.Text = ""
            End If
            m_IsAnalysisNew = True
            If pflag Then
                ' ValidateInput has already ensured the cell size is numeric. CLng rounds half to
                ' even, so "12.5" is passed as 12 and "13.5" as 14.
                RaiseEvent UpdatePSetupVars(False, True, txtNewAnalysisDesc.Text, txtRASOFileName.Text, optTIN.Checked, _
                                            txtTINName.Text, txtGDBName.Text, txtDatasetName.Text, txtOutDirName.Text, _
                                            CLng(txtCellSize.Text), txtFCName.Text, optTiled.Checked)
                sNewAnalysis = txtNewAnalysisDesc.Text
                If m_IsAnalysisNew Then
                    ' Setting SelectedIndex raises SelectedIndexChanged only when the index
                    ' changes; the explicit handler call makes the reload happen in every case.
                    ' The handler empties txtNewAnalysisDesc, which is why the name was saved in
                    ' sNewAnalysis first.
                    comboAnalysis.Items.Add(sNewAnalysis)
                End If
                Dim iIndex As Integer
                For iIndex = 0 To comboAnalysis.Items.Count - 1
                    If UCase(comboAnalysis.Items(iIndex)) = UCase(sNewAnalysis) Then
                        comboAnalysis.SelectedIndex = iIndex
                        comboAnalysis_SelectedIndexChanged(sender, e)
                        Exit For
                    End If
                Next

                ' Storing the name lets the next Load preselect this analysis in the combo box.
                If Not pSelectNode Is Nothing Then
                    If m_IsAnalysisNew Then
                        pSelectNode.InnerText = sNewAnalysis
                    Else
                        pSelectNode.InnerText = comboAnalysis.Text
                    End If
                Else
                End If

                txtNewAnalysisDesc.Text = ""
                DisableAnalyticalVariables()
                Me.Hide()
            Else
                MsgBox(strMsg)
            End If

            ' The name is read back from the configuration node just written, so the map expansion
            ' below uses the recorded value.
            If Not pSelectNode Is Nothing Then
                sNewAnalysis = pSelectNode.InnerText
            End If
            If Trim(sNewAnalysis) = "" Then
                Exit Sub
            End If
            Dim pApp As ESRI.ArcGIS.Framework.IApplication
            Dim pDoc As IMxDocument
            Dim pMaps As IMaps
            Dim pGeoRASMap As IMap ' to hold the georas 'NRASLayers'
            Dim iIndx As Integer
            pApp = m_pApp
            If (pApp Is Nothing) Then Exit Sub
            pDoc = CType(pApp.Document, IMxDocument)
            If (pDoc Is Nothing) Then Exit Sub
            pMaps = pDoc.Maps
            If (pMaps Is Nothing) Then Exit Sub
            ' In the table of contents, only the map whose name equals the analysis name, ignoring
            ' case, is expanded; every other map is collapsed.
            For iIndx = 0 To pMaps.Count - 1
                pGeoRASMap = pMaps.Item(iIndx)
                If UCase(pGeoRASMap.Name) = UCase(sNewAnalysis) Then
                    pGeoRASMap.Expanded = True
                Else
                    pGeoRASMap.Expanded = False
                End If
            Next
            GeoRasNetConfig.g_bImported = True
            If Not pCur Is Nothing Then
                pCur.SetCursor(0)
                pCur = Nothing
            End If
            Dim pCView As IContentsView
            pCView = pDoc.CurrentContentsView
            pCView.Refresh(m_pMap)
            Me.Hide()
            ' Reports the source and destination paths computed at the start of the copy.
            MessageBox.Show("Analysis files copied from " & sFile & " to " & sMessage, "TelnoVik")

        Catch ex As Exception
            MessageBox.Show("Failed to copy Analysis " & sFile & Environment.NewLine & ex.Message, "TelnoVik")
        Finally
            cmdOK.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 on success, or when the setup is not a TIN. On any runtime error it jumps to L0,
    ''' shows the error source and description, and returns -99. The conversion writes the raster
    ''' "DTMGRID" into the shared output folder at the shared cell size, then removes any DTMGRID
    ''' layer from m_pMap.
    ''' </summary>
    Private Function ConvertTerrainTIN2GRID() As Integer
        On Error GoTo L0
        Dim sMsg As String
        If GeoRasNetConfig.g_bTIN Then
            Dim pRasDataset As IRasterDataset = tinUtil.ConvertTINtoGrid1(m_pApp, GeoRasNetConfig.g_sTINFullName, GeoRasNetConfig.g_sOutDirFullName, _
                            "DTMGRID", GeoRasNetConfig.g_cellSize, True, "", Nothing, Nothing)
            pRasDataset = Nothing
            Dim pRasterLayer As ILayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(m_pMap, "DTMGRID", False)
            If Not pRasterLayer Is Nothing Then
                m_pMap.DeleteLayer(pRasterLayer) 'remove the grid layer - user can add later
            End If
        End If
        ' The explicit return keeps a successful run from falling through into the error block
        ' below.
        Return 0
L0:
        ConvertTerrainTIN2GRID = -99
        sMsg = "Terrain TIN conversion to GRID failed!" & vbCrLf & _
            Err.Source & vbCrLf & Err.Description
        MsgBox(sMsg)
    End Function
    ''' <summary>
    ''' Hiding rather than closing keeps the instance and its fields for the next showing.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            Me.Hide()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure returns False with its message in
    ''' sReturn. A runtime error jumps to L0 and returns the default False, with sReturn possibly
    ''' still empty. Tiled mode leaves GeoRasNetConfig.g_pTerrainTileFC set as a side effect.
    ''' </summary>
    Private Function ValidateInput(ByRef sReturn As String) As Boolean
        Dim sSelectedAnalysis As String
        On Error GoTo L0
        sReturn = ""

        If m_IsAnalysisNew Then
            Dim iIndex As Integer
            'check if the new analysis name is already used
            For iIndex = 0 To comboAnalysis.Items.Count - 1
                ' Existing entries are upper-cased but not trimmed, while the typed name is both.
                ' For example, " flood1 " is rejected when "Flood1" is listed.
                If UCase(comboAnalysis.Items(iIndex)) = Trim(UCase(txtNewAnalysisDesc.Text)) Then
                    sReturn = "Duplicate analysis name not allowed"
                    Return False
                End If
            Next
        End If

        If Not m_IsAnalysisNew Then
            ' sSelectedAnalysis takes either the existing or the new name; ValidateFolder receives
            ' it together with the output folder.
            sSelectedAnalysis = comboAnalysis.Text
            If Len(Trim(comboAnalysis.Text)) = 0 Then
                sReturn = "Select an existing analysis"
                Return False
            End If
        End If
        If m_IsAnalysisNew Then
            sSelectedAnalysis = txtNewAnalysisDesc.Text
            If Len(Trim(txtNewAnalysisDesc.Text)) = 0 Then
                sReturn = "Input a valid new analysis name!"
                Return False
            End If
        End If

        If optSingle.Checked Then
        End If
        If optTiled.Checked Then
        End If
        If Len(Trim(txtRASOFileName.Text)) = 0 Then
            sReturn = "Input a valid RAS GIS Export file!"
            Return False
        End If
        If Len(Trim(txtGDBName.Text)) = 0 Then
            sReturn = "Input a valid Personal Geodatabase Name!"
            Return False
        End If
        If Len(Trim(txtOutDirName.Text)) = 0 Then
            sReturn = "Input a valid output directory name!"
            Return False
        End If

        ' IsNumeric accepts decimals such as "2.5", which is why cmdOK_Click converts the value
        ' with CLng.
        If Len(Trim(txtCellSize.Text)) = 0 Or Not IsNumeric(txtCellSize.Text) Then
            sReturn = "Input a valid cell size!"
            Return False
        End If

        ' Only the last three characters are checked, ignoring case, so "Flood2.gdb" and
        ' "Flood2.GDB" pass and "Flood2" fails.
        If UCase(MiscUtil.Right(Trim(txtGDBName.Text), 3)) <> "GDB" Then
            sReturn = "A File Geodatabase must have an extention name gdb!"
            Return False
        End If

        If Not ValidateFolder(Trim(txtOutDirName.Text), sSelectedAnalysis) Then
            sReturn = "Input a valid output directory!"
            Return False
        End If

        If optTiled.Checked Then
            'fill the global variable
            GeoRasNetConfig.g_pTerrainTileFC = MiscUtil.GetFClassFromArcCatalogPath(txtFCName.Text)
            If GeoRasNetConfig.g_pTerrainTileFC IsNot Nothing Then
                If GeoRasNetConfig.g_pTerrainTileFC.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                    sReturn = "Selected terrain tile is not a polygon feature class"
                    Return False
                End If
            Else
                sReturn = "Terrain tile feature class not found at:" & vbLf & txtFCName.Text
                Return False
            End If
        End If
        ' In single mode a terrain path is optional; when one is given, it must exist and must be
        ' a raster dataset under DEM or a TIN otherwise.
        If optSingle.Checked Then
            If Len(Trim(txtTINName.Text)) > 0 Then
                Dim sTinPath As String = txtTINName.Text
                Dim pDataSet As IDataset = MiscUtil.GetDatasetFromArcCatalogPath(sTinPath)
                If pDataSet Is Nothing Then
                    sReturn = "Terrain dataset not found at:" & vbLf & sTinPath
                    Return False
                End If
                If optDEM.Checked Then
                    If pDataSet.Type <> ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset Then
                        sReturn = "Selected terrain dataset is not a GRID. " & vbLf & _
                                "Please select a GRID dataset."
                        Return False
                    End If
                Else
                    If pDataSet.Type <> ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTin Then
                        sReturn = "Selected terrain dataset is not a TIN. " & vbLf & _
                                "Please select a TIN dataset."
                        Return False
                    End If

                End If

            End If
        End If
        Return True
L0:
    End Function

    ''' <summary>
    ''' Lets the user browse for a folder or geodatabase container and puts the built path, minus
    ''' its final character, into the geodatabase box. Errors report Err.Description in a debug
    ''' message box.
    ''' </summary>
    Private Sub cmdGDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGDB.Click
        Dim pDiag As IGxDialog
        Dim pFilt As IGxObjectFilter
        Dim pGxObject As IGxObject
        Dim pEnumGx As IEnumGxObject
        Dim sShortName As String
        Dim sFullName As String

        Try
            pDiag = New GxDialog
            pFilt = New GxFilterContainers
            With pDiag
                .ObjectFilter = pFilt
                .ButtonCaption = "Open"
                .Title = "Select A Shape Directory Or GeoDatabase"
                If (.DoModalOpen(Me.Handle.ToInt64, pEnumGx)) Then
                    pEnumGx.Reset()
                    pGxObject = pEnumGx.Next()
                    sShortName = pDiag.Name
                    sFullName = pGxObject.FullName & "\" & sShortName
                    txtGDBName.Text = MiscUtil.Left(sFullName, Len(sFullName) - 1)
                End If
            End With

        Catch ex As Exception
            MsgBox("Error in frmPostSetup::cmdGDB_Click..." & vbCrLf & Err.Description, , "DEBUG")
        Finally
            pEnumGx = Nothing
            pGxObject = Nothing
            pFilt = Nothing
            pDiag = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Picks the RAS export XML file; a cancelled dialog leaves the current path unchanged.
    ''' </summary>
    Private Sub cmdRASOFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRASOFile.Click
        Dim sMsg As String

        Try

            With OpenFileDialog1
                .Title = "Select RAS GIS Export XML File"
                .Filter = "RAS GIS Export XML File (*.xml)|*.xml"
                .DefaultExt = "xml"
                If .ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                    Exit Sub
                End If
            End With

            ' The box takes the chosen FileName once the dialog closes with OK.
            txtRASOFileName.Text = OpenFileDialog1.FileName

        Catch ex As Exception
            sMsg = "Error in frmPostSetup::cmdRASOFile_Click..." & vbCrLf & Err.Description
            MsgBox(sMsg, , "DEBUG")
        End Try
    End Sub

    ''' <summary>
    ''' The browse filter and title follow the TIN/DEM option. Afterwards the cell size is refreshed
    ''' even if the dialog was cancelled: DEM mode with a path reads the grid's own cell size, and
    ''' every other case writes "20".
    ''' </summary>
    Private Sub cmdTIN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTIN.Click
        Dim pDiag As IGxDialog
        Dim pFilt As IGxObjectFilter
        Dim pGxObject As IGxObject
        Dim pEnumGx As IEnumGxObject
        Dim sShortName As String
        Dim sFullName As String

        Try
            pDiag = New GxDialog
            If optTIN.Checked Then
                pFilt = New GxFilterTINDatasets
            Else
                pFilt = New GxFilterRasterDatasets
            End If

            Dim sTinPath As String
            Dim dCellSize As Double
            With pDiag
                .ObjectFilter = pFilt
                .ButtonCaption = "Open"
                If optTIN.Checked Then
                    .Title = "Select TIN"
                Else
                    .Title = "Select GRID"
                End If
                If (.DoModalOpen(Me.Handle.ToInt64, pEnumGx)) Then
                    pEnumGx.Reset()
                    pGxObject = pEnumGx.Next()
                    sShortName = pDiag.Name
                    sFullName = pGxObject.FullName & "\" & sShortName
                    txtTINName.Text = MiscUtil.Left(sFullName, Len(sFullName) - 1)
                End If
            End With

            If optDEM.Checked Then
                sTinPath = txtTINName.Text
                If Len(Trim(sTinPath)) > 0 Then
                    dCellSize = MiscUtil.GetGridCellSize(sTinPath)
                    ' CStr keeps a fractional size such as "2.5" in the box, while
                    ' txtCellSize_TextChanged stores it as Integer 2.
                    txtCellSize.Text = CStr(dCellSize)
                Else
                    txtCellSize.Text = "20"
                End If
            Else
                txtCellSize.Text = "20"
            End If
        Catch ex As Exception
            MsgBox("Error in frmPostSetup::cmdTIN_Click..." & vbCrLf & Err.Description, , "DEBUG")
        Finally
            pEnumGx = Nothing
            pGxObject = Nothing
            pFilt = Nothing
            pDiag = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' A new analysis must have a name first, because the output folder is the FixDirectoryName
    ''' result of the chosen folder with that name appended directly.
    ''' </summary>
    Private Sub cmdOutDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOutDir.Click
        Dim pDiag As IGxDialog
        Dim pFilt As IGxObjectFilter
        Dim pGxObject As IGxObject
        Dim pEnumGx As IEnumGxObject
        Dim sShortName As String
        Try
            If m_IsAnalysisNew Then
                If Trim(txtNewAnalysisDesc.Text) = "" Then
                    MsgBox("Enter a name for analysis.", , "RAS Post Processing Layer Setup")
                    Exit Sub
                End If
            End If
            pDiag = New GxDialog
            pFilt = New GxFilterContainers
            With pDiag
                .ObjectFilter = pFilt
                .ButtonCaption = "Open"
                .Title = "Select Directory"
                If (.DoModalOpen(Me.Handle.ToInt64, pEnumGx)) Then
                    pEnumGx.Reset()
                    pGxObject = pEnumGx.Next()
                    sShortName = pGxObject.FullName
                    txtOutDirName.Text = MiscUtil.FixDirectoryName(sShortName) & txtNewAnalysisDesc.Text
                End If
            End With
        Catch
            MsgBox("Error in Copy Analysis!", , "DEBUG")
        Finally
            pEnumGx = Nothing
            pGxObject = Nothing
            pFilt = Nothing
            pDiag = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' Turns every analysis input on, then narrows by mode. The cell size is editable only for TIN.
    ''' Single mode locks the tile picker, and tiled mode locks the terrain picker and the TIN/DEM
    ''' options. Neither the combo box nor the new-name box is touched.
    ''' </summary>
    Private Sub EnableAnalyticalVariables()
        Try
            txtRASOFileName.Enabled = True
            txtTINName.Enabled = True
            txtOutDirName.Enabled = True
            txtGDBName.Enabled = True
            txtDatasetName.Enabled = True

            cmdTIN.Enabled = True
            cmdTiles.Enabled = True
            cmdRASOFile.Enabled = True
            cmdOutDir.Enabled = True
            optTIN.Enabled = True
            optDEM.Enabled = True
            optSingle.Enabled = True
            optTiled.Enabled = True

            If optTIN.Checked Then
                txtCellSize.Enabled = True
            Else
                txtCellSize.Enabled = False
            End If
            If optSingle.Checked Then
                txtFCName.Enabled = False
                cmdTiles.Enabled = False
                txtTINName.Enabled = True
                cmdTIN.Enabled = True
                optTIN.Enabled = True
                optDEM.Enabled = True
            End If
            If optTiled.Checked Then
                txtFCName.Enabled = True
                cmdTiles.Enabled = True
                txtTINName.Enabled = False
                cmdTIN.Enabled = False
                optTIN.Enabled = False
                optDEM.Enabled = False
            End If

        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Locks every analysis input after a successful copy; the combo box and the new-name box keep
    ''' their state.
    ''' </summary>
    Private Sub DisableAnalyticalVariables()
        Try
            txtRASOFileName.Enabled = False
            txtTINName.Enabled = False
            txtOutDirName.Enabled = False
            txtFCName.Enabled = False
            txtGDBName.Enabled = False
            txtDatasetName.Enabled = False
            txtCellSize.Enabled = False

            cmdTIN.Enabled = False
            cmdTiles.Enabled = False
            cmdRASOFile.Enabled = False
            cmdOutDir.Enabled = False
            optTIN.Enabled = False
            optDEM.Enabled = False
            optSingle.Enabled = False
            optTiled.Enabled = False

        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Switching to single terrain swaps which picker is usable, restores the last numeric cell
    ''' size, and lets optTIN_Click re-enable the cell-size box for TIN.
    ''' </summary>
    Private Sub optSingle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSingle.CheckedChanged
        Try
            txtFCName.Enabled = False
            cmdTiles.Enabled = False
            txtTINName.Enabled = True
            cmdTIN.Enabled = True
            optTIN.Enabled = True
            optDEM.Enabled = True
            'populate the cell size if available
            If m_iCellSize > 0 Then
                txtCellSize.Text = CStr(m_iCellSize)
            End If
            optTIN_Click()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Acts only in new-analysis mode. Clearing the name box empties the output-directory and
    ''' geodatabase boxes through its TextChanged handler. In tiled mode the cell-size box is
    ''' emptied, but m_iCellSize keeps its old value, because non-numeric text is ignored by
    ''' txtCellSize_TextChanged.
    ''' </summary>
    Private Sub NewAnalysis()
        Try
            If m_IsAnalysisNew Then
                comboAnalysis.Enabled = True
                txtNewAnalysisDesc.Enabled = True
                txtNewAnalysisDesc.Text = ""
                EnableAnalyticalVariables()
                If optTiled.Checked = True Then
                    txtCellSize.Enabled = True
                    txtCellSize.Text = ""
                Else
                    If optTIN.Checked = True Then
                        txtCellSize.Enabled = True
                    Else
                        txtCellSize.Enabled = False
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tiled mode always allows a cell size and disables the single-terrain controls, restoring the
    ''' last numeric cell size when there is one.
    ''' </summary>
    Private Sub optTiled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTiled.CheckedChanged
        Try
            txtFCName.Enabled = True
            cmdTiles.Enabled = True
            txtCellSize.Enabled = True
            If m_iCellSize > 0 Then
                txtCellSize.Text = CStr(m_iCellSize)
            End If
            txtTINName.Enabled = False
            cmdTIN.Enabled = False
            optTIN.Enabled = False
            optDEM.Enabled = False
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Called directly from Load and optSingle_CheckedChanged rather than wired to an event; it
    ''' only enables the cell-size box and never disables it.
    ''' </summary>
    Private Sub optTIN_Click()
        Try
            If optTIN.Checked = True Then
                txtCellSize.Enabled = True
            End If
        Catch
        End Try
    End Sub
    Private Sub optTIN_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTIN.CheckedChanged
        Try
            If optTIN.Checked = True Then
                txtCellSize.Enabled = True
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the cell-size box enabled only while the TIN option is checked.
    ''' </summary>
    Private Sub optDEM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDEM.CheckedChanged
        If optTIN.Checked = True Then
            txtCellSize.Enabled = True
        Else
            txtCellSize.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' For DEM the cell size comes from the grid itself, so the box is locked and refilled from
    ''' GetGridCellSize when a path is present.
    ''' </summary>
    Private Sub optDEM_Click()
        Try
            If optDEM.Checked = True Then
                txtCellSize.Enabled = False
            Else
                txtCellSize.Enabled = True
            End If
            If Len(txtTINName.Text) > 0 Then
                txtCellSize.Text = CType(MiscUtil.GetGridCellSize(txtTINName.Text), String)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The tooltip shows the full path, which may not fit in the box.
    ''' </summary>
    Private Sub txtFCName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFCName.TextChanged
        ToolTip1.SetToolTip(txtFCName, txtFCName.Text)
    End Sub
    ''' <summary>
    ''' Appends ".gdb" unless the text already ends in "gdb" in any case. For example, "Flood2"
    ''' becomes "Flood2.gdb", while "Flood2.GDB" and "mygdb" stay as they are.
    ''' </summary>
    Private Sub txtGDBName_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtGDBName.LostFocus
        Dim sLast3Chars As String = txtGDBName.Text
        sLast3Chars = MiscUtil.Right(txtGDBName.Text, 3)
        If sLast3Chars.ToLower() <> "gdb" Then
            txtGDBName.Text = txtGDBName.Text & ".gdb"
        Else
            Return
        End If

    End Sub

    ''' <summary>
    ''' Any edit to the name invalidates the derived folder and geodatabase names;
    ''' txtNewAnalysisDesc_LostFocus rebuilds them.
    ''' </summary>
    Private Sub txtNewAnalysisDesc_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNewAnalysisDesc.TextChanged
        Try
            txtOutDirName.Text = ""
            txtGDBName.Text = ""
            ToolTip1.SetToolTip(txtNewAnalysisDesc, txtNewAnalysisDesc.Text)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Writing the packed name back raises TextChanged, which clears both derived boxes, so the
    ''' geodatabase name is set only afterwards. A duplicate name only warns, and the output folder
    ''' is left empty.
    ''' </summary>
    Private Sub txtNewAnalysisDesc_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNewAnalysisDesc.LostFocus
        'enforce no duplicate analysis names
        Try
            Dim sTemp As String
            Dim iIndex As Integer
            sTemp = txtNewAnalysisDesc.Text
            sTemp = MiscUtil.PackString(sTemp)

            txtNewAnalysisDesc.Text = sTemp
            If Len(txtNewAnalysisDesc.Text) > 0 Then
                txtGDBName.Text = txtNewAnalysisDesc.Text & ".gdb"
            End If
            For iIndex = 0 To comboAnalysis.Items.Count - 1
                If UCase(comboAnalysis.Items(iIndex)) = Trim(UCase(txtNewAnalysisDesc.Text)) Then
                    MsgBox("Duplicate analysis name not allowed", , "Layer Setup")
                    Exit Sub
                End If
            Next


            Dim strName As String
            Dim strOldAnal As String
            strName = comboAnalysis.Text
            strOldAnal = ApConfigBasic.HashtableGetString(m_AnalHash, "DesDirectory", "")
            ' Cuts the selected name's length from the end of the old DesDirectory. For example,
            ' "D:\RAS\Flood1" minus "Flood1" leaves "D:\RAS\", which combines with "Flood2" into
            ' "D:\RAS\Flood2". The cut is by length only, so the result matches the parent folder
            ' only when DesDirectory ends with that name; a shorter DesDirectory throws and is
            ' swallowed.
            Dim sFolder As String = strOldAnal.Substring(0, strOldAnal.Length - strName.Length)
            Dim sCopyToPath As String = System.IO.Path.Combine(sFolder, txtNewAnalysisDesc.Text)
            txtOutDirName.Text = sCopyToPath
        Catch
        End Try
    End Sub

    Private Sub txtOutDirName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtOutDirName.TextChanged
        Try
            ToolTip1.SetToolTip(txtOutDirName, txtOutDirName.Text)
        Catch
        End Try
    End Sub

    Private Sub txtRASOFileName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRASOFileName.TextChanged
        Try
            ToolTip1.SetToolTip(txtRASOFileName, txtRASOFileName.Text)
        Catch
        End Try
    End Sub
    Private Sub txtTINName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTINName.TextChanged
        Try
            ToolTip1.SetToolTip(txtTINName, txtTINName.Text)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Splits an Access geodatabase catalog path from the right. "C:\d\G.mdb\Tiles" gives feature
    ''' class "Tiles" in "C:\d" plus "G.mdb". "C:\d\G.mdb\Terrain\Tiles" takes "Terrain" as the
    ''' feature dataset, which is not used when opening. Any error returns Nothing.
    ''' </summary>
    Private Function GetFeatureClass(ByVal sFullname As String) As IFeatureClass
        Dim sDirectory As String
        Dim sMDB As String
        Dim sPDB As String
        Try
            Dim s As String
            Dim lPos As Integer
            Dim sShortName As String

            lPos = InStrRev(sFullname, "\", , vbTextCompare)
            sShortName = MiscUtil.Right(sFullname, Len(sFullname) - lPos)
            s = sShortName
            sFullname = MiscUtil.Left(sFullname, lPos - 1)
            lPos = InStrRev(sFullname, "\", , vbTextCompare)
            sShortName = MiscUtil.Right(sFullname, Len(sFullname) - lPos)
            ' The test is a case-insensitive substring match, so any segment containing "mdb" is
            ' treated as the database file.
            Dim iFound As Integer = InStr(1, sShortName, "mdb", vbTextCompare)
            If iFound = 0 Then 'no regular mdb
                sMDB = sShortName
                sFullname = MiscUtil.Left(sFullname, lPos - 1)
                lPos = InStrRev(sFullname, "\", , vbTextCompare)
                sShortName = MiscUtil.Right(sFullname, Len(sFullname) - lPos)
                sPDB = sShortName
                sFullname = MiscUtil.Left(sFullname, lPos - 1)
                sDirectory = sFullname
            ElseIf iFound > 0 Then 'points to a personal geodatabase
                sMDB = ""
                sShortName = MiscUtil.Right(sFullname, Len(sFullname) - lPos)
                sPDB = sShortName
                sFullname = MiscUtil.Left(sFullname, lPos - 1)
                sDirectory = sFullname
            End If

            Dim sPDBPath As String = MiscUtil.FixDirectoryName(sDirectory) & sPDB
            'check if sPDBPath is workspace
            Dim pPropertySet As IPropertySet = New ESRI.ArcGIS.esriSystem.PropertySet
            pPropertySet.SetProperty("DATABASE", sPDBPath)
            Dim pWSF As IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory
            ' Open runs before IsWorkspace, so a path that is not a workspace usually fails here
            ' and is caught, returning Nothing.
            Dim pWorkspace As IWorkspace = pWSF.Open(pPropertySet, 0)
            Dim pWS As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
            If pWSF.IsWorkspace(sPDBPath) Then
                'open the featureclass
                GetFeatureClass = pWS.OpenFeatureClass(s)
            End If
        Catch
            GetFeatureClass = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Must be assigned before the form is shown.
    ''' </summary>
    Public Property MyApp() As ESRI.ArcGIS.Framework.IApplication
        Get
            Return m_pApp
        End Get
        Set(ByVal value As ESRI.ArcGIS.Framework.IApplication)
            m_pApp = value
        End Set
    End Property
    ''' <summary>
    ''' Only stored and returned.
    ''' </summary>
    Public Property FormCaption() As String
        Get
            FormCaption = m_sCaption
        End Get
        Set(ByVal Value As String)
            m_sCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Read by cmdHelp_Click to choose between WinHelp and ShellExecute.
    ''' </summary>
    Public Property FormHelpFilename() As String
        Get
            FormHelpFilename = m_sHelpFilename
        End Get
        Set(ByVal Value As String)
            m_sHelpFilename = Value
        End Set
    End Property
    Public Property FormHelpTopic() As String
        Get
            Return m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            m_sHelpTopic = Value
        End Set
    End Property

    Private Sub frmPostSetup_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub

    ''' <summary>
    ''' Converting String to Integer rounds half to even, so "12.5" stores 12 and "13.5" stores 14;
    ''' non-numeric or empty text leaves the previous value.
    ''' </summary>
    Private Sub txtCellSize_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCellSize.TextChanged
        If IsNumeric(txtCellSize.Text) Then
            m_iCellSize = CType(txtCellSize.Text, Integer)
        End If
    End Sub

    ''' <summary>
    ''' Sets the Processed field to 0 in every row, storing each row separately. A table without
    ''' that field is left untouched. A Nothing table throws at FindField, and the error is
    ''' swallowed. The function assigns no return value.
    ''' </summary>
    Private Function ResetProcessingFlag(ByVal pTable As ITable) As Object
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim lProcessedFld As Integer
        Try
            lProcessedFld = pTable.FindField("Processed")
            If lProcessedFld < 0 Then Exit Try
            If pTable Is Nothing Then Exit Try

            ' A non-recycling cursor with no filter visits all rows, so each fetched row can be
            ' edited and stored on its own.
            pCursor = pTable.Search(Nothing, False)
            pRow = pCursor.NextRow
            While Not pRow Is Nothing
                pRow.Value(lProcessedFld) = 0
                pRow.Store()
                pRow = pCursor.NextRow
            End While
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Finds or creates a map named after the new analysis, opens the copied file geodatabase from
    ''' the shared output folder, and points the feature-class and table globals at its contents. It
    ''' then adds missing layers and standalone tables. A missing required class stops the method
    ''' after a message; any runtime error exits silently through L0.
    ''' </summary>
    Private Sub AddRASOutputDataToArcMap()
        Dim pFLayer As IFeatureLayer
        On Error GoTo L0
        Dim pMapDoc As IMxDocument
        Dim sNewAnalysis As String
        pMapDoc = CType(m_pApp.Document, IMxDocument)
        Dim pMap As IMap
        sNewAnalysis = txtNewAnalysisDesc.Text
        pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMapDoc, sNewAnalysis)
        If pMap Is Nothing Then
            ApConfigWork.pApProgMgr.pUtils.AddNewMap(pMapDoc, sNewAnalysis)
            ' After AddNewMap, the focus map is taken to be the map just added.
            pMap = pMapDoc.FocusMap
        Else
        End If
        ' Setting m_pMap here makes IsTableInTOC inside AddTableLayer check the same map that
        ' receives the tables.
        m_pMap = pMap

        ' The shared output folder and geodatabase name are also read by later steps, such as the
        ' DTMGRID lookup in cmdOK_Click.
        GeoRasNetConfig.g_sOutDirFullName = MiscUtil.FixDirectoryName(txtOutDirName.Text)
        GeoRasNetConfig.g_sGDBShortName = txtGDBName.Text
        Dim pWS As IFeatureWorkspace
        Dim pWSF2 As IWorkspaceFactory2
        pWSF2 = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        Dim sGDBPath As String = System.IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, GeoRasNetConfig.g_sGDBShortName)
        pWS = CType(pWSF2.OpenFromFile(sGDBPath, 0), IFeatureWorkspace)

        'get all the feature classes currently open
        GeoRasNetConfig.g_pXSectionFC = MiscUtil.GetFeatureClass(pWS, "XSCutlines")

        ' Cut lines and bounding polygons are required. The later feature classes and the profile
        ' table are not reopened when either is missing, so their globals keep whatever they held
        ' before.
        If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            MsgBox("Failed to get cutline layer: " & _
                                                    "XSCutlines", , "TelnoVik")
            Exit Sub
        End If

        GeoRasNetConfig.g_pBoundaryFC = MiscUtil.GetFeatureClass(pWS, "BoundingPolygons")
        If GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
            MsgBox("Failed to get bounding polygon layer: " & _
                    "BoundingPolygons", , "TelnoVik")
            Exit Sub
        End If

        ' These classes are optional; each global is Nothing when its class is absent.
        GeoRasNetConfig.g_pXSection3DFC = MiscUtil.GetFeatureClass(pWS, "XSCutlines3D")
        GeoRasNetConfig.g_pRiver3DFC = MiscUtil.GetFeatureClass(pWS, "River3D")
        GeoRasNetConfig.g_pStorAreaFC = MiscUtil.GetFeatureClass(pWS, "StorageAreas")
        GeoRasNetConfig.g_pRiver2DFC = MiscUtil.GetFeatureClass(pWS, "River2D")
        GeoRasNetConfig.g_pStreamPointsFC = MiscUtil.GetFeatureClass(pWS, "StreamPoints")
        GeoRasNetConfig.g_pProfileTable = MiscUtil.GetTable(pWS, "ProfileDefinition")

        'first check if Bounding Polygon is loaded - bounding polygon is used as the anchor
        If Not GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
            ' A layer is matched by the feature class alias name, so running the copy again reuses
            ' existing layers instead of duplicating them.
            pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pBoundaryFC.AliasName, "")
            If pFLayer Is Nothing Then
                pFLayer = New FeatureLayer
                pFLayer.FeatureClass = GeoRasNetConfig.g_pBoundaryFC
                pFLayer.Name = "Bounding Polygon"
                pMap.AddLayer(pFLayer)
            End If
        End If
        If Not GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pXSectionFC.AliasName, "")
            If pFLayer Is Nothing Then
                pFLayer = New FeatureLayer
                pFLayer.FeatureClass = GeoRasNetConfig.g_pXSectionFC
                pFLayer.Name = "XS Cut Lines"
                pMap.AddLayer(pFLayer)
            End If
        End If
        'River2D
        If Not GeoRasNetConfig.g_pRiver2DFC Is Nothing Then
            pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pRiver2DFC.AliasName, "")
            If pFLayer Is Nothing Then
                pFLayer = New FeatureLayer
                pFLayer.FeatureClass = GeoRasNetConfig.g_pRiver2DFC
                pFLayer.Name = "River2D"
                pMap.AddLayer(pFLayer)
            End If
        End If

        'River3D
        If Not GeoRasNetConfig.g_pRiver3DFC Is Nothing Then
            pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pRiver3DFC.AliasName, "")
            If pFLayer Is Nothing Then
                pFLayer = New FeatureLayer
                pFLayer.FeatureClass = GeoRasNetConfig.g_pRiver3DFC
                pFLayer.Name = "River3D"
                pMap.AddLayer(pFLayer)
            End If
        End If
        If Not GeoRasNetConfig.g_pXSection3DFC Is Nothing Then
            pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pXSection3DFC.AliasName, "")
            If pFLayer Is Nothing Then
                pFLayer = New FeatureLayer
                pFLayer.FeatureClass = GeoRasNetConfig.g_pXSection3DFC
                pFLayer.Name = "XS Cut Lines 3D"
                pMap.AddLayer(pFLayer)
            End If
        End If
        'Storage Areas
        If Not GeoRasNetConfig.g_pStorAreaFC Is Nothing Then
            pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, GeoRasNetConfig.g_pStorAreaFC.AliasName, "")
            If pFLayer Is Nothing Then
                pFLayer = New FeatureLayer
                pFLayer.FeatureClass = GeoRasNetConfig.g_pStorAreaFC
                pFLayer.Name = "Storage Areas"
                pMap.AddLayer(pFLayer)
            End If
        End If

        ' Both required classes passed the checks above, so pFLayer always holds a layer here. Its
        ' feature class's workspace is used to look up the tables by name.
        If Not pFLayer Is Nothing Then
            Dim pTable As ITable
            Dim pDataset As IDataset = CType(pFLayer.FeatureClass, IDataset)
            pTable = AddTableLayer(pMap, pDataset, "ProfileDefinition")
            ' Overwrites the profile table opened earlier with the one returned here, which is
            ' Nothing when the table is not found.
            GeoRasNetConfig.g_pProfileTable = pTable
            pTable = AddTableLayer(pMap, pDataset, "StreamPoints")
            GeoRasNetConfig.g_pStreamPointsTable = pTable

            GeoRasNetConfig.g_pVelTable = AddTableLayer(pMap, pDataset, "VelocityData")

            GeoRasNetConfig.g_pIceTable = AddTableLayer(pMap, pDataset, "IceThicknessData")
        End If

        Exit Sub
L0:
    End Sub
    ''' <summary>
    ''' Opens the named table from the dataset's workspace and returns it, adding it to pMap as a
    ''' standalone table unless a table with that name is already listed. Returns Nothing when the
    ''' table is missing or any call fails.
    ''' </summary>
    Private Function AddTableLayer(ByVal pMap As IMap, ByVal pDataset As IDataset, _
                                  ByVal sTableName As String) As ITable
        On Error GoTo L0
        Dim pMapDoc As IMxDocument
        Dim pCView As IContentsView
        Dim pSTblLayer As IStandaloneTable
        Dim pTableCollection As IStandaloneTableCollection
        Dim pWorkspace As IWorkspace
        Dim pTable As ITable
        pMapDoc = CType(m_pApp.Document, IMxDocument)
        pCView = pMapDoc.CurrentContentsView
        pWorkspace = pDataset.Workspace
        pTableCollection = CType(pMap, IStandaloneTableCollection)
        Dim pFWorkspace As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
        pTable = ApConfigWork.pApProgMgr.pUtils.GetpTableInWorkspace(pFWorkspace, sTableName)
        If Not pTable Is Nothing Then
            AddTableLayer = pTable
            ' The duplicate check looks at m_pMap, which AddRASOutputDataToArcMap has just set to
            ' the same map passed in as pMap.
            If Not IsTableInTOC(m_pMap, sTableName) Then 'check if the table is already added to TOC - avoid duplicates
                pSTblLayer = New StandaloneTable
                pSTblLayer.Table = pTable
                pTableCollection.AddStandaloneTable(pSTblLayer)
                pCView.Refresh(pTableCollection)
            End If
            Exit Function
        End If
        Exit Function
L0:
        Return Nothing
    End Function
    ''' <summary>
    ''' Compares the names of the map's standalone tables with the given name, ignoring case. A
    ''' Nothing map, an empty name or any error gives False.
    ''' </summary>
    Private Function IsTableInTOC(ByVal pMap As IMap, ByVal sTableName As String) As Boolean
        On Error GoTo L0
        If pMap Is Nothing Then
            Exit Function
        End If
        If sTableName = "" Then
            Exit Function
        End If
        Dim pTableColl As IStandaloneTableCollection
        pTableColl = CType(pMap, IStandaloneTableCollection)
        IsTableInTOC = False
        Dim pSTblLayer As IStandaloneTable
        Dim pDataset As IDataset
        Dim iIndx As Integer
        For iIndx = 0 To pTableColl.StandaloneTableCount - 1
            pSTblLayer = pTableColl.StandaloneTable(iIndx)
            pDataset = CType(pSTblLayer, IDataset)
            If UCase(pDataset.Name) = UCase(sTableName) Then
                Return True
            End If
        Next
        Exit Function
L0:
        Return False
    End Function

End Class
