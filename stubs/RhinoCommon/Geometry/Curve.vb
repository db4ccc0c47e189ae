' Stand-in for the CAD host's API: curves. Every curve is a polyline held as a list of points; the
' parameter runs linearly along each segment (a LineCurve from 0 to its length, a PolylineCurve from
' 0 to its segment count).
Namespace Rhino.Geometry

    Public Enum PointContainment
        Unset = 0
        Inside = 1
        Outside = 2
        Coincident = 3
    End Enum

    Public Enum CurveEnd
        None = 0
        Start = 1
        [End] = 2
        Both = 3
    End Enum

    Public Enum CurveOffsetCornerStyle
        None = 0
        Sharp = 1
        Round = 2
        Smooth = 3
        Chamfer = 4
    End Enum

    Public MustInherit Class Curve
        Inherits GeometryBase

        ''' <summary>Start and end closer than this are one point.</summary>
        Private Const ZeroTolerance As Double = 0.0000000001
        ''' <summary>The host's default join tolerance: 2.1 × the usual model tolerance of 0.001.</summary>
        Private Const DefaultJoinTolerance As Double = 0.0021

        Friend ReadOnly Pts As New List(Of Point3d)

        Friend Sub New(points As IEnumerable(Of Point3d))
            Pts.AddRange(points)
        End Sub

        ''' <summary>The parameter at point i.</summary>
        Friend MustOverride Function Knot(i As Integer) As Double

        ''' <summary>A curve of the same kind through other points.</summary>
        Friend MustOverride Function Remake(points As List(Of Point3d)) As Curve

        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Curve
            End Get
        End Property

        Public ReadOnly Property Domain As Interval
            Get
                If Pts.Count = 0 Then Return New Interval(0, 0)
                Return New Interval(Knot(0), Knot(Pts.Count - 1))
            End Get
        End Property

