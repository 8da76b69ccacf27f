' Provides an ArcMap command that turns the LeftBank and RightBank values stored on each
' cross-section cut line into point features in a BankPoints feature class. OnClick, or
' CreateBanks for callers that set MyApp, refreshes the document and focus map and then calls
' CreateBankPoints. CreateBankPoints resolves the cut-line class, finds or creates BankPoints in
' the same feature dataset, then empties and refills it inside an edit session. It returns 0 on
' success and -99 on any failure, and both callers show one generic message for any negative
' result. OnCreate or MyApp must run first, because the click path reads the application captured
' there.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgrExt

Imports System.Data.OleDb
Imports System.Collections.Generic
Imports ESRI.ArcGIS.DataSourcesGDB

''' <summary>
''' Exposed to COM under the three identifiers below so ArcMap can create the command; Reg and Unreg
''' add it to or remove it from the ArcMap command category during registration.
''' </summary>
<ComClass(clsMFloodCreateBanks.ClassId, clsMFloodCreateBanks.InterfaceId, clsMFloodCreateBanks.EventsId)> _
Public Class clsMFloodCreateBanks
    Inherits BaseCommand

#Region "Class Constant"
#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Registered COM identity of the command; changing these values makes ArcMap see it as a
    ''' different command.
    ''' </summary>
    Public Const ClassId As String = "4DD369B8-B75D-40C8-8F1A-4B2008E9F9D8"
    Public Const InterfaceId As String = "656FD549-1D7C-48D3-9E6D-D75BD2B79E91"
    Public Const EventsId As String = "F5A96E4B-71F4-4690-A86C-285272F3444B"
#End Region

