''' <summary>
''' One side of the wing as read from a file: the outline, the cutouts of each surface and the
''' sync points. Every list starts empty.
''' </summary>
Public Class WingDxfData
    Public Property MainProfile As New List(Of Point3D)
    Public Property Cutouts As New List(Of List(Of Point3D))
    Public Property CutoutsExtrados As New List(Of List(Of Point3D))
    Public Property SyncPointsExtrados As New List(Of Point3D)
    Public Property SyncPointsIntrados As New List(Of Point3D)
End Class
