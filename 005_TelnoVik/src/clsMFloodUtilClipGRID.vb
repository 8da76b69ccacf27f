' Adds an ArcMap command that cuts a floodplain GRID down to one floodplain polygon and saves the
' result as a permanent GRID in the configured output folder. OnClick first checks that the output
' folder is set and that the document is saved. It then closes any edit session and calls
' ClipGRIDWp in interactive mode. ClipGRIDWp collects the three layers through frmClipGRID and
' passes them to ClipGRIDWk. ClipGRIDWk validates them, extracts the raster inside the polygon,
' writes and reopens the GRID, and adds it to the map. Failures come back as integer codes, and
' the message text is left in m_err for ClipGRIDWp to show.
Option Strict Off
Option Explicit On

Imports ESRI.APWR.ApFramework.ApConfigBasic
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.APWR.ApUtilities

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.ApFramework.ApConfigWork
Imports ESRI.APWR.GISXDE.ApArcGISCommunicator
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.APWR.GISXDE.ApGISUtils
Imports ESRI.ArcGIS.AnalysisTools
Imports System.Runtime.InteropServices

<ComClass(clsMFloodUtilClipGRID.ClassId, clsMFloodUtilClipGRID.InterfaceId, clsMFloodUtilClipGRID.EventsId)>
Public Class clsMFloodUtilClipGRID
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs fix the COM identity under which the command is registered. Changing them
    ''' makes ArcMap see a different command, so toolbars that held the old one lose it.
    ''' </summary>
    Public Const ClassId As String = "4A8B2DFC-7FC1-4ED0-BE6D-8045A30C7808"
    Public Const InterfaceId As String = "0C95535C-A63F-45BF-A674-9B4A65766645"
    Public Const EventsId As String = "8FCB0B09-DFB5-4EC3-8D5F-A89C9D4391DD"
#End Region

