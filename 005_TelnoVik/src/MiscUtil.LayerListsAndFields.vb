' Helpers shared by the tools: they turn comma-separated layer and field descriptions into ApLayer
' objects, read feature values that may be null, handle small string and path tasks, and give
' flood rasters one common classed renderer. Callers build two ordered lists with Layers2ArrayList
' and Params2ArrayList and pass them to GetApLayersByWrapper, which checks and parses them and
' then asks the framework to resolve the layers. The null checks feed CheckHydroID, which scans a
' feature class for the first empty value. ClassifyRaster makes two passes over the map: the first
' finds a shared value range and the second applies one renderer built from it.
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geometry

Partial Public Class MiscUtil


#Region "Get AP Layers by Arraylist"
    ''' <summary>
    ''' Returns the dCollection produced by GetApLayersByCollection, or Nothing after a message box
    ''' when any input check fails. If an exception occurs, it returns a two-entry error collection
    ''' instead. The passed pApProgMgr is used only to look up the resource-string keys; the final
    ''' call goes through ApConfigWork.apProgMgr.
    ''' </summary>
    Public Shared Function GetApLayersByWrapper(ByVal pApProgMgr As ApProgworkMgr, ByVal slayers As ArrayList, ByVal sParams As ArrayList, ByVal colFieldDefs As Collection, Optional ByVal oFormInput As ApForm = Nothing, Optional ByVal dUserFormParams As dCollection = Nothing) As dCollection
        Try

            ' slayers must have exactly the ten entries that Layers2ArrayList writes, in the same
            ' order, and sParams the six that Params2ArrayList writes.
            If slayers.Count <> 10 Then
                MessageBox.Show("Problem with input layers")
                GetApLayersByWrapper = Nothing
                Exit Function
            End If

            If sParams.Count <> 6 Then
                MessageBox.Show("Problem with input layers")
                GetApLayersByWrapper = Nothing
                Exit Function
            End If


            Dim i As Integer

            Dim sLayerTag As String = CStr(slayers(0))
            Dim sLayerForInput As String = CStr(slayers(1))
            Dim sLayerCanCreate As String = CStr(slayers(2))
            Dim sLayerType As String = CStr(slayers(3))
            Dim sLayerShapeType As String = CStr(slayers(4))
            Dim sLayerFeatureType As String = CStr(slayers(5))
            Dim sLayerAllowNull As String = CStr(slayers(6))
            Dim sLayerName As String = CStr(slayers(7))
            Dim sLayerDesc As String = CStr(slayers(8))
            Dim sLayerAlias As String = CStr(slayers(9))

            Dim sVTitle As String = CStr(sParams(0))
            Dim sVHelpFile As String = CStr(sParams(1))
            Dim sVHelpTopic As String = CStr(sParams(2))
            Dim sVerify As String = CStr(sParams(3))
            Dim sMapName As String = CStr(sParams(4))
            Dim sConfigNodeName As String = CStr(sParams(5))

            ' sVerify is later stored with CInt, so it is checked here as numeric text before any
            ' parsing work is done.
            If Not IsNumeric(sVerify) Then
                MessageBox.Show("Problem with input layers")
                GetApLayersByWrapper = Nothing
                Exit Function
            End If

            'stringparser
            Dim slayerTagArr() As String
            Dim slayerForInputArr() As String
            Dim slayerCanCreateArr() As String
            Dim slayerTypeArr() As String
            Dim slayerShapeTypeArr() As String
            Dim slayerFeatureTypeArr() As String
            Dim sLayerAllowNullArr() As String
            Dim slayerNameArr() As String
            Dim sLayerDescArr() As String
            Dim sLayerAliasArr() As String

            Dim lLayerNameArrC As Integer
            Dim lLayerForInputArrC As Integer
            Dim lLayerCanCreateArrC As Integer
            Dim lLayerTypeArrC As Integer
            Dim lLayerShapeTypeArrC As Integer
            Dim lLayerFeatureTypeArrC As Integer
            Dim lLayerAllowNullArrC As Integer
            Dim lLayerNameC As Integer
            Dim lLayerDescArrC As Integer
            Dim lLayerAliasArrC As Integer

            ' Each entry is itself a comma list with one item per layer, taken by position. For
            ' example, tags "Catchment,DrainageLine", for-input "1,0" and can-create "0,1"
            ' describe two layers. The value returned by StringParser is used as the item count.
            lLayerNameArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerTag, ",", slayerTagArr)
            lLayerForInputArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerForInput, ",", slayerForInputArr)
            lLayerCanCreateArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerCanCreate, ",", slayerCanCreateArr)
            lLayerTypeArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerType, ",", slayerTypeArr)
            lLayerShapeTypeArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerShapeType, ",", slayerShapeTypeArr)
            lLayerFeatureTypeArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerFeatureType, ",", slayerFeatureTypeArr)
            lLayerAllowNullArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerAllowNull, ",", sLayerAllowNullArr)
            lLayerNameC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerName, ",", slayerNameArr)
            lLayerDescArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerDesc, ",", sLayerDescArr)
            lLayerAliasArrC = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(sLayerAlias, ",", sLayerAliasArr)

            ' Only tag, for-input and can-create are required. They must be non-empty and have
            ' equal counts, because lLayerNameArrC sets the loop bound for every other list.
            If lLayerNameArrC = 0 Or lLayerForInputArrC = 0 Or lLayerCanCreateArrC = 0 Then
                MessageBox.Show("Problem with input layers")
                GetApLayersByWrapper = Nothing
                Exit Function
            End If

            If lLayerNameArrC <> lLayerForInputArrC Or lLayerNameArrC <> lLayerCanCreateArrC Then
                MessageBox.Show("Problem with input layers")
                GetApLayersByWrapper = Nothing
                Exit Function
            End If

            If Trim(slayerTagArr(0)) = "" Or Trim(slayerForInputArr(0)) = "" Or Trim(slayerCanCreateArr(0)) = "" Then
                MessageBox.Show("Problem with input layers")
                GetApLayersByWrapper = Nothing
                Exit Function
            End If


            ' A blank item anywhere in the three required lists, such as "A,,C", rejects the whole
            ' input rather than skipping one layer.
            For i = 0 To lLayerNameArrC - 1
                If Len(Trim(slayerTagArr(i))) = 0 Or Len(Trim(slayerForInputArr(i))) = 0 Or Len(Trim(slayerCanCreateArr(i))) = 0 Then
                    MessageBox.Show("Problem with input layers")
                    GetApLayersByWrapper = Nothing
                    Exit Function
                End If
            Next i

            Dim pApLayers As ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField
            pApLayers = New ApLayers
            For i = 0 To lLayerNameArrC - 1
                pApLayer = New ApLayer
                With pApLayer
                    ' Layers are later keyed by this trimmed tag in pApLayers, and field
                    ' definitions are matched against it.
                    .TagName = Trim(slayerTagArr(i))

                    If IsNumeric(Trim(slayerForInputArr(i))) = True Then
                        ' The value must be numeric text. CBool turns "0" into False and any other
                        ' number into True.
                        .ForInput = CBool(Trim(slayerForInputArr(i)))
                    Else
                        MessageBox.Show("Problem with input layers")
                        GetApLayersByWrapper = Nothing
                        Exit Function
                    End If
                    If IsNumeric(Trim(slayerCanCreateArr(i))) = True Then
                        ' The numeric text is converted straight to the enum value, so the number
                        ' must match an ApLayerCreation member value.
                        .CanCreate = CType(Trim(slayerCanCreateArr(i)), ApLayer.ApLayerCreation)
                    Else
                        MessageBox.Show("Problem with input layers")
                        GetApLayersByWrapper = Nothing
                        Exit Function
                    End If
                    ' Each optional list is applied only when its first item is non-blank. It is
                    ' read at index i, so it must hold at least as many items as the tag list;
                    ' otherwise an out-of-range exception sends control to the error collection.
                    If Trim(slayerTypeArr(0) <> "") Then
                        If IsNumeric(Trim(slayerTypeArr(i))) = True Then
                            .LayerType = CType(Trim((slayerTypeArr(i))), ApLayer.ApLayerType)
                        End If
                    End If
                    If Trim(slayerShapeTypeArr(0) <> "") Then
                        If IsNumeric(Trim(slayerShapeTypeArr(i))) = True Then
                            .ShapeType = CType(Trim((slayerShapeTypeArr(i))), ESRI.ArcGIS.Geometry.esriGeometryType)
                        End If
                    End If

                    If Trim(slayerFeatureTypeArr(0) <> "") Then
                        If IsNumeric(Trim(slayerFeatureTypeArr(i))) = True Then
                            .FeatureType = CType(Trim(slayerFeatureTypeArr(i)), ESRI.ArcGIS.Geodatabase.esriFeatureType)
                        End If
                    End If

                    ' AllowNull uses CBool without a numeric check, so text such as "yes" throws
                    ' and leads to the error return.
                    If Trim(sLayerAllowNullArr(0) <> "") Then
                        If Len(Trim(sLayerAllowNullArr(i))) > 0 Then
                            .AllowNull = CBool(Trim(sLayerAllowNullArr(i)))
                        End If
                    End If

                    If Trim(slayerNameArr(0) <> "") Then
                        If Len(Trim(slayerNameArr(i))) > 0 Then
                            .Name = Trim(slayerNameArr(i))
                        End If
                    End If

                    If Trim(sLayerDescArr(0) <> "") Then
                        If Len(Trim(sLayerDescArr(i))) > 0 Then
                            .Desc = Trim(sLayerDescArr(i))
                        End If
                    End If

                    If Trim(sLayerAliasArr(0) <> "") Then
                        If Len(Trim(sLayerAliasArr(i))) > 0 Then
                            .AliasName = Trim(sLayerAliasArr(i))
                        End If
                    End If

                End With

                ' Every layer gets its own ApFields, filled by scanning all of colFieldDefs. A
                ' definition with fewer than three items anywhere in the collection therefore
                ' aborts the call, even if it belongs to another layer.
                pApFields = New ApFields

                'Get the layer field definitions from collection: FieldSetDef
                'field definitions are in the format: apLayerFieldSet(1)(Layername,FieldName, mustexist (0/1), fieldtype,fieldwidth,fielddecimals)
                For Each vParams As Object In colFieldDefs
                    Dim sParamArr() As String
                    Dim lc As Integer
                    ' Positions are layer tag, field tag, must-exist, then optional type, width,
                    ' decimals, allow-null, name, alias and description. Optional items are read
                    ' only when lc reaches past their index; for example, lc = 5 sets the type and
                    ' width but not the decimals.
                    lc = ApConfigWork.pApProgMgr.pUtilsSup.StringParser(CStr(vParams), ",", sParamArr)
                    If lc < 3 Then
                        MessageBox.Show("Problem with input layers")
                        GetApLayersByWrapper = Nothing
                        Exit Function
                    End If

                    ' The comparison is exact and case-sensitive against the trimmed layer tag.
                    If Trim(sParamArr(0)) = pApLayer.TagName Then
                        pApField = New ApField
                        With pApField
                            .TagName = Trim(sParamArr(1))
                            If IsNumeric(Trim(sParamArr(2))) = True Then
                                .MustExist = CShort(Trim(sParamArr(2)))
                            Else
                                MessageBox.Show("Problem with input layers")
                                GetApLayersByWrapper = Nothing
                                Exit Function
                            End If

                            If lc > 3 Then
                                If IsNumeric(Trim(sParamArr(3))) = True Then
                                    .FieldType = CType(Trim(sParamArr(3)), ESRI.ArcGIS.Geodatabase.esriFieldType)
                                End If
                            End If

                            If lc > 4 Then
                                If IsNumeric(Trim(sParamArr(4))) = True Then
                                    .FieldWidth = CShort(Trim(sParamArr(4)))
                                End If
                            End If

                            If lc > 5 Then
                                If IsNumeric(Trim(sParamArr(5))) = True Then
                                    .Decimals = CShort(Trim(sParamArr(5)))
                                End If
                            End If

                            If lc > 6 Then
                                If IsNumeric(Trim(sParamArr(6))) = True Then
                                    .AllowNull = CShort(Trim(sParamArr(6)))
                                End If
                            End If

                            If lc > 7 Then
                                .Name = Trim(sParamArr(7))
                            End If

                            If lc > 8 Then
                                .AliasName = Trim(sParamArr(8))
                            End If

                            If lc > 9 Then
                                .Desc = Trim(sParamArr(9))
                            End If

                        End With
                        ' Fields are keyed by their tag, so the lookup matches the field tag given
                        ' in the definition.
                        pApFields.Add(pApField, pApField.TagName)

                    End If

                Next
                pApLayer.Fields = pApFields
                ' Each layer goes into the collection only after its fields are attached, keyed by
                ' TagName.
                pApLayers.Add(pApLayer, pApLayer.TagName)
            Next

            ' The six parameters are stored under keys looked up as resource strings, and that key
            ' lookup is the only use of the pApProgMgr argument. The optional form and its
            ' parameter collection are added only when supplied.
            Dim myParams As dCollection = New dCollection
            myParams.Add(sVTitle, pApProgMgr.GetResString(CType(101, ApConfigWork.ApKeyConstants)))
            myParams.Add(sVHelpFile, pApProgMgr.GetResString(CType(135, ApConfigWork.ApKeyConstants)))
            myParams.Add(sVHelpTopic, pApProgMgr.GetResString(CType(102, ApConfigWork.ApKeyConstants)))
            myParams.Add(CInt(sVerify), pApProgMgr.GetResString(CType(105, ApConfigWork.ApKeyConstants)))
            myParams.Add(sMapName, pApProgMgr.GetResString(CType(103, ApConfigWork.ApKeyConstants)))
            myParams.Add(sConfigNodeName, pApProgMgr.GetResString(CType(131, ApConfigWork.ApKeyConstants)))
            If Not oFormInput Is Nothing Then
                myParams.Add(oFormInput, ApConfigWork.K_UserForm)
            End If
            If Not dUserFormParams Is Nothing Then
                myParams.Add(dUserFormParams, ApConfigWork.K_UserFormdParams)
            End If
            Return ApConfigWork.apProgMgr.GetApLayersByCollection(pApLayers, myParams)


        Catch ex As Exception
            ' The error result has Nothing under key "0" and the apErrGetLayers code under key
            ' "1", so callers can tell it apart from a normal result.
            Dim retCollErr As New dCollection
            retCollErr.Add(Nothing, CStr(0))
            retCollErr.Add(ApConfigWork.ApErrors.apErrGetLayers, CStr(1))
            GetApLayersByWrapper = retCollErr

            retCollErr = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Packs the ten layer description strings in the exact order GetApLayersByWrapper reads them
    ''' from slayers. Each string is a comma list with one item per layer; if an exception occurs,
    ''' the result is Nothing.
    ''' </summary>
    Public Shared Function Layers2ArrayList(ByVal sLayerTag As String, ByVal sLayerForInput As String, ByVal sLayerCanCreate As String, _
                                     ByVal sLayerType As String, ByVal sLayerShapeType As String, ByVal sLayerFeatureType As String, ByVal sLayerAllowNull As String, _
                                     ByVal sLayerName As String, ByVal sLayerDesc As String, ByVal sLayerAlias As String) As ArrayList
        Try


            Dim pParams As ArrayList
            pParams = New ArrayList
            pParams.Add(sLayerTag)
            pParams.Add(sLayerForInput)
            pParams.Add(sLayerCanCreate)
            pParams.Add(sLayerType)
            pParams.Add(sLayerShapeType)
            pParams.Add((sLayerFeatureType))

            pParams.Add(sLayerAllowNull)
            pParams.Add(sLayerName)
            pParams.Add(sLayerDesc)
            pParams.Add(sLayerAlias)

            Layers2ArrayList = pParams
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Packs the six dialog parameters in the order GetApLayersByWrapper reads them from sParams.
    ''' sVerify must be numeric text or the wrapper rejects the list.
    ''' </summary>
    Public Shared Function Params2ArrayList(ByVal sTitle As String, ByVal g_sHelpFileName As String, ByVal m_sHelpTopic As String, ByVal sVerify As String, ByVal sMapName As String, ByVal g_sConfigNodeName As String) As ArrayList
        Dim pParams As ArrayList
        Try

            pParams = New ArrayList
            pParams.Add(sTitle)
            pParams.Add(g_sHelpFileName)
            pParams.Add(m_sHelpTopic)
            pParams.Add((sVerify))

            pParams.Add(sMapName)
            pParams.Add(g_sConfigNodeName)
            Params2ArrayList = pParams
        Catch ex As Exception

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns True when reading the field as a string throws. CStr on a DBNull value raises an
    ''' invalid cast, so null values give True. Any other value gives False, and an object that is
    ''' neither a feature nor a row also falls through to False.
    ''' </summary>
    Public Shared Function IsDataNull(ByVal pObject As Object, ByVal iField As Integer) As Boolean
        Dim sID As String
        Dim m_OID As Integer
        Try
            Dim pRow As IRow
            If (TypeOf pObject Is IFeature) Then
                Dim pFeature As IFeature = CType(pObject, IFeature)
                m_OID = pFeature.OID
                ' Appending "" forces the CStr conversion to run, which is the actual test; sID
                ' and m_OID are not used afterwards.
                sID = CStr(pFeature.Value(iField)) & ""
                Return False

            ElseIf (TypeOf pObject Is IRow) Then
                pRow = CType(pObject, IRow)
                m_OID = pRow.OID
                sID = CStr(pRow.Value(iField)) & ""
                Return False
            End If


        Catch
            Return True
        End Try


    End Function
    ''' <summary>
    ''' Returns the OID of the first feature whose value at iFieldIndex is null, 0 when no feature
    ''' has a null value, or -99 if the search fails. The cursor is released in Finally on every
    ''' path, including the early exit.
    ''' </summary>
    Public Shared Function CheckHydroID(ByVal pFC As IFeatureClass, ByVal iFieldIndex As Integer) As Integer
        Dim mFeature As IFeature
        Dim pFCursor As IFeatureCursor
        Try
            ' A Nothing filter searches all features. Passing False for recycling gives each
            ' NextFeature call its own object.
            pFCursor = pFC.Search(Nothing, False)

            CheckHydroID = 0
            mFeature = pFCursor.NextFeature
            Do Until mFeature Is Nothing

                If IsDataNull(mFeature, iFieldIndex) Then
                    CheckHydroID = mFeature.OID

                    Exit Function
                End If
                mFeature = pFCursor.NextFeature
            Loop

        Catch ex As Exception
            CheckHydroID = -99
        Finally
            If Not (pFCursor Is Nothing) Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the first i characters, so Left("abc", 2) gives "ab". When i is longer than the
    ''' string, or negative so that Substring throws, the result is Nothing.
    ''' </summary>
    Public Shared Function Left(ByVal s As String, ByVal i As Integer) As String
        Try
            If i > s.Length Then Exit Function
            Return s.Substring(0, i)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Returns the last i characters, so Right("abc", 2) gives "bc". It returns Nothing in the same
    ''' cases as Left.
    ''' </summary>
    Public Shared Function Right(ByVal s As String, ByVal i As Integer) As String
        Try
            If i > s.Length Then Exit Function
            Return s.Substring(s.Length - i, i)
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Ensures a trailing backslash, so "C:\data" becomes "C:\data\" and "C:\data\" is returned
    ''' unchanged. An empty string yields "\", because Right returns Nothing, which does not equal
    ''' "\".
    ''' </summary>
    Public Shared Function FixDirectoryName(ByVal s As String) As String
        Try
            Dim sLastChar As String
            sLastChar = Right(s, 1)
            If sLastChar = ("\") Then
                Return s
            End If
            sLastChar = s & "\"

            Return sLastChar
        Catch
            Return s
        End Try
    End Function

    Public Shared Function CreateDOM() As XmlDocument
        Return New XmlDocument()
    End Function

    ''' <summary>
    ''' Any exception from FileInfo, such as an invalid path, is reported as False, the same as a
    ''' missing file.
    ''' </summary>
    Public Shared Function FileExists(ByVal sTgtFile As String) As Boolean
        Try
            Dim fInf As System.IO.FileInfo
            fInf = New System.IO.FileInfo(sTgtFile)
            If (fInf.Exists) Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the field's value as text, or "" when the value is null and CStr throws. Because
    ''' this uses On Error, any other failure, such as a bad field index, also returns "".
    ''' </summary>
    Public Shared Function CheckNullFieldValue(ByVal pFeature As IFeature, ByVal iFld As Integer) As String
        On Error GoTo L0
        Dim strValue As String
        strValue = ""
        strValue = strValue & CStr(pFeature.Value(iFld))
        Return strValue
L0:
        Return ""
    End Function

#Region "Symbiology Class"
    ''' <summary>
    ''' Gives every raster layer named in GetFloodLayerNames the same classed renderer, so their
    ''' colours are comparable. The first pass finds the lowest minimum and highest maximum across
    ''' those layers, and the second pass builds one renderer and assigns it to each layer.
    ''' </summary>
    Public Shared Function ClassifyRaster(ByVal NumOfClasses As Integer, ByVal pMap As IMap, ByVal pMxDoc As IMxDocument) As Boolean
        On Error GoTo L0
        Dim pRsLayer As IRasterLayer
        Dim i As Integer
        Dim ilayer As ILayer
        Dim pRasterClassifyRenderer As IRasterClassifyColorRampRenderer
        Dim pGeoDataset As IGeoDataset
        Dim pRasterBandCollection As IRasterBandCollection
        Dim pRasterBand As IRasterBand
        Dim pRasterStatistics As IRasterStatistics
        Dim pRaster As IRaster
        Dim MaxValue, MinValue As Double
        Dim bFirstRaster As Boolean = True

        Dim FloodLayers As Collection
        Dim current As Integer
        ' Names are compared case-insensitively below. A Nothing result ends the method with False
        ' before any layer is touched.
        FloodLayers = GetFloodLayerNames(pMap, False)
        If FloodLayers Is Nothing Then
            Return False
        End If

        Dim bFloodLayer As Boolean = False
        For i = 0 To pMap.LayerCount - 1
            ilayer = pMap.Layer(i)

            If (TypeOf ilayer Is IRasterLayer) Then
                For current = 1 To FloodLayers.Count
                    If UCase(ilayer.Name) = UCase(FloodLayers(current)) Then
                        bFloodLayer = True
                        Exit For
                    End If
                    bFloodLayer = False
                Next
                If bFloodLayer Then
                    pRsLayer = CType(ilayer, IRasterLayer)
                    pRaster = pRsLayer.Raster
                    pGeoDataset = CType(pRaster, IGeoDataset)
                    pRasterBandCollection = CType(pGeoDataset, IRasterBandCollection)
                    ' Only band 0 statistics are used, so for multiband rasters the range comes
                    ' from the first band alone.
                    pRasterBand = pRasterBandCollection.Item(0)

                    pRasterStatistics = pRasterBand.Statistics
                    ' The first matching raster seeds the range, and later ones only widen it. For
                    ' example, ranges 2–10 and 0–7 give MinValue 0 and MaxValue 10.
                    If bFirstRaster Then
                        bFirstRaster = False
                        MaxValue = pRasterStatistics.Maximum
                        MinValue = pRasterStatistics.Minimum
                    Else
                        Dim Curvalue As Double
                        Curvalue = pRasterStatistics.Maximum
                        If Curvalue > MaxValue Then MaxValue = Curvalue
                        Curvalue = pRasterStatistics.Minimum
                        If Curvalue < MinValue Then MinValue = Curvalue
                    End If

                End If
            End If

        Next i

        ' One renderer is built from the combined range and shared by all matching layers. If no
        ' layer matched, both bounds keep their default of 0.
        pRasterClassifyRenderer = CreateRasterRenderer(NumOfClasses, MinValue, MaxValue)
        For i = 0 To pMap.LayerCount - 1
            ilayer = pMap.Layer(i)

            If (TypeOf ilayer Is IRasterLayer) Then
                For current = 1 To FloodLayers.Count
                    If UCase(ilayer.Name) = UCase(FloodLayers(current)) Then
                        bFloodLayer = True
                        Exit For
                    End If
                    bFloodLayer = False
                Next
                If bFloodLayer Then
                    pRsLayer = CType(ilayer, IRasterLayer)
                    AssignRenderer2Raster(pRasterClassifyRenderer, pRsLayer, pMxDoc)
                    If Not pRsLayer Is Nothing Then
                        ' The layer is passed to ExpandLayer with False after its renderer is
                        ' assigned.
                        tinUtil.ExpandLayer(pRsLayer, False)
                    End If

                End If
            End If

        Next i

        Return True

' Any error shows its description in a message box and returns False, the default, because nothing
' else was returned.
L0:
        MsgBox(Err.Description, vbOKCancel, "ClassifyRaster")
        Exit Function
    End Function

#End Region

End Class
