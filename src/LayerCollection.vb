''' <summary>
''' Holds a control's layers, matched by name without regard to case. Add ignores a repeated name.
''' Each actual add or removal calls RaiseLayerChangeEvent on the parent, which is late-bound
''' because Parent is typed Object.
''' </summary>
Public Class LayerCollection
    Private layers As List(Of Layer)
    Private Parent As Object

    Public ReadOnly Property LayerList() As List(Of Layer)
        Get
            Return layers
        End Get
    End Property


    Public Sub New(ByRef ctrl As CadControl)
        layers = New List(Of Layer)
        Parent = ctrl
    End Sub

    Public Sub Add(ByVal l As Layer)
        For Each k In layers
            If UCase(k.Name) = UCase(l.Name) Then Exit Sub
        Next
        layers.Add(l)
        Parent.RaiseLayerChangeEvent()
    End Sub

    Public Function GetLayer(ByVal Name As String) As Layer
        For Each k In layers
            If UCase(Name) = UCase(k.Name) Then Return k
        Next

        ' An unknown name is added as a new white layer, which Add places last, so lookup never
        ' returns Nothing.
        Add(New Layer(Name))
        Return layers.Last
    End Function

    Public Function GetLayerNameList() As List(Of String)
        Dim names As New List(Of String)
        For Each lyr In layers
            names.Add(UCase(lyr.Name))
        Next
        Return names
    End Function

    Public Sub DeleteLayer(ByVal Name As String)
        ' With an unknown name, GetLayer first adds it, so the change event fires twice.
        layers.Remove(GetLayer(Name))
        Parent.RaiseLayerChangeEvent()
    End Sub

End Class
