' Holds everything computed for one curve label: its text entity, box, placement plane, optional
' leader path, outline curve, object attributes and status flags. Most members are plain stored
' values. TextBoxWidth and TextBoxHeight are derived from Box on each read, and setting
' LeaderPath3D rebuilds LeaderPath2D. LeaderCurves turns the first three leader points into two
' segments that share point 1, the same shape the preview conduit draws.
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports DrawUserTexts.SelteRen.RhinoFunctions

Namespace DrawUserTexts.EvmeVo
Public Class AnnotationInfo

    ''' <summary>
    ''' Box is a structure, so this starts as a default box; the width and height properties read
    ''' from it, so replacing Box changes them.
    ''' </summary>
    Private _Box As New Box
    Private _TextEntity As TextEntity = Nothing
    Private _LongerThanCurve As Boolean = False
    Private _IsLeader As Boolean = False
    ''' <summary>
    ''' Kept in step with _LeaderPath3D only by the LeaderPath3D setter; adding points to the list
    ''' returned by the LeaderPath3D getter leaves this flat copy stale.
    ''' </summary>
    Private _LeaderPath2D As New List(Of Point2d)
    Private _LeaderPath3D As New List(Of Point3d)
    Private _BoundingCurve As PolylineCurve
    Private _TextAttributes As ObjectAttributes
    Private _UnsolvedIntersection As Boolean = False
    Private _Attributes As New ObjectAttributes
    Private _IsTextUsingFallBackValue As Boolean = False
    Private _TextLeftStartPlane As Plane

    Public Property UnsolvedIntersection As Boolean
        Get
            Return _UnsolvedIntersection
        End Get
        Set(value As Boolean)
            _UnsolvedIntersection = value
        End Set
    End Property

    Public Property IsTextUsingFallBackValue As Boolean
        Get
            Return _IsTextUsingFallBackValue
        End Get
        Set(value As Boolean)
            _IsTextUsingFallBackValue = value
        End Set
    End Property

    Public Property Box As Box
        Get
            Return _Box
        End Get
        Set(value As Box)
            _Box = value
        End Set
    End Property

    Public Property TextEntity As TextEntity
        Get
            Return _TextEntity
        End Get
        Set(value As TextEntity)
            _TextEntity = value
        End Set
    End Property

    Public Property IsLongerThanCurve As Boolean
        Get
            Return _LongerThanCurve
        End Get
        Set(value As Boolean)
            _LongerThanCurve = value
        End Set
    End Property

    Public Property TextLeftStartPlane As Plane
        Get
            Return _TextLeftStartPlane
        End Get
        Set(value As Plane)
            _TextLeftStartPlane = value
        End Set
    End Property

    Public ReadOnly Property TextBoxWidth As Double
        Get
            Return GetMaxLength(Me.Box)
        End Get
    End Property

    Public ReadOnly Property TextBoxHeight As Double
        Get
            Return GetMinLength(Me.Box)
        End Get
    End Property

    Public Property IsLeader As Boolean
        Get
            Return _IsLeader
        End Get
        Set(value As Boolean)
            _IsLeader = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, so the list instance never changes; the LeaderPath3D setter clears and refills it
    ''' in place, and callers holding a reference see the new points.
    ''' </summary>
    Public ReadOnly Property LeaderPath2D As List(Of Point2d)
        Get
            Return _LeaderPath2D
        End Get
    End Property

    Public Property LeaderPath3D As List(Of Point3d)
        Get
            Return _LeaderPath3D
        End Get
        Set(value As List(Of Point3d))
            ' Stores the caller's list itself, then projects each point onto XY by dropping Z,
            ' e.g. (4, 2, 7) becomes (4, 2), keeping the same count and order.
            _LeaderPath3D = value
            Me.LeaderPath2D.Clear()
            For Each item In Me.LeaderPath3D
                Me.LeaderPath2D.Add(New Point2d(item.X, item.Y))
            Next
        End Set
    End Property

    Public ReadOnly Property LeaderCurves As List(Of LineCurve)
        Get
            ' Fewer than three points gives an empty list, and points after index 2 are ignored;
            ' both segments start at point 1, one running to point 0 and one to point 2.
            If _LeaderPath3D Is Nothing Or _LeaderPath3D.Count < 3 Then Return New List(Of LineCurve)
            Return New List(Of LineCurve) From {
                    New LineCurve(_LeaderPath3D(1), _LeaderPath3D(0)),
                    New LineCurve(_LeaderPath3D(1), _LeaderPath3D(2))
                    }
        End Get
    End Property

    Public Property BoundingCurve As PolylineCurve
        Get
            Return _BoundingCurve
        End Get
        Set(value As PolylineCurve)
            _BoundingCurve = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as a fresh ObjectAttributes; the preview overwrites its LayerIndex when curve layers
    ''' are not used, and reads it to pick the drawing color.
    ''' </summary>
    Public Property Attributes As ObjectAttributes
        Get
            Return _Attributes
        End Get
        Set(value As ObjectAttributes)
            _Attributes = value
        End Set
    End Property

End Class

End Namespace
