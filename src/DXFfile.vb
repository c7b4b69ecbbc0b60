' Builds a DXF drawing in memory with netDxf and writes it to disk. The constructor picks the
' target path and creates a document preloaded with ten named, coloured layers. Each Add method
' then turns plain coordinates into one entity (point, line, polyline, lightweight polyline or
' text), attaches it to a layer looked up by name through FindLayer, and appends it to the
' document. Nothing reaches disk until WriteFile saves everything added so far to FileName.
Imports netDxf
Imports netDxf.Tables
Imports netDxf.Entities


Public Class DXFfile

    ''' <summary>
    ''' Target path for WriteFile; it is public, so callers may change it at any time before saving.
    ''' </summary>
    Public FileName As String
    ''' <summary>
    ''' The in-memory document that every Add method appends to and WriteFile saves.
    ''' </summary>
    Private dxffile As DxfDocument

    Public Sub New(Optional ByVal fname As String = "")

        If fname = "" Then
            ' A random name in the temporary folder; no file is made until WriteFile.
            FileName = System.IO.Path.Combine(System.IO.Path.GetTempPath, System.IO.Path.GetRandomFileName + ".dxf")
        Else
            FileName = fname
        End If
        ' The document must exist before AddTables runs, because AddTables adds its layers to it.
        dxffile = New DxfDocument
        AddTables()
    End Sub

    ''' <summary>
    ''' Returns the document layer whose name equals the argument. An unknown name falls back to the
    ''' first layer in the collection rather than failing, so a misspelt layer silently lands on
    ''' that layer.
    ''' </summary>
    Public Function FindLayer(ByVal name As String) As Tables.Layer
        If dxffile Is Nothing Then
            Return Nothing
        Else
            ' With no layers there is nothing to fall back on, so callers get Nothing as the
            ' entity's layer.
            If dxffile.Layers.Count = 0 Then
                Return Nothing
            Else
                For Each layer In dxffile.Layers
                    If name = layer.Name Then
                        Return layer
                    End If
                Next
                Return dxffile.Layers.First
            End If
        End If
    End Function

    Public Sub AddPoint(ByVal x As Double, ByVal y As Double, ByVal z As Double, Optional ByVal Layer As String = "0")
        Dim dxfobject As New netDxf.Entities.Point(x, y, z)
        dxfobject.Layer = FindLayer(Layer)
        dxffile.AddEntity(dxfobject)
    End Sub

    Public Sub AddLine(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, Optional ByVal Layer As String = "0", Optional ByVal lineTypeScale As Double = 0.0)
        Dim dxfObject As netDxf.Entities.Line
        Dim tmpPt1 As New netDxf.Vector3(x1, y1, z1)
        Dim tmpPt2 As New netDxf.Vector3(x2, y2, z2)
        dxfobject = New netDxf.Entities.Line(tmpPt1, tmpPt2)

        ' A scale of 0.0, the default, means "not given", so the entity keeps the library's own
        ' line type scale.
        If Not IsNothing(lineTypeScale) And Not lineTypeScale = 0.0 Then
            dxfobject.LineTypeScale = lineTypeScale
        End If

        dxfobject.Layer = FindLayer(Layer)

        dxffile.AddEntity(dxfobject)
    End Sub

    Public Sub AddLine(ByVal fromPt As Double(), ByVal toPt As Double(), Optional ByVal Layer As String = "0", Optional ByVal lineTypeScale As Double = 0.0)
        ' Each array must hold at least three values, read as X, Y, Z; extra values are ignored.
        AddLine(fromPt(0), fromPt(1), fromPt(2), toPt(0), toPt(1), toPt(2), Layer, lineTypeScale)
    End Sub

    Public Sub AddPolyline(ByVal points As List(Of Double()), Optional ByVal Layer As String = "0", Optional ByVal closed As Boolean = False, Optional ByVal bulged As Boolean = False, Optional ByVal _3D As Boolean = False)
        Dim vertexes As New List(Of PolylineVertex)
        For Each point In points
            Dim vertex As New PolylineVertex
            ' When _3D is False, only the first two values of each point are read and Z is forced
            ' to 0, so two-element points are enough. When it is True, each point needs three
            ' values.
            If _3D Then
                vertex.Location = New Vector3(point(0), point(1), point(2))
            Else
                vertex.Location = New Vector3(point(0), point(1), 0)
            End If
            vertexes.Add(vertex)
        Next

        Dim dxfobject As New netDxf.Entities.Polyline(vertexes, False)
        ' Closing is set after construction, so the closed argument alone decides whether the last
        ' vertex joins the first.
        dxfobject.IsClosed = closed

        dxfobject.Layer = FindLayer(Layer)

        dxffile.AddEntity(dxfobject)

    End Sub

    Public Sub AddLWPolyline(ByVal points As List(Of Double()), Optional ByVal Layer As String = "0", Optional ByVal elevation As Double = 0.0, Optional ByVal closed As Boolean = False, Optional ByVal bulged As Boolean = False, Optional ByVal lineTypeScale As Double = 0.0)
        Dim vertexes As New List(Of LwPolylineVertex)
        For Each point In points
            Dim vertex As New LwPolylineVertex
            ' Lightweight polylines are planar: only X and Y of each point are used, and height
            ' comes from the elevation argument instead.
            vertex.Location = New Vector2(point(0), point(1))

            vertexes.Add(vertex)
        Next

        Dim dxfobject As New netDxf.Entities.LwPolyline(vertexes, False)
        dxfobject.IsClosed = closed

        dxfobject.Layer = FindLayer(Layer)
        dxfobject.Elevation = elevation
        ' Zero again means "keep the library default", as in AddLine.
        If Not IsNothing(lineTypeScale) And Not lineTypeScale = 0.0 Then
            dxfobject.LineTypeScale = lineTypeScale
        End If


        dxffile.AddEntity(dxfobject)

    End Sub

    Public Sub AddLWPolyline(ByVal coords As Double(), Optional ByVal Layer As String = "0", Optional ByVal elevation As Double = 0.0, Optional ByVal closed As Boolean = False, Optional ByVal lineTypeScale As Double = 0.0)
        Dim vertexes As New List(Of LwPolylineVertex)

        ' The coords array is a flat list of X, Y pairs, so it must hold an even number of values.
        ' For example, {0, 0, 10, 5} gives i = 0 and i = 2, producing vertices (0,0) and (10,5).
        For i As Integer = 0 To coords.Count - 1 Step 2
            Dim vertex As New LwPolylineVertex
            vertex.Location = New Vector2(coords(i), coords(i + 1))
            vertexes.Add(vertex)
        Next


        Dim dxfobject As New netDxf.Entities.LwPolyline(vertexes, False)
        dxfobject.IsClosed = closed

        dxfobject.Layer = FindLayer(Layer)
        dxfobject.Elevation = elevation
        If Not IsNothing(lineTypeScale) And Not lineTypeScale = 0.0 Then
            dxfobject.LineTypeScale = lineTypeScale
        End If

        dxffile.AddEntity(dxfobject)

    End Sub

    Public Sub addText(ByVal text As String, ByVal x As Double, ByVal y As Double,
                       ByVal height As Double, Optional ByVal rotation As Double = 0.0,
                       Optional ByVal Layer As String = "0",
                       Optional ByVal horzAlignment As Integer = 0,
                       Optional ByVal vertAlignment As Integer = 0)

        Dim dxfobject As New netDxf.Entities.Text(text, New Vector2(x, y), height)
        ' horzAlignment 0, 1 and 2 pick left, centre and right, and vertAlignment 0 to 3 then
        ' picks baseline, bottom, middle or top. For example, horz 1 with vert 2 gives
        ' MiddleCenter. Values 3 to 5 ignore vertAlignment, and any other value leaves the Text
        ' constructor's default alignment.
        If horzAlignment = 0 Then
            Select Case vertAlignment
                Case 0
                    dxfobject.Alignment = TextAlignment.BaselineLeft
                Case 1
                    dxfobject.Alignment = TextAlignment.BottomLeft
                Case 2
                    dxfobject.Alignment = TextAlignment.MiddleLeft
                Case 3
                    dxfobject.Alignment = TextAlignment.TopLeft
            End Select
        ElseIf horzAlignment = 1 Then
            Select Case vertAlignment
                Case 0
                    dxfobject.Alignment = TextAlignment.BaselineCenter
                Case 1
                    dxfobject.Alignment = TextAlignment.BottomCenter
                Case 2
                    dxfobject.Alignment = TextAlignment.MiddleCenter
                Case 3
                    dxfobject.Alignment = TextAlignment.TopCenter
            End Select
        ElseIf horzAlignment = 2 Then
            Select Case vertAlignment
                Case 0
                    dxfobject.Alignment = TextAlignment.BaselineRight
                Case 1
                    dxfobject.Alignment = TextAlignment.BottomRight
                Case 2
                    dxfobject.Alignment = TextAlignment.MiddleRight
                Case 3
                    dxfobject.Alignment = TextAlignment.TopRight
            End Select
        ElseIf horzAlignment = 3 Then
            dxfobject.Alignment = TextAlignment.Aligned
        ElseIf horzAlignment = 4 Then
            dxfobject.Alignment = TextAlignment.Middle
        ElseIf horzAlignment = 5 Then
            dxfobject.Alignment = TextAlignment.Fit
        End If


        dxfobject.Rotation = rotation
        dxfobject.Layer = FindLayer(Layer)
        ' A new style object named ROMANS is created for every text entity rather than shared
        ' between them.
        dxfobject.Style = New netDxf.Tables.TextStyle("ROMANS")
        dxffile.AddEntity(dxfobject)

    End Sub

    ''' <summary>
    ''' Registers the ten named layers with their ACI colours. The names must match the strings
    ''' callers pass as Layer, or FindLayer falls back as described above.
    ''' </summary>
    Private Sub AddTables()
        Dim layers As New List(Of Tables.Layer)
        layers.Add(New Tables.Layer("0"))
        layers(0).Color = AciColor.Default
        layers.Add(New Tables.Layer("BLOCK_TEXT"))
        layers(1).Color = AciColor.Yellow
        layers.Add(New Tables.Layer("GL"))
        layers(2).Color = AciColor.Green
        layers.Add(New Tables.Layer("MANHOLE"))
        layers(3).Color = AciColor.Magenta
        layers.Add(New Tables.Layer("MANHOLE_COV"))
        layers(4).Color = AciColor.Green
        layers.Add(New Tables.Layer("REMARK"))
        layers(5).Color = AciColor.Blue
        layers.Add(New Tables.Layer("SCALE_LINE"))
        layers(6).Color = AciColor.Cyan
        layers.Add(New Tables.Layer("SCALE_TEXT"))
        layers(7).Color = AciColor.Cyan
        layers.Add(New Tables.Layer("SEWER"))
        layers(8).Color = AciColor.Blue
        layers.Add(New Tables.Layer("TICKS"))
        layers(9).Color = AciColor.Cyan

        For Each layer In layers
            dxffile.Layers.Add(layer)
        Next

    End Sub


    Public Sub WriteFile()
        ' Writes every entity added so far. Without a constructor argument, the file lands at the
        ' random temporary path chosen in New.
        dxffile.Save(FileName, False)

    End Sub
End Class
