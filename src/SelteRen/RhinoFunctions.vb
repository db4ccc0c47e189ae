Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace DrawUserTexts.SelteRen
''' <summary>
''' Helpers on the host's objects that the commands and their previews share.
''' </summary>
Public Module RhinoFunctions

    ''' <summary>
    ''' The keys of the object's user strings, on its attributes and on its geometry, each once.
    ''' </summary>
    Public Function GetUserStrings(obj As RhinoObject) As List(Of String)
        Dim keys As New List(Of String)
        For Each source In {obj.Attributes.GetUserStrings(), obj.Geometry.GetUserStrings()}
            For Each key As String In source.AllKeys
                If Not keys.Contains(key) Then keys.Add(key)
            Next
        Next
        Return keys
    End Function

    ''' <summary>
    ''' The value under the key on the object's attributes, else on its geometry, else the default.
    ''' </summary>
    Public Function GetUserString(obj As RhinoObject, key As String, defaultValue As String) As String
        Dim value As String = obj.Attributes.GetUserString(key)
        If String.IsNullOrEmpty(value) Then value = obj.Geometry.GetUserString(key)
        If String.IsNullOrEmpty(value) Then Return defaultValue
        Return value
    End Function

    ''' <summary>
    ''' Sorted left to right by the smallest X of their bounding boxes.
    ''' </summary>
    Public Function SortByXLocation(curveObjects As List(Of CurveObject)) As List(Of CurveObject)
        Return curveObjects.OrderBy(Function(o) o.CurveGeometry.GetBoundingBox(True).Min.X).ToList()
    End Function

    Public Function SortByXLocation(curves As Curve()) As Curve()
        Return curves.OrderBy(Function(c) c.GetBoundingBox(True).Min.X).ToArray()
    End Function

    ''' <summary>
    ''' The box's shortest side that is not zero: the height of a flat text box.
    ''' </summary>
    Public Function GetMinLength(box As Box) As Double
        Dim sides = {box.X.Length, box.Y.Length, box.Z.Length}.Where(Function(s) s > 0)
        If Not sides.Any() Then Return 0
        Return sides.Min()
    End Function

    Public Function GetMaxLength(box As Box) As Double
        Return Math.Max(box.X.Length, Math.Max(box.Y.Length, box.Z.Length))
    End Function

    ''' <summary>
    ''' The box of the text, aligned with the text's plane.
    ''' </summary>
    Public Function GetBox(text As TextEntity) As Box
        Return New Box(text.Plane, TextBoxCorners(text))
    End Function

    ''' <summary>
    ''' The closed polyline round the text's box, in the text's plane.
    ''' </summary>
    Public Function GetTextEntityBoundingCurve(text As TextEntity) As PolylineCurve
        Dim corners As List(Of Point3d) = TextBoxCorners(text)
        Return New PolylineCurve({corners(0), corners(1), corners(3), corners(2), corners(0)})
    End Function

    ' The four corners of the text's box in world coordinates: lower left, lower right, upper left, upper right.
    Private Function TextBoxCorners(text As TextEntity) As List(Of Point3d)
        Dim pl As Plane = text.Plane
        Dim bb As BoundingBox = text.GetBoundingBox(pl)
        Dim corners As New List(Of Point3d)
        For Each y As Double In {bb.Min.Y, bb.Max.Y}
            For Each x As Double In {bb.Min.X, bb.Max.X}
                corners.Add(pl.PointAt(x, y, 0))
            Next
        Next
        Return corners
    End Function

    ''' <summary>
    ''' True when the two curves run in the same direction within the angle, either way round.
    ''' With AlongCurve, CurveA must also lie along the line of CurveB; without it, the two must meet
    ''' at an end, and the angle is taken between their tangents there.
    ''' </summary>
    Public Function CurvesAreTangent(CurveA As Curve, CurveB As Curve, AngleTolerance As Double, AlongCurve As Boolean) As Boolean
        Dim tol As Double = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance
        If AlongCurve Then
            If Not IsParallel(CurveA.TangentAtStart, CurveB.TangentAtStart, AngleTolerance) Then Return False
            Dim lineB As New Line(CurveB.PointAtStart, CurveB.PointAtEnd)
            Return DistanceToLine(CurveA.PointAtStart, lineB) <= tol AndAlso DistanceToLine(CurveA.PointAtEnd, lineB) <= tol
        End If
        For Each endA As Boolean In {True, False}
            For Each endB As Boolean In {True, False}
                Dim pA As Point3d = If(endA, CurveA.PointAtStart, CurveA.PointAtEnd)
                Dim pB As Point3d = If(endB, CurveB.PointAtStart, CurveB.PointAtEnd)
                If pA.DistanceTo(pB) > tol Then Continue For
                Dim tA As Vector3d = If(endA, CurveA.TangentAtStart, CurveA.TangentAtEnd)
                Dim tB As Vector3d = If(endB, CurveB.TangentAtStart, CurveB.TangentAtEnd)
                If IsParallel(tA, tB, AngleTolerance) Then Return True
            Next
        Next
        Return False
    End Function

    Private Function IsParallel(a As Vector3d, b As Vector3d, angleTolerance As Double) As Boolean
        Dim angle As Double = Vector3d.VectorAngle(a, b)
        Return angle <= angleTolerance OrElse angle >= Math.PI - angleTolerance
    End Function

    Private Function DistanceToLine(p As Point3d, l As Line) As Double
        Dim d As Vector3d = l.UnitTangent
        Dim v As Vector3d = p - l.From
        Dim along As Double = v.X * d.X + v.Y * d.Y + v.Z * d.Z
        Return p.DistanceTo(l.From + d * along)
    End Function

    ''' <summary>
    ''' The curves joined end to end into runs, within the document's tolerance: one curve a run.
    ''' </summary>
    Public Function BlendAndMergeCurves(curves As List(Of Curve)) As Curve()
        Return Curve.JoinCurves(curves, RhinoDoc.ActiveDoc.ModelAbsoluteTolerance)
    End Function

    ''' <summary>
    ''' Those of the objects that share a group with the object, the object itself included.
    ''' </summary>
    Public Function GetGroupedObjects(obj As RhinoObject, objects As IEnumerable(Of RhinoObject)) As List(Of RhinoObject)
        Dim groups As Integer() = obj.Attributes.GetGroupList()
        If groups Is Nothing Then Return New List(Of RhinoObject) From {obj}
        Return objects.Where(Function(o) o.Id = obj.Id OrElse
                                 (o.Attributes.GetGroupList() IsNot Nothing AndAlso o.Attributes.GetGroupList().Intersect(groups).Any())).ToList()
    End Function

    ''' <summary>
    ''' Adds, for each command of the plug-in, the alias prefix + its name that runs it. A name that
    ''' already begins with the prefix, or an alias that exists, is left as it is.
    ''' </summary>
    Public Sub AddCommandAliasesWithPrefix(plugIn As PlugIns.PlugIn, prefix As String)
        For Each cmd As Command In plugIn.GetCommands()
            If cmd.EnglishName.StartsWith(prefix) Then Continue For
            Dim aliasName As String = prefix & cmd.EnglishName
            If ApplicationSettings.CommandAliasList.IsAlias(aliasName) Then Continue For
            ApplicationSettings.CommandAliasList.Add(aliasName, "_" & cmd.EnglishName)
        Next
    End Sub

End Module
End Namespace
