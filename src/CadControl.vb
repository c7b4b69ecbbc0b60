' A Windows Forms control that shows 2D CAD geometry, mapping drawing coordinates (Y up) to screen
' pixels (Y down) through OriginPoint and zoom. Mouse handlers drive middle-button panning, wheel
' zoom around the cursor, click and drag-box selection, snapping to the nearest item and point
' entry through a PointInputQueue. DrawDxf turns a netDxf document's layers and entities into
' drawable items and appends them to DrawnItems, which Paint draws in list order. Load must run
' before anything touches DrawnItems or layers, because both are created there. A 100 ms timer
' flushes a pending-repaint flag so that panning repaints at most once per tick.
Imports netDxf
Imports System.Drawing.Drawing2D
Imports System.Drawing

Public Class CadControl

    ''' <summary>
    ''' When False, left clicks, drag boxes and point-queue input are all ignored.
    ''' </summary>
    Public Property SelectEnabled As Boolean = False
    ''' <summary>
    ''' Snapping is checked only on mouse moves in normal mode while no drag box is showing.
    ''' </summary>
    Public Property SnapEnabled As Boolean = False
    ''' <summary>
    ''' SnapPoints filters CadPoint items and SnapLines filters Line, Polyline and Polygon items;
    ''' other types such as ellipses and blocks always take part, and CadText never does.
    ''' </summary>
    Public Property SnapPoints As Boolean = True
    Public Property SnapLines As Boolean = True
    ''' <summary>
    ''' Set by Snaps. While it is set, a left click toggles this item instead of running the
    ''' distance hit test.
    ''' </summary>
    Private SnappedItem As CadControlDrawableItem = Nothing

    ''' <summary>
    ''' Created in Load. The list order is the paint order, and ties in click and snap distance go
    ''' to the earliest item, because both loops use a strict less-than.
    ''' </summary>
    Friend DrawnItems As List(Of CadControlDrawableItem)
    ''' <summary>
    ''' Created in Load holding layer "0"; DrawDxf adds the file's layers after it.
    ''' </summary>
    Public layers As LayerCollection

    ''' <summary>
    ''' Copied onto the Graphics at the start of each non-design-mode paint.
    ''' </summary>
    Friend SmoothingMode As SmoothingMode = SmoothingMode.HighQuality

    ''' <summary>
    ''' Queued points are taken only from left clicks made while SelectEnabled is True.
    ''' </summary>
    Public Sub askForPoints(count As Integer, tgt As PointInputQueue.PointTarget)
        ptQueue.plottedPointsOnly = False
        ptQueue.startQueue(count, tgt)
    End Sub
    Public Sub askForPlottedPoints(count As Integer, tgt As PointInputQueue.PointTarget)
        ptQueue.plottedPointsOnly = True
        ptQueue.startQueue(count, tgt)
    End Sub


    ''' <summary>
    ''' While pointQueue is above zero, left clicks feed this queue instead of toggling selection.
    ''' </summary>
    Dim ptQueue As New PointInputQueue()

    ''' <summary>
    ''' The drawing coordinate that maps to the bottom-left pixel (x 0, y Height-1).
    ''' </summary>
    Dim OriginPoint As New Vector2D

    ''' <summary>
    ''' Pixels per drawing unit: at zoom 2, a 10-unit segment spans 20 pixels.
    ''' </summary>
    Friend zoom As Double = 1.0# 'zoom percentage for multipler

    ''' <summary>
    ''' Switches to Pan on middle-button down and back to Normal on middle-button up.
    ''' </summary>
    Private mode As ScreenMode = ScreenMode.Normal

    Dim ShowDragBox As Boolean = False
    Dim DragStartPoint As Vector2D

    ''' <summary>
    ''' Both are captured on middle-button down and stay fixed for the whole pan.
    ''' </summary>
    Private initialPanPoint As New Vector2D
    Private oldBottomLeft As New Vector2D
    ''' <summary>
    ''' The last mouse position in drawing units, updated on every move; click, drag and zoom code
    ''' reads this instead of the event location.
    ''' </summary>
    Dim currentCoord As New Vector2D

    Public Event OnCursorPositionChanged(pt As Vector2D)
    Public Event OnLayerCollectionChanged()

    ''' <summary>
    ''' Escape clears the selection on every item; the snap and the drag box are left as they are.
    ''' </summary>
    Private Sub CadControl_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then
            For Each d In DrawnItems
                d.Selected = False
            Next
            Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Elapsed events are marshalled onto the control's thread through SynchronizingObject, which
    ''' lets upd call Invalidate directly.
    ''' </summary>
    Private Sub CadControl_Load(sender As Object, e As EventArgs) Handles Me.Load
        OriginPoint = New Vector2D
        zoom = 1
        'turn double buffering on
        DoubleBuffered = True
        DrawnItems = New List(Of CadControlDrawableItem)
        layers = New LayerCollection(Me)
        layers.Add(New Layer("0"))
        timer = New Timers.Timer(100)
        AddHandler timer.Elapsed, AddressOf upd
        timer.SynchronizingObject = Me
        timer.Enabled = True
    End Sub
    ''' <summary>
    ''' Each item draws itself and receives Me for coordinate conversion; the drag box is drawn last
    ''' so it sits on top. In design mode only the black background appears.
    ''' </summary>
    Private Sub CadControl_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Dim gfx As Graphics = e.Graphics
        gfx.Clear(Color.Black)
        If Not DesignMode Then
            gfx.SmoothingMode = SmoothingMode


            'draw all objects here
            For Each d In DrawnItems
                d.Draw(Me, gfx, Nothing)
            Next

            If ShowDragBox Then
                Dim st As Point = absCoordToScreen(DragStartPoint)
                Dim it As Point = absCoordToScreen(currentCoord)

                ' Normalises the corners: start (100,50) and current (40,80) give x 40, y 50,
                ' width 60, height 30.
                Dim xx As Integer
                If st.X < it.X Then xx = st.X Else xx = it.X
                Dim yy As Integer
                If st.Y < it.Y Then yy = st.Y Else yy = it.Y
                Dim ww As Integer = Math.Abs(st.X - it.X)
                Dim hh As Integer = Math.Abs(st.Y - it.Y)
                ' An alpha of 100 out of 255 keeps the items under the box visible.
                Using dragBrush As New SolidBrush(Color.FromArgb(100, Color.CornflowerBlue))
                    gfx.FillRectangle(dragBrush, xx, yy, ww, hh)
                End Using
            End If

        End If

    End Sub


    ''' <summary>
    ''' OriginPoint is unchanged, and both conversions use Height, so the bottom-left drawing point
    ''' stays put while the height changes.
    ''' </summary>
    Private Sub CadControl_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Invalidate()

    End Sub

    ''' <summary>
    ''' In pan mode no cursor event is raised, and the repaint waits for the timer.
    ''' </summary>
    Private Sub CadControl_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        currentCoord = screenCoordToAbs(e.Location)
        If mode = ScreenMode.Normal Then
            RaiseEvent OnCursorPositionChanged(currentCoord)
            If ShowDragBox Then
                Invalidate()
            Else
                If SnapEnabled Then Snaps(New Vector3D(currentCoord.X, currentCoord.Y, 0))
            End If
        ElseIf mode = ScreenMode.Pan Then
            ' The new origin is the start origin shifted by the press point minus the current
            ' point, in drawing units. currentCoord was converted with the origin from the
            ' previous move. For a first move with origin (0,0), a press at (10,10) and a cursor
            ' now at (8,10), the origin becomes (2,0).
            OriginPoint.X = (oldBottomLeft.X + initialPanPoint.X) - currentCoord.X
            OriginPoint.Y = (oldBottomLeft.Y + initialPanPoint.Y) - currentCoord.Y

            ' Repaint is deferred to upd, so rapid moves collapse into one paint per 100 ms tick.
            PendingInvalidate = True
        End If

    End Sub

    ''' <summary>
    ''' Uses currentCoord from the last mouse move, not e.Location.
    ''' </summary>
    Private Sub CadControl_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        Dim clickPoint As New Vector3D(currentCoord.X, currentCoord.Y, 0)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If SelectEnabled Then
                If ptQueue.pointQueue > 0 Then
                    ptQueue.addPoint(clickPoint, Me)
                Else
                    ' A snapped item takes priority. This path returns without calling Invalidate.
                    If SnappedItem IsNot Nothing Then
                        SnappedItem.Selected = Not (SnappedItem.Selected)

                        Exit Sub

                    End If

                    Dim clickedItem As CadControlDrawableItem = Nothing
                    ' The threshold is in pixels: distance in drawing units times zoom. At zoom 4,
                    ' an item 1 unit away (4 px) qualifies and one 2 units away (8 px) does not.
                    ' Each hit lowers the threshold, so the nearest item wins.
                    Dim selectionDistance As Single = 5.0F
                    For Each d In DrawnItems
                        Dim dist As Single = CSng(d.DistanceFromPoint(clickPoint) * zoom)
                        If dist < selectionDistance Then
                            clickedItem = d
                            selectionDistance = dist
                        End If
                    Next
                    If clickedItem IsNot Nothing Then
                        clickedItem.Selected = Not (clickedItem.Selected)
                    End If


                    Invalidate()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Middle button starts a pan from the current point and origin. Left button with selection
    ''' enabled anchors a drag box at currentCoord.
    ''' </summary>
    Private Sub CADcontrol_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Middle Then
            Cursor = System.Windows.Forms.Cursors.SizeAll
            initialPanPoint = currentCoord
            oldBottomLeft = OriginPoint
            mode = ScreenMode.Pan
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            If SelectEnabled Then
                DragStartPoint = currentCoord
                ShowDragBox = True
                Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing the middle button restores the Cross cursor and ends panning.
    ''' </summary>
    Private Sub CADcontrol_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Middle Then
            Cursor = System.Windows.Forms.Cursors.Cross
            mode = ScreenMode.Normal
        ElseIf e.Button = Windows.Forms.MouseButtons.Left And ShowDragBox Then
            ShowDragBox = False
            ' This runs on every left release that ends a box started with selection on, including
            ' a plain click with no drag.
            ActivateDragBoxSelections()
        End If
    End Sub
    ''' <summary>
    ''' Toggles rather than sets, so a selected item inside the box becomes unselected. Hidden items
    ''' are skipped.
    ''' </summary>
    Private Sub ActivateDragBoxSelections()
        Dim ptA As Vector2D = DragStartPoint
        Dim ptB As Vector2D = currentCoord
        For Each d In DrawnItems
            If d.Visible Then
                If d.SelectionRectangleIntersects(ptA, ptB) Then _
                 d.Selected = Not (d.Selected)
            End If

        Next
        Invalidate()
    End Sub
    ''' <summary>
    ''' The cursor's drawing point stays under the cursor while zoom doubles or halves. Starting
    ''' from 1, zoom stays between 1/128 and 256. ZoomExtents can set a value that is not a power of
    ''' two, for example 200, which can still double once to 400.
    ''' </summary>
    Protected Sub CadControl_OnMouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        If e.Delta > 0 And zoom < 256.0# Then
            'zoom in a factor of 2
            centeredZoom(e.Location, CSng(zoom * 2.0#))

        ElseIf e.Delta < 0 And zoom > 1 / 128 Then
            'zoom out a factor of 2
            centeredZoom(e.Location, CSng(zoom / 2.0#))
        End If
    End Sub

    ''' <summary>
    ''' The Z coordinate is dropped.
    ''' </summary>
    Public Function absCoordToScreen(p As Vector3D) As Point
        Return absCoordToScreen(New Vector2D(p.X, p.Y))
    End Function
    ''' <summary>
    ''' Y is flipped because drawing Y grows upward and screen Y grows downward. Height-1 puts
    ''' OriginPoint on the bottom row. With Height 101, zoom 2 and origin (0,0), the point (10,5)
    ''' maps to (20, -10+100) = (20,90). CInt rounds halves to even.
    ''' </summary>
    Public Function absCoordToScreen(p As Vector2D) As Point
        Dim result As New Point

        result.X = CInt((p.X - OriginPoint.X) * zoom)
        result.Y = CInt((-((p.Y - OriginPoint.Y) * zoom)) + Me.Height - 1)

        Return result
    End Function

    ''' <summary>
    ''' The inverse of absCoordToScreen without rounding: pixel (20,90) returns to (10, (100-90)/2)
    ''' = (10,5).
    ''' </summary>
    Public Function screenCoordToAbs(pt As Point) As Vector2D
        Dim xx As Double
        Dim yy As Double
        xx = (pt.X / zoom) + OriginPoint.X
        yy = ((Me.Height - 1 - pt.Y) / zoom) + OriginPoint.Y
        Return New Vector2D(xx, yy)
    End Function

    ''' <summary>
    ''' Clears every item's DrawSnapBox, finds the visible item whose GetClosestPoint lies nearest
    ''' to pt, and keeps it only if it is within 15 pixels.
    ''' </summary>
    Private Sub Snaps(pt As Vector3D)
        Dim closestObj As CadControlDrawableItem = Nothing
        Dim closestPoint As Vector3D = Nothing
        ' Int32.MaxValue works as "no candidate yet"; it stays above the 15-pixel limit even at
        ' zoom 1/128.
        Dim closestpoint_d As Double = Int32.MaxValue

        For Each d In DrawnItems
            d.DrawSnapBox = Nothing
            If d.Visible Then
                If TypeOf (d) Is CadPoint Then
                    If Not (SnapPoints) Then Continue For
                ElseIf TypeOf (d) Is Line Or TypeOf (d) Is Polyline Or TypeOf (d) Is Polygon Then
                    If Not (SnapLines) Then Continue For
                End If

                If Not TypeOf (d) Is CadText Then
                    Dim cp As Vector3D = d.GetClosestPoint(pt, New Vector3D(0, 0, 0))
                    ' A block with no children has no closest point.
                    If cp Is Nothing Then Continue For
                    Dim dist As Double = (cp - pt).Magnitude
                    If dist < closestpoint_d Then
                        closestObj = d
                        closestpoint_d = dist
                        closestPoint = cp
                    End If
                End If

            End If
        Next
        ' The limit is in pixels: at zoom 2, a nearest point 10 units away (20 px) is rejected.
        If closestpoint_d * zoom > 15 Then closestObj = Nothing
        ' Repaints only when a snap is lost or one is found; with nothing snapped before or now,
        ' no repaint happens.
        If SnappedItem IsNot Nothing And closestObj Is Nothing Then
            SnappedItem = Nothing
            Invalidate()

            Exit Sub
        End If
        If closestObj IsNot Nothing Then

            closestObj.DrawSnapBox = closestPoint
            SnappedItem = closestObj
            Invalidate()
        End If

    End Sub
    ''' <summary>
    ''' Fits every visible item into the view with a 2% margin per side plus 25 pixels of slack, and
    ''' centres it.
    ''' </summary>
    Public Sub ZoomExtents()
        Dim b As New Bounds()


        For Each d In DrawnItems
            If d.Visible Then d.AddToBounds(b)
        Next
        ' If MinX is still above MaxX after the loop, the view is left unchanged.
        If b.MinX > b.MaxX Then Exit Sub

        ' A 100-unit-wide extent gains 2 units on each side, giving 104.
        Dim x_2per As Double = (b.MaxX - b.MinX) * 0.02
        Dim y_2per As Double = (b.MaxY - b.MinY) * 0.02
        b.MinX -= x_2per : b.MaxX += x_2per : b.MinY -= y_2per : b.MaxY += y_2per

        ' A single point has zero size on both axes, so a fixed zoom of 16 is used instead of
        ' fitting.
        If b.MinX = b.MaxX And b.MinY = b.MaxY Then
            zoom = 16
        Else
            zoom = b.getZoomLevel(Width - 25, Me.Height - 25)
        End If
        ' The centre is rounded to whole drawing units by CInt.
        Dim centerpoint As New Point(CInt(((b.MinX + b.MaxX) / 2)), CInt(((b.MinY + b.MaxY) / 2)))
        Dim cpscreen As New Point(CInt(Width / 2), CInt(Me.Height / 2))

        ' Solves screenCoordToAbs for the origin so the centre lands on the middle pixel. Centre
        ' (50,20), width 200, height 101 and zoom 2 give cpscreen (100,50) and origin (50-50,
        ' 20-(100-50)/2) = (0,-5).
        OriginPoint.X = centerpoint.X - (cpscreen.X / zoom)
        OriginPoint.Y = centerpoint.Y - ((Me.Height - 1 - cpscreen.Y) / zoom)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Passes the middle pixel. centeredZoom anchors currentCoord there, not the drawing point that
    ''' was previously at the centre.
    ''' </summary>
    Public Sub zoomToLevel(z As Single)
        Dim center As New Point(CInt(Width / 2), CInt(Me.Height / 2))
        centeredZoom(center, z)

    End Sub


    ''' <summary>
    ''' handles a change in zoom level with the pt coord staying centered
    ''' </summary>
    Private Sub centeredZoom(pt As Point, z As Single)
        ' Solves for the origin so that currentCoord maps to pixel pt at the new zoom.
        ' currentCoord (10,10), pt (40,60), Height 101 and zoom 4 give origin (10-10, 10-40/4) =
        ' (0,0).
        Dim abspt As Vector2D = currentCoord

        zoom = z

        Dim origin As New Vector2D
        origin.X = abspt.X - (pt.X / zoom)
        origin.Y = abspt.Y - ((Me.Height - 1 - pt.Y) / zoom)
        OriginPoint = origin
        Invalidate()
    End Sub


    ''' <summary>
    ''' The scroll delta in pixels becomes drawing units: a change of 20 at zoom 4 moves the origin
    ''' 5 units.
    ''' </summary>
    Private Sub CadControl_Scroll(sender As Object, e As ScrollEventArgs) Handles Me.Scroll
        Dim changeVal As Integer = e.NewValue - e.OldValue
        If e.ScrollOrientation = ScrollOrientation.VerticalScroll Then
            OriginPoint.Y += changeVal / zoom
        Else
            OriginPoint.X += changeVal / zoom
        End If
        Invalidate()
    End Sub


    ''' <summary>
    ''' Visual Basic events can only be raised inside the declaring class, so outside code raises
    ''' OnLayerCollectionChanged through this method.
    ''' </summary>
    Public Sub RaiseLayerChangeEvent()
        RaiseEvent OnLayerCollectionChanged()
    End Sub

    ''' <summary>
    ''' Returns the visible area in drawing units, with Y as the bottom edge: width 200 and height
    ''' 100 at zoom 2 give 100 by 50.
    ''' </summary>
    Public Function getViewport() As RectangleF
        Return New RectangleF(CSng(OriginPoint.X), CSng(OriginPoint.Y), CSng(Width / zoom), CSng(Height / zoom))
    End Function

    ''' <summary>
    ''' Middle double click also passes through the middle down and up pan handlers before zooming
    ''' to extents.
    ''' </summary>
    Private Sub CadControl_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Middle Then
            ZoomExtents()
        End If
    End Sub


    Private timer As Timers.Timer

    Private PendingInvalidate As Boolean

    ''' <summary>
    ''' Runs on the control's thread and turns any number of pan moves since the last tick into one
    ''' Invalidate.
    ''' </summary>
    Sub upd(source As Object, e As System.Timers.ElapsedEventArgs)
        If PendingInvalidate Then
            Invalidate()
            PendingInvalidate = False
        End If
    End Sub

    ''' <summary>
    ''' Appends to the existing layers and items without clearing them, does nothing for a Nothing
    ''' document, and does not repaint.
    ''' </summary>
    Public Sub DrawDxf(file As netDxf.DxfDocument)
        Dim toVector3D = Function(p As netDxf.Vector3) New Vector3D(p.X, p.Y, p.Z)
        ' Lightweight polyline vertices are 2D, so Z comes from the polyline's Elevation.
        Dim toVector3DAtElevation = Function(p As netDxf.Vector2, elv As Double) New Vector3D(p.X, p.Y, elv)

        If file IsNot Nothing Then
            For Each dxfLayer As netDxf.Tables.Layer In file.Layers
                layers.Add(New Layer(dxfLayer.Name, dxfLayer.Color.ToColor()))
            Next

            For Each dxfLine As netDxf.Entities.Line In file.Lines
                Dim cadLine As New Line(toVector3D(dxfLine.StartPoint), toVector3D(dxfLine.EndPoint), dxfLine.Layer.Name)
                ' The colour is overridden only for entities not set to ByLayer; otherwise
                ' ColorByLayer and Color stay as the constructor left them.
                If Not dxfLine.Color.Equals(netDxf.AciColor.ByLayer) Then
                    cadLine.ColorByLayer = False
                    cadLine.Color = dxfLine.Color.ToColor()
                End If
                DrawnItems.Add(cadLine)
            Next

            For Each dxfPolyline As netDxf.Entities.Polyline In file.Polylines
                Dim polyPoints As New List(Of Vector3D)
                For Each vtx As netDxf.Entities.PolylineVertex In dxfPolyline.Vertexes
                    polyPoints.Add(toVector3D(vtx.Location))
                Next
                ' Closed polylines become Polygon items and open ones become Polyline items; the
                ' same rule applies below and inside blocks.
                If dxfPolyline.IsClosed Then
                    Dim cadPolygon As New Polygon(polyPoints, dxfPolyline.Layer.Name)
                    If Not dxfPolyline.Color.Equals(netDxf.AciColor.ByLayer) Then
                        cadPolygon.ColorByLayer = False
                        cadPolygon.Color = dxfPolyline.Color.ToColor()
                    End If
                    DrawnItems.Add(cadPolygon)
                Else
                    Dim cadPolyline As New Polyline(polyPoints, dxfPolyline.Layer.Name)
                    If Not dxfPolyline.Color.Equals(netDxf.AciColor.ByLayer) Then
                        cadPolyline.ColorByLayer = False
                        cadPolyline.Color = dxfPolyline.Color.ToColor()
                    End If
                    DrawnItems.Add(cadPolyline)
                End If
            Next

            For Each dxfLwPolyline As netDxf.Entities.LwPolyline In file.LwPolylines
                Dim lwPoints As New List(Of Vector3D)
                For Each lwVtx As netDxf.Entities.LwPolylineVertex In dxfLwPolyline.Vertexes
                    lwPoints.Add(toVector3DAtElevation(lwVtx.Location, dxfLwPolyline.Elevation))
                Next
                If dxfLwPolyline.IsClosed Then
                    Dim cadPolygon As New Polygon(lwPoints, dxfLwPolyline.Layer.Name)
                    If Not dxfLwPolyline.Color.Equals(netDxf.AciColor.ByLayer) Then
                        cadPolygon.ColorByLayer = False
                        cadPolygon.Color = dxfLwPolyline.Color.ToColor()
                    End If
                    DrawnItems.Add(cadPolygon)
                Else
                    Dim cadPolyline As New Polyline(lwPoints, dxfLwPolyline.Layer.Name)
                    If Not dxfLwPolyline.Color.Equals(netDxf.AciColor.ByLayer) Then
                        cadPolyline.ColorByLayer = False
                        cadPolyline.Color = dxfLwPolyline.Color.ToColor()
                    End If
                    DrawnItems.Add(cadPolyline)
                End If
            Next

            For Each dxfText As netDxf.Entities.Text In file.Texts
                ' The font family is the style font name cut at its first dot, so "arial.ttf"
                ' becomes "arial". The text height becomes the font size.
                Dim cadTxt As New CadText(toVector3D(dxfText.Position), dxfText.Value, CSng(dxfText.Rotation), New Font(dxfText.Style.FontName.Split("."c)(0), CSng(dxfText.Height)), dxfText.Alignment, dxfText.Layer.ToString())
                DrawnItems.Add(cadTxt)
            Next

            For Each dxfEllipse As netDxf.Entities.Ellipse In file.Ellipses
                Dim cadEllipse As New Ellipse(toVector3D(dxfEllipse.Center), dxfEllipse.MajorAxis, dxfEllipse.MinorAxis, dxfEllipse.Layer.Name)
                If Not dxfEllipse.Color.Equals(netDxf.AciColor.ByLayer) Then
                    cadEllipse.ColorByLayer = False
                    cadEllipse.Color = dxfEllipse.Color.ToColor()
                End If
                DrawnItems.Add(cadEllipse)
            Next

            For Each dxfCircle As netDxf.Entities.Circle In file.Circles
                ' A circle becomes an Ellipse with both axes set to the diameter: radius 3 gives 6
                ' and 6.
                Dim cadCircle As New Ellipse(toVector3D(dxfCircle.Center), dxfCircle.Radius * 2, dxfCircle.Radius * 2, dxfCircle.Layer.Name)
                If Not dxfCircle.Color.Equals(netDxf.AciColor.ByLayer) Then
                    cadCircle.ColorByLayer = False
                    cadCircle.Color = dxfCircle.Color.ToColor()
                End If
                DrawnItems.Add(cadCircle)
            Next

            For Each dxfPoint As netDxf.Entities.Point In file.Points
                DrawnItems.Add(New CadPoint(dxfPoint.Layer.ToString(), dxfPoint.Location.X, dxfPoint.Location.Y, dxfPoint.Location.Z))
            Next

            For Each dxfInsert As netDxf.Entities.Insert In file.Inserts
                ' The block is placed at the insert position and starts with an empty child array;
                ' children are then added to lstDrawnItems.
                Dim blk As New Block(dxfInsert.Layer.Name, toVector3D(dxfInsert.Position), New CadControlDrawableItem() {})

                For Each attrItem In dxfInsert.Attributes
                    Dim attr As netDxf.Entities.Attribute = attrItem.Value
                    ' Attribute positions are stored relative to the insert by subtracting its
                    ' position, and the full style font name is used, unlike top-level text.
                    Dim attrText As New CadText(toVector3D(attr.Position) - toVector3D(dxfInsert.Position), CStr(attr.Value), CSng(attr.Rotation), New Font(attr.Style.FontName, CSng(attr.Height)), attr.Alignment, attr.Layer.ToString())
                    blk.lstDrawnItems.Add(attrText)
                Next

                ' Block entities keep their own coordinates and get no colour override. Entity
                ' types not listed in the Select Case are skipped.
                For Each ent As netDxf.Entities.EntityObject In dxfInsert.Block.Entities
                    Select Case ent.Type
                        Case netDxf.Entities.EntityType.MText
                            Dim dxfMText As netDxf.Entities.MText = DirectCast(ent, netDxf.Entities.MText)
                            Dim mtextItem As New CadText(toVector3D(dxfMText.Position), dxfMText.Value, CSng(dxfMText.Rotation), New Font(dxfMText.Style.FontName, CSng(dxfMText.Height)), dxfMText.AttachmentPoint, dxfMText.Layer.ToString())
                            blk.lstDrawnItems.Add(mtextItem)
                        Case netDxf.Entities.EntityType.Polyline
                            Dim blkPolyline As netDxf.Entities.Polyline = DirectCast(ent, netDxf.Entities.Polyline)
                            Dim blkPolyPoints As New List(Of Vector3D)
                            For Each blkVtx As netDxf.Entities.PolylineVertex In blkPolyline.Vertexes
                                blkPolyPoints.Add(toVector3D(blkVtx.Location))
                            Next
                            If blkPolyline.IsClosed Then
                                Dim blkPolygonItem As New Polygon(blkPolyPoints, blkPolyline.Layer.Name)
                                blk.lstDrawnItems.Add(blkPolygonItem)
                            Else
                                Dim blkPolylineItem As New Polyline(blkPolyPoints, blkPolyline.Layer.Name)
                                blk.lstDrawnItems.Add(blkPolylineItem)
                            End If
                        Case netDxf.Entities.EntityType.Line
                            Dim blkLine As netDxf.Entities.Line = DirectCast(ent, netDxf.Entities.Line)
                            blk.lstDrawnItems.Add(New Line(toVector3D(blkLine.StartPoint), toVector3D(blkLine.EndPoint), blkLine.Layer.Name))
                        Case netDxf.Entities.EntityType.Ellipse
                            Dim blkEllipse As netDxf.Entities.Ellipse = DirectCast(ent, netDxf.Entities.Ellipse)
                            Dim blkEllipseItem As New Ellipse(toVector3D(blkEllipse.Center), blkEllipse.MajorAxis, blkEllipse.MinorAxis, blkEllipse.Layer.Name)
                            blk.lstDrawnItems.Add(blkEllipseItem)
                        Case netDxf.Entities.EntityType.Circle
                            Dim blkCircle As netDxf.Entities.Circle = DirectCast(ent, netDxf.Entities.Circle)
                            Dim blkCircleItem As New Ellipse(toVector3D(blkCircle.Center), blkCircle.Radius * 2, blkCircle.Radius * 2, blkCircle.Layer.Name)
                            blk.lstDrawnItems.Add(blkCircleItem)
                        Case netDxf.Entities.EntityType.LightWeightPolyline
                            Dim blkLwPolyline As netDxf.Entities.LwPolyline = DirectCast(ent, netDxf.Entities.LwPolyline)
                            Dim blkLwPoints As New List(Of Vector3D)
                            For Each blkLwVtx As netDxf.Entities.LwPolylineVertex In blkLwPolyline.Vertexes
                                blkLwPoints.Add(toVector3DAtElevation(blkLwVtx.Location, blkLwPolyline.Elevation))
                            Next
                            If blkLwPolyline.IsClosed Then
                                Dim blkLwPolygonItem As New Polygon(blkLwPoints, blkLwPolyline.Layer.Name)
                                blk.lstDrawnItems.Add(blkLwPolygonItem)
                            Else
                                Dim blkLwPolylineItem As New Polyline(blkLwPoints, blkLwPolyline.Layer.Name)
                                blk.lstDrawnItems.Add(blkLwPolylineItem)
                            End If
                        Case netDxf.Entities.EntityType.Point
                            Dim blkPoint As netDxf.Entities.Point = DirectCast(ent, netDxf.Entities.Point)
                            blk.lstDrawnItems.Add(New CadPoint(blkPoint.Layer.ToString(), blkPoint.Location.X, blkPoint.Location.Y, blkPoint.Location.Z))
                    End Select
                Next
                ' Added even when it has no children; Snaps skips items whose closest point is
                ' Nothing.
                DrawnItems.Add(blk)
            Next
        End If
    End Sub
End Class
