''' <summary>
''' Gathers the points that a CadControl asks the user to click and hands them, in click order,
''' to the caller's target once the last one comes in.
''' </summary>
Public Class PointInputQueue
    Public Delegate Sub PointTarget(ByVal points As List(Of Vector3D))

    ''' <summary>
    ''' When set, a click counts only near a plotted CadPoint, and gives that point's location.
    ''' </summary>
    Public plottedPointsOnly As Boolean = False
    ''' <summary>
    ''' How many points are still wanted; 0 when no request is open.
    ''' </summary>
    Public pointQueue As Integer = 0
    Private target As PointTarget
    Private points As New List(Of Vector3D)

    Public Sub startQueue(ByVal count As Integer, ByVal tgt As PointTarget)
        points = New List(Of Vector3D)
        pointQueue = count
        target = tgt
    End Sub

    Public Sub addPoint(ByVal pt As Vector3D, ByVal ctrl As CadControl)
        If plottedPointsOnly Then
            ' The nearest visible point within the 5-pixel pick radius of click selection.
            Dim nearest As CadPoint = Nothing
            Dim selectionDistance As Single = 5.0F
            For Each d In ctrl.DrawnItems
                If TypeOf d Is CadPoint AndAlso d.Visible Then
                    Dim dist As Single = CSng(d.DistanceFromPoint(pt) * ctrl.zoom)
                    If dist < selectionDistance Then
                        nearest = CType(d, CadPoint)
                        selectionDistance = dist
                    End If
                End If
            Next
            If nearest Is Nothing Then Exit Sub
            pt = nearest.Location
        End If
        points.Add(pt)
        pointQueue -= 1
        If pointQueue = 0 Then target(points)
    End Sub
End Class
