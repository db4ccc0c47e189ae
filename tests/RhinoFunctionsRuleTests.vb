' Calls the shared RhinoFunctions helpers directly on plain geometry, with no document or script.
Imports Rhino.Geometry
Imports DrawUserTexts.SelteRen

''' <summary>The shared rules of RhinoFunctions that both commands rest on.</summary>
Public Class RhinoFunctionsRuleTests
    <Fact>
    Public Sub CurvesAreTangentAlongALineOrMeetingAtAnEnd()
        Dim edge = Line(0, 0, 3000, 0)
        Assert.True(RhinoFunctions.CurvesAreTangent(Line(1000, 0, 500, 0), edge, Math.PI / 180, True))
        Assert.False(RhinoFunctions.CurvesAreTangent(Line(500, 1, 1000, 1), edge, Math.PI / 180, True))
        ' A line ending on the edge's end at about 11 degrees passes within 60 degrees. A right
        ' angle, or a collinear line starting 100 past the end, does not.
        Assert.True(RhinoFunctions.CurvesAreTangent(Line(3500, 100, 3000, 0), edge, Math.PI / 3, False))
        Assert.False(RhinoFunctions.CurvesAreTangent(Line(3000, 0, 3000, 200), edge, Math.PI / 3, False))
        Assert.False(RhinoFunctions.CurvesAreTangent(Line(3100, 0, 4000, 0), edge, Math.PI / 3, False))
    End Sub

    <Fact>
    Public Sub MinLengthOfAFlatBoxIsItsHeight()
        Dim box As New Box(Plane.WorldXY, {New Point3d(0, 0, 0), New Point3d(100, 20, 0)})
        ' The flat box's zero z extent does not count, so the minimum is 20, not 0.
        Assert.Equal(20, RhinoFunctions.GetMinLength(box))
        Assert.Equal(100, RhinoFunctions.GetMaxLength(box))
    End Sub

    <Fact>
    Public Sub SortByXLocationGoesLeftToRight()
        Dim sorted = RhinoFunctions.SortByXLocation(New Curve() {Line(500, 0, 900, 0), Line(800, 0, -10, 5), Line(100, 0, 100, 50)})
        ' Each curve sorts by the smaller X of its two ends, so the reversed line running from 800
        ' to -10 comes first.
        Assert.Equal({-10.0, 100, 500}, sorted.Select(Function(c) Math.Min(c.PointAtStart.X, c.PointAtEnd.X)))
    End Sub
End Class
