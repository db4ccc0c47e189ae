Imports Rhino
Imports Rhino.Geometry

''' <summary>One short test a job, run as its users run it.</summary>
Public Class JobTests
    <Fact>
    Public Sub DrawUserTextsLabelsEachCurveWithItsValue()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 3000, 0), "Reference", "P1")
        Dim b = AddCurve(Line(0, 1000, 3000, 1000), "Reference", "P22")
        Dim output = Run("DrawUserTexts Attribute Reference Enter", a, b)
        Assert.Equal({"P1", "P22"}, Texts().Select(Function(t) t.PlainText).OrderBy(Function(t) t))
        Console.WriteLine(output)
    End Sub
End Class
