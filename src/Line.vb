''' <summary>
''' A straight segment between two points in drawing coordinates. Draw maps both ends to the screen
''' and takes its pen colour from the layer or from its own Color. Selection is shown with a dotted
''' stroke and square handles at the ends. DistanceFromPoint measures to the nearest point of the
''' segment, GetClosestPoint snaps to the nearer endpoint, and rectangle selection tests the XY
''' projection.
''' </summary>
Friend Class Line
    Inherits CadControlDrawableItem

    Public Pt1 As Vector3D
    Public Pt2 As Vector3D
    Private p As System.Drawing.Pen
    Friend Color As System.Drawing.Color = Color.White
    Friend ColorByLayer As Boolean = True

    ''' <summary>
    ''' Only this constructor fixes an own colour and turns off layer colouring; the others follow
    ''' the layer's colour.
    ''' </summary>
    Public Sub New(ByVal p1 As Vector3D, ByVal p2 As Vector3D, ByVal lyr As String, ByVal color As System.Drawing.Color)
        MyBase.New()
        Pt1 = p1
        Pt2 = p2
        ItemLayer = lyr
        p = New Pen(color, DEFAULT_PEN_WIDTH)
        Me.Color = color
        ColorByLayer = False
    End Sub
    Public Sub New(ByVal p1 As Vector3D, ByVal p2 As Vector3D, ByVal lyr As String)
        MyBase.New()
        Pt1 = p1
        Pt2 = p2
        ItemLayer = lyr
        p = New Pen(Drawing.Color.White, DEFAULT_PEN_WIDTH)
    End Sub

    Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal lyr As String)
        Pt1 = New Vector3D(x1, y1, 0)
        Pt2 = New Vector3D(x2, y2, 0)
        ItemLayer = lyr
        p = New Pen(Drawing.Color.White, DEFAULT_PEN_WIDTH)
    End Sub


    Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal lyr As String)
        Pt1 = New Vector3D(x1, y1, z1)
        Pt2 = New Vector3D(x2, y2, z2)
        ItemLayer = lyr
        p = New Pen(Drawing.Color.White, DEFAULT_PEN_WIDTH)
    End Sub


    Public Overrides Sub Draw(ByVal ctrl As CadControl, ByVal g As System.Drawing.Graphics, Optional ByVal translation As Vector3D = Nothing)

        If translation Is Nothing Then translation = New Vector3D(0, 0, 0)
        ' The dash style is saved so the dotted stroke used for selection is undone before
        ' returning.
        Dim old = p.DashStyle
        Dim p1 As Point = ctrl.absCoordToScreen(Pt1 + translation)
        Dim p2 As Point = ctrl.absCoordToScreen(Pt2 + translation)
        Dim l As Layer = ctrl.layers.GetLayer(ItemLayer)
        If ColorByLayer Then
            ' The pen is swapped only when the colour changes. The new pen keeps the old width,
            ' and Using disposes the old pen after p is replaced.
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

        If Selected Then
            p.DashStyle = Drawing2D.DashStyle.Dot
        Else
            p.DashStyle = old
        End If
        g.DrawLine(p, p1, p2)
        If Selected Then
            g.FillRectangle(Brushes.CornflowerBlue, p1.X - 5, p1.Y - 5, 10, 10)
            g.FillRectangle(Brushes.CornflowerBlue, p2.X - 5, p2.Y - 5, 10, 10)
        End If
        p.DashStyle = old

        ' The snap box position is converted without the translation applied to the endpoints.
        If DrawSnapBox IsNot Nothing Then
            Dim pt = ctrl.absCoordToScreen(Me.DrawSnapBox)
            g.DrawRectangle(SnapBoxPen, pt.X - 6, pt.Y - 6, 12, 12)
        End If
    End Sub

    Public Overrides Sub AddToBounds(ByRef b As Bounds)
        b.AddPoint(Pt1)
        b.AddPoint(Pt2)
    End Sub

    Friend Function GetUnitVector() As Vector3D
        Return (Pt2 - Pt1).Unit()
    End Function

    Public Function Length() As Double
        Return (Pt2 - Pt1).Magnitude()
    End Function

    Friend Overrides Function DistanceFromPoint(ByVal pt As Vector3D) As Single
        ' The perpendicular distance is |AB x (A - P)| / |AB|. The chord distance, from Pt1 to the
        ' foot of that perpendicular, follows by Pythagoras but carries no sign.
        Dim PerpendicularDistance As Double = (((Pt2 - Pt1).Cross(Pt1 - pt)).Magnitude() / ((Pt2 - Pt1).Magnitude()))
        Dim ChordDistance As Double = (((pt - Pt1).Magnitude() ^ 2 - PerpendicularDistance ^ 2) ^ 0.5)

        ' If stepping the chord forward from Pt1 does not land at the perpendicular distance from
        ' pt, the foot lies behind Pt1 and the chord is made negative. For Pt1 (0,0,0), Pt2
        ' (10,0,0) and pt (-3,4,0), the chord is 3 and (3,0,0) is about 7.2 from pt rather than 4.
        ' The chord therefore becomes -3, and the result is the distance 5 to Pt1.
        If Math.Abs((Pt1 + (GetUnitVector() * ChordDistance) - pt).Magnitude() - PerpendicularDistance) > 0.00000001 Then
            ChordDistance = -ChordDistance
        End If

        ' For pt (3,4,0) the chord stays 3, inside 0 to 10, giving 4. A chord beyond Length gives
        ' the distance to Pt2.
        If ChordDistance > 0 And ChordDistance < Me.Length() Then
            'this means that the perpendicular crosses the line
            Return PerpendicularDistance
        ElseIf ChordDistance < 0 Then
            'one of the endpoints is closer
            Return (Pt1 - pt).Magnitude
        Else
            Return (Pt2 - pt).Magnitude
        End If
    End Function

    Friend Overrides Function GetClosestPoint(ByVal pt As Vector3D, ByVal offset As Vector3D) As Vector3D
        ' Endpoints are compared after shifting by offset; on a tie Pt1 wins.
        If (Pt1 + offset - pt).Magnitude > (Pt2 + offset - pt).Magnitude Then
            Return Pt2 + offset
        Else
            Return Pt1 + offset
        End If
    End Function

    Friend Overrides Function SelectionRectangleIntersects(ByVal rpt1 As Vector2D, ByVal rpt2 As Vector2D) As Boolean
        If rpt1 Is Nothing Or rpt2 Is Nothing Then Return False
        ' Only X and Y are used, in the line's own coordinates.
        Return MathFunctions.RectangleIntersectsLine(rpt1, rpt2, Pt1.ProjectOnXYPlane(), Pt2.ProjectOnXYPlane())
    End Function

End Class
