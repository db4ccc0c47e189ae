' Draws a live preview of user-text labels for a set of curve objects. Setting InputCurveObjects,
' TextHeight, AttributeKey or FontName immediately rebuilds the cached AnnotationInfo list through
' ComputeAnnotations, which asks WS2D_DrawUserTextsCommand.CreateAnnotationInfo for one label per
' curve. UseCurveLayer, LayerIndex, LayerID and MissingTextFallbackValue do not trigger a rebuild,
' so they take effect only once one of the triggering properties is set after them.
' PostDrawObjects draws the cached labels, and any leaders, in their layer colors on every redraw.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.UI

Namespace DrawUserTexts.EvmeVo
Friend Class DrawUserTextsPreview

    Inherits DisplayConduit

    Private IconUndefinedBitmap As New DisplayBitmap(New System.Drawing.Bitmap(My.Resources.Icon_Undefined))
    ''' <summary>
    ''' Passed as the fallback argument on every rebuild; changing it alone does not rebuild.
    ''' </summary>
    Private _MissingTextFallbackValue As String = "???"
    Private _InputCurveObjects As New List(Of CurveObject)
    Private _TextHeight As Double
    Private _AttributeKey As String
    Private _FontName As String
    Private _UseCurveLayer As Boolean
    Private _LayerIndex As Integer
    Private _LayerID As Guid
    Private _CreatedAnnotationsInfos As New List(Of AnnotationInfo)

    Public Property MissingTextFallbackValue As String
        Get
            Return _MissingTextFallbackValue
        End Get
        Set(value As String)
            _MissingTextFallbackValue = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list on each read and skips Nothing entries, so its indices drift from
    ''' InputCurveObjects when any entry is Nothing; it returns Nothing if the backing list is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property InputCurves As List(Of Curve)
        Get
            If _InputCurveObjects Is Nothing Then Return Nothing

            Dim c As New List(Of Curve)
            For Each oRef In _InputCurveObjects
                If oRef IsNot Nothing Then c.Add(oRef.CurveGeometry)
            Next

            Return c
        End Get
    End Property

    Public Property InputCurveObjects As List(Of CurveObject)
        Get
            Return _InputCurveObjects
        End Get
        Set(value As List(Of CurveObject))
            ' Assigning Nothing or an empty list still empties the cached labels, because
            ' ComputeAnnotations clears before it checks the input.
            _InputCurveObjects = value
            ComputeAnnotations(MissingTextFallbackValue)
        End Set
    End Property

    Public Property TextHeight As Double
        Get
            Return _TextHeight
        End Get
        Set(value As Double)
            _TextHeight = value
            ComputeAnnotations(MissingTextFallbackValue)
        End Set
    End Property

    Public Property AttributeKey As String
        Get
            Return _AttributeKey
        End Get
        Set(value As String)
            _AttributeKey = value
            ComputeAnnotations(MissingTextFallbackValue)
        End Set
    End Property

    Public Property FontName As String
        Get
            Return _FontName
        End Get
        Set(value As String)
            _FontName = value
            ComputeAnnotations(MissingTextFallbackValue)
        End Set
    End Property

    Public Property UseCurveLayer As Boolean
        Get
            Return _UseCurveLayer
        End Get
        Set(value As Boolean)
            ' Read only inside ComputeAnnotations, so a change here, like one to LayerIndex, shows
            ' only after the next rebuild.
            _UseCurveLayer = value
        End Set
    End Property

    Public Property LayerIndex As Integer
        Get
            Return _LayerIndex
        End Get
        Set(value As Integer)
            _LayerIndex = value
        End Set
    End Property

    ''' <summary>
    ''' The output layer's id. Setting it also sets LayerIndex, which places the labels.
    ''' </summary>
    Public Property LayerID As Guid
        Get
            Return _LayerID
        End Get
        Set(value As Guid)
            _LayerID = value
            ' Looks the id up in the active document; an id with no matching layer leaves
            ' LayerIndex at its old value.
            Dim l As Layer = RhinoDoc.ActiveDoc.Layers.FindId(value)
            If l IsNot Nothing Then LayerIndex = l.Index
        End Set
    End Property

    Public ReadOnly Property CreatedAnnotationsInfos As List(Of AnnotationInfo)
        Get
            Return _CreatedAnnotationsInfos
        End Get
    End Property

    ''' <summary>
    ''' The parameter shadows the property of the same name; every call in this class passes the
    ''' property, so the empty default is not used here.
    ''' </summary>
    Private Sub ComputeAnnotations(Optional MissingTextFallbackValue As String = "")

        _CreatedAnnotationsInfos.Clear()

        If Me.InputCurves IsNot Nothing AndAlso Me.InputCurves.Count > 0 Then
            Dim lastIndex = Me.InputCurveObjects.Count - 1

            Call StatusBar.ShowProgressMeter(0, lastIndex, My.Resources.AddRef_GeneratingAnnotations, True, True)
            For Each crvObj In Me.InputCurveObjects


                ' The meter advances one step per entry before the Nothing check, so skipped
                ' entries still count.
                Call StatusBar.UpdateProgressMeter(1, False)

                If crvObj Is Nothing Then Continue For

                ' Receives all input curves and the labels already accepted in this pass, so the
                ' label made for one curve can depend on the order of InputCurveObjects.
                Dim iTextInfo As AnnotationInfo = WS2D_DrawUserTextsCommand.CreateAnnotationInfo(crvObj,
                                                                                                 TextHeight,
                                                                                                 FontName,
                                                                                                 Me.InputCurves,
                                                                                                 Nothing,
                                                                                                 _CreatedAnnotationsInfos,
                                                                                                 AttributeKey,
                                                                                                 MissingTextFallbackValue)

                ' A Nothing result leaves that curve without a label.
                If iTextInfo Is Nothing Then Continue For

                ' With UseCurveLayer on, the layer chosen by CreateAnnotationInfo stays.
                If UseCurveLayer = False Then iTextInfo.Attributes.LayerIndex = LayerIndex


                _CreatedAnnotationsInfos.Add(iTextInfo)

            Next
            Call StatusBar.HideProgressMeter()

        End If

    End Sub
    Protected Overrides Sub PostDrawObjects(e As DrawEventArgs)
        Dim rhDoc As RhinoDoc = RhinoDoc.ActiveDoc

        ' Draws the labels over scene geometry so they are not hidden behind it.
        e.Display.DepthMode = Rhino.Display.DepthMode.AlwaysInFront

        For Each item In _CreatedAnnotationsInfos
            ' An index with no matching layer falls back to the current layer's color.
            Dim iLayer As Layer = rhDoc.Layers.FindIndex(item.Attributes.LayerIndex)
            If iLayer Is Nothing Then iLayer = rhDoc.Layers.CurrentLayer
            If item.IsLeader = False Then

                e.Display.DrawAnnotation(item.TextEntity, iLayer.Color)

            Else
                ' Leader items need at least three path points here; the arrow runs from point 1
                ' to point 0 with screen size 15 and relative size 0, then a plain line runs from
                ' point 1 to point 2.
                e.Display.DrawArrow(New Line(item.LeaderPath3D(1), item.LeaderPath3D(0)), iLayer.Color, 15, 0)
                e.Display.DrawLine(New Line(item.LeaderPath3D(1), item.LeaderPath3D(2)), iLayer.Color)
                e.Display.DrawAnnotation(item.TextEntity, iLayer.Color)

            End If
        Next

    End Sub


End Class

End Namespace
