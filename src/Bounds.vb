''' <summary>
''' Axis-parallel extent in drawing units. A new Bounds is empty (MinX above MaxX), and stays
''' empty when translated or added to another.
''' </summary>
Friend Class Bounds
    Public MinX As Double = Double.PositiveInfinity
    Public MinY As Double = Double.PositiveInfinity
    Public MaxX As Double = Double.NegativeInfinity
    Public MaxY As Double = Double.NegativeInfinity

    Public Sub New()
    End Sub

    Public Sub New(ByVal minX As Double, ByVal minY As Double, ByVal maxX As Double, ByVal maxY As Double)
        Me.MinX = minX
        Me.MinY = minY
        Me.MaxX = maxX
        Me.MaxY = maxY
    End Sub

    Public Sub AddPoint(ByVal pt As Vector3D)
        AddBoundary(New Bounds(pt.X, pt.Y, pt.X, pt.Y))
    End Sub

    Public Sub AddBoundary(ByVal b As Bounds)
        MinX = Math.Min(MinX, b.MinX)
        MinY = Math.Min(MinY, b.MinY)
        MaxX = Math.Max(MaxX, b.MaxX)
        MaxY = Math.Max(MaxY, b.MaxY)
    End Sub

    Public Sub Translate(ByVal v As Vector2D)
        MinX += v.X
        MaxX += v.X
        MinY += v.Y
        MaxY += v.Y
    End Sub

    ''' <summary>
    ''' The largest zoom at which the box fits into width by height pixels. A side of no size
    ''' sets no limit, so a single horizontal line fits by its width.
    ''' </summary>
    Public Function getZoomLevel(ByVal width As Double, ByVal height As Double) As Double
        Return Math.Min(width / (MaxX - MinX), height / (MaxY - MinY))
    End Function
End Class
