' A Rhino display conduit that previews each group's box, outlines and chosen base curves, plus
' the annotations computed for them. Assigning PreviewCurvesObjectsGroups, MustAddRef or
' TextHeight runs ComputeAnnotations, which rebuilds the annotation list that PostDrawObjects then
' draws over the group geometry. DrawForeground adds a legend explaining the four icons whenever
' groups are present. Because each of those setters recomputes everything, setting all three costs
' three full passes, and changing a group in place redraws it but leaves its annotations stale
' until one of them is set again.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports DrawUserTexts.SelteRen

Namespace DrawUserTexts.EvmeVo
Public Class OutLineToLinePreview
    Inherits DisplayConduit

    Dim _PreviewCurvesObjectsGroups As List(Of CurveObjectsGroup)
    Public Property PreviewCurvesObjectsGroups() As List(Of CurveObjectsGroup)
        Get
            ' When nothing was assigned, callers get a new empty list each time, so items added to
            ' it are never kept.
            If _PreviewCurvesObjectsGroups Is Nothing Then
                Return New List(Of CurveObjectsGroup)
            Else
                Return _PreviewCurvesObjectsGroups
            End If
        End Get
        Set(ByVal value As List(Of CurveObjectsGroup))
            _PreviewCurvesObjectsGroups = value
            ' Recomputing here is the only trigger; editing the returned list in place does not
            ' rebuild annotations.
            ComputeAnnotations()
        End Set
    End Property

    ReadOnly Property PreviewCurves() As List(Of Curve)
        Get
            Dim tmpCurves As New List(Of Curve)
            ' Gathers the active outline side of every non-null group; ComputeAnnotations passes
            ' this set to CreateAnnotationInfo as all preview curves.
            For Each objGrp As CurveObjectsGroup In _PreviewCurvesObjectsGroups
                If objGrp IsNot Nothing Then tmpCurves.AddRange(objGrp.CurrentOutlines)
            Next
            Return tmpCurves
        End Get
    End Property


    Private _MustAddRef As Boolean = False
    ''' <summary>
    ''' Set it to true to display the Reference to user.
    ''' </summary>
    Public Property MustAddRef() As Boolean
        Get
            Return _MustAddRef
        End Get
        Set(ByVal value As Boolean)
            _MustAddRef = value
            ComputeAnnotations()
        End Set
    End Property

    Private _TextHeight As Double = 60.0
    Public Property TextHeight() As Double
        Get
            Return _TextHeight
        End Get
        Set(ByVal value As Double)
            _TextHeight = value
            ComputeAnnotations()
        End Set
    End Property

    ''' <summary>
    ''' The user-text key whose value labels a group.
    ''' </summary>
    Public Property ReferenceAttrKey As String

    ''' <summary>
    ''' Loaded once per conduit and shared by the per-group sprites and the legend rows.
    ''' </summary>
    Private IconUndefinedBitmap As New Rhino.Display.DisplayBitmap(New Bitmap(My.Resources.Icon_Undefined))
    Private IconUnmanagedBitmap As New Rhino.Display.DisplayBitmap(New Bitmap(My.Resources.Icon_Unmanaged))
    Private IconErrorBitmap As New Rhino.Display.DisplayBitmap(New Bitmap(My.Resources.Icon_Error))
    Private IconUserDefinedBitmap As New Rhino.Display.DisplayBitmap(New Bitmap(My.Resources.Icon_UserDefined))

    ''' <summary>
    ''' The same list instance is cleared and refilled on every recompute, and the partial list is
    ''' passed into CreateAnnotationInfo while it is being built.
    ''' </summary>
    Private _CreatedAnnotationsInfos As New List(Of AnnotationInfo)

    ''' <summary>
    ''' The final "Output" of the CMD.
    ''' </summary>
    ReadOnly Property CreatedAnnotationsInfos As List(Of AnnotationInfo)
        Get
            Return _CreatedAnnotationsInfos
        End Get
    End Property

    Private Sub ComputeAnnotations()
        ' Clearing first means that turning MustAddRef off leaves no annotations to draw.
        _CreatedAnnotationsInfos.Clear()

        If MustAddRef AndAlso Me.PreviewCurvesObjectsGroups IsNot Nothing AndAlso Me.PreviewCurvesObjectsGroups.Count > 0 Then
            Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
            ' The meter spans 0 to Count-1 and each group, including null ones, advances it by
            ' one.
            Rhino.UI.StatusBar.ShowProgressMeter(0, _PreviewCurvesObjectsGroups.Count - 1, "Generating Annotations", True, True)
            For Each objgrp As CurveObjectsGroup In _PreviewCurvesObjectsGroups
                Rhino.UI.StatusBar.UpdateProgressMeter(1, False)
                If objgrp Is Nothing Then Continue For
                Dim rslt As AnnotationInfo = Nothing
                If objgrp.CurrentOutlines.Count <> 0 Then
                    ' The annotation is placed on the last curve of the active outlines and
                    ' labelled with the group's Reference, in Verdana at _TextHeight.
                    rslt = WS2D_DrawUserTextsCommand.CreateAnnotationInfo(doc, objgrp.CurrentOutlines(objgrp.CurrentOutlines.Count - 1), objgrp.Item(0).Attributes, objgrp.Reference, _TextHeight, "Verdana", PreviewCurves, objgrp.CurrentOutlines, _CreatedAnnotationsInfos, "")
                End If
                If rslt IsNot Nothing Then
                    _CreatedAnnotationsInfos.Add(rslt)
                Else
                    ' Reached both for groups without active outlines and when
                    ' CreateAnnotationInfo returns Nothing; such groups get no annotation.
                    RhinoApp.WriteLine("Error - AnnotationRslt is nothing ({0})", objgrp.Reference)
                End If
            Next
            RhinoApp.WriteLine("Created annotations: " & _CreatedAnnotationsInfos.Count)
            Rhino.UI.StatusBar.HideProgressMeter()
        End If
    End Sub

    ''' <summary>
    ''' Let's draw some boxes and outlines
    ''' </summary>
    Protected Overrides Sub PostDrawObjects(e As DrawEventArgs)
        If _PreviewCurvesObjectsGroups IsNot Nothing AndAlso _PreviewCurvesObjectsGroups.Count > 0 Then
            ' Drawing always in front without depth writes or tests keeps the preview visible
            ' through model geometry.
            e.Display.DepthMode = Rhino.Display.DepthMode.AlwaysInFront
            e.Display.EnableDepthWriting(False)
            e.Display.EnableDepthTesting(False)

            For Each objGrp As CurveObjectsGroup In _PreviewCurvesObjectsGroups
                If objGrp Is Nothing Then Continue For

                ' Drawing order matters: box, then the inactive side faded, then unchosen segments
                ' in red, and the active outlines last so they sit on top.
                e.Display.DrawBox(objGrp.Box, Color.Pink)

                For Each crv In objGrp.OtherOutlines
                    If crv Is Nothing Then Continue For
                    e.Display.DrawCurve(crv, color:=Color.FromArgb(50, Drawing.Color.LightGray), thickness:=2)
                Next

                ' These are the group's curve segments whose indexes are not in
                ' CustomBaseCurveIndexList.
                For Each crv In objGrp.CustomBaseCurveOffList
                    If crv Is Nothing Then Continue For
                    e.Display.DrawCurve(crv, color:=Drawing.Color.Red, thickness:=2)
                Next

                For Each crv In objGrp.CurrentOutlines
                    If crv Is Nothing Then Continue For
                    e.Display.DrawCurve(crv, color:=Drawing.Color.LightGreen, thickness:=3)
                Next

                If objGrp.CurrentOutlines Is Nothing OrElse objGrp.CurrentOutlines.Count = 0 Then
                    ' An error icon at the box centre marks a group whose outlines could not be
                    ' created.
                    e.Display.DrawSprite(IconErrorBitmap, e.Viewport.WorldToClient(objGrp.Box.Center), 20)

                Else
                    ' PartID yields "Undefined" when a keyed group's first curve has no value
                    ' under its key.
                    If objGrp.PartID.StartsWith("Undefined") Then
                        e.Display.DrawSprite(IconUndefinedBitmap, e.Viewport.WorldToClient(objGrp.Box.Center), 20)
                    End If

                    If objGrp.CustomBaseCurveIndexList IsNot Nothing AndAlso objGrp.CustomBaseCurveIndexList.Count > 0 Then
                        ' The icon sits at 40% of the length of the outline indexed by the
                        ' chosen-base count minus one; with two chosen segments it is placed on
                        ' CurrentOutlines(1).
                        Dim iconPoint As Point3d = objGrp.CurrentOutlines(objGrp.CustomBaseCurveIndexList.Count - 1).PointAtNormalizedLength(0.4)
                        e.Display.DrawSprite(IconUserDefinedBitmap, e.Viewport.WorldToClient(iconPoint), 20)
                    End If

                End If

            Next


            If MustAddRef Then
                'draw annotations
                For Each annot As AnnotationInfo In _CreatedAnnotationsInfos
                    Dim color As System.Drawing.Color
                    ' Dark red flags an annotation whose intersection was left unsolved; dark
                    ' green all others.
                    If annot.UnsolvedIntersection Then
                        color = System.Drawing.Color.DarkRed
                    Else
                        color = System.Drawing.Color.DarkGreen
                    End If

                    If annot.IsLeader = False Then
                        e.Display.DrawAnnotation(annot.TextEntity, color)
                    Else
                        ' A leader annotation draws an arrow from point 1 back to point 0, a line
                        ' from point 1 to point 2, then its text.
                        e.Display.DrawArrow(New Rhino.Geometry.Line(annot.LeaderPath3D(1), annot.LeaderPath3D(0)), color, 15.0, 0.0)
                        e.Display.DrawLine(New Rhino.Geometry.Line(annot.LeaderPath3D(1), annot.LeaderPath3D(2)), color)
                        e.Display.DrawAnnotation(annot.TextEntity, color)
                    End If
                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Add a simple supportExplanation to the worksession
    ''' </summary>
    Protected Overrides Sub DrawForeground(e As DrawEventArgs)
        MyBase.DrawForeground(e)
        e.Display.DepthMode = Rhino.Display.DepthMode.AlwaysInFront
        e.Display.EnableDepthWriting(False)
        e.Display.EnableDepthTesting(False)

        If _PreviewCurvesObjectsGroups IsNot Nothing AndAlso _PreviewCurvesObjectsGroups.Count > 0 Then

            Dim langId As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
            ' Setting the thread's UI culture to Rhino's language makes My.Resources return the
            ' legend strings in that language.
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(langId)

            ' The frame width is the widest of the four legend strings at 12 pt Arial plus 35
            ' pixels for the icon column and margin.
            Dim frameWidth As Double = e.Display.Measure2dText(My.Resources.OTL_Str_AttributePartIdMissing, New Rhino.Geometry.Point2d(0, 0), False, 0, 12, "Arial").Width + 35
            frameWidth = Math.Max(frameWidth, e.Display.Measure2dText(My.Resources.OTL_Str_DetectionUnsafe, New Rhino.Geometry.Point2d(0, 0), False, 0, 12, "Arial").Width + 35)
            frameWidth = Math.Max(frameWidth, e.Display.Measure2dText(My.Resources.OTL_Str_UserDefinedCurves, New Rhino.Geometry.Point2d(0, 0), False, 0, 12, "Arial").Width + 35)
            frameWidth = Math.Max(frameWidth, e.Display.Measure2dText(My.Resources.OTL_err_FailedCreateOutlines, New Rhino.Geometry.Point2d(0, 0), False, 0, 12, "Arial").Width + 35)

            ' The frame starts at (35,45) and is 106 pixels tall, enough for four rows spaced 25
            ' pixels apart from y=60 to y=135, filled with semi-transparent grey.
            e.Display.Draw2dRectangle(New Rectangle(35, 45, frameWidth, 106), Drawing.Color.Black, 2, Color.FromArgb(210, 180, 180, 180))

            ' Each row puts its icon centred at x=50 and its text at x=65, two pixels above the
            ' icon centre.
            e.Display.DrawSprite(IconUndefinedBitmap, New Rhino.Geometry.Point2d(50, 60), 20)
            e.Display.Draw2dText(My.Resources.OTL_Str_AttributePartIdMissing, Drawing.Color.Black, New Rhino.Geometry.Point2d(65, 58), False, 12, "Arial")

            e.Display.DrawSprite(IconUnmanagedBitmap, New Rhino.Geometry.Point2d(50, 85), 20)
            e.Display.Draw2dText(My.Resources.OTL_Str_DetectionUnsafe, Drawing.Color.Black, New Rhino.Geometry.Point2d(65, 83), False, 12, "Arial")

            e.Display.DrawSprite(IconUserDefinedBitmap, New Rhino.Geometry.Point2d(50, 110), 20)
            e.Display.Draw2dText(My.Resources.OTL_Str_UserDefinedCurves, Drawing.Color.Black, New Rhino.Geometry.Point2d(65, 108), False, 12, "Arial")

            e.Display.DrawSprite(IconErrorBitmap, New Rhino.Geometry.Point2d(50, 135), 20)
            e.Display.Draw2dText(My.Resources.OTL_err_FailedCreateOutlines, Drawing.Color.Black, New Rhino.Geometry.Point2d(65, 133), False, 12, "Arial")

        End If

    End Sub


End Class

End Namespace
