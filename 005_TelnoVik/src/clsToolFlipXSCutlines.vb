' An ArcMap command that reverses the digitized direction of cross-section cutline features.
' OnClick loads the configuration, requires the map document to be saved and closes any open
' editor session before calling XSFlipWp. XSFlipWp has the framework resolve the XSCutLines layer
' through its layer wrapper and hands the result to XSFlipWk. XSFlipWk reverses each selected
' feature, or every feature when nothing is selected, inside a workspace edit session and reports
' progress on the status bar. Errors move through On Error handlers: code 20000 marks an error
' already reported, and XSFlipWk leaves its message in m_err for XSFlipWp to show.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor

<ComClass(clsToolFlipXSCutlines.ClassId, clsToolFlipXSCutlines.InterfaceId, clsToolFlipXSCutlines.EventsId), _
 ProgId("TelnoVik.clsToolFlipXSCutlines")> _
Public NotInheritable Class clsToolFlipXSCutlines
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application; OnClick and XSFlipWk
    ''' dereference it without a check.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Error text written by XSFlipWk's error block and shown by XSFlipWp when the worker returns a
    ''' code other than 0 or 20000.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_application As IApplication
    Private m_bCancelled As Boolean
    Private m_pActiveView As IActiveView
    ''' <summary>
    ''' Wait cursor held while features are flipped; both exit paths of XSFlipWk reset it and set it
    ''' to Nothing.
    ''' </summary>
    Private m_Cur As ESRI.ArcGIS.Framework.IMouseCursor
    '----------------------------------------------------------------------------------------
#Region "Module"
	#Region "GUID"
		'// This GUID should be unique
		Public Const ClassId As String = "7542cf01-69a9-4e35-94ca-06a2d3d6e77f"
		'// This GUID should be unique, but may be reused if you need to implement multiple interfaces on your coclass
		Public Const InterfaceId As String = "51f7ccc0-c664-409f-a891-8598704dae71"
		'// This GUID should be unique, but may be reused if you need to implement multiple events on your coclass
		Public Const EventsId As String = "0397cabd-adee-4a71-ada2-f1ecfca23b13"
	#End Region
#End Region

#Region "Com Register Function"
	<ComRegisterFunction(), ComVisible(False)> _
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		#Region "ArcGIS Component category registrar generated code"
		ArcGISCategoryRegistration(registerType)
		#End Region
	End Sub

	<ComUnregisterFunction(), ComVisible(False)> _
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		#Region "ArcGIS Component category unregistrar generated code"
		ArcGISCategoryUnregistration(registerType)
		#End Region
	End Sub

	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The doubled braces escape to literal braces, so the key reads
		' HKEY_CLASSES_ROOT\CLSID\{guid}, using the GUID taken from ClassId.
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Register(regKey)

	End Sub
	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Unregister(regKey)

	End Sub

