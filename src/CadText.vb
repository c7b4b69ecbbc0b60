''' <summary>
''' Places a text string at one anchor point in drawing coordinates. Draw turns the anchor into
''' screen pixels and scales the font by the control's zoom. It then measures the text, picks the
''' top-left corner of the layout box from TextAlign, and rotates the graphics about the anchor
''' before drawing. Bounds, distance, snapping and rectangle selection all treat the text as that
''' single anchor point, not as its drawn extent.
''' </summary>
Friend Class CadText
    Inherits CadControlDrawableItem

    Private _TextFont As System.Drawing.Font
    Private _Text As String
    Private _RotationAngle As Single
    Private _Location As Vector3D
    Private _TextAlign As TextAlignment = TextAlignment.MiddleLeft
    Friend Color As System.Drawing.Color = Color.White
    Friend ColorByLayer As Boolean = True
    Private brs As System.Drawing.SolidBrush = New SolidBrush(Color.White)

    Public Property TextFont() As System.Drawing.Font
        Get
            Return _TextFont
        End Get
        Set(ByVal value As System.Drawing.Font)
            _TextFont = value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
        End Set
    End Property

    Public Property RotationAngle() As Single
        Get
            Return _RotationAngle
        End Get
        Set(ByVal value As Single)
            _RotationAngle = value
        End Set
    End Property

    Public Property Location() As Vector3D
        Get
            Return _Location
        End Get
        Set(ByVal value As Vector3D)
            _Location = value
        End Set
    End Property

    Public Property TextAlign() As TextAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As TextAlignment)
            _TextAlign = value
        End Set
    End Property

    Public Sub New(ByVal location As Vector3D, ByVal text As String, ByVal rotation As Single, ByVal font As System.Drawing.Font, ByVal align As TextAlignment, ByVal lyr As String)
        MyBase.New()
        Me.ItemLayer = lyr
        Me.Text = text
        Me.Location = location
        Me.TextFont = font
        Me.RotationAngle = rotation
        Me.TextAlign = align
    End Sub

    Public Overrides Sub AddToBounds(ByRef b As Bounds)
        b.AddPoint(Me.Location)

    End Sub

    Public Overrides Sub Draw(ByVal ctrl As CadControl, ByVal g As System.Drawing.Graphics, Optional ByVal translation As Vector3D = Nothing)
        If Me.Visible = False Then Exit Sub
        If translation Is Nothing Then translation = New Vector3D(0, 0, 0)
        ' GetLayer adds a white layer when the name is unknown, so l is never Nothing here, but an
        ' unknown name grows the layer list during drawing.
        Dim l As Layer = ctrl.layers.GetLayer(ItemLayer)

        Dim plcc As Point = ctrl.absCoordToScreen(Me.Location + translation)
        ' The measured size comes from the full zoomed size: with zoom 2, a 10-point font is
        ' measured at 20 points.
        Dim f As Font = New Font(TextFont.FontFamily, CSng(TextFont.Size * ctrl.zoom))
        Dim sf As SizeF = TextRenderer.MeasureText(Me.Text, f)
        f.Dispose()

        ' In the same case the text is drawn at about 17.4 points.
        f = New Font(TextFont.FontFamily, CSng(TextFont.Size * ctrl.zoom / 1.15))
        ' fla converts font design units to pixels on g, and fa is the ascent in pixels. A
        ' 20-pixel line height over 2000 design units gives 0.01, so an ascent of 1600 units gives
        ' fa = 16.
        Dim fla = f.GetHeight(g) / f.FontFamily.GetLineSpacing(f.Style)
        Dim fa = f.FontFamily.GetCellAscent(f.Style) * fla

        Dim x, y As Single

        ' x and y become the top-left corner of the layout box in screen pixels, where y grows
        ' downward. With the anchor at (100, 50) and a measured box of 40 by 20, TopRight gives
        ' (60, 50) and MiddleLeft gives (100, 40). The Baseline cases lift the box by fa so the
        ' baseline sits on the anchor.
        Select Case TextAlign
            Case TextAlignment.TopLeft
                x = plcc.X
                y = plcc.Y
            Case TextAlignment.TopRight
                x = plcc.X - sf.Width
                y = plcc.Y
            Case TextAlignment.BottomLeft
                x = plcc.X
                y = plcc.Y - sf.Height
            Case TextAlignment.BottomRight
                x = plcc.X - sf.Width
                y = plcc.Y - sf.Height
            Case TextAlignment.MiddleCenter, TextAlignment.Middle
                x = CSng(plcc.X - sf.Width / 2.4)
                y = plcc.Y - sf.Height / 2
            Case TextAlignment.MiddleLeft
                x = plcc.X
                y = plcc.Y - sf.Height / 2
            Case TextAlignment.MiddleRight
                x = plcc.X - sf.Width
                y = plcc.Y - sf.Height / 2
            Case TextAlignment.BaselineLeft
                x = plcc.X
                y = plcc.Y - fa
            Case TextAlignment.BaselineRight
                x = plcc.X - sf.Width
                y = plcc.Y - fa
            Case TextAlignment.BaselineCenter
                x = plcc.X - sf.Width / 2
                y = plcc.Y - fa
            Case Else
                x = plcc.X
                y = plcc.Y

        End Select

        ' The brush is kept between calls. It is rebuilt, and the old one disposed, only when the
        ' wanted colour differs from its current colour.
        If ColorByLayer Then
            If brs.Color <> l.LayerColor Then
                brs.Dispose()
                brs = New SolidBrush(l.LayerColor)
            End If
        Else
            If brs.Color <> Color Then
                brs.Dispose()
                brs = New SolidBrush(Color)
            End If
        End If
        ' New Rectangle takes integers, so x, y and the measured size are rounded before widening
        ' to RectangleF.
        Dim ptr As RectangleF = New Rectangle(x, y, sf.Width, sf.Height)

        If f.Size >= 2 / 100 Then
            Try

                ' Transforms are prepended, so together these rotate about the anchor. The angle
                ' is negated because positive GDI+ angles turn clockwise on screen.
                g.TranslateTransform(plcc.X, plcc.Y)
                g.RotateTransform(-RotationAngle)
                g.TranslateTransform(-plcc.X, -plcc.Y)


                g.DrawString(Me.Text, f, brs, ptr)
            Catch ex As Exception

            Finally
                ' This clears every transform on g, including any that was set before Draw was
                ' called, also when drawing failed.
                g.ResetTransform()
            End Try

        End If
        f.Dispose()

    End Sub

    Friend Overrides Function GetClosestPoint(ByVal pt As Vector3D, ByVal offset As Vector3D) As Vector3D
        ' The snap point ignores pt: it is the anchor shifted by offset.
        Return Me.Location + offset
    End Function

    Friend Overrides Function DistanceFromPoint(ByVal pt As Vector3D) As Single
        ' Distance is measured in 3D to the anchor alone, whatever the text's length.
        Return (Me.Location - pt).Magnitude()
    End Function

    Friend Overrides Function SelectionRectangleIntersects(ByVal rpt1 As Vector2D, ByVal rpt2 As Vector2D) As Boolean

        If rpt1 Is Nothing Or rpt2 Is Nothing Then Return False
        Dim xmin As Double
        Dim ymin As Double

        ' Corners are sorted so the rectangle may be given by either pair of opposite corners.
        If rpt1.X < rpt2.X Then
            xmin = rpt1.X
        Else
            xmin = rpt2.X
        End If

        If rpt1.Y < rpt2.Y Then
            ymin = rpt1.Y
        Else
            ymin = rpt2.Y
        End If

        Dim rwidth As Double = Math.Abs(rpt1.X - rpt2.X)
        Dim rheight As Double = Math.Abs(rpt1.Y - rpt2.Y)

        ' Only the anchor's X and Y are tested, with strict bounds. For corners (0,0) and (10,5),
        ' an anchor at (3,2) is selected but one at (10,2) is not.
        If (Me.Location.X > xmin And Me.Location.X < xmin + rwidth) AndAlso (Me.Location.Y > ymin And Me.Location.Y < ymin + rheight) Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
