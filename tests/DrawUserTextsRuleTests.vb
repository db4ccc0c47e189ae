' Runs DrawUserTexts from scripts on an emptied document and checks its rules: where a label sits
' beside a crossing curve, when text goes on a leader, where label text and layer come from, and
' which options outlive a run or a cancel. Each test starts with NewDocument, selects its curves
' through Run and reads the labels back with Texts. Saved options live in the one shared plug-in,
' so they carry over from one test to the next.
Imports Rhino.DocObjects
Imports Rhino.Geometry

''' <summary>The rules that DrawUserTexts rests on.</summary>
Public Class DrawUserTextsRuleTests
    <Fact>
    Public Sub LabelMovesAlongTheCurveClearOfACrossingCurveAndCurvesWithoutValueGetNone()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 3000, 0), "Reference", "P1")
        Dim crossing = AddCurve(Line(1500, -500, 1500, 500))
        ' The crossing curve has no Reference value, so it gets no label, and Single finds just
        ' one.
        Run("DrawUserTexts Attribute Reference TextHeight=60 UseCurveLayer=Yes Enter", a, crossing)
        ' 72 wide at the middle crosses x = 1500 until it has moved three quarter widths along.
        Dim label As TextEntity = Texts().Single()
        Assert.Equal("P1", label.PlainText)
        ' From the middle at x 1500, a shift of 54 (three quarters of 72) puts the label over 1518
        ' to 1590.
        Assert.Equal(1554, label.Plane.Origin.X, 6)
        Assert.Equal(15, label.Plane.Origin.Y, 6)
    End Sub

    <Fact>
    Public Sub TextLongerThanTheCurveGoesOnALeader()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 100, 0), "Reference", "LONGTEXT")
        ' LONGTEXT at height 60 is wider than the 100 long curve, so a leader starting at its
        ' middle, (50, 0), takes the place of a text.
        Run("DrawUserTexts Attribute Reference TextHeight=60 Enter", a)
        Dim leader = Doc.Objects.GetObjectList(ObjectType.Annotation).Select(Function(o) o.Geometry).OfType(Of Leader).Single()
        Assert.Equal("LONGTEXT", leader.PlainText)
        Assert.Equal(New Point2d(50, 0), leader.Points2D(0))
        Assert.Empty(Texts())
    End Sub

    <Fact>
    Public Sub ObjectNameAndLayerNameAreLabels()
        NewDocument()
        Dim layer As Integer = Doc.Layers.Add("Deck", Drawing.Color.Red)
        Dim attributes As New ObjectAttributes With {.Name = "Beam7", .LayerIndex = layer}
        Dim a = Doc.Objects.AddCurve(Line(0, 0, 3000, 0), attributes)
        ' The curve has no user strings, so the first run takes its one label from the object name
        ' and the second from the layer name.
        Run("DrawUserTexts Attribute #ObjectName Enter", a)
        Run("DrawUserTexts Attribute #ObjectLayerName Enter", a)
        Assert.Equal({"Beam7", "Deck"}, Texts().Select(Function(t) t.PlainText).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub OtherLayerIsKeptForTheNextRun()
        NewDocument()
        Dim layer As Integer = Doc.Layers.Add("Labels", Drawing.Color.Red)
        Dim a = AddCurve(Line(0, 0, 3000, 0), "Reference", "P1")
        Run("DrawUserTexts Attribute Reference UseCurveLayer=No Layer Labels Enter", a)
        Run("DrawUserTexts Enter", a)
        Dim layers = Doc.Objects.GetObjectList(ObjectType.Annotation).Select(Function(o) o.Attributes.LayerIndex)
        Assert.Equal({layer, layer}, layers)
        ' With nothing selected, this run only saves UseCurveLayer on again for the later tests.
        Run("DrawUserTexts UseCurveLayer=Yes Enter")
    End Sub

    <Fact>
    Public Sub CancelledListsKeepTheAttributeAndTheFont()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 3000, 0), "Reference", "P1")
        Dim font As String = PlugIn.Settings.GetString("WS2D_AddRef_FontName", "Arial")
        ' Escape is no item of either list, so ShowListBox gives Nothing and both saved values
        ' stay.
        Run("DrawUserTexts Attribute Reference Attribute Escape FontName Escape Enter", a)
        Assert.Equal("P1", Texts().Single().PlainText)
        Assert.Equal(font, PlugIn.Settings.GetString("WS2D_AddRef_FontName", Nothing))
    End Sub

    <Fact>
    Public Sub ACurvePickedJustBeforeTheEndIsLabelled()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 3000, 0), "Reference", "P1")
        Dim b = AddCurve(Line(0, 1000, 3000, 1000), "Reference", "P2")
        ' The id of b, as the last word, picks b before the script runs out, so both curves are
        ' labelled.
        Run($"DrawUserTexts Attribute Reference {b}", a)
        Assert.Equal({"P1", "P2"}, Texts().Select(Function(t) t.PlainText).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub EscapeAddsNothingAndKeepsTheSettings()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 3000, 0), "Reference", "P1")
        Dim height As Double = PlugIn.Settings.GetDouble("WS2D_AddRef_TextHeight", 60)
        ' Escape ends the run, so the typed height of 123 is never saved.
        Run("DrawUserTexts TextHeight=123 Escape", a)
        Run("OutlineToLine Type=Arrow Escape", a)
        Assert.Empty(Texts())
        Assert.Equal(height, PlugIn.Settings.GetDouble("WS2D_AddRef_TextHeight", 60))
        ' Only one curve is left, so the Arrow run added no barbs.
        Assert.Equal(1, Curves().Count)
        Assert.NotEqual(2, PlugIn.Settings.GetByte("WS2D_OutlineToLine_Type", 0))
    End Sub
End Class
