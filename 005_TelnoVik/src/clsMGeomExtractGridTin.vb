Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices

''' <summary>
''' Second item of the Terrain Tiles menu: cuts the terrain (a GRID, a TIN or a terrain dataset)
''' into one GRID or TIN per polygon of the terrain tile layer (frmGridTiles), written to a new
''' folder, and records each tile's TileName, TileDirectory and TerrainType (0 GRID, 1 TIN), the
''' fields the tiled-terrain tools read.
''' </summary>
<ComClass(clsMGeomExtractGridTin.ClassId, clsMGeomExtractGridTin.InterfaceId, clsMGeomExtractGridTin.EventsId)> _
Public Class clsMGeomExtractGridTin
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "C2BB3186-9C35-4FB6-BC0E-5E7A1BE07DF4"
    Public Const InterfaceId As String = "59E1ECFE-7629-4885-B119-74EB32BD82D7"
    Public Const EventsId As String = "FDFFDDBC-37AE-411D-8EE3-A7697FEA3AD0"
#End Region
    ''' <summary>
    ''' Set only in OnCreate, and only for an ArcMap hook; OnClick uses it unchecked, so with any
    ''' other hook the click fails at m_pApp.Document and ends in its Catch.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Title of every message box this command shows, including the save-edits prompt.
    ''' </summary>
    Private m_sTitle As String = "Extract Terrain Tiles"

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        MyBase.m_caption = "Extract Terrain Tiles"
        MyBase.m_category = "GeoRasNet"
        MyBase.m_message = "Extract Terrain Tiles"
        MyBase.m_toolTip = "Extract Terrain Tiles"
        MyBase.m_name = "Extract Terrain Tiles"
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The configuration is loaded again on each click, not only at creation.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            ' When IsDocumentSaved returns False the click ends and nothing is extracted.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip) Then Exit Sub
            ' The same editor is used here to close an open session and in ExtractGridTinWk to
            ' start and stop the session that stores the tile fields.
            m_pEditor = ApConfigWork.Editor
            ' Any open edit session is closed here; the tile fields are written in a session of
            ' their own.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                m_pEditor.StopEditing(MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, m_sTitle) = MsgBoxResult.Yes)
            End If

            ' The form takes the map from the shared application.
            GeoRasNetConfig.g_pApp = m_pApp
            ' The form is used inside Using so it is disposed even when Exit Sub leaves on cancel;
            ' ExtractGridTinWk is called within the block because it reads the form's controls
            ' after the modal ShowDialog returns.
            Using frm As New frmGridTiles
            frm.ShowDialog()
            If frm.UserCancelled Then Exit Sub
            ' The success message appears only when ExtractGridTinWk returns True; its failure
            ' paths return False, most after their own message.
            If ExtractGridTinWk(frm) Then MsgBox("Terrain tiles extracted successfully!", vbOKOnly, "TelnoVik")
            End Using
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' One output per tile, named "tile" plus the tile's HydroID (its OID where that is empty), in
    ''' the new folder OutputLocation\txtDirName: a GRID layer is clipped to the tile polygon, a
    ''' terrain dataset is made a GRID of the given cell size over the tile, and a TIN is copied and
    ''' hard-clipped to the tile. False, after a message, when a layer, field or step fails.
    ''' </summary>
    Private Function ExtractGridTinWk(ByVal frm As frmGridTiles) As Boolean
        Dim pCursor As IFeatureCursor = Nothing
        Try
            ' Both layers are found by name in the focus map; TryCast gives Nothing when the named
            ' tile layer is not a feature layer, which the check below catches.
            Dim pTileFL As IFeatureLayer = TryCast(ApConfigWork.apProgMgr.pUtils.GetpLayerByName(m_pMap, frm.LocationTile, False), IFeatureLayer)
            Dim pTerrain As ILayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(m_pMap, frm.cboTerrain.Text, False)
            If pTileFL Is Nothing OrElse pTerrain Is Nothing Then
                MsgBox("Failed to get the terrain tile or terrain layer!", vbOKOnly, m_sTitle)
                Return False
            End If
            ' A TIN layer always gives TIN tiles whatever option is chosen, and a GRID layer never
            ' does; a terrain dataset gives TIN only with radTin checked, which is then rejected
            ' just below, so a terrain dataset only ever yields GRID tiles.
            Dim bTin As Boolean = TypeOf pTerrain Is ITinLayer OrElse (TypeOf pTerrain Is ITerrainLayer AndAlso frm.radTin.Checked)
            If bTin AndAlso Not TypeOf pTerrain Is ITinLayer Then
                MsgBox("TIN tiles are cut from a TIN layer; choose GRID output for a terrain dataset.", vbOKOnly, m_sTitle)
                Return False
            End If

            Dim pTileFC As IFeatureClass = pTileFL.FeatureClass
            ' HydroID is optional: when it is missing FindField gives -1 and tile names fall back
            ' to the OID. The other three fields are required.
            Dim iHydroID As Integer = pTileFC.FindField(g_TT_HydroID)
            Dim iTileName As Integer = pTileFC.FindField(g_TT_TileName)
            Dim iTileDir As Integer = pTileFC.FindField(g_TT_TileDirectory)
            Dim iTerrainType As Integer = pTileFC.FindField(g_TT_TerrainType)
            If iTileName < 0 OrElse iTileDir < 0 OrElse iTerrainType < 0 Then
                MsgBox("Fields TileName, TileDirectory and TerrainType must exist in the tile feature class", MsgBoxStyle.OkOnly, m_sTitle)
                Return False
            End If

            ' CreateDirectory also succeeds when the folder already exists. The raster workspace
            ' opened on it is used only to save clipped GRID tiles.
            Dim sOutDir As String = System.IO.Path.Combine(frm.OutputLocation, frm.txtDirName.Text)
            System.IO.Directory.CreateDirectory(sOutDir)
            Dim pWS As IWorkspace = CType(New RasterWorkspaceFactory, IWorkspaceFactory).OpenFromFile(sOutDir, m_pApp.hWnd)
            Dim sSourcePath As String
            If TypeOf pTerrain Is ITerrainLayer Then
                sSourcePath = MiscUtil.GetCatalogPath4TerrainLayer(CType(pTerrain, ITerrainLayer))
            Else
                sSourcePath = MiscUtil.GetCatalogPath(pTerrain)
            End If

            ' OnClick has already closed any open session, so a new session on the tile workspace
            ' normally starts here; each failure path below stops it without saving, so a run that
            ' fails midway leaves none of its field values stored.
            If m_pEditor.EditState = esriEditState.esriStateNotEditing Then m_pEditor.StartEditing(CType(pTileFC, IDataset).Workspace)
            ' A non-recycling cursor gives each feature as its own object, so a tile can be stored
            ' while the cursor moves on.
            pCursor = pTileFC.Search(Nothing, False)
            Dim pTile As IFeature = pCursor.NextFeature
            Do Until pTile Is Nothing
                ' For example, HydroID 12 gives "tile12"; a tile whose HydroID is null and whose
                ' OID is 5 gives "tile5".
                Dim sName As String = "tile" & CStr(IIf(iHydroID >= 0 AndAlso Not MiscUtil.IsDataNull(pTile, iHydroID), pTile.Value(iHydroID), pTile.OID))
                m_pApp.StatusBar.Message(0) = "Extracting terrain for tile " & sName & "..."
                If bTin Then
                    ' The copy is hard-clipped by a shapefile holding the tile polygon.
                    Dim sOutTin As String = System.IO.Path.Combine(sOutDir, sName)
                    MiscUtil.CopyTIn(sSourcePath, sOutTin)
                    Dim sTemp As String = System.IO.Path.GetTempPath()
                    ' Each TIN tile gets its own clip shapefile in the temp folder, with a unique
                    ' name so the shapefiles of successive tiles do not collide.
                    Dim pClipFC As IFeatureClass = dbUtil.CreateShapefile(sTemp, MiscUtil.GetUniqueFileName(sTemp, "tclip", ".shp"), _
                        esriGeometryType.esriGeometryPolygon, False, False, CType(pTileFC, IGeoDataset).SpatialReference)
                    Dim pClip As IFeature = pClipFC.CreateFeature
                    pClip.Shape = pTile.ShapeCopy
                    pClip.Store()
                    ' Nothing from EditTin means the clip failed; the session is discarded and the
                    ' run ends.
                    If MiscUtil.EditTin(sOutTin, MiscUtil.GetArcCatalogPath(pClipFC) & " <None> <None> hardclip false") Is Nothing Then
                        m_pEditor.StopEditing(False)
                        Return False
                    End If
                ElseIf TypeOf pTerrain Is ITerrainLayer Then
                    ' A terrain dataset is rasterized over the tile's extent, its bounding
                    ' rectangle, at the cell size typed in the form.
                    If MiscUtil.Terrain2RasterGP(sSourcePath, sName, sOutDir, pTile.Extent, "", frm.txtCellSize.Text, True) Is Nothing Then
                        m_pEditor.StopEditing(False)
                        Return False
                    End If
                Else
                    ' A GRID layer is clipped to the tile polygon itself and saved as a GRID named
                    ' sName in the output folder.
                    Dim pClipped As IRaster = MiscUtil.ExtractUsingGP(pTerrain, CType(pTile.ShapeCopy, IPolygon), pTileFC)
                    If pClipped Is Nothing OrElse MiscUtil.SaveRaster(pClipped, pWS, "GRID", sName) Is Nothing Then
                        MsgBox("Failed to extract the terrain for tile " & sName, vbOKOnly, m_sTitle)
                        m_pEditor.StopEditing(False)
                        Return False
                    End If
                End If
                ' The fields are written only after the tile's output exists; TerrainType is 1 for
                ' a TIN tile and 0 for a GRID tile.
                MiscUtil.AssignFieldValue(pTile, iTileName, sName)
                MiscUtil.AssignFieldValue(pTile, iTileDir, sOutDir)
                MiscUtil.AssignFieldValue(pTile, iTerrainType, IIf(bTin, 1, 0))
                pTile.Store()
                pTile = pCursor.NextFeature
            Loop
            ' All tile field values are saved together once the last tile is done.
            m_pEditor.StopEditing(True)
            Return True
        Catch ex As Exception
            ' Any exception discards the session's edits, provided a session is still open.
            If Not m_pEditor Is Nothing AndAlso m_pEditor.EditState = esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)
            MsgBox(ex.Message, vbOKOnly, m_sTitle)
            Return False
        Finally
            ' Runs on every path, including the early Returns inside the loop, so the cursor is
            ' always released.
            If Not pCursor Is Nothing Then MiscUtil.ReleaseComObject(pCursor)
        End Try
    End Function
End Class
