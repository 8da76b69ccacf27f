' Dialog for setting up a RAS post-processing analysis: the user either picks an existing
' analysis, whose settings load read-only from the "RASPostProcessSetup"/"Analyses" configuration
' nodes, or types a new name and fills in the export file, terrain (TIN, grid or tile polygons),
' geodatabase, output folder and cell size. The option-button handlers and the Enable/Disable
' helpers keep the controls' enabled state matched to the chosen mode. OK runs ValidateInput,
' makes sure a "SelectedAnalysis" parameter node exists, raises UpdatePSetupVars with the values,
' stores the chosen name in that node, and expands the matching map in the host document. Shared
' state includes m_iCellSize, which the cell-size box writes and the tiling options read back, and
' GeoRasNetConfig.g_pTerrainTileFC, which both the loader and the validator overwrite.
Imports System.ComponentModel
Imports System.Xml
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Partial Public Class frmPostSetup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Some handlers are attached here with AddHandler, while the rest use Handles clauses; both
    ''' sets are live once InitializeComponent has created the controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf frmPostSetup_Load
        AddHandler cmdTIN.Click, AddressOf cmdTIN_Click
        AddHandler cmdTiles.Click, AddressOf cmdTiles_Click
        AddHandler cmdOutDir.Click, AddressOf cmdOutDir_Click
        ' The lambda adapts the parameterless optDEM_Click to the Click event, which passes sender
        ' and arguments.
        AddHandler optDEM.Click, Sub() optDEM_Click()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Host application set through MyApp; cmdOK_Click reaches the document's maps through it, and
    ''' when it is Nothing the map-expansion step and the m_OK = True assignment are both skipped.
    ''' </summary>
    Private m_pApp As IApplication
    ''' <summary>
    ''' cmdHelp_Click overwrites this with a fixed topic before a WinHelp search, and shows it in a
    ''' message box when no help file is set.
    ''' </summary>
    Private m_sHelpTopic As String
    Private m_sHelpFilename As String
    Private m_sCaption As String

#End Region

    Const CB_SETDROPPEDWIDTH As Integer = &H160

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

#Region "Form Events"

#Region "Private Methods"

#Region "Form Event Methods"

    Private Const c_sModuleFileName As String = "\\devhost.example\Programs\TELNOVIK81\Src\ArcMap\GeoRASTools\frmPostSetup.frm"

    ''' <summary>
    ''' Raised only from cmdOK_Click after validation has passed, with bCanceled False. iGrid is the
    ''' cell size rounded to an Integer. strTIN arrives empty in tiled mode and strTileName arrives
    ''' empty in single mode, because OK clears the field that does not apply.
    ''' </summary>
    Public Event UpdatePSetupVars(ByVal bCanceled As Boolean, ByVal bNewAnalysis As Boolean, ByVal strAnalysis As String, ByVal strROFile As String, ByVal bTIN As Boolean, ByVal strTIN As String, ByVal strGDB As String, ByVal strDS As String, ByVal strOutDir As String, ByVal iGrid As Integer, ByVal strTileName As String, ByVal bTiled As Boolean)
#End Region

#End Region

#Region "Public Methods"

#End Region

#End Region

#Region "Private Methods"


