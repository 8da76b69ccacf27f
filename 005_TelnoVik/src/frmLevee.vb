''' <summary>
''' Elevation dialog of the levee point tool (clsToolLevee): shows the terrain elevation at the
''' clicked point and takes the levee elevation to store. It hides instead of closing, so the tool
''' reads FormOK, UserCancelled and txtElevation after ShowDialog and shows it again on the next
''' click.
''' </summary>
Public Class frmLevee
    Private m_sHelpTopic As String
    Private m_sHelpFileName As String
    Private m_bCancelled As Boolean
    Private m_bOK As Boolean

    Private Sub frmLevee_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' Each showing starts as cancelled, so closing the window counts as Cancel.
        If Me.Visible Then
            m_bOK = False
            m_bCancelled = True
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        m_bOK = True
        m_bCancelled = False
        Me.Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        m_bOK = False
        m_bCancelled = True
        Me.Hide()
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFileName <> "" Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Property FormOK() As Boolean
        Get
            Return m_bOK
        End Get
        Set(ByVal Value As Boolean)
            m_bOK = Value
        End Set
    End Property

    Public Property UserCancelled() As Boolean
        Get
            Return m_bCancelled
        End Get
        Set(ByVal Value As Boolean)
            m_bCancelled = Value
        End Set
    End Property

    Public Property FormHelpFile() As String
        Get
            Return m_sHelpFileName
        End Get
        Set(ByVal Value As String)
            m_sHelpFileName = Value
        End Set
    End Property

    Public Property FormHelpTopic() As String
        Get
            Return m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            m_sHelpTopic = Value
        End Set
    End Property
End Class
