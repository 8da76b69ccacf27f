''' <summary>
''' Represents two intermediate points on a line segment.
''' </summary>
''' <remarks>This class is used during Liang-Barsky line clipping. 
''' It's only of interest to programmers interested in the clipping algorithm.</remarks>
Public Class GSegmentClip
    ''' <summary>
    ''' The x-coordinate of the intermediate point t0.
    ''' </summary>
    Public X1 As Double
    ''' <summary>
    ''' The y-coordinate of the intermediate point t0.
    ''' </summary>
    Public Y1 As Double
    ''' <summary>
    ''' The z-coordinate of the intermediate point t0.
    ''' </summary>
    Public Z1 As Double
    ''' <summary>
    ''' The x-coordinate of the intermediate point t1.
    ''' </summary>
    Public X2 As Double
    ''' <summary>
    ''' The y-coordinate of the intermediate point t1.
    ''' </summary>
    Public Y2 As Double
    ''' <summary>
    ''' The z-coordinate of the intermediate point t1.
    ''' </summary>
    Public Z2 As Double
    ''' <summary>
    ''' The parametric intermediate point t0.
    ''' </summary>
    Public t0 As Double
    ''' <summary>
    ''' The parametric intermediate point t1.
    ''' </summary>
    Public t1 As Double
End Class
