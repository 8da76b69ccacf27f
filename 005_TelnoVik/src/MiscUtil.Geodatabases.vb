' Shared geodatabase, map, file and UI helpers for the add-in; most of them catch every exception
' and return Nothing, an empty string, 0 or False, some after a message box, so callers must test
' the result instead of expecting an exception. CopyFeatures runs the geoprocessing tool and then
' reopens its output through GetFClassFromArcCatalogPath, and GetGeodatabase builds a path that
' GetFileGDB completes with ".gdb". The license methods share g_AoInitialize: checking out creates
' and initializes it, and checking in shuts it down and clears it, so the calls should be paired
' in that order. Cursors passed in or opened here are released with MiscUtil.ReleaseComObject in
' Finally blocks.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports System.Xml
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports System.Runtime.InteropServices

Partial Public Class MiscUtil

    ''' <summary>
    ''' Returns the first raster catalog layer whose name matches sLayer, ignoring case. It looks at
    ''' top-level layers and up to two levels inside group layers.
    ''' Returns Nothing when nothing matches or on any error.
    ''' </summary>
    Public Shared Function GetRasterCatalogLayerFromMap(ByVal pMap As IMap, _
                                                        ByVal sLayer As String) As ILayer
        Try
            Dim pLayer As ILayer
            Dim pLayer2 As ILayer
            Dim pLayer3 As ILayer
            Dim pGroupLayer As IGroupLayer
            Dim pGroupLayer2 As IGroupLayer
            Dim pCompLayer As ICompositeLayer
            Dim pCompLayer2 As ICompositeLayer
            Dim i As Int32
            Dim j As Int32
            Dim k As Int32
            For i = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(i)

                ' Group layers pass the type test so that they are entered; other layers must
                ' implement IRasterCatalogLayer.
                If TypeOf pLayer Is IRasterCatalogLayer OrElse TypeOf pLayer Is IGroupLayer Then
                    If TypeOf pLayer Is IGroupLayer Then
                        pGroupLayer = pLayer
                        pCompLayer = pLayer
                        For j = 0 To pCompLayer.Count - 1
                            pLayer2 = pCompLayer.Layer(j)
                            If TypeOf pLayer2 Is IRasterCatalogLayer OrElse TypeOf pLayer2 Is IGroupLayer Then
                                ' A group layer is only searched inside; its own name is not
                                ' compared.
                                If TypeOf pLayer2 Is IGroupLayer Then
                                    pGroupLayer2 = pLayer2
                                    pCompLayer2 = pLayer2
                                    For k = 0 To pCompLayer2.Count - 1
                                        pLayer3 = pCompLayer2.Layer(k)

                                        ' At the third level only raster catalog layers are
                                        ' compared, so group layers nested deeper than two levels
                                        ' are never searched.
                                        If TypeOf pLayer3 Is IRasterCatalogLayer Then
                                            If UCase(pLayer3.Name) = UCase(sLayer) Then
                                                Return pLayer3
                                            End If
                                        End If
                                    Next
                                Else
                                    If UCase(pLayer2.Name) = UCase(sLayer) Then
                                        Return pLayer2
                                    End If
                                End If
                            End If
                        Next
                    Else
                        If UCase(pLayer.Name) = UCase(sLayer) Then
                            Return pLayer
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Reaching the end of the loop without a match also leaves the function returning
            ' Nothing.
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Adds the value at FieldIndex from every remaining row of Cur to arrayList, in cursor order;
    ''' the cursor is consumed and always released afterwards, even when arrayList is Nothing and
    ''' nothing is read.
    ''' </summary>
    Public Shared Sub Append2ArrayList(ByRef arrayList As ArrayList, ByVal Cur As ICursor, ByVal FieldIndex As Integer)

        Try

            Dim lpRow As IRow
            Dim fieldValue As Object

            Try
                If arrayList Is Nothing Then
                    MsgBox("Failed to get a valid list", , "CalteVan")
                    Return
                End If

                ' Loop through the outgoing cursor to get each row
                Do
                    lpRow = Cur.NextRow
                    ' Exit the loop when all the rows have been processed
                    If lpRow Is Nothing Then Exit Do

                    ' A row whose value cannot be read is skipped silently, so the list can end up
                    ' shorter than the cursor's row count.
                    Try
                        fieldValue = lpRow.Value(FieldIndex)
                        arrayList.Add(fieldValue)

                    Catch ex As Exception

                    End Try

                Loop
            Catch ex As Exception

            End Try
        Finally
            ' Setting Cur to Nothing only clears the local parameter; the caller's variable still
            ' refers to the released object and must not be reused.
            If Cur IsNot Nothing Then
                MiscUtil.ReleaseComObject(Cur)
                Cur = Nothing
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Copies in_data to out_data_Path with the Copy Features tool and returns the new feature
    ''' class opened from that path; on a tool exception it shows the message and returns Nothing.
    ''' </summary>
    Public Shared Function CopyFeatures(ByVal in_data As String, ByVal out_data_Path As String) As IFeatureClass

        Dim fc As ESRI.ArcGIS.DataManagementTools.CopyFeatures
        Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor
        Try


            gp = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            ' With this set, the geoprocessor also adds the copied output to the current map.
            gp.AddOutputsToMap = True
            fc = New ESRI.ArcGIS.DataManagementTools.CopyFeatures
            fc.in_features = in_data
            fc.out_feature_class = out_data_Path

            ' Res is not inspected; success is judged only by whether the output path can be
            ' opened next, and GetFClassFromArcCatalogPath reports a failure itself.
            Dim Res = gp.Execute(fc, Nothing)

            ' Instead of checking for success with a try/catch pattern, I simply extract the result
            Return GetFClassFromArcCatalogPath(out_data_Path)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            gp = Nothing
        End Try

    End Function



    ''' <summary>
    ''' Opens a feature class from a catalog path string through IGPUtilities; a bad path shows a
    ''' message naming the location and returns Nothing.
    ''' </summary>
    Public Shared Function GetFClassFromArcCatalogPath(ByVal sTableArcCatalogPath As String) As IFeatureClass

        Try
            Dim gp As IGPUtilities
            gp = New GPUtilitiesClass

            GetFClassFromArcCatalogPath = gp.OpenFeatureClassFromString(sTableArcCatalogPath)
            gp = Nothing

        Catch ex As Exception
            MsgBox("Failed to get feature class from location:" + vbLf + sTableArcCatalogPath + vbLf + ex.Message, , "CalteVan")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Gets the catalog path by turning the dataset's full name object into a data element; any
    ''' failure gives an empty string.
    ''' </summary>
    Public Shared Function GetCatalogPath(ByVal pDS As IDataset) As String

        Try

            Dim gp As IGPUtilities
            gp = New GPUtilitiesClass

            Dim pName As IName
            pName = pDS.FullName
            Dim pDataElement As IDataElement
            pDataElement = gp.MakeDataElementFromNameObject(pName)

            GetCatalogPath = pDataElement.CatalogPath
            gp = Nothing
            pDataElement = Nothing

        Catch ex As Exception
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Same as the IDataset overload; a table that does not implement IDataset makes the cast fail
    ''' and returns an empty string.
    ''' </summary>
    Public Shared Function GetCatalogPath(ByVal pTable As ITable) As String

        Try

            Dim gp As IGPUtilities
            gp = New GPUtilitiesClass

            Dim pName As IName
            Dim pDS As IDataset
            pDS = pTable
            pName = pDS.FullName
            Dim pDataElement As IDataElement
            pDataElement = gp.MakeDataElementFromNameObject(pName)

            GetCatalogPath = pDataElement.CatalogPath
            gp = Nothing
            pDataElement = Nothing

        Catch ex As Exception
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Opens a file geodatabase from a path given without extension: "C:\out\Results" opens
    ''' "C:\out\Results.gdb". Returns Nothing when it cannot be opened.
    ''' </summary>
    Public Shared Function GetFileGDB(ByVal fullPathLocationWithoutGDBExtension As String) As ESRI.ArcGIS.Geodatabase.IWorkspace

        Try
            Dim pWSFac As IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass
            Return pWSFac.OpenFromFile(fullPathLocationWithoutGDBExtension + ".gdb", 0)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function GetGeodatabase(ByVal sGDBShortName As String _
    , ByVal bExist As Boolean, ByVal sOutDirFullName As String) As Object

        Try


            Dim pMDBWorkSpace As IFeatureWorkspace = Nothing
            Dim pFWSpace As IWorkspace = Nothing
            ' Strips the last four characters, so "Results.gdb" becomes "Results"; a name shorter
            ' than four characters throws and returns Nothing.
            Dim sGDBName As String = sGDBShortName.Substring(0, sGDBShortName.Length - 4)

            ' No separator is inserted, so sOutDirFullName needs its own trailing "\": "C:\out\" +
            ' "Results" gives "C:\out\Results".
            Dim sFullGDBName As String = sOutDirFullName + sGDBName

            pFWSpace = GetFileGDB(sFullGDBName)

            ' When the file geodatabase cannot be opened, execution falls through and the function
            ' returns Nothing.
            If Not pFWSpace Is Nothing Then
                pMDBWorkSpace = pFWSpace
                If Not pMDBWorkSpace Is Nothing Then
                    Return pMDBWorkSpace
                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Tries the file geodatabase first like GetGeodatabase; if that fails it asks the framework
    ''' utilities to create or open an MDB workspace.
    ''' </summary>
    Public Shared Function GetGeodatabase_OLD(ByVal sGDBShortName As String _
   , ByVal bExist As Boolean, ByVal sOutDirFullName As String) As Object

        Try


            Dim pMDBWorkSpace As IFeatureWorkspace = Nothing
            Dim pFWSpace As IWorkspace = Nothing
            Dim sGDBName As String = sGDBShortName.Substring(0, sGDBShortName.Length - 4)

            Dim sFullGDBName As String = sOutDirFullName + sGDBName

            pFWSpace = GetFileGDB(sFullGDBName)

            If Not pFWSpace Is Nothing Then
                pMDBWorkSpace = pFWSpace
                If Not pMDBWorkSpace Is Nothing Then
                    Return pMDBWorkSpace
                End If
            End If


            If pMDBWorkSpace Is Nothing Then
                ' The fallback uses GeoRasNetConfig.g_sOutDirFullName rather than sOutDirFullName,
                ' and passes the full short name including its extension.
                pMDBWorkSpace = ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr.pUtils.CreateMDBWorkSpace(sGDBShortName, bExist, GeoRasNetConfig.g_sOutDirFullName)
                Return pMDBWorkSpace
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Appends a row of short time, the fixed type "Informative" and Msg to the message grid,
    ''' scrolls so the new row is visible, and optionally mirrors Msg into a status text box. The
    ''' grid must already have at least three columns.
    ''' </summary>
    Public Shared Sub AddMessage(ByVal Msg As String, ByVal GxDEMsgsDGV As DataGridView, Optional ByVal statusTxt As TextBox = Nothing)
        Dim NewRow As New DataGridViewRow
        Dim cell As DataGridViewCell

        cell = New DataGridViewTextBoxCell()
        cell.Value = Now.ToShortTimeString
        NewRow.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell()
        cell.Value = "Informative"
        NewRow.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell()
        cell.Value = Msg
        NewRow.Cells.Add(cell)

        GxDEMsgsDGV.Rows.Add(NewRow)

        Dim idx As Integer

        ' Keeps about five earlier rows above the new one: a new row at index 8 scrolls to row 3,
        ' while index 4 scrolls to row 4 itself.
        If NewRow.Index > 5 Then
            idx = NewRow.Index - 5
        Else
            idx = NewRow.Index
        End If
        GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = idx

        ' Update forces an immediate repaint so the message shows during long synchronous work on
        ' the UI thread.
        GxDEMsgsDGV.Update()

        If Not statusTxt Is Nothing Then
            statusTxt.Text = Msg
            statusTxt.Update()
        End If

    End Sub


    ''' <summary>
    ''' Binds the Desktop runtime, initializes g_AoInitialize at the Advanced level if needed, then
    ''' checks out Spatial Analyst and 3D Analyst; any exception returns False.
    ''' </summary>
    Public Shared Function CheckOutSpatial3DAnalystLicense() As Boolean
        Try

            ' Bind has to happen before AoInitializeClass is created or any ArcObjects license
            ' call is made.
            ESRI.ArcGIS.RuntimeManager.Bind(ESRI.ArcGIS.ProductCode.Desktop)

            If (g_AoInitialize Is Nothing) Then
                g_AoInitialize = New AoInitializeClass()
            End If

            Dim licenseStatus As esriLicenseStatus = esriLicenseStatus.esriLicenseUnavailable
            'Initialize the AoInitialize object
            licenseStatus = g_AoInitialize.Initialize(esriLicenseProductCode.esriLicenseProductCodeAdvanced)

            ' Check out the Spatial Analyst extension license 
            licenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst)

            ' This assignment overwrites the Spatial Analyst status, so the returned value
            ' reflects only the 3D Analyst check-out.
            licenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)

            Return CBool(licenseStatus)

        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Checks both extensions back in and shuts down the shared AoInitialize; the next
    ''' CheckOutSpatial3DAnalystLicense then creates and initializes a new one.
    ''' </summary>
    Public Shared Function CheckInSpatial3DAnalystLicense() As Boolean
        Try

            ESRI.ArcGIS.RuntimeManager.Bind(ESRI.ArcGIS.ProductCode.Desktop)

            If (g_AoInitialize Is Nothing) Then
                g_AoInitialize = New AoInitializeClass()
            End If

            Dim LS As esriLicenseStatus = esriLicenseStatus.esriLicenseUnavailable
            ' Check in the Spatial Analyst extension license 
            LS = g_AoInitialize.CheckInExtension(esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst)
            ' As in the check-out, only this second status reaches the return value.
            LS = g_AoInitialize.CheckInExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)

            g_AoInitialize.Shutdown()

            g_AoInitialize = Nothing

            Return CBool(LS)

        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Recursively copies the files and subfolders of SourcePath into DestinationPath, creating
    ''' folders as needed; a missing source returns True without copying anything.
    ''' </summary>
    Public Shared Function CopyDirectory(ByVal SourcePath As String, ByVal DestinationPath As String, ByVal overwriteexisting As Boolean) As Boolean
        Dim ret As Boolean = False
        Try
            ' Both paths get a trailing "\" so file and folder names can be appended directly:
            ' "C:\a" + "x.txt" becomes "C:\a\x.txt".
            SourcePath = If(SourcePath.EndsWith("\"), SourcePath, SourcePath + "\")
            DestinationPath = If(DestinationPath.EndsWith("\"), DestinationPath, DestinationPath + "\")
            ret = True
            If Directory.Exists(SourcePath) Then
                If Not Directory.Exists(DestinationPath) Then
                    Directory.CreateDirectory(DestinationPath)
                End If

                For Each fls As String In Directory.GetFiles(SourcePath)
                    Try
                        Dim flinfo As New FileInfo(fls)
                        ' A file that fails to copy, for example an existing one when
                        ' overwriteexisting is False, is skipped and does not set the result to
                        ' False.
                        flinfo.CopyTo(DestinationPath + flinfo.Name, overwriteexisting)
                    Catch generatedExceptionName As Exception
                    End Try
                Next
                Try
                    For Each drs As String In Directory.GetDirectories(SourcePath)
                        Dim drinfo As New DirectoryInfo(drs)
                        ' Only a failing subfolder copy or an exception outside the per-file loop
                        ' makes the result False.
                        If Not CopyDirectory(drs, DestinationPath + drinfo.Name, overwriteexisting) Then
                            ret = False
                        End If
                    Next
                Catch generatedExceptionName As Exception
                End Try
            End If

        Catch generatedExceptionName As Exception
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Builds a copy of element under a new tag name in the same owner document, with deep clones
    ''' of all attributes and child nodes; the copy is not inserted anywhere, so the caller must add
    ''' or swap it in, and the original is left unchanged.
    ''' </summary>
    Public Shared Function copyElementToName(ByVal element As XmlElement, ByVal tagName As String) As XmlElement
        Try
            Dim newElement As XmlElement = element.OwnerDocument.CreateElement(tagName)
            Dim i As Integer

            For i = 0 To element.Attributes.Count - 1
                newElement.SetAttributeNode(CType(element.Attributes(i).CloneNode(True), XmlAttribute))
            Next i

            For i = 0 To element.ChildNodes.Count - 1
                newElement.AppendChild(element.ChildNodes.Item(i).CloneNode(True))
            Next i

            Return newElement
        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Splits at the last directory separator: "C:\data\grids\dem10" gives workspace "C:\data\grids"
    ''' and grid "dem10". Returns only the X mean cell size. The result is 0 when the folder is not a
    ''' raster workspace, or on error after a message. A path without a separator makes Left fail and
    ''' ends in that error path.
    ''' </summary>
    Public Shared Function GetGridCellSize(ByVal sGridFullName As String) As Double

        Try
            Dim intPoint As Integer
            intPoint = InStrRev(sGridFullName, IO.Path.DirectorySeparatorChar)
            Dim gridPath As String
            gridPath = Left(sGridFullName, intPoint - 1)
            Dim gridName As String
            gridName = Right(sGridFullName, Len(sGridFullName) - intPoint)

            Dim pRasterWorkSpaceFac As IWorkspaceFactory
            pRasterWorkSpaceFac = New RasterWorkspaceFactoryClass
            If pRasterWorkSpaceFac.IsWorkspace(gridPath) = False Then
                ' Leaving here returns the Double default of 0 without a message.
                Exit Function
            End If
            Dim pRasterWS As IRasterWorkspace = pRasterWorkSpaceFac.OpenFromFile(gridPath, 0)

            Dim pRasterDataset As IRasterDataset = pRasterWS.OpenRasterDataset(gridName)
            Dim pRaster As IRaster = pRasterDataset.CreateDefaultRaster
            Dim pRasterProps As IRasterProps = pRaster
            ' Only the X size of the mean cell is read; for non-square cells the Y size is
            ' ignored.
            Dim pCellSize As Double = pRasterProps.MeanCellSize.X

            pRasterDataset = Nothing
            pRasterProps = Nothing
            pRaster = Nothing
            pRasterWS = Nothing
            pRasterWorkSpaceFac = Nothing

            Return pCellSize
        Catch ex As Exception
            ' After the message, the function ends without a Return, so the result is 0.
            MsgBox("Error in GetGridCellSize!" + vbLf + ex.Message, , "TelnoVik")
        End Try

    End Function

    ''' <summary>
    ''' Same as the other AddMessage, but with the full date and time and a caller-chosen type in
    ''' the second column, and no status box.
    ''' </summary>
    Public Shared Sub AddMessage(ByVal Msg As String, ByVal messageType As String, ByVal GxDEMsgsDGV As DataGridView)
        Dim NewRow As New DataGridViewRow
        Dim cell As DataGridViewCell

        cell = New DataGridViewTextBoxCell()
        cell.Value = Now.ToString
        NewRow.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell()
        cell.Value = messageType
        NewRow.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell()
        cell.Value = Msg
        NewRow.Cells.Add(cell)

        GxDEMsgsDGV.Rows.Add(NewRow)

        Dim idx As Integer

        If NewRow.Index > 5 Then
            idx = NewRow.Index - 5
        Else
            idx = NewRow.Index
        End If
        GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = idx

        GxDEMsgsDGV.Update()

    End Sub

    ''' <summary>
    ''' Checks that the field at i2DIDIn3D and the field at iHydroIDIn3D each hold a different value
    ''' in every feature of the class, showing a message naming which one repeats; a null class, a
    ''' null value or any read error gives False.
    ''' </summary>
    Public Shared Function VerifyUniqueHydroID(ByVal pInFClass As IFeatureClass, ByVal i2DIDIn3D As Integer _
                                                 , ByVal iHydroIDIn3D As Integer) As Boolean
        Dim pFCursor As IFeatureCursor = Nothing
        Dim HID2D As List(Of Integer) = New List(Of Integer)
        Dim HID3D As List(Of Integer) = New List(Of Integer)
        Try


            Dim pFeature2D As IFeature
            Dim iRowCnt As Integer

            If pInFClass Is Nothing Then
                Return False
            End If
            pFCursor = pInFClass.Search(Nothing, False)
            pFeature2D = pFCursor.NextFeature
            Do Until pFeature2D Is Nothing

                Dim XSID As Integer = pFeature2D.Value(i2DIDIn3D)
                Dim HID As Integer = pFeature2D.Value(iHydroIDIn3D)

                ' Only distinct values are collected, so a repeated value makes the list shorter
                ' than the feature count.
                If Not HID2D.Contains(XSID) Then
                    HID2D.Add(XSID)
                End If

                If Not HID3D.Contains(HID) Then
                    HID3D.Add(HID)
                End If


                pFeature2D = pFCursor.NextFeature
            Loop
            iRowCnt = pInFClass.FeatureCount(Nothing)

            ' For example, 10 features where two share an ID give 9 distinct values, 9 differs
            ' from 10, and the check fails.
            If HID2D.Count <> iRowCnt Then
                MsgBox("HydroID values for 2D features in " + pInFClass.AliasName + " " + " layer are not unique!", , "Elevations")
                Return False
            End If
            If HID3D.Count <> iRowCnt Then
                MsgBox("HydroID values for 3D features in " + pInFClass.AliasName + " " + " layer are not unique!", , "Elevations")
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            pFCursor = Nothing
            HID2D = Nothing
            HID3D = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns the folder of the last template in the application's template list; any error
    ''' returns the system temp folder instead.
    ''' </summary>
    Public Shared Function GetArcMapDocPath(ByVal pApp As IApplication) As String
        Try

            Dim pAppTemp As ITemplates
            Dim lCount As Long
            Dim sWS As String

            pAppTemp = pApp.Templates
            lCount = pAppTemp.Count

            sWS = pAppTemp.Item(lCount - 1)

            Dim sDocName As String = GeoRasNetConfig.g_pApp.Document.Title & ".mxd"
            Return System.IO.Path.GetDirectoryName(sWS)

        Catch ex As Exception
            Return System.IO.Path.GetTempPath
        End Try
    End Function

End Class