#Region "Form Button Methods"

    ''' <summary>
    ''' Chooses one of three paths: a name containing ".HLP" gets a WinHelp partial-key search, any
    ''' other file is opened through the shell, and no file at all shows the topic text. Any
    ''' exception is swallowed, so a failed help call leaves the dialog unchanged.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
        Try

            If m_sHelpFilename <> "" Then
                ' InStr on the upper-cased name matches ".HLP" anywhere in it, so both "guide.hlp"
                ' and "Guide.HLP" take the WinHelp branch.
                If InStr(UCase(m_sHelpFilename), ".HLP") > 0 Then
                    m_sHelpTopic = "RAS Mapping Layer Setup"
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFilename, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim lResult As Integer
                    lResult = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFilename, "1", "1", WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Copies the stored settings of the analysis named in comboAnalysis into the form. It scans
    ''' the children of the Analyses parameter node, stops at the first one whose Name attribute
    ''' matches, and maps each known child element to its control, ignoring unknown element names.
    ''' If nothing matches, the controls keep whatever they held before. There is no Try here, so
    ''' XML errors reach the caller.
    ''' </summary>
    Private Sub SetAnalyticalVariables()

        Dim ParamProp As XmlNode
        Dim ParamNode As XmlNode

        Dim ParamFCNode As XmlNode

        Dim FeatureClassPath As String

        Dim bUserCancel As Boolean
        Dim pFlayer As IFeatureLayer

        Dim i As Integer

        Dim sTIN As String
        Dim sGDB As String
        Dim sOutDir As String
        Dim iGrid As Integer

        Dim sTileName As String
        Dim bTILED As Boolean

        Dim pDs As IDataset

        Dim sVariable As String
        Dim dTemp As Double
        ParamProp = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "")
        If Not ParamProp Is Nothing Then

            For Each ParamNode In ParamProp.ChildNodes

                'find the one we are looking for
                If UCase(Trim(ParamNode.Attributes.GetNamedItem("Name").Value)) = UCase(Trim(comboAnalysis.Text)) Then

                    For Each ParamFCNode In ParamNode.ChildNodes

                        ' Elements are applied in document order. Checking an option button here
                        ' fires its CheckedChanged handler right away, which can change whether
                        ' txtCellSize is enabled while the load is still in progress.
                        Select Case ParamFCNode.Name

                            Case "RGExportFile"
                                txtRASOFileName.Text = ParamFCNode.InnerText

                            Case "IsTIN"
                                ' This is an exact, case-sensitive comparison: only "TRUE" selects
                                ' TIN, while "True" or "true" fall through to DEM.
                                If ParamFCNode.InnerText = "TRUE" Then
                                    optTIN.Checked = True
                                Else
                                    optDEM.Checked = True
                                End If

                            Case "TerrainTIN"
                                txtTINName.Text = ParamFCNode.InnerText
                            Case "DesDirectory"
                                txtOutDirName.Text = ParamFCNode.InnerText

                            Case "MDBFileName"
                                txtGDBName.Text = ParamFCNode.InnerText


                            Case "DatasetName"
                                txtDatasetName.Text = ParamFCNode.InnerText

                            Case "RasterCellSize"
                                txtCellSize.Text = ParamFCNode.InnerText

                            Case "IsTiled"
                                ' CBool accepts "True"/"False" in any case and numeric text ("1"
                                ' gives tiled, "0" gives single); any other text throws out of
                                ' this method.
                                If CBool(ParamFCNode.InnerText) Then
                                    optTiled.Checked = True
                                Else
                                    optSingle.Checked = True
                                End If

                            Case "TerrainTile"
                                txtFCName.Text = ParamFCNode.InnerText

                        End Select


                    Next


                    Exit For
                End If
            Next
        End If

        ' This runs after the loop so that it sees the mode and tile name just loaded; the
        ' resolved feature class goes into the shared GeoRasNetConfig global.
        If optTiled.Checked = True Then

            If Len(txtFCName.Text) > 0 Then
                GeoRasNetConfig.g_pTerrainTileFC = GetFeatureClass(Trim(txtFCName.Text))

            End If

        End If


        ParamFCNode = Nothing
        ParamProp = Nothing
        ParamNode = Nothing
        ParamFCNode = Nothing
    End Sub

    ''' <summary>
    ''' The new-name box is cleared before loading because its TextChanged handler empties the
    ''' output-folder, export-file and geodatabase boxes. If the clear came after
    ''' SetAnalyticalVariables, it would wipe the values just loaded.
    ''' </summary>
    Private Sub comboAnalysis_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comboAnalysis.SelectedIndexChanged
        txtNewAnalysisDesc.Text = ""
        If Len(comboAnalysis.Text) > 0 Then
            SetAnalyticalVariables()
        End If
        If OptExistingAnalysis.Checked = True Then
            DisableAnalyticalVariables()
        End If

    End Sub

    ''' <summary>
    ''' The button is disabled for the whole run to block a second click, and the Finally block
    ''' turns it back on whichever way the method exits.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        cmdOK.Enabled = False

        Dim pMxDocument As IMxDocument
        Dim pMap As IMap

        Dim i As Integer
        Dim iDisplayIndex As Integer
        Dim pMaps As IMaps
        Dim sSelectedAnalysis As String

        Dim pApXmlMgr As ApXmlMgr

        Dim pResNode As XmlNode
        Dim pMcursor As IMouseCursor

        Try
            pMcursor = New MouseCursor
            pMcursor.SetCursor(2)

            sSelectedAnalysis = txtNewAnalysisDesc.Text

            ' The packed name is written back so that validation, the event and the combo entry
            ' all use the same text. TextChanged fires only when the packed text differs from what
            ' was typed, and in that case its handler empties the output-folder, export-file and
            ' geodatabase boxes before ValidateInput runs.
            sSelectedAnalysis = MiscUtil.PackString(sSelectedAnalysis)
            txtNewAnalysisDesc.Text = sSelectedAnalysis

            Dim sMsg As String
            Dim bOK As Boolean

            Dim pFNode As XmlNode
            ' ValidateInput reports the reason for a failure through sMsg, which is passed ByRef.
            bOK = ValidateInput(sMsg)

            ' Exit Sub still runs the Finally block, so the cursor and the OK button are restored.
            If bOK = False Then
                MsgBox(sMsg, , "Layer Setup")
                Exit Sub
            End If


            ' When the function node is missing, the user is warned but the event is still raised;
            ' pResNode stays Nothing, so the chosen name is not stored and the later map step
            ' relies on the local name.
            pFNode = ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "")

            If Not pFNode Is Nothing Then
                pApXmlMgr = ApConfigWork.pApProgMgr.XMLMgr

                'Find parameter node with element node "SelectedAnalysis"
                pResNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "SelectedAnalysis", "", "")

                ' A new "SelectedAnalysis" element is created through the framework's XML manager
                ' and appended under the function node, so later runs find it.
                If pResNode Is Nothing Then
                    'Need to create the node
                    pResNode = pApXmlMgr.CreateNode("SelectedAnalysis", Nothing, XmlNodeType.Element, Nothing)

                    pFNode.AppendChild(pResNode)

                End If


            Else
                MsgBox("RASPostProcessSetup node not found" & vbLf & "User entered values may not be saved", MsgBoxStyle.Information, "Layer Setup")


            End If

            ' Blanking the terrain field that does not apply means listeners receive an empty
            ' string for the mode the user did not choose.
            If optTiled.Checked = True Then
                txtTINName.Text = ""
            Else
                txtFCName.Text = ""

            End If

            If bOK = True Then
                'Now we fire an event indicating that the values have been updated 
                Dim dCellSize As Double
                ' The cell size reaches listeners as an Integer. CInt rounds half to even, so
                ' "20.5" becomes 20 and "21.5" becomes 22. A value beyond the Integer range
                ' throws, the Catch reports it, and the dialog stays open.
                dCellSize = CDbl(txtCellSize.Text)
                RaiseEvent UpdatePSetupVars(False, OptNewAnalysis.Checked, txtNewAnalysisDesc.Text, txtRASOFileName.Text, optTIN.Checked, txtTINName.Text, txtGDBName.Text, txtDatasetName.Text, txtOutDirName.Text, CInt(dCellSize), txtFCName.Text, optTiled.Checked)



                ' This is read before the box is cleared further down; it is the name used to add,
                ' select and store the analysis.
                sSelectedAnalysis = txtNewAnalysisDesc.Text

                If OptNewAnalysis.Checked Then
                    ' The newly added item is then found by the loop below, which selects it.
                    comboAnalysis.Items.Add(sSelectedAnalysis)
                End If
                For i = 0 To comboAnalysis.Items.Count - 1

                    If UCase(comboAnalysis.Items(i)) = UCase(sSelectedAnalysis) Then
                        comboAnalysis.SelectedIndex = i
                        ' The handler is called directly because setting SelectedIndex raises
                        ' SelectedIndexChanged only when the index actually changes; the direct
                        ' call reloads the fields even when i was already selected.
                        comboAnalysis_SelectedIndexChanged(eventSender, eventArgs)
                        Exit For
                    End If
                Next

                ' Existing mode stores the combo text; new mode stores the packed new name, which
                ' the loop above has just selected in the combo.
                If Not pResNode Is Nothing Then
                    If OptNewAnalysis.Checked Then
                        pResNode.InnerText = sSelectedAnalysis
                    Else
                        pResNode.InnerText = comboAnalysis.Text
                    End If
                End If

                txtNewAnalysisDesc.Text = ""
                ' Checking the existing-analysis option fires its CheckedChanged handler, which
                ' reloads the selected analysis and locks the fields before the explicit disable
                ' below.
                OptExistingAnalysis.Checked = True

                DisableAnalyticalVariables()
                Me.Hide()
            Else
                MsgBox(sMsg)
            End If
            ' The stored node text, when there is one, decides which map is expanded; without a
            ' node, the name read earlier is used.
            If Not pResNode Is Nothing Then
                sSelectedAnalysis = pResNode.InnerText
            End If
            ' A blank name ends the method here, so m_OK is not set and UserOK still reports the
            ' previous value.
            If Trim(sSelectedAnalysis) = "" Then
                Exit Sub
            End If

            If Not m_pApp Is Nothing Then
                pMxDocument = m_pApp.Document

                If Not pMxDocument Is Nothing Then
                    pMaps = pMxDocument.Maps
                    If Not pMaps Is Nothing Then
                        ' Every map is visited: the one whose name matches the analysis, ignoring
                        ' case, is expanded and all others are collapsed. For example, maps "Base"
                        ' and "RUN1" with analysis "Run1" leave only "RUN1" expanded.
                        For iDisplayIndex = 0 To pMaps.Count - 1
                            pMap = pMaps.Item(iDisplayIndex)

                            If UCase(pMap.Name) = UCase(sSelectedAnalysis) Then
                                pMap.Expanded = True
                            Else
                                pMap.Expanded = False
                            End If
                        Next
                    End If

                    ' m_OK becomes True only on this path, which needs a host application and a
                    ' document to be present.
                    m_OK = True
                    With pMxDocument.CurrentContentsView
                        ' After the loop, pMap holds the last map visited, and that is the map
                        ' passed to Refresh.
                        .Refresh(pMap)
                    End With
                    Me.Hide()

                End If
            End If

        Catch ex As Exception
            MsgBox("Error in frmPostSetup::cmdOK_Click..." & vbCrLf & ex.Message, , "Layer Setup")
        Finally
            If Not pMcursor Is Nothing Then
                pMcursor.SetCursor(0)
                pMcursor = Nothing
            End If

            If Not Me Is Nothing Then
                cmdOK.Enabled = True
            End If

        End Try
    End Sub

    ''' <summary>
    ''' The getter reports whether the last OK run reached the map-expansion step; Cancel resets it
    ''' to False.
    ''' </summary>
    Public Property UserOK() As Boolean
        Get
            Return m_OK
        End Get
        Set(ByVal Value As Boolean)
            m_OK = False
        End Set
    End Property

    ''' <summary>
    ''' Cancel only hides the form, so the control values are still there the next time it is shown,
    ''' and UpdatePSetupVars is not raised.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        Try

            m_OK = False
            Me.Hide()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the checks in a fixed order and returns False with a message at the first one that
    ''' fails. The order is: analysis name, export file, geodatabase, output folder, cell size,
    ''' ".gdb" suffix, folder check, then the terrain source. Any runtime error jumps to erh, which
    ''' ends the function with its default return value of False.
    ''' </summary>
    Private Function ValidateInput(ByRef sReturn As Object) As Boolean
        Dim sAnalysis As String
        Dim i As Integer
        Dim sTIN As String
        Dim pDs As IDataset

        On Error GoTo erh

        sReturn = ""
        If OptNewAnalysis.Checked = True Then

            For i = 0 To comboAnalysis.Items.Count - 1
                ' Only the new name is trimmed; combo items are upper-cased but not trimmed. So a
                ' new name of "run1 " is rejected when "RUN1" is already listed.
                If UCase(comboAnalysis.Items(i)) = Trim(UCase(txtNewAnalysisDesc.Text)) Then
                    sReturn = "Duplicate analysis name not allowed"
                    Return False
                End If
            Next i
        End If

        If OptExistingAnalysis.Checked = True Then
            sAnalysis = comboAnalysis.Text
            If Len(Trim(comboAnalysis.Text)) = 0 Then

                sReturn = "Select an existing analysis"
                Return False
            End If

        End If

        If OptNewAnalysis.Checked = True Then
            sAnalysis = txtNewAnalysisDesc.Text
            If Len(Trim(txtNewAnalysisDesc.Text)) = 0 Then

                sReturn = "Input a valid new analysis name!"
                Return False
            End If
        End If

        If Len(Trim(txtRASOFileName.Text)) = 0 Then

            sReturn = "Input a valid RAS GIS Export file!"
            Return False
        End If

        If Len(Trim(txtGDBName.Text)) = 0 Then

            sReturn = "Input a valid geodatabase Name!"
            Return False
        End If
        If Len(Trim(txtOutDirName.Text)) = 0 Then

            sReturn = "Input a valid output directory name!"
            Return False
        End If

        ' Or evaluates both sides, and IsNumeric rejects text such as "10m", so the cell size must
        ' parse as a number before CDbl in cmdOK_Click is reached.
        If Len(Trim(txtCellSize.Text)) = 0 Or Not IsNumeric(txtCellSize.Text) Then

            sReturn = "Input a valid cell size!"
            Return False
        End If

        ' Only the last three characters are compared, without checking for a dot: "Run1.gdb" and
        ' "Run1.GDB" pass, and so does "Run1gdb".
        If UCase(MiscUtil.Right(Trim(txtGDBName.Text), 3)) <> "GDB" Then

            sReturn = "A File Geodatabase must have an extention name .gdb!"
            Return False
        End If

        ' The folder check receives the trimmed output path and the analysis name chosen above,
        ' which comes from either the combo or the new-name box depending on the mode.
        If Not ValidateFolder(Trim(txtOutDirName.Text), sAnalysis) Then

            sReturn = "Input a valid output directory!"
            Return False

        End If

        ' In tiled mode the tile path is resolved into the shared global. If it cannot be
        ' resolved, it is reported as not found; if it resolves to something other than polygons,
        ' it is rejected.
        If optTiled.Checked Then
            'Get the feature class
            GeoRasNetConfig.g_pTerrainTileFC = GetFeatureClass(txtFCName.Text)
            If Not GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then

                If GeoRasNetConfig.g_pTerrainTileFC.ShapeType <> esriGeometryType.esriGeometryPolygon Then

                    sReturn = "Selected terrain tile is not a polygon feature class"
                    Return False
                End If
            Else

                sReturn = "Terrain tile feature class not found at:" & vbLf & txtFCName.Text & vbLf & "Make sure that it is feature layer in geodatabase!"
                Return False

            End If

        End If


        ' In single mode the terrain path is optional, but when it is given its dataset type must
        ' match the option: DEM needs a raster dataset and TIN needs a TIN.
        If optSingle.Checked = True Then
            If Len(Trim(txtTINName.Text)) > 0 Then
                sTIN = txtTINName.Text
                pDs = MiscUtil.GetDatasetFromArcCatalogPath(sTIN)
                If pDs Is Nothing Then
                    sReturn = "Terrain dataset not found at:" & vbLf & sTIN
                    Return False
                End If
                If optDEM.Checked Then
                    If pDs.Type <> esriDatasetType.esriDTRasterDataset Then
                        sReturn = "Selected terrain dataset is not a GRID. " & vbLf & "Please select a GRID dataset."
                        Return False
                    End If
                Else
                    If pDs.Type <> esriDatasetType.esriDTTin Then
                        sReturn = "Selected terrain dataset is not a TIN. " & vbLf & "Please select a TIN dataset."
                        Return False
                    End If
                End If
            End If
        End If
        Return True