#Region "Class Data"
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    ''' <summary>
    ''' Configuration object used throughout for the output folder, help file, debug flag and error
    ''' reporting. OnCreate also assigns it to g_GeoRASNetConfig.
    ''' </summary>
    Dim GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' ClipGRIDWk builds this message on failure, and ClipGRIDWp reads it after the call to decide
    ''' what to show.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ESRI.APWR.ApFramework.ApConfig
    Private m_pLayer As ILayer
    Private m_pInputGDS As IGeoDataset
    Private m_pInputSurfGDS As IGeoDataset
    Private m_pOutFClass As IFeatureClass
    Private m_pUniqueIDExt As UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean
    ''' <summary>
    ''' Created with the instance; ClipGRIDWk uses it only to add the finished GRID to the map.
    ''' </summary>
    Private m_pUtils As ESRI.APWR.ApFramework.ApUtilsGen = New ESRI.APWR.ApFramework.ApUtilsGen
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Registering under the MxCommands category is what lists the command in ArcMap's
        ' Customize dialog; Unreg removes that entry.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Sets the text ArcMap shows for the command. A failure here is shown in a message box instead
    ''' of being thrown, so the command object is still created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Clip GRID"
            m_category = "GeoRasNet"
            m_message = "Clip GRID"
            m_toolTip = "Clip GRID"
            m_name = "Clip GRID"
            m_helpID = 25
            ' The help file comes from the GeoRAS configuration, and m_helpID 25 selects the topic
            ' within it.
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ax As Exception
            MsgBox("ApCommand construction failure: " & ax.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Only an ArcMap hook is accepted. With any other hook m_pApp stays Nothing and the
    ''' configuration is not loaded here.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                ' Loads the XML configuration when the command is created; OnClick reloads it on
                ' every click before reading the output folder.
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
                GeoRasNetConfig.g_GeoRASNetConfig = Me.GeoRasNetConfig
            End If
        Catch ax As Exception
            ShowMsg("ApCommand creation failure: " & ax.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1)
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Runs on each click in a fixed order: configuration reload, output folder check,
    ''' saved-document check, closing the edit session, then the clip. Any step that fails ends the
    ''' click without clipping.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim bSaved As Boolean

        Try

            Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            ' Nothing is tested separately because calling Trim on it would throw; both a Nothing
            ' folder and an all-blank folder stop the click.
            If (GeoRasNetConfig.g_sOutDirFullName Is Nothing) Then
                MsgBox("Please setup analysis for post-processing first!", MsgBoxStyle.OkOnly, "RAS Postprocessing")
                Exit Sub
            Else
                If GeoRasNetConfig.g_sOutDirFullName.Trim.Length = 0 Then
                    MsgBox("Please setup analysis for post-processing first!", MsgBoxStyle.OkOnly, "RAS Postprocessing")
                    Exit Sub
                End If
            End If

            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' IsDocumentSaved prompts with the given text and returns False while the document is
            ' still unsaved, which ends the click.
            bSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If Not bSaved Then Exit Sub
            m_pEditor = ApConfigWork.Editor
            If Not GeoRasNetConfig.g_bXmlLoaded Then
                Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

            ' Without the ApFramework program manager none of the later calls can run, so the
            ' click ends silently.
            If (ApConfigWork.pApProgMgr Is Nothing) Then

                Exit Sub

            End If

            'assign app helptopic properties to those set in the element
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "LeveesProfileCompletion", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.pResAPFRAMEWORK_HELPTOPIC_KEY), "")
            ' Falls back to the command caption when the configuration gives no help topic.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' An open edit session is ended before clipping. Yes keeps the pending edits and No
            ' discards them.
            If (m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Levee Profile") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Passes 0 as the silent flag, so ClipGRIDWp reports errors in message boxes.
            ClipGRIDWp(0, m_pApp)


        Catch ax As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " + ax.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the Spatial Analyst extension by name. If it is found, it is switched on when not
    ''' already enabled and the property returns True. If it is not found, the property returns
    ''' False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim bReturn As Boolean
            m_enabled = False
            Dim pExtManager As ESRI.ArcGIS.esriSystem.IExtensionManager
            Dim pExtension As ESRI.ArcGIS.esriSystem.IExtensionConfig
            Dim pEnumExt As ESRI.ArcGIS.esriSystem.IEnumUID
            If pExtension Is Nothing Then
                pExtension = CType(m_pApp.FindExtensionByName("Spatial Analyst"), ESRI.ArcGIS.esriSystem.IExtensionConfig)
            End If
            If Not pExtension Is Nothing Then
                If (pExtension.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled) Then
                    bReturn = True
                Else
                    pExtension.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
                    bReturn = True
                End If
            Else
            End If

            Return bReturn
        End Get
    End Property

    ''' <summary>
    ''' Repeats the OnCreate setup from the application handed to ClipGRIDWp, so the public entry
    ''' point has its fields set even when called directly. Exceptions are swallowed and leave the
    ''' fields as they were.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)

        Try
            m_pApp = CType(hook, IApplication)
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            ' ClipGRIDWk later searches this focus map for the layer it adds.
            m_pMap = m_pMXDoc.FocusMap
            m_pEditor = ApConfigWork.Editor
            ' Load configuration file
            If Not GeoRasNetConfig.g_bXmlLoaded Then
                Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Takes the floodplain polygon, the floodplain GRID and the name of the clipped GRID in
    ''' frmClipGRID, then runs ClipGRIDWk on them. Returns its result, or the error number.
    ''' </summary>
    Public Function ClipGRIDWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        Dim sMsg As String
        Const sTitle As String = "Clip GRID"
        ' Any runtime error jumps to errHandler, which returns the error number and shows it.
        On Error GoTo errHandler
        Call Init(pApp)
        ' Checked after Init because the layer form and both parameter lists go through the
        ' program manager.
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Floodplain polygon and GRID in, the clipped GRID out (named in the output folder).
        Dim pFormParams As ArrayList = MiscUtil.Layers2ArrayList("FloodPolygon,FloodplainGRID,ClippedGRID", "1,1,0", "0,0,8", "0,1,1", "4,0,0", "", "", _
            "FloodPolygon,FloodplainGRID,ClippedGRID", "Floodplain Polygon, Floodplain GRID, Clipped Floodplain GRID", "FloodPolygon, FloodplainGRID, ClippedGRID")
        ' Packs the title, help file and topic, the silent flag as text, the focus map's element
        ' name and the configuration node for the form wrapper.
        Dim pParams As ArrayList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(isilent), _
            ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        ' Shows frmClipGRID and returns the user's picks in a dCollection. Nothing means the
        ' wrapper could not build the layer list, which is reported and returned as 20001.
        Dim pcollection As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, pFormParams, pParams, New Collection, New frmClipGRID, Nothing)
        If pcollection Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, sTitle, sMsg)
            Return 20001
        End If
        ' Key "0" holds the layers; when it is Nothing, key "1" holds the error ("20000": cancelled).
        Dim pApLayers As ApLayers = pcollection.GetValue(CStr(0))
        If pApLayers Is Nothing Then
            GeoRasNetConfig.g_oAppErr = pcollection.GetValue(CStr(1))
            ' Code 20000 marks a user cancel, so only other errors are shown; in both cases 20000
            ' is returned.
            If Not GeoRasNetConfig.g_oAppErr Is Nothing AndAlso GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                MsgBox(GeoRasNetConfig.g_oAppErr.ToString() & " Problem with input themes.  Operation cancelled!", MsgBoxStyle.OkOnly, sTitle)
            End If
            Return 20000
        End If

        ' The value returned by ClipGRIDWk becomes this function's return value unchanged.
        ClipGRIDWp = ClipGRIDWk(ApConfigWork.pApProgMgr, pApLayers, sTitle)
        ' The stored message is shown only in interactive mode, only for a non-zero code other
        ' than the cancel code 20000, and only when ClipGRIDWk left text in m_err.
        If isilent = 0 AndAlso ClipGRIDWp <> 0 AndAlso ClipGRIDWp <> 20000 AndAlso m_err <> "" Then
            MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)
        End If
        Exit Function

