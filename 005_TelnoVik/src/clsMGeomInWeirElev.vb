' Registers an ArcMap command that turns the features of a 2D inline structure layer into Z-aware
' features in a 3D layer by draping them on a terrain surface: a TIN, a DEM raster, or a set of
' GRID or TIN tiles listed in a tile index layer. OnClick saves or discards pending edits and then
' calls CalcIWElevationsWp. That method builds the layer and parameter lists for the selection
' form, gets the chosen layers, and hands them to CalcIWElevationsWk for one surface or to
' CalcIWElevationsWk4TerrainTiles for tiles. Both workers share instance state set by Init and by
' themselves: the editor, the unique-ID extension whose events they switch off while writing, the
' 3D output class, and the TIN dataset that PolygonToMultiPatch reads. Each worker copies the 2D
' schema into the 3D class before it opens an edit session, stores one 3D feature per converted
' input, saves the edits and leaves any error text in m_Err for the caller to show.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.APWR.ApFramework

''' <summary>
''' The attribute exposes the class to COM under the three GUID constants below; ArcMap finds the
''' command through that identity once Reg has placed it in the MxCommands category.
''' </summary>
<ComClass(clsMGeomInWeirElev.ClassId, clsMGeomInWeirElev.InterfaceId, clsMGeomInWeirElev.EventsId)> _
Public Class clsMGeomInWeirElev
    Inherits BaseCommand

    ''' <summary>
    ''' Host application, set from the OnCreate hook or by Init; Enabled, OnClick and the workers
    ''' all read it, so one of those two must have run first.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    ''' <summary>
    ''' Never assigned in this class; every use of this name below reaches configuration flags and
    ''' helpers such as initConfig, g_bIsTiledPrePro, g_bIsTINPrePro and ApErrorHandler.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from ApConfigWork.Editor; the workers start and stop their edit session on the
    ''' output workspace through it, and OnClick uses it to close any session that is already open.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Help topic resolved in OnClick and passed to the selection form; it falls back to the
    ''' caption when the configuration gives none.
    ''' </summary>
    Private m_sHelpTopic As String

    ''' <summary>
    ''' Last error text written by a worker's cleanup or by the tile count check; CalcIWElevationsWp
    ''' shows it when a worker returns a nonzero code other than 20000.
    ''' </summary>
    Private m_Err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

    Private m_pLayer As ILayer
    ''' <summary>
    ''' Set by both workers to the 2D inline structure class viewed as a geodataset.
    ''' </summary>
    Private m_pInputGDS As IGeoDataset
    ''' <summary>
    ''' TIN dataset of the current surface, set for a TIN terrain or for each TIN tile;
    ''' PolygonToMultiPatch receives it cast to ITinAdvanced2, so it must be a TIN whenever the
    ''' multipatch path runs.
    ''' </summary>
    Private m_pInputSurfGDS As IGeoDataset
    ''' <summary>
    ''' 3D output class; the workers copy fields into it, check its shape type for multipatch and
    ''' its geometry definition for HasZ.
    ''' </summary>
    Private m_pOutFClass As IFeatureClass

    ''' <summary>
    ''' Unique-ID manager extension found on the editor; when present, its events are switched off
    ''' during conversion and its UniqueIDServer supplies pUIDGen.
    ''' </summary>
    Private m_pUniqueIDExt As ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean
    ''' <summary>
    ''' Generator of new HydroIDs, taken from the extension or, when the extension is absent,
    ''' created from its ProgID with CreateObject.
    ''' </summary>
    Private pUIDGen As ESRI.APWR.ApUniqueIDMgr.ApUIDGen

#Region "GUID"

    ''' <summary>
    ''' The ComClass attribute's class ID: the CLSID the command is registered under.
    ''' </summary>
    Public Const ClassId = "DBCE2609-AD5A-4560-B651-9DC706F8126C"
    ''' <summary>
    ''' Interface and events IDs that complete the COM identity declared by the ComClass attribute.
    ''' </summary>
    Public Const InterfaceId = "15EBE3A4-A672-43E0-9627-D55DFAD2BF23"
    Public Const EventsId = "686AD906-67F8-4DF4-876B-50925516E24A"

#End Region

#Region "COM Registration Function(s)"

    ''' <summary>
    ''' Called during COM registration; adds the class to ArcMap's MxCommands component category so
    ''' that it appears in the Customize dialog.
    ''' </summary>
    <ComRegisterFunctionAttribute()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Called during COM unregistration; removes the class from the MxCommands category.
    ''' </summary>
    <ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

#End Region


    ''' <summary>
    ''' Fills the BaseCommand fields for caption, category, tooltip and help; a failure here only
    ''' raises a message box, so the constructor itself does not throw.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Elevations"
            m_category = "GeoRasNet"
            m_message = "Elevations"
            m_toolTip = "Elevations"
            m_name = "Elevations"
            m_helpID = 36

            m_helpFile = GeoRasNetConfig.g_sHelpFileName

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, _
                   MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub 'New() 


    ''' <summary>
    ''' ArcMap passes the application as the hook; only an IMxApplication hook is stored, so in any
    ''' other host m_pApp stays Nothing and later members that use it go to their error paths.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If TypeOf hook Is IMxApplication Then

                ' The hook passed by the application is the IApplication object
                m_pApp = hook
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)

                ' Loads the command's configuration from the XML file named here; OnClick and Init
                ' repeat this so the settings are present even if this call failed.
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub 'OnCreate()


    ''' <summary>
    ''' Makes sure the document is saved, closes any open edit session and runs the conversion with
    ''' messages shown (isilent 0), then redraws the view.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            'Returns false when the user cancels instead of saving the document.
            Dim lFlag As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved _
                   (m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)

            If lFlag = False Then Exit Sub

            ' The document, map and editor are fetched again after the save prompt, so the worker
            ' below works on the current focus map.
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            m_pEditor = ApConfigWork.Editor

            If Not GeoRasNetConfig.g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If


            ' Without the ApFramework program manager the command returns quietly here, while
            ' CalcIWElevationsWp shows a message for the same case.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam _
                    (ApConfig.ConfigNodeName(""), "InlineStructuresElevations", _
                    ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apGeorasNet_ContextID_Ap39), "", "")

            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))

            ' Any open session is closed first because the workers start their own session on the
            ' output workspace; Yes saves the pending edits, No discards them, and editing stops
            ' either way.
            If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, _
                    "Assign River/ReachID to XS Cutlines") = MsgBoxResult.Yes Then
                    'save edits
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' isilent 0 skips Init, since OnClick has already set the shared state, and lets the
            ' result messages show; the returned code is not needed here.
            Dim iError As Integer = CalcIWElevationsWp(0, m_pApp)

            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        Finally

        End Try

    End Sub 'OnClick()

    ''' <summary>
    ''' Reports the command as enabled when the 3D Analyst extension is found, switching the
    ''' extension on first if it is off; it reports disabled when the extension is not found or any
    ''' call fails.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim bEanbled As Boolean
            Dim pExtConfig As IExtensionConfig

            On Error GoTo ErrHandler
            m_enabled = False
            ' pExtConfig is a new local, so the extension is looked up each time the property is
            ' read.
            If pExtConfig Is Nothing Then
                pExtConfig = CType(m_pApp.FindExtensionByName("3D Analyst"), IExtensionConfig)
            End If
            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    Return True
                Else
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    Return True
                End If
            Else
                Return bEanbled
            End If

ErrHandler:
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Sets the shared application, document, focus map and editor from a hook and loads the
    ''' configuration if it is not loaded yet; the workers call it first, and CalcIWElevationsWp
    ''' calls it in silent mode. Errors end it with a message box showing the number and
    ''' description.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)

        On Error GoTo ErrHandler

        m_pApp = hook

        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor

        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        Exit Sub

