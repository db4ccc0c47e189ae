' Stand-in for the CAD host's API: points and vectors in 3D and 2D.
Namespace Rhino.Geometry

    Public Structure Point3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function DistanceTo(other As Point3d) As Double
            Return (other - Me).Length
        End Function

        ''' <summary>Applies the transform to this point (in place).</summary>
        Public Sub Transform(xform As Transform)
            Dim p As Point3d = xform.Apply(Me)
            X = p.X : Y = p.Y : Z = p.Z
        End Sub

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator

        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(p As Point3d, t As Double) As Point3d
            Return New Point3d(p.X * t, p.Y * t, p.Z * t)
        End Operator

        ''' <summary>Exact comparison of the coordinates.</summary>
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Overloads Function Equals(other As Point3d) As Boolean
            Return Me = other
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso Me = DirectCast(obj, Point3d)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (X + 0.0).GetHashCode() Xor ((Y + 0.0).GetHashCode() << 7) Xor ((Z + 0.0).GetHashCode() << 13)
        End Function
    End Structure

    Public Structure Point2d
        Public Property X As Double
        Public Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Vector2d
        Public Property X As Double
        Public Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        ''' <summary>Makes this vector one unit long; False (unchanged) for a zero vector.</summary>
        Public Function Unitize() As Boolean
            Dim l As Double = Length
            If l = 0 OrElse Double.IsNaN(l) OrElse Double.IsInfinity(l) Then Return False
            X /= l : Y /= l : Z /= l
            Return True
        End Function

        Public Function Reverse() As Boolean
            X = -X : Y = -Y : Z = -Z
            Return True
        End Function

        ''' <summary>Turns this vector by the angle about the axis, by the right-hand rule (Rodrigues).</summary>
        Public Function Rotate(angleRadians As Double, rotationAxis As Vector3d) As Boolean
            Dim k As Vector3d = rotationAxis
            If Not k.Unitize() Then Return False
            Dim c As Double = Math.Cos(angleRadians), s As Double = Math.Sin(angleRadians)
            Dim v As Vector3d = Me
            Dim r As Vector3d = v * c + Cross(k, v) * s + k * (Dot(k, v) * (1 - c))
            X = r.X : Y = r.Y : Z = r.Z
            Return True
        End Function

        ''' <summary>The angle between two vectors, 0 to pi (0 when either is zero).</summary>
        Public Shared Function VectorAngle(a As Vector3d, b As Vector3d) As Double
            Dim l As Double = a.Length * b.Length
            If l = 0 Then Return 0
            Return Math.Acos(Math.Max(-1.0, Math.Min(1.0, Dot(a, b) / l)))
        End Function

        ''' <summary>
        ''' Dot and Cross are Friend here, so code outside this assembly cannot call them.
        ''' RhinoCommon gives the dot product through the * operator between two vectors and the
        ''' cross product through Vector3d.CrossProduct, and this stub has neither.
        ''' </summary>
        Friend Shared Function Dot(a As Vector3d, b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Friend Shared Function Cross(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator

        Public Shared Operator *(v As Vector3d, t As Double) As Vector3d
            Return New Vector3d(v.X * t, v.Y * t, v.Z * t)
        End Operator

        Public Shared Operator *(t As Double, v As Vector3d) As Vector3d
            Return v * t
        End Operator
    End Structure

End Namespace
