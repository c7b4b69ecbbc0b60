Friend Module MathFunctions
    ''' <summary>
    ''' True when part of the segment a-b lies inside the rectangle with corners corner1 and
    ''' corner2, given in any order. The test is strict, as the point and text items' tests are: a
    ''' segment that only touches the edge, or a rectangle of no width or height, gives False.
    ''' </summary>
    Friend Function RectangleIntersectsLine(ByVal corner1 As Vector2D, ByVal corner2 As Vector2D, ByVal a As Vector2D, ByVal b As Vector2D) As Boolean
        ' The segment is a + t (b - a) for t in 0..1; each axis narrows the range of t that lies
        ' between the rectangle's sides.
        Dim tMin As Double = 0
        Dim tMax As Double = 1
        Dim axes = {({a.X, b.X, corner1.X, corner2.X}), ({a.Y, b.Y, corner1.Y, corner2.Y})}
        For Each v In axes
            Dim low = Math.Min(v(2), v(3))
            Dim high = Math.Max(v(2), v(3))
            Dim d = v(1) - v(0)
            If d = 0 Then
                If v(0) <= low Or v(0) >= high Then Return False
            Else
                Dim t1 = (low - v(0)) / d
                Dim t2 = (high - v(0)) / d
                tMin = Math.Max(tMin, Math.Min(t1, t2))
                tMax = Math.Min(tMax, Math.Max(t1, t2))
            End If
        Next
        Return tMin < tMax
    End Function
End Module
