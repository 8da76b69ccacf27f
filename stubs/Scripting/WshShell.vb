' Stand-in for the Windows Script Host's WScript.Shell (IWshRuntimeLibrary.WshShell): RegRead, the
' one member the project calls, read from the registry the runtime offers (Microsoft.Win32.Registry).
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace IWshRuntimeLibrary

    <ProgId("WScript.Shell")>
    Public Class WshShell

        ''' <summary>
        ''' The value named by the last part of "HKEY_...\key\value" (a trailing "\" reads the key's
        ''' default value). A key or value that is not there raises the error Windows raises.
        ''' </summary>
        Public Function RegRead(ByVal Name As String) As Object
            Dim i = Name.LastIndexOf("\"c)
            Dim key = If(i < 0, Name, Name.Substring(0, i))
            Dim v As Object = Nothing
            Try
                v = Registry.GetValue(key, If(i < 0, "", Name.Substring(i + 1)), Nothing)
            Catch ex As ArgumentException
            End Try
            If v Is Nothing Then Throw New COMException("Unable to open registry key """ & Name & """ for reading.", &H80070002)
            Return v
        End Function
    End Class
End Namespace
