' Stand-in for the ArcHydro unique identifier manager (ESRI.APWR.ApUniqueIDMgr and its editor
' extension ESRI.APWR.ApUniqueIDMgrExt): HydroIDs, integers unique within a workspace. Only the
' members the project calls.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.APWR.ApUniqueIDMgr

    ''' <summary>
    ''' Hands out HydroIDs: per workspace, the next integers above the largest ever handed out
    ''' there and above every value already stored in the asked-for field of the class.
    ''' </summary>
    <ProgId("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")>
    Public Class ApUIDGen
        Private Shared ReadOnly s_lastByWorkspace As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly s_lock As New Object()

        ''' <summary>
        ''' Fills ids (an array of any numeric type, resized to lCount) with lCount new HydroIDs
        ''' for the class; sFieldName is the field whose stored values must not be repeated.
        ''' </summary>
        Public Sub GetUniqueIDs(ByVal sLayerName As String, ByVal pTable As Object, ByVal lCount As Integer, ByRef ids As Object,
                                ByVal sFieldName As String, ByVal sReserved1 As String, ByVal sReserved2 As String)
            Dim key As String = WorkspaceKey(pTable, sLayerName)
            Dim first As Long
            SyncLock s_lock
                Dim last As Long = 0
                s_lastByWorkspace.TryGetValue(key, last)
                last = Math.Max(last, MaxStored(TryCast(pTable, ITable), sFieldName))
                first = last + 1
                s_lastByWorkspace(key) = last + Math.Max(lCount, 0)
            End SyncLock
            Dim elementType As Type = GetType(Double)
            If ids IsNot Nothing AndAlso TypeOf ids Is Array Then elementType = ids.GetType().GetElementType()
            Dim arr As Array = Array.CreateInstance(elementType, Math.Max(lCount, 0))
            For i As Integer = 0 To lCount - 1
                arr.SetValue(Convert.ChangeType(first + i, If(elementType Is GetType(Object), GetType(Double), elementType)), i)
            Next
            ids = arr
        End Sub

        ''' <summary>The path of the class's workspace (the layer name when it has none).</summary>
        Private Shared Function WorkspaceKey(ByVal pTable As Object, ByVal sLayerName As String) As String
            Dim ds As IDataset = TryCast(pTable, IDataset)
            If ds IsNot Nothing AndAlso ds.Workspace IsNot Nothing AndAlso Not String.IsNullOrEmpty(ds.Workspace.PathName) Then Return ds.Workspace.PathName
            Return If(sLayerName, "")
        End Function

        ''' <summary>The largest value stored in the field (0 when the field is missing or empty).</summary>
        Private Shared Function MaxStored(ByVal pTable As ITable, ByVal sFieldName As String) As Long
            If pTable Is Nothing OrElse String.IsNullOrEmpty(sFieldName) Then Return 0
            Dim idx As Integer = pTable.FindField(sFieldName)
            If idx < 0 Then Return 0
            Dim max As Long = 0
            Dim cursor As ICursor = pTable.Search(Nothing, False)
            Dim row As IRow = cursor.NextRow()
            While row IsNot Nothing
                Dim v As Object = row.Value(idx)
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso IsNumeric(v) Then max = Math.Max(max, CLng(v))
                row = cursor.NextRow()
            End While
            Return max
        End Function
    End Class

End Namespace

Namespace ESRI.APWR.ApUniqueIDMgrExt

    ''' <summary>The editor extension that assigns HydroIDs to new features; its ID server can be used directly.</summary>
    <ProgId("ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr")>
    Public Class UniqueIDMgr
        Private ReadOnly m_server As New ESRI.APWR.ApUniqueIDMgr.ApUIDGen()
        Private m_disabled As Boolean

        ''' <summary>Switches the assigning of IDs on edit events off (True) or on (False).</summary>
        Public Sub DisableEvent(ByVal bDisable As Boolean)
            m_disabled = bDisable
        End Sub

        Public ReadOnly Property UniqueIDServer As ESRI.APWR.ApUniqueIDMgr.ApUIDGen
            Get
                Return m_server
            End Get
        End Property
    End Class

End Namespace