ErrHandler:
        MsgBox("" & Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Builds the inputs for the layer selection form, shows the form, and runs the worker that
    ''' matches the terrain kind. isilent 1 calls Init with pApp and suppresses the result messages.
    ''' The return value is the worker's code: 0 for success, 20000 for a user cancel, -99 when the
    ''' tile worker left features unconverted, or another error number.
    ''' </summary>
    Public Function CalcIWElevationsWp _
      (ByVal isilent As Integer, ByVal pApp As IApplication) As Integer

        On Error GoTo errHandler

        If isilent = 1 Then
            Init(pApp)
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Runs before g_bIsTiledPrePro and g_bIsTINPrePro are read, because those two flags choose
        ' among the three layer sets below.
        Call MiscUtil.GetPreProTerrainOptions()

        Dim lErr As Integer

        '* Layers and other parameters, comma separated lists
        Dim iapLayerStr As String, iapFieldStr As String, iapFieldTypeStr As String
        Dim iapFieldLenStr As String, iapFieldPrecStr As String
        Dim iapFieldDefValStr As String, iapFieldNullAllowStr As String, iapFieldAllowValStr As String
        Dim iapParamValueStr As String
        Dim label2DisplayStr As String

        ' The comma-separated lists run in parallel, one entry per layer in the same order: the 2D
        ' inline structures, then the terrain (TIN, DEM or tile index), then the 3D output. Only
        ' the middle entry changes between the three cases.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                iapLayerStr = "InlineStructures,TerrainTin,InlineStructures3D"
                iapFieldTypeStr = "1,1,0"
                iapFieldLenStr = "0,0,8"
            Else
                iapLayerStr = "InlineStructures,TerrainDEM,InlineStructures3D"
                iapFieldTypeStr = "1,1,0"
                iapFieldLenStr = "0,0,8"
            End If
        Else
            iapLayerStr = "InlineStructures,TerrainTiles,InlineStructures3D"
            iapFieldTypeStr = "1,1,0"
            iapFieldLenStr = "0,0,8"
        End If

        ' The precision and default-value entries also differ per terrain kind; label2DisplayStr
        ' gives the captions the form shows for the three layers, in the same order.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                iapFieldPrecStr = "0,4,0"
                iapFieldDefValStr = "3,7,3"
                iapFieldNullAllowStr = ""
                iapFieldAllowValStr = ""
                iapFieldStr = "InlineStructures,TerrainTin,InlineStructures3D"
                label2DisplayStr = "Inline Structures, Terrain TIN, Inline Structures Profiles"
                iapParamValueStr = "InlineStructures, TerrainTin, InlineStructures3D"
            Else
                iapFieldPrecStr = "0,1,0"
                iapFieldDefValStr = "3,7,3"
                iapFieldNullAllowStr = ""
                iapFieldAllowValStr = ""
                iapFieldStr = "InlineStructures,TerrainDEM,InlineStructures3D"
                label2DisplayStr = "Inline Structures, Terrain DEM, Inline Structures Profiles"
                iapParamValueStr = "InlineStructures, TerrainDEM, InlineStructures3D"
            End If
        Else
            iapFieldPrecStr = "0,0,0"
            iapFieldDefValStr = "3,4,3"
            iapFieldNullAllowStr = ""
            iapFieldAllowValStr = ""
            iapFieldStr = "InlineStructures,TerrainTiles,InlineStructures3D"
            label2DisplayStr = "Inline Structures, Terrain Tiles, Inline Structures Profiles"
            iapParamValueStr = "InlineStructures, TerrainTiles, InlineStructures3D"
        End If

        Dim aData As ArrayList

        ' Packs the parallel lists into one ArrayList of layer descriptions for the selection
        ' form.
        aData = MiscUtil.Layers2ArrayList(iapLayerStr, iapFieldTypeStr, iapFieldLenStr, _
        iapFieldPrecStr, iapFieldDefValStr, iapFieldNullAllowStr, iapFieldAllowValStr, _
        iapFieldStr, label2DisplayStr, _
         iapParamValueStr)

        '* Array List of selected layers
        Dim selCollection As dCollection, selFields As Collection

        Dim pField As ApField

        Dim sFunctNameCtls As String
        Dim sWarn As String

        Dim sFunctName As String
        Dim sHelpFileName As String
        Dim li As Integer

        Dim [ParamArray] As ArrayList
        Dim ParamValueCombos As Collection
        Dim HelpContextIDCombos As Collection
        Dim cbControlName As dCollection

        '* Secondary params
        sFunctNameCtls = "Inline Structures Profiles"

        ' Secondary parameters for the form: title, help file, help topic, the value 1, the focus
        ' map's element name and the configuration node name.
        [ParamArray] = MiscUtil.Params2ArrayList(sFunctNameCtls, _
                GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, _
                 CStr(1), _
                 ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), _
                 ApConfig.ConfigNodeName(""))

        ' Each entry names a layer tag, a field tag and its settings. The workers later read
        ' HydroID on the inline layer and IS2DID on the 3D layer by these tags, and the tile
        ' worker reads TerrainType, TileName and TileDirectory, which are requested only in tiled
        ' mode.
        ParamValueCombos = New Collection()

        With ParamValueCombos
            'ComboBox
            .Add("InlineStructures, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            'InlineStructures3D
            .Add("InlineStructures3D, IS2DID, 0, 1, 8, 1, 0, IS2DID, IS2DID, IS2DID")
            If (GeoRasNetConfig.g_bIsTiledPrePro) Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        ' The help file and topic are set on the form before GetApLayersByWrapper shows it, so its
        ' help button opens the topic resolved in OnClick.
        Dim frm As New frmInlineStrElev

        frm.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        frm.m_sHelpTopic = m_sHelpTopic

        ' The returned collection holds the chosen ApLayers under key "0" and, when the choice
        ' fails, an ApError under key "1"; Nothing means the inputs could not be gathered at all.
        selCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, _
            aData, [ParamArray], ParamValueCombos, frm, cbControlName)

        ' inputError reports code 20001 and then falls through into errHandler, so the return
        ' value becomes Err.Number.
        If selCollection Is Nothing Then
            sWarn = "Problem with input themes.  Operation cancelled!"
            GoTo inputError
        End If

        Dim cApLayers As ApLayers

        cApLayers = CType(selCollection.GetValue(CStr(0)), ApLayers)

        ' No layers came back; an error message equal to "20000" marks a cancel, which shows no
        ' message.
        If cApLayers Is Nothing Then
            sWarn = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = CType(selCollection.GetValue(CStr(1)), ApError)

            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then

                    Dim sErr As String
                    sErr = Err.Description
                    MsgBox(sErr & " " & sWarn, MsgBoxStyle.OkOnly, sFunctNameCtls)
                End If
            End If
        Else
            ' The tile worker handles tiled preprocessing; the other worker handles a single TIN
            ' or DEM.
            If Not GeoRasNetConfig.g_bIsTiledPrePro Then
                lErr = CalcIWElevationsWk(ApConfigWork.pApProgMgr, cApLayers, sFunctNameCtls)
            Else
                lErr = CalcIWElevationsWk4TerrainTiles(ApConfigWork.pApProgMgr, cApLayers, sFunctNameCtls)
            End If

            ' A code of 20000 is a user cancel and shows nothing, and silent mode never shows the
            ' result; any other nonzero code shows m_Err, and 0 shows the success message.
            If lErr <> 20000 Then
                If isilent = 0 Then

                    If lErr Then
                        MsgBox(m_Err, MsgBoxStyle.OkOnly, sFunctNameCtls)
                    Else
                        MsgBox("Inline Structures converted to 3D layer successfully!", MsgBoxStyle.OkOnly, sFunctNameCtls)
                    End If
                End If
            End If
        End If

        ' On the normal exit the code is returned and the unique-ID events are switched back on in
        ' case a worker left them off.
        CalcIWElevationsWp = lErr
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        Exit Function