#End Region

	Public Sub New()
		MyBase.New()
		m_category = "GeoRasNet" 'localizable text 
		m_caption = "Flip Cross Section" 'localizable text
		m_message = "Flip Cross Section" 'localizable text
		m_toolTip = "Flip Cross Section" 'localizable text

		m_name = "Flip Cross Section" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

		' Use command name for CnxHelpID (note: if the help file is cnx based) set parameter to the  index id of the topic (integer)
		m_helpID = 56
		' # is prefix to indicate context. ID based.
		m_helpFile = GeoRasNetConfig.g_sHelpFileName

		Try
			Dim bitmapResourceName As String = [GetType]().Name & ".bmp"
		Catch ex As Exception
			System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
		End Try

	End Sub

	''' <summary>
	''' A configuration failure only shows a warning; enabling depends solely on whether the hook is
	''' an ArcMap application.
	''' </summary>
	Public Overrides Sub OnCreate(ByVal hook As Object)
		If (hook Is Nothing) Then
			Return
		End If
		m_application = hook

		Try
			If TypeOf hook Is IMxApplication Then
				m_pApp = CType(hook, IApplication)          'Open hook as IApplication
				m_pMXDoc = CType(m_pApp.Document, IMxDocument)          'Open Mxdocument as IMxDocument
				GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

			End If
		Catch ex As Exception
			ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
		Finally
		End Try


		'disable the command if there is no hook 
		If TypeOf hook Is IMxApplication Then
			m_enabled = True
		Else
			m_enabled = False
		End If
	End Sub


	Public Overrides Sub OnClick()
		Try
			GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
			m_pMXDoc = CType(m_pApp.Document, IMxDocument)          'Open Mxdocument as IMxDocument
			m_pMap = m_pMXDoc.FocusMap

			Dim bok As Boolean
			' Stops here when the document is still unsaved after the prompt, so nothing is
			' flipped.
			bok = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
			If bok = False Then
				Exit Sub
			End If

			m_pMXDoc = CType(m_pApp.Document, IMxDocument)          'Open Mxdocument as IMxDocument
			m_pMap = m_pMXDoc.FocusMap
			m_pEditor = ApConfigWork.Editor

			If GeoRasNetConfig.g_bXmlLoaded = False Then
				GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
			End If

			If ApConfigWork.pApProgMgr Is Nothing Then
				Exit Sub
			End If

			' The help topic comes from the framework configuration; when that is empty, the
			' caption is used instead.
			m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "", _
			  ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.helpCnxTopic), "", "")
			m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

			' Ending the ArcMap editor session first means XSFlipWk finds no edit session open,
			' starts its own and ends it afterwards. Otherwise XSFlipWk would reuse the editor's
			' session and then stop it with a save.
			If m_pEditor.EditState = esriEditState.esriStateEditing Then

				If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Flip XS Cutlines") = MsgBoxResult.Yes Then
					m_pEditor.StopEditing(True)
				Else
					m_pEditor.StopEditing(False)
				End If

			End If

			'************************
			'Flip
			'************************
			Dim res As Integer = XSFlipWp(0)

		Finally
		End Try
	End Sub

	''' <summary>
	''' Repeats OnClick's document and configuration setup without the save and editor checks. Any
	''' failure is shown as an error number and description.
	''' </summary>
	Private Sub Init(ByVal hook As Object)
		On Error GoTo L0

		m_pApp = CType(hook, IApplication)          'Open hook as IApplication
		m_pMXDoc = CType(m_pApp.Document, IMxDocument)          'Open Mxdocument as IMxDocument
		m_pMap = m_pMXDoc.FocusMap

		If GeoRasNetConfig.g_bXmlLoaded = False Then
			GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
		End If
		Exit Sub
L0:
		MsgBox(Err.Number & ", " & Err.Description)

	End Sub


	''' <summary>
	''' A nonzero isilent suppresses the message box for a worker failure. The return value is
	''' Err.Number, which is 0 when no error is pending.
	''' </summary>
	Public Function XSFlipWp(ByVal isilent As Integer) As Integer
		On Error GoTo L0
		If ApConfigWork.pApProgMgr Is Nothing Then
			MsgBox("ApFramework is not loaded, load the framework and try again!", MsgBoxStyle.OkOnly)
			Exit Function
		End If

		MiscUtil.GetPreProTerrainOptions()

		Dim sErrMsg As String
		Dim sMsg As String
		Dim cApLayers As ApLayers
		Dim cApDefLayers As dCollection
		Dim tmp As Integer


		' These values are passed by position to Layers2ArrayList to describe the requested layer.
		' The XSCutLines tag is the one XSFlipWk later looks up with GetApLayerByTagName.
		Const XSCUTLINES As String = "XSCutLines"
		Const COMPARE As String = "1"
		Const FEATLAYERSOURCE As String = "0"
		Const FEATLAYERATTACHMENT As String = "0"
		Const FEATLAYERCOPYABLE As String = "3"
		Const THEMENAME As String = ""
		Const FEATUREDATASETNAME As String = "False"
		Const TAGNAME As String = XSCUTLINES
		Const DEFAULTNAME As String = "XS Cut Lines"
		Const SHORTNAME As String = XSCUTLINES


		Dim varLayerArrayList As ArrayList
		Dim varLayerParamsArrayList As ArrayList
		Dim sTitle As String

        sTitle = "Flip Cross Sections"
		varLayerArrayList = MiscUtil.Layers2ArrayList(XSCUTLINES, COMPARE, FEATLAYERSOURCE, FEATLAYERATTACHMENT, FEATLAYERCOPYABLE, THEMENAME, FEATUREDATASETNAME, TAGNAME, DEFAULTNAME, SHORTNAME)
		' Restricts layer choices to the focus map, identified by its framework element name.
		Dim sLayerFilter As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)

		varLayerParamsArrayList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 0, sLayerFilter, ApConfig.ConfigNodeName(""))
		Dim varReturnedLayers As New Collection

		' On success, item 0 of the returned collection holds the ApLayers. When item 0 is
		' Nothing, item 1 carries the error object.
		cApDefLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, varLayerArrayList, varLayerParamsArrayList, varReturnedLayers, Nothing, Nothing)

		If cApDefLayers Is Nothing Then
			sErrMsg = "Problem with input themes.  Operation cancelled!"
		Else
			cApLayers = cApDefLayers.GetValue(0)

			If cApLayers Is Nothing Then
				sErrMsg = "Problem with input themes.  Operation cancelled!"
				GeoRasNetConfig.g_oAppErr = cApDefLayers.GetValue(1)
				If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
					' A message of 20000 means the error was already reported, so no second dialog
					' appears.
					If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
						sMsg = GeoRasNetConfig.g_oAppErr.ToString()
						MsgBox(sMsg & " " & sErrMsg, MsgBoxStyle.OkOnly, sTitle)
					End If
				End If
			Else
				tmp = XSFlipWk(ApConfigWork.pApProgMgr, cApLayers, sTitle) 'gets Err from this point

				' The worker returns 20000 for errors it has already handled and 0 for success.
				' Any other code shows m_err, unless silent mode is on.
				If Not (tmp = 20000) Then
					' 20000 is an error handled by this routine.
					If isilent = 0 Then
						If tmp = 0 Then
							'All done no errors problems Results are displayed in pgmWrk
						Else

							MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)


						End If
					End If
				End If

			End If

			Return Err.Number
		End If

		' Reached only when the wrapper returned nothing. After the handler is called with 20001,
		' execution falls into L0, which shows either g_oAppErr's description or the raw error.
		GeoRasNetConfig.ApErrorHandler(20001, "XSFlipWp", sErrMsg)