#Region "Class instance declarations"
    ''' <summary>
    ''' Captured in OnCreate or set through MyApp. Without it, OnClick fails into its catch block
    ''' and CreateBanks silently does nothing.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    ''' <summary>
    ''' Focus map, refreshed on every run; used to find the cut-line layer and to add the BankPoints
    ''' layer at the end.
    ''' </summary>
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig

    Private m_pUtils As New ApUtilsGen
    Private m_pBitmap As Image
    Private m_sHelpTopic As String

    Const sTILEHYDROID As String = "HydroID"
    Const sTileName As String = "TileName"
    Const sTileDir As String = "TileDirectory"
    Const sTERRAINTYPE As String = "TerrainType"
    Const sGRIDPREFIX As String = "GRD"
    Const sLeftBank As String = "LeftBank"
    Const sRightBank As String = "RightBank"
    ''' <summary>
    ''' Name of the feature class looked up in the cut-line workspace and created there when
    ''' missing.
    ''' </summary>
    Const sBankPointLayerName As String = "BankPoints"
    ''' <summary>
    ''' Double field on each bank point; it holds the bank value copied from the cut line, which is
    ''' also the ratio used to place the point.
    ''' </summary>
    Const sBankPosition As String = "BankPosition"

    ''' <summary>
    ''' Editor fetched on each run of CreateBankPoints; its state decides whether this command owns
    ''' the edit session.
    ''' </summary>
    Dim m_pEditor As IEditor

#End Region

    ''' <summary>
    ''' Only sets the captions ArcMap shows for the command; a failure is reported in a message box
    ''' instead of stopping construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Bank Points"
            m_category = "GeoRasNet"
            m_message = "Bank Points"
            m_toolTip = "Bank Points"

            ' Is there a way to read this string from the Resource file?
            m_name = "Bank Points"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    '-----------------------------------------------------
    '  PURPOSE: Initializes the command and its associated
    '           handles.
    '-----------------------------------------------------
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try

            ' Determine what kind of hook it is. 
            '
            If TypeOf hook Is IMxApplication Then

                ' Any other hook type leaves m_pApp unset, so the command cannot run outside
                ' ArcMap.
                m_pApp = hook
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)

                ' Loads the project XML configuration once the application is known; OnClick loads
                ' it again before each run.
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    '-----------------------------------------------------
    '  PURPOSE: Occurs when this command is clicked
    '-----------------------------------------------------
    Public Overrides Sub OnClick()

        Try
            'Try to reinitialized config first
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")


            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' Check if document is saved
            Dim bOK As Boolean
            ' Stops before any data is touched unless the document has been saved.
            bOK = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If Not bOK Then Exit Sub


            Dim pMfr As Integer

            ' Every -99 path in CreateBankPoints has already shown its own specific message, so
            ' the user sees that message followed by this generic one.
            pMfr = CreateBankPoints()

            If pMfr < 0 Then
                MsgBox("Problems encountered while creating BankPoints layer", MsgBoxStyle.Information, "Read RAS Data")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    '-----------------------------------------------------
    '  PURPOSE: Occurs when this command is updated 
    '-----------------------------------------------------
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled; nothing checks whether the map holds the required layers until the
            ' command is clicked.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Order matters here: fields are checked before editing starts, the edit session is opened
    ''' before old points are deleted, and the delete runs only once the cut-line count is known to
    ''' be non-zero.
    ''' </summary>
    Private Function CreateBankPoints() As Integer
        ' A runtime error from here on jumps to ErrHandler, which releases the cursor, ends a
        ' session only if this method started it, and returns -99.
        On Error GoTo ErrHandler
        Dim pMouseCursor As IMouseCursor
        ' The cut-line class is cached in the shared config and looked up in the focus map only
        ' while that cache is empty. If no XSCutlines layer exists, the message below is shown.
        If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
            Dim pXcutLayer As IFeatureLayer
            pXcutLayer = m_pUtils.GetpLayerByFeatureClassName(m_pMap, "XSCutlines", False)

            If Not pXcutLayer Is Nothing Then
                GeoRasNetConfig.g_pXSectionFC = pXcutLayer.FeatureClass
            End If
            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                MsgBox("Cross cutlines not found in the focus map, exiting", vbOKOnly, "Create Bank Points Layer")
                Return -99
            End If
        End If


        ' The cursor stays Nothing in debug mode, so each later restore checks for Nothing first.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursorClass()
            pMouseCursor.SetCursor(2)
        End If

        'Delete all features in the BankPoint feature class if Bank Point feature class exists
        Dim pBankPointWksp As IWorkspace
        Dim pBankPointFC As IFeatureClass
        Dim pBankPointLayer As IFeatureLayer
        ' Bank points go into the same feature dataset and workspace as the cut lines. A cut-line
        ' class outside a feature dataset leaves this Nothing, and the next line raises into
        ' ErrHandler.
        Dim pBankPointFDataset As IFeatureDataset = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
        pBankPointWksp = pBankPointFDataset.Workspace
        pBankPointFC = m_pUtils.GetpFeatureClassInWorkspace(pBankPointWksp, sBankPointLayerName)
        ' When the class does not exist, an ApLayer definition with a single double BankPosition
        ' field is built and created as a point class in the cut-line dataset. The resulting layer
        ' is kept so it can be added to the map at the end.
        If pBankPointFC Is Nothing Then
            Dim pLayers As ApLayers
            Dim pFields As ApFields
            Dim pApLayer As ApLayer
            Dim pApField As ApField

            pLayers = New ApLayers
            pFields = New ApFields

            'Set field property for BankPosition field
            pApLayer = pLayers.Create(sBankPointLayerName, False, ApLayer.ApLayerType.apLayerTypeFeature, ApLayer.ApLayerCreation.apLayerCreateIfNotExist, pFields, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)

            pApLayer.TargetDataset = pBankPointFDataset.Name
            pApField = pApLayer.Fields.Create(sBankPosition, ApField.ApFieldMustExist.apFieldCreateIfNotExist, esriFieldType.esriFieldTypeDouble, sBankPosition, sBankPosition, 10, 5, sBankPosition, 1)
            'Add layer object to layer list
            pLayers.Add(pApLayer, pApLayer.TagName)
            'Add field object to field collection
            pFields.Add(pApField, pApField.TagName)
            'Create the Bank Point layer
            m_pUtils.CreateFeatureLayerFromApLayer(pApLayer, pBankPointWksp, "OID", "SHAPE", Nothing, Nothing, Nothing, Nothing, "", 0, False)
            pBankPointLayer = pApLayer.pLayer
            pBankPointFC = pBankPointLayer.FeatureClass


        Else
            Dim pBankPointTable As ITable
            pBankPointTable = pBankPointFC

            ' For an existing class, the map layer is looked up by alias and workspace path and
            ' may be Nothing; the end of the method then builds a hidden layer for it.
            pBankPointLayer = m_pUtils.GetpLayerByDatasetName(m_pMap, pBankPointFC.AliasName, pBankPointWksp.PathName)
        End If
        Dim pInBankPtPstField As Integer
        ' A BankPoints class that lacks BankPosition stops the run here, before any editing
        ' begins.
        pInBankPtPstField = pBankPointFC.FindField(sBankPosition)
        If pInBankPtPstField < 0 Then
            MsgBox("Position field not found in the BankPoints layer, exiting", vbOKOnly, "Read RAS Data")
            Return -99
        End If

        Dim pXSecFCLeftBankFieldID As Integer
        Dim pXSecFCRightBankFieldID As Integer
        pXSecFCLeftBankFieldID = GeoRasNetConfig.g_pXSectionFC.FindField(sLeftBank)
        pXSecFCRightBankFieldID = GeoRasNetConfig.g_pXSectionFC.FindField(sRightBank)

        If pXSecFCLeftBankFieldID < 0 Then
            MsgBox("LeftBank field not found in the XS Cutline layer, exiting", vbOKOnly, "Read RAS Data")
            Return -99
        End If
        If pXSecFCRightBankFieldID < 0 Then
            MsgBox("RightBank field not found in the XS Cutline layer, exiting", vbOKOnly, "Read RAS Data")
            Return -99
        End If


        m_pEditor = ApConfigWork.Editor()

        Dim bStartedEdit As Boolean = False
        ' Starts a session only if none is running. bStartedEdit records ownership, so this method
        ' saves or discards only a session it began itself.
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
            m_pEditor.StartEditing(pBankPointWksp)
            bStartedEdit = True
        End If

        Dim pXSecFCCursor As IFeatureCursor
        Dim pXSecFCFeature As IFeature
        'Loop through all the cross sectional cutlines storing the left and right bank
        'locations into the bank points file.

        pXSecFCCursor = GeoRasNetConfig.g_pXSectionFC.Search(Nothing, False)
        Dim lXSCutsCount As Integer
        ' Counted separately from the cursor so an empty class is rejected before anything is
        ' deleted, which leaves existing bank points intact.
        lXSCutsCount = GeoRasNetConfig.g_pXSectionFC.FeatureCount(Nothing)

        ' Nothing is written or deleted for an empty cut-line class.
        If lXSCutsCount = 0 Then
            MsgBox("No features found in the XS Cutline layer, exiting", vbOKOnly, "Read RAS Data")
            MiscUtil.ReleaseComObject(pXSecFCCursor)
            pXSecFCCursor = Nothing
            If bStartedEdit Then m_pEditor.StopEditing(False)
            If Not pMouseCursor Is Nothing Then pMouseCursor.SetCursor(0)
            Return -99
        End If

        ' Removes every existing bank point, so each run rebuilds the class from the current cut
        ' lines instead of appending to it.
        CType(pBankPointFC, ITable).DeleteSearchedRows(Nothing)

        pXSecFCFeature = pXSecFCCursor.NextFeature
        Dim sAttributeVal As String
        While Not pXSecFCFeature Is Nothing
            'Checking the left and right bank fileds of the Cross section layer
            sAttributeVal = ""
            ' A blank value, or one not above zero, becomes -99, the marker that skips that bank.
            ' The string is compared with 0 numerically, so non-numeric text raises into
            ' ErrHandler.
            sAttributeVal = MiscUtil.CheckNullFieldValue(pXSecFCFeature, pXSecFCLeftBankFieldID)

            Dim leftBank As Double
            Dim rightBank As Double
            Dim inCurve As ICurve2
            If sAttributeVal <> "" Then
                If sAttributeVal > 0 Then
                    leftBank = sAttributeVal
                Else
                    leftBank = -99
                End If
            Else
                leftBank = -99
            End If
            sAttributeVal = MiscUtil.CheckNullFieldValue(pXSecFCFeature, pXSecFCRightBankFieldID)
            If sAttributeVal <> "" Then
                If sAttributeVal > 0 Then
                    rightBank = sAttributeVal
                Else
                    rightBank = -99
                End If
            Else
                rightBank = -99
            End If
            inCurve = pXSecFCFeature.Shape


            Dim inLeftBankPoint, inRightBankPoint As IPoint
            Dim pBankPtFeature As IFeature

            If leftBank <> -99 Then

                inLeftBankPoint = New PointClass
                ' With asRatio True, the bank value is a fraction of the line length. For example,
                ' LeftBank 0.25 on a 400 unit cut line places the point 100 units from the line
                ' start, and 0.25 is what gets stored in BankPosition.
                inCurve.QueryPoint(esriSegmentExtension.esriNoExtension, leftBank, True, inLeftBankPoint)

                ' Each usable bank makes its own feature, so one cut line yields zero, one or two
                ' points.
                pBankPtFeature = pBankPointFC.CreateFeature()
                pBankPtFeature.Shape = inLeftBankPoint

                pBankPtFeature.Value(pInBankPtPstField) = leftBank
                pBankPtFeature.Store()

            End If

            'Insert Right Bank point
            If rightBank <> -99 Then

                inRightBankPoint = New PointClass
                inCurve.QueryPoint(esriSegmentExtension.esriNoExtension, rightBank, True, inRightBankPoint)

                pBankPtFeature = pBankPointFC.CreateFeature()
                pBankPtFeature.Shape = inRightBankPoint
                pBankPtFeature.Value(pInBankPtPstField) = rightBank
                pBankPtFeature.Store()

            End If

            pXSecFCFeature = pXSecFCCursor.NextFeature
        End While
        MiscUtil.ReleaseComObject(pXSecFCCursor)
        pXSecFCCursor = Nothing
        ' Saves and ends the edit session only when this command started it.
        If bStartedEdit AndAlso m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(True)
        End If

        If bStartedEdit AndAlso m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(True)
        End If

        Dim pUpdatelayer As IFeatureLayer
        ' The layer is added only if the map does not already show the class. The layer from
        ' creation is added as it is; otherwise a new hidden layer named by the class alias is
        ' built.
        pUpdatelayer = m_pUtils.GetpLayerByDatasetName(m_pMap, pBankPointFC.AliasName, pBankPointWksp.PathName)
        If pUpdatelayer Is Nothing Then
            If Not pBankPointLayer Is Nothing Then
                m_pMap.AddLayer(pBankPointLayer)
            Else
                pBankPointLayer = New FeatureLayerClass
                pBankPointLayer.FeatureClass = pBankPointFC
                pBankPointLayer.Name = pBankPointFC.AliasName
                pBankPointLayer.Visible = False
                m_pMap.AddLayer(pBankPointLayer)
            End If
        End If
        If Not pMouseCursor Is Nothing Then
            pMouseCursor.SetCursor(0)
            pMouseCursor = Nothing
        End If
        Return 0
' Reached from any runtime error after On Error. It releases the cut-line cursor if one was opened
' and ends a session started here without saving.
ErrHandler:
        MsgBox("Error while creating bank points: " & Err.Description, vbOKOnly, "Read RAS Data")
        If Not pXSecFCCursor Is Nothing Then MiscUtil.ReleaseComObject(pXSecFCCursor)
        If bStartedEdit Then m_pEditor.StopEditing(False)
        If Not pMouseCursor Is Nothing Then pMouseCursor.SetCursor(0)
        Return -99
    End Function

    ''' <summary>
    ''' Entry point for code that has set MyApp. Unlike OnClick, it skips the configuration reload
    ''' and the saved-document check, and it does nothing when no application is set.
    ''' </summary>
    Public Sub CreateBanks()
        'Program part
        'Begin Processing
        If Not m_pApp Is Nothing Then
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            Dim pMfr As Integer
            pMfr = CreateBankPoints()

            If pMfr < 0 Then
                MsgBox("Problems encountered while creating BankPoints layer", MsgBoxStyle.Information, "Read RAS Data")
            End If
        End If

    End Sub


    ''' <summary>
    ''' Lets a caller supply the application without going through OnCreate, which CreateBanks
    ''' depends on.
    ''' </summary>
    Public Property MyApp() As IApplication
        Get
            Return m_pApp
        End Get
        Set(ByVal Data As IApplication)
            m_pApp = Data
        End Set
    End Property

  
End Class
