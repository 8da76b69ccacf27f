''' <summary>
''' Declares frmSliceHelp; this declaration holds no members.
''' </summary>
Public Class frmSliceHelp
End Class
