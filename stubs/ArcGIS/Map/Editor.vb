' Stand-in for the ArcMap editor (ESRI.ArcGIS.Editor): the edit session on one workspace, its
' edit operations, sketch, snap agents and editor extensions. Editing is handed on to the
' workspace's IWorkspaceEdit.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Editor

    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
        esriStateEditingUnfocused = 2
    End Enum

    Public Enum esriSnapToleranceUnits
        esriSnapTolerancePixels = 0
        esriSnapToleranceMapUnits = 1
    End Enum

    Public Interface IEditor
        ReadOnly Property EditState As esriEditState
        ReadOnly Property Parent As ESRI.ArcGIS.Framework.IApplication
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StopEditing(ByVal saveChanges As Boolean)
        Sub StopOperation(ByVal menuText As String)
        Function FindExtension(ByVal extensionID As UID) As Object
    End Interface

    Public Interface IEditLayers
        ReadOnly Property CurrentLayer As IFeatureLayer
    End Interface

    Public Interface IEditSketch2
        Property Geometry As IGeometry
        Sub FinishSketch()
        Sub ModifySketch()
    End Interface

    Public Interface ISnapAgent
    End Interface

    Public Interface IFeatureSnapAgent
        Inherits ISnapAgent
        Property FeatureClass As IFeatureClass
        Property HitType As esriGeometryHitPartType
    End Interface

    Public Interface ISnapEnvironment
        Property SnapToleranceUnits As esriSnapToleranceUnits
        Sub AddSnapAgent(ByVal snapAgent As ISnapAgent)
        Sub ClearSnapAgents()
    End Interface

    Public Interface IFeatureConstruction
        Sub SplitPolygonsWithLinesFromCursor(ByVal editor As IEditor, ByVal polygonClass As IFeatureClass, ByVal processingExtent As IEnvelope, ByVal lineCursor As IFeatureCursor, ByVal invalidArea As IInvalidArea, ByVal clusterTolerance As Double)
    End Interface

    ''' <summary>
    ''' The editor: one edit session at a time on one workspace. StartEditing and StopEditing start
    ''' and end the workspace's edit session (saving or discarding). The sketch is held as set.
    ''' </summary>
    <ProgId("esriEditor.Editor")>
    Public Class Editor
        Implements IEditor, IEditLayers, IEditSketch2, ISnapEnvironment, IExtension

        Private m_app As ESRI.ArcGIS.Framework.IApplication
        Private m_workspace As IWorkspace
        Private ReadOnly m_extensions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Name As String Implements IExtension.Name
            Get
                Return "Editor"
            End Get
        End Property

        Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
            m_app = TryCast(initializationData, ESRI.ArcGIS.Framework.IApplication)
        End Sub

        Public Sub Shutdown() Implements IExtension.Shutdown
            If m_workspace IsNot Nothing Then StopEditing(False)
        End Sub

        Public ReadOnly Property Parent As ESRI.ArcGIS.Framework.IApplication Implements IEditor.Parent
            Get
                Return m_app
            End Get
        End Property

        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                Return If(m_workspace Is Nothing, esriEditState.esriStateNotEditing, esriEditState.esriStateEditing)
            End Get
        End Property

        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            If workspace Is Nothing Then Throw New ArgumentNullException(NameOf(workspace))
            ' The session already open on this workspace goes on; one on another workspace is an error.
            If m_workspace IsNot Nothing AndAlso String.Equals(m_workspace.PathName, workspace.PathName, StringComparison.OrdinalIgnoreCase) Then Return
            If m_workspace IsNot Nothing Then Throw New InvalidOperationException("An edit session is already open.")
            CType(workspace, IWorkspaceEdit).StartEditing(True)
            m_workspace = workspace
        End Sub

        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            If m_workspace Is Nothing Then Return
            CType(m_workspace, IWorkspaceEdit).StopEditing(saveChanges)
            m_workspace = Nothing
            Sketch = Nothing
        End Sub

        ''' <summary>Ends the edit operation (menuText names it in the undo list).</summary>
        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            ' With no operation open there is nothing to close (edits stay in the session).
        End Sub

        ''' <summary>The editor extension of this CLSID or ProgID, made on first use from the class it names (Nothing if none).</summary>
        Public Function FindExtension(ByVal extensionID As UID) As Object Implements IEditor.FindExtension
            If extensionID Is Nothing OrElse extensionID.Value Is Nothing Then Return Nothing
            Dim key As String = CStr(extensionID.Value)
            Dim ext As Object = Nothing
            If m_extensions.TryGetValue(key, ext) Then Return ext
            Dim t As Type = ObjectFactory.FindType(key)
            If t Is Nothing Then Return Nothing
            ext = Activator.CreateInstance(t)
            Dim hooked As IExtension = TryCast(ext, IExtension)
            If hooked IsNot Nothing Then hooked.Startup(CObj(Me))
            m_extensions(key) = ext
            Return ext
        End Function

        ''' <summary>
        ''' No code sets this, so it is always Nothing, whereas the ArcMap editor returns the
        ''' current target layer.
        ''' </summary>
        Public ReadOnly Property CurrentLayer As IFeatureLayer Implements IEditLayers.CurrentLayer

        Private Property Sketch As IGeometry

        Public Property Geometry As IGeometry Implements IEditSketch2.Geometry
            Get
                Return Sketch
            End Get
            Set(ByVal value As IGeometry)
                Sketch = value
            End Set
        End Property

        ''' <summary>Clears the sketch.</summary>
        Public Sub FinishSketch() Implements IEditSketch2.FinishSketch
            If Sketch Is Nothing OrElse Sketch.IsEmpty Then Throw New InvalidOperationException("The sketch is empty.")
            Sketch = Nothing
        End Sub

        Public Sub ModifySketch() Implements IEditSketch2.ModifySketch
        End Sub

        Public Property SnapToleranceUnits As esriSnapToleranceUnits Implements ISnapEnvironment.SnapToleranceUnits

        ''' <summary>
        ''' The agent is dropped, whereas the ArcMap snap environment keeps it and snaps to it until
        ''' ClearSnapAgents.
        ''' </summary>
        Public Sub AddSnapAgent(ByVal snapAgent As ISnapAgent) Implements ISnapEnvironment.AddSnapAgent
        End Sub

        ''' <summary>
        ''' Nothing happens here because no agents are kept.
        ''' </summary>
        Public Sub ClearSnapAgents() Implements ISnapEnvironment.ClearSnapAgents
        End Sub
    End Class


    ''' <summary>Snapping to a feature class's features at the part type given.</summary>
    Public Class FeatureSnap
        Implements IFeatureSnapAgent
        Public Property FeatureClass As IFeatureClass Implements IFeatureSnapAgent.FeatureClass
        Public Property HitType As esriGeometryHitPartType Implements IFeatureSnapAgent.HitType
    End Class

    Public Class FeatureSnapClass
        Inherits FeatureSnap
    End Class

    ''' <summary>
    ''' Builds features from others: SplitPolygonsWithLinesFromCursor cuts each polygon of the class
    ''' (within the processing extent) along the cursor's lines; the first piece keeps the feature,
    ''' each further piece becomes a new feature with the same attributes. The cut is NetTopologySuite's
    ''' polygonizer over the polygon's boundary and the lines.
    ''' </summary>
    Public Class FeatureConstruction
        Implements IFeatureConstruction

        ''' <summary>
        ''' clusterTolerance and editor are never read, so pieces are not snapped to any tolerance,
        ''' unlike ArcObjects, which applies the cluster tolerance.
        ''' </summary>
        Public Sub SplitPolygonsWithLinesFromCursor(ByVal editor As IEditor, ByVal polygonClass As IFeatureClass, ByVal processingExtent As IEnvelope, ByVal lineCursor As IFeatureCursor, ByVal invalidArea As IInvalidArea, ByVal clusterTolerance As Double) Implements IFeatureConstruction.SplitPolygonsWithLinesFromCursor
            If polygonClass Is Nothing Then Throw New ArgumentNullException(NameOf(polygonClass))
            If lineCursor Is Nothing Then Throw New ArgumentNullException(NameOf(lineCursor))
            Dim lines As New List(Of NetTopologySuite.Geometries.Geometry)
            Dim lf As IFeature = lineCursor.NextFeature()
            While lf IsNot Nothing
                Dim ls As IGeometry = lf.ShapeCopy
                If ls IsNot Nothing AndAlso Not ls.IsEmpty Then lines.Add(GeometryConvert.ToNts(ls))
                lf = lineCursor.NextFeature()
            End While
            If lines.Count = 0 Then Return
            Dim ext As NetTopologySuite.Geometries.Geometry = Nothing
            If processingExtent IsNot Nothing AndAlso Not processingExtent.IsEmpty Then ext = GeometryConvert.ToNts(processingExtent)
            Dim cutters As NetTopologySuite.Geometries.Geometry = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(lines)

            Dim originals As New List(Of IFeature)
            Dim cur As IFeatureCursor = polygonClass.Search(Nothing, False)
            Dim f As IFeature = cur.NextFeature()
            While f IsNot Nothing
                originals.Add(f)
                f = cur.NextFeature()
            End While

            For Each feat As IFeature In originals
                Dim shp As IGeometry = feat.ShapeCopy
                If shp Is Nothing OrElse shp.IsEmpty Then Continue For
                Dim poly As NetTopologySuite.Geometries.Geometry = GeometryConvert.ToNts(shp)
                If ext IsNot Nothing AndAlso Not ext.Intersects(poly) Then Continue For
                If Not cutters.Intersects(poly) Then Continue For
                Dim noded As NetTopologySuite.Geometries.Geometry = poly.Boundary.Union(cutters.Intersection(poly))
                Dim pz As New NetTopologySuite.Operation.Polygonize.Polygonizer()
                pz.Add(noded)
                Dim pieces As New List(Of NetTopologySuite.Geometries.Geometry)
                For Each piece As NetTopologySuite.Geometries.Geometry In pz.GetPolygons()
                    If poly.Contains(piece.InteriorPoint) Then pieces.Add(piece)
                Next
                If pieces.Count < 2 Then Continue For
                If invalidArea IsNot Nothing Then invalidArea.Add(shp.Envelope)
                Dim sr As ISpatialReference = shp.SpatialReference
                For i As Integer = 0 To pieces.Count - 1
                    Dim g As IGeometry = GeometryConvert.FromNts(pieces(i), esriGeometryDimension.esriGeometry2Dimension, False)
                    g.SpatialReference = sr
                    If i = 0 Then
                        feat.Shape = g
                        feat.Store()
                    Else
                        Dim nf As IFeature = polygonClass.CreateFeature()
                        Dim flds As IFields = feat.Fields
                        For k As Integer = 0 To flds.FieldCount - 1
                            Dim fld As IField = flds.Field(k)
                            If fld.Type = esriFieldType.esriFieldTypeOID OrElse fld.Type = esriFieldType.esriFieldTypeGeometry OrElse Not fld.Editable Then Continue For
                            nf.Value(k) = feat.Value(k)
                        Next
                        nf.Shape = g
                        nf.Store()
                    End If
                Next
            Next
        End Sub
    End Class

    Public Class FeatureConstructionClass
        Inherits FeatureConstruction
    End Class

End Namespace
