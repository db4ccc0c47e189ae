' Stand-in for the CAD host's API: curve-curve intersections, seen from above (Z is ignored).
Imports System.Collections

Namespace Rhino.Geometry.Intersect

    Public Class IntersectionEvent
        ''' <summary>The point on the first curve.</summary>
        Public Property PointA As Point3d
        ''' <summary>The point on the second curve.</summary>
        Public Property PointB As Point3d
    End Class

    Public Class CurveIntersections
        Implements IEnumerable(Of IntersectionEvent)

        Private ReadOnly _events As New List(Of IntersectionEvent)

        Friend Sub New(events As IEnumerable(Of IntersectionEvent))
            _events.AddRange(events)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _events.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As IntersectionEvent
            Get
                Return _events(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of IntersectionEvent) Implements IEnumerable(Of IntersectionEvent).GetEnumerator
            Return _events.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class Intersection
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every segment of curveA against every segment of curveB, in XY: where two segments come within
        ''' the tolerance (crossing, touching or overlapping) there is an event at their closest points.
        ''' Events at the same place (a crossing at a vertex) count once.
        ''' </summary>
        Public Shared Function CurveCurve(curveA As Curve, curveB As Curve, tolerance As Double, overlapTolerance As Double) As CurveIntersections
            Dim found As New List(Of IntersectionEvent)
            If curveA Is Nothing OrElse curveB Is Nothing Then Return New CurveIntersections(found)
            Dim pa As List(Of Point3d) = curveA.Pts, pb As List(Of Point3d) = curveB.Pts
            For i As Integer = 0 To pa.Count - 2
                For j As Integer = 0 To pb.Count - 2
                    Dim s As Double, u As Double
                    ClosestOnSegments(pa(i), pa(i + 1), pb(j), pb(j + 1), s, u)
                    Dim a As Point3d = pa(i) + (pa(i + 1) - pa(i)) * s
                    Dim b As Point3d = pb(j) + (pb(j + 1) - pb(j)) * u
                    If Flat(a).DistanceTo(Flat(b)) > tolerance Then Continue For
                    If found.Any(Function(e) Flat(e.PointA).DistanceTo(Flat(a)) <= tolerance AndAlso Flat(e.PointB).DistanceTo(Flat(b)) <= tolerance) Then Continue For
                    found.Add(New IntersectionEvent With {.PointA = a, .PointB = b})
                Next
            Next
            Return New CurveIntersections(found)
        End Function

        Private Shared Function Flat(p As Point3d) As Point3d
            Return New Point3d(p.X, p.Y, 0)
        End Function

        ''' <summary>The fractions s along p1q1 and u along p2q2 of the closest points of the two segments, in XY.</summary>
        Private Shared Sub ClosestOnSegments(p1 As Point3d, q1 As Point3d, p2 As Point3d, q2 As Point3d, ByRef s As Double, ByRef u As Double)
            Dim d1 As Vector3d = Flat(q1) - Flat(p1), d2 As Vector3d = Flat(q2) - Flat(p2), r As Vector3d = Flat(p1) - Flat(p2)
            Dim a As Double = Vector3d.Dot(d1, d1), e As Double = Vector3d.Dot(d2, d2), f As Double = Vector3d.Dot(d2, r)
            Dim clamp As Func(Of Double, Double) = Function(v) Math.Max(0, Math.Min(1, v))
            s = 0 : u = 0
            If a = 0 AndAlso e = 0 Then Return
            If a = 0 Then
                u = clamp(f / e)
                Return
            End If
            Dim c As Double = Vector3d.Dot(d1, r)
            If e = 0 Then
                s = clamp(-c / a)
                Return
            End If
            Dim b As Double = Vector3d.Dot(d1, d2)
            Dim den As Double = a * e - b * b
            s = If(den > 0, clamp((b * f - c * e) / den), 0)
            u = (b * s + f) / e
            If u < 0 Then
                u = 0 : s = clamp(-c / a)
            ElseIf u > 1 Then
                u = 1 : s = clamp((b - c) / a)
            End If
        End Sub
    End Class

End Namespace
