' Shared ArcObjects helpers for building an icon from a resource form, adding fields, running
' geoprocessing tools, opening stored datasets, merging polygons and deleting shapefiles. Most
' methods catch their own exceptions and report failure by a message box, a Nothing result or
' False, so callers must check the return value. Each geoprocessing wrapper sets tool parameters,
' runs Execute with no tracker, then reopens the output by path through GetFeatureClassFromPath or
' GetTinFromPath. The TIN wrappers check out the 3D Analyst extension through g_AoInitialize
' first. UnionFloodPolygons uses two separate edit sessions on one workspace: one stores the
' merged feature and the next deletes the rest.
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SpatialAnalystTools

Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.AnalysisTools

Imports ESRI.ArcGIS.Analyst3DTools

Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun

Partial Public Class MiscUtil

#Region "Public Members"
#End Region

#Region "Shared Methods"

#Region "TelnoVik Icon"
    ''' <summary>
    ''' Frees the native icon handle made by Bitmap.GetHicon, which the .NET Icon returned by
    ''' FromHandle does not release itself.
    ''' </summary>
    Private Declare Function DestroyIcon Lib "user32" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Turns image 7 of the frmResource image list into an Icon; returns Nothing if anything fails,
    ''' and always disposes the temporary form in Finally.
    ''' </summary>
    Public Shared Function GetRASIcon() As Icon
        Dim frmRes As New frmResource
        Try
            Dim bmpIcons As Bitmap
            ' Index 7 needs at least eight images in the list; a shorter list throws and the
            ' function returns Nothing.
            bmpIcons = CType(frmRes.ImgPictures.Images(7), Bitmap)

            Dim lIcon As IntPtr
            lIcon = bmpIcons.GetHicon

            ' The clone is taken before DestroyIcon runs, so the returned icon does not rest on
            ' the handle freed just below.
            GetRASIcon = CType(Icon.FromHandle(lIcon).Clone(), Icon)
            Try
                ' A missing user32 entry point is ignored; the cloned icon is still returned.
                DestroyIcon(lIcon)
            Catch ex As EntryPointNotFoundException
            End Try
        Catch ex As Exception
            GetRASIcon = Nothing
        Finally
            frmRes.Dispose()
            frmRes = Nothing
        End Try
    End Function
#End Region

