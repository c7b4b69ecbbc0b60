' Stand-in for the netDxf package (no registry here serves it): the layer and text style tables'
' entries.
Namespace Tables
    Public Class Layer
        Public Property Name As String
        Public Property Color As AciColor = AciColor.Default

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class TextStyle
        Public Property Name As String
        ''' <summary>
        ''' The font file; the style's name until set.
        ''' </summary>
        Public Property FontName As String

        Public Sub New(ByVal name As String)
            Me.Name = name
            FontName = name
        End Sub
    End Class
End Namespace
