Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices

''' <summary>
''' "Update Elevations" item of the XS Cut Line Attributes menu: frmXSUpdateElev takes the XS cut
''' line profiles (3D), the bathymetry points and their elevation field, and the interpolation
''' limits (bank extents: bank lines or bank points, Left/Channel/Right/All and the XS tolerance; or
''' bathymetry extents and XS extents polygons). The profiles are written to the updated profiles
''' layer with the bathymetry elevations in place of the terrain's between those limits.
''' </summary>
<ComClass(clsMGeomXSUpdateElev.ClassId, clsMGeomXSUpdateElev.InterfaceId, clsMGeomXSUpdateElev.EventsId)> _
Public Class clsMGeomXSUpdateElev
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "28B6F349-2F1A-4406-AE39-9E32CEDA8AEF"
    Public Const InterfaceId As String = "8BDB2626-BC5D-4872-90D8-9376113E95CF"
    Public Const EventsId As String = "66272FA5-81E4-47FA-BE3D-3DBDA6051599"
#End Region
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    Private m_Err As String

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
        MyBase.m_caption = "Update Elevations"
        MyBase.m_category = "GeoRasNet"
        MyBase.m_message = "Update XS Profiles"
        MyBase.m_toolTip = "Update XS Profiles"
        MyBase.m_name = "Update Elevations"
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", Me.m_toolTip, False) Then Exit Sub
            m_pEditor = ApConfigWork.Editor
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "XSCutLinesUpdateElevations", _
                ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Caption_Field), "", "")
            ' Falls back to the caption when the configuration gives no help topic.
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))

            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                m_pEditor.StopEditing(MsgBox("Do you want to save edits?", vbYesNo, "Update XS Profiles") = vbYes)
            End If

            UpdateXSElevWp(0, m_pApp)
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Update XS Profiles")
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the application, document, map and editor from the hook.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
    End Sub

    ''' <summary>
    ''' Takes the layers and options in frmXSUpdateElev (inputs in the order of its combo boxes, the
    ''' updated profiles as output), then runs UpdateXSElevWk on them. Returns its result.
    ''' </summary>
    Public Function UpdateXSElevWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        Dim sErrDesc As String
        Dim lReturn As Integer
        Const ApplicationName As String = "Update XS Profiles"
        On Error GoTo EndCommand
        Call Init(pApp)
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Extents, bank lines and bank points are taken only in the mode that uses them; the
        ' dialog disables the others.
        Dim sLayers As String = "XSCutLines3D,BathymetryPoints,BathymetryExtents,XSExtents,BankLines,BankPoints,XSCutLines,XSCutLines3DUpdated"
        Dim layerParams As ArrayList = MiscUtil.Layers2ArrayList(sLayers, "1,1,1,1,1,1,1,0", "0,0,0,0,0,0,0,8", "0,0,0,0,0,0,0,0", _
            "3,1,4,4,3,1,3,3", "", "0,0,1,1,1,1,1,0", "XSCutLines3D,BathymetryPoints,BathymetryExtents,XSExtents,Banks,BankPoints,XSCutLines,XSCutLines3DUpdated", _
            "XS Cutlines Profiles, Bathymetry Points, Bathymetry Extents, XS Extents, Bank Lines, Bank Points, XS Cut Lines, Updated XS Profiles", sLayers)
        Dim commandParams As ArrayList = MiscUtil.Params2ArrayList(ApplicationName, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(isilent), _
            ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        Dim dlgHelper As New frmXSUpdateElev
        dlgHelper.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        dlgHelper.m_sHelpTopic = m_sHelpTopic
        dlgHelper.Map = m_pMap
        Dim pAppRes As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, layerParams, commandParams, New Collection, dlgHelper, Nothing)
        If pAppRes Is Nothing Then
            GeoRasNetConfig.ApErrorHandler(20003, ApplicationName, "Problem with input themes.  Operation cancelled!")
            Return 20003
        End If
        ' Key "0" holds the layers and key "1" the error object.
        Dim pAppLayers As ApLayers = CType(pAppRes.GetValue(CStr(0)), ApLayers)
        If pAppLayers Is Nothing Then
            GeoRasNetConfig.g_oAppErr = CType(pAppRes.GetValue(CStr(1)), ApError)
            If Not GeoRasNetConfig.g_oAppErr Is Nothing AndAlso GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                MsgBox(GeoRasNetConfig.g_oAppErr.ToString() & " Problem with input themes.  Operation cancelled!", vbOKOnly, ApplicationName)
            End If
            Return 20000
        End If

        ' The property's setter takes the field chosen in the dialog.
        dlgHelper.BathymetryElevationField = ""
        lReturn = UpdateXSElevWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName, dlgHelper.BathymetryElevationField, dlgHelper.radBanks.Checked, _
            dlgHelper.radBankLine.Checked, dlgHelper.cboInterpolation.Text, Val(dlgHelper.txtSnapTol.Text), dlgHelper.chkDrawGraphics.Checked)
        If isilent = 0 Then
            If lReturn = 0 Then
                MsgBox("XS profiles updated successfully!", vbOKOnly, ApplicationName)
            ElseIf lReturn <> 20000 Then
                MsgBox(m_Err, vbOKOnly, ApplicationName)
            End If
        End If
        Return lReturn

EndCommand:
        UpdateXSElevWp = Err.Number
        sErrDesc = Err.Description
        MsgBox(CStr(Err.Number) & ", " & sErrDesc, vbOKOnly, ApplicationName)
    End Function

    ''' <summary>
    ''' Writes each XS cut line profile to the updated profiles layer (its fields copied over, the
    ''' layer emptied first). Between the limits its vertices give way to the bathymetry points
    ''' of the cross section, placed at their nearest position on the profile with the Z of
    ''' sElevField; the profile's own Z is kept at both limits and outside them.
    ''' Bank extents (bBankExtents): the banks are where bank lines cross the profile or bank points
    ''' lie within dTolerance of it; sArea Left is the start to the first bank, Channel the first to
    ''' the last bank, Right the last bank to the end, All the whole profile. The points are those
    ''' within dTolerance. Bathymetry extents: the limits are where the profile runs inside the
    ''' bathymetry extents polygons; the points are those inside the XS extents polygons that
    ''' the profile crosses. Either way a point belongs to the profile nearest to it only. A
    ''' profile with no limits or no points is copied unchanged.
    ''' Returns 0, or 20001 with the message in m_Err.
    ''' </summary>
    Public Function UpdateXSElevWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal sElevField As String, _
                                   ByVal bBankExtents As Boolean, ByVal bBankLines As Boolean, ByVal sArea As String, ByVal dTolerance As Double, _
                                   ByVal bDrawGraphics As Boolean) As Integer
        Dim sMsg As String = ""
        m_Err = ""
        On Error GoTo errHandler

        Dim pInFC As IFeatureClass = LayerFClass(cApLayers, "XSCutLines3D")
        Dim pPtFC As IFeatureClass = LayerFClass(cApLayers, "BathymetryPoints")
        Dim pOutFC As IFeatureClass = LayerFClass(cApLayers, "XSCutLines3DUpdated")
        Dim pLimitFC As IFeatureClass = LayerFClass(cApLayers, IIf(bBankExtents, IIf(bBankLines, "BankLines", "BankPoints"), "BathymetryExtents"))
        Dim pXSExtFC As IFeatureClass = Nothing
        If Not bBankExtents Then pXSExtFC = LayerFClass(cApLayers, "XSExtents")
        If pInFC Is Nothing Or pPtFC Is Nothing Or pOutFC Is Nothing Or pLimitFC Is Nothing Or (Not bBankExtents And pXSExtFC Is Nothing) Then
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo errReport
        End If
        Dim lElev As Integer = pPtFC.FindField(sElevField)
        If lElev < 0 Then
            sMsg = "Elevation field " & sElevField & " not found in bathymetry points!"
            GoTo errReport
        End If
        If pOutFC.Fields.Field(pOutFC.FindField(pOutFC.ShapeFieldName)).GeometryDef.HasZ = False Then
            sMsg = "HasZ is false for updated XS profiles feature class!" & vbCrLf & "Operation terminated."
            GoTo errReport
        End If

        dbUtil.CopyFeatureClassFields(pInFC, pOutFC, 0, Nothing)
        pApProgMgr.pUtils.Try2RemoveRecords(pOutFC, Nothing)

        Dim pFeatCur As IFeatureCursor = pInFC.Search(Nothing, False)
        Dim pFeature As IFeature = pFeatCur.NextFeature
        Do While Not pFeature Is Nothing
            Dim pProfile As IPolyline = pFeature.ShapeCopy
            Dim pCurve As ICurve = pProfile
            Dim dFrom As Double = -1, dTo As Double = -1
            Dim alPoints As New List(Of IPoint)

            ' Stations of the limits, and the bathymetry points of the cross section.
            Dim alStations As List(Of Double) = LimitStations(pProfile, pLimitFC, bBankExtents, dTolerance)
            alStations.Sort()
            If bBankExtents And sArea = "All" Then
                dFrom = 0
                dTo = pCurve.Length
            ElseIf alStations.Count > 0 Then
                dFrom = alStations(0)
                dTo = alStations(alStations.Count - 1)
                If bBankExtents And sArea = "Left" Then
                    dTo = dFrom
                    dFrom = 0
                ElseIf bBankExtents And sArea = "Right" Then
                    dFrom = dTo
                    dTo = pCurve.Length
                End If
            End If
            If dTo >= 0 And bBankExtents Then
                CollectPoints(pPtFC, lElev, CType(pProfile, ITopologicalOperator).Buffer(dTolerance), alPoints)
            ElseIf dTo >= 0 Then
                Dim pExtCur As IFeatureCursor = SearchIntersecting(pXSExtFC, pProfile)
                Dim pExtent As IFeature = pExtCur.NextFeature
                Do While Not pExtent Is Nothing
                    CollectPoints(pPtFC, lElev, pExtent.Shape, alPoints)
                    pExtent = pExtCur.NextFeature
                Loop
            End If

            ' Station and Z of each point between the limits, in station order.
            Dim dStations As New List(Of Double)
            Dim dZs As New List(Of Double)
            For Each pPt As IPoint In alPoints
                Dim pOnCurve As IPoint = New Point
                Dim dAlong As Double, dFromCurve As Double, bRight As Boolean
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPt, False, pOnCurve, dAlong, dFromCurve, bRight)
                If dAlong >= dFrom And dAlong <= dTo And Not dStations.Contains(dAlong) AndAlso NearestProfileOID(pInFC, pPt) = pFeature.OID Then
                    Dim iAt As Integer = 0
                    Do While iAt < dStations.Count AndAlso dStations(iAt) < dAlong
                        iAt = iAt + 1
                    Loop
                    dStations.Insert(iAt, dAlong)
                    dZs.Insert(iAt, pPt.Z)
                    If bDrawGraphics Then pApProgMgr.pUtils.AddGraphicPoint(pOnCurve, m_pMap, 6, Nothing, 0, "pnt", False, 0, False)
                End If
            Next
            If dStations.Count > 0 Then pProfile = ReplaceBetween(pProfile, dFrom, dTo, dStations, dZs)

            Dim pNewFeature As IFeature = pOutFC.CreateFeature
            Dim i As Integer
            For i = 0 To pInFC.Fields.FieldCount - 1
                Dim pField As IField = pInFC.Fields.Field(i)
                Dim lOut As Integer = pOutFC.FindField(pField.Name)
                If lOut >= 0 And pField.Type <> esriFieldType.esriFieldTypeOID And pField.Type <> esriFieldType.esriFieldTypeGeometry Then
                    pNewFeature.Value(lOut) = pFeature.Value(i)
                End If
            Next
            pNewFeature.Shape = pProfile
            pNewFeature.Store()
            pFeature = pFeatCur.NextFeature
        Loop
        If bDrawGraphics Then CType(m_pMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        Return 0

errReport:
        GeoRasNetConfig.ApErrorHandler(20001, sTitle, sMsg)
        m_Err = sMsg
        Return 20001
errHandler:
        m_Err = Err.Number & ", " & Err.Description
        Return 20001
    End Function

    ''' <summary>
    ''' The feature class of the layer of this tag; Nothing when the layer was not given.
    ''' </summary>
    Private Function LayerFClass(ByVal cApLayers As ApLayers, ByVal sTag As String) As IFeatureClass
        Dim pApLayer As ApLayer = cApLayers.GetApLayerByTagName(sTag)
        If pApLayer Is Nothing OrElse pApLayer.pLayer Is Nothing Then Return Nothing
        Return CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
    End Function

    Private Function SearchIntersecting(ByVal pFC As IFeatureClass, ByVal pGeometry As IGeometry) As IFeatureCursor
        Dim pFilter As ISpatialFilter = New SpatialFilter
        pFilter.Geometry = pGeometry
        pFilter.GeometryField = pFC.ShapeFieldName
        pFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        Return pFC.Search(pFilter, False)
    End Function

    ''' <summary>
    ''' The OID of the profile of the class nearest to the point.
    ''' </summary>
    Private Function NearestProfileOID(ByVal pInFC As IFeatureClass, ByVal pPt As IPoint) As Integer
        Dim lOID As Integer = -1, dMin As Double = Double.MaxValue
        Dim pCur As IFeatureCursor = pInFC.Search(Nothing, False)
        Dim pProfile As IFeature = pCur.NextFeature
        Do While Not pProfile Is Nothing
            Dim pOnCurve As IPoint = New Point
            Dim dAlong As Double, dFromCurve As Double, bRight As Boolean
            CType(pProfile.Shape, ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPt, False, pOnCurve, dAlong, dFromCurve, bRight)
            If dFromCurve < dMin Then dMin = dFromCurve : lOID = pProfile.OID
            pProfile = pCur.NextFeature
        Loop
        Return lOID
    End Function

    ''' <summary>
    ''' Adds the points of the class inside the area, each with the Z of its elevation field.
    ''' </summary>
    Private Sub CollectPoints(ByVal pPtFC As IFeatureClass, ByVal lElev As Integer, ByVal pArea As IGeometry, ByVal alPoints As List(Of IPoint))
        Dim pCur As IFeatureCursor = SearchIntersecting(pPtFC, pArea)
        Dim pPtFeature As IFeature = pCur.NextFeature
        Do While Not pPtFeature Is Nothing
            Dim pPt As IPoint = pPtFeature.ShapeCopy
            CType(pPt, IZAware).ZAware = True
            pPt.Z = CDbl(pPtFeature.Value(lElev))
            alPoints.Add(pPt)
            pPtFeature = pCur.NextFeature
        Loop
    End Sub

    ''' <summary>
    ''' Stations along the profile of its limits: where bank lines cross it, where bank points lie
    ''' within the tolerance, or where it runs inside the bathymetry extents polygons.
    ''' </summary>
    Private Function LimitStations(ByVal pProfile As IPolyline, ByVal pLimitFC As IFeatureClass, ByVal bBankExtents As Boolean, ByVal dTolerance As Double) As List(Of Double)
        Dim alStations As New List(Of Double)
        Dim pSearch As IGeometry = pProfile
        If bBankExtents And pLimitFC.ShapeType = esriGeometryType.esriGeometryPoint Then pSearch = CType(pProfile, ITopologicalOperator).Buffer(dTolerance)
        Dim pCur As IFeatureCursor = SearchIntersecting(pLimitFC, pSearch)
        Dim pLimit As IFeature = pCur.NextFeature
        Do While Not pLimit Is Nothing
            Dim pPoints As IPointCollection
            If pLimitFC.ShapeType = esriGeometryType.esriGeometryPoint Then
                pPoints = New Multipoint
                pPoints.AddPoint(pLimit.Shape)
            ElseIf bBankExtents Then
                pPoints = CType(pProfile, ITopologicalOperator).Intersect(pLimit.Shape, esriGeometryDimension.esriGeometry0Dimension)
            Else
                pPoints = CType(pProfile, ITopologicalOperator).Intersect(pLimit.Shape, esriGeometryDimension.esriGeometry1Dimension)
            End If
            Dim i As Integer
            For i = 0 To pPoints.PointCount - 1
                Dim pOnCurve As IPoint = New Point
                Dim dAlong As Double, dFromCurve As Double, bRight As Boolean
                pProfile.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoints.Point(i), False, pOnCurve, dAlong, dFromCurve, bRight)
                alStations.Add(dAlong)
            Next
            pLimit = pCur.NextFeature
        Loop
        Return alStations
    End Function

    ''' <summary>
    ''' The profile with its vertices between the stations dFrom and dTo replaced by points at the
    ''' given stations and Zs; at dFrom and dTo a vertex keeps the profile's interpolated Z.
    ''' </summary>
    Private Function ReplaceBetween(ByVal pProfile As IPolyline, ByVal dFrom As Double, ByVal dTo As Double, ByVal dStations As List(Of Double), ByVal dZs As List(Of Double)) As IPolyline
        Dim pOld As IPointCollection = pProfile
        Dim pCurve As ICurve = pProfile
        Dim pNew As IPointCollection = New Polyline
        CType(pNew, IZAware).ZAware = True
        CType(pNew, IGeometry).SpatialReference = pProfile.SpatialReference
        Dim dAlong(pOld.PointCount - 1) As Double
        Dim i As Integer
        For i = 1 To pOld.PointCount - 1
            dAlong(i) = dAlong(i - 1) + Math.Sqrt((pOld.Point(i).X - pOld.Point(i - 1).X) ^ 2 + (pOld.Point(i).Y - pOld.Point(i - 1).Y) ^ 2)
        Next
        For i = 0 To pOld.PointCount - 1
            If dAlong(i) < dFrom Then pNew.AddPoint(pOld.Point(i))
        Next
        pNew.AddPoint(PointAt(pCurve, dFrom, ProfileZ(pOld, dAlong, dFrom)))
        For i = 0 To dStations.Count - 1
            If dStations(i) > dFrom And dStations(i) < dTo Then pNew.AddPoint(PointAt(pCurve, dStations(i), dZs(i)))
        Next
        pNew.AddPoint(PointAt(pCurve, dTo, ProfileZ(pOld, dAlong, dTo)))
        For i = 0 To pOld.PointCount - 1
            If dAlong(i) > dTo Then pNew.AddPoint(pOld.Point(i))
        Next
        Return pNew
    End Function

    Private Function PointAt(ByVal pCurve As ICurve, ByVal dAlong As Double, ByVal dZ As Double) As IPoint
        Dim pPoint As IPoint = New Point
        pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, dAlong, False, pPoint)
        CType(pPoint, IZAware).ZAware = True
        pPoint.Z = dZ
        Return pPoint
    End Function

    ''' <summary>
    ''' The profile's Z at the station, linear between its vertices.
    ''' </summary>
    Private Function ProfileZ(ByVal pOld As IPointCollection, ByVal dAlong() As Double, ByVal dStation As Double) As Double
        Dim i As Integer
        For i = 1 To pOld.PointCount - 1
            If dStation <= dAlong(i) Then
                If dAlong(i) = dAlong(i - 1) Then Return pOld.Point(i).Z
                Return pOld.Point(i - 1).Z + (pOld.Point(i).Z - pOld.Point(i - 1).Z) * (dStation - dAlong(i - 1)) / (dAlong(i) - dAlong(i - 1))
            End If
        Next
        Return pOld.Point(pOld.PointCount - 1).Z
    End Function
End Class
