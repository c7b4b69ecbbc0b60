''' <summary>
''' Draws one point as an X-shaped marker in its layer's colour. When IsAbsoluteSize is set, the
''' arms are sized in drawing units and the point shows dotted strokes and a filled square while
''' selected. Otherwise the arms are sized in screen pixels. For bounds and snapping, the point
''' counts as its Location alone. Rectangle selection asks whether the point lies strictly inside
''' the rectangle.
''' </summary>
Class CadPoint
    Inherits CadControlDrawableItem
    Public Location As Vector3D
    ''' <summary>
    ''' Half the length of each marker arm. It is in drawing units when IsAbsoluteSize is true and
    ''' in screen pixels otherwise.
    ''' </summary>
    Public PointSize As Single = 0.5
    Public IsAbsoluteSize = True
    ''' <summary>
    ''' The pen used for the marker. Draw replaces it whenever its colour no longer matches the
    ''' layer colour.
    ''' </summary>
    Private p As System.Drawing.Pen
    Public Sub New(ByRef lyr As String, x As Double, y As Double, z As Double)
        Me.Location = New Vector3D(x, y, z)
        ItemLayer = lyr
        p = New System.Drawing.Pen(System.Drawing.Color.White, DEFAULT_PEN_WIDTH)
    End Sub
    Public Overrides Sub Draw(ctrl As CadControl, g As System.Drawing.Graphics, Optional translation As Vector3D = Nothing)
        If translation Is Nothing Then
            translation = New Vector3D(0, 0, 0)
        End If
        Dim l = ctrl.layers.GetLayer(ItemLayer)
        If Me.p.Color <> l.LayerColor Then
            ' The new pen keeps the old width. Using disposes the old pen once it has been
            ' replaced.
            Using oldPen = Me.p
                Me.p = New System.Drawing.Pen(l.LayerColor, oldPen.Width)
            End Using
        End If
        ' The dash style is saved here so that the dotted selection style can be undone after
        ' drawing.
        Dim drsav = Me.p.DashStyle
        Dim pt1 As System.Drawing.Point = ctrl.absCoordToScreen(Me.Location + translation)
        If Not IsAbsoluteSize Then
            ' This is the pixel-sized cross. Both diagonals run PointSize pixels each way from the
            ' screen position, with no selection styling.
            g.DrawLine(p, pt1.X - Me.PointSize, pt1.Y - Me.PointSize, pt1.X + Me.PointSize, pt1.Y + Me.PointSize)
            g.DrawLine(p, pt1.X - Me.PointSize, pt1.Y + Me.PointSize, pt1.X + Me.PointSize, pt1.Y - Me.PointSize)
        Else
            ' These four corners are offset in drawing units: pt2 is at (-s,-s), pt3 at (+s,+s),
            ' pt4 at (+s,-s) and pt5 at (-s,+s), where s is PointSize. The two lines drawn from
            ' them form the X.
            Dim pt2 As System.Drawing.Point = ctrl.absCoordToScreen(Me.Location - New Vector3D(Me.PointSize, Me.PointSize, 0) + translation)
            Dim pt3 As System.Drawing.Point = ctrl.absCoordToScreen(Me.Location + New Vector3D(Me.PointSize, Me.PointSize, 0) + translation)
            Dim pt4 As System.Drawing.Point = ctrl.absCoordToScreen(Me.Location - New Vector3D(-Me.PointSize, Me.PointSize, 0) + translation)
            Dim pt5 As System.Drawing.Point = ctrl.absCoordToScreen(Me.Location + New Vector3D(-Me.PointSize, Me.PointSize, 0) + translation)
            If Selected Then
                p.DashStyle = Drawing2D.DashStyle.Dot
            Else
                p.DashStyle = drsav
            End If
            g.DrawLine(p, pt2, pt3)
            g.DrawLine(p, pt4, pt5)
            If Selected Then
                ' A 10-pixel square centred on the point.
                g.FillRectangle(System.Drawing.Brushes.CornflowerBlue, pt1.X - 5, pt1.Y - 5, 10, 10)
            End If
            p.DashStyle = drsav
        End If
        If DrawSnapBox IsNot Nothing Then
            Dim ptc = ctrl.absCoordToScreen(DrawSnapBox)
            g.DrawRectangle(SnapBoxPen, ptc.X - 6, ptc.Y - 6, 12, 12)
        End If
    End Sub
    Public Overrides Sub AddToBounds(ByRef b As Bounds)
        b.AddPoint(Location)
    End Sub
    ''' <summary>
    ''' The point itself is the only candidate, so pt is ignored and only the caller's offset is
    ''' applied.
    ''' </summary>
    Friend Overrides Function GetClosestPoint(pt As Vector3D, ByVal offset As Vector3D) As Vector3D
        Return Me.Location + offset
    End Function
    Friend Overrides Function DistanceFromPoint(pt As Vector3D) As Single
        Return (Me.Location - pt).Magnitude
    End Function
    Friend Overrides Function SelectionRectangleIntersects(rpt1 As Vector2D, rpt2 As Vector2D) As Boolean
        ' A missing corner means no selection.
        If rpt1 Is Nothing Or rpt2 Is Nothing Then Return False
        Dim xMin As Double
        If rpt1.X < rpt2.X Then
            xMin = rpt1.X
        Else
            xMin = rpt2.X
        End If

        Dim yMin As Double
        If rpt1.Y < rpt2.Y Then
            yMin = rpt1.Y
        Else
            yMin = rpt2.Y
        End If

        Dim width = Math.Abs(rpt1.X - rpt2.X)
        Dim height = Math.Abs(rpt1.Y - rpt2.Y)

        ' Both tests are strict, so a point on the edge is not selected. For example, with corners
        ' (0,0) and (4,2), a point at (4,1) fails. Z is ignored.
        If (Me.Location.X > xMin And Me.Location.X < xMin + width) AndAlso _
            (Me.Location.Y > yMin And Me.Location.Y < yMin + height) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
