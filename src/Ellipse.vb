''' <summary>
''' Axis-aligned ellipse centred on Location. XAxis and YAxis are full widths, so every calculation
''' halves them to get the semi-axes.
''' </summary>
Friend Class Ellipse
    Inherits CadControlDrawableItem

    Friend ColorByLayer As Boolean = True
    Private _Location As Vector3D
    Private _XAxis As Double
    Private _YAxis As Double
    Private p As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Color.White, DEFAULT_PEN_WIDTH)

    Friend Color As System.Drawing.Color = Color.White

    Public Property Location() As Vector3D
        Get
            Return _Location
        End Get
        Set(ByVal value As Vector3D)
            _Location = value
        End Set
    End Property


    Public Property XAxis() As Double
        Get
            Return _XAxis
        End Get
        Set(ByVal value As Double)
            _XAxis = value
        End Set
    End Property


    Public Property YAxis() As Double
        Get
            Return _YAxis
        End Get
        Set(ByVal value As Double)
            _YAxis = value
        End Set
    End Property


    Public Sub New(ByVal _location As Vector3D, ByVal _width As Double, ByVal _height As Double, ByVal lyr As String)
        ItemLayer = lyr
        Location = _location
        XAxis = _width
        YAxis = _height

    End Sub

    Public Overrides Sub AddToBounds(ByRef b As Bounds)
        ' The box is the centre plus or minus half of each axis. Example: Location (10,5), XAxis
        ' 4, YAxis 2 gives (8,4) to (12,6).
        Dim pb As Bounds = New Bounds(Location.X - XAxis / 2, Location.Y - YAxis / 2, Location.X + XAxis / 2, Location.Y + YAxis / 2)
        b.AddBoundary(pb)
    End Sub

    ''' <summary>
    ''' Works only in the XY plane, so the Z of both pt and Location is dropped.
    ''' </summary>
    Friend Overrides Function DistanceFromPoint(ByVal pt As Vector3D) As Single
        'get the 3d projection of the point onto the x-y plane and consider as 2d
        'find the unit vector from the center of the ellipse to that projection
        'this will point to the part of the ellipse we're interested in
        'get the radial point on the ellipse
        'this is the point on the ellipse we're interested in
        'related both of these (the projected point and the radial point) to the x-y plane
        'get the distance between them

        'Get the 3d projection of the point onto the X-Y plane
        Dim p2 As Vector2D = pt.ProjectOnXYPlane()

        'find the unit vector from the center of the ellipse to that projection
        Dim v12 = (p2 - (Location.ProjectOnXYPlane())).Unit()

        'get the radial point on the ellipse, in the direction we're interested in 
        Dim r = (XAxis / 2) * (YAxis / 2) / Math.Sqrt(((YAxis / 2) * v12.X) ^ 2 + ((XAxis / 2) * v12.Y) ^ 2)
        ' r is ab / sqrt((b*ux)^2 + (a*uy)^2) for semi-axes a, b and unit direction u, the distance
        ' from the centre to the curve along u. Along an axis it equals that semi-axis: a = 2,
        ' u = (1,0) gives r = 2. For a = 2, b = 1, u = (0.6,0.8) it gives 2 / sqrt(0.36 + 2.56),
        ' about 1.17.
        v12 = v12 * r

        'this is the point on the ellipse we're interested in
        Dim p3 As Vector2D = Location.ProjectOnXYPlane() + v12

        'related both of these (the projected point and the radial point) to the x-y plane
        'get the distance between them
        Return (p2 - p3).Magnitude()

    End Function


    Public Overrides Sub Draw(ByVal ctrl As CadControl, ByVal g As System.Drawing.Graphics, Optional ByVal translation As Vector3D = Nothing)
        ' Nothing means no shift, so the additions below always have a vector to add.
        If translation Is Nothing Then translation = New Vector3D(0, 0, 0)

        ' The dash style is saved so the dotted selection style is put back at the end and does
        ' not stay on the cached pen.
        Dim olddash = p.DashStyle
        'set up the drawing surface

        Dim p1 As Point = ctrl.absCoordToScreen(Location + translation)
        ' GetLayer adds a white layer when the name is unknown, so l is never Nothing here.
        Dim l As Layer = ctrl.layers.GetLayer(ItemLayer)
        If ColorByLayer Then
            ' A new pen is made only when the colour changes. The width carries over from the old
            ' pen.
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
            p.DashStyle = olddash
        End If


        ' GDI+ takes the bounding box in pixels. Its top-left is the screen centre minus half of
        ' each axis times zoom. Example: XAxis 10 at zoom 2 gives a 20 px width starting 10 px
        ' left of centre.
        g.DrawEllipse(p, System.Convert.ToInt32((p1.X) - (XAxis / 2 * ctrl.zoom)), Convert.ToInt32((p1.Y) - (YAxis / 2 * ctrl.zoom)), Convert.ToInt32(XAxis * ctrl.zoom), Convert.ToInt32(YAxis * ctrl.zoom))
        If Selected Then
            ' Selection handles are 10 px squares centred on the centre and, below, on the four
            ' axis ends.
            g.FillRectangle(Brushes.CornflowerBlue, p1.X - 5, p1.Y - 5, 10, 10)

            Dim p2 As New Point(Convert.ToInt32(p1.X - (XAxis / 2 * ctrl.zoom)), Convert.ToInt32(p1.Y))
            Dim p3 As New Point(Convert.ToInt32(p1.X + (XAxis / 2 * ctrl.zoom)), Convert.ToInt32(p1.Y))
            Dim p4 As New Point(Convert.ToInt32(p1.X), Convert.ToInt32((p1.Y - (YAxis / 2 * ctrl.zoom))))
            Dim p5 As New Point(Convert.ToInt32(p1.X), Convert.ToInt32((p1.Y + (YAxis / 2 * ctrl.zoom))))

            g.FillRectangle(Brushes.CornflowerBlue, p2.X - 5, p2.Y - 5, 10, 10)
            g.FillRectangle(Brushes.CornflowerBlue, p3.X - 5, p3.Y - 5, 10, 10)
            g.FillRectangle(Brushes.CornflowerBlue, p4.X - 5, p4.Y - 5, 10, 10)
            g.FillRectangle(Brushes.CornflowerBlue, p5.X - 5, p5.Y - 5, 10, 10)
        End If
        p.DashStyle = olddash
    End Sub

    ''' <summary>
    ''' Uses the same radial construction as DistanceFromPoint, but the centre is shifted by offset.
    ''' The result is that radial point, a position on the shifted ellipse, with Z set to 0.
    ''' </summary>
    Friend Overrides Function GetClosestPoint(ByVal pt As Vector3D, ByVal offset As Vector3D) As Vector3D

        'get the 3d projection of the point onto the x-y plane and consider as 2d
        'find the unit vector from the center of the ellipse to that projection
        'this will point to the part of the ellipse we're interested in
        'get the radial point on the ellipse
        'this is the point on the ellipse we're interested in
        'related both of these (the projected point and the radial point) to the x-y plane
        'get the distance between them

        'Get the 3d projection of the point onto the X-Y plane
        Dim p2 As Vector2D = pt.ProjectOnXYPlane()

        'find the unit vector from the center of the ellipse to that projection
        Dim v12 = (p2 - (Location + offset).ProjectOnXYPlane()).Unit()

        'get the radial point on the ellipse, in the direction we're interested in 
        Dim r = (XAxis / 2) * (YAxis / 2) / Math.Sqrt(((YAxis / 2) * v12.X) ^ 2 + ((XAxis / 2) * v12.Y) ^ 2)
        v12 = v12 * r

        'this is the point on the ellipse we're interested in
        Dim p3 As Vector2D = (Location + offset).ProjectOnXYPlane() + v12


        Return New Vector3D(p3.X, p3.Y, 0)

    End Function

    ''' <summary>
    ''' The corners may come in any order, so they are sorted into low and high X and Y first.
    ''' </summary>
    Friend Overrides Function SelectionRectangleIntersects(ByVal pt1 As Vector2D, ByVal pt2 As Vector2D) As Boolean
        If pt1 Is Nothing Or pt2 Is Nothing Then Return False
        Dim center As Vector2D = Location.ProjectOnXYPlane()

        Dim centerblx = center.X - (XAxis / 2)
        Dim centertrx = center.X + (XAxis / 2)
        Dim centerbly = (center.Y) - (YAxis / 2)
        Dim centertry = (center.Y) + (YAxis / 2)

        Dim rtopx, rtopy, rbotx, rboty As Double

        If pt1.X > pt2.X Then
            rbotx = pt2.X
            rtopx = pt1.X
        Else
            rbotx = pt1.X
            rtopx = pt2.X
        End If

        If pt1.Y > pt2.Y Then
            rboty = pt2.Y
            rtopy = pt1.Y
        Else
            rboty = pt1.Y
            rtopy = pt2.Y
        End If

        'see if the whole thing is off one side of the rectangle
        If centerblx > rbotx And centerblx > rtopx Then Return False
        If centerbly > rboty And centerbly > rtopy Then Return False

        If centertrx < rbotx And centertrx < rtopx Then Return False
        If centertry < rboty And centertry < rtopy Then Return False

        'if the bounding rectangle lies within the selection rectangle's height, then yes when it
        'is wholly inside or a side of the selection rectangle crosses it
        If centertry < rtopy And centerbly > rboty Then
            If centerblx > rbotx And centertrx < rtopx Then Return True
            If centerblx < rbotx And centertrx > rbotx Then Return True
            If centerblx < rtopx And centertrx > rtopx Then Return True
        End If

        'if one of the corners of the bounding box is inside the rectangle, then yes
        If centertrx < rtopx And centerblx > rbotx Then
            If centerbly < rboty And centertry > rboty Then Return True
            If centerbly < rtopy And centertry > rtopy Then Return True
        End If

        'check if any radial points of the ellipse are inside the rectangle
        Dim ptlt As New Vector2D(rbotx, rboty)
        Dim ptrt As New Vector2D(rtopx, rboty)
        Dim ptlb As New Vector2D(rbotx, rtopy)
        Dim ptrb As New Vector2D(rtopx, rtopy)

        Dim ptlt_r = getRadialPoint(ptlt)
        Dim ptrt_r = getRadialPoint(ptrt)
        Dim ptlb_r = getRadialPoint(ptlb)
        Dim ptrb_r = getRadialPoint(ptrb)

        ' A selection corner counts as inside when it is nearer the centre than the radial point
        ' in its direction.
        If (ptlt - center).Magnitude() < (ptlt_r - center).Magnitude() Then Return True
        If (ptrt - center).Magnitude() < (ptrt_r - center).Magnitude() Then Return True
        If (ptlb - center).Magnitude() < (ptlb_r - center).Magnitude() Then Return True
        If (ptrb - center).Magnitude() < (ptrb_r - center).Magnitude() Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Gives the radial point for pt1 using the untranslated centre. It uses the same r formula as
    ''' DistanceFromPoint.
    ''' </summary>
    Private Function getRadialPoint(ByVal pt1 As Vector2D) As Vector2D
        'get the unit vector from the center of the ellipse to the point in question
        'this will point to the part of the ellipse we're interested in
        'get the radial point on the ellipse
        'this is the point on the ellipse we're interested in

        'Get the radial point on the ellipse
        Dim v12 = (pt1 - (Location.ProjectOnXYPlane())).Unit()
        Dim r = (XAxis / 2) * (YAxis / 2) / Math.Sqrt(((YAxis / 2) * v12.X) ^ 2 + ((XAxis / 2) * v12.Y) ^ 2)
        v12 = v12 * r

        'this is the point on the ellipse we're interested in
        Return (Location.ProjectOnXYPlane() + v12)
    End Function
End Class
