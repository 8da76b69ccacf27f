' Adds an ArcMap command that fills a LUManning table with rows for the land-use codes found in a
' LandUse feature layer. OnCreate keeps the application hook. OnClick then loads the TelnoVik.xml
' configuration, requires a saved map document, closes any open edit session and calls
' CalcMannLUTableWp. That wrapper describes the two input layers and has the ApFramework wrapper
' and the frmLandUseFields dialog resolve them. It then hands the resolved layers to
' CalcMannLUTableWk, which writes the rows in its own edit session. Results come back as
' Err.Number, with error text collected in the shared m_err and m_strMsg fields.
Option Strict Off
Option Explicit On

Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports System.Collections
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Display
Imports ESRI.APWR.GISXDE.ArcGISCommun.Utils
Imports System.Runtime.InteropServices
Imports System.Drawing

<ComClass(clsMGeomMannLUTable.ClassId, clsMGeomMannLUTable.InterfaceId, clsMGeomMannLUTable.EventsId)> _
Public Class clsMGeomMannLUTable
    Inherits BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "DA300F7F-2E00-423F-9D2B-809AD40BD7A1"
    Public Const InterfaceId As String = "E07D76C4-3D47-4D1E-BF8F-39FC30A06CE9"
    Public Const EventsId As String = "5EC21771-00B6-49F2-8290-3B3CE40ACB92"