' When an error sends control to this label, sReturn may still be the empty string set at the
' start, so the caller can show an empty message.
erh:
    End Function

#Region "Browse Form Buttons"

#Region "Browse File Button Methods"
    ''' <summary>
    ''' Lets the user browse for a container through the ArcGIS catalog dialog. The path is built
    ''' from the first selected object's FullName, a backslash and the dialog's Name, and the final
    ''' character of that joined string is then dropped. Cancelling the dialog leaves the
    ''' geodatabase box unchanged.
    ''' </summary>
    Private Sub cmdGDB_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdGDB.Click

        Dim pGxObjectFilter As IGxObjectFilter
        Dim sShortName As String
        Dim sLongName As String
        Dim pEnumGxObject As IEnumGxObject

        Dim pGxObject As IGxObject
        Dim pGxDialog As IGxDialog
        Try

            pGxDialog = New GxDialog
            pGxObjectFilter = New GxFilterContainers

            With pGxDialog
                .ObjectFilter = pGxObjectFilter
                .ButtonCaption = "Open"
                .Title = "Select A Shape Directory Or GeoDatabase"

                If .DoModalOpen(Me.Handle.ToInt64, pEnumGxObject) Then
                    pEnumGxObject.Reset()
                    pGxObject = pEnumGxObject.Next

                    sShortName = pGxDialog.Name
                    sLongName = pGxObject.FullName & "\" & sShortName
                    txtGDBName.Text = MiscUtil.Left(sLongName, Len(sLongName) - 1)

                End If
            End With


        Catch ex As Exception
            MsgBox("Error in frmPostSetup::cmdGDB_Click..." & vbCrLf & Err.Description, , "DEBUG")
        Finally

            pEnumGxObject = Nothing
            pGxObject = Nothing
            pGxObjectFilter = Nothing
            pGxDialog = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' The dialog accepts only existing .xml files and opens in m_mxdPath; any result other than OK
    ''' leaves the export-file box as it was.
    ''' </summary>
    Private Sub cmdRASOFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRASOFile.Click

        Dim sFileName As String

        Try
            With OpenFileDialog1
                .Title = "Select RAS GIS Export XML File"
                .Filter = "RAS GIS Export XML File (*.xml)|*.xml"
                .DefaultExt = "xml"
                .CheckFileExists = True
                .InitialDirectory = m_mxdPath
                If .ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                    Exit Sub
                End If
            End With

            ' The box takes the chosen FileName once the dialog closes with OK.
            txtRASOFileName.Text = OpenFileDialog1.FileName


        Catch ex As Exception
            MsgBox("Error in frmPostSetup::cmdRASOFile_Click..." & vbCrLf & Err.Description, , "DEBUG")
        Finally


        End Try

    End Sub

