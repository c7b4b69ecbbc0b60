' Stand-in for the netDxf package (no registry here serves it): reads ASCII DXF, from R12 to
' current versions, into a DxfDocument. Sections, entities and group codes that LibCadGraphics
' does not use are skipped.
Imports System.Globalization
Imports netDxf.Entities
Imports netDxf.Tables

Friend Class DxfReader
    ''' <summary>
    ''' One record: a group 0 and the groups up to the next one.
    ''' </summary>
    Private Class Record
        Public Kind As String
        Public Groups As New List(Of KeyValuePair(Of Integer, String))

        Public Function Has(ByVal code As Integer) As Boolean
            Return Groups.Any(Function(g) g.Key = code)
        End Function

        Public Function Str(ByVal code As Integer, Optional ByVal fallback As String = "") As String
            For Each g In Groups
                If g.Key = code Then Return g.Value
            Next
            Return fallback
        End Function

        Public Function Num(ByVal code As Integer, Optional ByVal fallback As Double = 0) As Double
            Return ToDouble(Str(code, fallback.ToString(CultureInfo.InvariantCulture)))
        End Function

        Public Function Pt(ByVal code As Integer) As Vector3
            Return New Vector3(Num(code), Num(code + 10), Num(code + 20))
        End Function
    End Class

    Private ReadOnly doc As New DxfDocument()
    Private ReadOnly styles As New Dictionary(Of String, TextStyle)(StringComparer.OrdinalIgnoreCase)

    Private Shared Function ToDouble(ByVal s As String) As Double
        Dim d As Double
        Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d)
        Return d
    End Function

    Public Shared Function Read(ByVal stream As IO.Stream) As DxfDocument
        Dim records As New List(Of Record)
        ' Only text DXF is read. A binary file's first line is not an integer code, so no records
        ' are built and Nothing is returned. netDxf, by contrast, also loads binary DXF.
        Using r As New IO.StreamReader(stream, System.Text.Encoding.UTF8)
            Do
                Dim codeLine = r.ReadLine()
                Dim value = r.ReadLine()
                Dim code As Integer
                If value Is Nothing OrElse Not Integer.TryParse(codeLine.Trim(), code) Then Exit Do
                ' Text values keep their spaces; names and numbers are trimmed.
                If code <> 1 And code <> 3 Then value = value.Trim()
                If code = 0 Then
                    records.Add(New Record With {.Kind = value})
                ElseIf records.Count > 0 Then
                    records.Last().Groups.Add(New KeyValuePair(Of Integer, String)(code, value))
                End If
            Loop
        End Using
        If Not records.Any(Function(rec) rec.Kind = "SECTION") Then Return Nothing
        Return New DxfReader().Build(records)
    End Function

    Private Function Build(ByVal records As List(Of Record)) As DxfDocument
        Dim section = ""
        Dim blocks As New Dictionary(Of String, Blocks.Block)(StringComparer.OrdinalIgnoreCase)
        Dim block As Blocks.Block = Nothing
        Dim polyline As Polyline = Nothing
        Dim insert As Insert = Nothing
        Dim inserts As New List(Of Insert)
        For Each rec In records
            Select Case rec.Kind
                Case "SECTION"
                    section = rec.Str(2)
                Case "ENDSEC"
                    section = ""
                Case "LAYER"
                    ' The absolute value turns a negative colour, which marks a layer as off, into
                    ' a positive one, so every layer reads as on. netDxf keeps that state as the
                    ' layer's visibility.
                    If section = "TABLES" Then GetLayer(rec.Str(2)).Color = New AciColor(CShort(Math.Abs(rec.Num(62, 7))))
                Case "STYLE"
                    If section = "TABLES" And rec.Str(3).Trim() <> "" Then GetStyle(rec.Str(2)).FontName = rec.Str(3).Trim()
                Case "BLOCK"
                    block = New Blocks.Block(rec.Str(2))
                    blocks(block.Name) = block
                Case "ENDBLK"
                    block = Nothing
                Case "VERTEX"
                    If polyline IsNot Nothing Then polyline.Vertexes.Add(New PolylineVertex With {.Location = rec.Pt(10)})
                Case "ATTRIB"
                    If insert IsNot Nothing Then
                        Dim attr = ReadText(New Attribute(rec.Str(2)), rec, 74)
                        insert.Attributes(attr.Tag) = attr
                    End If
                Case "SEQEND"
                    polyline = Nothing
                    insert = Nothing
                Case Else
                    If section <> "ENTITIES" And block Is Nothing Then Continue For
                    Dim entity = ReadEntity(rec)
                    If entity Is Nothing Then Continue For
                    If block IsNot Nothing Then block.Entities.Add(entity) Else doc.AddEntity(entity)
                    polyline = TryCast(entity, Polyline)
                    insert = If(rec.Num(66) = 1, TryCast(entity, Insert), Nothing)
                    If TypeOf entity Is Insert Then inserts.Add(CType(entity, Insert))
            End Select
        Next
        ' An insert may come before its block; one whose block is missing keeps an empty block.
        For Each ins In inserts
            If blocks.ContainsKey(ins.Block.Name) Then ins.Block = blocks(ins.Block.Name)
        Next
        Return doc
    End Function

    Private Function ReadEntity(ByVal rec As Record) As EntityObject
        Dim entity As EntityObject
        Select Case rec.Kind
            Case "LINE"
                entity = New Line(rec.Pt(10), rec.Pt(11))
            Case "POLYLINE"
                entity = New Polyline(New List(Of PolylineVertex), (CInt(rec.Num(70)) And 1) = 1)
            Case "LWPOLYLINE"
                Dim vertexes As New List(Of LwPolylineVertex)
                For Each g In rec.Groups
                    ' Vertex bulges (group 42) are not read, so arc segments come in as straight
                    ' ones. netDxf keeps a Bulge on each vertex.
                    If g.Key = 10 Then vertexes.Add(New LwPolylineVertex With {.Location = New Vector2(ToDouble(g.Value), 0)})
                    If g.Key = 20 And vertexes.Count > 0 Then vertexes.Last().Location = New Vector2(vertexes.Last().Location.X, ToDouble(g.Value))
                Next
                entity = New LwPolyline(vertexes, (CInt(rec.Num(70)) And 1) = 1) With {.Elevation = rec.Num(38)}
            Case "TEXT"
                entity = ReadText(New Text("", New Vector3(), 1, Nothing), rec, 73)
            Case "MTEXT"
                ' Long texts come in chunks of group 3 before the last, group 1.
                Dim chunks = rec.Groups.Where(Function(g) g.Key = 3).Select(Function(g) g.Value)
                Dim n = CInt(rec.Num(71, 1)) - 1
                entity = New MText With {.Position = rec.Pt(10), .Value = String.Concat(chunks) & rec.Str(1), .Height = rec.Num(40),
                    .Rotation = rec.Num(50), .Style = GetStyle(rec.Str(7, "Standard")), .AttachmentPoint = CType((3 - n \ 3) * 10 + n Mod 3, TextAlignment)}
            Case "CIRCLE"
                entity = New Circle With {.Center = rec.Pt(10), .Radius = rec.Num(40)}
            Case "ELLIPSE"
                Dim axis = rec.Pt(11)
                Dim major = 2 * Math.Sqrt(axis.X ^ 2 + axis.Y ^ 2 + axis.Z ^ 2)
                ' The start and end parameters (groups 41 and 42) are ignored, so an elliptical
                ' arc comes in as a whole ellipse. netDxf keeps them as the ellipse's start and
                ' end angles.
                entity = New Ellipse With {.Center = rec.Pt(10), .MajorAxis = major, .MinorAxis = major * rec.Num(40, 1),
                    .MajorAxisDirection = New Vector3(2 * axis.X / major, 2 * axis.Y / major, 2 * axis.Z / major)}
            Case "POINT"
                entity = New Point With {.Location = rec.Pt(10)}
            Case "INSERT"
                ' Scale (groups 41 to 43) and rotation (group 50) are not read. netDxf's Insert
                ' keeps both.
                entity = New Insert(New Blocks.Block(rec.Str(2))) With {.Position = rec.Pt(10)}
            Case Else
                Return Nothing
        End Select
        entity.Layer = GetLayer(rec.Str(8, "0"))
        If rec.Has(62) Then entity.Color = New AciColor(CShort(rec.Num(62)))
        entity.LineTypeScale = rec.Num(48, 1)
        Return entity
    End Function

    ''' <summary>
    ''' Fills a TEXT or ATTRIB; vertical is the group of its vertical justification.
    ''' </summary>
    Private Function ReadText(Of T As Text)(ByVal txt As T, ByVal rec As Record, ByVal vertical As Integer) As T
        Dim h = CInt(rec.Num(72))
        txt.Alignment = CType(If(h > 2, h, h + 10 * CInt(rec.Num(vertical))), TextAlignment)
        ' A justified text sits on its second point, where one is given.
        txt.Position = If(txt.Alignment <> TextAlignment.BaselineLeft And rec.Has(11), rec.Pt(11), rec.Pt(10))
        txt.Value = rec.Str(1)
        txt.Height = rec.Num(40)
        txt.Rotation = rec.Num(50)
        txt.Style = GetStyle(rec.Str(7, "Standard"))
        txt.Layer = GetLayer(rec.Str(8, "0"))
        Return txt
    End Function

    ''' <summary>
    ''' The table's layer of that name, added when the table lacks it.
    ''' </summary>
    Private Function GetLayer(ByVal name As String) As Layer
        Dim layer = doc.Layers.FirstOrDefault(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
        If layer Is Nothing Then
            layer = New Layer(name)
            doc.Layers.Add(layer)
        End If
        Return layer
    End Function

    Private Function GetStyle(ByVal name As String) As TextStyle
        If Not styles.ContainsKey(name) Then styles(name) = New TextStyle(name)
        Return styles(name)
    End Function
End Class