errHandler:
        ClipGRIDWp = Err.Number
        MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
    End Function

    ''' <summary>
    ''' Returns 0 on success, -99 when extraction gives no raster and 1 when the GRID cannot be
    ''' saved. Otherwise it returns the error number current when control reaches errHandler. A
    ''' failed validation step sets iStatus and sMsg, skips the rest of the nested steps and drops
    ''' through to the ApErrorHandler call at the end.
    ''' </summary>
    Public Function ClipGRIDWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer


        Dim pApMap As ApMap
        Dim iReturn As Integer
        Dim iStatus As Integer
        Dim pApLayer As ApLayer
        Dim iCnt As Integer

        Dim sMsg As String
        Dim pCursor As IMouseCursor

        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim sLyrName As String

        Dim pPolygon As IPolygon
        Dim dFOI As Double
        Dim i As Integer


        Const iNumTicks As Integer = 1
        Dim dArea As Double

        Dim pLayer As ILayer
        Dim pInFl As ApLayer

        On Error GoTo errHandler

        ' With no output folder the function returns 0 after the message box, since no error has
        ' been raised.
        If GeoRasNetConfig.g_sOutDirFullName.Trim.Length = 0 Then
            MsgBox("Please setup analysis for post-processing first!", MsgBoxStyle.OkOnly, "RAS Postprocessing")
            Exit Function
        End If


        ' The wait cursor object is created only when debugging is off. The same test guards its
        ' use further down, so it is never called while Nothing.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pCursor = New MouseCursorClass
        If (cApLayers Is Nothing) Then
            iStatus = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
        Else
            If cApLayers.Count = 0 Then
                iStatus = 20003
                sMsg = "Problem with input layers,Operation cancelled!"
            Else
                iCnt = 0
                ' At a debug level above 0, every input layer's tag and description is listed in
                ' one message box before any work starts.
                If (pApProgMgr.pUtils.ProgDebugLevel > 0) Then
                    For Each pApLayer In cApLayers.Values
                        iCnt = iCnt + 1
                        sMsg = sMsg & "Layer" & iCnt & "=" & pApLayer.TagName & vbCrLf
                        sMsg = sMsg & pApLayer.ToString("  ") & vbCrLf
                    Next pApLayer

                    MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
                End If
                If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pCursor.SetCursor(2)
                m_pApp.StatusBar.Message(0) = "Clipping GRID ..."


                ' These tag names match the names passed to Layers2ArrayList in ClipGRIDWp.
                pInFl = cApLayers.GetApLayerByTagName("FloodPolygon")

                Dim pFeatLyr As IFeatureLayer
                pFeatLyr = CType(pInFl.pLayer, IFeatureLayer)

                ' An invalid layer has lost its data source, so its FeatureClass cannot be read.
                If Not pFeatLyr.Valid Then
                    sMsg = "Floodplain feature layer does not point to data source, exiting."
                    iStatus = 20003
                Else

                    Dim pFc As IFeatureClass
                    pFc = pFeatLyr.FeatureClass

                    Dim lFeatCnt As Long
                    lFeatCnt = pFc.FeatureCount(Nothing)
                    ' The clip uses a single polygon, so the class must hold exactly one feature.
                    ' For example, 0 features or 2 features both fail with 20003.
                    If lFeatCnt <> 1 Then
                        iStatus = 20003
                        sMsg = "More or less than 1 feature found in floodplain layer." & vbLf & _
                        "Only one feature should be present."
                    Else

                        Dim pApLyr As ApLayer
                        pApLyr = cApLayers.GetApLayerByTagName("FloodplainGRID")
                        If (pApLyr.pLayer Is Nothing) Then
                            iStatus = 20003
                            sMsg = "Floodplain GRID layer not found, exiting"
                        Else
                            Dim pRLayerMask As IRasterLayer
                            pRLayerMask = CType(pApLyr.pLayer, IRasterLayer)
                            Dim pRaster As IRaster
                            pRaster = pRLayerMask.Raster


                            Dim pCostGDS As IGeoDataset

                            If Not pFc Is Nothing Then
                                pFeatCursor = pFc.Search(Nothing, False)
                            End If
                            ' Only the first feature is read, and its shape becomes the clip
                            ' polygon. The cursor is released as soon as that one feature is
                            ' fetched.
                            If Not pFeatCursor Is Nothing Then
                                pFeature = pFeatCursor.NextFeature
                                MiscUtil.ReleaseComObject(pFeatCursor)
                            End If

                            If Not pFeature Is Nothing Then
                                pPolygon = pFeature.Shape
                            End If
                            Dim pGDS As IGeoDataset
                            pGDS = pRaster

                            Dim pclipGDs As IGeoDataset
                            Dim pFLayer As ApLayer

                            ' Extracts the cells of the floodplain GRID that lie inside the
                            ' polygon, using the ApFramework utilities. A Nothing result means the
                            ' extraction failed.
                            pclipGDs = ApConfigWork.pApProgMgr.pUtils.ExtractByPolygon(CType(pRaster, IGeoDataset), pPolygon, 6, 0.0)


                            If pclipGDs Is Nothing Then
                                MsgBox("Clipping operation failed", MsgBoxStyle.OkOnly)
                                ' Returns -99 after its own message box without setting m_err.
                                Return -99
                            Else
                                ' The ClippedGRID entry carries the output name typed in the form,
                                ' and its Name becomes the GRID name.
                                pFLayer = cApLayers.GetApLayerByTagName("ClippedGRID")

                                If Not pFLayer Is Nothing Then
                                    Dim pclipGrid As IRaster
                                    Dim strPath As String
                                    Dim strName As String
                                    Dim pRasterDataset As IRasterDataset

                                    strPath = GeoRasNetConfig.g_sOutDirFullName
                                    strName = pFLayer.Name


                                    pclipGrid = CType(pclipGDs, IRaster)
                                    ' Writes the in-memory result as a permanent GRID named
                                    ' strName in the output folder. A Nothing dataset means the
                                    ' write failed, and the function returns 1.
                                    pRasterDataset = ApConfigWork.pApProgMgr.pUtils.MakePermanentGrid(pclipGrid, strPath, strName, Nothing, "", Nothing, Nothing, False)

                                    pclipGDs = CType(pclipGrid, IGeoDataset)
                                    If pRasterDataset Is Nothing Then
                                        Return 1
                                    Else

                                        If Not pclipGDs Is Nothing Then
                                            pRasterDataset = Nothing
                                            ' Reopened from disk by name and folder, so the layer
                                            ' added to the map is based on the saved GRID.
                                            pRasterDataset = ApConfigWork.pApProgMgr.pUtils.OpenRasterDataset(strName, strPath, Nothing)
                                            Dim pscore_Raster As IRaster
                                            pscore_Raster = pRasterDataset.CreateDefaultRaster

                                            ' Adds the layer under the same name, which is what
                                            ' GetRasterLayer looks up next.
                                            m_pUtils.AddRasterLayer(m_pApp, pscore_Raster, strName, True, True)
                                            Dim pscoreRasLayer As IRasterLayer

                                            ' GetRasterLayer returns the first raster layer with
                                            ' this name, ignoring case and searching inside group
                                            ' layers. When found, the layer is passed to
                                            ' tinUtil.ExpandLayer with False.
                                            pscoreRasLayer = CType(GetRasterLayer(m_pMap, strName), IRasterLayer)
                                            If Not (pscoreRasLayer Is Nothing) Then
                                                Call tinUtil.ExpandLayer(pscoreRasLayer, False)
                                            End If

                                            Dim pDoc As IMxDocument
                                            Dim pContentsView As IContentsView

                                            ' Refreshes the table of contents so the new layer
                                            ' shows at once.
                                            pContentsView = m_pMXDoc.CurrentContentsView
                                            pContentsView.Refresh(m_pMap)
                                        Else
                                            MsgBox("Failed to add clipped GRID to map", MsgBoxStyle.OkOnly)

                                        End If
                                    End If
                                End If
                                ' The success path returns Err.Number, which is 0 when no error
                                ' was raised along the way.
                                Return (Err.Number)
                            End If
                        End If
                    End If
                End If

            End If
        End If

        ' Reached only when a validation step fails. It reports sMsg with code 20003, then falls
        ' into errHandler, which copies the message into m_err.
        Call GeoRasNetConfig.ApErrorHandler(20003, "CalcXSElevationsWk", sMsg)
