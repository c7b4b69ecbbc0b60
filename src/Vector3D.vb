''' <summary>
''' A point or direction in drawing units. A class, so callers can test it against Nothing.
''' </summary>
Public Class Vector3D
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    Public Shared Operator +(ByVal a As Vector3D, ByVal b As Vector3D) As Vector3D
        Return New Vector3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Operator

    Public Shared Operator -(ByVal a As Vector3D, ByVal b As Vector3D) As Vector3D
        Return New Vector3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
    End Operator

    Public Shared Operator *(ByVal a As Vector3D, ByVal s As Double) As Vector3D
        Return New Vector3D(a.X * s, a.Y * s, a.Z * s)
    End Operator

    Public Function Magnitude() As Double
        Return Math.Sqrt(X * X + Y * Y + Z * Z)
    End Function

    Public Function Unit() As Vector3D
        ' Multiplies by the reciprocal of Magnitude, so the result has length 1. A zero vector
        ' gives 1/0, which is infinity, and each component becomes 0 times infinity, which is NaN.
        Return Me * (1 / Magnitude())
    End Function

    Public Function Cross(ByVal v As Vector3D) As Vector3D
        ' Right-handed cross product. For example, (1,0,0) crossed with (0,1,0) gives (0·0−0·1,
        ' 0·0−1·0, 1·1−0·0) = (0,0,1).
        Return New Vector3D(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
    End Function

    Public Function ProjectOnXYPlane() As Vector2D
        ' Drops Z and keeps X and Y unchanged.
        Return New Vector2D(X, Y)
    End Function
End Class
