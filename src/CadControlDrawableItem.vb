''' <summary>
''' Base for drawable CAD items. It holds visibility, selection, free-form text attributes and the
''' layer name. Each subclass must supply drawing, bounds growth, distance, snap point and
''' selection-rectangle tests.
''' </summary>
Friend MustInherit Class CadControlDrawableItem

    Protected Const DEFAULT_PEN_WIDTH As Single = 1

    Public Property Visible() As Boolean = True
    Public Property Selected() As Boolean = False
    Public Attributes As New System.Collections.Generic.Dictionary(Of String, String)

    Public MustOverride Sub Draw(ByVal ctrl As CadControl, ByVal g As System.Drawing.Graphics, Optional ByVal translation As Vector3D = Nothing)
    Public MustOverride Sub AddToBounds(ByRef b As Bounds)
    Friend MustOverride Function DistanceFromPoint(ByVal pt As Vector3D) As Single
    Friend MustOverride Function GetClosestPoint(ByVal pt As Vector3D, ByVal offset As Vector3D) As Vector3D
    Friend MustOverride Function SelectionRectangleIntersects(ByVal pt1 As Vector2D, ByVal pt2 As Vector2D) As Boolean

    ''' <summary>
    ''' When set, Line and Polygon draw a 12-pixel square around this point's screen position with
    ''' SnapBoxPen.
    ''' </summary>
    Public Property DrawSnapBox() As Vector3D = Nothing
    Public Property ItemLayer() As String
    Protected Shared SnapBoxPen As New Pen(Brushes.Brown, 3)

End Class
