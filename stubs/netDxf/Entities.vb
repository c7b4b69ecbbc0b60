' Stand-in for the netDxf package (no registry here serves it): the drawing entities that
' LibCadGraphics reads and writes, and the blocks that inserts place.
Imports netDxf.Tables

Namespace Entities
    Public Enum EntityType
        Line
        Polyline
        LightWeightPolyline
        Text
        MText
        Circle
        Ellipse
        Point
        Insert
    End Enum

    ''' <summary>
    ''' The DXF justification of a text: horizontal (72) plus ten times vertical (73), so that
    ''' BaselineLeft is 0 and Aligned, Middle and Fit keep their horizontal codes 3 to 5.
    ''' </summary>
    Public Enum TextAlignment
        BaselineLeft = 0
        BaselineCenter = 1
        BaselineRight = 2
        Aligned = 3
        Middle = 4
        Fit = 5
        BottomLeft = 10
        BottomCenter = 11
        BottomRight = 12
        MiddleLeft = 20
        MiddleCenter = 21
        MiddleRight = 22
        TopLeft = 30
        TopCenter = 31
        TopRight = 32
    End Enum

    ''' <summary>
    ''' Only layer, colour and linetype scale are kept. netDxf's EntityObject also carries linetype,
    ''' lineweight, transparency, normal and visibility.
    ''' </summary>
    Public MustInherit Class EntityObject
        Protected Sub New(ByVal type As EntityType)
            Me.Type = type
        End Sub

        Public ReadOnly Property Type As EntityType
        Public Property Layer As Layer = New Layer("0")
        Public Property Color As AciColor = AciColor.ByLayer
        Public Property LineTypeScale As Double = 1.0
    End Class

    Public Class Line
        Inherits EntityObject

        Public Sub New(ByVal startPoint As Vector3, ByVal endPoint As Vector3)
            MyBase.New(EntityType.Line)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub

        Public Property StartPoint As Vector3
        Public Property EndPoint As Vector3
    End Class

    Public Class PolylineVertex
        Public Property Location As Vector3
    End Class

    Public Class Polyline
        Inherits EntityObject

        Public Sub New(ByVal vertexes As IEnumerable(Of PolylineVertex), ByVal isClosed As Boolean)
            MyBase.New(EntityType.Polyline)
            Me.Vertexes = New List(Of PolylineVertex)(vertexes)
            Me.IsClosed = isClosed
        End Sub

        Public ReadOnly Property Vertexes As List(Of PolylineVertex)
        Public Property IsClosed As Boolean
    End Class

    Public Class LwPolylineVertex
        Public Property Location As Vector2
    End Class

    Public Class LwPolyline
        Inherits EntityObject

        Public Sub New(ByVal vertexes As IEnumerable(Of LwPolylineVertex), ByVal isClosed As Boolean)
            MyBase.New(EntityType.LightWeightPolyline)
            Me.Vertexes = New List(Of LwPolylineVertex)(vertexes)
            Me.IsClosed = isClosed
        End Sub

        Public ReadOnly Property Vertexes As List(Of LwPolylineVertex)
        Public Property IsClosed As Boolean
        Public Property Elevation As Double
    End Class

    Public Class Text
        Inherits EntityObject

        Public Sub New(ByVal value As String, ByVal position As Vector2, ByVal height As Double)
            Me.New(value, New Vector3(position.X, position.Y, 0), height, New TextStyle("Standard"))
        End Sub

        Public Sub New(ByVal value As String, ByVal position As Vector3, ByVal height As Double, ByVal style As TextStyle)
            MyBase.New(EntityType.Text)
            Me.Value = value
            Me.Position = position
            Me.Height = height
            Me.Style = style
        End Sub

        ''' <summary>
        ''' The alignment point: where the text sits by its Alignment.
        ''' </summary>
        Public Property Position As Vector3
        Public Property Value As String
        Public Property Height As Double
        Public Property Rotation As Double
        Public Property Style As TextStyle
        Public Property Alignment As TextAlignment = TextAlignment.BaselineLeft
    End Class

    ''' <summary>
    ''' An insert's attribute: a text with a tag.
    ''' </summary>
    Public Class Attribute
        Inherits Text

        Public Sub New(ByVal tag As String)
            MyBase.New("", New Vector3(), 1, New TextStyle("Standard"))
            Me.Tag = tag
        End Sub

        Public Property Tag As String
    End Class

    Public Class MText
        Inherits EntityObject

        Public Sub New()
            MyBase.New(EntityType.MText)
        End Sub

        Public Property Position As Vector3
        Public Property Value As String
        Public Property Height As Double
        Public Property Rotation As Double
        Public Property Style As New TextStyle("Standard")
        ''' <summary>
        ''' One of the nine Top, Middle and Bottom alignments.
        ''' </summary>
        Public Property AttachmentPoint As TextAlignment = TextAlignment.TopLeft
    End Class

    Public Class Circle
        Inherits EntityObject

        Public Sub New()
            MyBase.New(EntityType.Circle)
        End Sub

        Public Property Center As Vector3
        Public Property Radius As Double
    End Class

    ''' <summary>
    ''' An ellipse whose major axis lies along X unless read otherwise; both axes are full lengths.
    ''' </summary>
    Public Class Ellipse
        Inherits EntityObject

        Public Sub New()
            MyBase.New(EntityType.Ellipse)
        End Sub

        Public Property Center As Vector3
        Public Property MajorAxis As Double
        Public Property MinorAxis As Double
        ''' <summary>
        ''' The major axis's unit direction.
        ''' </summary>
        Friend MajorAxisDirection As New Vector3(1, 0, 0)
    End Class

    Public Class Point
        Inherits EntityObject

        Public Sub New()
            MyBase.New(EntityType.Point)
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.New()
            Location = New Vector3(x, y, z)
        End Sub

        Public Property Location As Vector3
    End Class

    Public Class Insert
        Inherits EntityObject

        Public Sub New(ByVal block As Blocks.Block)
            MyBase.New(EntityType.Insert)
            Me.Block = block
        End Sub

        Public Property Block As Blocks.Block
        ''' <summary>
        ''' netDxf's Insert also has Scale and Rotation, which this one lacks.
        ''' </summary>
        Public Property Position As Vector3
        ''' <summary>
        ''' The insert's attributes by tag.
        ''' </summary>
        Public ReadOnly Property Attributes As New Dictionary(Of String, Attribute)
    End Class
End Namespace

Namespace Blocks
    Public Class Block
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Property Name As String
        Public ReadOnly Property Entities As New List(Of Entities.EntityObject)
    End Class
End Namespace
