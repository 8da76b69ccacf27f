' Shared GIS helpers on MiscUtil cover several jobs: dissolving a layer into a new class in the
' same workspace, converting a raster to polygons, reading registry values for layer visibility,
' checking whether a feature class exists, adding a raster file to a named map, and opening
' feature classes or tables from a full path into an Access geodatabase. A hydraulic-results group
' either imports the results file into a file geodatabase and writes each profile's elevations
' onto cut-line features, or runs an XSLT over that file to write Generic.xml. Shared state comes
' from the GeoRasNetConfig and ApConfigWork globals, which must be set first;
' GetPreProTerrainOptions fills two of those flags from configuration. Many functions trap errors
' with On Error and return Nothing, False or an empty string instead of raising, and several also
' show a message box.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Windows.Forms
Imports System.Drawing
Imports ESRI.APWR
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst

Partial Public Class MiscUtil

    ''' <summary>
    ''' Dissolves the layer's features on dissolveField into a new feature class named sOutputName,
    ''' created at the same path as pWS. It returns a new FeatureLayer wrapping the output, named by
    ''' its alias, or Nothing after a message on any failure.
    ''' </summary>
    Public Shared Function DissolveFeatures(ByVal pLayer As IFeatureLayer, ByVal pWS As IWorkspace, ByVal dissolveField As String, ByVal SummaryFields As String, ByVal sOutputName As String) As IFeatureLayer

        On Error GoTo errorhandler

        ' Dissolve takes an ITable, so the layer is used through that interface; a layer that does
        ' not expose ITable ends the function with Nothing.
        Dim pTable As ITable = pLayer
        Dim pInFC As IFeatureClass = pLayer.FeatureClass
        If pTable Is Nothing Then Return Nothing

        ' The output keeps the input's geometry type, as a simple feature class with a field named
        ' Shape.
        Dim pOutFCName As IFeatureClassName = New FeatureClassName
        With pOutFCName
            .FeatureType = esriFeatureType.esriFTSimple
            .ShapeFieldName = "Shape"
            .ShapeType = pInFC.ShapeType
        End With


        ' The output factory is chosen from the type of pWS, so the dissolved class is written
        ' with the same kind of storage as the input; for any other workspace type no factory
        ' ProgID is set.
        Dim pOutWSName As IWorkspaceName = New WorkspaceName

        ' Any local database is treated as Access.
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then   'misc 'access
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory.1"
        End If
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then   'file
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory.1"
        End If
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then   'sde
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.SdeWorkspaceFactory.1"
        End If

        pOutWSName.PathName = pWS.PathName

        Dim pOutDSName As IDatasetName = pOutFCName
        pOutDSName.Name = sOutputName
        pOutDSName.WorkspaceName = pOutWSName

        Dim pGeoProcessor As IBasicGeoprocessor
        pGeoProcessor = New BasicGeoprocessor
        ' False dissolves every row rather than only a selection; the summary-field string is
        ' passed through unchanged.
        Dim pOutTable As ITable = pGeoProcessor.Dissolve(pTable, False, dissolveField, SummaryFields, pOutDSName)
        ' The result is used as a feature class; if it does not expose IFeatureClass, the user is
        ' told and Nothing is returned.
        Dim pOutFC As IFeatureClass = pOutTable
        If (pOutFC Is Nothing) Then
            MsgBox("IFeatureClass QI Failed")
            Return Nothing
        Else
            DissolveFeatures = New FeatureLayer
            DissolveFeatures.FeatureClass = pOutFC
            DissolveFeatures.Name = pOutFC.AliasName
            Return DissolveFeatures
        End If

        Exit Function

' Any runtime error above jumps here, shows its description and yields Nothing.
errorhandler:
        MsgBox("error" & Err.Description)
        Return Nothing

    End Function

    'does not check to see if file exist even with full path
    Public Shared Function GridToPolygon(ByVal pGeoIn As IGeoDataset, ByVal pWS As IWorkspace, ByVal sName As String, ByVal sWeeding As Boolean) As IGeoDataset

        Dim pOpOut As IGeoDataset
        Dim pConvOp As IConversionOp
        On Error GoTo errorhandler

        ' The raster is converted to a polygon feature class named sName in pWS, with sWeeding
        ' passed as the weed flag; any failure shows its description and yields Nothing.
        pConvOp = New RasterConversionOp
        pOpOut = pConvOp.RasterDataToPolygonFeatureData(pGeoIn, pWS, sName, sWeeding)
        Return pOpOut

        Exit Function

errorhandler:
        MsgBox(Err.Description)
        Return Nothing

    End Function

    ''' <summary>
    ''' Reads a value through the late-bound WScript.Shell object, so sKey must be a full path
    ''' including the hive. Any failure, such as a missing key, returns an empty string instead of
    ''' raising.
    ''' </summary>
    Public Shared Function ReadRegistry(sKey As String) As String

        On Error GoTo noststus
        Dim WshShell As Object
        Dim iRet As Object
        WshShell = CreateObject("WScript.Shell")
        iRet = WshShell.RegRead(sKey)
        ReadRegistry = iRet
        Exit Function

