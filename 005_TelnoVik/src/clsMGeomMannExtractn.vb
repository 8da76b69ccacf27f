' Adds an ArcMap command that builds a Manning's roughness table for cross-section cut lines from
' a land-use polygon layer. OnClick prepares the configuration, the saved document and the editor,
' then calls ExtractNValuesWp. That method gathers the four input layers and their fields through
' a dialog and passes them to ExtractNValuesWk. The worker splits each cut line where it crosses
' land-use boundaries and finds the polygon under the middle of each piece. It writes a row
' whenever the polygon changes, holding the line's HydroID, the piece's start as a fraction of
' line length, and an n value. That value comes from a lookup table joined on a land-use field, or
' from a field of the land-use layer. Results return to the wrapper as an integer code, and the
' message text is left in m_err.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Math
Imports ESRI
Imports ESRI.ArcGIS
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports esriGeometry = ESRI.ArcGIS.Geometry
Imports esriCarto = ESRI.ArcGIS.Carto


''' <summary>
''' Exposed to COM with the three identifiers below so ArcMap can create the command. Reg and Unreg
''' add it to and remove it from the MxCommands category.
''' </summary>
<Microsoft.VisualBasic.ComClass(clsMGeomMannExtractn.ClassId, clsMGeomMannExtractn.InterfaceId, clsMGeomMannExtractn.EventsId)> Public Class clsMGeomMannExtractn
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed COM identities. Changing any of them makes ArcMap treat the command as a different
    ''' component, so existing toolbar placements would no longer find it.
    ''' </summary>
    Public Const ClassId As String = "84F66484-E77A-4B94-B268-8000E9EA6864"
    Public Const InterfaceId As String = "04E609AB-54EA-4FAB-837D-A133370B0540"
    Public Const EventsId As String = "BEF8BBC6-0227-4D13-9D0F-0A7FB8719E1B"
#End Region

	''' <summary>
	''' Set in OnCreate from the hook. Every later call reaches the document, status bar and
	''' progress bar through it, so OnClick fails if OnCreate did not receive an IMxApplication.
	''' </summary>
	Private m_pApp As IApplication
	Private m_pMXDoc As IMxDocument
	Private m_pMap As IMap
	Private GeoRasNetConfig As GeoRasNetConfig
	''' <summary>
	''' Assigned in OnClick. ExtractNValuesWk starts its edit session through this editor and stops
	''' it on both the success and error paths.
	''' </summary>
	Private m_pEditor As IEditor
	''' <summary>
	''' Filled in OnClick and read by ExtractNValuesWp, which hands it to the dialog and to the
	''' parameter list.
	''' </summary>
	Private m_sHelpTopic As String
	''' <summary>
	''' Error text composed in the cleanup part of ExtractNValuesWk. ExtractNValuesWp shows it when
	''' the worker returns a nonzero code other than 20000.
	''' </summary>
	Private m_err As String
	Private m_lErr As Integer
	Private m_ApConfig As ApConfig

#Region "Template code (do not change/remove)"
    ''' <summary>
    ''' Runs during COM registration so the command is listed among ArcMap commands.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Overloads Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Overloads Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Constructor"
	Public Sub New()
		MyBase.New()
		
		Try
            ' These base-class fields control how the command appears in ArcMap's customize dialog
            ' and toolbars. m_category groups it with the other GeoRasNet commands.
            m_caption = "Extract N Values"
            m_category = "GeoRasNet"
            m_message = "Extract N Values"
            m_toolTip = "Extract N Values"
            m_name = "Extract N Values"
            m_helpID = 24

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try

	End Sub
#End Region

