Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Members of MiscUtil that the forms and commands call and no other piece holds.
''' </summary>
Partial Public Class MiscUtil

    ''' <summary>
    ''' Releases a COM object's reference at once, as the callers do after each cursor and
    ''' workspace; an object that is no COM object is left to the garbage collector (returns 0).
    ''' </summary>
    Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
        If o IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then
            Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' True when sFolder is a full path to an existing folder, or to a new one whose parent folder
    ''' exists (the analysis folder is created under it on OK), and the analysis name can name a
    ''' folder.
    ''' </summary>
    Public Shared Function ValidateFolder(ByVal sFolder As String, ByVal sAnalysis As String) As Boolean
        Try
            If sFolder = "" OrElse Not IO.Path.IsPathRooted(sFolder) OrElse IO.File.Exists(sFolder) Then Return False
            If sAnalysis IsNot Nothing AndAlso sAnalysis.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then Return False
            If IO.Directory.Exists(sFolder) Then Return True
            Return IO.Directory.Exists(IO.Path.GetDirectoryName(IO.Path.GetFullPath(sFolder).TrimEnd("\"c, "/"c)))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the raster catalog's items that pQueryFilter selects (all of them when Nothing),
    ''' keeping the catalog itself. False when the delete fails.
    ''' </summary>
    Public Shared Function RemoveAllItemsFromRasterCatalog(ByVal pRasterCatalog As IRasterCatalog, ByVal pQueryFilter As IQueryFilter) As Boolean
        Try
            CType(pRasterCatalog, ITable).DeleteSearchedRows(pQueryFilter)
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
