Imports System.Windows.Forms

''' <summary>
''' The library's example: a window filled by a DXFViewerControl showing the DXF file named by the
''' first argument.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim form As New Form With {.Text = "DXF viewer", .Width = 900, .Height = 600}
        Dim viewer As New LibCadGraphics.DXFViewerControl With {.Dock = DockStyle.Fill}
        form.Controls.Add(viewer)
        AddHandler form.Shown, Sub() viewer.LoadDxfFromFile(args(0))
        Application.Run(form)
    End Sub
End Module
