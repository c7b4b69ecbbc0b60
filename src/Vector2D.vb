''' <summary>
''' A point or direction in the XY plane. A class, so two names can share one instance (the pan
''' relies on it) and callers can test it against Nothing.
''' </summary>
Public Class Vector2D
    Public Property X As Double
    Public Property Y As Double

    Public Sub New()
    End Sub

    Public Sub New(ByVal x As Double, ByVal y As Double)
        Me.X = x
        Me.Y = y
    End Sub

    Public Shared Operator +(ByVal a As Vector2D, ByVal b As Vector2D) As Vector2D
        Return New Vector2D(a.X + b.X, a.Y + b.Y)
    End Operator

    Public Shared Operator -(ByVal a As Vector2D, ByVal b As Vector2D) As Vector2D
        Return New Vector2D(a.X - b.X, a.Y - b.Y)
    End Operator

    Public Shared Operator *(ByVal a As Vector2D, ByVal s As Double) As Vector2D
        Return New Vector2D(a.X * s, a.Y * s)
    End Operator

    Public Function Magnitude() As Double
        Return Math.Sqrt(X * X + Y * Y)
    End Function

    Public Function Unit() As Vector2D
        Return Me * (1 / Magnitude())
    End Function
End Class
