Imports System.Windows.Forms
Imports Xunit
Imports TelnoVik

''' <summary>
''' Every form of the extension can be made: its designer loads what it reads from the form's
''' resources (images, icons, image lists) without a missing resource.
''' </summary>
<Collection("TelnoVik shared state")>
Public Class FormsTests

    <Fact>
    Public Sub EveryFormIsConstructedWithItsResources()
        ' frmGridTiles takes the focus map of the running application, which its command hands on (clsMGeomExtractGridTin).
        GeoRasNetConfig.g_pApp = New ESRI.ArcGIS.Framework.AppRef()
        Dim forms As List(Of Type) = GetType(GeoRasNetConfig).Assembly.GetTypes().Where(Function(t) GetType(Form).IsAssignableFrom(t) AndAlso Not t.IsAbstract).ToList()
        Dim failures As New List(Of String)
        For Each t As Type In forms
            Try
                Using f As Form = CType(Activator.CreateInstance(t), Form)
                End Using
            Catch ex As Exception
                failures.Add(t.Name & ": " & If(ex.InnerException, ex).ToString())
            End Try
        Next

        Assert.Contains(GetType(frmProfileWin), forms)
        Assert.Empty(failures)
    End Sub
End Class
