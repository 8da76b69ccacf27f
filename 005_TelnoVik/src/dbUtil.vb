' Wraps ArcObjects calls that open, create, check and delete data in shapefile folders, Access
' personal geodatabases, SDE connections, coverages, raster workspaces and TINs. Feature class
' creation goes through CreateOutFClass, which picks a builder from a category string, and those
' builders get their OID and Shape fields from CreateBasicFields. Output names are checked by the
' ResolveOutput*Name functions, which call CanCreateFile. CanCreateFile may fall back to
' GetDefaultOutWorkspaceName and may remove an existing target through DeleteFile. Most failures
' come back as Nothing or False. Some paths also record a code and message through SetError, and
' GetErrorCode reads that code and then resets it to zero.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Module dbUtil

#Region "Module Variables"
    ''' <summary>
    ''' Last message stored by SetError. GetErrorMessage returns it unchanged, and nothing here
    ''' clears it, so it can outlive the code it went with.
    ''' </summary>
    Private m_sErrorMsg As String
    ''' <summary>
    ''' Last code stored by SetError. GetErrorCode returns it and sets it back to 0, so a second
    ''' read with no new error in between yields 0.
    ''' </summary>
    Private m_lErrorCode As Integer
#End Region
    ''' <summary>
    ''' Builds a two-field set: an OID field named OID and a nullable geometry field named Shape.
    ''' The geometry definition carries the requested type, M and Z flags and spatial reference. The
    ''' shapefile and geodatabase builders below pass "Shape" as the shape field name, so that
    ''' literal and the name set here must stay in step.
    ''' </summary>
    Public Function CreateBasicFields(ByVal shapeType As esriGeometryType, ByVal hasM As Boolean, ByVal hasZ As Boolean, ByVal pSpaRef As ISpatialReference) As IFields
        Dim pFields As IFields = New Fields
        Dim pFieldsEdit As IFieldsEdit = pFields
        Dim pField As IField = New Field
        Dim pFieldEdit As IFieldEdit = pField
        Dim pGeomDef As IGeometryDef = New GeometryDef
        Dim pGeomDefEdit As IGeometryDefEdit = pGeomDef
        With pGeomDefEdit
            .GeometryType = shapeType
            .HasM = hasM
            .HasZ = hasZ
            .SpatialReference = pSpaRef
        End With
        ' A fresh Field object is made for each column so the OID and Shape entries are separate
        ' objects rather than one field edited twice.
        pFieldEdit = New Field
        With pFieldEdit
            .Name = "OID"
            .Type = esriFieldType.esriFieldTypeOID
        End With
        pFieldsEdit.AddField(pFieldEdit)
        pFieldEdit = New Field
        With pFieldEdit
            .Name = "Shape"
            .IsNullable = True
            .Type = esriFieldType.esriFieldTypeGeometry
            ' The geometry definition built above gives the Shape column its geometry type, M and
            ' Z flags and spatial reference.
            .GeometryDef = pGeomDef
        End With
        pFieldsEdit.AddField(pFieldEdit)
        'return field
        Return pFieldsEdit
    End Function

    ''' <summary>
    ''' Private overload that fills pOutFields with OBJECTID and SHAPE fields and always returns
    ''' True. Unlike the public overload, it fixes HasM to False and HasZ to True whatever the
    ''' caller wants, and it sets GridCount to 1.
    ''' </summary>
    Private Function CreateBasicFields(ByVal shapeType As esriGeometryType, ByVal pSpatialRef As ISpatialReference, ByRef pOutFields As IFields) As Boolean

        'determine the number of grids
        Dim bHasPrecision As Boolean = pSpatialRef.HasXYPrecision()
        Dim nGridCount As Double
        Dim dArea As Double
        If (bHasPrecision) Then

            Dim dx1, dx2, dy1, dy2 As Double
            pSpatialRef.GetDomain(dx1, dx2, dy1, dy2)
            dArea = (dx2 - dx1) * (dy2 - dy1)
            nGridCount = Math.Sqrt(dArea)
        Else
            'default to 1000
            nGridCount = 1000
        End If

        Dim pGeomDef As IGeometryDef = New GeometryDef
        Dim pGeomDefEdit As IGeometryDefEdit = pGeomDef
        With pGeomDefEdit
            .GeometryType = shapeType
            .HasM = False
            .HasZ = True
            .SpatialReference = pSpatialRef
            .GridCount = 1 'always 1
        End With

        'create fields
        Dim pFields As IFields = New Fields
        ' pOutFields is assigned before any field is added, but it refers to the same collection,
        ' so the fields added through pFieldsEdit below show up in it.
        pOutFields = pFields
        Dim pFieldsEdit As IFieldsEdit = pFields
        '//OBJECTID Field
        Dim pField As IField = New Field
        Dim pFieldEdit As IFieldEdit = pField
        With pFieldEdit
            .Name = "OBJECTID"
            .AliasName = "OBJECTID"
            .Type = esriFieldType.esriFieldTypeOID
        End With
        pFieldsEdit.AddField(pField)
        '//SHAPE Field
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Name = "SHAPE"
            .IsNullable = True
            .Type = esriFieldType.esriFieldTypeGeometry
            .GeometryDef = pGeomDef
            ' SHAPE is flagged both nullable and required, which keeps the geometry column from
            ' being deleted from the class.
            .Required = True
        End With
        pFieldsEdit.AddField(pField)

        Return True

    End Function
    ''' <summary>
    ''' Appends to pOutFC a clone of each input field whose name the output lacks, skipping geometry
    ''' and OID types. lOutStartFieldIndex receives the output field count before anything is added,
    ''' and pCopiedFieldIndexes lists the input indexes that were copied, in order. A caller can
    ''' pair them to map values across. Example: input OID, Shape, NAME, POP and output OID, Shape
    ''' give a start of 2 and indexes 2 and 3.
    ''' </summary>
    Public Sub CopyFeatureClassFields(ByVal pInFC As IFeatureClass, ByVal pOutFC As IFeatureClass, ByRef lOutStartFieldIndex As Integer, ByRef pCopiedFieldIndexes As ILongArray)
        Dim pInFieldsTemp As IFields = pInFC.Fields
        Dim pOutFields As IFields = pOutFC.Fields
        Dim i As Integer
        ' Read before the loop, because each AddField raises the output's field count.
        lOutStartFieldIndex = pOutFields.FieldCount
        pCopiedFieldIndexes = New LongArray
        For i = 0 To pInFieldsTemp.FieldCount - 1
            ' Each field is tried on its own. A failure is printed to the debug output and the
            ' loop goes on, so that input index is simply missing from pCopiedFieldIndexes.
            Try
                Dim sFieldName As String = pInFieldsTemp.Field(i).Name
                If (pOutFields.FindField(sFieldName) < 0) Then
                    If Not (pInFieldsTemp.Field(i).Type = esriFieldType.esriFieldTypeGeometry) And Not (pInFieldsTemp.Field(i).Type = esriFieldType.esriFieldTypeOID) Then
                        ' Cloning gives the output class its own field object with the same name,
                        ' type and properties instead of the input's instance.
                        Dim pClone As IClone = pInFieldsTemp.Field(i)
                        Dim pFieldEdit As IFieldEdit = pClone.Clone()
                        pOutFC.AddField(pFieldEdit)
                        pCopiedFieldIndexes.Add(i)
                    End If
                End If
            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Builds a field from the arguments and adds it to the feature class. Precision is set only
    ''' when above 0, and scale only when above 0, so the default scale of 1 applies unless the
    ''' caller passes 0 or less. Any error is shown in a message box and the sub returns without
    ''' raising.
    ''' </summary>
    Public Sub AddField(ByVal pFeatureCls As IFeatureClass, ByVal sFieldName As String, ByVal isN As Boolean, ByVal fieldType As esriFieldType, ByVal fieldLength As Integer, Optional ByVal fieldPrecision As Integer = 0, Optional ByVal fieldScale As Integer = 1)
        'adds field to file geodatabase feature class or regular feature class
        On Error GoTo errHandler
        Dim pField As IField = New Field
        Dim pFieldEdit As IFieldEdit = pField
        With pFieldEdit
            .Name = sFieldName
            .IsNullable = isN
            .Type = fieldType
            ' Length is set here for every field type, whereas AddField2Table sets it only for
            ' numeric and string types.
            .Length = fieldLength
            If fieldPrecision > 0 Then
                .Precision = fieldPrecision
            End If
            If fieldScale > 0 Then
                .Scale = fieldScale
            End If
        End With
        pFeatureCls.AddField(pField)
        Exit Sub