#Region "Add Field to Feature Class"
    ''' <summary>
    ''' Builds a new field and adds it to the feature class without checking whether the name
    ''' already exists, so a duplicate name surfaces as a failure message.
    ''' </summary>
    Public Shared Sub AddField(ByVal pFeatureCls As IFeatureClass, ByVal sFieldName As String, ByVal isN As Boolean, ByVal fieldType As esriFieldType, ByVal fieldLength As Integer, Optional ByVal fieldPrecision As Integer = 0, Optional ByVal fieldScale As Integer = 100)
        Try
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit

            pFieldEdit = New Field
            With pFieldEdit
                .Name = sFieldName
                .Type = fieldType
                .Length = fieldLength
                ' Precision and Scale are set only when positive. With the defaults, Precision
                ' stays unset and Scale is set to 100; pass 0 or less for fieldScale to leave it
                ' unset.
                If fieldPrecision > 0 Then .Precision = fieldPrecision
                If fieldScale > 0 Then .Scale = fieldScale
            End With
            pField = pFieldEdit
            ' Add the field to the featureclass
            pFeatureCls.AddField(pField)
        Catch ex As Exception
            ' The error is shown and swallowed, so the caller carries on as if the call had
            ' returned normally.
            MsgBox("Failed to add field " & sFieldName & " to " & pFeatureCls.AliasName & vbLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same as AddField but also sets an alias. FindField returns -1 for an absent name, and any
    ''' index above 0 ends the call before a field is built.
    ''' </summary>
    Public Shared Sub AddField1(ByVal pFeatureCls As IFeatureClass, ByVal sFieldName As String, ByVal sFieldAlias As String, ByVal isN As Boolean, ByVal fieldType As esriFieldType, ByVal fieldLength As Integer, Optional ByVal fieldPrecision As Integer = 0, Optional ByVal fieldScale As Integer = 100)
        ' Check if field already exists
        If pFeatureCls.FindField(sFieldName) > 0 Then Exit Sub
        Try
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit

            'Field is not present
            pFieldEdit = New Field
            With pFieldEdit
                .Name = sFieldName
                .AliasName = sFieldAlias
                .Type = fieldType
                .Length = fieldLength
                If fieldPrecision > 0 Then .Precision = fieldPrecision
                If fieldScale > 0 Then .Scale = fieldScale
            End With
            pField = pFieldEdit
            ' Add the field to the featureclass
            pFeatureCls.AddField(pField)
        Catch ex As Exception
            MsgBox("Failed to add field " & sFieldName & " to " & pFeatureCls.AliasName & vbLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Table variant of AddField1: only name, alias, type and length are set on the new field.
    ''' </summary>
    Public Shared Sub AddField2(ByVal pTable As ITable, ByVal sFieldName As String, ByVal sFieldAlias As String, ByVal isN As Boolean, ByVal fieldType As esriFieldType, ByVal fieldLength As Integer, Optional ByVal fieldPrecision As Integer = 0, Optional ByVal fieldScale As Integer = 100)
        ' Check if field already exists
        If pTable.FindField(sFieldName) > 0 Then Exit Sub

        Try
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit

            'Field is not present
            pFieldEdit = New Field
            With pFieldEdit
                .Name = sFieldName
                .AliasName = sFieldAlias
                .Type = fieldType
                .Length = fieldLength
            End With
            pField = pFieldEdit
            ' Add the field to the table
            pTable.AddField(pField)
        Catch ex As Exception
            ' AliasName is read late-bound through CObj, from the object behind the ITable
            ' reference.
            MsgBox("Failed to add field " & sFieldName & " to " & CObj(pTable).AliasName & vbLf & ex.ToString)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns the field value as text. A null value, which CStr cannot convert, or a bad index
    ''' gives an empty string rather than an exception.
    ''' </summary>
    Public Shared Function GetFeatureValue(ByVal pFeature As IFeature, ByVal ifldIndex As Integer) As String
        Try
            GetFeatureValue = CStr(pFeature.Value(ifldIndex))
        Catch ex As Exception
            GetFeatureValue = ""
        End Try
    End Function

#Region "Copy TIN Dataset"
    ''' <summary>
    ''' Copies a TIN with the Copy tool, then opens the copy at out_data. Any exception shows its
    ''' message and the function returns Nothing.
    ''' </summary>
    Public Shared Function CopyTIn(ByVal in_data As String, ByVal out_data As String) As ITin
        Dim pGeoProcessor As Geoprocessor = Nothing
        Dim pCopyTIN As Copy = Nothing
        Dim pTin As ITin = Nothing
        Try
            ' The extension is checked out first; if that status is not CheckedOut,
            ' CheckOutSpatial3DAnalystLicense is tried before the tool runs.
            Dim lic As esriLicenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)

            If Not lic = esriLicenseStatus.esriLicenseCheckedOut Then
                'Check out 3D Analyst license
                lic = CheckOutSpatial3DAnalystLicense()
            End If

            pGeoProcessor = New Geoprocessor

            pCopyTIN = New Copy
            pCopyTIN.in_data = in_data
            pCopyTIN.out_data = out_data
            ' Tells the Copy tool that the input is a TIN dataset.
            pCopyTIN.data_type = "tin"

            Dim sResult As Object
            ' The result object is not examined; failure shows up as an exception or as Nothing
            ' from GetTinFromPath.
            sResult = pGeoProcessor.Execute(pCopyTIN, Nothing)

            pTin = GetTinFromPath(out_data)
            Return pTin
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            pGeoProcessor = Nothing
        End Try
    End Function
#End Region

#Region "Copy Feature Class"

    ''' <summary>
    ''' in_data is typed Object, so it is passed to the Copy tool as given. The output is reopened
    ''' by path; on any exception a message is shown and Nothing is returned.
    ''' </summary>
    Public Shared Function CopyFeatureClass(ByVal in_data As Object, ByVal out_data As String) As IFeatureClass
        Dim pGeoProcessor As Geoprocessor = Nothing
        Dim pCopy As Copy = Nothing

        Dim pFeatureClass As IFeatureClass

        Try
            pGeoProcessor = New Geoprocessor

            pCopy = New Copy
            pCopy.in_data = in_data
            pCopy.out_data = out_data

            Dim sResult As Object
            sResult = pGeoProcessor.Execute(pCopy, Nothing)

            pFeatureClass = GetFeatureClassFromPath(out_data)

            Return pFeatureClass
        Catch ex As Exception
            MsgBox("Failed to copy feature class!" + vbLf + ex.Message)
        Finally
            pGeoProcessor = Nothing
        End Try
    End Function

#End Region

#Region "Erase Feature Class"

    ''' <summary>
    ''' Runs the Erase tool, whose output keeps the parts of inputFeatures not covered by
    ''' EraseFeatures, and returns that output opened from outputFeatures, or Nothing on failure.
    ''' </summary>
    Public Shared Function EraseFeatureClass(ByVal inputFeatures As String, ByVal EraseFeatures As String, ByVal outputFeatures As String) As IFeatureClass
        Dim pGeoProcessor As Geoprocessor = Nothing
        Dim pErase As [Erase] = Nothing

        Dim pFeatureClass As IFeatureClass

        Try
            pGeoProcessor = New Geoprocessor

            pErase = New [Erase]
            pErase.in_features = inputFeatures
            pErase.erase_features = EraseFeatures
            pErase.out_feature_class = outputFeatures

            Dim sResult As Object
            sResult = pGeoProcessor.Execute(pErase, Nothing)

            pFeatureClass = GetFeatureClassFromPath(outputFeatures)

            Return pFeatureClass
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            pGeoProcessor = Nothing
        End Try
    End Function

#End Region

#Region "Buffer Feature Class"

    ''' <summary>
    ''' Runs the Buffer tool and returns the output opened from outputFeatures, or Nothing on
    ''' failure. sBufferDistance is passed unchanged as the tool's distance-or-field value, for
    ''' example "50 Meters".
    ''' </summary>
    Public Shared Function BufferFeatureClass(ByVal inputFeatures As String, ByVal sBufferDistance As String, ByVal outputFeatures As String) As IFeatureClass
        Dim pGeoProcessor As Geoprocessor = Nothing
        Dim pBuffer As Buffer = Nothing

        Dim pFeatureClass As IFeatureClass

        Try
            pGeoProcessor = New Geoprocessor

            pBuffer = New Buffer
            pBuffer.in_features = inputFeatures
            pBuffer.buffer_distance_or_field = sBufferDistance
            pBuffer.out_feature_class = outputFeatures

            Dim sResult As Object
            sResult = pGeoProcessor.Execute(pBuffer, Nothing)

            pFeatureClass = GetFeatureClassFromPath(outputFeatures)

            Return pFeatureClass
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            pGeoProcessor = Nothing
        End Try
    End Function

#End Region

#Region "Add Feature Class to TIN"
    ''' <summary>
    ''' Adds the features passing pQF to the TIN as soft lines. pField supplies heights and
    ''' pTagField tag values, and the final optional argument is Type.Missing. A failure is
    ''' swallowed silently and the function returns Nothing.
    ''' </summary>
    Public Shared Function AddFeatureClass2Tin(ByVal pTIN As ITin, ByVal pQF As IQueryFilter, ByVal pField As IField, ByVal pTagField As IField, ByVal inFC As IFeatureClass) As ITin
        Try
            CType(pTIN, ITinEdit).AddFromFeatureClass(inFC, pQF, pField, pTagField, esriTinSurfaceType.esriTinSoftLine, Type.Missing)
            Return pTIN
        Catch
        End Try
    End Function
#End Region

#Region "Edit TIN Dataset"
    'Routine to edit tin dataset and add feature to it
    Public Shared Function EditTin(ByVal in_tin As String, ByVal in_features As String) As ITin
        ' Runs the EditTin tool, which changes the TIN at in_tin in place, then reopens that same
        ' path so the caller gets the updated surface.
        Dim pGeoProcessor As Geoprocessor = Nothing
        Dim pEditTin As ESRI.ArcGIS.Analyst3DTools.EditTin = Nothing

        Try
            ' Same license sequence as CopyTIn: the extension is checked out first, with the
            ' helper as a fallback.
            Dim lic As esriLicenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)

            If Not lic = esriLicenseStatus.esriLicenseCheckedOut Then
                'Check out 3D Analyst license
                lic = CheckOutSpatial3DAnalystLicense()
            End If

            pGeoProcessor = New Geoprocessor

            pEditTin = New ESRI.ArcGIS.Analyst3DTools.EditTin
            pEditTin.in_features = in_features
            pEditTin.in_tin = in_tin

            Dim sResult As Object
            sResult = pGeoProcessor.Execute(pEditTin, Nothing)

            Dim pTin As ITin
            pTin = GetTinFromPath(in_tin)

            Return pTin
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            pGeoProcessor = Nothing
            pEditTin = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns True both when the spatial reference is changed and when nothing is done because pSR
    ''' is Nothing or the dataset cannot alter it. False comes only from an exception, such as pDS
    ''' not supporting IGeoDatasetSchemaEdit.
    ''' </summary>
    Public Shared Function AssignSpatialReference(ByVal pSR As ISpatialReference, ByVal pDS As IDataset) As Boolean
        Try
            If pSR IsNot Nothing Then
                Dim pGeoDS As IGeoDatasetSchemaEdit = CType(pDS, IGeoDatasetSchemaEdit)
                If pGeoDS.CanAlterSpatialReference = True Then
                    pGeoDS.AlterSpatialReference(pSR)
                End If
            End If
            Return True
        Catch ex As Exception
            MsgBox("Failed to assign spatial reference", MsgBoxStyle.OkOnly, "TelnoVik")
            Return False
        End Try
    End Function

#Region "Retrieve data"

#Region "Retrieve a table by name (If not found, a 'Nothing' table is returned)"
    ''' <summary>
    ''' Any error from OpenTable, such as an unknown name, jumps to L0 and yields Nothing instead of
    ''' raising.
    ''' </summary>
    Public Shared Function GetTable(ByVal pFWS As IFeatureWorkspace, ByVal sTableName As String) As ITable
        On Error GoTo L0
        GetTable = pFWS.OpenTable(sTableName)
        Exit Function
L0:
        GetTable = Nothing
    End Function
#End Region

#Region "Retrieve a feature class by name (If not found, a 'Nothing' table is returned)"
    ''' <summary>
    ''' Same error-to-Nothing pattern as GetTable, for feature classes.
    ''' </summary>
    Public Shared Function GetFeatureClass(ByVal pFWS As IFeatureWorkspace, ByVal sFCName As String) As IFeatureClass
        On Error GoTo L0
        GetFeatureClass = pFWS.OpenFeatureClass(sFCName)
        Exit Function
L0:
        GetFeatureClass = Nothing
    End Function
#End Region

#Region "Get Raster"
    ''' <summary>
    ''' Opens a raster dataset from a directory workspace and returns its default raster. On failure
    ''' it shows a message naming the directory and the tile, then returns Nothing.
    ''' </summary>
    Public Shared Function GetRaster(ByVal sTileDir As String, ByVal sTileName As String) As IRaster
        Dim pRasterDataset As IRasterDataset = Nothing
        Dim pRasterWorkspace As IRasterWorkspace = Nothing
        Dim pWorkspaceFactoryName As IWorkspaceFactory = Nothing
        Dim pRaster As IRaster = Nothing
        Dim pRasterBand As IRasterBand = Nothing
        Dim pRasterBandCollection As IRasterBandCollection = Nothing

        Try
            pWorkspaceFactoryName = New RasterWorkspaceFactory
            ' A directory that the raster factory does not recognise as a workspace ends the
            ' function here with the default Nothing result.
            If (Not pWorkspaceFactoryName.IsWorkspace(sTileDir)) Then
                MsgBox("Failed to get workspace for tiles")
                Exit Function
            End If

            pRasterWorkspace = pWorkspaceFactoryName.OpenFromFile(sTileDir, 0)

            If (Not pRasterWorkspace Is Nothing) Then
                pRasterDataset = pRasterWorkspace.OpenRasterDataset(sTileName)
                pRaster = pRasterDataset.CreateDefaultRaster

            End If

            If pRaster Is Nothing Then

                Dim sError As String = "Failed to open GRID at following location:" & vbLf & _
                "Directory: " & sTileDir & vbLf & _
                "Name: " & sTileName

                MsgBox(sError)
            End If

            ' The return value is captured here, so clearing pRaster in Finally does not affect
            ' what the caller receives.
            Return pRaster
        Catch
            Dim sError As String = "Failed to open GRID at following location:" & vbLf & _
                "Directory: " & sTileDir & vbLf & _
                "Name: " & sTileName

            MsgBox(sError)
            Exit Function
        Finally
            pRasterDataset = Nothing
            pRasterWorkspace = Nothing
            pWorkspaceFactoryName = Nothing
            pRaster = Nothing
            pRasterBand = Nothing
            pRasterBandCollection = Nothing
        End Try


    End Function
#End Region

#Region "Get TIN from its path"
    ''' <summary>
    ''' Initialises a new TIN object from the dataset at sPath; any error, such as a bad path,
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetTinFromPath(ByVal sPath As String) As ITin
        On Error GoTo L0
        Dim ITinAdv As ITinAdvanced = New TinClass
        ITinAdv.Init(sPath)

        GetTinFromPath = ITinAdv
        Exit Function
L0:
        GetTinFromPath = Nothing
    End Function
#End Region

#Region "Retrieve a shape file (feature class) and feature cursor on it"

    'Retrieve a shape file by name
    Public Overloads Shared Function GetShapeFileByName(ByVal sShapeFileName As String, ByVal sDirectory As String) As IFeatureClass
        ' Opens the shapefile folder as a workspace and opens the named class; any failure returns
        ' Nothing.
        Try
            Dim pWorkspaceFactoryShape As IWorkspaceFactory = New ShapefileWorkspaceFactory
            Dim pFWS As IFeatureWorkspace = pWorkspaceFactoryShape.OpenFromFile(sDirectory, 0)

            Dim pFeatureClass As IFeatureClass = pFWS.OpenFeatureClass(sShapeFileName)
            Return pFeatureClass
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits a full path into folder and file name, so "dir\flood.shp" opens "flood.shp" from
    ''' workspace "dir"; Nothing is returned on any error.
    ''' </summary>
    Public Overloads Shared Function GetShapeFileByName(ByVal shapeFileFullName As String) As IFeatureClass
        Dim sShapeFileName As String
        Dim sDirectory As String
        Try
            sShapeFileName = System.IO.Path.GetFileName(shapeFileFullName)
            sDirectory = System.IO.Path.GetDirectoryName(shapeFileFullName)
            Dim pWorkspaceFactoryShape As IWorkspaceFactory = New ShapefileWorkspaceFactory
            Dim pFWS As IFeatureWorkspace = pWorkspaceFactoryShape.OpenFromFile(sDirectory, 0)
            Dim pFeatureClass As IFeatureClass = pFWS.OpenFeatureClass(sShapeFileName)
            GetShapeFileByName = pFeatureClass
        Catch ex As Exception
            GetShapeFileByName = Nothing
        End Try
    End Function

#End Region

#End Region

#Region "General Routines"
#Region "UNION: For each profile there we can have multiple flood polygons"

#Region "Union Flood Polygons"

    ''' <summary>
    ''' Merges every polygon in pFloodFC into one geometry, stores it as a new feature, then deletes
    ''' every feature except that one, leaving one feature in the class. Returns the same class, or
    ''' Nothing after a message on failure.
    ''' </summary>
    Public Shared Function UnionFloodPolygons(ByRef pFloodFC As IFeatureClass, ByVal pFWS As IFeatureWorkspace, ByVal sProfileDesc As String) As IFeatureClass
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim pTopoOp As ITopologicalOperator2 = Nothing
        Dim pWorkspaceEdit As IWorkspaceEdit = Nothing

        Try
            Dim pWorksapce As IWorkspace = pFWS
            pWorkspaceEdit = pWorksapce

            ' Edit sessions start without undo/redo, and only when the workspace is not already
            ' being edited.
            If Not pWorkspaceEdit.IsBeingEdited Then pWorkspaceEdit.StartEditing(False)

            pFeatCursor = pFloodFC.Search(Nothing, False)
            Dim pFeat As IFeature = pFeatCursor.NextFeature()
            Dim lFeatCounter As Integer = 0

            While Not (pFeat Is Nothing)

                lFeatCounter = lFeatCounter + 1

                'For the first feature
                If lFeatCounter = 1 Then
                    'Create a TopologicalOperator and assign to the first feature geometry
                    pTopoOp = pFeat.ShapeCopy

                Else
                    'Union 2 geometries and asign result to pTopoOp
                    pTopoOp = pTopoOp.Union(pFeat.ShapeCopy)

                End If

                pFeat = pFeatCursor.NextFeature()
            End While

            'Release the feature cursor object
            If Not pFeatCursor Is Nothing Then MiscUtil.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing

            'Create a new feature in pFloodFC
            Dim pFeatNew As IFeature
            pFeatNew = pFloodFC.CreateFeature()
            ' The new OID is kept so the delete query below can spare the merged feature.
            Dim lNewOID As Integer = pFeatNew.OID
            pFeatNew.Shape = pTopoOp
            pFeatNew.Store()

            ' Saving here commits the merged feature before the deletion session starts, so the
            ' new feature exists before the old ones are removed.
            If Not pWorkspaceEdit Is Nothing Then pWorkspaceEdit.StopEditing(True)

            'Delete all other features
            If Not pWorkspaceEdit.IsBeingEdited Then pWorkspaceEdit.StartEditing(False)
            Dim pQF As IQueryFilter = New QueryFilter

            'Getting OID field name
            Dim pFld As IField
            ' Field 0 is used as the OID field. For a new OID of 12 and a field named FID, the
            ' clause is "FID <> 12", which matches every original feature.
            pFld = pFloodFC.Fields.Field(0)
            pQF.WhereClause = pFld.Name & " <> " & CStr(lNewOID)

            Dim pTable As ITable
            pTable = pFloodFC
            pTable.DeleteSearchedRows(pQF)


            If Not pWorkspaceEdit Is Nothing Then pWorkspaceEdit.StopEditing(True)

            UnionFloodPolygons = pFloodFC
        Catch ex As Exception
            ' Unsaved edits are discarded, but a merged feature already committed by the first
            ' StopEditing(True) stays in the class.
            If Not pWorkspaceEdit Is Nothing Then pWorkspaceEdit.StopEditing(False)

            MsgBox("Failed to union flood polygons for profile " & sProfileDesc & _
           vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "TelnoVik")
            UnionFloodPolygons = Nothing
        Finally
            ' The cursor is released here only if the loop path did not already release it and set
            ' it to Nothing.
            If Not pFeatCursor Is Nothing Then MiscUtil.ReleaseComObject(pFeatCursor)
        End Try

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Returns True only when the field index is valid and no feature holds a null there, as judged
    ''' by IsDataNull. A negative index, the first null found, or any exception gives False.
    ''' </summary>
    Public Shared Function CheckNullElevations(ByVal pFC As IFeatureClass, ByVal lFieldIndex As Integer) As Boolean
        Dim pCursor As IFeatureCursor = Nothing
        Try
            If lFieldIndex < 0 Then
                CheckNullElevations = False
                Exit Function
            End If

            'Check for null water surface elevations
            pCursor = pFC.Search(Nothing, False)
            ' Set before the loop so that an empty feature class yields True.
            CheckNullElevations = True
            Dim pFeature As IFeature = pCursor.NextFeature

            While Not pFeature Is Nothing
                If IsDataNull(pFeature, lFieldIndex) Then
                    Return False
                End If
                pFeature = pCursor.NextFeature
            End While
        Catch ex As Exception
            Return False
        Finally
            If pCursor IsNot Nothing Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the shapefile is absent, since there is nothing to delete, or when it was
    ''' deleted. Returns False when it cannot be deleted or when any step throws.
    ''' </summary>
    Public Overloads Shared Function DeleteShapeFile(ByVal shapeFileName As String, ByVal shapeFileLocation As String) As Boolean
        Dim pFeatureClass As IFeatureClass
        Try
            Dim pWorkspaceFactory As IWorkspaceFactory = New ShapefileWorkspaceFactory
            Dim pFeatureWorkspace As IFeatureWorkspace = pWorkspaceFactory.OpenFromFile(shapeFileLocation, 0)

            ' The lookup goes through the framework utility, which can return Nothing for a
            ' missing class rather than throwing.
            pFeatureClass = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(pFeatureWorkspace, shapeFileName)

            If pFeatureClass Is Nothing Then Return True
            If pFeatureClass IsNot Nothing Then
                If CType(pFeatureClass, IDataset).CanDelete Then
                    CType(pFeatureClass, IDataset).Delete()
                    Return True
                Else
                    Return False
                End If
            End If
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Full-path overload: splits the path, opens the folder, and deletes the class if allowed.
    ''' When deletion is not allowed it tells the user to remove the file manually and returns
    ''' False.
    ''' </summary>
    Public Overloads Shared Function DeleteShapeFile(ByVal shapeFileFullName As String) As Boolean
        Dim sShapeFileName As String
        Dim sDirectory As String
        Dim pFeatureClass As IFeatureClass
        Try
            sShapeFileName = System.IO.Path.GetFileName(shapeFileFullName)
            sDirectory = System.IO.Path.GetDirectoryName(shapeFileFullName)
            Dim pWorkspaceFactoryShape As IWorkspaceFactory = New ShapefileWorkspaceFactory
            Dim pFWS As IFeatureWorkspace = pWorkspaceFactoryShape.OpenFromFile(sDirectory, 0)

            pFeatureClass = pFWS.OpenFeatureClass(sShapeFileName)
            If pFeatureClass IsNot Nothing Then
                If CType(pFeatureClass, IDataset).CanDelete Then
                    CType(pFeatureClass, IDataset).Delete()
                    Return True
                Else
                    MsgBox("Failed to delete shapefile " & sShapeFileName & " shapefile" & _
                           " at the location: " & vbLf & sDirectory & vbLf & "Delete it manually from ArcCatalog, and retry floodplain delineation", MsgBoxStyle.Information, "Floodplain Delineation")
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        Finally
            pFeatureClass = Nothing
        End Try
    End Function
#End Region
#End Region
End Class
