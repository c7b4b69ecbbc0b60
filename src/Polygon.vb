''' <summary>
''' Closed polygon. Points are joined in order, and the last is joined back to the first.
''' </summary>
Friend Class Polygon
    Inherits CadControlDrawableItem

    Public Points As List(Of Vector3D)
    Private p As System.Drawing.Pen
    Friend Color As System.Drawing.Color = Color.White
    Friend ColorByLayer As Boolean = True
    ''' <summary>
    ''' False for an open Polyline, which has no edge from the last point back to the first.
    ''' </summary>
    Protected Closed As Boolean = True

    Public Sub New(ByRef lyr As String, ByVal ParamArray pts() As Vector3D)
        MyBase.New()
        Points = New List(Of Vector3D)

        For i = 0 To pts.Length - 1
            Me.Points.Add(pts(i))
        Next
        ItemLayer = lyr
        p = New Pen(Drawing.Color.White, DEFAULT_PEN_WIDTH)
    End Sub

    Public Sub New(ByVal pts As List(Of Vector3D), ByVal lyr As String)
        MyBase.New()
        ' The list is copied, so later adds or removes on the caller's list do not change this
        ' polygon. The vertex objects themselves are shared.
        Points = New List(Of Vector3D)(pts)
        p = New Pen(Drawing.Color.White, DEFAULT_PEN_WIDTH)
        ItemLayer = lyr
    End Sub


    Public Overrides Sub Draw(ByVal ctrl As CadControl, ByVal g As System.Drawing.Graphics, Optional ByVal translation As Vector3D = Nothing)
        Dim l As Layer = ctrl.layers.GetLayer(ItemLayer)

        If ColorByLayer Then
            If p.Color <> l.LayerColor Then
                Using oldPen = p
                    p = New Pen(l.LayerColor, oldPen.Width)
                End Using
            End If
        Else
            If p.Color <> Me.Color Then
                Using oldPen = p
                    p = New System.Drawing.Pen(Me.Color, oldPen.Width)
                End Using
            End If
        End If

        If translation Is Nothing Then translation = New Vector3D(0, 0, 0)

        Dim prev As Vector3D = Nothing
        Dim pt1, pt2 As Point

        ' The first point only seeds prev. Each later point draws one segment from the previous
        ' point.
        For Each pt In Points
            If prev Is Nothing Then
                prev = pt
            Else
                pt1 = ctrl.absCoordToScreen(prev + translation)
                pt2 = ctrl.absCoordToScreen(pt + translation)
                g.DrawLine(p, pt1, pt2)
                prev = pt
            End If

        Next
        'draws a line from the last point of polygon to the first
        If Closed Then g.DrawLine(p, pt2, ctrl.absCoordToScreen(Points(0) + translation))

        ' The snap marker is a 12 px square centred on DrawSnapBox, which is not shifted by
        ' translation.
        If DrawSnapBox IsNot Nothing Then
            Dim pt = ctrl.absCoordToScreen(Me.DrawSnapBox)
            g.DrawRectangle(SnapBoxPen, pt.X - 6, pt.Y - 6, 12, 12)
        End If
    End Sub

    Public Overrides Sub AddToBounds(ByRef b As Bounds)
        For Each pt In Me.Points
            b.AddPoint(pt)
        Next
    End Sub

    ''' <summary>
    ''' Returns the nearest vertex plus offset, not the nearest point on an edge. Ties keep the
    ''' earlier vertex. Points must not be empty.
    ''' </summary>
    Friend Overrides Function GetClosestPoint(ByVal pt As Vector3D, ByVal offset As Vector3D) As Vector3D
        Dim min As Double = Double.PositiveInfinity
        Dim minPoint = Me.Points(0)
        For Each pt2 In Me.Points
            If (pt2 + offset - pt).Magnitude < min Then
                min = (pt2 + offset - pt).Magnitude
                minPoint = pt2 + offset
            End If
        Next

        Return minPoint
    End Function

    Friend Overrides Function DistanceFromPoint(ByVal pt As Vector3D) As Single
        'really akin to the distance from a line.  The polygon is composed
        'of line segments.

        'we get the distance from each line segment.  Then we get the smallest
        'of those
        Dim pt1 As Vector3D = Nothing
        Dim pt2 As Vector3D = Nothing
        ' With no points the loop does not run, and the result is positive infinity.
        Dim linedist As Single = Single.PositiveInfinity


        For Each pt21 In Me.Points
            pt1 = pt21
            ' An open polyline has no closing edge, so its first point only seeds pt2.
            If pt2 Is Nothing And Not Closed Then
                pt2 = pt1
                Continue For
            End If
            ' pt2 starts as the last vertex, so the first edge checked is the closing edge from
            ' last to first.
            If pt2 Is Nothing Then
                'start with the last point added
                pt2 = Me.Points(Me.Points.Count - 1)
            End If
            Dim l1 As Double = (pt2 - pt1).Magnitude
            Dim uv As Vector3D = (pt2 - pt1).Unit()

            ' shordist is the perpendicular distance to the infinite line through the edge.
            ' chorddist is the distance from pt1 along that line to the foot of the perpendicular.
            ' Example: pt1 (0,0,0), pt2 (4,0,0) and pt (1,3,0) give 3 and 1, so this edge yields
            ' 3.
            Dim shordist As Double = ((pt2 - pt1).Cross(pt1 - pt)).Magnitude / (pt2 - pt1).Magnitude
            Dim chorddist As Double = Math.Pow(((pt - pt1).Magnitude ^ 2 - shordist ^ 2), 0.5)
            ' If stepping chorddist toward pt2 does not land at the perpendicular distance from
            ' pt, the foot lies behind pt1, so the sign is flipped.
            If Math.Abs((pt1 + (uv * chorddist) - pt).Magnitude - shordist) > 0.00000001 Then
                chorddist = -chorddist
            End If
            If chorddist > 0 And chorddist < l1 Then
                'this means that the perpendicular crosses the line
                If shordist < linedist Then linedist = shordist
            ElseIf chorddist < 0 Then
                'one of the endpoints is closer
                If (pt1 - pt).Magnitude < linedist Then linedist = (pt1 - pt).Magnitude
            Else
                If (pt2 - pt).Magnitude < linedist Then linedist = (pt2 - pt).Magnitude
            End If
            pt2 = pt1
        Next

        Return linedist
    End Function

    ''' <summary>
    ''' Every edge, including the closing one, is tested in XY in the polygon's own coordinates, as
    ''' a block hands them on.
    ''' </summary>
    Friend Overrides Function SelectionRectangleIntersects(ByVal pt1 As Vector2D, ByVal pt2 As Vector2D) As Boolean
        If pt1 Is Nothing Or pt2 Is Nothing Then Return False
        Dim p1 As Vector3D = Nothing
        Dim p2 As Vector2D
        Dim p3 As Vector2D

        For Each pt In Me.Points
            If p1 Is Nothing Then
                p1 = pt
            Else
                p2 = p1.ProjectOnXYPlane()
                p3 = pt.ProjectOnXYPlane()
                If MathFunctions.RectangleIntersectsLine(pt1, pt2, p2, p3) Then Return True
                p1 = pt
            End If
        Next
        'Link up last point to first point

        p2 = p1.ProjectOnXYPlane()
        p3 = Me.Points.First.ProjectOnXYPlane()

        If Closed AndAlso MathFunctions.RectangleIntersectsLine(pt1, pt2, p2, p3) Then
            Return True
        Else

            Return False
        End If
    End Function


End Class
