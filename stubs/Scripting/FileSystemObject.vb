' Stand-in for the Windows Script runtime's Scripting.FileSystemObject (scrrun): the path and
' existence members the project calls, done through System.IO. Paths may use "\" or "/".
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject

        Private Shared ReadOnly Seps As Char() = {"\"c, "/"c}

        Private Shared Function Native(ByVal path As String) As String
            Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return File.Exists(Native(FileSpec))
        End Function

        ''' <summary>A GRID raster is a folder under ArcGIS; the ArcObjects stand-in keeps it as a GridFloat
        ''' pair (name.flt, name.hdr) instead, so that pair counts as the folder.</summary>
        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(Native(FolderSpec)) OrElse File.Exists(Native(FolderSpec) & ".hdr")
        End Function

        ''' <summary>The folder part of a path ("" at a root or with no folder); a root keeps its separator ("C:\", "/").</summary>
        Public Function GetParentFolderName(ByVal Path As String) As String
            Dim p = Path.TrimEnd(Seps)
            Dim i = p.LastIndexOfAny(Seps)
            If i < 0 Then Return ""
            Dim parent = p.Substring(0, i).TrimEnd(Seps)
            If parent = "" OrElse parent.EndsWith(":") Then Return p.Substring(0, i + 1)
            Return parent
        End Function

        ''' <summary>The last part of a path (trailing separators ignored).</summary>
        Public Function GetFileName(ByVal Path As String) As String
            Dim p = Path.TrimEnd(Seps)
            Return p.Substring(p.LastIndexOfAny(Seps) + 1)
        End Function

        ''' <summary>The extension of the last part, without the dot ("" if none).</summary>
        Public Function GetExtensionName(ByVal Path As String) As String
            Dim n = GetFileName(Path)
            Dim i = n.LastIndexOf("."c)
            Return If(i < 0, "", n.Substring(i + 1))
        End Function
    End Class
End Namespace
