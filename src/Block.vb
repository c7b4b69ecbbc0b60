''' <summary>
''' Groups child items that hold block-local coordinates and places them at Location. Bounds,
''' drawing, snapping and rectangle selection each pass through the children and apply Location on
''' the way: bounds and selection use only its X and Y, while drawing passes the full vector.
''' GetClosestPoint also records which child gave the nearest point. DistanceFromPoint does not look
''' at the children.
''' </summary>
Class Block
    Inherits CadControlDrawableItem
    Public lstDrawnItems As List(Of CadControlDrawableItem)
    Public Location As Vector3D
    ''' <summary>
    ''' Position in lstDrawnItems of the child that gave the nearest point in the latest
    ''' GetClosestPoint call. It stays -1 until such a call finds a point. If one item appears
    ''' twice, IndexOf gives its first position.
    ''' </summary>
    Private closestIndex As Integer = -1
    Public Sub New(layer As String, itemLocation As Vector3D, ParamArray itms As CadControlDrawableItem())
        Me.Location = itemLocation
        ItemLayer = layer
        Me.lstDrawnItems = New List(Of CadControlDrawableItem)
        For Each item In itms
            lstDrawnItems.Add(item)
        Next
    End Sub
    Public Overrides Sub AddToBounds(ByRef b As Bounds)
        ' The children are gathered into a fresh Bounds so that the shift below moves only them
        ' and not what b already holds.
        Dim bound = New Bounds()
        For Each itm In lstDrawnItems
            itm.AddToBounds(bound)
        Next
        ' This moves the children's box by Location's X and Y only. Location's Z does not affect
        ' the bounds.
        bound.Translate(New Vector2D(Location.X, Location.Y))
        b.AddBoundary(bound)
    End Sub
    Public Overrides Sub Draw(ctrl As CadControl, g As System.Drawing.Graphics, Optional translation As Vector3D = Nothing)
        If translation Is Nothing Then translation = New Vector3D(0, 0, 0)
        For Each itm In lstDrawnItems
            ' Each child is drawn offset by Location and by the translation this block is drawn
            ' with.
            itm.Draw(ctrl, g, Location + translation)
        Next
        If Me.DrawSnapBox IsNot Nothing Then
            Dim pt = ctrl.absCoordToScreen(DrawSnapBox)
            g.DrawRectangle(SnapBoxPen, pt.X - 6, pt.Y - 6, 12, 12)
        End If
    End Sub
    Friend Overrides Function GetClosestPoint(pt As Vector3D, offset As Vector3D) As Vector3D
        ' With no children, the loop never runs and Nothing is returned.
        Dim retPt As Vector3D = Nothing
        Dim dist = Double.PositiveInfinity
        For Each itm In Me.lstDrawnItems
            Dim p = itm.GetClosestPoint(pt, New Vector3D(Me.Location.X, Me.Location.Y, 0) + offset)
            ' The comparison is strictly less-than, so when two children are equally near, the
            ' earlier one is kept.
            If ((p - pt).Magnitude < dist) Then
                dist = (p - pt).Magnitude
                retPt = p
                closestIndex = lstDrawnItems.IndexOf(itm)
            End If
        Next
        Return retPt
    End Function
    ''' <summary>
    ''' The distance is measured to the block's insertion point only, not to any child geometry.
    ''' </summary>
    Friend Overrides Function DistanceFromPoint(pt As Vector3D) As Single
        Return (Location - pt).Magnitude
    End Function
    Friend Overrides Function SelectionRectangleIntersects(pt1 As Vector2D, pt2 As Vector2D) As Boolean
        ' Children hold block-local coordinates, so the rectangle is moved into them.
        Dim shift As New Vector2D(Location.X, Location.Y)
        For Each itm In lstDrawnItems
            If itm.SelectionRectangleIntersects(pt1 - shift, pt2 - shift) Then Return True
        Next
        Return False
    End Function
End Class
