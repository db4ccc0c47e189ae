' Stand-in for the CAD host's API: texts, leaders and their dimension styles.
' A text's size follows a plain rule, with no font engine: each character is 0.6 x the style's text
' height wide, and a line is one text height high. The box sits around the plane's origin as the
' alignments say: Left from 0 to the right, Center centred, Right from 0 to the left in X;
' BottomOfBoundingBox from 0 up, Middle centred, Top from 0 down in Y.
Imports Rhino.DocObjects

Namespace Rhino.DocObjects
    Public Enum TextHorizontalAlignment
        Left = 0
        Center = 1
        Right = 2
    End Enum

    Public Enum TextVerticalAlignment
        Top = 0
        Middle = 3
        BottomOfBoundingBox = 6
    End Enum

    Public Class Font
        Public Sub New(familyName As String)
            FaceName = familyName
        End Sub

        Public ReadOnly Property FaceName As String
    End Class

    Public Class DimensionStyle
        Public Enum ArrowType
            None = 0
            SolidTriangle = 1
        End Enum

        Public Property Name As String
        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public Property Index As Integer = -1
        Public Property TextHeight As Double = 1
        Public Property TextHorizontalAlignment As TextHorizontalAlignment
        Public Property TextVerticalAlignment As TextVerticalAlignment = TextVerticalAlignment.BottomOfBoundingBox
        Public Property DimensionScale As Double = 1
        Public Property LeaderArrowType As ArrowType = ArrowType.SolidTriangle
        Public Property LeaderArrowLength As Double = 1
        Public Property Font As New Font("Arial")
    End Class
End Namespace

Namespace Rhino.Geometry
    Public MustInherit Class AnnotationBase
        Inherits GeometryBase

        Public Property PlainText As String = ""
        Public Property Plane As Plane = Plane.WorldXY
        Public Property DimensionStyleId As Guid

        Public Overrides ReadOnly Property ObjectType As ObjectType
            Get
                Return ObjectType.Annotation
            End Get
        End Property
    End Class

    Public Class TextEntity
        Inherits AnnotationBase

        Public Property TextHeight As Double
        Public Property TextHorizontalAlignment As TextHorizontalAlignment
        Public Property TextVerticalAlignment As TextVerticalAlignment

        Public Shared Function Create(text As String, plane As Plane, style As DimensionStyle, wrapped As Boolean, rectWidth As Double, rotationRadians As Double) As TextEntity
            Return New TextEntity With {
                .PlainText = text, .Plane = plane, .DimensionStyleId = style.Id, .TextHeight = style.TextHeight,
                .TextHorizontalAlignment = style.TextHorizontalAlignment, .TextVerticalAlignment = style.TextVerticalAlignment}
        End Function

        ''' <summary>The text's box, in the coordinates of the given plane.</summary>
        Public Function GetBoundingBox(plane As Plane) As BoundingBox
            Dim lines As String() = PlainText.Split(ControlChars.Lf)
            Dim width As Double = 0.6 * TextHeight * lines.Max(Function(l) l.Length)
            Dim height As Double = TextHeight * lines.Length
            Dim x0 As Double = If(TextHorizontalAlignment = TextHorizontalAlignment.Center, -width / 2, If(TextHorizontalAlignment = TextHorizontalAlignment.Right, -width, 0))
            Dim y0 As Double = If(TextVerticalAlignment = TextVerticalAlignment.Middle, -height / 2, If(TextVerticalAlignment = TextVerticalAlignment.Top, -height, 0))
            Dim toPlane As Transform = Transform.ChangeBasis(Me.Plane, plane)
            Dim box As BoundingBox = BoundingBox.Empty
            For Each x As Double In {x0, x0 + width}
                For Each y As Double In {y0, y0 + height}
                    Dim corner As New Point3d(x, y, 0)
                    corner.Transform(toPlane)
                    box.Include(corner)
                Next
            Next
            Return box
        End Function
    End Class

    Public Class Leader
        Inherits AnnotationBase

        Public Property Points2D As Point2d()
    End Class
End Namespace
