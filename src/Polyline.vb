''' <summary>
''' Open polyline: a Polygon without the edge from the last point back to the first.
''' </summary>
Friend Class Polyline
    Inherits Polygon

    Public Sub New(ByVal pts As List(Of Vector3D), ByVal lyr As String)
        MyBase.New(pts, lyr)
        Closed = False
    End Sub
End Class