#Region "Overridden Class Methods"

	''' <summary>
	''' Keeps the hook only when it is an ArcMap application; for any other host m_pApp stays
	''' Nothing. Failures are reported rather than thrown, so ArcMap still finishes loading.
	''' </summary>
	Public Overrides Sub OnCreate(ByVal hook As Object)
		Try
			'==========================================================
			'ApFramework Code that stores the hook to ArcMap
			If TypeOf hook Is IMxApplication Then
			m_pApp = hook
			m_pMXDoc = m_pApp.Document

            ' Configuration is loaded here and again on each click, so a later change to the
            ' configuration file is picked up when the command runs.
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
			End If

		Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
		Finally
			

		End Try
	End Sub
	''' <summary>
	''' Prepares the document, configuration and editor, then runs the extraction in interactive
	''' mode. Any exception ends the command with a warning message.
	''' </summary>
	Public Overrides Sub OnClick()

        Try
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            ' The document and focus map are read fresh on each click, so the map active at that
            ' moment is used.
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' Stops unless the document has been saved; IsDocumentSaved shows the prompt text
            ' passed here.
            If Not (apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)) Then Exit Sub

            m_pEditor = ApConfigWork.Editor

            ' Retries the configuration load when the first attempt above did not set
            ' g_bXmlLoaded.
            If Not GeoRasNetConfig.g_bXmlLoaded Then
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            ' Without the framework manager neither the help lookup nor the layer dialog can run,
            ' so the command ends quietly.
            If pApProgMgr Is Nothing Then Exit Sub

            ' Reads the help topic configured for the ExtractNValues function under this
            ' configuration node.
            m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "ExtractNValues", pApProgMgr.GetResString(CType(102, ApConfigWork.ApKeyConstants)), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)  'help topic defaults to control caption

            ' An open edit session is closed first because ExtractNValuesWk starts its own session
            ' on the land-use workspace. The user's answer decides whether pending edits are kept.
            If (m_pEditor.EditState = esriEditState.esriStateEditing) Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Extract Manning's N") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Zero selects interactive mode, so the wrapper reports success and failure in message
            ' boxes.
            Call ExtractNValuesWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled. Whether the framework and layers are ready is checked only when the
            ' command runs.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Collects the inputs through the framework dialog and runs the worker. A nonzero isilent
    ''' suppresses only the success and failure messages after the worker returns. Problems found
    ''' while gathering layers are still shown. Runtime errors jump to L0.
    ''' </summary>
    Private Sub ExtractNValuesWp(ByVal isilent As Integer)
        On Error GoTo L0

        If pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        Dim sErrReturn As String
        Dim List As dCollection

        Dim cLayers As ApLayers
        ' These comma lists are parallel: position k of every list describes the same input, in
        ' the order LandUse, LUManning, XSCutLines, Manning. Editing one list without the others
        ' shifts the meaning of every later slot.
        Dim layerNames As String = "LandUse,LUManning,XSCutLines,Manning"
        Dim lyrIndexes As String = "1,1,1,0"
        Dim apTypes As String
        Dim lyrTypes As String = "0,0,0,8"
        apTypes = "0,10,0,10"
        Dim numFlds As String = "4,7,3,7"
        Dim SQLstrs As String = ""
        Dim bOLap As String = "False,True,False,True"
        ' The worker fetches layers by these tag names, so they must match the strings used in
        ' GetApLayerByTagName.
        Dim tagNames As String = "LandUse,LUManning,XSCutLines,Manning"
        Dim lyrNames As String = "Land Use,LUManning,XS Cut Lines,XS Manning Table"
        Dim lyrAPtypes As String = "LandUse,LUManning,XSCutLines,Manning"

        Dim fParams As ArrayList
        Dim hParams As ArrayList = MiscUtil.Layers2ArrayList(layerNames,
                                lyrIndexes,
                                lyrTypes,
                                apTypes,
                                numFlds,
                                SQLstrs,
                                bOLap,
                                tagNames,
                                lyrNames, lyrAPtypes)

        Dim frmParams As Collection
        Dim sTitle As String = "Extract N Values"
        Dim sMapName As String = pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap)
        Dim sSilent As String = CStr(0)
        ' Dialog settings: title, help file and topic, silent flag, the focus map's name and the
        ' configuration node.
        fParams = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic,
                                sSilent, sMapName, ApConfig.ConfigNodeName(""))

        ' Each string describes one required field as a layer tag, a field tag, and further
        ' comma-separated settings read by GetApLayersByWrapper. The worker later finds these
        ' fields by the tag names HydroID, N_Value, XS2DID and Fraction.
        frmParams = New Collection
        With frmParams
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("LUManning, N_Value, 1, 2, 5, 3, 1, N_Value, N_Value, Manning Coefficient")
            .Add("Manning, XS2DID, 0, 1, 8, 0, 0, XS2DID, XS2DID, XS2DID")
            .Add("Manning, Fraction, 0, 2, 7, 5, 0, Fraction, Fraction, Fraction")
            .Add("Manning, N_Value, 0, 2, 5, 3, 0, N_Value, N_Value, Manning Coefficient")
        End With

        ' The form is shown through GetApLayersByWrapper and is also stored in the hashtable under
        ' CustomForm. That lets the worker read the option and field choices the user made.
        Dim m_XSManning As frmXSManning
        m_XSManning = New frmXSManning()
        Dim pApParam As New dCollection()


        m_XSManning.FormHelpFileName = GeoRasNetConfig.g_sHelpFileName
        m_XSManning.FormHelpTopic = m_sHelpTopic
        Dim pHashtable As New Hashtable

        Call pHashtable.Add("CustomForm", m_XSManning)


        ' Item 0 of the returned collection is the chosen ApLayers, and item 1 carries an error
        ' object when layers could not be gathered. Nothing means the call itself failed.
        List = MiscUtil.GetApLayersByWrapper(pApProgMgr, hParams, fParams, frmParams, m_XSManning, pApParam)

        If List Is Nothing Then
            sErrReturn = "Problem with input themes.  Operation cancelled!"
            GoTo ErrHandler
        End If
        cLayers = List.GetValue(0)

        ' An error whose message is 20000 is not shown, which matches how the worker uses 20000
        ' for a cancel.
        If cLayers Is Nothing Then
            sErrReturn = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = List.GetValue(1)
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                    Dim sDummy As String
                    sDummy = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sDummy + " " + sErrReturn, MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
            Exit Sub
        End If

        Dim Val As Integer
        Val = ExtractNValuesWk(pApProgMgr, cLayers, sTitle, pHashtable)


        ' 20000 means the user cancelled or a field check already showed its own message, so
        ' nothing more is reported.
        If Val = 20000 Then
            Exit Sub
        End If

        If isilent <> 0 Then
            Exit Sub
        End If

        ' On a nonzero code other than 20000, m_err holds the text composed in the worker's
        ' cleanup.
        If Val = 0 Then   'successfully completed
            MsgBox("N values extracted successfully!", MsgBoxStyle.OkOnly, sTitle)
            Exit Sub
        Else
            MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)
            Exit Sub
        End If
        Exit Sub
' Reached only by GoTo. It records the error with the framework handler and then falls into L0 to
' show it.
ErrHandler:

        GeoRasNetConfig.ApErrorHandler(20001, "Manning", sErrReturn)
' Also the target for runtime errors. If an application error is recorded and it is not the 20000
' marker, only Err.Description is shown. With no recorded error, the number and description are
' shown.
L0:

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim sDummy As String
                sDummy = Err.Description
                MsgBox(sDummy, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If

        Exit Sub

    End Sub


    ''' <summary>
    ''' Runs the extraction and returns 0 on success, 20000 on cancel or a failed land-use field
    ''' lookup, and otherwise the current Err.Number. Checked failures go to L0, which records
    ''' sErrMsg and falls into L1. Runtime errors go straight to L1, which releases cursors, hides
    ''' progress, stops editing without saving and fills m_err.
    ''' </summary>
    Private Function ExtractNValuesWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal pHashtable As Hashtable) As Integer
        On Error GoTo L1
        ' The form saved by ExtractNValuesWp. Its option buttons decide whether n values come from
        ' the LUManning table or from a land-use field.
        Dim m_XSManning As frmXSManning = pHashtable("CustomForm")

        Dim i As Integer
        Dim m_pMouseCursor As IMouseCursor
        Dim sErrMsg As String
        Dim Val As Integer
        Dim iIndex As Integer
        Dim iIndex2 As Integer
        Dim j As Integer
        Dim J2 As Integer
        Dim k As Integer

        ' The wait cursor is set only when debugging is off, so the cursor object exists only in
        ' that case.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            m_pMouseCursor = New MouseCursor
        End If

        ' A missing or empty layer set gives code 20003 and ends before any editing starts.
        If cApLayers Is Nothing Then
            Val = 20003
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GoTo L0
        End If

        If cApLayers.Count = 0 Then
            Val = 20003
            sErrMsg = "Problem with input layers,Operation cancelled!"
            GoTo L0
        End If


        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            Call m_pMouseCursor.SetCursor(2)
        End If

        m_pApp.StatusBar.Message(0) = "Extracting n values..."

        'read input layers
        Dim pApLayer As ApLayer
        ' Tag names match the tagNames list in ExtractNValuesWp.
        pApLayer = cApLayers.GetApLayerByTagName("LandUse")
        Dim pFtrLayerLandUse As IFeatureLayer
        pFtrLayerLandUse = pApLayer.pLayer
        Dim pFtrCls As IFeatureClass
        pFtrCls = pFtrLayerLandUse.FeatureClass
        Dim pTblLU As ITable
        pTblLU = pFtrCls

        Dim pApLayerXS As ApLayer
        pApLayerXS = cApLayers.GetApLayerByTagName("XSCutLines")
        Dim pFtrLayerXS As IFeatureLayer
        pFtrLayerXS = pApLayerXS.pLayer

        Dim pFtrClsXS As IFeatureClass
        pFtrClsXS = pFtrLayerXS.FeatureClass
        ' An empty cut-line class is rejected before any editing starts.
        If pFtrClsXS.FeatureCount(Nothing) = 0 Then
            Val = 20003
            sErrMsg = "XSCutLine layer has no features."
            GoTo L0
        End If

        Dim pTblXS As ITable
        pTblXS = pFtrClsXS
        Dim pApFld As ApField

        Dim pMaTab As ITable
        Dim pApLayerMannLookup As ApLayer
        Dim pApLayerMann As ApLayer
        Dim sLUFieldName As String
        Dim pApFldNValueLookup As ApField

        ' The lookup table and its N_Value field are read only when the table option is chosen.
        ' With the field option they stay Nothing and are never used.
        If m_XSManning.optLUManTab.Checked Then
            pApLayerMannLookup = cApLayers.GetApLayerByTagName("LUManning")
            pMaTab = pApLayerMannLookup.pTable
        End If


        pApLayerMann = cApLayers.GetApLayerByTagName("Manning")
        Dim pMaTabMann As ITable
        pMaTabMann = pApLayerMann.pTable

        If m_XSManning.optLUManTab.Checked Then
            pApFldNValueLookup = pApLayerMannLookup.Fields.GetApFieldByTagName("N_Value")
        End If

        Dim pApFldHydroID As ApField
        pApFldHydroID = pApLayerXS.Fields.GetApFieldByTagName("HydroID")

        Dim pApFldXS2DID As ApField
        Dim pApFldFraction As ApField
        Dim pApFldNValue As ApField

        pApFldXS2DID = pApLayerMann.Fields.GetApFieldByTagName("XS2DID")
        pApFldFraction = pApLayerMann.Fields.GetApFieldByTagName("Fraction")
        pApFldNValue = pApLayerMann.Fields.GetApFieldByTagName("N_Value")

        Dim iXS2DID As Integer
        Dim iFraction As Integer
        Dim iNValue As Integer

        ' Column positions in the Manning output table, found by the names the user mapped to each
        ' tag.
        iXS2DID = pMaTabMann.FindField(pApFldXS2DID.Name)
        iFraction = pMaTabMann.FindField(pApFldFraction.Name)
        iNValue = pMaTabMann.FindField(pApFldNValue.Name)

        Dim iLandUse As Integer
        Dim iLUCodeLookup As Integer
        Dim inValueLookup As Integer
        ' The land-use field chosen on the form is kept in shared configuration. The relationship
        ' below keys both tables on this same name.
        sLUFieldName = m_XSManning.cboLanduseField.Text
        GeoRasNetConfig.g_sLUFieldName = sLUFieldName

        iLandUse = pFtrCls.FindField(sLUFieldName)
        If m_XSManning.optLUManTab.Checked Then
            ' Both checks run before StartEditing, so returning here leaves no edit session
            ' open. The field chosen on the form must exist under the same name in both the
            ' land-use layer and the LUManning table.
            If (iLandUse < 0) Then
                MsgBox("Failed to find landuse field " & sLUFieldName & " in landuse layer", MsgBoxStyle.OkOnly, "TelnoVik")
                Return (20000)
            End If
            iLUCodeLookup = pMaTab.FindField(GeoRasNetConfig.g_sLUFieldName)
            If (iLUCodeLookup < 0) Then
                MsgBox("Failed to find landuse field " & sLUFieldName & " in LUManning table", MsgBoxStyle.OkOnly, "TelnoVik")
                Return (20000)
            End If
            inValueLookup = pMaTab.FindField(pApFldNValueLookup.Name)
        End If

        Dim iLUFldIndex As Integer

        ' With the field option, the n value is read straight from this land-use field. FindField
        ' returns -1 when the name is absent.
        If m_XSManning.optLandUseField.Checked Then iLUFldIndex = pFtrCls.FindField(Trim(m_XSManning.cboFields.Text))
        Dim iHydroID As Integer
        iHydroID = pFtrClsXS.FindField(pApFldHydroID.Name)

        Dim pDataset As IDataset
        pDataset = pFtrCls
        Dim pWorksp As IWorkspace
        pWorksp = pDataset.Workspace
        ' Editing starts on the land-use layer's workspace. It is saved after a successful run and
        ' stopped without saving in L1.
        m_pEditor.StartEditing(pWorksp)

        ' Create the relationship class
        Dim pMemRelFact As IMemoryRelationshipClassFactory
        Dim rel As IRelationshipClass
        If m_XSManning.optLUManTab.Checked Then
            Dim sLUName As String
            sLUName = GeoRasNetConfig.g_sLUFieldName
            If Not pMaTab Is Nothing Then
                pMemRelFact = New MemoryRelationshipClassFactory
                ' A one-to-many in-memory relationship from the lookup table to the land-use
                ' features, keyed on the chosen field in both. It lets each land-use polygon fetch
                ' its lookup rows. Displaying it on the layer adds a left outer join to the layer.
                rel = pMemRelFact.Open("Test", pMaTab, sLUName, pTblLU, sLUName, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToMany)
                Dim pDispRelClass As IDisplayRelationshipClass
                pDispRelClass = pFtrLayerLandUse
                Call pDispRelClass.DisplayRelationshipClass(rel, esriJoinType.esriLeftOuterJoin)
            End If
        End If

        Dim pTrackCancel As ITrackCancel
        ' Checked once per cut line. When it reports a stop, the run ends with code 20000.
        pTrackCancel = New CancelTracker

        Dim m_pStatusBar As IStatusBar
        Dim m_Step As IStepProgressor

        m_pStatusBar = m_pApp.StatusBar
        m_Step = m_pStatusBar.ProgressBar
        m_Step.Show()

        'If save edits is answered "no", the selected XSs are still processed as if all XSs are selected
        Dim pFtrSelection As IFeatureSelection
        pFtrSelection = pFtrLayerXS
        Dim pSelSet As ISelectionSet
        pSelSet = pFtrSelection.SelectionSet

        Dim pFtrCursorLandUse As IFeatureCursor 'ICursor
        Dim pFtrLyrCursor As ICursor
        Dim pFtrCursorXS As IFeatureCursor '  As ICursor
        Dim fCntXS As Integer

        ' The cursor source and the progress range both follow the selection. For example, 3
        ' selected lines give a range of 0 to 3, advanced one step per line.
        If pSelSet.Count > 0 Then
            pSelSet.Search(Nothing, False, pFtrLyrCursor)
            pFtrCursorXS = pFtrLyrCursor
            fCntXS = pSelSet.Count
        Else
            pFtrCursorXS = pFtrClsXS.Search(Nothing, False)
            fCntXS = pFtrClsXS.FeatureCount(Nothing)
        End If

        If fCntXS > 0 Then
            m_Step.MaxRange = fCntXS
            m_Step.MinRange = 0
            m_Step.Message = "Creating Manning table..."
            m_Step.StepValue = 1
            m_Step.Position = 0
        End If

        Dim pFtrXs As IFeature
        Dim pFtrLU As IFeature
        ' Outer loop: each cut line is handled completely, and the Manning rows are written,
        ' before the next line is fetched.
        pFtrXs = pFtrCursorXS.NextFeature

        Dim pColFtr As New Collection
        Dim nRecCount As Integer
        nRecCount = 0
        While Not pFtrXs Is Nothing
            If Not pTrackCancel.Continue() Then
                Val = 20000
                sErrMsg = "Operation cancelled by the user!"
                GoTo L0
            End If
            nRecCount = nRecCount + 1
            m_Step.Step()
            m_Step.Message = "Adding row to Manning table " & nRecCount & " ... Hit Esc to Cancel"

            Dim lHydroID As Integer
            lHydroID = CInt(pFtrXs.Value(iHydroID))

            Dim pSpatFilter As ISpatialFilter
            Dim dSumWt As Double

            ' First pass: every land-use polygon touching this cut line is collected. The cursor
            ' is released before geometry work starts.
            pSpatFilter = New SpatialFilter
            With pSpatFilter
                .Geometry = pFtrXs.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            pFtrCursorLandUse = pFtrCls.Search(pSpatFilter, False)
            pColFtr = New Collection

            pFtrLU = pFtrCursorLandUse.NextFeature()
            While Not pFtrLU Is Nothing
                pColFtr.Add(pFtrLU)
                pFtrLU = pFtrCursorLandUse.NextFeature()
            End While

            If Not pFtrCursorLandUse Is Nothing Then
                MiscUtil.ReleaseComObject(pFtrCursorLandUse)
                pFtrCursorLandUse = Nothing
            End If

            'ref: http://support.esri.com/index.cfm?fa=knowledgebase.techarticles.articleShow&d=26636
            'How to create, reset, and update events in a table from a related table's data (9.3, Geodatabase)

            Dim pColDstPt As New dCollection
            Dim pPointXS As IPoint
            Dim pCurve As ICurve
            Dim pLandUseCurve As ICurve
            Dim pPoint As IPoint
            Dim pLocalGeom1 As ITopologicalOperator2

            Dim pBasePoint As IPoint
            Dim pGeomColl As IGeometryCollection

            Dim pCnt As Integer
            Dim avgN As Double
            Dim n As Integer
            Dim pRow As IRow

            Dim fLength As Double
            Dim dist As Double
            Dim dFraction As Double
            Dim a0 As Double
            Dim a1 As Double
            Dim fLengthBT As Double
            Dim bSucc As Boolean

            pPointXS = New esriGeometry.Point  'pnt has to be reused to get query point
            pCurve = pFtrXs.Shape
            fLength = pCurve.Length
            pCurve.QueryToPoint(pPointXS)
            ' Each end point's distance is measured along the line without extension and not as a
            ' ratio. So the to-end gives the full length and the from-end gives 0. Each is stored
            ' keyed by that distance as a string.
            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointXS, False, pPoint, dist, dFraction, bSucc)
            pColDstPt.Add(pPointXS, CStr(dist))

            pCurve.QueryFromPoint(pPointXS)
            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointXS, False, pPoint, dist, dFraction, bSucc)
            pColDstPt.Add(pPointXS, CStr(dist))

            ' Each polygon is simplified and snapped, and a copy of the line is snapped too. The
            ' 0-dimension intersection then returns the points where the line crosses that
            ' polygon, and each point's distance along the line is added.
            For Each pFtrLU In pColFtr
                pLocalGeom1 = pFtrLU.Shape
                pLocalGeom1.IsKnownSimple = False
                pLocalGeom1.Simplify()
                Dim pPolygon As IPolygon
                pPolygon = pLocalGeom1
                pPolygon.SnapToSpatialReference()

                Dim pLocalGeom2 As IGeometry
                pLocalGeom2 = pFtrXs.ShapeCopy
                pLocalGeom2.SnapToSpatialReference()
                pGeomColl = pLocalGeom1.Intersect(pLocalGeom2, esriGeometryDimension.esriGeometry0Dimension)
                For j = 0 To pGeomColl.GeometryCount - 1
                    pBasePoint = pGeomColl.Geometry(j)
                    pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pBasePoint, False, pPoint, dist, dFraction, bSucc)
                    pColDstPt.Add(pBasePoint, CStr(dist))
                Next
            Next

            ' The count is the two end points plus every crossing found, so it is at least 2.
            pCnt = pColDstPt.Count

            Dim dArrK() As Double
            ReDim dArrK(pCnt - 1)
            Dim nArrLine() As Integer
            ReDim nArrLine(pCnt - 1)

            Dim oKey As Object
            Dim idx As Integer
            idx = 0
            dist = -1
            ' Keys are read back as doubles. nArrLine records each entry's 1-based position so the
            ' sort carries it along and the points can be fetched in distance order.
            For Each oKey In pColDstPt.ReturnKeys
                dArrK(idx) = CDbl(oKey)
                nArrLine(idx) = idx + 1
                idx = idx + 1
            Next

            SortAsc(dArrK, nArrLine, pCnt)

            Dim pColPoint As New Collection
            For idx = 0 To pCnt - 1
                pColPoint.Add(pColDstPt.ReturnValues(nArrLine(idx)))
            Next

            Dim fPos0 As Double
            Dim fPos1 As Double
            Dim OID As Integer
            Dim OIDPrev As Integer
            dFraction = 0#
            OIDPrev = 0
            ' Consecutive sorted distances bound a piece of line. On a 100-unit line with
            ' crossings at 40, 40.05 and 70, the sorted list is 0, 40, 40.05, 70, 100. That gives
            ' pieces with midpoints 20, 55.025 and 85; the 0.05 piece is skipped by the 0.1
            ' threshold.
            For idx = 1 To pColPoint.Count - 1
                fPos0 = dArrK(idx - 1)
                fPos1 = dArrK(idx)
                If (fPos1 - fPos0) > 0.1 Then
                    dist = (fPos0 + fPos1) / 2#
                    pBasePoint = New esriGeometry.Point
                    ' The piece's midpoint is located on the line and used to find the land-use
                    ' polygon it lies within. A midpoint outside every polygon adds no row.
                    pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, dist, False, pBasePoint)
                    pSpatFilter = New SpatialFilter
                    With pSpatFilter
                        .Geometry = pBasePoint
                        .GeometryField = "SHAPE"
                        .SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                    End With
                    fCntXS = pFtrCls.FeatureCount(pSpatFilter)

                    If fCntXS > 0 Then
                        pFtrCursorLandUse = pFtrCls.Search(pSpatFilter, False)
                        ' Only the first matching polygon is used, and its cursor is released at
                        ' once.
                        pFtrLU = pFtrCursorLandUse.NextFeature()
                        If Not pFtrCursorLandUse Is Nothing Then
                            MiscUtil.ReleaseComObject(pFtrCursorLandUse)
                            pFtrCursorLandUse = Nothing
                        End If

                        If pFtrLU Is Nothing Then
                            sErrMsg = "Land Use layer's extent is deficient!" & vbLf & "Check XS cutline feature OID: " & pFtrXs.OID
                            Val = 20003
                            GoTo L0
                        End If

                        OID = pFtrLU.OID

                        ' Lookup option: the first row related to the polygon supplies the n
                        ' value. A missing related row or a null value ends the run with code
                        ' 20003.
                        If m_XSManning.optLUManTab.Checked Then
                            Dim RltdRows As ISet = rel.GetObjectsRelatedToObject(pFtrLU)
                            RltdRows.Reset()
                            pRow = RltdRows.Next

                            If pRow Is Nothing Then
                                Val = 20003
                                sErrMsg = vbCrLf & "N_Value attribute is not found for landuse feature OID = " & pFtrLU.OID
                                GoTo L0
                            End If

                            If MiscUtil.IsDataNull(pRow, inValueLookup) Then
                                Val = 20003
                                sErrMsg = vbCrLf & "N_Value attribute is not found for LU-Manning OID = " & pRow.OID
                                GoTo L0
                            End If

                            avgN = pRow.Value(inValueLookup)
                        Else
                            ' Field option: the n value comes directly from the polygon's field
                            ' chosen on the form.
                            pRow = pFtrLU
                            avgN = pRow.Value(iLUFldIndex)
                        End If

                        ' A row is written only when the polygon differs from the previous
                        ' piece's, so adjacent pieces in one polygon merge. In the example, if
                        ' 55.025 and 85 fall in the same polygon, rows are written at fractions 0
                        ' and 0.4005 only. OIDPrev restarts at 0 for each line.
                        If OID <> OIDPrev Then
                            pRow = pMaTabMann.CreateRow
                            pRow.Value(iXS2DID) = pFtrXs.Value(iHydroID)
                            ' The fraction is the start of the piece over the line length, for
                            ' example 40.05 / 100 = 0.4005.
                            pRow.Value(iFraction) = (dArrK(idx - 1) / fLength)
                            pRow.Value(iNValue) = avgN
                            pRow.Store()

                        End If
                        dFraction = avgN
                        OIDPrev = OID
                    End If ' check there is feature under the distypoints
                End If
                ' Releases any land-use cursor left from this piece before the next one opens
                ' another.
                If Not pFtrCursorLandUse Is Nothing Then
                    MiscUtil.ReleaseComObject(pFtrCursorLandUse)
                    pFtrCursorLandUse = Nothing
                End If
            Next

            If Not pFtrCursorLandUse Is Nothing Then
                MiscUtil.ReleaseComObject(pFtrCursorLandUse)
                pFtrCursorLandUse = Nothing
            End If
            ' Advances to the next cut line; Nothing ends the loop.
            pFtrXs = pFtrCursorXS.NextFeature()
        End While

        If Not pFtrCursorLandUse Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursorLandUse)
            pFtrCursorLandUse = Nothing
        End If
        If Not pFtrCursorXS Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursorXS)
            pFtrCursorXS = Nothing
        End If

        ' Success path: edits are saved, and Err.Number is returned, which is 0 when no error
        ' arose.
        If Not m_pEditor.EditState = esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(True)
        End If
        ExtractNValuesWk = Err.Number

        m_Step.Hide()
        Exit Function
' Reached by GoTo for checked failures. It records sErrMsg with the framework handler, then falls
' into the shared cleanup.
L0:
        GeoRasNetConfig.ApErrorHandler(20001, "ExtractNValuesWk", sErrMsg)
L1:

        If Not pFtrCursorLandUse Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursorLandUse)
            pFtrCursorLandUse = Nothing
        End If
        If Not pFtrCursorXS Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursorXS)
            pFtrCursorXS = Nothing
        End If

        ' A cancel keeps 20000 so the wrapper stays silent. Every other path returns Err.Number.
        If Val = 20000 Then
            ExtractNValuesWk = Val
        Else
            ExtractNValuesWk = Err.Number
        End If

        If Not m_Step Is Nothing Then m_Step.Hide()

        ' Any open session is stopped without saving, so edits made in this run are not kept.
        If Not m_pEditor.EditState = esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If

        ' Builds the text ExtractNValuesWp shows. A recorded 20000 error leaves m_err unchanged
        ' here.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim sDummy As String
                sDummy = Err.Description
                m_err = sDummy
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
        ' This error number is reported as a topological failure caused by non-simple geometry. It
        ' names the OIDs of the last land-use and cut-line features handled so the shapes can be
        ' found. For other errors, the OIDs are appended to the message when both features are
        ' known.
        If Err.Number = -2147220968 AndAlso Not pFtrLU Is Nothing AndAlso Not pFtrXs Is Nothing Then
            m_err = "Topological operation failed due to non-simple geometries of following features:" & vbLf & _
                    "Landuse feautre OID " & pFtrLU.OID & vbLf & _
                    "XS feature OID " & pFtrXs.OID
        ElseIf Not pFtrLU Is Nothing AndAlso Not pFtrXs Is Nothing Then
            m_err = m_err & vbLf & "Operation failed on geometries of following features: " & vbLf & _
                    "Landuse feautre OID " & pFtrLU.OID & vbLf & _
                    "XS feature OID " & pFtrXs.OID & vbLf & _
                    "Err.Number " & CStr(Err.Number)
        End If

    End Function

    ''' <summary>
    ''' Performs the same extraction as ExtractNValuesWk with three differences. With the lookup
    ''' option, the relationship keys the lookup table on its LUCode field. A missing polygon or a
    ''' null n value returns code 20000 instead of 20003. The error text always names the last
    ''' land-use and cut-line features.
    ''' </summary>
    Private Function ExtractNValuesWk_OLD(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal pHashtable As Hashtable) As Integer
        On Error GoTo L1
        Dim m_XSManning As frmXSManning = pHashtable("CustomForm")

        Dim i As Integer
        Dim m_pMouseCursor As IMouseCursor
        Dim sErrMsg As String
        Dim Val As Integer
        Dim iIndex As Integer
        Dim iIndex2 As Integer
        Dim j As Integer
        Dim J2 As Integer
        Dim k As Integer

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            m_pMouseCursor = New MouseCursor
        End If

        If cApLayers Is Nothing Then
            Val = 20003
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GoTo L0
        End If

        If cApLayers.Count = 0 Then
            Val = 20003
            sErrMsg = "Problem with input layers,Operation cancelled!"
            GoTo L0
        End If


        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            Call m_pMouseCursor.SetCursor(2)
        End If

        m_pApp.StatusBar.Message(0) = "Extracting n values..."

        'read input layers
        Dim pApLayer As ApLayer
        pApLayer = cApLayers.GetApLayerByTagName("LandUse")
        Dim pFtrLayerLandUse As IFeatureLayer
        pFtrLayerLandUse = pApLayer.pLayer
        Dim pFtrCls As IFeatureClass
        pFtrCls = pFtrLayerLandUse.FeatureClass
        Dim pTblLU As ITable
        pTblLU = pFtrCls

        Dim pApLayerXS As ApLayer
        pApLayerXS = cApLayers.GetApLayerByTagName("XSCutLines")
        Dim pFtrLayerXS As IFeatureLayer
        pFtrLayerXS = pApLayerXS.pLayer

        Dim pFtrClsXS As IFeatureClass
        pFtrClsXS = pFtrLayerXS.FeatureClass
        If pFtrClsXS.FeatureCount(Nothing) = 0 Then
            Val = 20003
            sErrMsg = "XSCutLine layer has no features."
            GoTo L0
        End If

        Dim pTblXS As ITable
        pTblXS = pFtrClsXS
        Dim pApFld As ApField

        Dim pMaTab As ITable
        Dim pApLayerMannLookup As ApLayer
        Dim pApLayerMann As ApLayer
        Dim pApFldLUCode As ApField
        Dim pApFldNValue As ApField

        If m_XSManning.optLUManTab.Checked Then
            pApLayerMannLookup = cApLayers.GetApLayerByTagName("LUManning")
            pMaTab = pApLayerMannLookup.pTable
        End If


        pApLayerMann = cApLayers.GetApLayerByTagName("Manning")
        Dim pMaTabMann As ITable
        pMaTabMann = pApLayerMann.pTable

        If m_XSManning.optLUManTab.Checked Then
            ' The lookup table's LUCode and N_Value fields are found by tag and used as
            ' relationship key and value source.
            pApFldLUCode = pApLayerMannLookup.Fields.GetApFieldByTagName("LUCode")
            pApFldNValue = pApLayerMannLookup.Fields.GetApFieldByTagName("N_Value")
        End If

        Dim pApFldHydroID As ApField
        pApFldHydroID = pApLayerXS.Fields.GetApFieldByTagName("HydroID")

        Dim pApFldXS2DID As ApField
        Dim pApFldFraction As ApField
        Dim pApFldNValueMann As ApField

        pApFldXS2DID = pApLayerMann.Fields.GetApFieldByTagName("XS2DID")
        pApFldFraction = pApLayerMann.Fields.GetApFieldByTagName("Fraction")
        pApFldNValueMann = pApLayerMann.Fields.GetApFieldByTagName("N_Value")

        Dim iXS2DID As Integer
        Dim iFraction As Integer
        Dim iNValue As Integer

        iXS2DID = pMaTabMann.FindField(pApFldXS2DID.Name)
        iFraction = pMaTabMann.FindField(pApFldFraction.Name)
        iNValue = pMaTabMann.FindField(pApFldNValueMann.Name)

        Dim iLUCode As Integer
        Dim iNValueLU As Integer

        If m_XSManning.optLUManTab.Checked Then
            iLUCode = pMaTab.FindField(pApFldLUCode.Name)
            iNValueLU = pMaTab.FindField(pApFldNValue.Name)
        End If

        Dim iNValFldIndex As Integer
        Dim iLUFldIndex As Integer

        iNValFldIndex = pFtrCls.FindField(pApFld.Name)
        If m_XSManning.optLandUseField.Checked Then iLUFldIndex = pFtrCls.FindField(Trim(m_XSManning.cboFields.Text))
        Dim iHydroID As Integer
        iHydroID = pFtrClsXS.FindField(pApFldHydroID.Name)

        Dim pDataset As IDataset
        pDataset = pFtrCls
        Dim pWorksp As IWorkspace
        pWorksp = pDataset.Workspace
        m_pEditor.StartEditing(pWorksp)

        ' Create the relationship class
        Dim pMemRelFact As IMemoryRelationshipClassFactory
        Dim rel As IRelationshipClass
        If m_XSManning.optLUManTab.Checked Then
            Dim sLUName As String
            sLUName = pApFldLUCode.Name
            If Not pMaTab Is Nothing Then
                pMemRelFact = New MemoryRelationshipClassFactory
                ' The relationship joins the lookup table's LUCode field to the land-use table.
                rel = pMemRelFact.Open("Test", pMaTab, sLUName, pTblLU, pApFld.Name, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToMany)
                Dim pDispRelClass As IDisplayRelationshipClass
                pDispRelClass = pFtrLayerLandUse
                Call pDispRelClass.DisplayRelationshipClass(rel, esriJoinType.esriLeftOuterJoin)
            End If
        End If

        Dim pTrackCancel As ITrackCancel
        pTrackCancel = New CancelTracker

        Dim m_pStatusBar As IStatusBar
        Dim m_Step As IStepProgressor

        m_pStatusBar = m_pApp.StatusBar
        m_Step = m_pStatusBar.ProgressBar
        m_Step.Show()

        'If save edits is answered "no", the selected XSs are still processed as if all XSs are selected
        Dim pFtrSelection As IFeatureSelection
        pFtrSelection = pFtrLayerXS
        Dim pSelSet As ISelectionSet
        pSelSet = pFtrSelection.SelectionSet

        Dim pFtrCursorLandUse As IFeatureCursor 'ICursor
        Dim pFtrLyrCursor As ICursor
        Dim pFtrCursorXS As IFeatureCursor '  As ICursor
        Dim fCntXS As Integer

        If pSelSet.Count > 0 Then
            pSelSet.Search(Nothing, False, pFtrLyrCursor)
            pFtrCursorXS = pFtrLyrCursor
            fCntXS = pSelSet.Count
        Else
            pFtrCursorXS = pFtrClsXS.Search(Nothing, False)
            fCntXS = pFtrClsXS.FeatureCount(Nothing)
        End If

        If fCntXS > 0 Then
            m_Step.MaxRange = fCntXS
            m_Step.MinRange = 0
            m_Step.Message = "Creating Manning table..."
            m_Step.StepValue = 1
            m_Step.Position = 0
        End If

        Dim pFtrXs As IFeature
        Dim pFtrLU As IFeature
        pFtrXs = pFtrCursorXS.NextFeature

        Dim pColFtr As New Collection
        Dim nRecCount As Integer
        nRecCount = 0
        While Not pFtrXs Is Nothing
            If Not pTrackCancel.Continue() Then
                Val = 20000
                sErrMsg = "Operation cancelled by the user!"
                GoTo L0
            End If
            nRecCount = nRecCount + 1
            m_Step.Step()
            m_Step.Message = "Adding row to Manning table " & nRecCount & " ... Hit Esc to Cancel"

            Dim lHydroID As Integer
            lHydroID = CInt(pFtrXs.Value(iHydroID))

            Dim pSpatFilter As ISpatialFilter
            Dim dSumWt As Double

            pSpatFilter = New SpatialFilter
            With pSpatFilter
                .Geometry = pFtrXs.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            pFtrCursorLandUse = pFtrCls.Search(pSpatFilter, False)
            pColFtr = New Collection

            pFtrLU = pFtrCursorLandUse.NextFeature()
            While Not pFtrLU Is Nothing
                pColFtr.Add(pFtrLU)
                pFtrLU = pFtrCursorLandUse.NextFeature()
            End While

            If Not pFtrCursorLandUse Is Nothing Then
                MiscUtil.ReleaseComObject(pFtrCursorLandUse)
                pFtrCursorLandUse = Nothing
            End If

            'ref: http://support.esri.com/index.cfm?fa=knowledgebase.techarticles.articleShow&d=26636
            'How to create, reset, and update events in a table from a related table's data (9.3, Geodatabase)

            Dim pColDstPt As New dCollection
            Dim pPointXS As IPoint
            Dim pCurve As ICurve
            Dim pLandUseCurve As ICurve
            Dim pPoint As IPoint
            Dim pLocalGeom1 As ITopologicalOperator2

            Dim pBasePoint As IPoint
            Dim pGeomColl As IGeometryCollection

            Dim pCnt As Integer
            Dim avgN As Double
            Dim n As Integer
            Dim pRow As IRow

            Dim fLength As Double
            Dim dist As Double
            Dim dFraction As Double
            Dim a0 As Double
            Dim a1 As Double
            Dim fLengthBT As Double
            Dim bSucc As Boolean

            pPointXS = New esriGeometry.Point  'pnt has to be reused to get query point
            pCurve = pFtrXs.Shape
            fLength = pCurve.Length
            pCurve.QueryToPoint(pPointXS)
            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointXS, False, pPoint, dist, dFraction, bSucc)
            pColDstPt.Add(pPointXS, CStr(dist))

            pCurve.QueryFromPoint(pPointXS)
            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointXS, False, pPoint, dist, dFraction, bSucc)
            pColDstPt.Add(pPointXS, CStr(dist))

            For Each pFtrLU In pColFtr
                pLocalGeom1 = pFtrLU.Shape
                pLocalGeom1.IsKnownSimple = False
                pLocalGeom1.Simplify()
                Dim pPolygon As IPolygon
                pPolygon = pLocalGeom1
                pPolygon.SnapToSpatialReference()

                Dim pLocalGeom2 As IGeometry
                pLocalGeom2 = pFtrXs.ShapeCopy
                pLocalGeom2.SnapToSpatialReference()
                pGeomColl = pLocalGeom1.Intersect(pLocalGeom2, esriGeometryDimension.esriGeometry0Dimension)
                For j = 0 To pGeomColl.GeometryCount - 1
                    pBasePoint = pGeomColl.Geometry(j)
                    pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pBasePoint, False, pPoint, dist, dFraction, bSucc)
                    pColDstPt.Add(pBasePoint, CStr(dist))
                Next
            Next

            pCnt = pColDstPt.Count

            Dim dArrK() As Double
            ReDim dArrK(pCnt - 1)
            Dim nArrLine() As Integer
            ReDim nArrLine(pCnt - 1)

            Dim oKey As Object
            Dim idx As Integer
            idx = 0
            dist = -1
            For Each oKey In pColDstPt.ReturnKeys
                dArrK(idx) = CDbl(oKey)
                nArrLine(idx) = idx + 1
                idx = idx + 1
            Next

            SortAsc(dArrK, nArrLine, pCnt)

            Dim pColPoint As New Collection
            For idx = 0 To pCnt - 1
                pColPoint.Add(pColDstPt.ReturnValues(nArrLine(idx)))
            Next

            Dim fPos0 As Double
            Dim fPos1 As Double
            Dim OID As Integer
            Dim OIDPrev As Integer
            dFraction = 0#
            OIDPrev = 0
            For idx = 1 To pColPoint.Count - 1
                fPos0 = dArrK(idx - 1)
                fPos1 = dArrK(idx)
                If (fPos1 - fPos0) > 0.1 Then
                    dist = (fPos0 + fPos1) / 2#
                    pBasePoint = New esriGeometry.Point
                    pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, dist, False, pBasePoint)
                    pSpatFilter = New SpatialFilter
                    With pSpatFilter
                        .Geometry = pBasePoint
                        .GeometryField = "SHAPE"
                        .SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                    End With
                    fCntXS = pFtrCls.FeatureCount(pSpatFilter)

                    If fCntXS > 0 Then
                        pFtrCursorLandUse = pFtrCls.Search(pSpatFilter, False)
                        pFtrLU = pFtrCursorLandUse.NextFeature()
                        If Not pFtrCursorLandUse Is Nothing Then
                            MiscUtil.ReleaseComObject(pFtrCursorLandUse)
                            pFtrCursorLandUse = Nothing
                        End If

                        OID = pFtrLU.OID

                        If pFtrLU Is Nothing Then
                            sErrMsg = "Land Use layer's extent is deficient!" & vbLf & "Check XS cutline feature OID: " & pFtrXs.OID
                            Val = 20000
                            GoTo L0
                        End If

                        If m_XSManning.optLUManTab.Checked Then
                            Dim RltdRows As ISet = rel.GetObjectsRelatedToObject(pFtrLU)
                            RltdRows.Reset()
                            pRow = RltdRows.Next

                            ' Lookup option: the first related row supplies the n value. A null
                            ' value ends the run with code 20000, which the wrapper does not
                            ' report.
                            If MiscUtil.IsDataNull(pRow, iNValueLU) Then
                                Val = 20000
                                sErrMsg = vbCrLf & "N_Value attribute is not found for LU-Manning OID = " & pRow.OID
                                GoTo L0
                            End If

                            avgN = pRow.Value(iNValueLU)
                        Else
                            pRow = pFtrLU
                            avgN = pRow.Value(iLUFldIndex)
                        End If

                        ' Rows are written only when the polygon changes between consecutive
                        ' pieces, with the fraction taken from the piece's start distance.
                        If OID <> OIDPrev Then
                            pRow = pMaTabMann.CreateRow
                            pRow.Value(iXS2DID) = pFtrXs.Value(iHydroID)
                            pRow.Value(iFraction) = (dArrK(idx - 1) / fLength)
                            pRow.Value(iNValue) = avgN
                            pRow.Store()

                        End If
                        dFraction = avgN
                        OIDPrev = OID
                    End If 'fCntXS
                End If 'dist
                If Not pFtrCursorLandUse Is Nothing Then
                    MiscUtil.ReleaseComObject(pFtrCursorLandUse)
                    pFtrCursorLandUse = Nothing
                End If
            Next

            If Not pFtrCursorLandUse Is Nothing Then
                MiscUtil.ReleaseComObject(pFtrCursorLandUse)
                pFtrCursorLandUse = Nothing
            End If
            pFtrXs = pFtrCursorXS.NextFeature()
        End While

        If Not pFtrCursorLandUse Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursorLandUse)
            pFtrCursorLandUse = Nothing
        End If
        If Not pFtrCursorXS Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursorXS)
            pFtrCursorXS = Nothing
        End If

        If Not m_pEditor.EditState = esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(True)
        End If
        ExtractNValuesWk_OLD = Err.Number

        m_Step.Hide()
        Exit Function
L0:
        GeoRasNetConfig.ApErrorHandler(20001, "ExtractNValuesWk", sErrMsg)
L1:

        If Not pFtrCursorLandUse Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursorLandUse)
            pFtrCursorLandUse = Nothing
        End If
        If Not pFtrCursorXS Is Nothing Then
            MiscUtil.ReleaseComObject(pFtrCursorXS)
            pFtrCursorXS = Nothing
        End If

        ' Both the cancel and failure paths return Err.Number here.
        ExtractNValuesWk_OLD = Err.Number

        m_Step.Hide()

        If Not m_pEditor.EditState = esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim sDummy As String
                sDummy = Err.Description
                m_err = sDummy
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
        ' m_err is always replaced with a message naming the last land-use and cut-line feature
        ' OIDs.
        If Err.Number = -2147220968 Then
            m_err = "Topological operation failed due to non-simple geometries of following features:" & vbLf & _
                    "Landuse feautre OID " & pFtrLU.OID & vbLf & _
                    "XS feature OID " & pFtrXs.OID
        Else
            m_err = "Operation failed on geometries of following features: " & vbLf & _
                    "Landuse feautre OID " & pFtrLU.OID & vbLf & _
                    "XS feature OID " & pFtrXs.OID & vbLf & _
                    "Err.Number " & CStr(Err.Number)
        End If

    End Function


    ''' <summary>
    ''' Sorts the first n entries of inValue ascending and swaps SrtIndex in step, so each index
    ''' stays with its value. Arrays passed ByVal still share their elements with the caller, so
    ''' both arrays are reordered in place. Every pair is compared and equal values are never
    ''' swapped. For example, values 100, 0, 40 with indexes 1, 2, 3 become 0, 40, 100 with indexes
    ''' 2, 3, 1.
    ''' </summary>
    Public Sub SortAsc(ByVal inValue() As Double, ByVal SrtIndex() As Integer, ByVal n As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim tmp0 As Double
        Dim tmp1 As Integer

        For i = 0 To n - 1
            For j = i + 1 To n - 1
                If inValue(i) > inValue(j) Then
                    tmp0 = inValue(i)
                    inValue(i) = inValue(j)
                    inValue(j) = tmp0
                    tmp1 = SrtIndex(i)
                    SrtIndex(i) = SrtIndex(j)
                    SrtIndex(j) = tmp1
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns the first standalone table in the map whose Name equals sTableName exactly. If no
    ''' name matches, the last table examined is returned, and a map with no standalone tables gives
    ''' Nothing.
    ''' </summary>
    Private Function GetStandAloneTable(ByVal sTableName As String, ByVal pMap As esriCarto.IMap) As IStandaloneTable
        Dim pStandTabColl As IStandaloneTableCollection
        pStandTabColl = pMap
        Dim pStandAloneTab As IStandaloneTable
        Dim nCnt As Integer

        For nCnt = 0 To pStandTabColl.StandaloneTableCount - 1
            pStandAloneTab = pStandTabColl.StandaloneTable(nCnt)
            If pStandAloneTab.Name = sTableName Then Exit For
        Next
        GetStandAloneTable = pStandAloneTab
    End Function
#End Region
End Class
