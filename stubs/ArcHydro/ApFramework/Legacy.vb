' Stand-in for the ArcHydro framework under its older names (ApFramework9, ApFWNet), as
' clsMGeomCreateBankPoints.vb uses them: the same classes as ESRI.APWR.ApFramework.

Namespace ApFramework9

    ''' <summary>A collection of values under string keys, kept in the order added; a key added again replaces its value.</summary>
    Public Class dCollection
        Private ReadOnly m_keys As New List(Of String)
        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Adds the value under the key (converted to text); with no key, under its position (1-based) as text.</summary>
        Public Sub Add(ByVal vValue As Object, Optional ByVal vKey As Object = Nothing)
            Dim key As String = If(vKey Is Nothing, CStr(m_keys.Count + 1), CStr(vKey))
            If Not m_values.ContainsKey(key) Then m_keys.Add(key)
            m_values(key) = vValue
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_keys.Count
            End Get
        End Property

        ''' <summary>The value under the key, or Nothing.</summary>
        Public Function GetValue(ByVal vKey As Object) As Object
            Dim v As Object = Nothing
            If vKey IsNot Nothing AndAlso m_values.TryGetValue(CStr(vKey), v) Then Return v
            Return Nothing
        End Function

        ''' <summary>The value under the key as text, or sDefault when it is missing or null.</summary>
        Public Function GetValueString(ByVal vKey As Object, Optional ByVal sDefault As String = "") As String
            Dim v As Object = GetValue(vKey)
            If v Is Nothing OrElse IsDBNull(v) Then Return sDefault
            Return CStr(v)
        End Function

        ''' <summary>The keys in the order added.</summary>
        Public ReadOnly Property ReturnKeys As Collection
            Get
                Dim c As New Collection()
                For Each k As String In m_keys
                    c.Add(k)
                Next
                Return c
            End Get
        End Property

        ''' <summary>The values in the order added (a Collection, 1-based).</summary>
        Public ReadOnly Property ReturnValues As Collection
            Get
                Dim c As New Collection()
                For Each k As String In m_keys
                    c.Add(m_values(k))
                Next
                Return c
            End Get
        End Property
    End Class

    ''' <summary>The layer definitions under their tags.</summary>
    Public Class ApLayers
        Inherits Dictionary(Of String, ESRI.APWR.ApFramework.ApLayer)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    ''' <summary>The general utilities under their older name.</summary>
    Public Class ApUtilsGen
        Inherits ESRI.APWR.ApFramework.ApUtilsGen
    End Class

    ''' <summary>Error numbers of the older framework.</summary>
    Public Class ApErrorCode
        Public Const eNoError As Integer = 0
        Public Const eFormatError As Integer = 20001
    End Class

    ''' <summary>Resource ids of the older framework (the HTML help topic key).</summary>
    Public Enum ApKeyConstants
        g_sHTMLHelpFile = 102
    End Enum

End Namespace

Namespace ApFWNet

    ''' <summary>The framework's configuration under its older name.</summary>
    Public Class ApConfig
        Inherits ESRI.APWR.ApFramework.ApConfig
    End Class

    ''' <summary>The framework's messages under their older name.</summary>
    Public Class ApConfigBasic
        Inherits ESRI.APWR.ApFramework.ApConfigBasic
    End Class

End Namespace
