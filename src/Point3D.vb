''' <summary>
''' Point of a profile, a cutout or a wire path. A value type: a copy changed and written back to
''' a list is a new point, and two points with the same coordinates are Equal.
''' </summary>
Public Structure Point3D
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
End Structure