#End Region

#End Region

#Region "Form Mutual Exclusive Buttons Methods"
    ''' <summary>
    ''' Turns on every field shown here and then applies mode-specific overrides. The tiled block
    ''' must come last, because it disables the TIN/DEM controls that the general section has just
    ''' enabled. The cell size is editable only for TIN input, since in DEM mode it is read from the
    ''' grid.
    ''' </summary>
    Private Sub EnableAnalyticalVariables()
        Try
            txtRASOFileName.Enabled = True

            txtTINName.Enabled = True
            txtOutDirName.Enabled = True
            txtDatasetName.Enabled = True

            cmdTIN.Enabled = True
            cmdTiles.Enabled = True
            cmdRASOFile.Enabled = True
            cmdOutDir.Enabled = True
            optTIN.Enabled = True
            optDEM.Enabled = True
            optSingle.Enabled = True
            optTiled.Enabled = True

            If optTIN.Checked = True Then
                txtCellSize.Enabled = True
            Else
                txtCellSize.Enabled = False
            End If

            If optSingle.Checked = True Then
                txtFCName.Enabled = False
                cmdTiles.Enabled = False
                txtTINName.Enabled = True
                cmdTIN.Enabled = True
                optTIN.Enabled = True
                optDEM.Enabled = True

            End If
            If optTiled.Checked = True Then
                txtFCName.Enabled = True
                cmdTiles.Enabled = True
                txtTINName.Enabled = False
                cmdTIN.Enabled = False
                optTIN.Enabled = False
                optDEM.Enabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Locks every analysis field for existing-analysis mode so the loaded configuration values can
    ''' be seen but not edited; the combo and the new-name box are handled by the option handlers
    ''' instead.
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


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The load runs before the lock so that the fields show the selected analysis while read-only;
    ''' an empty combo skips the load and just locks the fields.
    ''' </summary>
    Private Sub OptExistingAnalysis_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OptExistingAnalysis.CheckedChanged
        Try
            If OptExistingAnalysis.Checked Then
                txtNewAnalysisDesc.Enabled = False
                comboAnalysis.Enabled = True
                If Len(comboAnalysis.Text) > 0 Then

                    SetAnalyticalVariables()
                End If

                DisableAnalyticalVariables()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OptNewAnalysis_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OptNewAnalysis.CheckedChanged
        NewAnalysis()
    End Sub

    ''' <summary>
    ''' Switches the controls to single-terrain mode, restores the last numeric cell size, and then
    ''' calls optTIN_Click so that the cell-size box's enabled state follows the TIN/DEM choice.
    ''' </summary>
    Private Sub optSingle_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optSingle.CheckedChanged
        Try

            txtFCName.Enabled = False
            cmdTiles.Enabled = False
            txtTINName.Enabled = True
            cmdTIN.Enabled = True
            optTIN.Enabled = True
            optDEM.Enabled = True
            ' Zero means no numeric cell size has been typed yet, so the box is left as it is.
            If m_iCellSize > 0 Then
                txtCellSize.Text = CStr(m_iCellSize)
            End If
            optTIN_Click()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Prepares the form for a new analysis by unlocking the fields and clearing the name and path
    ''' boxes. In tiled mode the cell size is blanked and left editable; otherwise it is editable
    ''' only for TIN. Blanking the box does not reset m_iCellSize, because an empty string is not
    ''' numeric.
    ''' </summary>
    Private Sub NewAnalysis()
        Try
            If OptNewAnalysis.Checked Then
                comboAnalysis.Enabled = False
                txtNewAnalysisDesc.Enabled = True

                ' Clearing the name also fires its TextChanged handler, which empties the same
                ' path boxes that are cleared again below.
                txtNewAnalysisDesc.Text = ""
                EnableAnalyticalVariables()

                txtRASOFileName.Text = ""
                txtOutDirName.Text = ""
                txtGDBName.Text = ""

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
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' In tiled mode the cell size is always editable and the TIN/DEM choice is locked, because the
    ''' terrain comes from the tile feature class.
    ''' </summary>
    Private Sub optTiled_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTiled.CheckedChanged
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
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called from optSingle_CheckedChanged so that, on returning to single mode, the cell-size box
    ''' is enabled for TIN and disabled for DEM.
    ''' </summary>
    Private Sub optTIN_Click()
        Try
            If optTIN.Checked = True Then
                txtCellSize.Enabled = True
            Else
                txtCellSize.Enabled = False
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This only enables the box; disabling it is left to the DEM handlers.
    ''' </summary>
    Private Sub optTIN_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTIN.CheckedChanged
        Try
            If optTIN.Checked = True Then
                txtCellSize.Enabled = True
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub optDEM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDEM.CheckedChanged
        If optTIN.Checked = True Then
            txtCellSize.Enabled = True
        Else
            txtCellSize.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Reached through the Click handler added in the constructor. When a terrain path is present,
    ''' it fills the cell size from that grid through MiscUtil.GetGridCellSize.
    ''' </summary>
    Private Sub optDEM_Click()

        Try
            If optDEM.Checked = True Then
                txtCellSize.Enabled = False
            Else
                txtCellSize.Enabled = True
            End If
            If Len(txtTINName.Text) > 0 Then
                ' Setting the text fires txtCellSize_TextChanged, which updates m_iCellSize when
                ' the value is numeric.
                txtCellSize.Text = CStr(MiscUtil.GetGridCellSize(txtTINName.Text))
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' The tooltip shows the full path when it is longer than the box can display.
    ''' </summary>
    Private Sub txtFCName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFCName.TextChanged
        ToolTip1.SetToolTip(txtFCName, txtFCName.Text)
    End Sub

    ''' <summary>
    ''' When the box loses focus, ".gdb" is appended unless the text already ends in "gdb" in any
    ''' case: "Run1" becomes "Run1.gdb", while "Run1.GDB" is left alone. An empty box is not
    ''' changed.
    ''' </summary>
    Private Sub txtGDBName_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtGDBName.LostFocus
        Dim dbName As String
        dbName = txtGDBName.Text
        If dbName.Length > 0 Then

            dbName = MiscUtil.Right(txtGDBName.Text, 3)
            If dbName.ToLower <> "gdb" Then
                txtGDBName.Text = txtGDBName.Text + ".gdb" 'add the gdb branding
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any change to the new name, including changes made by code such as NewAnalysis or the combo
    ''' handler, empties the output folder, export file and geodatabase boxes, so paths from an
    ''' earlier name are not reused.
    ''' </summary>
    Private Sub txtNewAnalysisDesc_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNewAnalysisDesc.TextChanged
        Try
            txtOutDirName.Text = ""
            txtRASOFileName.Text = ""
            txtGDBName.Text = ""
            ToolTip1.SetToolTip(txtNewAnalysisDesc, txtNewAnalysisDesc.Text)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Packs the typed name, derives the geodatabase name from it, and warns about a duplicate
    ''' without blocking it; ValidateInput repeats the duplicate check when OK is pressed.
    ''' </summary>
    Private Sub txtNewAnalysisDesc_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNewAnalysisDesc.LostFocus
        Try
            Dim sNewUnpackedString As String

            sNewUnpackedString = txtNewAnalysisDesc.Text
            sNewUnpackedString = MiscUtil.PackString(sNewUnpackedString)
            ' Writing the packed text can fire TextChanged, which empties txtGDBName, so the
            ' geodatabase name must be set after this line. For example, "Run1" gives "Run1.gdb".
            txtNewAnalysisDesc.Text = sNewUnpackedString


            If Len(txtNewAnalysisDesc.Text) > 0 Then

                txtGDBName.Text = txtNewAnalysisDesc.Text & ".gdb"

            End If

            Dim i As Integer

            For i = 0 To comboAnalysis.Items.Count - 1
                If UCase(comboAnalysis.Items(i)) = Trim(UCase(txtNewAnalysisDesc.Text)) Then
                    MsgBox("Duplicate analysis name not allowed", , "Layer Setup")
                    Exit Sub
                End If
            Next i

        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtOutDirName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtOutDirName.TextChanged
        Try
            ToolTip1.SetToolTip(txtOutDirName, txtOutDirName.Text)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtRASOFileName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRASOFileName.TextChanged
        Try
            ToolTip1.SetToolTip(txtRASOFileName, txtRASOFileName.Text)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtTINName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTINName.TextChanged
        Try
            ToolTip1.SetToolTip(txtTINName, txtTINName.Text)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' An empty path falls through to the end of the function and returns Nothing, and any
    ''' exception from the lookup also returns Nothing; callers treat Nothing as "not found".
    ''' </summary>
    Private Function GetFeatureClass(ByVal sFullname As String) As IFeatureClass
        Try

            If sFullname.Length > 0 Then
                Return MiscUtil.GetFClassFromArcCatalogPath(sFullname)
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region "Properties"
#Region "MyApp"
    ''' <summary>
    ''' Must be set before OK is pressed, or the map-expansion step and the m_OK = True assignment
    ''' are skipped.
    ''' </summary>
    Public Property MyApp() As IApplication
        Get
            Return m_pApp
        End Get
        Set(ByVal Value As IApplication)
            m_pApp = Value

        End Set
    End Property