L0:
		XSFlipWp = Err.Number
		If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
			If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
				sMsg = Err.Description
				MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
			End If
		Else
			MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
		End If
	End Function

	''' <summary>
	''' Returns 0 on success, 20003 for a missing layer, an invalid layer or an empty layer, and
	''' otherwise the trapped error number.
	''' </summary>
	Private Function XSFlipWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
		On Error GoTo L0
		Dim pApLayer As ApLayer
		Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
		Dim pTable As ITable
		Dim pTrackCancel As ITrackCancel
		Dim sMsg As String
		Dim pStatusBar As IStatusBar
		Dim pProgress As IStepProgressor
		Dim i As Integer
		Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
		Dim pFeatSel As ESRI.ArcGIS.Carto.IFeatureSelection
		Dim pEditWS As IWorkspaceEdit
		Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
		Dim pxSectCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

		'****** new section using ApFramework **************

		If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
			m_Cur = New ESRI.ArcGIS.Framework.MouseCursor
			If Not m_Cur Is Nothing Then
				m_Cur.SetCursor(2)
			End If
		End If

		If cApLayers Is Nothing Then
			sMsg = "Problem with the input layers,Operation cancelled!"
			XSFlipWk = 20003
		ElseIf cApLayers.Count = 0 Then
			sMsg = "Problem with input layers,Operation cancelled!"
			XSFlipWk = 20003
		Else
			sMsg = ""

			' At a nonzero debug level, each resolved layer's tag and description is listed in a
			' dialog before the work starts.
			If pApProgMgr.pUtils.ProgDebugLevel > 0 Then

				For Each pApLayer In cApLayers.Values
					i = i + 1
					sMsg = sMsg & "Layer" & i & "=" & pApLayer.TagName & vbCr & vbLf
					sMsg = sMsg & pApLayer.ToString("  ") & vbCr & vbLf
				Next
				MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)

			End If


			' If no layer has this tag, pApLayer is Nothing and the next line raises an error that
			' jumps to L0.
			pApLayer = cApLayers.GetApLayerByTagName("XSCutLines")
			pFLayer = pApLayer.pLayer
			If Not pFLayer.Valid Then
				sMsg = "Cross-section feature layer invalid."
				XSFlipWk = 20003
			Else
				Dim pFC As IFeatureClass = pFLayer.FeatureClass
				Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset
				Dim pWS As IWorkspace
				Dim pxSect As IFeature
				Dim pCurve As ICurve
				Dim nRows As Integer

				If pFC.FeatureCount(Nothing) = 0 Then
					XSFlipWk = 20003
					sMsg = "No features found in cross-section layer."
				Else
					pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker
					pStatusBar = m_pApp.StatusBar
					pProgress = pStatusBar.ProgressBar
					pProgress.Show()
					pTable = pFC
					nRows = pTable.RowCount(Nothing)
					pFeatSel = pFLayer
					pSelSet = pFeatSel.SelectionSet
					' The selection decides the scope. With 3 of 120 features selected, the
					' progress range is 0 to 3 and only those 3 are reversed. With none selected,
					' the range is 0 to 120 and all of them are reversed.
					If pSelSet.Count > 0 Then
						nRows = pSelSet.Count
					Else
						nRows = pFC.FeatureCount(Nothing)
					End If
					If nRows > 0 Then
						pProgress.MaxRange = nRows
						pProgress.MinRange = 0
						pProgress.Message = "Flipping XSCutLine features ..."
						pProgress.StepValue = 1
						pProgress.Position = 0
					End If

					pDS = pFC
					pWS = pDS.Workspace
					pEditWS = pWS
					Dim pQueryFilt As IQueryFilter
					pQueryFilt = Nothing
					' A Nothing filter returns every row of the selection set or class. Passing
					' False for recycling makes each NextFeature return its own object, so it can
					' be changed and stored.
					If pSelSet.Count > 0 Then
						pSelSet.Search(pQueryFilt, False, pCursor)
					Else
						pCursor = pFC.Search(pQueryFilt, False)
					End If
					pxSectCursor = pCursor
					' An existing session is reused. Otherwise one is started with undo/redo
					' enabled, and the block below stops it.
					If Not pEditWS.IsBeingEdited() Then
						pEditWS.StartEditing(True)
					End If
					pxSect = pxSectCursor.NextFeature()
					Do While Not (pxSect Is Nothing)
						pProgress.Step()
						pProgress.Message = "Flipping XS Cutline OID " & pxSect.OID.ToString & " ... Hit Esc to Cancel"
						' The geometry is copied, reversed and assigned back, so the feature's
						' Shape setter receives the change. A line from A to B becomes B to A with
						' the same vertices.
						pCurve = pxSect.ShapeCopy
						pCurve.ReverseOrientation()
						pxSect.Shape = pCurve
						pxSect.Store()
						pxSect = pxSectCursor.NextFeature()
					Loop

					' The cursors are released before the edit session is stopped and saved.
					If Not pxSectCursor Is Nothing Then
						MiscUtil.ReleaseComObject(pxSectCursor)
						pxSectCursor = Nothing
					End If
					If Not pCursor Is Nothing Then
						MiscUtil.ReleaseComObject(pCursor)
						pCursor = Nothing
					End If

					' True saves all flips made in the session.
					If pEditWS.IsBeingEdited() Then
						pEditWS.StopEditing(True)
					End If

					m_pActiveView = m_pMap
					m_pActiveView.Refresh()

					If Not (m_Cur Is Nothing) Then
						m_Cur.SetCursor(0)
						m_Cur = Nothing
					End If

					pProgress.Hide()
					pProgress = Nothing
					' Exit Function skips L0, which is why the cleanup is repeated above for the
					' success path.
					XSFlipWk = Err.Number
					Exit Function
				End If
			End If
		End If

		' Reached for the 20003 cases, with sMsg holding the reason.
		GeoRasNetConfig.ApErrorHandler(XSFlipWk, "XSFlipWk", sMsg)
