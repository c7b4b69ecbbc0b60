' Stand-in for the netDxf package (no registry here serves it): a DXF drawing, its layer table
' and entities, loaded from and saved to DXF files.
Imports netDxf.Entities
Imports netDxf.Tables

Namespace Header
    Public Enum DxfVersion
        AutoCad2000
        AutoCad2004
    End Enum
End Namespace

Public Class DxfDocument
    ''' <summary>
    ''' Every entity in the order it was added.
    ''' </summary>
    Friend ReadOnly Entities As New List(Of EntityObject)

    Public Sub New()
        Me.New(Header.DxfVersion.AutoCad2000)
    End Sub

    Public Sub New(ByVal version As Header.DxfVersion)
        Me.Version = version
    End Sub

    Public ReadOnly Property Version As Header.DxfVersion
    Public ReadOnly Property Layers As New List(Of Layer)

    Public ReadOnly Property Lines As IEnumerable(Of Line)
        Get
            Return Entities.OfType(Of Line)()
        End Get
    End Property

    Public ReadOnly Property Polylines As IEnumerable(Of Polyline)
        Get
            Return Entities.OfType(Of Polyline)()
        End Get
    End Property

    Public ReadOnly Property LwPolylines As IEnumerable(Of LwPolyline)
        Get
            Return Entities.OfType(Of LwPolyline)()
        End Get
    End Property

    Public ReadOnly Property Texts As IEnumerable(Of Text)
        Get
            Return Entities.OfType(Of Text)()
        End Get
    End Property

    Public ReadOnly Property Ellipses As IEnumerable(Of Ellipse)
        Get
            Return Entities.OfType(Of Ellipse)()
        End Get
    End Property

    Public ReadOnly Property Circles As IEnumerable(Of Circle)
        Get
            Return Entities.OfType(Of Circle)()
        End Get
    End Property

    Public ReadOnly Property Points As IEnumerable(Of Point)
        Get
            Return Entities.OfType(Of Point)()
        End Get
    End Property

    Public ReadOnly Property Inserts As IEnumerable(Of Insert)
        Get
            Return Entities.OfType(Of Insert)()
        End Get
    End Property

    Public Sub AddEntity(ByVal entity As EntityObject)
        Entities.Add(entity)
    End Sub

    ''' <summary>
    ''' Reads an ASCII DXF drawing; Nothing when the stream holds none.
    ''' </summary>
    Public Shared Function Load(ByVal stream As IO.Stream) As DxfDocument
        Return DxfReader.Read(stream)
    End Function

    Public Sub Save(ByVal fileName As String, ByVal binary As Boolean)
        Using file = IO.File.Create(fileName)
            DxfWriter.Write(Me, file, binary)
        End Using
    End Sub
End Class
