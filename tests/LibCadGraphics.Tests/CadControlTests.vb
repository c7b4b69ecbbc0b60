Imports System.Reflection

''' <summary>
''' CadControl: navigation, selection, snapping, point input and layers, and the geometry rules
''' they rest on.
''' </summary>
Public Class CadControlTests
    ''' <summary>
    ''' Calls the protected Control.OnKeyUp through reflection, so the control's key handling runs
    ''' without focus or a real keyboard message.
    ''' </summary>
    Private Shared Sub KeyUp(ByVal c As Control, ByVal key As Keys)
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New KeyEventArgs(key)})
    End Sub

    ''' <summary>
    ''' True when the viewport, in drawing units, covers the whole rectangle from 0,0 to maxX,maxY
    ''' on both axes.
    ''' </summary>
    Private Shared Function Fits(ByVal c As CadControl, ByVal maxX As Double, ByVal maxY As Double) As Boolean
        Dim vp = c.getViewport()
        Return vp.Left <= 0 And vp.Right >= maxX And vp.Top <= 0 And vp.Bottom >= maxY
    End Function

    <Fact>
    Public Sub Mouse_ZoomsAboutTheCursor_PansWithTheMiddleButton_AndFitsOnMiddleDoubleClick()
        Dim c = Shown(New CadControl())
        c.DrawnItems.Add(New Line(0, 0, 200, 100, "0"))
        c.ZoomExtents()
        Assert.True(Fits(c, 200, 100))
        ' The pixel of drawing point (50,25). The Move first tells the control where the cursor is
        ' before the wheel turns.
        Dim p = Screen(c, 50, 25)
        Mouse(c, "Move", MouseButtons.None, p)
        ' The drawing point under the cursor. It must map back to the same pixel after zooming and
        ' follow the cursor while panning.
        Dim under = c.screenCoordToAbs(p)
        Dim z = c.zoom
        ' One wheel notch (delta 120) doubles the zoom. The view is then shifted so that under
        ' stays at p.
        Mouse(c, "Wheel", MouseButtons.None, p, 120)
        Assert.Equal(z * 2, c.zoom, 5)
        Assert.Equal(p, c.absCoordToScreen(under))
        ' The grabbed point follows the cursor over every move of the drag.
        Mouse(c, "Down", MouseButtons.Middle, p)
        ' The drag moves in two steps, so the check at the end shows that offsets add up: 10,5
        ' then 30,20 leaves the grabbed point 30,20 px from where it started.
        Mouse(c, "Move", MouseButtons.Middle, New Point(p.X + 10, p.Y + 5))
        Mouse(c, "Move", MouseButtons.Middle, New Point(p.X + 30, p.Y + 20))
        Mouse(c, "Up", MouseButtons.Middle, New Point(p.X + 30, p.Y + 20))
        Assert.Equal(New Point(p.X + 30, p.Y + 20), c.absCoordToScreen(under))
        ' A middle double click fits the drawing again, which brings back the zoom z that
        ' ZoomExtents chose.
        Mouse(c, "DoubleClick", MouseButtons.Middle, p)
        Assert.Equal(z, c.zoom, 5)
        Assert.True(Fits(c, 200, 100))
        ' Scrolling moves the view by the scrolled pixels, in drawing units at this zoom.
        Dim x = c.getViewport().X
        ' Calls the protected OnScroll with a horizontal small increment from 0 to 10.
        GetType(ScrollableControl).GetMethod("OnScroll", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New ScrollEventArgs(ScrollEventType.SmallIncrement, 0, 10, ScrollOrientation.HorizontalScroll)})
        ' Ten pixels become 10 / z drawing units. At zoom 2 the viewport's X moves by 5.
        Assert.Equal(x + 10 / z, c.getViewport().X, 2)
    End Sub

    <Fact>
    Public Sub ViewerMenu_Zooms_AndTheCursorIsReportedInDrawingUnits()
        Dim v = ShownSample()
        Dim c = v.CadControl1
        Dim reported As Vector2D = Nothing
        ' Keeps the last drawing point the viewer reported.
        AddHandler v.OnCursorPositionChanged, Sub(pt) reported = pt
        Mouse(c, "Move", MouseButtons.None, Screen(c, 25, 25))
        ' The allowed error is one pixel in drawing units: at zoom 4 that is ±0.25 around 25.
        Assert.InRange(reported.X, 25 - 1 / c.zoom, 25 + 1 / c.zoom)
        Assert.InRange(reported.Y, 25 - 1 / c.zoom, 25 + 1 / c.zoom)
        Dim z = c.zoom
        v.ZoomInToolStripMenuItem.PerformClick()
        Assert.Equal(z * 2, c.zoom, 5)
        v.ZoomOutToolStripMenuItem.PerformClick()
        v.ZoomOutToolStripMenuItem.PerformClick()
        ' Zooming in once and out twice gives z × 2 / 2 / 2 = z / 2.
        Assert.Equal(z / 2, c.zoom, 5)
        v.ZoomExtentsToolStripMenuItem.PerformClick()
        ' Zoom extents returns to z, so the loaded sample was already shown fitted.
        Assert.Equal(z, c.zoom, 5)
    End Sub

    <Fact>
    Public Sub Selection_ClickTogglesTheNearItem_DragBoxTogglesWhatItTouches_EscapeClears()
        Dim c = Shown(New CadControl())
        c.SelectEnabled = True
        Dim line As New Line(10, 50, 110, 50, "0")
        Dim pt As New CadPoint("0", 200, 150, 0)
        Dim el As New Ellipse(New Vector3D(300, 50, 0), 60, 20, "0")
        c.DrawnItems.AddRange({line, pt, el})
        ' The click lands 3 px below the line's midpoint, close enough to pick the line. The same
        ' click again toggles it off.
        LeftClick(c, Screen(c, 60, 50, 0, 3))
        Assert.True(line.Selected)
        LeftClick(c, Screen(c, 60, 50, 0, 3))
        Assert.False(line.Selected)
        ' At 8 px off the line nothing is picked, so the line stays unselected.
        LeftClick(c, Screen(c, 60, 50, 0, 8))
        Assert.False(line.Selected)
        ' The box from 190,140 to 210,160 encloses the point at 200,150 and misses the line at y =
        ' 50.
        Drag(c, Screen(c, 190, 140), Screen(c, 210, 160))
        Assert.True(pt.Selected)
        Assert.False(line.Selected)
        ' Off its axes the ellipse is measured to its own curve, and a box enclosing it takes it.
        LeftClick(c, Screen(c, 300 + 0.8 * 17.7, 50 + 0.6 * 17.7))
        Assert.True(el.Selected)
        ' The box spans 260..340 × 30..70 and encloses the ellipse's extent of 270..330 × 40..60,
        ' so the drag toggles the selected ellipse off.
        Drag(c, Screen(c, 260, 30), Screen(c, 340, 70))
        Assert.False(el.Selected)
        ' With selection off, a release toggles nothing, whatever box was dragged before.
        c.SelectEnabled = False
        ' With selection off, this click near the point does not toggle it, so it stays selected.
        LeftClick(c, Screen(c, 195, 155))
        Assert.True(pt.Selected)
        c.SelectEnabled = True
        LeftClick(c, Screen(c, 60, 50))
        ' Escape clears every selection, including the line just clicked on.
        KeyUp(c, Keys.Escape)
        Assert.False(line.Selected Or pt.Selected)
    End Sub

    <Fact>
    Public Sub Snap_FindsTheNearestItemPoint_DrawsItsMarker_AndAClickTogglesIt()
        Dim c = Shown(New CadControl())
        c.SnapEnabled = True
        c.SelectEnabled = True
        ' Equal axes of 40 make a circle of radius 20. Its right-hand point at 170,100 is the
        ' nearest snap point to a click at 176,100.
        Dim circle As New Ellipse(New Vector3D(150, 100, 0), 40, 40, "0")
        Dim pt As New CadPoint("0", 50, 50, 0)
        Dim txt As New CadText(New Vector3D(300, 200, 0), "label", 0, New Font("Arial", 10), netDxf.Entities.TextAlignment.BaselineLeft, "0")
        Dim el As New Ellipse(New Vector3D(250, 60, 0), 60, 20, "0")
        c.DrawnItems.AddRange({circle, pt, txt, el})
        LeftClick(c, Screen(c, 176, 100))
        Assert.Equal({170.0, 100.0}, {circle.DrawSnapBox.X, circle.DrawSnapBox.Y})
        ' The snapped click also toggles selection of the item it snapped to.
        Assert.True(circle.Selected)
        ' Moving the cursor clears the circle's snap marker and sets one on the CadPoint, so only
        ' one item holds a marker at a time.
        Mouse(c, "Move", MouseButtons.None, Screen(c, 53, 50))
        Assert.Null(circle.DrawSnapBox)
        Assert.Equal({50.0, 50.0}, {pt.DrawSnapBox.X, pt.DrawSnapBox.Y})
        ' Samples 6 px right of the point's pixel, where the reddish snap marker is expected to be
        ' drawn.
        Dim marker = Painted(c).GetPixel(Screen(c, 50, 50).X + 6, Screen(c, 50, 50).Y)
        Assert.True(marker.R > 80 And marker.G < 70, marker.ToString())
        Mouse(c, "Move", MouseButtons.None, Screen(c, 302, 200))
        ' The cursor is near the text's location, yet the text gets no snap marker.
        Assert.Null(txt.DrawSnapBox)
        Mouse(c, "Move", MouseButtons.None, Screen(c, 262, 69))
        ' The snap lands on the ellipse's curve: with semi-axes 30 and 10, the snapped point
        ' satisfies ((x−250)/30)² + ((y−60)/10)² = 1.
        Assert.Equal(1.0, ((el.DrawSnapBox.X - 250) / 30) ^ 2 + ((el.DrawSnapBox.Y - 60) / 10) ^ 2, 3)
        ' Turning SnapPoints off stops snapping to CadPoint items.
        c.SnapPoints = False
        Mouse(c, "Move", MouseButtons.None, Screen(c, 53, 50))
        Assert.Null(pt.DrawSnapBox)
        ' At zoom 256, 0.4 units is about 100 px, too far to snap.
        c.zoom = 256
        ' 0.4 units × 256 = 102.4 px from the circle's point, beyond the snap reach.
        Mouse(c, "Move", MouseButtons.None, Screen(c, 170.4, 100))
        Assert.Null(circle.DrawSnapBox)
    End Sub

    <Fact>
    Public Sub AskForPoints_GathersClicks_AndPlottedRequestsTakeOnlyPlottedPoints()
        Dim c = Shown(New CadControl())
        c.SelectEnabled = True
        Dim got As List(Of Vector3D) = Nothing
        Dim calls = 0
        ' The callback runs only once the requested count of clicks (two) is reached, and gets the
        ' clicked drawing points in order.
        c.askForPoints(2, Sub(pts)
                              got = pts
                              calls += 1
                          End Sub)
        LeftClick(c, Screen(c, 10, 20))
        Assert.Equal(0, calls)
        LeftClick(c, Screen(c, 30, 40))
        Assert.Equal(1, calls)
        Assert.Equal({10.0, 20.0, 30.0, 40.0}, got.SelectMany(Function(p) {p.X, p.Y}))
        ' This point is off the integer grid, so the test can tell a snapped location from the
        ' clicked one.
        Dim plotted As New CadPoint("0", 60.3, 60.7, 0)
        c.DrawnItems.Add(plotted)
        got = Nothing
        c.askForPlottedPoints(1, Sub(pts) got = pts)
        ' A click far from any plotted point is not counted, so the callback does not run.
        LeftClick(c, Screen(c, 100, 100))
        Assert.Null(got)
        LeftClick(c, Screen(c, 62, 61))
        ' The list holds the CadPoint's own Location object, not the coordinates of the click.
        Assert.Same(plotted.Location, Assert.Single(got))
    End Sub

    <Fact>
    Public Sub Layers_AddLookUpListDelete_RaiseTheChangeEvent_AndColourTheirItems()
        Dim c = Shown(New CadControl())
        Dim changes = 0
        AddHandler c.OnLayerCollectionChanged, Sub() changes += 1
        ' Layer names are matched without regard to case and listed in upper case. Adding "roads"
        ' after "Roads" changes nothing and raises no event.
        c.layers.Add(New Layer("Roads", Color.Blue))
        c.layers.Add(New Layer("roads"))
        ' GetLayer creates a layer it cannot find, coloured white, and raises the change event.
        Assert.Equal(Color.White.ToArgb(), c.layers.GetLayer("Rivers").LayerColor.ToArgb())
        Assert.Equal({"0", "ROADS", "RIVERS"}, c.layers.GetLayerNameList())
        c.layers.DeleteLayer("rivers")
        Assert.Equal({"0", "ROADS"}, c.layers.GetLayerNameList())
        ' Three events: adding Roads, creating Rivers and deleting it. The duplicate add raises
        ' none.
        Assert.Equal(3, changes)
        c.DrawnItems.Add(New Line(10, 10, 200, 10, "Roads"))
        Dim p = Screen(c, 100, 10)
        Dim before = Painted(c).GetPixel(p.X, p.Y)
        ' Changing a layer's colour changes the colour its items are painted in the next time they
        ' are drawn.
        c.layers.GetLayer("ROADS").LayerColor = Color.Lime
        Dim after = Painted(c).GetPixel(p.X, p.Y)
        Assert.True(before.B > 60 And before.G < 30 And after.G > 60 And after.B < 30, before.ToString() & after.ToString())
        ' A line given its own colour keeps it on any layer.
        c.DrawnItems.Add(New Line(New Vector3D(10, 30, 0), New Vector3D(200, 30, 0), "Roads", Color.Red))
        p = Screen(c, 100, 30)
        Dim own = Painted(c).GetPixel(p.X, p.Y)
        Assert.True(own.R > 60 And own.G < 30, own.ToString())
    End Sub

    <Fact>
    Public Sub Block_DrawsSnapsAndSelectsItsChildrenWhereItStands_NestedToo()
        Dim c = Shown(New CadControl())
        c.SelectEnabled = True
        c.SnapEnabled = True
        ' The inner line runs from 150,120 to 190,120, because each enclosing block's insertion
        ' point is added to its children's positions.
        Dim nested As New Block("0", New Vector3D(100, 100, 0), New Block("0", New Vector3D(50, 20, 0), New Line(0, 0, 40, 0, "0")))
        Dim shapes As New Block("0", New Vector3D(250, 200, 0), New Polygon("0", New Vector3D(0, 0, 0), New Vector3D(20, 0, 0), New Vector3D(20, 20, 0)))
        ' A block holding nothing has no point to snap to.
        c.DrawnItems.AddRange({nested, shapes, New Block("0", New Vector3D(150, 120, 0))})
        Dim p = Screen(c, 170, 120)
        Dim px = Painted(c).GetPixel(p.X, p.Y)
        Assert.True(px.R > 60 And px.G > 60, px.ToString())
        Mouse(c, "Move", MouseButtons.None, Screen(c, 152, 121))
        Assert.Equal({150.0, 120.0}, {nested.DrawSnapBox.X, nested.DrawSnapBox.Y})
        ' This box crosses the nested line without enclosing it, and that is enough to select the
        ' block.
        Drag(c, Screen(c, 160, 110), Screen(c, 180, 130))
        Assert.True(nested.Selected)
        Drag(c, Screen(c, 245, 195), Screen(c, 275, 225))
        Assert.True(shapes.Selected)
        ' A box that touches nothing toggles nothing, so shapes stays selected.
        Drag(c, Screen(c, 0, 0), Screen(c, 30, 30))
        Assert.True(shapes.Selected)
    End Sub

    <Fact>
    Public Sub RectangleIntersectsLine_TakesInsideAndCrossingSegments_NotOutsideOrEdgeOnes()
        Dim r1 As New Vector2D(0, 0)
        Dim r2 As New Vector2D(10, 10)
        ' Uses the rectangle from 0,0 to 10,10 throughout.
        Dim hits = Function(ax As Double, ay As Double, bx As Double, by As Double) MathFunctions.RectangleIntersectsLine(r1, r2, New Vector2D(ax, ay), New Vector2D(bx, by))
        Assert.True(hits(2, 2, 8, 8))
        Assert.True(hits(-5, 5, 15, 5))
        ' A segment that enters only through the bottom edge still intersects.
        Assert.True(hits(5, -3, 5, 3))
        Assert.False(hits(12, 0, 20, 5))
        Assert.False(hits(-5, 12, 20, 30))
        ' A segment lying along the edge x = 10 does not count as intersecting.
        Assert.False(hits(10, -5, 10, 15))
        ' Corners given in either order describe the same rectangle.
        Assert.True(MathFunctions.RectangleIntersectsLine(r2, r1, New Vector2D(-5, 5), New Vector2D(15, 5)))
        ' A rectangle with no area intersects nothing, even a segment through it.
        Assert.False(MathFunctions.RectangleIntersectsLine(r1, r1, New Vector2D(-5, 0), New Vector2D(5, 0)))
    End Sub

    <Fact>
    Public Sub ZoomExtents_KeepsTheViewForNothing_Uses16ForOnePoint_AndFitsALineByItsWidth()
        Dim c = Shown(New CadControl())
        ' An empty block adds no extent, so ZoomExtents keeps zoom 1 and the viewport's origin.
        c.DrawnItems.Add(New Block("0", New Vector3D(500, 500, 0)))
        c.ZoomExtents()
        Assert.Equal(1.0, c.zoom)
        Assert.Equal(0.0F, c.getViewport().X)
        c.DrawnItems.Add(New CadPoint("0", 40, 30, 0))
        c.ZoomExtents()
        ' A single point has no size to fit, so the zoom is set to 16 and the point is centred.
        Assert.Equal(16.0, c.zoom)
        Assert.Equal(New Point(CInt(c.Width / 2), CInt(c.Height / 2)), Screen(c, 40, 30))
        c.DrawnItems.Clear()
        c.DrawnItems.Add(New Line(0, 0, 100, 0, "0"))
        c.ZoomExtents()
        ' The expected zoom fits 104 units into the width less 25 px. A 400 px control gives 375 /
        ' 104 ≈ 3.61.
        Assert.Equal((c.Width - 25) / 104.0, c.zoom, 5)
    End Sub

    <Fact>
    Public Sub OpenPolyline_HasNoClosingEdge_AndSnapLinesSwitchesItOff()
        Dim pts As New List(Of Vector3D) From {New Vector3D(0, 0, 0), New Vector3D(100, 0, 0), New Vector3D(100, 100, 0)}
        Dim open As New Polyline(pts, "0")
        Dim closed As New Polygon(pts, "0")
        ' Point 50,50 lies on the closing edge from 100,100 back to 0,0, so its distance to the
        ' polygon is 0.
        Assert.Equal(0.0, closed.DistanceFromPoint(New Vector3D(50, 50, 0)), 3)
        ' Without that edge, the nearest parts of the open polyline are 50 units away.
        Assert.Equal(50.0, open.DistanceFromPoint(New Vector3D(50, 50, 0)), 3)
        Dim c = Shown(New CadControl())
        c.SelectEnabled = True
        c.DrawnItems.AddRange({open, closed})
        ' The box around 50,50 touches only the polygon's closing diagonal.
        Drag(c, Screen(c, 40, 40), Screen(c, 60, 60))
        Assert.True(closed.Selected)
        Assert.False(open.Selected)
        c.SnapEnabled = True
        c.SnapLines = False
        ' With SnapLines off, even the shared vertex at 100,0 gives neither item a snap point.
        Mouse(c, "Move", MouseButtons.None, Screen(c, 103, 0))
        Assert.Null(open.DrawSnapBox)
        Assert.Null(closed.DrawSnapBox)
        c.SnapLines = True
        Mouse(c, "Move", MouseButtons.None, Screen(c, 103, 0))
        Assert.Equal(100.0, open.DrawSnapBox.X)
    End Sub
End Class