inputError:
        GeoRasNetConfig.ApErrorHandler(20001, "Elevations", sWarn)

' Any runtime error lands here: the error number is returned, the unique-ID events are switched
' back on, and the message is skipped when the application error marks a cancel.
errHandler:
        CalcIWElevationsWp = Err.Number
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then

                Dim sErr As String
                sErr = Err.Description
                MsgBox(sErr, MsgBoxStyle.OkOnly, sFunctNameCtls)
            End If
        Else
            MsgBox("" & Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sFunctNameCtls)
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Converts each 2D inline structure into a 3D feature on one TIN or DEM surface. It checks the
    ''' inputs, copies the schema, opens an edit session on the output workspace, drapes each
    ''' feature, copies its attributes with a new HydroID, and saves. It returns Err.Number, which
    ''' is 0 when no runtime error was raised, and leaves any error text in m_Err.
    ''' </summary>
    Public Function CalcIWElevationsWk _
    (ByVal pApProgMgr As ApProgworkMgr, _
     ByVal cApLayers As ApLayers, _
     ByVal sTitle As String) As Integer

        Dim m_Cursor As ESRI.ArcGIS.Framework.IMouseCursor

        'Define generic message string
        Dim sErrMsg As String
        Dim lErr As Integer
        Dim pApLayer As ApLayer

        ' Runtime errors jump straight to the cleanup in errHandlerC; the method's own checks go
        ' to errHandler, which reports sErrMsg through ApErrorHandler and then falls into the same
        ' cleanup.
        On Error GoTo errHandlerC

        ' Init re-reads the application, map and editor from the program manager, so the worker
        ' also runs when it is called without OnClick.
        Init(ApConfigWork.pApProgMgr.pApp)

        ' The cursor object is created only when debugging is off, the same condition that guards
        ' the SetCursor call below.
        If (GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff) Then
            m_Cursor = New ESRI.ArcGIS.Framework.MouseCursorClass()
        End If

        If cApLayers Is Nothing Then
            lErr = 20003
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GoTo errHandler
        Else
            ' ApLayers is viewed as a dictionary only to count its entries; an empty selection is
            ' treated as bad input with code 20003.
            If CType(cApLayers, Dictionary(Of String, ApLayer)).Count = 0 Then
                lErr = 20003
                sErrMsg = "Problem with input layers,Operation cancelled!"
                GoTo errHandler
            End If
        End If

        Dim li As Integer
        li = 0

        ' At a positive debug level, each selected layer's tag and description are listed in a
        ' message box before the work starts.
        If CInt(pApProgMgr.pUtils.ProgDebugLevel) > 0 Then
            For Each pApLayer In cApLayers.Values
                li = li + 1
                sErrMsg = sErrMsg & "Layer" & CStr(li) & "=" & pApLayer.TagName & vbCrLf
                sErrMsg = sErrMsg & pApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sErrMsg, MsgBoxStyle.OkOnly, sTitle)
        End If
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            m_Cursor.SetCursor(2)
        End If
        Dim uid As New UIDClass

        Dim st As String
        st = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        uid.Value = st
        ' The extension is looked up on the editor by its ProgID. DisableEvent(True) here is
        ' matched by DisableEvent(False) on both the normal exit and in errHandlerC.
        m_pUniqueIDExt = CType(m_pEditor.FindExtension(uid), ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr)
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Converting Inline Structures features ..."

        'InlineStructures
        Dim pApLayerInline As ApLayer
        Dim pFLInline As IFeatureLayer
        Dim pFCInline As IFeatureClass
        ' The inline layer must be a valid feature layer with at least one feature; otherwise the
        ' run stops with code 20003.
        pApLayerInline = cApLayers.GetApLayerByTagName("InlineStructures")
        pFLInline = CType(pApLayerInline.pLayer, IFeatureLayer)
        If pFLInline.Valid = False Then
            lErr = 20003
            sErrMsg = "Inline Structure layer is invalid."
            GoTo errHandler
        End If
        pFCInline = pFLInline.FeatureClass
        If (pFCInline.FeatureCount(Nothing) = 0) Then
            lErr = 20003
            sErrMsg = "No features found in inline structure layer."
            GoTo errHandler
        End If

        'HydroID tagname
        Dim pXSHydroIDField As ApField
        Dim iHydroIDIdx As Integer
        Dim iErr As Integer
        pXSHydroIDField = pApLayerInline.Fields.GetApFieldByTagName("HydroID")

        'check HydroID
        iHydroIDIdx = pFCInline.FindField(pXSHydroIDField.Name)
        ' CheckHydroID returns 0 when the HydroIDs are usable, -99 when they are invalid as a
        ' whole, and otherwise the OID of a feature whose HydroID is null. For example, a return
        ' of 17 produces "HydroID for inline structure feature OID 17 is null."
        iErr = MiscUtil.CheckHydroID(pFCInline, iHydroIDIdx)

        If (iErr) Then
            If (iErr = -99) Then
                lErr = 20003
                sErrMsg = "HydroID for inline structure features are invalid."
            Else
                lErr = 20003
                sErrMsg = "HydroID for inline structure feature OID " & CStr(iErr) & " is null."
            End If
            GoTo errHandler
        End If

        'InlineStructures3D
        Dim pXSCurve3DFL As IFeatureLayer
        Dim pApLayer3D As ApLayer
        Dim pFC3D As IFeatureClass
        pApLayer3D = cApLayers.GetApLayerByTagName("InlineStructures3D")
        pXSCurve3DFL = CType(pApLayer3D.pLayer, IFeatureLayer)
        pFC3D = pXSCurve3DFL.FeatureClass

        ' The 3D layer gets its grey line symbol before conversion; AssignSymbol swallows its own
        ' errors, so a layer whose renderer is not simple still goes on to conversion.
        Call AssignSymbol(pXSCurve3DFL)
        m_pInputGDS = CType(pFCInline, IGeoDataset)
        m_pOutFClass = pFC3D

        'Terrain surface
        Dim pTinFL As ITinLayer
        Dim pDemFL As IRasterLayer
        Dim pSurface As ISurface
        Dim pInTerrainLayer As ApLayer

        ' A TIN dataset serves directly as the surface and is kept for the multipatch path. A DEM
        ' is wrapped in a 3D Analyst RasterSurface built on band 0 only, so any other band of a
        ' multi-band raster is ignored.
        If GeoRasNetConfig.g_bIsTINPrePro Then
            pInTerrainLayer = cApLayers.GetApLayerByTagName("TerrainTin")
            pTinFL = CType(pInTerrainLayer.pLayer, ITinLayer)
            ' The TIN dataset is also kept in m_pInputSurfGDS, which the multipatch path needs.
            m_pInputSurfGDS = CType(pTinFL.Dataset, IGeoDataset)
            pSurface = CType(pTinFL.Dataset, ISurface)
        Else
            pInTerrainLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
            pDemFL = CType(pInTerrainLayer.pLayer, IRasterLayer)
            Dim pRaster As IRaster
            pRaster = pDemFL.Raster
            pRaster = pDemFL.Raster
            Dim pRasterSurface As ESRI.ArcGIS.Analyst3D.IRasterSurface
            pRasterSurface = New ESRI.ArcGIS.Analyst3D.RasterSurfaceClass()
            Dim pRasBandColl As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
            pRasBandColl = CType(pRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
            pRasterSurface.RasterBand = pRasBandColl.Item(0)
            pSurface = CType(pRasterSurface, ESRI.ArcGIS.Geodatabase.ISurface)
        End If

        Dim pWS As IWorkspace
        Dim pDS As IDataset
        ' Editing opens on the workspace of the 3D class, the only class written; the 2D class is
        ' only read.
        pDS = CType(pFC3D, IDataset)
        pWS = pDS.Workspace
        Dim pFromFClass As IFeatureClass
        pFromFClass = pFCInline

        ' Must run before the cursor loop, so every 2D attribute has a matching field in the
        ' output class, and before editing starts, which allows no schema change.
        Call dbUtil.CopyFeatureClassFields(pFromFClass, m_pOutFClass, 0, Nothing)
        m_pEditor.StartEditing(pWS)

        Dim pFeatCursor As IFeatureCursor

        ' The cursor covers every inline feature, and because it is non-recycling (False) each
        ' NextFeature returns its own feature object.
        pFeatCursor = pFromFClass.Search(Nothing, False)
        Dim pFeat2D As IFeature
        Dim pGeoType As esriGeometryType
        pFeat2D = pFeatCursor.NextFeature

        pGeoType = m_pOutFClass.ShapeType

        Dim bIsMultipatch As Boolean
        ' The multipatch path is taken only when the output class is a multipatch and the surface
        ' is a TIN; any other pairing, including DEM with multipatch output, goes through
        ' InterpolateShape.
        bIsMultipatch = (pGeoType = esriGeometryType.esriGeometryMultiPatch _
                And TypeOf pSurface Is ITin)

        Dim trackCancel As ITrackCancel
        ' The cancel tracker watches for Esc; a cancel ends the run with lErr 20000 through
        ' errHandler, which discards the edits made so far.
        trackCancel = New CancelTracker

        ' Create a Step Progressor
        Dim pStatusBar As IStatusBar
        Dim pStepProgressor As IStepProgressor
        pStatusBar = m_pApp.StatusBar
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Show()

        Dim pTab As ITable
        pTab = CType(pFCInline, ITable)
        Dim numFeatures As Integer
        ' The progress range equals the number of inline rows, and the bar steps once for each
        ' feature handled.
        numFeatures = pTab.RowCount(Nothing)
        If (numFeatures > 0) Then
            pStepProgressor.MaxRange = numFeatures
            pStepProgressor.MinRange = 0
            pStepProgressor.Message = "Converting Inline Structures features from 2D to 3D..."
            pStepProgressor.StepValue = 1
            pStepProgressor.Position = 0
        End If

        Dim nFields As Integer
        Dim XS3DShpFieldName As String
        Dim XS3DShpFields As IFields

        Dim XS3DShpFieldIdx As Integer
        Dim XS3DShpField As IField
        Dim XS3DGeoDef As IGeometryDef

        XS3DShpFieldName = m_pOutFClass.ShapeFieldName
        XS3DShpFields = m_pOutFClass.Fields
        XS3DShpFieldIdx = XS3DShpFields.FindField(XS3DShpFieldName)
        XS3DShpField = XS3DShpFields.Field(XS3DShpFieldIdx)
        XS3DGeoDef = XS3DShpField.GeometryDef

        ' The output must store Z. This check runs after the schema copy and the start of editing
        ' but before any feature is created, so the cleanup closes the session with nothing to
        ' keep.
        If Not (XS3DGeoDef.HasZ) Then
            lErr = 20003
            sErrMsg = "HasZ is false for 3D cross-section feature class!" & vbCrLf & "Operation terminated."
            GoTo errHandler
        End If

        Dim iCount As Integer
        iCount = pFCInline.FeatureCount(Nothing)
        Dim hidarray() As Double
        ReDim hidarray(1)
        ' Requests iCount new HydroIDs for the inline class into hidarray, which is passed in with
        ' two elements. The loop uses element ipCount-1 only while hidarray.Length is at least
        ' ipCount. For example, with 5 features and a 5-element array, features 1 to 5 get
        ' hidarray(0) to hidarray(4); with a 2-element array, features 3 to 5 keep HydroID 0.
        pUIDGen.GetUniqueIDs(pFCInline.AliasName, CType(pFCInline, ITable), iCount, hidarray, "HYDROID", "", "")

        Dim pFields2D As IFields
        Dim pFields3D As IFields
        Dim saIntersectFieldName As String
        Dim saIsFieldName As String
        pFields2D = pFCInline.Fields
        pFields3D = pFC3D.Fields
        ' The 2D HydroID field name is also looked up in the 3D class (iField), which works
        ' because the schema copy created it there under the same name; IS2DID (iField2) receives
        ' the 2D feature's original HydroID.
        saIntersectFieldName = pApLayerInline.Fields.GetApFieldByTagName("HydroID").Name
        saIsFieldName = pApLayer3D.Fields.GetApFieldByTagName("IS2DID").Name

        Dim iField As Integer
        Dim iField2 As Integer
        iField2 = pFields3D.FindField(saIsFieldName)
        iField = pFields3D.FindField(saIntersectFieldName)

        Dim Shape3D As IGeometry
        Dim ipCount As Integer
        ipCount = 0
        While Not (pFeat2D Is Nothing)
            If Not trackCancel.Continue Then
                lErr = 20000
                sErrMsg = "Operation cancelled by the user!"
                GoTo errHandler

            Else
                ' ipCount also counts features whose 3D shape comes back Nothing, so the HydroID
                ' index follows input order rather than the number of features stored.
                ipCount = ipCount + 1
                pStepProgressor.Step()
                pStepProgressor.Message = "Processing Inline Structures " & ipCount & " ... Hit Esc to Cancel"

                If bIsMultipatch Then
                    Shape3D = PolygonToMultiPatch(CType(pFeat2D.Shape, IPolygon), CType(m_pInputSurfGDS, ITinAdvanced2))
                Else
                    ' The 2D shape is interpolated on the surface, and CheckDirectionOnGeometry
                    ' then compares the 3D result against the 2D original.
                    Shape3D = MiscUtil.InterpolateShape(pSurface, CType(pFeat2D.Shape, IGeometry5))
                    If Not Shape3D Is Nothing Then
                        Shape3D = MiscUtil.CheckDirectionOnGeometry(pFeat2D.Shape, Shape3D, m_pMXDoc)
                    End If
                End If

                ' When a shape cannot be built, no 3D feature is stored for that input and no
                ' error is raised.
                If Not Shape3D Is Nothing Then
                    Dim XS3DZAware As IZAware
                    XS3DZAware = CType(Shape3D, IZAware)
                    ' The shape is marked Z-aware so that its Z values are kept when it is written
                    ' to the HasZ output class.
                    XS3DZAware.ZAware = True

                    Dim pFeat3D As IFeature
                    pFeat3D = pFC3D.CreateFeature
                    pFeat3D.Shape = Shape3D

                    Dim pField2D As IField
                    Dim pField2DName As String
                    ' Copies every ordinary attribute. It skips the geometry and OID fields and
                    ' the computed length and area fields in both naming styles, which the output
                    ' class maintains for itself.
                    For nFields = 0 To pFields2D.FieldCount - 1
                        pField2D = pFields2D.Field(nFields)
                        pField2DName = pField2D.Name
                        ' Copy attributes
                        If Not (pField2D.Type = esriFieldType.esriFieldTypeGeometry) And _
                           Not (pField2D.Type = esriFieldType.esriFieldTypeOID) And _
                           Not (pField2DName = "Shape_Length") And _
                           Not (pField2DName = "Shape_Area") And _
                           Not (pField2DName = "SHAPE.LEN") And _
                           Not (pField2DName = "SHAPE.AREA") Then
                            ' The target index is found by name on each pass; a field missing from
                            ' the 3D class would make this assignment raise an error, which the
                            ' schema copy is meant to prevent.
                            pFeat3D.Value(pFields3D.FindField(pField2DName)) = pFeat2D.Value(nFields)
                            ' For the HydroID field, the generic copy first writes the 2D value
                            ' into the 3D HydroID, and then IS2DID takes that value while HydroID
                            ' is replaced. For example, the third 2D feature with HydroID 150 gets
                            ' IS2DID 150 and HydroID CInt(hidarray(2)), or 0 if the array is too
                            ' short.
                            If (UCase(pField2DName) = UCase(saIntersectFieldName)) Then
                                pFeat3D.Value(iField2) = pFeat2D.Value(nFields)
                                pFeat3D.Value(iField) = 0
                                If hidarray.Length >= ipCount Then
                                    pFeat3D.Value(iField) = CInt(hidarray(ipCount - 1))
                                End If
                            End If
                        End If
                    Next
                    pFeat3D.Store()

                End If

                ' The cursor advances only after the feature is handled, so a cancel check runs
                ' before each feature.
                pFeat2D = pFeatCursor.NextFeature
            End If
        End While

        ' The search cursor is released explicitly before the edit session is saved, rather than
        ' being left to garbage collection.
        If Not pFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If

        ' All created features are saved together in this one edit session.
        m_pEditor.StopEditing(True)

        Dim bflag As Boolean
        ' After saving, the output's HydroIDs are checked using both the IS2DID and HydroID field
        ' indexes.
        bflag = MiscUtil.VerifyUniqueHydroID(pFC3D, iField2, iField)
        ' Err.Number is 0 here unless a runtime error was raised, so a clean run returns 0.
        CalcIWElevationsWk = Err.Number

        pStepProgressor.Hide()

        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        Exit Function

errHandler:
        ' Validation failures report their sErrMsg through ApErrorHandler and then fall through
        ' into the cleanup below.
        GeoRasNetConfig.ApErrorHandler(20003, "CalcIWElevationsWk", sErrMsg)
' Cleanup shared by all failures: it releases the cursor, switches the ID events back on, returns
' Err.Number, hides the progress bar, discards any open edits and sets m_Err.
errHandlerC:
        If Not pFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If

        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        CalcIWElevationsWk = Err.Number

        pStepProgressor.Hide()

        ' Stopping without saving discards the 3D features created so far, so a failed run leaves
        ' no partial output.
        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If
        ' When the application error marks a cancel ("20000"), m_Err keeps its previous text.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then

                Dim sErr As String
                sErr = Err.Description
                m_Err = sErr
            End If
        Else
            m_Err = "" & Err.Number & ", " & Err.Description
        End If

    End Function

    ''' <summary>
    ''' Does the same conversion as CalcIWElevationsWk but over terrain tiles. For each tile feature
    ''' it opens that tile's GRID or TIN, selects the inline features the tile polygon contains, and
    ''' converts those not yet done. It returns -99 with an explanation in m_Err when fewer features
    ''' were handled than the inline class holds, and otherwise Err.Number.
    ''' </summary>
    Public Function CalcIWElevationsWk4TerrainTiles _
    (ByVal pApProgMgr As ApProgworkMgr, _
     ByVal cApLayers As ApLayers, _
     ByVal sTitle As String) As Integer

        Dim m_Cursor As ESRI.ArcGIS.Framework.IMouseCursor

        'Define generic message string
        Dim sErrMsg As String
        Dim lErr As Integer
        Dim pApLayer As ApLayer
        Dim pSurface As ISurface
        ' Holds the OIDs already handled, keyed by the OID string, so a feature inside several
        ' overlapping tiles is converted only once.
        Dim cDone As New Collection

        On Error GoTo errHandlerC

        Init(ApConfigWork.pApProgMgr.pApp)

        If (GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff) Then
            m_Cursor = New ESRI.ArcGIS.Framework.MouseCursorClass()
        End If

        If cApLayers Is Nothing Then
            lErr = 20003
            sErrMsg = "Problem with the input layers,Operation cancelled!"
            GoTo errHandler
        Else
            If CType(cApLayers, Dictionary(Of String, ApLayer)).Count = 0 Then
                lErr = 20003
                sErrMsg = "Problem with input layers,Operation cancelled!"
                GoTo errHandler
            End If
        End If

        Dim li As Integer
        li = 0

        If CInt(pApProgMgr.pUtils.ProgDebugLevel) > 0 Then
            For Each pApLayer In cApLayers.Values
                li = li + 1
                sErrMsg = sErrMsg & "Layer" & CStr(li) & "=" & pApLayer.TagName & vbCrLf
                sErrMsg = sErrMsg & pApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sErrMsg, MsgBoxStyle.OkOnly, sTitle)
        End If
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            m_Cursor.SetCursor(2)
        End If
        Dim uid As New UIDClass

        Dim st As String
        st = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        uid.Value = st
        m_pUniqueIDExt = CType(m_pEditor.FindExtension(uid), ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr)
        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Converting Inline Structures features ..."

        'InlineStructures
        Dim pApLayerInline As ApLayer
        Dim pFLInline As IFeatureLayer
        Dim pFCInline As IFeatureClass
        pApLayerInline = cApLayers.GetApLayerByTagName("InlineStructures")
        pFLInline = CType(pApLayerInline.pLayer, IFeatureLayer)
        If pFLInline.Valid = False Then
            lErr = 20003
            sErrMsg = "Inline Structure layer is invalid."
            GoTo errHandler
        End If
        pFCInline = pFLInline.FeatureClass
        If (pFCInline.FeatureCount(Nothing) = 0) Then
            lErr = 20003
            sErrMsg = "No features found in inline structure layer."
            GoTo errHandler
        End If

        'HydroID - could extend to take HydroID from which ever layer has one
        Dim pXSHydroIDField As ApField
        Dim iHydroIDIdx As Integer
        Dim iErr As Integer
        pXSHydroIDField = pApLayerInline.Fields.GetApFieldByTagName("HydroID")

        'check HydroID
        iHydroIDIdx = pFCInline.FindField(pXSHydroIDField.Name)
        iErr = MiscUtil.CheckHydroID(pFCInline, iHydroIDIdx)

        If (iErr) Then
            If (iErr = -99) Then
                lErr = 20003
                sErrMsg = "HydroID for inline structure features are invalid."
            Else
                lErr = 20003
                sErrMsg = "HydroID for inline structure feature OID " & CStr(iErr) & " is null."
            End If
            GoTo errHandler
        End If

        'InlineStructures3D
        Dim pXSCurve3DFL As IFeatureLayer
        Dim pApLayer3D As ApLayer
        Dim pFC3D As IFeatureClass
        pApLayer3D = cApLayers.GetApLayerByTagName("InlineStructures3D")
        pXSCurve3DFL = CType(pApLayer3D.pLayer, IFeatureLayer)
        pFC3D = pXSCurve3DFL.FeatureClass

        Call AssignSymbol(pXSCurve3DFL)
        m_pInputGDS = CType(pFCInline, IGeoDataset)
        m_pOutFClass = pFC3D


        Dim pWS As IWorkspace
        Dim pDS As IDataset
        pDS = CType(pFC3D, IDataset)
        pWS = pDS.Workspace
        Dim pFromFClass As IFeatureClass
        pFromFClass = pFCInline

        Call dbUtil.CopyFeatureClassFields(pFromFClass, m_pOutFClass, 0, Nothing)
        m_pEditor.StartEditing(pWS)

        Dim pFeatCursor As IFeatureCursor
        Dim pFeat2D As IFeature
        Dim pGeoType As esriGeometryType

        pGeoType = m_pOutFClass.ShapeType

        Dim bIsMultipatch As Boolean
        ' pSurface is still Nothing here, so this evaluates to False; the real value is computed
        ' for each tile once its surface is open.
        bIsMultipatch = (pGeoType = esriGeometryType.esriGeometryMultiPatch _
                And TypeOf pSurface Is ITin)

        Dim trackCancel As ITrackCancel
        trackCancel = New CancelTracker

        ' Create a Step Progressor
        Dim pStatusBar As IStatusBar
        Dim pStepProgressor As IStepProgressor
        pStatusBar = m_pApp.StatusBar
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Show()

        'TerrainTiles Position
        Dim pApLayerTiles As ApLayer
        Dim pFLTiles As IFeatureLayer
        Dim pFCTiles As IFeatureClass
        Dim pFCTilesCursor As IFeatureCursor
        Dim iPostionTiles As Integer
        Dim bIsGridFld As ApField
        Dim bIsGridTile As Integer
        Dim pNameFldTile As ApField
        Dim iNameFldTile As Integer
        Dim numTiles As Integer

        ' Reads the tile index: the field indexes for the tile directory, tile name and terrain
        ' type, and the number of tiles, which sets the loop bound.
        If (GeoRasNetConfig.g_bIsTiledPrePro) Then
            pApLayerTiles = cApLayers.GetApLayerByTagName("TerrainTiles")
            pFLTiles = CType(pApLayerTiles.pLayer, IFeatureLayer)
            If pFLTiles.Valid = False Then
                sErrMsg = "Terrain Tile feature layer invalid."
                lErr = 20003
                GoTo errHandler
            End If
            pFCTiles = pFLTiles.FeatureClass
            If (pFCTiles.FeatureCount(Nothing) = 0) Then
                lErr = 20003
                sErrMsg = "No features found in terrain tile layer."
                GoTo errHandler
            End If

            pFCTilesCursor = pFCTiles.Search(Nothing, False)
            pNameFldTile = pApLayerTiles.Fields.GetApFieldByTagName("TileDirectory")
            iPostionTiles = pFCTiles.FindField(pNameFldTile.Name)
            pNameFldTile = pApLayerTiles.Fields.GetApFieldByTagName("TileName")
            iNameFldTile = pFCTiles.FindField(pNameFldTile.Name)
            bIsGridFld = pApLayerTiles.Fields.GetApFieldByTagName("TerrainType")
            bIsGridTile = pFCTiles.FindField(bIsGridFld.Name)
            numTiles = pFCTiles.FeatureCount(Nothing)
        Else
            numTiles = 1
        End If

        Dim pTab As ITable
        pTab = CType(pFCInline, ITable)
        Dim numFeatures As Integer
        numFeatures = pTab.RowCount(Nothing)
        If (numFeatures > 0) Then
            pStepProgressor.MaxRange = numFeatures
            pStepProgressor.MinRange = 0
            pStepProgressor.Message = "Converting Inline Structures features from 2D to 3D..."
            pStepProgressor.StepValue = 1
            pStepProgressor.Position = 0
        End If

        Dim nFields As Integer
        Dim XS3DShpFieldName As String
        Dim XS3DShpFields As IFields

        Dim XS3DShpFieldIdx As Integer
        Dim XS3DShpField As IField
        Dim XS3DGeoDef As IGeometryDef

        XS3DShpFieldName = m_pOutFClass.ShapeFieldName
        XS3DShpFields = m_pOutFClass.Fields
        XS3DShpFieldIdx = XS3DShpFields.FindField(XS3DShpFieldName)
        XS3DShpField = XS3DShpFields.Field(XS3DShpFieldIdx)
        XS3DGeoDef = XS3DShpField.GeometryDef

        If Not (XS3DGeoDef.HasZ) Then
            lErr = 20003
            sErrMsg = "HasZ is false for 3D cross-section feature class!" & vbCrLf & "Operation terminated."
            GoTo errHandler
        End If

        Dim iCount As Integer
        iCount = pFCInline.FeatureCount(Nothing)
        Dim hidarray() As Double
        ReDim hidarray(1)
        pUIDGen.GetUniqueIDs(pFCInline.AliasName, CType(pFCInline, ITable), iCount, hidarray, "HYDROID", "", "")

        Dim pFields2D As IFields
        Dim pFields3D As IFields
        Dim saIntersectFieldName As String
        Dim saIsFieldName As String
        pFields2D = pFCInline.Fields
        pFields3D = pFC3D.Fields
        saIntersectFieldName = pApLayerInline.Fields.GetApFieldByTagName("HydroID").Name
        saIsFieldName = pApLayer3D.Fields.GetApFieldByTagName("IS2DID").Name

        Dim iField As Integer
        Dim iField2 As Integer
        iField2 = pFields3D.FindField(saIsFieldName)
        iField = pFields3D.FindField(saIntersectFieldName)

        Dim Shape3D As IGeometry
        Dim ipCount As Integer
        Dim tileCounter As Integer
        tileCounter = 0
        ipCount = 0

        ' Tiles are visited in the order the tile cursor returns them, with one NextFeature per
        ' pass.
        For tileCounter = 0 To numTiles - 1

            Dim pTileFeat As IFeature
            Dim sPath As String
            Dim sGridName As String
            Dim bIsGrid As Integer
            pTileFeat = pFCTilesCursor.NextFeature
            sPath = CStr(pTileFeat.Value(iPostionTiles))
            sGridName = CStr(pTileFeat.Value(iNameFldTile))
            ' A TerrainType of 0 opens the tile as a GRID raster; any other value opens it as a
            ' TIN.
            bIsGrid = CInt(pTileFeat.Value(bIsGridTile))

            If bIsGrid = 0 Then

                Dim pRasterSurface As ESRI.ArcGIS.Analyst3D.IRasterSurface
                Dim pRaster As IRaster
                pRaster = MiscUtil.GetRaster(sPath, sGridName)
                ' A missing GRID stops the whole run, not just this tile; the message names the
                ' directory and the grid.
                If pRaster Is Nothing Then
                    lErr = 20000
                    sErrMsg = "Failed to open GRID at following location:" & vbLf & "Directory: " & sPath & vbLf & "Name: " & sGridName
                    GoTo errHandler
                End If
                pRasterSurface = New ESRI.ArcGIS.Analyst3D.RasterSurfaceClass()
                Dim pRasBandColl As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
                pRasBandColl = CType(pRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
                pRasterSurface.RasterBand = pRasBandColl.Item(0)
                pSurface = CType(pRasterSurface, ESRI.ArcGIS.Geodatabase.ISurface)
            Else
                Dim pGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
                Dim pTINDS As ESRI.ArcGIS.Geodatabase.ITin
                ' The TIN tile becomes the current surface and also the dataset
                ' PolygonToMultiPatch uses, so multipatches are built on this tile's TIN.
                pTINDS = dbUtil.OpenTin(sPath, sGridName)
                pGeoDS = CType(pTINDS, IGeoDataset)
                pSurface = CType(pGeoDS, ISurface)
                m_pInputSurfGDS = pGeoDS
            End If
            ' Recomputed for each tile because tiles can mix kinds. For example, with multipatch
            ' output, a GRID tile's features are interpolated while a TIN tile's features go
            ' through PolygonToMultiPatch.
            bIsMultipatch = pGeoType = esriGeometryType.esriGeometryMultiPatch And TypeOf pSurface Is ITin

            Dim pSpatialFilter As ISpatialFilter
            pSpatialFilter = New SpatialFilter
            With pSpatialFilter
                .Geometry = pTileFeat.Shape
                .GeometryField = UCase(pFromFClass.ShapeFieldName)
                ' Only inline features that lie wholly inside the tile polygon are selected. A
                ' line crossing a tile boundary is contained by no tile, gets no 3D feature and is
                ' counted as not converted after the loop. If tiles overlap, a line inside both is
                ' processed for the first only (cDone holds the OIDs done).
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
            End With
            'Features of the current tile
            pFeatCursor = pFromFClass.Search(pSpatialFilter, False)
            pFeat2D = pFeatCursor.NextFeature
            While Not (pFeat2D Is Nothing)
                If Not trackCancel.Continue Then
                    lErr = 20000
                    sErrMsg = "Operation cancelled by the user!"
                    GoTo errHandler

                ElseIf cDone.Contains(CStr(pFeat2D.OID)) Then
                    pFeat2D = pFeatCursor.NextFeature
                Else
                    ' The OID is recorded before conversion, so a feature whose shape fails on
                    ' this tile is not retried on a later tile.
                    cDone.Add(pFeat2D.OID, CStr(pFeat2D.OID))
                    ipCount = ipCount + 1
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Processing Inline Structures " & ipCount & " ... Hit Esc to Cancel"

                    If bIsMultipatch Then
                        Shape3D = PolygonToMultiPatch(CType(pFeat2D.Shape, IPolygon), CType(m_pInputSurfGDS, ITinAdvanced2))
                    Else
                        Shape3D = MiscUtil.InterpolateShape(pSurface, CType(pFeat2D.Shape, IGeometry5))
                        If Not Shape3D Is Nothing Then
                            Shape3D = MiscUtil.CheckDirectionOnGeometry(pFeat2D.Shape, Shape3D, m_pMXDoc)
                        End If
                    End If

                    If Not Shape3D Is Nothing Then
                        Dim XS3DZAware As IZAware
                        XS3DZAware = CType(Shape3D, IZAware)
                        XS3DZAware.ZAware = True

                        Dim pFeat3D As IFeature
                        pFeat3D = pFC3D.CreateFeature
                        pFeat3D.Shape = Shape3D

                        Dim pField2D As IField
                        Dim pField2DName As String
                        For nFields = 0 To pFields2D.FieldCount - 1
                            pField2D = pFields2D.Field(nFields)
                            pField2DName = pField2D.Name
                            ' Copy attributes
                            If Not (pField2D.Type = esriFieldType.esriFieldTypeGeometry) And _
                               Not (pField2D.Type = esriFieldType.esriFieldTypeOID) And _
                               Not (pField2DName = "Shape_Length") And _
                               Not (pField2DName = "Shape_Area") And _
                               Not (pField2DName = "SHAPE.LEN") And _
                               Not (pField2DName = "SHAPE.AREA") Then
                                pFeat3D.Value(pFields3D.FindField(pField2DName)) = pFeat2D.Value(nFields)
                                If (UCase(pField2DName) = UCase(saIntersectFieldName)) Then
                                    pFeat3D.Value(iField2) = pFeat2D.Value(nFields)
                                    pFeat3D.Value(iField) = 0
                                    ' ipCount runs across all tiles, so the HydroID index
                                    ' continues from tile to tile. For example, with 3 features in
                                    ' the first tile and 2 in the second, the fifth feature takes
                                    ' hidarray(4).
                                    If hidarray.Length >= ipCount Then
                                        pFeat3D.Value(iField) = CInt(hidarray(ipCount - 1))
                                    End If
                                End If
                            End If
                        Next
                        pFeat3D.Store()

                    End If

                    pFeat2D = pFeatCursor.NextFeature

                End If
            End While

            If Not pFeatCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        Next tileCounter
        ' The tile cursor is released after the last tile and before the edits are saved.
        If Not pFCTilesCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCTilesCursor)
            pFCTilesCursor = Nothing
        End If
        m_pEditor.StopEditing(True)

        CalcIWElevationsWk4TerrainTiles = Err.Number
        ' iCount is the total number of inline features and ipCount the number handled. For
        ' example, with 10 features of which 8 lie inside a tile, the method returns -99 and m_Err
        ' reports 2 failed. Features whose shape came back Nothing still count as handled.
        If ipCount < iCount Then
            CalcIWElevationsWk4TerrainTiles = -99
            m_Err = "Failed to convert " & CStr(iCount - ipCount) & " inline structure features" & vbLf & _
                "You may have inline structures intersecting multiple tiles." & vbLf & _
                "TelnoVik requires that each inline structure be completely contained in single tile."
        End If

        pStepProgressor.Hide()

        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        Exit Function