noststus:
        ReadRegistry = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Reports whether newly added layers should start visible, from the application's own registry
    ''' setting; for an application that is neither type, the key stays unset.
    ''' </summary>
    Public Shared Function NewLayersVisible(pApp As IApplication) As Boolean


        Dim sRegKey As String
        If TypeOf pApp Is IMxApplication Then
            sRegKey = "HKEY_CURRENT_USER\Software\ESRI\ArcMap\Settings\LayerVisibility"
        ElseIf TypeOf pApp Is ESRI.ArcGIS.ArcScene.ISxApplication Then
            sRegKey = "HKEY_CURRENT_USER\Software\ESRI\ArcScene\Settings\LayerVisibility"
        End If

        Dim strval As String
        strval = ReadRegistry(sRegKey)
        ' Only a numeric value equal to 1 yields True: "1" gives True, "0" gives False, and an
        ' empty string from a missing key is not numeric, so it gives False.
        If IsNumeric(strval) Then
            Return CLng(strval) = 1
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Existence is tested by trying to open the class; any error, including a missing name,
    ''' returns False.
    ''' </summary>
    Public Shared Function IsFeatureClassInWorkSpace(ByVal strName As String, ByVal pFeatureWS As IFeatureWorkspace) As Boolean
        On Error GoTo notexist
        Dim pFeatClass As IFeatureClass = pFeatureWS.OpenFeatureClass(strName)
        Return True
notexist:
        Return False
    End Function

    ''' <summary>
    ''' Adds the raster at sGridName to the map named sMapName, creating the map if none has that
    ''' name. It skips the add when the map already has a layer with the raster's name, and errors
    ''' only show a message.
    ''' </summary>
    Public Shared Sub AddGridToArcMap(ByVal sGridName As String, ByVal sMapName As String, ByVal pApp As IApplication)

        Err.Clear()

        On Error GoTo errorhandler

        Dim pApUtil As New ApFramework.ApUtilsGen
        Dim pMxDoc As IMxDocument = pApp.Document
        Dim pMap As IMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, sMapName)
        If pMap Is Nothing Then
            pApUtil.AddNewMap(pMxDoc, sMapName)
            ' The code takes FocusMap as the map just added by AddNewMap.
            pMap = pMxDoc.FocusMap
        End If

        Dim pRasterLayer As IRasterLayer = New RasterLayer
        pRasterLayer.CreateFromFilePath(sGridName)

        ' Checks by layer name, which CreateFromFilePath derives from the file, so calling twice
        ' with the same grid adds it once.
        Dim pLayer As ILayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(pMap, pRasterLayer.Name, False)
        If pLayer Is Nothing Then
            pMap.AddLayer(pRasterLayer)
        End If

        pRasterLayer = Nothing
        pLayer = Nothing
        pMap = Nothing
        pMxDoc = Nothing

        Exit Sub

errorhandler:
        MsgBox("error in AddGridToArcMap..." & vbCrLf & Err.Description)

    End Sub

    ''' <summary>
    ''' Walks the dataset's subsets and returns True at the first feature class whose name equals
    ''' strName; other dataset types with that name do not count, and an error returns the flag as
    ''' it stood.
    ''' </summary>
    Public Shared Function IsFeatureClassInDataset(ByVal strName As String, ByVal pFeatureDS As IFeatureDataset) As Boolean
        On Error GoTo notexist
        Dim bEsists As Boolean = False
        Dim pEnumDataset As IEnumDataset = pFeatureDS.Subsets
        Dim pDataset As IDataset = pEnumDataset.Next
        Do Until pDataset Is Nothing
            If (pDataset.Type = esriDatasetType.esriDTFeatureClass And pDataset.Name = strName) Then
                bEsists = True
                Exit Do
            End If
            pDataset = pEnumDataset.Next
        Loop

        Return bEsists
        Exit Function

