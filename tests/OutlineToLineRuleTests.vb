' Runs OutlineToLine from scripts on an emptied document and pins down its geometry rules: how
' many dashes a run gets and where they go, how arrow barbs are sized and turned, how parts are
' grouped, picked and flipped, and where their labels sit. Describe reduces each curve to its
' rounded end points, sorted, so results compare as plain strings.
Imports Rhino.Geometry

''' <summary>The rules that OutlineToLine rests on.</summary>
Public Class OutlineToLineRuleTests
    ''' <summary>
    ''' Rounding to two decimals and sorting make the result independent of tiny rounding and of the
    ''' order in which the document holds the curves.
    ''' </summary>
    Private Shared Function Describe(curves As IEnumerable(Of Curve)) As IEnumerable(Of String)
        Return curves.Select(Function(c) $"{c.PointAtStart.X:0.##},{c.PointAtStart.Y:0.##} {c.PointAtEnd.X:0.##},{c.PointAtEnd.Y:0.##}").OrderBy(Function(s) s)
    End Function

    <Fact>
    Public Sub DashCountAndPlacesFollowTheLength()
        NewDocument()
        Dim shortLine = AddCurve(Line(0, 0, 160, 0))
        Dim medium = AddCurve(Line(0, 1000, 1000, 1000))
        Dim longLine = AddCurve(Line(0, 2000, 10000, 2000))
        Run("OutlineToLine Type=Outline GroupingMode=None AddReferences=No Offset=8 LengthOffset=100 LengthBetweenOffsets=2000 Enter", shortLine, medium, longLine)
        ' With dashes 100 long and 8 off the run, 160 gets one dash of 80 at its middle and 1000
        ' gets one 100 long dash at its middle. 10000 gets four, 300 in from the ends and 3100
        ' apart.
        Assert.Equal({"0,0 160,0", "0,1000 1000,1000", "0,2000 10000,2000",
                      "300,2008 400,2008", "3400,2008 3500,2008", "40,8 120,8", "450,1008 550,1008",
                      "6500,2008 6600,2008", "9600,2008 9700,2008"}.OrderBy(Function(s) s), Describe(Curves()))
    End Sub

    <Fact>
    Public Sub ArrowBarbsAreHeldToHalfTheRun()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 60, 0))
        Run("OutlineToLine Type=Arrow GroupingMode=None LengthArrow=50 AngleArrow=30 Enter", a)
        ' The 60 long run holds each barb to 30, and 30 times cos 30 is 25.98 while 30 times sin
        ' 30 is 15.
        Assert.Equal({"0,0 25.98,15", "0,0 60,0", "60,0 34.02,15"}, Describe(Curves()))
    End Sub

    <Fact>
    Public Sub PartIdGroupsByTheReferenceKeyAndLabelsEachGroup()
        NewDocument()
        Dim a1 = AddCurve(Line(0, 0, 3000, 0), "PartRef", "A")
        AddCurve(Line(0, 200, 3000, 200), "PartRef", "A")
        Dim b = AddCurve(Line(0, 5000, 1000, 5000), "PartRef", "B")
        ' The second ReferenceAttributeKey list is cancelled with Escape, so PartRef stays the
        ' key.
        Run("OutlineToLine Type=Outline GroupingMode=PartID AddReferences=Yes ReferenceAttributeKey PartRef ReferenceAttributeKey Escape Enter", a1, b)
        ' The unselected curve of part A is pulled into its group and replaced.
        Assert.Equal({"0,0 3000,0", "0,5000 1000,5000", "2600,8 2700,8", "300,8 400,8", "450,5008 550,5008"}, Describe(Curves()))
        Assert.Equal({"A", "B"}, Texts().Select(Function(t) t.PlainText).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub APartPickedJustBeforeTheEndIsMarked()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 1000, 0))
        Dim b = AddCurve(Line(0, 3000, 1000, 3000))
        ' The id of b, as the last word, picks b, so both parts get a middle dash.
        Run($"OutlineToLine Type=Outline GroupingMode=None {b}", a)
        Assert.Equal({"0,0 1000,0", "0,3000 1000,3000", "450,3008 550,3008", "450,8 550,8"}, Describe(Curves()))
    End Sub

    <Fact>
    Public Sub ABentRunIsOneBorderWithBarbsOnItsLeft()
        NewDocument()
        Dim a = AddCurve(New PolylineCurve({New Point3d(0, 0, 0), New Point3d(1000, 0, 0), New Point3d(1500, -300, 0)}))
        Run("OutlineToLine Type=Arrow GroupingMode=None LengthArrow=50 AngleArrow=30 Enter", a)
        ' The end barb runs 50 back along the last segment (500 right, 300 down) rather than along
        ' the chord. Turned 30 degrees to the run's left, it ends at 1475.73, -256.28.
        Assert.Equal({"0,0 1500,-300", "0,0 43.3,25", "1500,-300 1475.73,-256.28"}, Describe(Curves()))
    End Sub

    <Fact>
    Public Sub EachCurveCountsOnceInItsBorder()
        NewDocument()
        Dim group As Integer = Doc.Groups.Add()
        Dim a1 = AddCurve(Line(0, 0, 1500, 0), "Reference", "A", group)
        AddCurve(Line(1500, 0, 3000, 0), "Reference", "A", group)
        AddCurve(Line(0, 200, 3000, 200), "Reference", "A", group)
        ' The two halves at y 0 count once, as one 3000 long border. ChangeAllSides therefore
        ' keeps the line at y 200, with its dashes 8 below it.
        Run("OutlineToLine Type=Outline GroupingMode=Group ChangeAllSides Enter", a1)
        Assert.Equal({"0,200 3000,200", "2600,192 2700,192", "300,192 400,192"}, Describe(Curves()))
    End Sub

    <Fact>
    Public Sub ManualPickAsksOnceForThePickedPart()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 1000, 0))
        Dim b = AddCurve(Line(0, 3000, 1000, 3000))
        ' Picking 500,0 twice still leaves both a and b with one middle dash 8 above, as without
        ' the manual pick.
        Run("OutlineToLine Type=Outline GroupingMode=None ManualCurvesPick 500,0 500,0 Enter Enter", a, b)
        Assert.Equal({"0,0 1000,0", "0,3000 1000,3000", "450,3008 550,3008", "450,8 550,8"}, Describe(Curves()))
    End Sub

    <Fact>
    Public Sub ALabelMovesAlongAJoinedRunClearOfAnotherPart()
        NewDocument()
        Dim a = AddCurve(New PolylineCurve({New Point3d(0, 0, 0), New Point3d(1000, 0, 0), New Point3d(2000, 0, 0)}), "Reference", "A")
        Dim b = AddCurve(Line(1000, -500, 1000, 500), "Reference", "B")
        Run("OutlineToLine Type=Outline GroupingMode=None AddReferences=Yes TextHeight=60 ReferenceAttributeKey Reference Enter", a, b)
        Dim label As TextEntity = Texts().Single(Function(t) t.PlainText = "A")
        ' The label's middle would fall at x 1000, right on b, so it moves along to 1030.
        Assert.Equal("1030,15", $"{label.Plane.Origin.X},{label.Plane.Origin.Y}")
    End Sub

    <Fact>
    Public Sub ChangeSideFlipsThePickedPart()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 1000, 0), "Reference", "A")
        Dim b = AddCurve(Line(0, 3000, 1000, 3000), "Reference", "B")
        Run("OutlineToLine Type=Outline GroupingMode=None ChangeSide 500,3100 Enter", a, b)
        ' The point 100 above b picks b, whose dash flips to 8 below, while the dash of a stays
        ' above.
        Assert.Equal({"0,0 1000,0", "0,3000 1000,3000", "450,2992 550,2992", "450,8 550,8"}, Describe(Curves()))
    End Sub
End Class