#End Region

    ''' <summary>
    ''' m_pApp is set only in OnCreate (or Init), and OnClick and CalcMannLUTableWk read the
    ''' document, editor-related state and status bar through it.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' m_err and m_strMsg carry error text from CalcMannLUTableWk back to CalcMannLUTableWp, which
    ''' joins them for its failure message; m_strMsg is appended to by the debug dump and
    ''' overwritten by each error case.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_strMsg As String

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class's CLSID key in the ArcMap commands category so the command can be found
    ''' and placed in the user interface.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)

        MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)

        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Public Sub New()
        Try
            m_caption = "Create LU-Manning Table"
            m_category = "GeoRasNet"
            m_message = "Create LU-Manning Table"
            m_toolTip = "Create LU-Manning Table"
            m_name = "Create LU-Manning Table"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only an ArcMap application hook is kept; any other hook leaves m_pApp as Nothing, and
    ''' OnClick would then fail on its first use of m_pApp and report through its catch block.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch pEx As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & pEx.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Configuration is loaded on every click, and loaded once more below if the
            ' g_bXmlLoaded flag still reports it absent.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            ' The command returns without doing anything when IsDocumentSaved reports False.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) = False Then
                Exit Sub
            End If
            m_pEditor = ApConfigWork.Editor
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If
            ' The help topic comes from the CreateLUManningTable function parameters in the
            ' configuration; an empty result falls back to the command caption.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "CreateLUManningTable", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants._HelpTopic), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' An open edit session is closed first, saving or discarding as the user chooses,
            ' because CalcMannLUTableWk starts its own session on the table's workspace.
            If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Landuse-N Table") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If
            ' An isilent of 0 makes the wrapper show its success or failure box; the returned code
            ' is not used here.
            Dim iRet As Integer = CalcMannLUTableWp(0, m_pApp)
            Exit Sub
        Catch pEx As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & pEx.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sets the same state as OnCreate plus the map and editor lookups of OnClick, using classic
    ''' error handling that shows the error number and description.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        ' Set the hook
        On Error GoTo L0
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        Exit Sub
L0:
        MsgBox(CStr(Err.Number & ", " & Err.Description))
    End Sub


    ''' <summary>
    ''' Resolves the LandUse and LUManning inputs through the framework and runs CalcMannLUTableWk
    ''' on them. Returns Err.Number, so 0 means no run-time error was pending. A nonzero isilent
    ''' suppresses the success and failure boxes but not the input-problem messages.
    ''' </summary>
    Private Function CalcMannLUTableWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer

        On Error GoTo L0
        Dim pApLayers As ApLayers
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If
        ' These comma-separated lists are parallel, one entry per layer in the order LandUse,
        ' LUManning; for example the layer types give 1 for LandUse and 0 for LUManning.
        Dim strinpuLayers As String = "LandUse,LUManning"
        Dim strLayerTypes As String = "1,0"
        Dim lStartIndex As String = "0,8"
        Dim lEndIndex As String = "0,10"
        Dim strUsefullLayers As String = CStr(4) & "," & CStr(7)
        Dim lGeomTypes As String = ""
        Dim strDesc As String = ""
        Dim StrInputRoleList As String = "LandUse,LUManning"
        Dim StrOutputRoleList As String = "LandUse,LUManning"
        Dim StrOutputTypeList As String = "LandUse,LUManning"

        ' MiscUtil turns the parallel lists into the layer descriptor list that the framework
        ' wrapper expects.
        Dim aListInputLayers As ArrayList = MiscUtil.Layers2ArrayList(strinpuLayers, strLayerTypes, lStartIndex, lEndIndex, strUsefullLayers, lGeomTypes, strDesc, StrInputRoleList, StrOutputRoleList, StrOutputTypeList)

        Dim ParamList As String = "Create LU-Manning Table"
        Dim FunctionName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim isNewLayerGeodatabaseYN As String = CType(0, String)
        Dim aListInputParams As ArrayList = MiscUtil.Params2ArrayList(ParamList, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, isNewLayerGeodatabaseYN, FunctionName, ApConfig.ConfigNodeName(""))
        Dim coll As Collection = New Collection()
        With coll
            ' A single comma-separated field descriptor for the LUManning layer's N_Value field,
            ' handed to the wrapper along with the custom form.
            .Add("LUManning, N_Value, 0, 2, 5, 3, 1, N_Value, N_Value, Manning Coefficient")
        End With
        Dim pAppCustomForm As frmLandUseFields
        pAppCustomForm = New frmLandUseFields()
        pAppCustomForm.FormHelpFileName = GeoRasNetConfig.g_sHelpFileName
        pAppCustomForm.FormHelpTopic = m_sHelpTopic
        'create custom hashtable for specific use in this function
        Dim oHashtable As New Hashtable
        ' The form reaches CalcMannLUTableWk through this hashtable under the key CustomForm,
        ' where the text of its cboFields gives the land-use code field.
        oHashtable.Add("CustomForm", pAppCustomForm)
        Dim pLayerMapCol As dCollection = New dCollection()

        ' The returned collection holds the resolved ApLayers under key "0" and an error object
        ' under key "1"; Nothing means the wrapper returned no result at all.
        Dim dictLayers As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aListInputLayers, aListInputParams, _
            coll, pAppCustomForm, pLayerMapCol)

        If dictLayers Is Nothing Then
            Dim sMsg As String 'user cancelled with the showdialog
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "LUManning", sMsg)
            GoTo L0
        End If

        pApLayers = dictLayers.GetValue(CType(0, String))
        If pApLayers Is Nothing Then
            Dim sMsg As String 'user cancelled with the showdialog
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = dictLayers.GetValue(CType(1, String))
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' An error whose message is the string 20000 is treated as already reported, so no
                ' further box is shown.
                If GeoRasNetConfig.g_oAppErr.Message <> CType(20000, String) Then
                    Dim scap As String = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(scap & " " & sMsg, MsgBoxStyle.OkOnly, ParamList)
                End If
            End If

        Else
            Dim iRetWk As Integer = CalcMannLUTableWk(ApConfigWork.pApProgMgr, pApLayers, ParamList, oHashtable)
            ' A worker result of 20000 skips every message box in this function.
            If iRetWk = 20000 Then Return (Err.Number)
            If isilent = 0 Then
                If iRetWk = 0 Then
                    MsgBox("LU-Manning table created successfully!", MsgBoxStyle.OkOnly, ParamList)
                Else
                    ' m_err was set by the worker's exit path; m_strMsg adds the worker's own
                    ' description of what failed.
                    m_err = m_err + " " + m_strMsg
                    MsgBox(m_err, MsgBoxStyle.OkOnly, ParamList)
                End If
            End If

        End If

        Return (Err.Number)
' Reached by the GoTo above or by any run-time error; a g_oAppErr message of 20000 again
' suppresses the box.
L0:
        CalcMannLUTableWp = Err.Number
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CType(20000, String) Then
                Dim scap As String = Err.Description
                MsgBox(scap, MsgBoxStyle.OkOnly, ParamList)
            End If
        Else
            MsgBox(CStr(Err.Number & ", " & Err.Description), MsgBoxStyle.OkOnly, ParamList)
        End If

    End Function

    ''' <summary>
    ''' Copies the values of the chosen land-use field of every LandUse feature into new rows of the
    ''' LUManning table. It works in two passes. First a cursor over all features collects the
    ''' values into a dCollection keyed by the value itself. Then an edit session on the table's
    ''' workspace creates one row per key. Every failure goes through L1, which releases the cursor,
    ''' hides the progress bar and stops editing without saving, so rows stored before the failure
    ''' are discarded.
    ''' </summary>
    Private Function CalcMannLUTableWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal pHashtable As Hashtable) As Integer
        On Error GoTo L1
        Dim pFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureLayer As IFeatureLayer
        Dim pMouseCursor As IMouseCursor
        Dim pCustomForm As frmLandUseFields
        Dim pFeatureClass As IFeatureClass
        Dim sVal As String
        Dim lErr As Integer, lCounter As Integer

        pCustomForm = pHashtable("CustomForm")
        ' A busy mouse cursor exists only when debugging is off, and the SetCursor call below
        ' repeats this check because pMouseCursor stays Nothing otherwise.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If
        If cApLayers Is Nothing Then
            lErr = 20003
            m_strMsg = "Problem with the input layers,Operation cancelled!"
            GoTo L0
        End If
        If cApLayers.Count = 0 Then
            lErr = 20003
            m_strMsg = "Problem with input layers,Operation cancelled!"
            GoTo L0
        End If

        Dim pApLayer As ApLayer
        ' With a program debug level above zero, each layer's tag name and description are
        ' appended to m_strMsg and shown before any work begins.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pApLayer In cApLayers.Values
                lCounter = lCounter + 1
                m_strMsg = m_strMsg & "Layer" & lCounter & "=" & pApLayer.TagName & vbCrLf
                m_strMsg = m_strMsg & pApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(m_strMsg, MsgBoxStyle.OkOnly, sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If
        m_pApp.StatusBar.Message(0) = "Creating LU-Manning table..."

        'source layers
        Dim pApSourceLayer As ApLayer
        pApSourceLayer = cApLayers.GetApLayerByTagName("LandUse")
        pFeatureLayer = CType(pApSourceLayer.pLayer, IFeatureLayer)
        pFeatureClass = pFeatureLayer.FeatureClass
        Dim cTable As ITable
        cTable = pFeatureClass

        Dim pApDestLayer As ApLayer
        pApDestLayer = cApLayers.GetApLayerByTagName("LUManning")
        Dim pDestDataTable As ITable = pApDestLayer.pTable
        If pDestDataTable Is Nothing Then
            lErr = 20003
            m_strMsg = "Failed to validate LUManning table."
            GoTo L0
        End If
        Dim uFields As ApField = pApDestLayer.Fields.GetApFieldByTagName("N_Value")
        Dim aField As ApField = pApSourceLayer.Fields.GetApFieldByTagName("LUCode")
        ' The field name picked in the form becomes the source field. The LUCode field descriptor
        ' is renamed to it and both nodes are updated, and the same name is used for the LUManning
        ' column.
        sVal = Trim(pCustomForm.cboFields.Text)

        aField.Name = sVal
        aField.UpdateNode()
        pApSourceLayer.UpdateNode()
        Dim lField As Integer = pFeatureClass.FindField(sVal)
        Dim lNValueField As Integer = pDestDataTable.FindField(uFields.Name)
        Dim lLUManningField As Integer = pDestDataTable.FindField(sVal)
        ' When the LUManning table lacks a column of that name, a string field of length 32 is
        ' added, and the index is looked up again so the row writes below target it.
        If lLUManningField < 0 Then 'Add LUManning field in LUManning
            MiscUtil.AddField2(pDestDataTable, sVal, sVal, False, esriFieldType.esriFieldTypeString, 32, 0, 100)
        End If
        lLUManningField = pDestDataTable.FindField(sVal)
        ' The chosen field name is kept in g_sLUFieldName for use outside this class.
        GeoRasNetConfig.g_sLUFieldName = sVal
        ' No query filter is given, so the cursor visits every feature; False requests a
        ' non-recycling cursor.
        pFeatureCursor = pFeatureClass.Search(Nothing, False)
        pFeature = pFeatureCursor.NextFeature
        Dim aCollection As dCollection = New dCollection()
        Do While (Not pFeature Is Nothing)
            ' A null code stops the whole operation with text naming the feature's OID; no rows
            ' have been written, because editing has not started yet.
            If MiscUtil.IsDataNull(pFeature, lField) Then
                lErr = 20000
                m_strMsg = vbCrLf & "Landuse field value is not valid " & vbCrLf & _
                "for LandUse feature OID = " & pFeature.OID
                GoTo L0
            End If
            sVal = pFeature.Value(lField)

            ' Each value is stored under itself as the key, and the second pass writes one row per
            ' key returned by ReturnKeys.
            aCollection.Add(sVal, sVal)

            pFeature = pFeatureCursor.NextFeature
        Loop

        'If editing has not been started in the calling component
        'We have a problem
        Dim pDs As IDataset
        Dim pWs As IWorkspace
        Dim pRow As IRow
        pDs = pDestDataTable
        pWs = pDs.Workspace
        ' Edits are made in the workspace that holds the LUManning table, which is why OnClick
        ' closes any session already open.
        m_pEditor.StartEditing(pWs)

        Dim pVal As Object
        Dim pTrackCancel As ITrackCancel
        Dim pStepProgr As IStepProgressor
        Dim pMessage As IStatusBar
        pTrackCancel = New CancelTracker
        pMessage = m_pApp.StatusBar
        pStepProgr = pMessage.ProgressBar
        pStepProgr.Show()
        ' The progress range is set only when values exist; with an empty collection the loop
        ' below does nothing and the bar is simply shown and hidden.
        If aCollection.Count > 0 Then
            pStepProgr.MaxRange = aCollection.Count
            pStepProgr.MinRange = 0
            pStepProgr.Message = "Creating LU-Manning table..."
            pStepProgr.StepValue = 1
            pStepProgr.Position = 0
        End If

        lCounter = 0
        For Each pVal In aCollection.ReturnKeys
            ' Cancellation is checked before each row; when it is reported, the exit path discards
            ' all rows stored so far.
            If pTrackCancel.Continue = False Then
                lErr = 20000
                m_strMsg = "Operation cancelled by the user!"
                GoTo L0
            End If
            lCounter = lCounter + 1
            pStepProgr.Step()
            pStepProgr.Message = "Adding row " & lCounter & " ... Hit Esc to Cancel"
            sVal = aCollection.GetValue(pVal)

            pRow = pDestDataTable.CreateRow
            ' Only the land-use code column is written in each new row.
            pRow.Value(lLUManningField) = sVal
            pRow.Store()
        Next pVal

        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        ' On success the edits are saved if the session is still open.
        If m_pEditor.EditState <> ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then 'Stops editing,
            m_pEditor.StopEditing(True)
        End If

        CalcMannLUTableWk = Err.Number
        pStepProgr.Hide()
        Exit Function
' Checks in this function jump here to report m_strMsg through ApErrorHandler, then fall through
' into the L1 cleanup, which run-time errors reach directly.
L0:
        GeoRasNetConfig.ApErrorHandler(20001, "CalcMannLUTableWk", m_strMsg)
L1:
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        CalcMannLUTableWk = Err.Number
        If Not pStepProgr Is Nothing Then
            pStepProgr.Hide()
        End If
        ' Edits are discarded on every failure path.
        If m_pEditor.EditState <> ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then 'Stops editing
            m_pEditor.StopEditing(False)
        End If
        ' m_err receives the text that CalcMannLUTableWp shows; a g_oAppErr message of 20000
        ' leaves m_err unchanged.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CType(20000, String) Then
                Dim scap As String = Err.Description
                m_err = scap
            End If
        Else
            m_err = CStr(Err.Number & ", " & Err.Description)
        End If

    End Function


    '** \param sTableName Table name to search for
    '* \param pMap Map to search for STAs
    '* \return The StandAloneTable if one is found, else nothing
    Private Function GetStandAloneTable(ByVal sTableName As String, ByVal pMap As IMap) As IStandaloneTable
        ' Names are compared exactly and the first match wins; the variable is reset to Nothing
        ' after each miss, so a map with no matching table, or no tables at all, yields Nothing.
        Dim iCount As Integer
        Dim pStAloTabColl As IStandaloneTableCollection
        pStAloTabColl = pMap
        Dim pStanAloTab As IStandaloneTable
        For iCount = 0 To pStAloTabColl.StandaloneTableCount - 1
            pStanAloTab = pStAloTabColl.StandaloneTable(iCount)
            If pStanAloTab.Name = sTableName Then
                Exit For
            End If
            pStanAloTab = Nothing
        Next

        Return (pStanAloTab)
    End Function

End Class