#Region "Evaluation"

        ''' <summary>The segment holding parameter t (clamped to the domain) and the fraction along it.</summary>
        Private Function Locate(t As Double, ByRef frac As Double) As Integer
            Dim i As Integer = 0
            While i < Pts.Count - 2 AndAlso t >= Knot(i + 1)
                i += 1
            End While
            Dim k0 As Double = Knot(i), k1 As Double = Knot(i + 1)
            frac = If(k1 > k0, Math.Max(0, Math.Min(1, (t - k0) / (k1 - k0))), 0)
            Return i
        End Function

        ''' <summary>The point at fraction f from a to b; exactly a at 0 and exactly b at 1.</summary>
        Private Shared Function Lerp(a As Point3d, b As Point3d, f As Double) As Point3d
            If f <= 0 Then Return a
            If f >= 1 Then Return b
            Return a + (b - a) * f
        End Function

        ''' <summary>The fraction of segment ab nearest to p.</summary>
        Friend Shared Function NearestFraction(a As Point3d, b As Point3d, p As Point3d) As Double
            Dim d As Vector3d = b - a
            Dim l2 As Double = Vector3d.Dot(d, d)
            If l2 = 0 Then Return 0
            Return Math.Max(0, Math.Min(1, Vector3d.Dot(p - a, d) / l2))
        End Function

        Public Function PointAt(t As Double) As Point3d
            If Pts.Count < 2 Then Return If(Pts.Count = 1, Pts(0), New Point3d())
            Dim f As Double
            Dim i As Integer = Locate(t, f)
            Return Lerp(Pts(i), Pts(i + 1), f)
        End Function

        ''' <summary>The unit direction of the segment at t (a neighbouring one if that segment has no length).</summary>
        Public Function TangentAt(t As Double) As Vector3d
            If Pts.Count < 2 Then Return New Vector3d()
            Dim f As Double
            Dim i As Integer = Locate(t, f)
            For Each j As Integer In Enumerable.Range(i, Pts.Count - 1 - i).Concat(Enumerable.Range(0, i).Reverse())
                Dim v As Vector3d = Pts(j + 1) - Pts(j)
                If v.Unitize() Then Return v
            Next
            Return New Vector3d()
        End Function

        Public ReadOnly Property PointAtStart As Point3d
            Get
                Return PointAt(Domain.T0)
            End Get
        End Property

        Public ReadOnly Property PointAtEnd As Point3d
            Get
                Return PointAt(Domain.T1)
            End Get
        End Property

        Public ReadOnly Property TangentAtStart As Vector3d
            Get
                Return TangentAt(Domain.T0)
            End Get
        End Property

        Public ReadOnly Property TangentAtEnd As Vector3d
            Get
                Return TangentAt(Domain.T1)
            End Get
        End Property

        Public Function GetLength() As Double
            Dim l As Double = 0
            For i As Integer = 0 To Pts.Count - 2
                l += Pts(i).DistanceTo(Pts(i + 1))
            Next
            Return l
        End Function

        ''' <summary>The point at that fraction (0 to 1) of the arc length.</summary>
        Public Function PointAtNormalizedLength(length As Double) As Point3d
            If Pts.Count < 2 Then Return PointAt(0)
            Dim s As Double = Math.Max(0, Math.Min(1, length)) * GetLength()
            Return SubPoints(s, s)(0)
        End Function

        ''' <summary>The points of the piece between arc lengths a and b (a ≤ b), without repeated points.</summary>
        Private Function SubPoints(a As Double, b As Double) As List(Of Point3d)
            Dim r As New List(Of Point3d)
            Dim add As Action(Of Point3d) = Sub(p) If r.Count = 0 OrElse r(r.Count - 1) <> p Then r.Add(p)
            Dim s0 As Double = 0
            For i As Integer = 0 To Pts.Count - 2
                Dim l As Double = Pts(i).DistanceTo(Pts(i + 1))
                Dim s1 As Double = s0 + l
                If s1 >= a Then
                    If r.Count = 0 Then add(Lerp(Pts(i), Pts(i + 1), If(l > 0, (a - s0) / l, 0)))
                    If b < s1 Then
                        add(Lerp(Pts(i), Pts(i + 1), If(l > 0, (b - s0) / l, 0)))
                        Exit For
                    End If
                    add(Pts(i + 1))
                End If
                s0 = s1
            Next
            If r.Count = 0 Then r.Add(Pts(Pts.Count - 1))
            Return r
        End Function

#End Region

