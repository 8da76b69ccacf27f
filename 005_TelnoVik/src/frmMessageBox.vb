''' <summary>
''' Progress window of the grid floodplain and velocity, ice, shear and power commands:
''' MiscUtil.WriteLine adds a row (time, type, message) to GxDEMsgsDGV as each step runs.
''' </summary>
Public Class frmMessageBox
End Class
