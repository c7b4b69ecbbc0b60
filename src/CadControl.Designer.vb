<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CadControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary> 
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' CadControl
        ' 
        Name = "CadControl"
        ResumeLayout(False)
    End Sub

End Class