#Region "Closing, copying, transforming"

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Pts.Count >= 4 AndAlso Pts(0).DistanceTo(Pts(Pts.Count - 1)) <= ZeroTolerance
            End Get
        End Property

        ''' <summary>True when the open ends lie within the tolerance and the curve is much longer than the gap.</summary>
        Public Function IsClosable(tolerance As Double) As Boolean
            If IsClosed OrElse Pts.Count < 4 Then Return False
            Dim gap As Double = Pts(0).DistanceTo(Pts(Pts.Count - 1))
            Return gap <= tolerance AndAlso GetLength() > 10 * gap
        End Function

        ''' <summary>Moves the end point onto the start point when the gap is within the tolerance (any gap when it is 0).</summary>
        Public Function MakeClosed(tolerance As Double) As Boolean
            If IsClosed Then Return True
            If Pts.Count < 4 Then Return False
            If tolerance > 0 AndAlso Pts(0).DistanceTo(Pts(Pts.Count - 1)) > tolerance Then Return False
            Pts(Pts.Count - 1) = Pts(0)
            Return True
        End Function

        ''' <summary>A LineCurve for each segment with a length.</summary>
        Public Overridable Function DuplicateSegments() As Curve()
            Dim r As New List(Of Curve)
            For i As Integer = 0 To Pts.Count - 2
                If Pts(i) <> Pts(i + 1) Then r.Add(New LineCurve(Pts(i), Pts(i + 1)))
            Next
            Return r.ToArray()
        End Function

        ''' <summary>A deep copy, with the user strings.</summary>
        Public Function Duplicate() As Curve
            Dim c As Curve = Remake(New List(Of Point3d)(Pts))
            CopyUserStringsTo(c)
            Return c
        End Function

        Public Function DuplicateCurve() As Curve
            Return Duplicate()
        End Function

        Public Function Transform(xform As Transform) As Boolean
            For i As Integer = 0 To Pts.Count - 1
                Dim p As Point3d = Pts(i)
                p.Transform(xform)
                Pts(i) = p
            Next
            Return True
        End Function

        ''' <summary>The box of the points' coordinates in that plane.</summary>
        Public Function GetBoundingBox(plane As Plane) As BoundingBox
            Dim bb As BoundingBox = BoundingBox.Empty
            For Each p As Point3d In Pts
                bb.Include(plane.ToLocal(p))
            Next
            Return bb
        End Function

        Public Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return GetBoundingBox(Plane.WorldXY)
        End Function

#End Region

#Region "Closest point, containment"

        Public Function ClosestPoint(testPoint As Point3d, ByRef t As Double) As Boolean
            Return ClosestPoint(testPoint, t, 0)
        End Function

        ''' <summary>False, with t unchanged, when the curve is further than maximumDistance (if that is above 0).</summary>
        Public Function ClosestPoint(testPoint As Point3d, ByRef t As Double, maximumDistance As Double) As Boolean
            If Pts.Count = 0 Then Return False
            Dim best As Double = Pts(0).DistanceTo(testPoint), bestT As Double = Knot(0)
            For i As Integer = 0 To Pts.Count - 2
                Dim f As Double = NearestFraction(Pts(i), Pts(i + 1), testPoint)
                Dim d As Double = Lerp(Pts(i), Pts(i + 1), f).DistanceTo(testPoint)
                If d < best Then
                    best = d
                    bestT = Knot(i) + f * (Knot(i + 1) - Knot(i))
                End If
            Next
            If maximumDistance > 0 AndAlso best > maximumDistance Then Return False
            t = bestT
            Return True
        End Function

        ''' <summary>Where the point lies against this closed curve, both seen in the plane's coordinates.</summary>
        Public Function Contains(testPoint As Point3d, plane As Plane, tolerance As Double) As PointContainment
            If Not IsClosed Then Return PointContainment.Unset
            Dim flat As Func(Of Point3d, Point3d) = Function(p)
                                                        Dim q As Point3d = plane.ToLocal(p)
                                                        Return New Point3d(q.X, q.Y, 0)
                                                    End Function
            Dim pt As Point3d = flat(testPoint)
            Dim poly As List(Of Point3d) = Pts.Select(flat).ToList()
            Dim inside As Boolean = False
            For i As Integer = 0 To poly.Count - 2
                Dim a As Point3d = poly(i), b As Point3d = poly(i + 1)
                If Lerp(a, b, NearestFraction(a, b, pt)).DistanceTo(pt) <= tolerance Then Return PointContainment.Coincident
                If (a.Y > pt.Y) <> (b.Y > pt.Y) AndAlso pt.X < a.X + (pt.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
            Next
            Return If(inside, PointContainment.Inside, PointContainment.Outside)
        End Function

#End Region

#Region "Trim, offset, join"

        ''' <summary>Cuts that arc length off the start, the end or both ends; Nothing when nothing is left.</summary>
        Public Function Trim(side As CurveEnd, length As Double) As Curve
            Dim total As Double = GetLength()
            Dim a As Double = If(side = CurveEnd.Start OrElse side = CurveEnd.Both, length, 0)
            Dim b As Double = If(side = CurveEnd.End OrElse side = CurveEnd.Both, total - length, total)
            If a < 0 OrElse b > total OrElse b - a <= ZeroTolerance Then Return Nothing
            Dim c As Curve = Remake(SubPoints(a, b))
            CopyUserStringsTo(c)
            Return c
        End Function

        ''' <summary>
        ''' Moves each segment by the distance to the side of the direction point (seen from the nearest
        ''' point of the curve, about the normal) and joins neighbours where their lines cross. One curve
        ''' in the array; Nothing when the curve has no length. The corner style is always sharp here.
        ''' </summary>
        Public Function Offset(directionPoint As Point3d, normal As Vector3d, distance As Double, tolerance As Double, cornerStyle As CurveOffsetCornerStyle) As Curve()
            Dim p As New List(Of Point3d)
            For Each q As Point3d In Pts
                If p.Count = 0 OrElse p(p.Count - 1) <> q Then p.Add(q)
            Next
            If p.Count < 2 Then Return Nothing
            Dim closed As Boolean = IsClosed
            Dim n As Integer = p.Count - 1
            ' The side: the direction point against the left normal of the nearest segment.
            Dim best As Double = Double.MaxValue, side As Double = 1
            For i As Integer = 0 To n - 1
                Dim q As Point3d = Lerp(p(i), p(i + 1), NearestFraction(p(i), p(i + 1), directionPoint))
                Dim d As Double = q.DistanceTo(directionPoint)
                If d < best Then
                    best = d
                    side = If(Vector3d.Dot(directionPoint - q, Vector3d.Cross(normal, p(i + 1) - p(i))) < 0, -1, 1)
                End If
            Next
            Dim a(n - 1) As Point3d, b(n - 1) As Point3d
            For i As Integer = 0 To n - 1
                Dim m As Vector3d = Vector3d.Cross(normal, p(i + 1) - p(i))
                m.Unitize()
                m *= side * distance
                a(i) = p(i) + m : b(i) = p(i + 1) + m
            Next
            Dim corner As Func(Of Integer, Integer, Point3d) =
                Function(i, j)
                    Dim d1 As Vector3d = b(i) - a(i), d2 As Vector3d = b(j) - a(j), w As Vector3d = a(i) - a(j)
                    Dim aa As Double = Vector3d.Dot(d1, d1), bb As Double = Vector3d.Dot(d1, d2), cc As Double = Vector3d.Dot(d2, d2)
                    Dim den As Double = aa * cc - bb * bb
                    If den <= 0.000000000001 * aa * cc Then Return Lerp(b(i), a(j), 0.5)
                    Return a(i) + d1 * ((bb * Vector3d.Dot(d2, w) - cc * Vector3d.Dot(d1, w)) / den)
                End Function
            Dim r As New List(Of Point3d)
            r.Add(If(closed, corner(n - 1, 0), a(0)))
            For i As Integer = 0 To n - 2
                r.Add(corner(i, i + 1))
            Next
            r.Add(If(closed, r(0), b(n - 1)))
            Return {Remake(r)}
        End Function

        Public Shared Function JoinCurves(inputCurves As IEnumerable(Of Curve)) As Curve()
            Return JoinCurves(inputCurves, DefaultJoinTolerance)
        End Function

        ''' <summary>
        ''' Chains the curves end to end where ends meet within the tolerance, turning curves round where
        ''' needed; a chain whose ends meet is closed. A curve joined to nothing comes back as a copy.
        ''' </summary>
        Public Shared Function JoinCurves(inputCurves As IEnumerable(Of Curve), joinTolerance As Double) As Curve()
            Dim pool As List(Of Curve) = inputCurves.Where(Function(c) c IsNot Nothing AndAlso c.Pts.Count > 1).ToList()
            Dim used(pool.Count - 1) As Boolean
            Dim result As New List(Of Curve)
            Dim meet As Func(Of Point3d, Point3d, Boolean) = Function(u, v) u.DistanceTo(v) <= joinTolerance
            For k As Integer = 0 To pool.Count - 1
                If used(k) Then Continue For
                used(k) = True
                Dim chain As New List(Of Point3d)(pool(k).Pts)
                Dim parts As Integer = 1
                Dim isShut As Func(Of Boolean) = Function() chain.Count >= 4 AndAlso meet(chain(0), chain(chain.Count - 1))
                Dim grown As Boolean = Not pool(k).IsClosed
                While grown AndAlso Not isShut()
                    grown = False
                    For j As Integer = 0 To pool.Count - 1
                        If used(j) OrElse pool(j).IsClosed Then Continue For
                        Dim q As List(Of Point3d) = pool(j).Pts
                        Dim rq As List(Of Point3d) = Enumerable.Reverse(q).ToList()
                        Dim cs As Point3d = chain(0), ce As Point3d = chain(chain.Count - 1)
                        If meet(ce, q(0)) Then
                            chain.AddRange(q.Skip(1))
                        ElseIf meet(ce, rq(0)) Then
                            chain.AddRange(rq.Skip(1))
                        ElseIf meet(cs, q(q.Count - 1)) Then
                            chain.InsertRange(0, q.Take(q.Count - 1))
                        ElseIf meet(cs, rq(rq.Count - 1)) Then
                            chain.InsertRange(0, rq.Take(rq.Count - 1))
                        Else
                            Continue For
                        End If
                        used(j) = True : parts += 1 : grown = True
                        If isShut() Then Exit For
                    Next
                End While
                If parts = 1 Then
                    result.Add(pool(k).Duplicate())
                Else
                    If isShut() Then chain(chain.Count - 1) = chain(0)
                    result.Add(New PolylineCurve(chain))
                End If
            Next
            Return result.ToArray()
        End Function

#End Region

    End Class

    Public Class LineCurve
        Inherits Curve

        Public Sub New(from As Point3d, [to] As Point3d)
            MyBase.New({from, [to]})
        End Sub

        Public ReadOnly Property Line As Line
            Get
                Return New Line(Pts(0), Pts(1))
            End Get
        End Property

        Friend Overrides Function Knot(i As Integer) As Double
            Return If(i = 0, 0, Pts(0).DistanceTo(Pts(1)))
        End Function

        Friend Overrides Function Remake(points As List(Of Point3d)) As Curve
            If points.Count = 2 Then Return New LineCurve(points(0), points(1))
            Return New PolylineCurve(points)
        End Function

        Public Overrides Function DuplicateSegments() As Curve()
            Return {Duplicate()}
        End Function
    End Class

    Public Class PolylineCurve
        Inherits Curve

        Public Sub New(points As IEnumerable(Of Point3d))
            MyBase.New(points)
        End Sub

        Friend Overrides Function Knot(i As Integer) As Double
            Return i
        End Function

        Friend Overrides Function Remake(points As List(Of Point3d)) As Curve
            Return New PolylineCurve(points)
        End Function
    End Class

    ''' <summary>Area and centroid of a closed curve's polygon, projected to world XY.</summary>
    Public Class AreaMassProperties
        Public ReadOnly Property Area As Double
        Public ReadOnly Property Centroid As Point3d

        Private Sub New(area As Double, centroid As Point3d)
            Me.Area = area : Me.Centroid = centroid
        End Sub

        ''' <summary>Nothing when the curve is not closed or encloses no area.</summary>
        Public Shared Function Compute(closedPlanarCurve As Curve, planarTolerance As Double) As AreaMassProperties
            If closedPlanarCurve Is Nothing OrElse Not closedPlanarCurve.IsClosed Then Return Nothing
            Dim p As List(Of Point3d) = closedPlanarCurve.Pts
            Dim a2 As Double = 0, cx As Double = 0, cy As Double = 0, z As Double = 0
            For i As Integer = 0 To p.Count - 2
                Dim c As Double = p(i).X * p(i + 1).Y - p(i + 1).X * p(i).Y
                a2 += c
                cx += (p(i).X + p(i + 1).X) * c
                cy += (p(i).Y + p(i + 1).Y) * c
                z += p(i).Z
            Next
            If a2 = 0 Then Return Nothing
            Return New AreaMassProperties(Math.Abs(a2) / 2, New Point3d(cx / (3 * a2), cy / (3 * a2), z / (p.Count - 1)))
        End Function
    End Class

End Namespace
