' Runs whole jobs the way their users run them, through Run on the shared plug-in and document.
' The jobs are a licence refused on load, both commands with their saved settings, the licence
' mode in the about text and at shutdown, command aliases, and a click on the dihedral table
' picture. The load, licence mode and shutdown tests put their state back, in a Finally block or
' with a closing run, because the tests run one after another on the same plug-in.
Imports System.Reflection
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.PlugIns
Imports Rhino.Runtime
Imports DrawUserTexts

''' <summary>One short test a job, run as its users run it.</summary>
Public Class JobTests
    <Fact>
    Public Sub LoadIsRefusedWithoutLicenceAndDropsTheCommands()
        Dim output As String = Capture(Sub() Assert.Equal(LoadReturnCode.ErrorNoDialog, HostUtils.LoadPlugIn(PlugIn)))
        Try
            Assert.Contains("refused", output)
            Assert.Empty(PlugIn.GetCommands())
            ' Once its commands are dropped, the host no longer knows TK_About.
            Assert.Contains("Unknown command", Run("TK_About"))
        Finally
            ' Creating the commands again lets the later tests run them on the same plug-in.
            HostUtils.CreateCommands(PlugIn)
        End Try
    End Sub

    <Fact>
    Public Sub DrawUserTextsLabelsEachCurveWithItsValueOnItsLayer()
        NewDocument()
        Dim layer As Integer = Doc.Layers.Add("Parts", Drawing.Color.Blue)
        Dim attributes As New ObjectAttributes With {.LayerIndex = layer}
        attributes.SetUserString("Reference", "P1")
        Dim a = Doc.Objects.AddCurve(Line(0, 0, 3000, 0), attributes)
        Dim b = AddCurve(Line(0, 1000, 3000, 1000), "Reference", "P22")
        ' The saved settings, untouched by any option: the Reference value, on the curve's layer,
        ' even after a cancelled run that showed another layer.
        PlugIn.Settings.SetString("WS2D_AddRef_Attribute", "Reference")
        PlugIn.Settings.SetBool("WS2D_AddRef_UseCurveLayer", True)
        ' No curve is selected here: UseCurveLayer=No is shown, and Escape then drops it unsaved.
        Run("DrawUserTexts UseCurveLayer=No Escape")
        Run("DrawUserTexts Enter", a, b)
        Dim labels = Doc.Objects.GetObjectList(ObjectType.Annotation).ToDictionary(Function(o) CType(o.Geometry, TextEntity).PlainText, Function(o) o.Attributes.LayerIndex)
        ' Curve b was added with no layer set, so its label is expected on layer 0, while the
        ' label of a goes to Parts.
        Assert.Equal(New Dictionary(Of String, Integer) From {{"P1", layer}, {"P22", 0}}, labels)
    End Sub

    <Fact>
    Public Sub OutlineToLineReplacesTwoBordersByOneAndItsDashes()
        NewDocument()
        Dim group As Integer = Doc.Groups.Add()
        Dim a = AddCurve(Line(0, 0, 3000, 0), group:=group)
        Dim b = AddCurve(Line(0, 200, 3000, 200), group:=group)
        ' Grouped, the two borders 200 apart become one run at y 0. It gets a 100 long dash 300 in
        ' from each end, 8 toward where the other border was.
        Run("OutlineToLine Type=Outline GroupingMode=Group Enter", a, b)
        Dim result = Curves().Select(Function(c) $"{c.PointAtStart.X},{c.PointAtStart.Y} {c.PointAtEnd.X},{c.PointAtEnd.Y}").ToList()
        ' Sorting by length and then by text gives a fixed order, whatever order the document
        ' lists the curves in.
        Assert.Equal({"0,0 3000,0", "300,8 400,8", "2600,8 2700,8"}, result.OrderBy(Function(s) s.Length).ThenBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub OutlineToLineMarksALoneCurveWithArrowBarbs()
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 1000, 0))
        Run("OutlineToLine Type=Arrow GroupingMode=None Enter", a)
        ' The base run and a 50 long barb at 30 degrees at each end, inward and on its left.
        Dim result = Curves().Select(Function(c) $"{c.PointAtStart.X:0.#},{c.PointAtStart.Y:0.#} {c.PointAtEnd.X:0.#},{c.PointAtEnd.Y:0.#}")
        ' 50 times cos 30 is 43.3 and 50 times sin 30 is 25, which are the offsets of each barb
        ' from its end.
        Assert.Equal({"0,0 1000,0", "0,0 43.3,25", "1000,0 956.7,25"}, result.OrderBy(Function(s) s))
    End Sub
End Class

Public Class LicenceJobTests
    <Fact>
    Public Sub SetLicenseModeIsShownByAbout()
        Run("TK_SetLicenseMode SelteRenLicenseMode=True")
        ' The dash prefix runs the command-line form of the about command, so its text can be
        ' captured.
        Dim about As String = Run("-TK_About")
        Assert.Contains("License status: floating, released when the host closes", about)
        Assert.Contains("Update Status:  the update check failed", about)
        Assert.Contains("Computer ID:    " & SelteRen.Selteren_WebAndCryptography.GetComputerUniqueID(), about)
        Assert.Contains("OutlineToLine", about)
        ' Setting the mode back to False keeps later shutdowns from trying a release.
        Run("TK_SetLicenseMode SelteRenLicenseMode=False")
        Assert.Contains("License status: kept when the host closes", Run("-TK_About"))
    End Sub

    <Fact>
    Public Sub ShutdownWithReleaseModeTriesTheRelease()
        Run("TK_SetLicenseMode SelteRenLicenseMode=True")
        Try
            Assert.Contains("licence release was refused", Capture(Sub() HostUtils.ShutdownPlugIn(PlugIn)))
        Finally
            Run("TK_SetLicenseMode SelteRenLicenseMode=False")
        End Try
        Assert.DoesNotContain("release", Capture(Sub() HostUtils.ShutdownPlugIn(PlugIn)))
    End Sub

    <Fact>
    Public Sub AliasesRunTheCommands()
        SelteRen.RhinoFunctions.AddCommandAliasesWithPrefix(PlugIn, "TK_")
        ' A name that already carries the prefix gets no second one.
        Assert.False(ApplicationSettings.CommandAliasList.IsAlias("TK_TK_About"))
        NewDocument()
        Dim a = AddCurve(Line(0, 0, 3000, 0), "Reference", "P1")
        Run("TK_DrawUserTexts Attribute Reference Enter", a)
        Assert.Equal("P1", Texts().Single().PlainText)
    End Sub
End Class

Public Class DihedralTableJobTests
    <Fact>
    Public Sub AClickOnThePictureKeepsItsPlaceAndCloses()
        Dim form As New WS2D_FormTableDihedral(Doc)
        form.Show()
        Dim picture = CType(form.Controls("PictureBoxDihedral"), PictureBox)
        ' OnMouseClick is protected on Control, so reflection is used to raise the click at 120,
        ' 45 as a real mouse click would.
        GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(picture, {New MouseEventArgs(MouseButtons.Left, 1, 120, 45, 0)})
        Assert.Equal({120, 45}, {form.X, form.Y})
        Assert.True(form.IsDisposed)
    End Sub
End Class
