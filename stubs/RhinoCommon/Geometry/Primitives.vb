' Stand-in for the CAD host's API: intervals, lines, planes, transforms and boxes.
Namespace Rhino.Geometry

    Public Structure Interval
        Public Property T0 As Double
        Public Property T1 As Double

        Public Sub New(t0 As Double, t1 As Double)
            Me.T0 = t0 : Me.T1 = t1
        End Sub

        Public ReadOnly Property Min As Double
            Get
                Return Math.Min(T0, T1)
            End Get
        End Property

        Public ReadOnly Property Max As Double
            Get
                Return Math.Max(T0, T1)
            End Get
        End Property

        Public ReadOnly Property Mid As Double
            Get
                Return (T0 + T1) / 2
            End Get
        End Property

        ''' <summary>T1 - T0 (negative for a decreasing interval).</summary>
        Public ReadOnly Property Length As Double
            Get
                Return T1 - T0
            End Get
        End Property
    End Structure

    Public Structure Line
        Public Property From As Point3d
        Public Property [To] As Point3d

        Public Sub New(from As Point3d, [to] As Point3d)
            Me.From = from : Me.To = [to]
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return From.DistanceTo([To])
            End Get
        End Property

        Public ReadOnly Property UnitTangent As Vector3d
            Get
                Dim v As Vector3d = [To] - From
                v.Unitize()
                Return v
            End Get
        End Property
    End Structure

    ''' <summary>An origin with three orthonormal axes.</summary>
    Public Structure Plane
        Public Property Origin As Point3d
        ''' <summary>
        ''' XAxis, YAxis and ZAxis are read-only here and can be set only by the constructors.
        ''' RhinoCommon's Plane lets each axis be assigned.
        ''' </summary>
        Public ReadOnly Property XAxis As Vector3d
        Public ReadOnly Property YAxis As Vector3d
        Public ReadOnly Property ZAxis As Vector3d

        ''' <summary>X along xDirection, Y the part of yDirection square to X, Z = X × Y.</summary>
        Public Sub New(origin As Point3d, xDirection As Vector3d, yDirection As Vector3d)
            Me.Origin = origin
            Dim x As Vector3d = xDirection
            x.Unitize()
            Dim y As Vector3d = yDirection - x * Vector3d.Dot(yDirection, x)
            y.Unitize()
            XAxis = x : YAxis = y : ZAxis = Vector3d.Cross(x, y)
        End Sub

        Public Sub New(other As Plane)
            Origin = other.Origin : XAxis = other.XAxis : YAxis = other.YAxis : ZAxis = other.ZAxis
        End Sub

        Public Shared ReadOnly Property WorldXY As Plane
            Get
                Return New Plane(New Point3d(0, 0, 0), Vector3d.XAxis, Vector3d.YAxis)
            End Get
        End Property

        Public Property OriginX As Double
            Get
                Return Origin.X
            End Get
            Set(value As Double)
                Origin = New Point3d(value, Origin.Y, Origin.Z)
            End Set
        End Property

        Public Property OriginY As Double
            Get
                Return Origin.Y
            End Get
            Set(value As Double)
                Origin = New Point3d(Origin.X, value, Origin.Z)
            End Set
        End Property

        Public Property OriginZ As Double
            Get
                Return Origin.Z
            End Get
            Set(value As Double)
                Origin = New Point3d(Origin.X, Origin.Y, value)
            End Set
        End Property

        Public Function Translate(delta As Vector3d) As Boolean
            Origin = Origin + delta
            Return True
        End Function

        Public Function PointAt(u As Double, v As Double, w As Double) As Point3d
            Return Origin + XAxis * u + YAxis * v + ZAxis * w
        End Function

        ''' <summary>The coordinates of a world point in this plane.</summary>
        Friend Function ToLocal(p As Point3d) As Point3d
            Dim d As Vector3d = p - Origin
            Return New Point3d(Vector3d.Dot(d, XAxis), Vector3d.Dot(d, YAxis), Vector3d.Dot(d, ZAxis))
        End Function

        Friend ReadOnly Property IsValid As Boolean
            Get
                Return ZAxis.Length > 0.5
            End Get
        End Property
    End Structure

    ''' <summary>A 4x4 matrix acting on points; New Transform() is the identity.</summary>
    Public Class Transform
        ''' <summary>
        ''' Transform is a class here, so assigning one transform to another shares the same matrix.
        ''' RhinoCommon's Transform is a structure that is copied on assignment.
        ''' </summary>
        Friend ReadOnly M(3, 3) As Double

        ''' <summary>
        ''' The diagonal is set to 1, so a new Transform here is the identity. In RhinoCommon,
        ''' Transform is a structure whose parameterless constructor leaves every entry zero.
        ''' </summary>
        Public Sub New()
            For i As Integer = 0 To 3
                M(i, i) = 1
            Next
        End Sub

        Public Shared Function Translation(motion As Vector3d) As Transform
            Dim t As New Transform()
            t.M(0, 3) = motion.X : t.M(1, 3) = motion.Y : t.M(2, 3) = motion.Z
            Return t
        End Function

        ''' <summary>
        ''' Maps the coordinates (a0, b0, c0) of a point in plane0 to its coordinates (a1, b1, c1) in plane1:
        ''' P0 + a0·X0 + b0·Y0 + c0·Z0 = P1 + a1·X1 + b1·Y1 + c1·Z1 (the planes' axes are orthonormal).
        ''' </summary>
        Public Shared Function ChangeBasis(plane0 As Plane, plane1 As Plane) As Transform
            Dim t As New Transform()
            Dim ax0 As Vector3d() = {plane0.XAxis, plane0.YAxis, plane0.ZAxis}
            Dim ax1 As Vector3d() = {plane1.XAxis, plane1.YAxis, plane1.ZAxis}
            Dim d As Vector3d = plane0.Origin - plane1.Origin
            For r As Integer = 0 To 2
                For c As Integer = 0 To 2
                    t.M(r, c) = Vector3d.Dot(ax1(r), ax0(c))
                Next
                t.M(r, 3) = Vector3d.Dot(ax1(r), d)
            Next
            Return t
        End Function

        Friend Function Apply(p As Point3d) As Point3d
            Dim v As Double() = {p.X, p.Y, p.Z, 1}
            Dim o(3) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    o(r) += M(r, c) * v(c)
                Next
            Next
            If o(3) <> 0 AndAlso o(3) <> 1 Then Return New Point3d(o(0) / o(3), o(1) / o(3), o(2) / o(3))
            Return New Point3d(o(0), o(1), o(2))
        End Function
    End Class

    ''' <summary>An axis-aligned box; a box with some Min above its Max is invalid (empty).</summary>
    Public Structure BoundingBox
        Public Property Min As Point3d
        Public Property Max As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            Me.Min = min : Me.Max = max
        End Sub

        Friend Shared ReadOnly Property Empty As BoundingBox
            Get
                Return New BoundingBox(New Point3d(1, 0, 0), New Point3d(-1, 0, 0))
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Min.X <= Max.X AndAlso Min.Y <= Max.Y AndAlso Min.Z <= Max.Z
            End Get
        End Property

        Public ReadOnly Property Center As Point3d
            Get
                Return New Point3d((Min.X + Max.X) / 2, (Min.Y + Max.Y) / 2, (Min.Z + Max.Z) / 2)
            End Get
        End Property

        ''' <summary>Grows this box to hold the other one; an invalid box takes the other.</summary>
        Public Sub Union(other As BoundingBox)
            If Not other.IsValid Then Return
            If Not IsValid Then
                Min = other.Min : Max = other.Max
            Else
                Min = New Point3d(Math.Min(Min.X, other.Min.X), Math.Min(Min.Y, other.Min.Y), Math.Min(Min.Z, other.Min.Z))
                Max = New Point3d(Math.Max(Max.X, other.Max.X), Math.Max(Max.Y, other.Max.Y), Math.Max(Max.Z, other.Max.Z))
            End If
        End Sub

        Friend Sub Include(p As Point3d)
            Union(New BoundingBox(p, p))
        End Sub

        Public Function Corner(minX As Boolean, minY As Boolean, minZ As Boolean) As Point3d
            Return New Point3d(If(minX, Min.X, Max.X), If(minY, Min.Y, Max.Y), If(minZ, Min.Z, Max.Z))
        End Function

        ''' <summary>The bottom four corners anticlockwise from Min, then the top four.</summary>
        Public Function GetCorners() As Point3d()
            Return CornersOf(Min.X, Max.X, Min.Y, Max.Y, Min.Z, Max.Z)
        End Function

        Friend Shared Function CornersOf(x0 As Double, x1 As Double, y0 As Double, y1 As Double, z0 As Double, z1 As Double) As Point3d()
            Return {New Point3d(x0, y0, z0), New Point3d(x1, y0, z0), New Point3d(x1, y1, z0), New Point3d(x0, y1, z0),
                    New Point3d(x0, y0, z1), New Point3d(x1, y0, z1), New Point3d(x1, y1, z1), New Point3d(x0, y1, z1)}
        End Function
    End Structure

    ''' <summary>A box aligned with a plane: X, Y and Z are intervals in the plane's coordinates.</summary>
    Public Structure Box
        Public Property Plane As Plane
        Public Property X As Interval
        Public Property Y As Interval
        Public Property Z As Interval

        ''' <summary>The smallest box aligned with the plane that holds the points.</summary>
        Public Sub New(basePlane As Plane, points As IEnumerable(Of Point3d))
            Dim bb As BoundingBox = BoundingBox.Empty
            For Each p As Point3d In points
                bb.Include(basePlane.ToLocal(p))
            Next
            If Not bb.IsValid Then Return
            Plane = basePlane
            X = New Interval(bb.Min.X, bb.Max.X)
            Y = New Interval(bb.Min.Y, bb.Max.Y)
            Z = New Interval(bb.Min.Z, bb.Max.Z)
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Plane.IsValid AndAlso X.T0 <= X.T1 AndAlso Y.T0 <= Y.T1 AndAlso Z.T0 <= Z.T1
            End Get
        End Property

        Public ReadOnly Property Center As Point3d
            Get
                Return Plane.PointAt(X.Mid, Y.Mid, Z.Mid)
            End Get
        End Property

        ''' <summary>With strict, points on the faces are outside.</summary>
        Public Function Contains(point As Point3d, strict As Boolean) As Boolean
            If Not IsValid Then Return False
            Dim q As Point3d = Plane.ToLocal(point)
            Dim e As Double = If(strict, 0, 0.000000001 * (1 + Math.Abs(X.Length) + Math.Abs(Y.Length) + Math.Abs(Z.Length)))
            Dim inside As Func(Of Double, Interval, Boolean) =
                Function(v, i) If(strict, v > i.Min AndAlso v < i.Max, v >= i.Min - e AndAlso v <= i.Max + e)
            Return inside(q.X, X) AndAlso inside(q.Y, Y) AndAlso inside(q.Z, Z)
        End Function
    End Structure

End Namespace
