''' <summary>
''' Lets the user pick a parameters XML file and passes it to XSTransition.frmXSTransitions for
''' computation. On load, the first command-line argument fills the filename box, and a second
''' argument equal to "debug" turns on DebugMode. If that file exists, the compute handler runs at
''' once without user input.
''' </summary>
Public Class frmParameters

    Private DebugMode As Boolean = False
    'DEBUG ONLY VARIABLE

    Public Sub LoadRow(ByVal matrix(,) As Double, ByVal row As Integer, ByVal ColData As String)
        Dim i, col As Integer
        Dim tokens() As String

        tokens = ColData.Split(","c)
        ' Reads only the first nine comma-separated tokens into columns 0-8 of the row, ignoring
        ' extras; Val turns non-numeric text into 0, and fewer than nine tokens makes tokens(col)
        ' throw.
        For col = 0 To 8
            matrix(row, col) = Val(tokens(col))
        Next col

    End Sub

    Private Sub frmParameters_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If My.Application.CommandLineArgs.Count > 0 Then txtFilename.Text = My.Application.CommandLineArgs(0)
        If My.Application.CommandLineArgs.Count > 1 Then
            If My.Application.CommandLineArgs(1) = "debug" Then DebugMode = True
        End If
        ' Runs automatically only for an existing path, so a bad argument leaves the form open
        ' without a warning.
        If System.IO.File.Exists(txtFilename.Text) Then
            Call btnXSTransitions_Click(Me, Nothing)
        End If
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Dim ofdSelectFile As OpenFileDialog

        ofdSelectFile = New OpenFileDialog()

        ofdSelectFile.Title = "Select Parameters File"
        ofdSelectFile.Filter = "Parameter files (*.xml)|*.xml"

        If ofdSelectFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtFilename.Text = ofdSelectFile.FileName
        End If
    End Sub

    Private Sub btnXSTransitions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnXSTransitions.Click
        Dim parameterFilename As String = txtFilename.Text
        If System.IO.File.Exists(parameterFilename) Then
            Dim xsTransitions As New XSTransition.frmXSTransitions()
            xsTransitions.ComputeXSTransitions(parameterFilename)
            ' The results form is shown only in debug mode; otherwise End terminates the
            ' application right after computing.
            If DebugMode Then
                'DEBUG ONLY CODE
                Me.Hide()
                xsTransitions.ShowDialog()
            End If
            End
        Else
            ' The form stays open so another file can be chosen.
            MessageBox.Show("Parameters filename: """ & parameterFilename & """ was not found.", "XS Transitions", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End If

    End Sub

End Class