errHandler:
        ' If g_oAppErr holds a non-cancel error, m_err gets the current error description plus
        ' sMsg. If g_oAppErr is Nothing, m_err gets only the error number and description. A
        ' cancel leaves m_err unchanged.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim sDescription As String
                sDescription = Err.Description
                m_err = sDescription & vbLf & sMsg
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
        Return (Err.Number)

    End Function


    ''' <summary>
    ''' Walks every layer, including those inside group layers, and returns the first raster layer
    ''' whose name matches ignoring case. Returns Nothing when none matches or on error.
    ''' </summary>
    Private Function GetRasterLayer(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal sLayerName As String) As ILayer
        On Error GoTo ErrHandler
        Dim myEnumLayer As ESRI.ArcGIS.Carto.IEnumLayer
        ' Passing Nothing as the filter UID returns layers of every type, and True makes the walk
        ' descend into group layers.
        myEnumLayer = pMap.Layers(Nothing, True)
        myEnumLayer.Reset()
        Dim tpLayer As ESRI.ArcGIS.Carto.ILayer
        tpLayer = myEnumLayer.Next
        Do Until tpLayer Is Nothing
            ' Layers that share the name but are not raster layers are skipped.
            If TypeOf tpLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                ' UCase on both sides gives a case-insensitive match, so "ClipGrid" matches
                ' "CLIPGRID".
                If UCase(sLayerName) = UCase(tpLayer.Name) Then
                    GetRasterLayer = tpLayer
                    Exit Function
                End If
            End If
            tpLayer = myEnumLayer.Next
        Loop
        Exit Function
ErrHandler:
        MsgBox("error in clsMFloodDelineation::GetRasterLayer..." & vbCrLf & _
        Err.Description)
    End Function

End Class
