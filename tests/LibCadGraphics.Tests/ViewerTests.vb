''' <summary>
''' DXFViewerControl, DrawDxf and DXFfile: loading, showing and writing DXF drawings.
''' </summary>
Public Class ViewerTests
    Private Shared Function Kinds(ByVal v As DXFViewerControl) As String()
        ' The type names of the drawn items, in list order.
        Return v.CadControl1.DrawnItems.Select(Function(i) i.GetType().Name).ToArray()
    End Function

    ''' <summary>
    ''' Each item's kind and extent, to compare two drawings.
    ''' </summary>
    Private Shared Function Describe(ByVal v As DXFViewerControl) As String()
        ' Each item adds its extent to a fresh Bounds, so the extents of different items never
        ' mix.
        Return v.CadControl1.DrawnItems.Select(Function(i)
                                                   Dim b As New Bounds()
                                                   i.AddToBounds(b)
                                                   Return String.Format("{0} {1} {2} {3} {4}", i.GetType().Name, b.MinX, b.MinY, b.MaxX, b.MaxY)
                                               End Function).ToArray()
    End Function

    <Fact>
    Public Sub LoadDxfFromFile_ShowsEveryEntityFittedInItsColours()
        Dim v = ShownSample()
        Dim items = v.CadControl1.DrawnItems
        ' The sample gives nine items in file order. The block comes last, holding its own
        ' children.
        Assert.Equal({"Line", "Line", "Polyline", "Polygon", "CadText", "Ellipse", "Ellipse", "CadPoint", "Block"}, Kinds(v))
        Dim open = CType(items(2), Polyline)
        ' The open polyline has its own colour, blue, rather than taking its layer's colour.
        Assert.False(open.ColorByLayer)
        Assert.Equal(Color.Blue.ToArgb(), open.Color.ToArgb())
        Assert.Equal({24.0, 12.0}, {CType(items(5), Ellipse).XAxis, CType(items(5), Ellipse).YAxis})
        Assert.Equal(16.0, CType(items(6), Ellipse).YAxis)
        Dim blk = CType(items(8), Block)
        Assert.Equal(3, blk.lstDrawnItems.Count)
        Dim attr = Assert.Single(blk.lstDrawnItems.OfType(Of CadText)())
        ' The attribute's position, 0 and −5, is stored relative to the block.
        Assert.Equal({"A1", "0", "-5"}, {attr.Text, CStr(attr.Location.X), CStr(attr.Location.Y)})
        Dim vp = v.CadControl1.getViewport()
        ' Loading fits the view around the sample's 100 × 60 extent.
        Assert.True(vp.Left <= 0 And vp.Right >= 100 And vp.Top <= 0 And vp.Bottom >= 60, vp.ToString())
        ' The wall along the X axis is painted in its layer's red, text and all drawn without fault.
        Dim p = Screen(v.CadControl1, 50, 0)
        Dim px = Painted(v.CadControl1).GetPixel(p.X, p.Y)
        Assert.True(px.R > 60 And px.G < 30 And px.B < 30, px.ToString())
    End Sub

    <Fact>
    Public Sub LoadDXFFromString_AddsTheDrawing_AndNothingForOtherText()
        Dim v = Shown(New DXFViewerControl())
        ' Loading from a string adds the same nine items as loading the file.
        v.LoadDXFFromString(IO.File.ReadAllText("sample.dxf"))
        Assert.Equal(9, v.CadControl1.DrawnItems.Count)
        v.LoadDXFFromString("")
        ' Empty or non-DXF text adds nothing and does not clear what is shown, so the count stays
        ' at nine.
        v.LoadDXFFromString("no drawing" & vbLf & "here" & vbLf)
        Assert.Equal(9, v.CadControl1.DrawnItems.Count)
    End Sub

    <Fact>
    Public Sub Clear_RemovesTheShownDrawing()
        Dim v = ShownSample()
        v.Clear()
        Assert.Empty(v.CadControl1.DrawnItems)
    End Sub

    <Fact>
    Public Sub ExportDxf_WritesTheLoadedDrawingLoadably()
        Dim v = ShownSample()
        Dim path = TempDxf()
        v.ExportDxf(path)
        Dim again = Shown(New DXFViewerControl())
        again.LoadDxfFromFile(path)
        ' Writing and reading again keeps each item's kind and bounds, in the same order.
        Assert.Equal(Describe(v), Describe(again))
        Assert.Equal("A1", again.CadControl1.DrawnItems.OfType(Of Block)().Single().lstDrawnItems.OfType(Of CadText)().Single().Text)
        ' The polyline's own colour survives the round trip.
        Assert.Equal(Color.Blue.ToArgb(), again.CadControl1.DrawnItems.OfType(Of Polyline)().Single().Color.ToArgb())
    End Sub

    <Fact>
    Public Sub ExportDrawnData_WritesBinaryDxfOfTheDrawnItemsOnTheirLayers()
        Dim v = ShownSample()
        Dim path = TempDxf()
        v.ExportDrawnData(path)
        ' Checks the 22-byte sentinel of a binary DXF file: the title text, CR LF, character 26
        ' and a null.
        Assert.Equal("AutoCAD Binary DXF" & vbCrLf & ChrW(26) & ChrW(0), Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(path), 0, 22))
        Dim groups = BinaryGroups(path)
        Dim start = groups.FindIndex(Function(g) Equals(g.Value, "ENTITIES"))
        ' Each entity is named by its group-0 type, with the group after it taken as its layer.
        ' VERTEX and SEQEND are left out because they belong to polylines.
        Dim entities = Enumerable.Range(start, groups.Count - start).
            Where(Function(i) groups(i).Key = 0 And Not {"VERTEX", "SEQEND", "ENDSEC", "EOF"}.Contains(CStr(groups(i).Value))).
            Select(Function(i) groups(i).Value & " " & groups(i + 1).Value)
        ' Eight entities are written. The block that the sample draws does not appear among them.
        Assert.Equal({"LINE WALLS", "LINE WALLS", "POLYLINE NOTES", "POLYLINE WALLS", "TEXT NOTES", "ELLIPSE NOTES", "ELLIPSE WALLS", "POINT WALLS"}, entities)
        ' The open polyline stays open, the polygon is closed.
        Dim flags = Enumerable.Range(start, groups.Count - start).Where(Function(i) Equals(groups(i).Value, "POLYLINE")).
            Select(Function(i) CInt(groups.Skip(i).First(Function(g) g.Key = 70).Value))
        Assert.Equal({0, 1}, flags)
        ' The layer table keeps the layer colours: NOTES is green, colour 3.
        Dim notes = groups.FindIndex(Function(g) g.Key = 2 And Equals(g.Value, "NOTES"))
        ' In the layer table the group two after the name NOTES holds the colour, which must be 3.
        Assert.Equal(3, CInt(groups(notes + 2).Value))
    End Sub

    <Fact>
    Public Sub SmoothingMode_TurnsAntiAliasingOnAndOff()
        Dim v = Shown(New DXFViewerControl())
        Dim doc As New netDxf.DxfDocument()
        ' The slope of 37/100 gives a slanted edge, where anti-aliasing must blend pixels.
        doc.AddEntity(New netDxf.Entities.Line(New netDxf.Vector3(0, 0, 0), New netDxf.Vector3(100, 37, 0)))
        v.CadControl1.DrawDxf(doc)
        v.CadControl1.ZoomExtents()
        Dim colours = Function() As Integer
                          Dim bmp = Painted(v.CadControl1)
                          Dim seen As New HashSet(Of Integer)
                          For x = 0 To bmp.Width - 1
                              For y = 0 To bmp.Height - 1
                                  seen.Add(bmp.GetPixel(x, y).ToArgb())
                              Next
                          Next
                          Return seen.Count
                      End Function
        v.SmoothingMode = Drawing2D.SmoothingMode.None
        ' Without smoothing only the background and the line's colour appear.
        Assert.Equal(2, colours())
        v.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Assert.True(colours() > 2)
    End Sub

    <Fact>
    Public Sub DrawDxf_DrawsACallersDocumentWithItsLayers()
        Dim c = Shown(New CadControl())
        Dim doc As New netDxf.DxfDocument()
        Dim roads As New netDxf.Tables.Layer("Roads") With {.Color = netDxf.AciColor.Blue}
        doc.Layers.Add(roads)
        doc.AddEntity(New netDxf.Entities.Circle With {.Center = New netDxf.Vector3(5, 5, 0), .Radius = 2, .Layer = roads, .Color = netDxf.AciColor.Yellow})
        doc.AddEntity(New netDxf.Entities.Point(1, 2, 0) With {.Layer = roads})
        c.DrawDxf(doc)
        ' Passing Nothing adds nothing and leaves the drawn document in place.
        c.DrawDxf(Nothing)
        Assert.Equal(Color.Blue.ToArgb(), c.layers.GetLayer("roads").LayerColor.ToArgb())
        Dim circle = Assert.Single(c.DrawnItems.OfType(Of Ellipse)())
        ' A circle becomes an Ellipse whose XAxis is the diameter: radius 2 gives 4.
        Assert.Equal({4.0, 5.0}, {circle.XAxis, circle.Location.X})
        Assert.Equal(Color.Yellow.ToArgb(), circle.Color.ToArgb())
        ' The item keeps the layer name in its original case, while the layer list holds it in
        ' upper case.
        Assert.Equal("Roads", Assert.Single(c.DrawnItems.OfType(Of CadPoint)()).ItemLayer)
    End Sub

    <Fact>
    Public Sub DXFfile_WritesADrawingThatTheViewerLoads()
        Dim path = TempDxf()
        Dim f As New DXFfile(path)
        f.AddPoint(1, 2, 3, "GL")
        f.AddLine(0, 0, 0, 10, 0, 0, "SEWER", 2.5)
        ' The trailing flags make this polyline load as a closed Polygon that keeps each vertex's
        ' Z of 1, 2 and 3.
        f.AddPolyline(New List(Of Double()) From {New Double() {0, 0, 1}, New Double() {5, 5, 2}, New Double() {10, 0, 3}}, "MANHOLE", True, False, True)
        ' The 7 becomes the Z of every vertex of the loaded polyline.
        f.AddLWPolyline(New List(Of Double()) From {New Double() {0, 0}, New Double() {4, 0}}, "REMARK", 7)
        f.AddLWPolyline({20.0, 0, 24, 0, 24, 4}, "TICKS", closed:=True)
        f.addText("hello", 3, 4, 2.5, 0, "BLOCK_TEXT", 1, 2)
        f.WriteFile()
        Dim v = Shown(New DXFViewerControl())
        v.LoadDxfFromFile(path)
        ' Items load in an order other than the order they were added: the point added first comes
        ' last.
        Assert.Equal({"Line", "Polygon", "Polyline", "Polygon", "CadText", "CadPoint"}, Kinds(v))
        Dim items = v.CadControl1.DrawnItems
        Assert.Equal({1.0, 2.0, 3.0}, CType(items(1), Polygon).Points.Select(Function(p) p.Z))
        Assert.Equal(7.0, CType(items(2), Polyline).Points(1).Z)
        Dim txt = CType(items(4), CadText)
        Assert.Equal({"hello", "MiddleCenter", "3", "4"}, {txt.Text, txt.TextAlign.ToString(), CStr(txt.Location.X), CStr(txt.Location.Y)})
        Assert.Equal("GL", items(5).ItemLayer)
        Assert.Equal(Color.Lime.ToArgb(), v.CadControl1.layers.GetLayer("GL").LayerColor.ToArgb())
        ' Looking up an unknown name gives back layer "0".
        Assert.Equal("0", f.FindLayer("NO SUCH LAYER").Name)
        Dim temp As New DXFfile()
        ' A DXFfile made without a path still writes to a generated .dxf file that exists
        ' afterwards.
        temp.WriteFile()
        Assert.True(temp.FileName.EndsWith(".dxf") And IO.File.Exists(temp.FileName))
    End Sub

    <Fact>
    Public Sub Load_ReadsJustifiedText_BlockMText_Elevation_ByLayerColour_AndLayersMissingFromTheTable()
        ' Hand-written DXF text. The TEXT's justification codes 72 and 73 place it at its 11/21
        ' point, 7,8. Its layer Extra is not in any table. Colour 256 and elevation 38 apply to
        ' the LWPOLYLINE. The block's MTEXT joins its group-3 and group-1 parts.
        Dim dxf = String.Join(vbLf, {"0", "SECTION", "2", "ENTITIES",
            "0", "TEXT", "8", "Extra", "10", "0", "20", "0", "40", "2", "1", "mid", "72", "1", "73", "2", "11", "7", "21", "8",
            "0", "LWPOLYLINE", "8", "0", "62", "256", "38", "4", "70", "0", "10", "0", "20", "0", "10", "5", "20", "0",
            "0", "INSERT", "8", "0", "2", "B", "10", "10", "20", "10", "0", "ENDSEC",
            "0", "SECTION", "2", "BLOCKS", "0", "BLOCK", "2", "B",
            "0", "MTEXT", "8", "0", "10", "1", "20", "2", "40", "3", "71", "5", "3", "long ", "1", "note", "0", "ENDBLK", "0", "ENDSEC", "0", "EOF"})
        Dim v = Shown(New DXFViewerControl())
        v.LoadDXFFromString(dxf)
        Dim items = v.CadControl1.DrawnItems
        Dim txt = items.OfType(Of CadText)().Single()
        Assert.Equal({"MiddleCenter", "7", "8"}, {txt.TextAlign.ToString(), CStr(txt.Location.X), CStr(txt.Location.Y)})
        ' A layer used by an entity but missing from the table is created under its upper-case
        ' name.
        Assert.Contains("EXTRA", v.CadControl1.layers.GetLayerNameList())
        Dim poly = items.OfType(Of Polyline)().Single()
        Assert.True(poly.ColorByLayer)
        ' The elevation of 4 becomes each vertex's Z.
        Assert.Equal(4.0, poly.Points(0).Z)
        Dim note = CType(items.OfType(Of Block)().Single().lstDrawnItems.Single(), CadText)
        ' The MTEXT parts join as "long note", and its X of 1 stays relative to the block.
        Assert.Equal({"long note", "MiddleCenter", "1"}, {note.Text, note.TextAlign.ToString(), CStr(note.Location.X)})
    End Sub
End Class