L0:

		' Cleanup runs on both handled and trapped errors; each step checks for Nothing because
		' the failure may come before the object was created.
		If Not pxSectCursor Is Nothing Then
			MiscUtil.ReleaseComObject(pxSectCursor)
			pxSectCursor = Nothing
		End If
		If Not pCursor Is Nothing Then
			MiscUtil.ReleaseComObject(pCursor)
			pCursor = Nothing
		End If

		If Not pProgress Is Nothing Then
			pProgress.Hide()
			pProgress = Nothing
		End If
		If Not (m_Cur Is Nothing) Then
			m_Cur.SetCursor(0)
			m_Cur = Nothing
		End If

		' Discards the open session's edits, so a failure partway through saves none of the flips
		' made in it.
		If Not pEditWS Is Nothing AndAlso pEditWS.IsBeingEdited() Then
			pEditWS.StopEditing(False)
		End If

		' When g_oAppErr holds 20000, m_err is left unchanged. Clearing g_oAppErr afterwards keeps
		' the next run from seeing a stale error.
		If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
			If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
				m_err = Err.Description
			End If
		Else
			m_err = Err.Number & ", " & Err.Description
			XSFlipWk = Err.Number
		End If
		GeoRasNetConfig.g_oAppErr = Nothing
	End Function
	''' <summary>
	''' Depends on m_pMap having been set by OnClick or Init.
	''' </summary>
	Private Sub DeactivateTool()
		Dim pActiveView As IActiveView = m_pMap
		pActiveView.Refresh()
	End Sub

End Class
