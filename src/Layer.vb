''' <summary>
''' A named layer with a colour. Names are stored upper-cased, white is the default colour, and
''' Visible starts False.
''' </summary>
Public Class Layer
    Public Name As String
    Public Visible As Boolean
    Public LayerColor As Color

    Public Sub New(ByVal name As String)
        Me.New(name, Color.White)
    End Sub

    Public Sub New(ByVal name As String, ByVal clr As Color)
        LayerColor = clr
        Me.Name = UCase(name)
    End Sub
End Class
