Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shows controls on a form and drives them as the mouse and keyboard would.
''' </summary>
Module Ui
    ''' <summary>
    ''' Shows a form holding the control, so that its Load handler builds the item list and layers.
    ''' </summary>
    Function Shown(Of T As Control)(ByVal ctrl As T) As T
        Dim f As New Form With {.Width = 420, .Height = 340}
        ctrl.Dock = DockStyle.Fill
        f.Controls.Add(ctrl)
        f.Show()
        Application.DoEvents()
        Return ctrl
    End Function

    ''' <summary>
    ''' A shown viewer holding example/sample.dxf.
    ''' </summary>
    Function ShownSample() As DXFViewerControl
        Dim v = Shown(New DXFViewerControl())
        v.LoadDxfFromFile("sample.dxf")
        Return v
    End Function

    ''' <summary>
    ''' Raises the control's mouse event named by what (Move, Down, Up, Click, Wheel, DoubleClick).
    ''' </summary>
    Sub Mouse(ByVal ctrl As Control, ByVal what As String, ByVal button As MouseButtons, ByVal pt As Point, Optional ByVal delta As Integer = 0)
        Dim m = GetType(Control).GetMethod("OnMouse" & what, BindingFlags.NonPublic Or BindingFlags.Instance)
        m.Invoke(ctrl, {New MouseEventArgs(button, 1, pt.X, pt.Y, delta)})
    End Sub

    ''' <summary>
    ''' A left click as Windows Forms reports it: move, down, click, up.
    ''' </summary>
    Sub LeftClick(ByVal ctrl As Control, ByVal pt As Point)
        Mouse(ctrl, "Move", MouseButtons.None, pt)
        Mouse(ctrl, "Down", MouseButtons.Left, pt)
        Mouse(ctrl, "Click", MouseButtons.Left, pt)
        Mouse(ctrl, "Up", MouseButtons.Left, pt)
    End Sub

    ''' <summary>
    ''' A left-button drag from one point to another.
    ''' </summary>
    Sub Drag(ByVal ctrl As Control, ByVal from As Point, ByVal [to] As Point)
        Mouse(ctrl, "Move", MouseButtons.None, from)
        Mouse(ctrl, "Down", MouseButtons.Left, from)
        Mouse(ctrl, "Move", MouseButtons.Left, [to])
        Mouse(ctrl, "Up", MouseButtons.Left, [to])
    End Sub

    Function Screen(ByVal c As CadControl, ByVal x As Double, ByVal y As Double, Optional ByVal dx As Integer = 0, Optional ByVal dy As Integer = 0) As Point
        Dim p = c.absCoordToScreen(New Vector3D(x, y, 0))
        Return New Point(p.X + dx, p.Y + dy)
    End Function

    Function Painted(ByVal ctrl As Control) As Bitmap
        Dim bmp As New Bitmap(ctrl.Width, ctrl.Height)
        ctrl.DrawToBitmap(bmp, New Rectangle(0, 0, ctrl.Width, ctrl.Height))
        Return bmp
    End Function

    Function TempDxf() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".dxf")
    End Function

    ''' <summary>
    ''' The groups of a binary DXF file after its 22-byte sentinel, values read by the code's type.
    ''' </summary>
    Function BinaryGroups(ByVal path As String) As List(Of KeyValuePair(Of Integer, Object))
        Dim groups As New List(Of KeyValuePair(Of Integer, Object))
        Using r As New IO.BinaryReader(IO.File.OpenRead(path))
            r.ReadBytes(22)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim code As Integer = r.ReadInt16()
                Dim value As Object
                If (code >= 10 And code <= 59) Or (code >= 210 And code <= 239) Then
                    value = r.ReadDouble()
                ElseIf (code >= 60 And code <= 79) Or (code >= 170 And code <= 179) Then
                    value = r.ReadInt16()
                ElseIf code >= 90 And code <= 99 Then
                    value = r.ReadInt32()
                Else
                    Dim s As New Text.StringBuilder()
                    Dim b = r.ReadByte()
                    While b <> 0
                        s.Append(ChrW(b))
                        b = r.ReadByte()
                    End While
                    value = s.ToString()
                End If
                groups.Add(New KeyValuePair(Of Integer, Object)(code, value))
            End While
        End Using
        Return groups
    End Function
End Module