notexist:
        Return bEsists
    End Function

    ''' <summary>
    ''' Classic import: the RAS GIS export is read into the RasResults feature dataset of the
    ''' analysis geodatabase (output folder and geodatabase name as GetGeodatabase opens them),
    ''' through the data exchange importer the XML import uses; each profile's water elevations
    ''' then go onto the cut lines (a field per profile), as the XML import puts them. The caller
    ''' sets the spatial reference afterwards; it checks the result by opening the geodatabase.
    ''' </summary>
    Public Shared Sub DoGenericImport()
        ' Drops the last four characters of the short name, for example "Results.gdb" becomes
        ' "Results". The directory is concatenated without FixDirectoryName, so it must already
        ' end with a separator.
        Dim sGDB As String = GeoRasNetConfig.g_sOutDirFullName & GeoRasNetConfig.g_sGDBShortName.Substring(0, GeoRasNetConfig.g_sGDBShortName.Length - 4)
        Dim pXMLReader As New XmlTextReader(GeoRasNetConfig.g_sRASOFileFullName)
        ' With no resolver, external resources referenced by the results file are not fetched
        ' while it is read.
        pXMLReader.XmlResolver = Nothing
        ' Finally closes the reader even when the import throws; the exception still leaves this
        ' method, since nothing catches it.
        Try
            Call New GISXDE.GXDE().newGDEImporter.Import(pXMLReader, New GISXDE.Importer.GeoRasFormat With {.FeatureDatasetName = "RasResults"}, _
                GISXDE.ArcGISCommun.Workspaces.ConnectionParams.WSConnectionParamsFactory.getGDBWorkspaceConnection(sGDB))
        Finally
            pXMLReader.Close()
        End Try

        ' One Double field per ProfileDefinition row is added to XSCutlines, named by Profile and
        ' aliased by Alias; the fields must exist before the elevation loop writes into them.
        Dim pFWS As IFeatureWorkspace = GetFileGDB(sGDB)
        Dim pXSFC As IFeatureClass = pFWS.OpenFeatureClass("XSCutlines")
        Dim pTable As ITable = pFWS.OpenTable("ProfileDefinition")
        Dim pCursor As ICursor = pTable.Search(Nothing, False)
        Dim pRow As IRow = pCursor.NextRow
        While Not pRow Is Nothing
            AddField1(pXSFC, pRow.Value(pTable.FindField("Profile")), pRow.Value(pTable.FindField("Alias")), False, esriFieldType.esriFieldTypeDouble, 10, 0, 100)
            pRow = pCursor.NextRow
        End While
        pTable = pFWS.OpenTable("WaterElevationsByXSection")
        pCursor = pTable.Search(Nothing, False)
        pRow = pCursor.NextRow
        While Not pRow Is Nothing
            ' XSOID is the cut line's ObjectID. For example, a row with XSOID 12, Profile "PF1"
            ' and Elevation 101.5 sets feature 12's PF1 field to 101.5 and stores it; a profile
            ' with no matching field makes FindField return -1 and the assignment throws out of
            ' the method.
            Dim pXSF As IFeature = pXSFC.GetFeature(pRow.Value(pTable.FindField("XSOID")))
            pXSF.Value(pXSFC.FindField(pRow.Value(pTable.FindField("Profile")))) = pRow.Value(pTable.FindField("Elevation"))
            pXSF.Store()
            pRow = pCursor.NextRow
        End While
    End Sub

    ''' <summary>
    ''' Builds Generic.xml in the output folder by transforming the results file, and returns its
    ''' path. It returns "" when the parameters file is missing or on any error.
    ''' </summary>
    Public Shared Function GetGenericXMLFile() As String

        Dim sXSLTemp As String
        Dim pXSLCompiled As System.Xml.Xsl.XslCompiledTransform
        On Error GoTo errorhandler

        Dim sXMLGen As String = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "Generic.xml"

        'load up the ras output hydraulic table
        Dim pRasoDoc As New XmlDocument
        ' Loading the results file first makes a malformed file fail into the handler before any
        ' stylesheet work.
        pRasoDoc.Load(GeoRasNetConfig.g_sRASOFileFullName)

        'open up appropriate xslt file and replace parameter
        Dim pStylesheet As New XmlDocument
        ' The no-terrain stylesheet is used only when both the TIN path is blank and no terrain
        ' tile class is set; otherwise the parameters file is required.
        If Trim(GeoRasNetConfig.g_sTINFullName) = "" And GeoRasNetConfig.g_pTerrainTileFC Is Nothing Then
            pStylesheet.Load(FixDirectoryName(ApConfig.AppPath) & "RAS2GDBXMLNoDTM.xsl")
            pXSLCompiled = New System.Xml.Xsl.XslCompiledTransform
            pXSLCompiled.Load(pStylesheet)

        Else
            If Not IO.File.Exists(GeoRasNetConfig.g_sRASOutParamsXML) Then
                MsgBox("Failed to get file: " & vbLf & _
                        GeoRasNetConfig.g_sRASOutParamsXML & _
                        vbLf & "Start a new analysis to recreate the file")

                Return ""
            End If


            pStylesheet.Load(FixDirectoryName(ApConfig.AppPath) & "RAS2GDBXML.xsl")

            'change file path and save to a file
            sXSLTemp = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "tempstyle.xsl"


            Dim spStyle As String = pStylesheet.InnerXml
            ' Line breaks go between adjacent tags, then every occurrence of the text
            ' $rasoutparams anywhere in the markup becomes the parameters file path. The path is
            ' inserted raw, so characters that break XML would make LoadXml fail into the handler.
            spStyle = Replace(spStyle, "><", ">" & vbCrLf & "<")
            pStylesheet.LoadXml(Replace(spStyle, "$rasoutparams", GeoRasNetConfig.g_sRASOutParamsXML))

            pStylesheet.Save(sXSLTemp)

            pStylesheet = Nothing
            'create compiled xslt
            pXSLCompiled = New System.Xml.Xsl.XslCompiledTransform
            ' The stylesheet is compiled from the saved temporary file, so it is the substituted
            ' version that runs.
            pXSLCompiled.Load(sXSLTemp)

        End If


        'run compiled xslt
        Dim pOutResultDoc As New XmlDocument
        ' The transform writes straight to the Generic.xml path, replacing any earlier file there.
        pXSLCompiled.Transform(GeoRasNetConfig.g_sRASOFileFullName, sXMLGen)
        pOutResultDoc.Load(sXMLGen)

        Dim stxt As String = pOutResultDoc.InnerXml
        pOutResultDoc.LoadXml(Replace(stxt, "><", ">" & vbCrLf & "<"))

        ' In the no-terrain branch sXSLTemp was never set, and File.Exists returns False for
        ' Nothing, so no delete is attempted.
        If IO.File.Exists(sXSLTemp) Then
            IO.File.Delete(sXSLTemp)
        End If

        pRasoDoc = Nothing
        pStylesheet = Nothing
        pOutResultDoc = Nothing

        Return sXMLGen

        Exit Function

' Clears the result before the message, so callers can test for an empty string.
errorhandler:
        GetGenericXMLFile = ""
        MsgBox("Read RAS Data::GetGenericXML" & vbLf & Err.Description, vbOKOnly, "Read RAS Data")

    End Function

    ''' <summary>
    ''' Parses the path from the end: the last segment is the class name; if the segment before it
    ''' contains "mdb" anywhere, case-insensitively, it is the geodatabase file, otherwise it is
    ''' taken as a feature dataset and the geodatabase is one level up.
    ''' "C:\data\proj.mdb\Rivers\Reach" and "C:\data\proj.mdb\Reach" both open Reach from
    ''' C:\data\proj.mdb, and the dataset name plays no part in the open.
    ''' </summary>
    Public Shared Function GetFeatureClassFromPath(ByVal sFullname As String) As IFeatureClass
        On Error GoTo NonStatus
        Dim iSlashPos As Integer = InStrRev(sFullname, "\", , vbTextCompare)
        Dim sName As String = Right(sFullname, Len(sFullname) - iSlashPos)
        Dim sFCName As String = sName
        sFullname = Left(sFullname, iSlashPos - 1)

        iSlashPos = InStrRev(sFullname, "\", , vbTextCompare)
        sName = Right(sFullname, Len(sFullname) - iSlashPos)
        Dim iIsDSFC As Integer = InStr(1, sName, "mdb", vbTextCompare)

        Dim sFDSName As String
        Dim sGDBFName As String
        Dim sGDBPath As String
        If iIsDSFC = 0 Then
            sFDSName = sName
            sFullname = Left(sFullname, iSlashPos - 1)

            iSlashPos = InStrRev(sFullname, "\", , vbTextCompare)
            sName = Right(sFullname, Len(sFullname) - iSlashPos)
            sGDBFName = sName
            sFullname = Left(sFullname, iSlashPos - 1)

            sGDBPath = sFullname
        ElseIf iIsDSFC > 0 Then
            sFDSName = ""
            sName = Right(sFullname, Len(sFullname) - iSlashPos)
            sGDBFName = sName
            sFullname = Left(sFullname, iSlashPos - 1)

            sGDBPath = sFullname
        End If

        Dim sGDBFullPath As String = FixDirectoryName(sGDBPath) & sGDBFName
        Dim pPropertySet As IPropertySet = New ESRI.ArcGIS.esriSystem.PropertySet
        pPropertySet.SetProperty("DATABASE", sGDBFullPath)
        Dim pWorkspaceFactory As IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory
        Dim pWorkspace As IWorkspace = pWorkspaceFactory.Open(pPropertySet, 0)
        Dim pFWS As IFeatureWorkspace = pWorkspace

        ' Open runs first, so a path that cannot be opened lands in the handler, and this check
        ' decides only whether the class is then opened.
        If pWorkspaceFactory.IsWorkspace(sGDBFullPath) = True Then
            Return pFWS.OpenFeatureClass(sFCName)
        End If

        Return Nothing

        Exit Function
NonStatus:

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a table from a path of the form folder\file.mdb\table, using the same end-first
    ''' parsing as GetFeatureClassFromPath but without a feature dataset level. It shows a message
    ''' saying whether the table was found before returning it.
    ''' </summary>
    Public Shared Function GetTableFromPath(ByVal sFullname As String) As ITable
        On Error GoTo NonStatus
        Dim iSlashPos As Integer = InStrRev(sFullname, "\", , vbTextCompare)
        Dim sName As String = Right(sFullname, Len(sFullname) - iSlashPos)
        Dim sTableName As String = sName
        sFullname = Left(sFullname, iSlashPos - 1)

        iSlashPos = InStrRev(sFullname, "\", , vbTextCompare)
        sName = Right(sFullname, Len(sFullname) - iSlashPos)
        Dim iIsDSFC As Integer = InStr(1, sName, "mdb", vbTextCompare)

        Dim sFDSName As String
        Dim sGDBFName As String
        Dim sGDBPath As String

        If iIsDSFC > 0 Then
            sFDSName = ""
            sName = Right(sFullname, Len(sFullname) - iSlashPos)
            sGDBFName = sName
            sFullname = Left(sFullname, iSlashPos - 1)

            sGDBPath = sFullname
        End If

        Dim sGDBFullPath As String = FixDirectoryName(sGDBPath) & sGDBFName
        Dim pPropertySet As IPropertySet = New ESRI.ArcGIS.esriSystem.PropertySet
        pPropertySet.SetProperty("DATABASE", sGDBFullPath)
        Dim pWorkspaceFactory As IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory
        Dim pWorkspace As IWorkspace = pWorkspaceFactory.Open(pPropertySet, 0)
        Dim pFWS As IFeatureWorkspace = pWorkspace

        If pWorkspaceFactory.IsWorkspace(sGDBFullPath) = True Then
            GetTableFromPath = pFWS.OpenTable(sTableName)
        End If

        MsgBox("GetTableFromPath Is Nothing " & CStr(GetTableFromPath Is Nothing))

        Return GetTableFromPath

        Exit Function
NonStatus:
        Return Nothing

    End Function


    ''' <summary>
    ''' Sets the tiled-terrain and TIN preprocessing flags from the RASPreProcessSetup parameters. A
    ''' missing node counts as "False", and only text equal to TRUE after trimming, in any case,
    ''' gives True: " true " gives True, "1" gives False. An exception is only printed, leaving any
    ''' flag not yet assigned as it was.
    ''' </summary>
    Public Shared Sub GetPreProTerrainOptions()
        Try
            Dim pXMLMgr As ApFramework.ApXmlMgr

            pXMLMgr = ApConfigWork.pApProgMgr.XMLMgr

            Dim pParamNode As XmlNode
            pParamNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "IsTerrainTiled", "", "")

            Dim sv As String
            If Not pParamNode Is Nothing Then
                sv = pParamNode.InnerText
            Else
                sv = "False"
            End If
            If UCase(Trim(sv)) = "TRUE" Then
                GeoRasNetConfig.g_bIsTiledPrePro = True
            Else
                GeoRasNetConfig.g_bIsTiledPrePro = False
            End If


            pParamNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "IsTIN", "", "")


            If Not pParamNode Is Nothing Then
                sv = pParamNode.InnerText
            Else
                sv = "False"
            End If
            If UCase(Trim(sv)) = "TRUE" Then
                GeoRasNetConfig.g_bIsTINPrePro = True
            Else
                GeoRasNetConfig.g_bIsTINPrePro = False
            End If

        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Compares the end points that QueryToPoint gives for both curves. If the 3D curve's end is
    ''' not within the document's search tolerance of the 2D curve's end, the 3D curve is reversed
    ''' in place and returned. With a tolerance of 5 and a 2D end at (100,200), a 3D end at
    ''' (102,201) is kept, while one at (0,0) is reversed. If either curve is Nothing, Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function CheckDirectionOnGeometry(ByVal pCurve2D As ICurve, ByVal pCurve3D As ICurve, ByVal pMxDoc As IMxDocument) As IGeometry
        On Error GoTo NoStatus
        Dim pGeo As IGeometry
        If pCurve2D Is Nothing Or pCurve3D Is Nothing Then
            Return pGeo
        End If
        Dim pStartPt As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim p3DStartPt As IPoint = New ESRI.ArcGIS.Geometry.Point
        pCurve3D.QueryToPoint(p3DStartPt)
        pCurve2D.QueryToPoint(pStartPt)
        Dim pTopoOperator As ITopologicalOperator = pStartPt
        Dim pB As IGeometry = pTopoOperator.Buffer(pMxDoc.SearchTolerance)
        pTopoOperator = pB
        Dim pGmtryIntersect As IGeometry = pTopoOperator.Intersect(p3DStartPt, esriGeometryDimension.esriGeometry0Dimension)
        If pGmtryIntersect.IsEmpty Then  'do not have match start
            pCurve3D.ReverseOrientation()
        End If
        Return pCurve3D
        Exit Function
' An error returns the 3D curve as it stands, so a failure before the reversal leaves it
' unchanged.
NoStatus:
        Return pCurve3D
    End Function

    ''' <summary>
    ''' Replaces the layer's selection with pSelectionSet, then raises SelectionChanged on the focus
    ''' map so listeners update, and redraws the active view. A Nothing layer does nothing, and
    ''' errors are ignored without a message.
    ''' </summary>
    Public Shared Sub ResetMapSelection(ByVal pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet, _
                                        ByVal pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer, _
                                        ByVal pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument)
        On Error GoTo NoStatus
        If pFLayer Is Nothing Then
            Exit Sub
        End If
        Dim pFSlct As IFeatureSelection = pFLayer
        pFSlct.SelectionSet = pSelectionSet
        Dim pselectevent As ISelectionEvents = pMxDoc.FocusMap
        pselectevent.SelectionChanged()
        pMxDoc.ActiveView.Refresh()
        Exit Sub
NoStatus:
    End Sub
End Class