errHandler:
        ' Tile-specific failures, such as an invalid tile layer, an empty tile layer or a GRID
        ' that cannot be opened, report sErrMsg here before the shared cleanup.
        GeoRasNetConfig.ApErrorHandler(20003, "CalcIWElevationsWk", sErrMsg)
errHandlerC:
        If Not pFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If

        If Not (m_pUniqueIDExt Is Nothing) Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        CalcIWElevationsWk4TerrainTiles = Err.Number

        pStepProgressor.Hide()

        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then

                Dim sErr As String
                sErr = Err.Description
                m_Err = sErr
            End If
        Else
            m_Err = "" & Err.Number & ", " & Err.Description
        End If

    End Function

    ''' <summary>
    ''' Drapes a polygon on a TIN and returns the draped area as a multipatch of triangle strips. It
    ''' adds each ring to the TIN in memory as hard edges with one unique tag, extracts the
    ''' triangles that carry that tag, and reads their nodes back as 3D points. The in-memory edits
    ''' are discarded at the end, so the TIN dataset is not changed. It returns Nothing when
    ''' interpolation fails or no triangles are found.
    ''' </summary>
    Private Function PolygonToMultiPatch _
    (ByVal pInPoly As ESRI.ArcGIS.Geometry.IPolygon, _
     ByVal pTinAdv As ESRI.ArcGIS.Geodatabase.ITinAdvanced2) _
     As ESRI.ArcGIS.Geometry.IMultiPatch

        Dim PolyTriangulated As ITinFeatureEdit = CType(pTinAdv, ITinFeatureEdit)

        'Begin in-memory editing of the TIN
        PolyTriangulated.StartInMemoryEditing()

        Dim SurGeom2D As ISurface = CType(pTinAdv, ISurface)

        Dim OutSurPoly As IPolygon
        OutSurPoly = CType(MiscUtil.InterpolateShape(SurGeom2D, CType(pInPoly, IGeometry5)), IPolygon)
        ' An interpolation failure returns Nothing, which the caller treats as no 3D feature for
        ' this input.
        If OutSurPoly Is Nothing Then Exit Function

        'Handle each ring of the polygon
        Dim OutSurPolyGC As IGeometryCollection
        OutSurPolyGC = CType(OutSurPoly, IGeometryCollection)

        Dim Big As Integer
        ' Big is the index of the last ring; for example, an outer ring with one hole gives Big =
        ' 1, so the loop runs twice.
        Big = OutSurPolyGC.GeometryCount - 1

        Dim RingTemp As IGeometryCollection
        RingTemp = New Polygon
        'Make the temporary polygon Z aware
        Dim Zaware As IZAware
        Zaware = CType(RingTemp, IZAware)
        Zaware.ZAware = True

        Dim RingGeo As IGeometry
        RingGeo = CType(RingTemp, IGeometry)

        Dim Rings As Integer
        Dim TagValue As Integer
        ' One tag, unique among the TIN's triangles, marks every ring of this polygon, so the
        ' value filter isolates exactly the triangles this polygon creates.
        TagValue = pTinAdv.GenerateUniqueTagValue(esriTinElementType.esriTinTriangle)

        Dim TinFeatSeed As ITinFeatureSeed
        ' AddPolygonZ fills this seed with a triangle of the inserted polygon; ExtractPolygon then
        ' grows outward from it across the triangles that pass the tag filter.
        TinFeatSeed = New TinTriangle
        TinFeatSeed.UseTagValue = True

        Dim MultPatch As IGeometryCollection
        MultPatch = New MultiPatch

        'Define TIN filter to find the triangles created from this polygon
        Dim tinFilter As ITinValueFilter
        tinFilter = New TinValueFilterClass

        ' The filter accepts only elements whose tag equals TagValue.
        tinFilter.ActiveBound = esriTinBoundType.esriTinUniqueValue

        tinFilter.UniqueValue = TagValue

        For Rings = 0 To Big
            ' RingTemp holds one ring at a time; the SetEmpty call at the end of each pass clears
            ' it through RingGeo, which refers to the same object.
            RingTemp.AddGeometry(OutSurPolyGC.Geometry(Rings))

            'Add the ring to the TIN with the tag value
            PolyTriangulated.AddPolygonZ(CType(RingTemp, IPolygon), ESRI.ArcGIS.Geodatabase.esriTinEdgeType.esriTinHardEdge, TagValue, 0, 0, CType(TinFeatSeed, ITinTriangle))

            'Extract the triangles of the polygon
            Dim pFilteredPolygon As ITinPolygon
            pFilteredPolygon = pTinAdv.ExtractPolygon(CType(TinFeatSeed, ITinElement), tinFilter, False)
            Dim TrianglePairs As IEnumTinTriangle
            TrianglePairs = pFilteredPolygon.AsTriangles

            Dim TriangleIndexArray As ILongArray
            'Get a set of triangle strips
            TriangleIndexArray = TrianglePairs.NextTriangleStripIndices(512)

            Do Until TriangleIndexArray Is Nothing
                Dim vertCount As Integer
                ' vertCount is the last index of the strip; each index names a TIN node, which is
                ' read back as a point with its TIN elevation.
                vertCount = TriangleIndexArray.Count - 1
                'Create the strips
                Dim MultiPatchPtCol As IPointCollection
                MultiPatchPtCol = New TriangleStrip

                Dim TileIndex As Integer
                For TileIndex = 0 To vertCount
                    Dim NewTriangelVertex As IPoint
                    NewTriangelVertex = New PointClass
                    pTinAdv.QueryElementAsGeometry(ESRI.ArcGIS.Geodatabase.esriTinElementType.esriTinNode, TriangleIndexArray.Element(TileIndex), NewTriangelVertex)

                    MultiPatchPtCol.AddPoint(NewTriangelVertex)
                Next TileIndex

                ' Each strip becomes one part of the multipatch.
                MultPatch.AddGeometry(CType(MultiPatchPtCol, IGeometry))
                TriangleIndexArray = TrianglePairs.NextTriangleStripIndices(512)

            Loop

            RingGeo.SetEmpty()

        Next Rings

        'Stop editing the in-memory TIN
        Dim edit As ITinEdit
        edit = CType(PolyTriangulated, ITinEdit)
        ' Stopping without saving drops the polygons added to the in-memory TIN.
        edit.StopEditing(False)

        'Return Nothing if the multipatch is empty
        Dim multiEmpty As IGeometry
        multiEmpty = CType(MultPatch, IGeometry)

        ' A polygon that produced no triangles yields Nothing rather than an empty multipatch.
        If multiEmpty.IsEmpty Then MultPatch = Nothing
        PolygonToMultiPatch = CType(MultPatch, IMultiPatch)

    End Function

    ''' <summary>
    ''' Gives the layer a grey (RGB 128, 128, 128) line symbol two units wide and refreshes the
    ''' table of contents and the view. It works only when the layer's renderer is a simple
    ''' renderer; any error leaves the layer unchanged with no message.
    ''' </summary>
    Private Sub AssignSymbol(ByVal pLineFeatureLayer As IFeatureLayer)

        On Error GoTo ErrHandler
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pSimpleRenderer As ISimpleRenderer
        Dim pLineSymbol As ILineSymbol
        Dim pColor As IColor
        pGeoFeatureLayer = CType(pLineFeatureLayer, IGeoFeatureLayer)
        'create the color
        pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 128, 128)
        'create the symbol
        pLineSymbol = New SimpleLineSymbol()
        pLineSymbol.Color = pColor
        pLineSymbol.Width = 2

        'apply the symbol
        pSimpleRenderer = CType(pGeoFeatureLayer.Renderer, ISimpleRenderer)
        pSimpleRenderer.Symbol = pLineSymbol
        'refresh the layer
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()

        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        Exit Sub

ErrHandler:
    End Sub

End Class