errHandler:
        MsgBox("dbUtil.AddField: " & Err.Description)
    End Sub
    Public Sub AddField2Table(ByVal pTable As ITable, ByVal sFieldName As String, ByVal isN As Boolean, ByVal fieldType As esriFieldType, ByVal fieldLength As Integer, Optional ByVal fieldPrecision As Integer = 0, Optional ByVal fieldScale As Integer = 1)
        '*****************************************************************************
        'Purpose: Add Field to geodatabase table(containes both object and nonobject)
        'Inputs:  1. -> Table
        '         2. -> Field Name
        '         3. -> is allowed to be NuLL
        '         4. -> field type
        '         5. -> field length
        '         6. -> field precision
        '         7. -> field scale
        'Outputs:
        '*****************************************************************************
        Try
            ' A failed AddField (a duplicate name or a locked table) is shown in a message box, as
            ' the outer Catch shows any other error.
            Try
                'add the field
                Dim pField As IField = New Field
                Dim pFieldEdit As IFieldEdit = pField
                pFieldEdit.Name = sFieldName
                ' Length is applied only for Double, Integer, Single, SmallInteger and String, and
                ' it is set before Type is assigned.
                If fieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble Or
                                   fieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger Or
                                   fieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle Or
                                   fieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger Or
                                   fieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                    pFieldEdit.Length = fieldLength
                End If
                pFieldEdit.Type = fieldType
                If fieldPrecision > 0 Then
                    pFieldEdit.Precision = fieldPrecision
                End If
                If fieldScale > 0 Then
                    pFieldEdit.Scale = fieldScale
                End If
                pTable.AddField(pField)

            Catch ex As Exception
                MsgBox("dbUtil.AddField: " & vbLf & ex.ToString)
            End Try

        Catch ex As Exception
            MsgBox("dbUtil.AddField: " & vbLf & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the stored dataset behind the feature class through IDataset. No handler is set, so
    ''' a failing Delete raises to the caller.
    ''' </summary>
    Public Sub DeleteFeatureClass(ByVal pFClass As IFeatureClass)
        Dim pDataset As IDataset = pFClass
        pDataset.Delete()
    End Sub
    ''' <summary>
    ''' Opens sDir as a shapefile workspace and creates sName there. The new class gets the OID and
    ''' Shape fields from CreateBasicFields, no class or extension IDs, and Shape as its geometry
    ''' field. It returns Nothing only if Open gives no workspace. Errors from Open or
    ''' CreateFeatureClass are not caught here.
    ''' </summary>
    Public Function CreateShapefile(ByVal sDir As String, ByVal sName As String, ByVal shapeType As esriGeometryType, ByVal hasM As Boolean, ByVal hasZ As Boolean, ByVal pSR As ISpatialReference) As IFeatureClass
        Dim pFeaCls As IFeatureClass = Nothing
        Dim pWSFact As IWorkspaceFactory = New ShapefileWorkspaceFactory
        Dim pPropSet As IPropertySet = New PropertySet
        'open the workspace
        pPropSet.SetProperty("DATABASE", sDir)
        Dim pFWS As IFeatureWorkspace = pWSFact.Open(pPropSet, 0)
        Dim pFlds As IFields
        Dim pFC As IFeatureClass
        If Not pFWS Is Nothing Then
            'create the fields
            pFlds = CreateBasicFields(shapeType, hasM, hasZ, pSR)
            'create feature class
            pFC = pFWS.CreateFeatureClass(sName, pFlds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
            pFeaCls = pFC
        End If
        Return pFeaCls
    End Function
    ''' <summary>
    ''' On an error, control jumps past the Return to the end of the function, so the caller gets
    ''' Nothing.
    ''' </summary>
    Public Function OpenShapefileWorkspace(ByVal sDir As String) As IWorkspace
        On Error GoTo Err_Handler
        Dim pWSFact As IWorkspaceFactory = New ShapefileWorkspaceFactory
        Dim pPropSet As IPropertySet = New PropertySet
        'open the workspace
        pPropSet.SetProperty("DATABASE", sDir)
        Return pWSFact.Open(pPropSet, 0)
Err_Handler:
    End Function
    ''' <summary>
    ''' Returns Nothing when dir is not a shapefile workspace. It also returns Nothing when opening
    ''' the workspace or the class raises, because the handler label only returns the current value.
    ''' The handler is enabled after IsWorkspace, so an error in that check still reaches the
    ''' caller.
    ''' </summary>
    Public Function OpenShapeFile(ByVal dir As String, ByVal name As String) As IFeatureClass
        Dim pFeaCls As IFeatureClass = Nothing
        Dim pWSFact As IWorkspaceFactory = New ShapefileWorkspaceFactory
        If pWSFact.IsWorkspace(dir) Then
            On Error GoTo Err_Handler
            Dim pPropSet As IPropertySet = New PropertySet
            pPropSet.SetProperty("DATABASE", dir)
            Dim pFeatureWorkspace As IFeatureWorkspace = pWSFact.Open(pPropSet, 0)
            Dim pFeaClass As IFeatureClass = pFeatureWorkspace.OpenFeatureClass(name)
            pFeaCls = pFeaClass
        End If
Err_Handler:
        Return pFeaCls
    End Function
    ''' <summary>
    ''' Opens sName as a coverage feature dataset in sDir and picks one of its feature classes by
    ''' the sFCType name through the class container. Any failure after the workspace check lands on
    ''' the label and returns whatever pFeaCls holds, which is Nothing if the assignment was not
    ''' reached.
    ''' </summary>
    Public Function OpenCoverage(ByVal sDir As String, ByVal sName As String, ByVal sFCType As String) As IFeatureClass
        Dim pFeaCls As IFeatureClass
        Dim pWSFact As IWorkspaceFactory = New ArcInfoWorkspaceFactory
        If pWSFact.IsWorkspace(sDir) Then
            On Error GoTo Err_Handler
            Dim pPropSet As IPropertySet = New PropertySet
            pPropSet.SetProperty("DATABASE", sDir)
            Dim pFeatureWorkspace As IFeatureWorkspace = pWSFact.Open(pPropSet, 0)
            Dim pFeaDS As IFeatureDataset = pFeatureWorkspace.OpenFeatureDataset(sName)
            Dim pFeaCS As IFeatureClassContainer = pFeaDS
            Dim pFeaClass As IFeatureClass = pFeaCS.ClassByName(sFCType)
            pFeaCls = pFeaClass
        End If
Err_Handler:
        Return pFeaCls
    End Function
    ''' <summary>
    ''' When bOverwrite is set, an existing sDir\sDBName.mdb is removed with Kill before Create
    ''' runs. For example, C:\out and roads give C:\out\roads.mdb. The workspace is obtained by
    ''' opening the workspace name that Create returns. Errors from Kill, Create or Open are not
    ''' caught.
    ''' </summary>
    Public Function CreateAccessDatabase(ByVal sDir As String, ByVal sDBName As String, ByVal bOverwrite As Boolean) As IWorkspace
        'create a new Access database
        Dim pWSFact As IWorkspaceFactory
        Dim pWSName As IWorkspaceName
        Dim pName As IName
        Dim pWorkspace As IWorkspace
        If bOverwrite Then
            Dim oFS As Object = CreateObject("Scripting.FileSystemObject")
            If oFS.FileExists(sDir & "\" & sDBName & ".mdb") Then Kill(sDir & "\" & sDBName & ".mdb")
        End If
        pWSFact = New AccessWorkspaceFactory
        Dim pPTemp As IPropertySet = New PropertySet
        pWSName = pWSFact.Create(sDir, sDBName, pPTemp, 0)
        pName = pWSName
        pWorkspace = pName.Open
        Return pWorkspace
    End Function
    ''' <summary>
    ''' Creates a simple feature class inside a feature dataset. The spatial reference comes from
    ''' the dataset rather than from a parameter, so the new Shape field matches the dataset's
    ''' reference.
    ''' </summary>
    Public Function CreateFeatureClassDS(ByVal pFDS As IFeatureDataset, ByVal sFCName As String,
                                         ByVal shapeType As esriGeometryType, ByVal hasM As Boolean, ByVal hasZ As Boolean) As IFeatureClass
        'create a feature class
        Dim pGDS As IGeoDataset = pFDS
        Dim pSR As ISpatialReference = pGDS.SpatialReference
        'create the fields
        Dim pFlds As IFields = CreateBasicFields(shapeType, hasM, hasZ, pSR)
        ' //Create a feature class
        Dim pUID As UID
        pUID = New UID
        ' The UID names the class used for the new class's features. The shapefile path passes
        ' Nothing here instead.
        pUID.Value = "esriGeoDatabase.Feature"
        Dim pFeaClass As IFeatureClass
        pFeaClass = pFDS.CreateFeatureClass(sFCName, pFlds, pUID, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Return pFeaClass
    End Function
    ''' <summary>
    ''' Same as CreateFeatureClassDS but at the workspace root, where there is no dataset to take a
    ''' spatial reference from, so the caller supplies pSR.
    ''' </summary>
    Public Function CreateFeatureClassWS(ByVal pFWS As IFeatureWorkspace, ByVal sFCName As String,
                                         ByVal shapeType As esriGeometryType, ByVal hasM As Boolean, ByVal hasZ As Boolean, ByVal pSR As ISpatialReference) As IFeatureClass
        'create the fields
        Dim pFlds As IFields = CreateBasicFields(shapeType, hasM, hasZ, pSR)
        'Create a feature class
        Dim pUID As UID
        pUID = New UID
        pUID.Value = "esriGeoDatabase.Feature"
        Dim pFeaClass As IFeatureClass
        pFeaClass = pFWS.CreateFeatureClass(sFCName, pFlds, pUID, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Return pFeaClass
    End Function
    ''' <summary>
    ''' Returns True only when sDSName opens as a feature dataset in the Access database sDBName.
    ''' Any error jumps to the end and leaves the default False.
    ''' </summary>
    Public Function IsAccessDataset(ByVal sDBName As String, ByVal sDSName As String) As Boolean
        On Error GoTo Err_Handler
        Dim pWSFact As IWorkspaceFactory = New AccessWorkspaceFactory
        Dim pPropSet As IPropertySet = New PropertySet
        'open the workspace
        pPropSet.SetProperty("DATABASE", sDBName)
        Dim pFeatureWorkspace As IFeatureWorkspace = pWSFact.Open(pPropSet, 0)
        Dim pFeatureDataset As IFeatureDataset = pFeatureWorkspace.OpenFeatureDataset(sDSName)
        IsAccessDataset = Not pFeatureDataset Is Nothing
Err_Handler:
    End Function
    ''' <summary>
    ''' Same test as IsAccessDataset, but against the workspace that OpenSDEWorkspaceWithConnection
    ''' finds for sDBName. If that gives Nothing, the next call fails and the result stays False.
    ''' </summary>
    Public Function IsSDEDataset(ByVal sDBName As String, ByVal sDSName As String) As Boolean
        On Error GoTo Err_Handler
        Dim pFeatureWorkspace As IFeatureWorkspace = OpenSDEWorkspaceWithConnection(sDBName)
        Dim pFeatureDataset As IFeatureDataset = pFeatureWorkspace.OpenFeatureDataset(sDSName)
        IsSDEDataset = Not pFeatureDataset Is Nothing
Err_Handler:
    End Function
    ''' <summary>
    ''' Splits the path into its parent folder and last part, opens the folder as an ArcInfo
    ''' workspace and tries to open the last part as a feature dataset. Resume Next continues after
    ''' a failing line, so a failed open leaves Nothing behind and the result comes out False.
    ''' Example: C:\data\roads tests dataset roads in folder C:\data.
    ''' </summary>
    Public Function IsCoverage(ByVal sContainer As Object) As Boolean
        On Error GoTo Err_Handler
        Dim sDir As String = System.IO.Path.GetDirectoryName(sContainer)
        Dim sDSName As String = System.IO.Path.GetFileName(sContainer)
        Dim pWSFact As IWorkspaceFactory = New ArcInfoWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace = pWSFact.OpenFromFile(sDir, 0)
        Dim pFeatureDataset As IFeatureDataset = pFeatureWorkspace.OpenFeatureDataset(sDSName)
        IsCoverage = Not pFeatureDataset Is Nothing
        Exit Function
Err_Handler:
        Resume Next
    End Function
    ''' <summary>
    ''' No handler is set, so an error from Open reaches OpenAccessFeatureClass, CreateOutFClass or
    ''' any other caller.
    ''' </summary>
    Public Function OpenAccessDatabase(ByVal sDBName As String) As IFeatureWorkspace
        Dim pWSFact As IWorkspaceFactory = New AccessWorkspaceFactory
        Dim pPropSet As IPropertySet = New PropertySet
        pPropSet.SetProperty("DATABASE", sDBName)
        Dim pFeatureWorkspace As IFeatureWorkspace
        pFeatureWorkspace = pWSFact.Open(pPropSet, 0)
        Return pFeatureWorkspace
    End Function
    Public Function OpenAccessFeatureClass(ByVal sDBName As String, ByVal sFCName As String) As IFeatureClass
        Dim pFWS As IFeatureWorkspace = OpenAccessDatabase(sDBName)
        Return pFWS.OpenFeatureClass(sFCName)
    End Function
    ''' <summary>
    ''' Asks the catalog for its Database Connections folder and returns that folder's path. On any
    ''' error the function ends without a value and returns Nothing.
    ''' </summary>
    Public Function GetConnectionsFolder() As String
        On Error GoTo Err_Handler
        Dim pGxCat As IGxCatalog = New GxCatalog
        Dim nFound As Integer
        Dim pGxRemoteDatabaseFolder As IGxRemoteDatabaseFolder = pGxCat.GetObjectFromFullName("Database Connections", nFound)
        Return pGxRemoteDatabaseFolder.Path
Err_Handler:
    End Function
    ''' <summary>
    ''' Reports whether the dataset's spatial reference has a Z coordinate unit and passes that unit
    ''' back through pOutLU, which is Nothing when no unit is set.
    ''' </summary>
    Public Function HasZUnitsDefined(ByVal pInGDS As IGeoDataset, ByRef pOutLU As ILinearUnit) As Boolean
        Dim pSpaRef As ISpatialReference = pInGDS.SpatialReference
        pOutLU = pSpaRef.ZCoordinateUnit
        Return Not pOutLU Is Nothing
    End Function
    ''' <summary>
    ''' Tries the path as a shapefile folder, then as an Access database, then its parent folder as
    ''' an Access database, then the path and its parent as catalog database objects. It stops at
    ''' the first attempt that yields a workspace. With Resume Next, a failed attempt leaves pFWS at
    ''' Nothing and falls through to the next test, so Nothing is returned only when every attempt
    ''' fails. Example: C:\gis\parcels.mdb\roads fails the first two tries and then opens through
    ''' its parent.
    ''' </summary>
    Public Function OpenFeatureWorkspace(ByVal sConnect As String) As IFeatureWorkspace
        On Error GoTo Err_Handler
        Dim pWSFact As IWorkspaceFactory = New ShapefileWorkspaceFactory
        Dim pFWS As IFeatureWorkspace = pWSFact.OpenFromFile(sConnect, 0)
        If pFWS Is Nothing Then
            pWSFact = New AccessWorkspaceFactory
            pFWS = pWSFact.OpenFromFile(sConnect, 0)
            If pFWS Is Nothing Then
                pFWS = pWSFact.OpenFromFile(System.IO.Path.GetDirectoryName(sConnect), 0)
                If pFWS Is Nothing Then
                    Dim pGxCat As IGxCatalog = New GxCatalog
                    Dim nFound As Integer
                    Dim pGxDB As IGxDatabase = pGxCat.GetObjectFromFullName(sConnect, nFound)
                    pFWS = pGxDB.Workspace
                    If pFWS Is Nothing Then
                        pGxDB = pGxCat.GetObjectFromFullName(System.IO.Path.GetDirectoryName(sConnect), nFound)
                        pFWS = pGxDB.Workspace
                    End If
                End If
            End If
        End If
        Return pFWS
Err_Handler:
        Resume Next
    End Function
    ''' <summary>
    ''' Returns Nothing when the workspace or the dataset cannot be opened. A Nothing workspace
    ''' makes the next call raise, and errors jump straight to the end.
    ''' </summary>
    Public Function OpenRasterDataset(ByVal sDir As String, ByVal sName As String) As IRasterDataset
        On Error GoTo Err_handler

        Dim pRWS As IRasterWorkspace = OpenRasterWorkspace(sDir)
        Return pRWS.OpenRasterDataset(sName)

Err_handler:

    End Function

    ''' <summary>
    ''' Casts the opened workspace to IRasterWorkspace. Any failure, including a failing cast,
    ''' returns Nothing.
    ''' </summary>
    Public Function OpenRasterWorkspace(ByVal sDir As String) As IRasterWorkspace
        On Error GoTo Err_handler

        Dim pWSFact As IWorkspaceFactory = New RasterWorkspaceFactoryClass
        Return pWSFact.OpenFromFile(sDir, 0)

Err_handler:

    End Function

    ''' <summary>
    ''' Looks up sConnect as a catalog full name and returns that object's workspace, or Nothing on
    ''' any failure. IsSDEDataset and CreateOutFClass treat the result as an IFeatureWorkspace.
    ''' </summary>
    Public Function OpenSDEWorkspaceWithConnection(ByVal sConnect As String) As IWorkspace
        On Error GoTo Err_Handler
        Dim pGxCat As IGxCatalog = New GxCatalog
        Dim nFound As Integer
        Dim pGxDB As IGxDatabase = pGxCat.GetObjectFromFullName(sConnect, nFound)
        Return pGxDB.Workspace
Err_Handler:

    End Function
    ''' <summary>
    ''' Creates one feature, sets only its geometry and stores it, so every other field keeps its
    ''' default. Errors reach the caller.
    ''' </summary>
    Public Sub AddShapeToFeatureClass(ByVal pGeom As IGeometry, ByVal pFC As IFeatureClass)
        Dim pFea As IFeature = pFC.CreateFeature
        pFea.Shape = pGeom
        pFea.Store()
    End Sub
    ''' <summary>
    ''' Examples: an empty directory or name, ".cache" and "tp_grid1" all count as temporary, while
    ''' "roads" does not.
    ''' </summary>
    Public Function IsTempDS(ByVal sDir As String, ByVal sName As String) As Boolean
        '*****************************************************************************
        'Purpose: Used to determine whether the instance variable dataset is temp
        'Inputs:  D->directory
        '         N->data set name
        'Outputs: None
        '*****************************************************************************
        On Error GoTo Err_Handler
        'empty is a temp dataset
        If sDir = "" Or sName = "" Then
            IsTempDS = True
            Exit Function
        End If

        'linux/unix hidden file names
        If Microsoft.VisualBasic.Left(sName, 1) = "." Then
            IsTempDS = True
            Exit Function
        End If
        'window style temp file name
        If (Microsoft.VisualBasic.Left(sName, 3) = "tp_") Then
            IsTempDS = True
            Exit Function
        End If
        IsTempDS = False
Err_Handler:
        IsTempDS = False
        Resume Next
    End Function
    ''' <summary>
    ''' True only for a location that is not a coverage, contains no ".mdb" and does not start with
    ''' "Database". LocationSupportsRasters and LocationSupportsTins apply exactly the same test.
    ''' Example: C:\gis\parcels.mdb\roads fails on the Access check.
    ''' </summary>
    Public Function LocationSupportsShapefiles(ByVal sContainer As String) As Boolean
        On Error GoTo Err_handler

        Return Not IsCoverage(sContainer) And Not LocationSupportsAccess(sContainer) And Not LocationSupportsSDE(sContainer)

Err_handler:
        Return False

    End Function
    Public Function LocationSupportsSDE(ByVal sContainer As String) As Boolean
        On Error GoTo Err_handler
        ' InStr returns 1 only when the text starts with "Database", and 0 when the text is
        ' absent.
        Return InStr(sContainer, "Database") = 1
Err_handler:
        Return False
    End Function
    Public Function LocationSupportsAccess(ByVal sContainer As String) As Boolean
        On Error GoTo Err_handler
        ' Any occurrence of .mdb counts, so a path to something inside a personal geodatabase also
        ' qualifies.
        Return InStr(sContainer, ".mdb") > 0
Err_handler:
        Return False
    End Function
    Public Function LocationSupportsRasters(ByVal sContainer As String) As Boolean
        On Error GoTo Err_handler

        Return Not IsCoverage(sContainer) And Not LocationSupportsAccess(sContainer) And Not LocationSupportsSDE(sContainer)
Err_handler:
        Return False
    End Function
    Public Function LocationSupportsTins(ByVal sContainer As String) As Boolean
        On Error GoTo Err_handler
        Return Not IsCoverage(sContainer) And Not LocationSupportsAccess(sContainer) And Not LocationSupportsSDE(sContainer)
Err_handler:
        Return False
    End Function
    ''' <summary>
    ''' Returns the TIN when sDir is a TIN workspace and sName is a TIN in it, and Nothing
    ''' otherwise. An error shows a message naming both parts and then returns Nothing.
    ''' </summary>
    Public Function OpenTin(ByVal sDir As String, ByVal sName As String) As ITin
        Dim pTin As ITin
        On Error GoTo Failed

        Dim pWSFact As IWorkspaceFactory
        Dim pTinWS As ITinWorkspace
        pWSFact = New TinWorkspaceFactory
        If pWSFact.IsWorkspace(sDir) Then
            pTinWS = pWSFact.OpenFromFile(sDir, 0)
            If pTinWS.IsTin(sName) Then pTin = pTinWS.OpenTin(sName)
        End If
        OpenTin = pTin
        pWSFact = Nothing
        pTinWS = Nothing
        ' Clearing the local after assigning OpenTin does not affect the value the function
        ' returns.
        pTin = Nothing
        Exit Function
Failed:
        MsgBox("Failed to open TIN at following location:" _
                & vbLf & "Directory: " & sDir _
                & vbLf & "Name: " & sName)
    End Function
    ''' <summary>
    ''' Falls back from TEMP to TMP and then to c:, so the result is never an empty string.
    ''' </summary>
    Public Function GetWriteableLocation() As String
        Dim sLoc As String = Environ("TEMP")
        If sLoc = "" Then
            sLoc = Environ("TMP")
            If sLoc = "" Then sLoc = "c:"
        End If
        Return sLoc
    End Function
    ''' <summary>
    ''' Starts from the last browse location reported by MiscUtil and climbs parent folders until
    ''' the location suits sType. TIN, GRID, RASTER, SHAPEFILE and FILE each use the matching
    ''' LocationSupports test, while any other type only has to avoid being a coverage. An empty
    ''' parent ends the climb at GetWriteableLocation. Example: for SHAPEFILE,
    ''' C:\gis\parcels.mdb\fds becomes C:\gis\parcels.mdb and then C:\gis, which passes.
    ''' </summary>
    Public Function GetDefaultOutWorkspaceName(Optional ByVal sType As String = "") As String
        Dim sVal As String = MiscUtil.GetLastBrowseLocation()
        Dim bOK As Boolean
        Dim pObject As Object
        Dim oFS As Object = CreateObject("Scripting.FileSystemObject")
        Select Case UCase(sType)
            Case "TIN"
                bOK = False
                While Not bOK
                    If LocationSupportsTins(sVal) Then
                        bOK = True
                    Else
                        ' GetParentFolderName yields an empty string once there is no parent left,
                        ' which is the exit test below.
                        pObject = oFS.GetParentFolderName(sVal)
                        sVal = pObject
                        If sVal = "" Then
                            sVal = GetWriteableLocation()
                            bOK = True
                        End If
                    End If
                End While
            Case "GRID"
                bOK = False
                While Not bOK
                    If LocationSupportsRasters(sVal) Then
                        bOK = True
                    Else
                        pObject = oFS.GetParentFolderName(sVal)
                        sVal = pObject
                        If sVal = "" Then
                            sVal = GetWriteableLocation()
                            bOK = True
                        End If
                    End If
                End While
            Case "RASTER"
                bOK = False
                While Not bOK
                    If LocationSupportsRasters(sVal) Then
                        bOK = True
                    Else
                        pObject = oFS.GetParentFolderName(sVal)
                        sVal = pObject
                        If sVal = "" Then
                            sVal = GetWriteableLocation()
                            bOK = True
                        End If
                    End If
                End While
            Case "SHAPEFILE", "FILE"
                bOK = False
                While Not bOK
                    If LocationSupportsShapefiles(sVal) Then
                        bOK = True
                    Else
                        pObject = oFS.GetParentFolderName(sVal)
                        sVal = pObject
                        If sVal = "" Then
                            sVal = GetWriteableLocation()
                            bOK = True
                        End If
                    End If
                End While
            ' Any other or empty sType only steps out of a coverage folder.
            Case Else
                bOK = False
                While Not bOK
                    If Not IsCoverage(sVal) Then
                        bOK = True
                    Else
                        pObject = oFS.GetParentFolderName(sVal)
                        sVal = pObject
                        If sVal = "" Then
                            sVal = GetWriteableLocation()
                            bOK = True
                        End If
                    End If
                End While
        End Select
        Return sVal
    End Function
    ''' <summary>
    ''' Tries to delete sName in sDir as a shapefile, then as a raster, then as a TIN, then as a
    ''' plain file at sDir\sName, stopping at the first that exists. A failed TIN open shows
    ''' OpenTin's own message box before the plain-file step. Returns False when nothing matched. An
    ''' error records code 1 with its description through MiscUtil.SetError and returns False.
    ''' </summary>
    Public Function DeleteFile(ByVal sDir As String, ByVal sName As String) As Boolean
        On Error GoTo Err_Handler
        Dim pDataset As IDataset
        Dim pFeaCls As IFeatureClass = OpenShapeFile(sDir, sName)
        If Not pFeaCls Is Nothing Then
            pDataset = pFeaCls
            pDataset.Delete()
            Return True
        End If
        Dim pRDS As IRasterDataset = OpenRasterDataset(sDir, sName)
        If Not pRDS Is Nothing Then
            pDataset = pRDS
            pDataset.Delete()
            Return True
        End If
        Dim pTin As ITin = OpenTin(sDir, sName)
        If Not pTin Is Nothing Then
            pDataset = pTin
            pDataset.Delete()
            Return True
        End If
        'the file is of other type
        Dim pFileInfo As System.IO.FileInfo
        ' The plain-file fallback joins directory and name with a backslash, the same way
        ' CanCreateFile checks for existence.
        Dim sNewPath As String = sDir & "\" & sName
        pFileInfo = New System.IO.FileInfo(sNewPath)
        If pFileInfo.Exists Then
            pFileInfo.Delete()
            Return True
        End If
        Return False
Err_Handler:
        MiscUtil.SetError(1, Err.Description)
        Return False
    End Function
    ''' <summary>
    ''' Splits sInString into folder and name, both returned through ByRef, and uses
    ''' GetDefaultOutWorkspaceName(sType) when no folder is given. If the target already exists and
    ''' bQueryOverwrite is set, Yes deletes it through DeleteFile and returns that result, while No
    ''' records code 2. Without a query, code 1 is recorded instead. A new name succeeds only when
    ''' its folder exists. Example: "roads.shp" with type Shapefile keeps the name and gets its
    ''' folder from the default search.
    ''' </summary>
    Public Function CanCreateFile(ByVal sInString As String, ByVal sType As String, ByRef sOutDir As String, ByRef sOutName As String, ByVal bQueryOverwrite As Boolean) As Boolean
        Dim oFS As Object = CreateObject("Scripting.FileSystemObject")
        sOutDir = oFS.GetParentFolderName(sInString)
        sOutName = oFS.GetFilename(sInString)
        If sOutDir = "" Then sOutDir = GetDefaultOutWorkspaceName(sType)
        ' Both a folder and a file at the target path count as existing output.
        If (oFS.FolderExists(sOutDir & "\" & sOutName) Or oFS.FileExists(sOutDir & "\" & sOutName)) Then
            If bQueryOverwrite Then
                Dim iResult As MsgBoxResult = MsgBox("Specified output exists. Overwrite?", MsgBoxStyle.YesNo, "Object Exists")
                If iResult = MsgBoxResult.Yes Then
                    Return DeleteFile(sOutDir, sOutName)
                Else
                    ' Code 2 separates a declined overwrite from code 1, which marks an existing
                    ' output when no prompt was allowed.
                    SetError(2, "Specified output already exists.")
                    Return False
                End If
            Else
                SetError(1, "Specified output already exists.")
                Return False
            End If
        Else
            If oFS.FolderExists(sOutDir) Then
                Return True
            Else
                MiscUtil.SetError(1, "Specified output directory not found.")
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads HasZ from the geometry definition of the class's shape field, located through the
    ''' class's ShapeFieldName.
    ''' </summary>
    Public Function Is3DFeatureClass(ByVal pFC As IFeatureClass) As Boolean
        Dim pFields As IFields = pFC.Fields
        Dim nShapeFieldIndex As Integer = pFields.FindField(pFC.ShapeFieldName)
        Dim pField As IField = pFields.Field(nShapeFieldIndex)
        Dim pGeoDef As IGeometryDef = pField.GeometryDef
        Return pGeoDef.HasZ
    End Function
    ''' <summary>
    ''' A temp raster name, as judged by MiscUtil.IsTempRasterName, skips every check and sets
    ''' bWriteTemp without filling sOutDir or sOutName. Otherwise the file name may be at most 13
    ''' characters, and the whole path must have no spaces, before CanCreateFile runs with an
    ''' overwrite prompt. Example: C:\out\elevation_fill has a 14-character name and is rejected.
    ''' </summary>
    Public Function ResolveOutputRasterName(ByVal sInString As String, ByRef sOutDir As String, ByRef sOutName As String,
                                            ByRef bWriteTemp As Boolean) As Boolean
        If MiscUtil.IsTempRasterName(sInString) Then
            bWriteTemp = True
            Return True
        End If
        bWriteTemp = False
        Dim oFS As Object = CreateObject("Scripting.FileSystemObject")
        Dim sOutputFName As String = oFS.GetFilename(sInString)
        If Len(sOutputFName) > 13 Then
            SetError(1, "The output grid name (excluding path) can't exceed 13 characters")
            Return False
        End If
        If InStr(sInString, " ") > 0 Then
            SetError(1, "The output grid name (including path) can't contain space characters")
            Return False
        End If
        Return CanCreateFile(sInString, "Raster", sOutDir, sOutName, True)
    End Function
    ''' <summary>
    ''' TIN outputs get only the CanCreateFile checks, always with an overwrite prompt.
    ''' </summary>
    Public Function ResolveOutputTinName(ByVal sInString As String, ByRef sOutDir As String, ByRef sOutName As String) As Boolean
        Return CanCreateFile(sInString, "Tin", sOutDir, sOutName, True)
    End Function
    Public Function ResolveOutputShapefileName(ByVal sInString As String, ByRef sOutDir As String, ByRef sOutName As String) As Boolean
        Dim oFS As Object = CreateObject("Scripting.FileSystemObject")
        Dim sExt As String = oFS.GetExtensionName(sInString)
        ' A name with no extension gets .shp appended before the check, so "roads" is tested as
        ' "roads.shp".
        If sExt = "" Then sInString = sInString & ".shp"
        Return CanCreateFile(sInString, "Shapefile", sOutDir, sOutName, True)
    End Function
    Public Function ResolveOutputFileName(ByVal sInString As String, ByRef sOutDir As String, ByRef sOutName As String) As Boolean
        Dim oFS As Object = CreateObject("Scripting.FileSystemObject")
        ' The FILE type makes any default folder search use the shapefile location test.
        Return CanCreateFile(sInString, "FILE", sOutDir, sOutName, True)
    End Function
    ''' <summary>
    ''' Tests whether sName can be created in the workspace. sError marks the step: if
    ''' OpenFeatureClass raises while it holds OPEN, the class is taken to be absent and True is
    ''' returned, while a later error records code 1 and returns False. An existing class is deleted
    ''' on a Yes answer, and a No answer records code 2.
    ''' </summary>
    Public Function CanCreateGDBFeatureClass(ByVal pWS As IFeatureWorkspace, ByVal sName As String, ByVal bQueryOverwrite As Boolean) As Boolean
        On Error GoTo Err_Handler
        Dim sError As String
        sError = "OPEN"
        Dim pFeaClass As IFeatureClass = pWS.OpenFeatureClass(sName)
        sError = "NULL"
        If Not pFeaClass Is Nothing Then
            If bQueryOverwrite Then
                Dim iResult As MsgBoxResult = MsgBox("Specified output exists. Overwrite?", MsgBoxStyle.YesNo, "Object Exists")
                If iResult = MsgBoxResult.Yes Then
                    Dim pDS As IDataset = pFeaClass
                    pDS.Delete()
                    Return True
                Else
                    SetError(2, "Specified output already exists.")
                    Return False
                End If
            Else
                SetError(1, "Specified output already exists.")
                Return False
            End If
        Else
            Return True
        End If
Err_Handler:
        If sError = "OPEN" Then
            Return True
        Else
            SetError(1, Err.Description)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Chooses a builder from the upper-cased category. FOLDER makes a shapefile in sOutWSName. The
    ''' personal geodatabase and SDE cases open the workspace and then create either inside the
    ''' feature dataset sOutDSName or at the root. The dataset cases take their spatial reference
    ''' from the dataset and do not use pSR. An unknown category or any error returns Nothing.
    ''' </summary>
    Public Function CreateOutFClass(ByVal sOutCat As String, ByVal sOutWSName As String, ByVal sOutDSName As String, ByVal sOutFCName As String,
                                    ByVal eGeomType As esriGeometryType, ByVal bHasM As Boolean, ByVal bHasZ As Boolean, ByVal pSR As ISpatialReference) As IFeatureClass
        On Error GoTo Err_Handler
        Dim pFDS As IFeatureDataset
        Dim pFWS As IFeatureWorkspace
        Select Case UCase(sOutCat)
            Case "FOLDER"
                Return CreateShapefile(sOutWSName, sOutFCName, eGeomType,
                                       bHasM, bHasZ, pSR)
            Case "PERSONAL GEODATABASE FEATURE DATASET"
                pFWS = OpenAccessDatabase(sOutWSName)
                pFDS = pFWS.OpenFeatureDataset(sOutDSName)
                Return CreateFeatureClassDS(pFDS, sOutFCName, eGeomType, _
                                            bHasM, bHasZ)
            Case "PERSONAL GEODATABASE"
                pFWS = OpenAccessDatabase(sOutWSName)
                Return CreateFeatureClassWS(pFWS, sOutFCName, eGeomType, _
                                                                    bHasM, bHasZ, pSR)
            Case "SDE FEATURE DATASET"
                pFWS = OpenSDEWorkspaceWithConnection(sOutWSName)
                pFDS = pFWS.OpenFeatureDataset(sOutDSName)
                Return CreateFeatureClassDS(pFDS, sOutFCName, eGeomType, _
                                            bHasM, bHasZ)
            Case "SDE CONNECTION"
                pFWS = OpenSDEWorkspaceWithConnection(sOutWSName)
                Return CreateFeatureClassWS(pFWS, sOutFCName, eGeomType, _
                                                                    bHasM, bHasZ, pSR)
        End Select
Err_Handler:
    End Function
    ''' <summary>
    ''' Opens sDir as a raster workspace and creates a one-band raster of nCol by nRow cells
    ''' starting at pOrigin. It uses the given cell sizes, pixel type and spatial reference, and
    ''' bPerm goes through as the permanent flag. Any exception returns Nothing.
    ''' </summary>
    Public Function CreateRasterSurf(ByVal sDir As String, ByVal sName As String, ByVal sFormat As String, _
                     ByVal pOrigin As IPoint, ByVal nCol As Integer, ByVal nRow As Integer, _
                     ByVal cellsizeX As Double, ByVal cellsizeY As Double, _
                     ByVal ePixelType As rstPixelType, _
                     ByVal pSR As ISpatialReference2, ByVal bPerm As Boolean) As IRasterDataset
        Try
            Dim pFact As IWorkspaceFactory = New RasterWorkspaceFactory
            Dim pWS As IWorkspace = pFact.OpenFromFile(sDir, 0)
            Dim pRWS As IRasterWorkspace2 = pWS
            Dim pRDS As IRasterDataset
            Dim nBands As Integer = 1
            pRDS = pRWS.CreateRasterDataset(sName, sFormat, pOrigin, nCol, nRow, cellsizeX, cellsizeY, nBands, ePixelType, pSR, bPerm)
            Return pRDS

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes band number band from the dataset's band collection, which is zero-based, and returns
    ''' it through its IRawPixels interface.
    ''' </summary>
    Public Function GetRawPixels(ByVal pRDS As IRasterDataset, ByVal band As Integer) As IRawPixels
        Dim pRDSC As IRasterBandCollection = pRDS
        Dim pRB As IRasterBand = pRDSC.Item(band)
        Return pRB
    End Function
    ''' <summary>
    ''' Unlike OpenRasterWorkspace, this has no handler, so errors reach the caller.
    ''' GetRasterDataset relies on the same behaviour.
    ''' </summary>
    Public Function GetRasterWorkspace(ByVal sWKSName As String) As IRasterWorkspace
        Dim pWSFact As IWorkspaceFactory = New RasterWorkspaceFactory
        Dim pRWS As IRasterWorkspace = pWSFact.OpenFromFile(sWKSName, 0)
        Return pRWS
    End Function
    Public Function GetRasterDataset(ByVal sDir As String, ByVal sName As String) As IRasterDataset
        Dim pRWS As IRasterWorkspace = GetRasterWorkspace(sDir)
        Return pRWS.OpenRasterDataset(sName)
    End Function
    ''' <summary>
    ''' Tries the prefix plus a counter from 1 upward, adding .shp in a shapefile workspace, until
    ''' OpenFeatureClass gives Nothing or raises. Either way the name being tried is returned.
    ''' Example: with the default prefix ai and ai1 already present, ai2 is returned if it cannot be
    ''' opened.
    ''' </summary>
    Public Function GetUniqueFeatureClassName(ByVal pWS As IFeatureWorkspace, Optional ByVal sPrefix As String = "") As String
        Dim sFName As String
        Dim bDone As Boolean
        On Error GoTo Err_Handler
        Dim sNamePrefix, sExt As String
        If sPrefix <> "" Then
            sNamePrefix = sPrefix
        Else
            sNamePrefix = "ai"
        End If
        Dim nCount As Integer = 1
        Dim pDS As IDataset = pWS
        If InStr(UCase(pDS.Category), "SHAPEFILE") > 0 Then
            sExt = ".shp"
        Else
            sExt = ""
        End If
        While Not bDone
            ' Format with no pattern turns the count into plain digits, giving for example
            ' ai12.shp.
            sFName = sNamePrefix & Format(nCount) & sExt
            Dim pFC As IFeatureClass = pWS.OpenFeatureClass(sFName)
            If pFC Is Nothing Then
                bDone = True
            Else
                nCount = nCount + 1
            End If
        End While
        Return sFName
Err_Handler:
        Return sFName
    End Function
    ''' <summary>
    ''' Overwrites both the code and the message. The message stays readable after GetErrorCode has
    ''' reset the code.
    ''' </summary>
    Public Sub SetError(ByVal code As Integer, ByVal sMsg As String)
        m_lErrorCode = code
        m_sErrorMsg = sMsg
    End Sub
    Public Function GetErrorMessage() As String
        Return m_sErrorMsg
    End Function
    Public Function GetErrorCode() As Integer
        Dim nRetVal As Integer = m_lErrorCode
        m_lErrorCode = 0
        Return nRetVal
    End Function


    ''' <summary>
    ''' Same copy rule as CopyFeatureClassFields, but reading from a table and without the per-field
    ''' Try. The first failing AddField raises to the caller, and fields already added stay on the
    ''' output class.
    ''' </summary>
    Public Sub CopyFieldsFromTable2FeatureClass(ByVal pInFC As ITable, ByVal pOutFC As IFeatureClass, ByRef lOutStartFieldIndex As Integer, ByRef pCopiedFieldIndexes As ILongArray)
        Dim pInFieldsTemp As IFields = pInFC.Fields
        Dim pOutFields As IFields = pOutFC.Fields
        Dim i As Integer
        lOutStartFieldIndex = pOutFields.FieldCount
        pCopiedFieldIndexes = New LongArray
        For i = 0 To pInFieldsTemp.FieldCount - 1
            Dim sFieldName As String = pInFieldsTemp.Field(i).Name
            If (pOutFields.FindField(sFieldName) < 0) Then
                If Not (pInFieldsTemp.Field(i).Type = esriFieldType.esriFieldTypeGeometry) And Not (pInFieldsTemp.Field(i).Type = esriFieldType.esriFieldTypeOID) Then
                    Dim pClone As IClone = pInFieldsTemp.Field(i)
                    Dim pFieldEdit As IFieldEdit = pClone.Clone()
                    pOutFC.AddField(pFieldEdit)
                    pCopiedFieldIndexes.Add(i)
                End If
            End If
        Next
    End Sub

End Module
