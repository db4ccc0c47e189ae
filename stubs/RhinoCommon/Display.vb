' Stand-in for the CAD host's API: display conduits and the pipeline they draw on. Nothing is
' rendered: the pipeline keeps one short text line for each draw call (what, and which colour).
Imports System.Drawing
Imports Rhino.Geometry

Namespace Rhino.Display
    Public Enum DepthMode
        Neutral = 0
        AlwaysInFront = 1
        AlwaysInBack = 2
    End Enum

    Public Class DisplayBitmap
        Public Sub New(bitmap As Bitmap)
            Me.Bitmap = bitmap
        End Sub

        Public ReadOnly Property Bitmap As Bitmap
    End Class

    Public Class RhinoViewport
        ''' <summary>The screen point of a world point in a top view, one unit a pixel.</summary>
        Public Function WorldToClient(worldPoint As Point3d) As Point2d
            Return New Point2d(worldPoint.X, -worldPoint.Y)
        End Function
    End Class

    Public Class DrawEventArgs
        Inherits EventArgs

        Public Sub New(display As DisplayPipeline)
            Me.Display = display
        End Sub

        Public ReadOnly Property Display As DisplayPipeline
        Public ReadOnly Property Viewport As New RhinoViewport
    End Class

    Public MustInherit Class DisplayConduit
        Friend Shared ReadOnly EnabledConduits As New List(Of DisplayConduit)

        Public Property Enabled As Boolean
            Get
                Return EnabledConduits.Contains(Me)
            End Get
            Set(value As Boolean)
                EnabledConduits.Remove(Me)
                If value Then EnabledConduits.Add(Me)
            End Set
        End Property

        Protected Overridable Sub PostDrawObjects(e As DrawEventArgs)
        End Sub

        Protected Overridable Sub DrawForeground(e As DrawEventArgs)
        End Sub

        Friend Sub DrawPostObjects(e As DrawEventArgs)
            PostDrawObjects(e)
        End Sub

        Friend Sub DrawOnForeground(e As DrawEventArgs)
            DrawForeground(e)
        End Sub
    End Class

    Public Class DisplayPipeline
        Friend ReadOnly Calls As New List(Of String)

        Public Property DepthMode As DepthMode

        Private Sub Record(what As String, color As Color)
            Calls.Add($"{what} {color.Name}")
        End Sub

        ''' <summary>
        ''' Does nothing here. In Rhino, EnableDepthWriting and EnableDepthTesting switch
        ''' depth-buffer writes and tests on or off for the draw calls that follow.
        ''' </summary>
        Public Sub EnableDepthWriting(enable As Boolean)
        End Sub

        Public Sub EnableDepthTesting(enable As Boolean)
        End Sub

        Public Sub DrawAnnotation(annotation As AnnotationBase, color As Color)
            Record($"Annotation '{annotation.PlainText}'", color)
        End Sub

        Public Sub DrawArrow(line As Line, color As Color, screenSize As Double, relativeSize As Double)
            Record("Arrow", color)
        End Sub

        Public Sub DrawLine(line As Line, color As Color)
            Record("Line", color)
        End Sub

        Public Sub DrawCurve(curve As Curve, color As Color, thickness As Integer)
            Record($"Curve {thickness}", color)
        End Sub

        Public Sub DrawBox(box As Box, color As Color)
            Record("Box", color)
        End Sub

        Public Sub DrawSprite(bitmap As DisplayBitmap, screenLocation As Point2d, size As Single)
            Calls.Add("Sprite")
        End Sub

        ''' <summary>The text's screen box, by the plain size rule: 0.6 x height a character.</summary>
        Public Function Measure2dText(text As String, definitionPoint As Point2d, middleJustified As Boolean, rotationRadians As Double, height As Integer, fontFace As String) As Rectangle
            ' The box's corner sits at the definition point, and rotation, justification and font
            ' face are ignored here, whereas Rhino measures the actual glyphs of that font.
            Return New Rectangle(CInt(definitionPoint.X), CInt(definitionPoint.Y), CInt(0.6 * height * text.Length), height)
        End Function

        Public Sub Draw2dRectangle(rectangle As Rectangle, strokeColor As Color, thickness As Integer, fillColor As Color)
            Record("Rectangle", strokeColor)
        End Sub

        Public Sub Draw2dText(text As String, color As Color, screenCoordinate As Point2d, middleJustified As Boolean, height As Integer, fontface As String)
            Record($"Text '{text}'", color)
        End Sub
    End Class
End Namespace
