' Wraps a CadControl to load, show and save DXF drawings through netDxf. Loading reads text from a
' file or string, turns it into a UTF-8 memory stream for DxfDocument.Load, keeps the parsed
' document in DXFFile, draws it and zooms to extents. ExportDxf writes that kept document back
' out, while ExportDrawnData builds a new document from the control's current layers and items.
' The menu handlers zoom by a factor of two, and the control's cursor events are passed on to the
' viewer's own event.
Imports netDxf
Imports System.IO
Public Class DXFViewerControl
    Public Event OnCursorPositionChanged(pt As Vector2D)
    ''' <summary>
    ''' This is set only by LoadDXFFromString and stays Nothing until a drawing has been loaded.
    ''' ExportDxf and the export menu item both depend on it.
    ''' </summary>
    Private DXFFile As DxfDocument
    Public Sub LoadDxfFromFile(filename As String)
        ' StreamReader decodes as UTF-8 by default, which matches the UTF-8 encoding that
        ' LoadDXFFromString applies when it turns the text back into bytes.
        Dim r = New StreamReader(filename)

        Dim data = r.ReadToEnd

        r.Close()

        LoadDXFFromString(data)
    End Sub

    Public Property SmoothingMode As Drawing2D.SmoothingMode
        Get
            Return CadControl1.SmoothingMode
        End Get
        Set(value As Drawing2D.SmoothingMode)
            CadControl1.SmoothingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Only the displayed items are removed. DXFFile is kept, so ExportDxf still writes the last
    ''' loaded drawing.
    ''' </summary>
    Public Sub Clear()
        CadControl1.DrawnItems.Clear()
        CadControl1.Invalidate()
    End Sub

    Public Sub LoadDXFFromString(ByVal data As String)
        ' DxfDocument.Load reads from a stream, so the text is turned back into bytes in memory.
        Dim sdata = System.Text.Encoding.UTF8.GetBytes(data)
        Dim m = New MemoryStream(sdata)
        DXFFile = DxfDocument.Load(m)
        CadControl1.DrawDxf(DXFFile)
        ' Zooming runs after DrawDxf has filled the control with the new drawing.
        Me.CadControl1.ZoomExtents()
        m.Close()
    End Sub

    Public Sub ExportDrawnData(filename As String)
        ' A new document is built here instead of reusing DXFFile, so the export reflects what the
        ' control currently holds.
        Dim doc As New DxfDocument(netDxf.Header.DxfVersion.AutoCad2004)

        Dim translatePt As Func(Of LibCadGraphics.Vector3D, netDxf.Vector3) = Function(p As LibCadGraphics.Vector3D)
                                                                                  Return New netDxf.Vector3(p.X, p.Y, p.Z)
                                                                              End Function
        ' Returns the layer whose name matches regardless of case, as the control's layers do; falls
        ' back to the first layer when none matches, and returns Nothing when the document has none.
        Dim translateLayer As Func(Of String, netDxf.Tables.Layer) = Function(name As String)
                                                                         If doc Is Nothing Then Return Nothing
                                                                         If doc.Layers.Count = 0 Then Return Nothing
                                                                         For Each lyr In doc.Layers
                                                                             If UCase(name) = UCase(lyr.Name) Then
                                                                                 Return lyr
                                                                             End If
                                                                         Next
                                                                         Return doc.Layers.First
                                                                     End Function

        ' Layers are added before any entity, so translateLayer can match each item's layer by
        ' name.
        For Each lyr In Me.CadControl1.layers.LayerList
            Dim dxfLayer = New netDxf.Tables.Layer(lyr.Name)
            dxfLayer.Color = New netDxf.AciColor(lyr.LayerColor)
            doc.Layers.Add(dxfLayer)
        Next

        ' Only Line, CadText, Polyline, Polygon, Ellipse and CadPoint items produce entities.
        ' Items of any other type, including Block, are skipped without notice.
        For Each item In Me.CadControl1.DrawnItems
            If TypeOf item Is LibCadGraphics.Line Then
                Dim ln = CType(item, LibCadGraphics.Line)
                Dim dxf = New netDxf.Entities.Line(translatePt(ln.Pt1), translatePt(ln.Pt2))
                dxf.Layer = translateLayer(ln.ItemLayer)
                doc.AddEntity(dxf)
            ElseIf TypeOf item Is LibCadGraphics.CadText Then
                Dim txt = CType(item, LibCadGraphics.CadText)
                ' The font size becomes the text height. The style is also set again right after
                ' construction.
                Dim dxft = New netDxf.Entities.Text(txt.Text, translatePt(txt.Location), txt.TextFont.Size, New netDxf.Tables.TextStyle(txt.TextFont.Name))
                dxft.Layer = translateLayer(txt.ItemLayer)
                dxft.Style = New netDxf.Tables.TextStyle(txt.TextFont.Name)
                dxft.Rotation = txt.RotationAngle
                dxft.Alignment = txt.TextAlign
                doc.AddEntity(dxft)
            ElseIf TypeOf item Is LibCadGraphics.Polyline Then
                Dim poly = CType(item, LibCadGraphics.Polyline)
                Dim lst = New List(Of netDxf.Entities.PolylineVertex)
                For Each pt In poly.Points
                    Dim vtx = New netDxf.Entities.PolylineVertex()
                    vtx.Location = New netDxf.Vector3(pt.X, pt.Y, pt.Z)
                    lst.Add(vtx)
                Next
                ' Open polyline; the Polygon branch builds the same vertex list and then sets
                ' IsClosed so the last vertex joins the first.
                Dim dxfPoly = New netDxf.Entities.Polyline(lst, False)
                dxfPoly.Layer = translateLayer(poly.ItemLayer)
                doc.AddEntity(dxfPoly)
            ElseIf TypeOf item Is LibCadGraphics.Polygon Then
                Dim poly = CType(item, LibCadGraphics.Polygon)
                Dim lst = New List(Of netDxf.Entities.PolylineVertex)
                For Each pt In poly.Points
                    Dim vtx = New netDxf.Entities.PolylineVertex()
                    vtx.Location = New netDxf.Vector3(pt.X, pt.Y, pt.Z)
                    lst.Add(vtx)
                Next
                Dim dxfPoly = New netDxf.Entities.Polyline(lst, False)
                dxfPoly.IsClosed = True
                dxfPoly.Layer = translateLayer(poly.ItemLayer)
                doc.AddEntity(dxfPoly)
            ElseIf TypeOf item Is LibCadGraphics.Ellipse Then
                Dim el = CType(item, LibCadGraphics.Ellipse)
                Dim dxfe = New netDxf.Entities.Ellipse()
                dxfe.Center = translatePt(el.Location)
                ' The ellipse's XAxis and YAxis values are copied directly as the major and minor
                ' axes.
                dxfe.MajorAxis = el.XAxis
                dxfe.MinorAxis = el.YAxis
                dxfe.Layer = translateLayer(el.ItemLayer)
                doc.AddEntity(dxfe)
            ElseIf TypeOf item Is CadPoint Then
                Dim point = CType(item, CadPoint)
                Dim dxfPoint = New netDxf.Entities.Point()
                dxfPoint.Location = translatePt(point.Location)
                dxfPoint.Layer = translateLayer(point.ItemLayer)
                doc.AddEntity(dxfPoint)
            End If
        Next

        ' Any failure to save only shows a message box. The exception is not passed on, so callers
        ' cannot tell that the save failed.
        Try
            doc.Save(filename, True)
        Catch ex As Exception
            MessageBox.Show("Cannot save file.")
        End Try
    End Sub

    Public Sub ExportDxf(filename As String)
        ' This writes the document as loaded, not the control's current contents. Before any load,
        ' DXFFile is Nothing.
        DXFFile.Save(filename, False)
    End Sub

    Private Sub ExportDXFToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportDXFToolStripMenuItem.Click
        ' With no drawing loaded there is nothing to export.
        If DXFFile Is Nothing Then Exit Sub
        Dim dlg = New SaveFileDialog

        dlg.Filter = "DXF File (*.dxf)|*.dxf"

        If (dlg.ShowDialog() = DialogResult.OK) Then
            Dim fn = dlg.FileName
            ExportDxf(fn)
        End If
    End Sub

    Private Sub ZoomExtentsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomExtentsToolStripMenuItem.Click
        Me.CadControl1.ZoomExtents()
    End Sub

    Private Sub ZoomInToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomInToolStripMenuItem.Click
        ' Each zoom-in doubles the zoom level, and zoom-out halves it. For example, a zoom of 1
        ' becomes 2, then back to 1.
        Me.CadControl1.zoomToLevel(CadControl1.zoom * 2)
    End Sub

    Private Sub ZoomOutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomOutToolStripMenuItem.Click
        Me.CadControl1.zoomToLevel(CadControl1.zoom / 2)
    End Sub

    Private Sub CadControl1_OnCursorPositionChanged(pt As Vector2D) Handles CadControl1.OnCursorPositionChanged
        ' The cursor position is passed on unchanged, so hosts can subscribe on the viewer instead
        ' of on the inner control.
        RaiseEvent OnCursorPositionChanged(pt)
    End Sub
End Class
