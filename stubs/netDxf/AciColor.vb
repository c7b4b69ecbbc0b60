' Stand-in for the netDxf package (no registry here serves it): a colour of the AutoCAD Color
' Index (ACI), 1 to 255, with 0 meaning by block and 256 by layer.
Public Class AciColor
    Public ReadOnly Property Index As Short

    Public Sub New(ByVal index As Short)
        Me.Index = index
    End Sub

    ''' <summary>
    ''' The palette index nearest to the given colour.
    ''' </summary>
    Public Sub New(ByVal color As System.Drawing.Color)
        Dim best = Double.MaxValue
        For i As Short = 1 To 255
            Dim c = New AciColor(i).ToColor()
            Dim d = (0.0 + c.R - color.R) ^ 2 + (0.0 + c.G - color.G) ^ 2 + (0.0 + c.B - color.B) ^ 2
            If d < best Then
                best = d
                Index = i
            End If
        Next
    End Sub

    Public Shared ReadOnly Property ByLayer As AciColor = New AciColor(256)
    Public Shared ReadOnly Property [Default] As AciColor = New AciColor(7)
    Public Shared ReadOnly Property Yellow As AciColor = New AciColor(2)
    Public Shared ReadOnly Property Green As AciColor = New AciColor(3)
    Public Shared ReadOnly Property Cyan As AciColor = New AciColor(4)
    Public Shared ReadOnly Property Blue As AciColor = New AciColor(5)
    Public Shared ReadOnly Property Magenta As AciColor = New AciColor(6)

    Private Shared ReadOnly FirstTen As Integer() = {&HFFFFFF, &HFF0000, &HFFFF00, &HFF00, &HFFFF, &HFF, &HFF00FF, &HFFFFFF, &H808080, &HC0C0C0}
    ' Rows 10 to 249: 24 hues 15 degrees apart, each in five brightnesses, full and half saturated.
    Private Shared ReadOnly RowValue As Double() = {1, 1, 0.8, 0.8, 0.6, 0.6, 0.5, 0.5, 0.3, 0.3}

    ''' <summary>
    ''' The palette colour; white for by block and by layer.
    ''' </summary>
    Public Function ToColor() As System.Drawing.Color
        If Index <= 0 Or Index > 255 Then Return System.Drawing.Color.White
        If Index < 10 Then Return System.Drawing.Color.FromArgb(&HFF000000 Or FirstTen(Index))
        If Index >= 250 Then
            Dim grey = CInt(51 + (Index - 250) * 40.8)
            Return System.Drawing.Color.FromArgb(grey, grey, grey)
        End If
        Dim hue = (Index \ 10 - 1) * 15 / 60.0
        Dim v = RowValue(Index Mod 10)
        Dim s = If(Index Mod 2 = 1, 0.5, 1.0)
        Dim channel = Function(n As Double) CInt(255 * (v - v * s * Math.Max(0, Math.Min(Math.Min((n + hue) Mod 6, 4 - (n + hue) Mod 6), 1))))
        Return System.Drawing.Color.FromArgb(channel(5), channel(3), channel(1))
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return TypeOf obj Is AciColor AndAlso CType(obj, AciColor).Index = Index
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Index
    End Function
End Class
