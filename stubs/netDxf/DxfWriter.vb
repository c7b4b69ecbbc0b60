' Stand-in for the netDxf package (no registry here serves it): writes a DxfDocument as ASCII or
' binary DXF, with the header, the layer and style tables, the blocks and the entities.
Imports System.Globalization
Imports netDxf.Entities
Imports netDxf.Tables

Friend Class DxfWriter
    Private ReadOnly text As IO.StreamWriter
    Private ReadOnly binary As IO.BinaryWriter

    Private Sub New(ByVal stream As IO.Stream, ByVal isBinary As Boolean)
        If isBinary Then
            binary = New IO.BinaryWriter(stream)
            binary.Write(System.Text.Encoding.ASCII.GetBytes("AutoCAD Binary DXF" & vbCrLf & ChrW(26) & ChrW(0)))
        Else
            text = New IO.StreamWriter(stream, New System.Text.UTF8Encoding(False))
        End If
    End Sub

    ''' <summary>
    ''' Writes one group: in binary, a 2-byte code and a value of the code's type.
    ''' </summary>
    Private Sub W(ByVal code As Integer, ByVal value As Object)
        If binary Is Nothing Then
            text.WriteLine(code.ToString().PadLeft(3))
            text.WriteLine(If(TypeOf value Is Double, CDbl(value).ToString("R", CultureInfo.InvariantCulture), CStr(value)))
            Return
        End If
        binary.Write(CShort(code))
        If (code >= 10 And code <= 59) Or (code >= 210 And code <= 239) Then
            binary.Write(CDbl(value))
        ElseIf (code >= 60 And code <= 79) Or (code >= 170 And code <= 179) Then
            binary.Write(CShort(value))
        ElseIf code >= 90 And code <= 99 Then
            binary.Write(CInt(value))
        Else
            binary.Write(System.Text.Encoding.UTF8.GetBytes(CStr(value) & ChrW(0)))
        End If
    End Sub

    Private Sub WritePoint(ByVal code As Integer, ByVal p As Vector3)
        W(code, p.X)
        W(code + 10, p.Y)
        W(code + 20, p.Z)
    End Sub

    Public Shared Sub Write(ByVal doc As DxfDocument, ByVal stream As IO.Stream, ByVal isBinary As Boolean)
        Dim w As New DxfWriter(stream, isBinary)
        w.WriteDocument(doc)
        If isBinary Then w.binary.Flush() Else w.text.Flush()
    End Sub

    Private Sub WriteDocument(ByVal doc As DxfDocument)
        ' Blocks, layers and styles in use, each once, in the order first met.
        Dim blocks = doc.Inserts.Select(Function(i) i.Block).GroupBy(Function(b) b.Name).Select(Function(g) g.First()).ToList()
        Dim all = doc.Entities.Concat(blocks.SelectMany(Function(b) b.Entities)).ToList()
        Dim texts = all.OfType(Of Text)().Concat(doc.Inserts.SelectMany(Function(i) i.Attributes.Values)).ToList()
        Dim layers = doc.Layers.Concat(all.Select(Function(e) e.Layer)).Concat(texts.Select(Function(t) t.Layer)).
            GroupBy(Function(l) l.Name.ToUpperInvariant()).Select(Function(g) g.First()).ToList()
        Dim styles = {New TextStyle("Standard")}.Concat(texts.Select(Function(t) t.Style)).Concat(all.OfType(Of MText)().Select(Function(t) t.Style)).
            GroupBy(Function(s) s.Name.ToUpperInvariant()).Select(Function(g) g.Last()).ToList()

        ' Only $ACADVER goes into the header, and no record carries a handle. netDxf writes the
        ' full header, handles, and the CLASSES and OBJECTS sections.
        W(0, "SECTION")
        W(2, "HEADER")
        W(9, "$ACADVER")
        W(1, If(doc.Version = Header.DxfVersion.AutoCad2004, "AC1018", "AC1015"))
        W(0, "ENDSEC")

        W(0, "SECTION")
        W(2, "TABLES")
        W(0, "TABLE")
        W(2, "LAYER")
        W(70, layers.Count)
        For Each l In layers
            W(0, "LAYER")
            W(2, l.Name)
            W(70, 0)
            ' Each layer is written with its colour only. netDxf also writes its linetype and
            ' lineweight.
            W(62, l.Color.Index)
        Next
        W(0, "ENDTAB")
        W(0, "TABLE")
        W(2, "STYLE")
        W(70, styles.Count)
        For Each s In styles
            W(0, "STYLE")
            W(2, s.Name)
            W(70, 0)
            W(40, 0.0)
            W(41, 1.0)
            W(3, s.FontName)
        Next
        W(0, "ENDTAB")
        W(0, "ENDSEC")

        W(0, "SECTION")
        W(2, "BLOCKS")
        For Each b In blocks
            W(0, "BLOCK")
            W(8, "0")
            W(2, b.Name)
            W(70, 0)
            WritePoint(10, New Vector3())
            W(3, b.Name)
            For Each e In b.Entities
                WriteEntity(e)
            Next
            W(0, "ENDBLK")
            W(8, "0")
        Next
        W(0, "ENDSEC")

        W(0, "SECTION")
        W(2, "ENTITIES")
        For Each e In doc.Entities
            WriteEntity(e)
        Next
        W(0, "ENDSEC")
        W(0, "EOF")
    End Sub

    ''' <summary>
    ''' Writes an entity's common groups, then its own subclass marker (group 100), which readers of
    ''' AC1015 and later expect after the AcDbEntity one.
    ''' </summary>
    Private Sub Start(ByVal kind As String, ByVal e As EntityObject, ByVal subclass As String)
        StartRecord(kind, e.Layer)
        If Not e.Color.Equals(AciColor.ByLayer) Then W(62, e.Color.Index)
        If e.LineTypeScale <> 1 Then W(48, e.LineTypeScale)
        W(100, subclass)
    End Sub

    ''' <summary>
    ''' Writes an entity's kind, its layer, its AcDbEntity marker and the markers that follow.
    ''' </summary>
    Private Sub StartRecord(ByVal kind As String, ByVal layer As Layer, ParamArray subclasses As String())
        W(0, kind)
        W(8, layer.Name)
        W(100, "AcDbEntity")
        For Each s In subclasses
            W(100, s)
        Next
    End Sub

    Private Sub WriteEntity(ByVal e As EntityObject)
        Select Case e.Type
            Case EntityType.Line
                Dim line = CType(e, Line)
                Start("LINE", e, "AcDbLine")
                WritePoint(10, line.StartPoint)
                WritePoint(11, line.EndPoint)
            Case EntityType.Polyline
                Dim poly = CType(e, Polyline)
                ' Vertices off the XY plane make it a 3D polyline (flag 8, vertex flag 32).
                Dim is3D = poly.Vertexes.Any(Function(v) v.Location.Z <> 0)
                Start("POLYLINE", e, If(is3D, "AcDb3dPolyline", "AcDb2dPolyline"))
                W(66, 1)
                WritePoint(10, New Vector3())
                W(70, If(poly.IsClosed, 1, 0) + If(is3D, 8, 0))
                For Each v In poly.Vertexes
                    StartRecord("VERTEX", e.Layer, "AcDbVertex", If(is3D, "AcDb3dPolylineVertex", "AcDb2dVertex"))
                    WritePoint(10, v.Location)
                    W(70, If(is3D, 32, 0))
                Next
                StartRecord("SEQEND", e.Layer)
            Case EntityType.LightWeightPolyline
                Dim poly = CType(e, LwPolyline)
                Start("LWPOLYLINE", e, "AcDbPolyline")
                W(90, poly.Vertexes.Count)
                W(70, If(poly.IsClosed, 1, 0))
                W(38, poly.Elevation)
                For Each v In poly.Vertexes
                    W(10, v.Location.X)
                    ' Only X and Y are written for each vertex, with no bulge. netDxf writes each
                    ' vertex's bulge too.
                    W(20, v.Location.Y)
                Next
            Case EntityType.Text
                Start("TEXT", e, "AcDbText")
                WriteText(CType(e, Text), 73, "AcDbText")
            Case EntityType.MText
                Dim mtext = CType(e, MText)
                Dim a = CInt(mtext.AttachmentPoint)
                Start("MTEXT", e, "AcDbMText")
                WritePoint(10, mtext.Position)
                W(40, mtext.Height)
                W(50, mtext.Rotation)
                W(7, mtext.Style.Name)
                W(71, (3 - Math.Max(a \ 10, 1)) * 3 + Math.Min(a Mod 10, 2) + 1)
                W(1, mtext.Value)
            Case EntityType.Circle
                Dim circle = CType(e, Circle)
                Start("CIRCLE", e, "AcDbCircle")
                WritePoint(10, circle.Center)
                W(40, circle.Radius)
            Case EntityType.Ellipse
                Dim ellipse = CType(e, Ellipse)
                Dim axis = ellipse.MajorAxisDirection
                Start("ELLIPSE", e, "AcDbEllipse")
                WritePoint(10, ellipse.Center)
                WritePoint(11, New Vector3(axis.X * ellipse.MajorAxis / 2, axis.Y * ellipse.MajorAxis / 2, axis.Z * ellipse.MajorAxis / 2))
                W(40, ellipse.MinorAxis / ellipse.MajorAxis)
                W(41, 0.0)
                ' Parameters 0 to 2π are always written, so every ellipse is saved whole. netDxf
                ' writes the ellipse's own start and end angles.
                W(42, 2 * Math.PI)
            Case EntityType.Point
                Start("POINT", e, "AcDbPoint")
                WritePoint(10, CType(e, Point).Location)
            Case EntityType.Insert
                Dim ins = CType(e, Insert)
                Start("INSERT", e, "AcDbBlockReference")
                If ins.Attributes.Count > 0 Then W(66, 1)
                W(2, ins.Block.Name)
                ' Only the position is written, with no scale or rotation groups, unlike netDxf's
                ' Insert.
                WritePoint(10, ins.Position)
                If ins.Attributes.Count = 0 Then Return
                For Each attr In ins.Attributes.Values
                    Start("ATTRIB", attr, "AcDbText")
                    WriteText(attr, 74, "AcDbAttribute")
                    W(2, attr.Tag)
                    W(70, 0)
                Next
                StartRecord("SEQEND", e.Layer)
        End Select
    End Sub

    ''' <summary>
    ''' Writes a TEXT's or ATTRIB's own groups; vertical is the group of its vertical justification,
    ''' which follows the subclass marker second.
    ''' </summary>
    Private Sub WriteText(ByVal txt As Text, ByVal vertical As Integer, ByVal second As String)
        Dim a = CInt(txt.Alignment)
        WritePoint(10, txt.Position)
        W(40, txt.Height)
        W(1, txt.Value)
        W(50, txt.Rotation)
        W(7, txt.Style.Name)
        W(72, a Mod 10)
        If a <> 0 Then WritePoint(11, txt.Position)
        W(100, second)
        W(vertical, a \ 10)
    End Sub
End Class
