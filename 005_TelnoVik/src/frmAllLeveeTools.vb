''' <summary>
''' Input form of the All Levee Tools batch (clsMGeomLeveeAll): the profile completion and positions
''' layers in one dialog; clsMGeomLeveeProfile reads optYes from it as the "CustomForm". The checks,
''' help and Init are frmLeveeProfile's; the designer adds the terrain input and the positions output.
''' </summary>
Public Class frmAllLeveeTools
    Inherits frmLeveeProfile

End Class
