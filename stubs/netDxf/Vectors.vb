' Stand-in for the netDxf package (no registry here serves it): its coordinate types.
Public Structure Vector2
    Public Property X As Double
    Public Property Y As Double

    Public Sub New(ByVal x As Double, ByVal y As Double)
        Me.X = x
        Me.Y = y
    End Sub
End Structure

Public Structure Vector3
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
End Structure
