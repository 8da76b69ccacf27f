''' <summary>
''' Dialog that collects an SDF input path and an XML output path. When the SDF box holds the path
''' of an existing file, the XML box is filled with the same path ending in .xml, and tooltips show
''' the bare file names. OK copies both boxes into fields, sets the input flag and hides the form,
''' so the caller can then read SetSDF, SetXML and IsFormInputOK. Cancel clears the flag and closes.
''' </summary>
Public Class frmConvert
    Inherits System.Windows.Forms.Form

    Dim m_sXMLFilename As String
    Dim m_sSDFFilename As String

    Dim m_bIsInputOK As Boolean

    Private Sub frmSDF2XML_Load(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Me.Load

        ' Delays are in milliseconds.
        tt.AutoPopDelay = 5000
        tt.InitialDelay = 100
        tt.ReshowDelay = 10
        tt.ShowAlways = True

        tt.SetToolTip(cmdSelectSDF, "Select SDF File")

    End Sub

    Private Sub cmdSelectSDF_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles cmdSelectSDF.Click

        With dlgOpenSDF
            .Filter = "GARNEMEX-RAS GIS Export Files (*.sdf)|*.sdf"
            .FilterIndex = 1


            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtSDF.Text = .FileName
            End If
        End With


    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles cmdOK.Click

        Try

            m_sSDFFilename = txtSDF.Text
            m_sXMLFilename = txtXML.Text

            ' Only emptiness is checked here. A missing SDF file already blanks txtXML in
            ' txtSDF_TextChanged, so it normally fails this test unless the XML box was typed in
            ' afterwards.
            If (m_sSDFFilename.Length = 0) Or _
                (m_sXMLFilename.Length = 0) Then

                MsgBox("Error: Check the file names!", _
                    MsgBoxStyle.OkCancel, "Import RAS Data")

                Me.m_bIsInputOK = False

            Else

                Me.m_bIsInputOK = True

            End If

        Catch ex As Exception

        Finally

            ' This runs on both branches, so the form hides even when the names are rejected, and
            ' callers must check IsFormInputOK.
            Me.Hide()

        End Try

    End Sub

    Private Sub txtSDF_TextChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles txtSDF.TextChanged

        Dim lPos As Integer
        Dim sFilename As String

        If IO.File.Exists(txtSDF.Text) = True Then

            ' For C:\data\a.sdf this gives C:\data\a.xml, replacing whatever the XML box held.
            txtXML.Text = IO.Path.ChangeExtension(txtSDF.Text, "xml")

            ' For C:\data\a.sdf, InStrRev returns 8, so Mid starts at 9 and yields a.sdf. With no
            ' backslash, lPos is 1 and the whole text is kept.
            lPos = InStrRev(txtSDF.Text, "\") + 1
            sFilename = Mid(txtSDF.Text, lPos)
            tt.SetToolTip(txtSDF, "SDF: " & sFilename)


            lPos = InStrRev(txtXML.Text, "\") + 1
            sFilename = Mid(txtXML.Text, lPos)
            tt.SetToolTip(txtXML, "XML: " & sFilename)

        Else

            txtXML.Text = ""
            tt.SetToolTip(txtSDF, "")
            tt.SetToolTip(txtXML, "")

        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles cmdCancel.Click

        ' The flag is cleared before closing so that the caller does not proceed.
        Me.m_bIsInputOK = False
        Me.Close()

    End Sub

    Public Property SetSDF() As String
        Get
            Return m_sSDFFilename
        End Get
        Set(ByVal value As String)
            m_sSDFFilename = value
        End Set
    End Property

    Public Property SetXML() As String
        Get
            Return m_sXMLFilename
        End Get
        Set(ByVal value As String)
            m_sXMLFilename = value
        End Set
    End Property

    Public Property IsFormInputOK() As Boolean
        Get
            Return m_bIsInputOK
        End Get
        Set(ByVal value As Boolean)
            m_bIsInputOK = value
        End Set
    End Property

End Class