#End Region
#Region "FormCaption"
    Public Property FormCaption() As String
        Get
            Return m_sCaption
        End Get
        Set(ByVal Value As String)
            m_sCaption = Value

        End Set
    End Property
#End Region
#Region "FormHelpFilename"
    Public Property FormHelpFilename() As String
        Get
            Return m_sHelpFilename
        End Get
        Set(ByVal Value As String)
            m_sHelpFilename = Value

        End Set
    End Property
#End Region
#Region "FormHelpTopic"
    Public Property FormHelpTopic() As String
        Get
            Return m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            m_sHelpTopic = Value

        End Set
    End Property
#End Region

#End Region

    Private Sub frmPostSetup_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub

    ''' <summary>
    ''' Caches the cell size as an Integer for the mode-switch handlers. CInt rounds half to even,
    ''' so "12.5" becomes 12, and text that is not numeric leaves the previous value in place.
    ''' </summary>
    Private Sub txtCellSize_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCellSize.TextChanged
        If IsNumeric(txtCellSize.Text) Then
            m_iCellSize = CInt(txtCellSize.Text)
        End If
    End Sub

#Region "variable declarations"
    ''' <summary>
    ''' Holds the last numeric cell size typed, which the single and tiled handlers restore; zero
    ''' means none has been typed yet.
    ''' </summary>
    Dim m_iCellSize As Integer
    ''' <summary>
    ''' Read through UserOK; set True only at the end of a successful OK run and False by Cancel.
    ''' </summary>
    Dim m_OK As Boolean
    ''' <summary>
    ''' Starting folder for the export-file dialog.
    ''' </summary>
    Dim m_mxdPath As String
#End Region

End Class
