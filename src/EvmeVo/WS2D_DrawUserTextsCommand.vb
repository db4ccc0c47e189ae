' Adds text labels to selected curves, taking each label's text from a user string key, the
' object's name or its layer name, and previews the labels while the user picks curves and
' options. RunCommand loads saved settings into the preview object, then loops a curve picker
' whose options change the settings. When the loop ends it saves the settings and adds the
' preview's annotations as text or leaders. Selection events restart a 300 ms timer; its tick
' hands the selected curves, sorted by X location, to the preview. The shared CreateAnnotationInfo
' places text beside a curve and moves it away from collisions, falling back to a leader.
' RunCommand attaches the event and timer handlers at its start and removes them on both its
' cancel and success exits.
Imports System
Imports System.Collections.Generic
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports System.Windows.Forms
Imports System.Drawing.Text
Imports Rhino.DocObjects
Imports DrawUserTexts.SelteRen

Namespace DrawUserTexts.EvmeVo

''' <summary>
''' Rhino command whose instance state (preview object and timer) is shared between RunCommand and
''' the selection and timer event handlers.
''' </summary>
Friend Class WS2D_DrawUserTextsCommand
  Inherits Command
  Public Sub New()
    ' Rhino only creates one instance of each command class defined in a
    ' plug-in, so it is safe to store a refence in a static property.
    _instance = Me
  End Sub

  Private Shared _instance As WS2D_DrawUserTextsCommand
  Public Shared ReadOnly Property Instance() As WS2D_DrawUserTextsCommand
    Get
      Return _instance
    End Get
  End Property

  Protected Overrides ReadOnly Property CommandContextHelpUrl As String
    Get
      ' Help link points to a section of the HTML manual stored in a Help folder beside the
      ' plug-in assembly.
      Return FileUrlFromPath(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "Help/UserManual.html#add_attributes-based_automatic_annotations"))
    End Get
  End Property

  ''' <returns>The command name as it appears on the Rhino command line.</returns>
  Public Overrides ReadOnly Property EnglishName() As String
    Get
      Return "DrawUserTexts"
    End Get
  End Property

  ''' <summary>
  ''' Preview object kept for the command's lifetime; it is enabled only while RunCommand runs and
  ''' is handed the selected curves by the timer tick.
  ''' </summary>
  Dim AddRefPreview As DrawUserTextsPreview = New DrawUserTextsPreview
  ''' <summary>
  ''' Debounces selection events so that a burst of select and deselect events within 300 ms updates
  ''' the preview only once.
  ''' </summary>
  Dim PreviewTimer As New System.Windows.Forms.Timer With {.Interval = 300}

  Protected Overrides Function RunCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As Result


    ' Collects each distinct user string key found on any curve in the document, so the Attribute
    ' option can list it.
    Dim ExistingAttributes As New List(Of String)
    For Each obj As RhinoObject In doc.Objects.FindByObjectType(ObjectType.Curve)
      For Each s As String In GetUserStrings(obj)
        If Not ExistingAttributes.Contains(s) Then ExistingAttributes.Add(s)
      Next s
    Next
    ' Pseudo keys that CreateAnnotationInfo handles itself: they take the text from the object
    ' name or the layer name instead of a user string.
    ExistingAttributes.Add("#ObjectName")
    ExistingAttributes.Add("#ObjectLayerName")

    AddRefPreview.Enabled = True
    ' These handlers and the Tick handler are removed again on both the cancel path and the
    ' success path.
    AddHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
    AddHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
    AddHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
    AddHandler PreviewTimer.Tick, AddressOf PreviewTimerTick

    ' Each setting is read with a default and pushed into the preview at once, so the first
    ' preview already matches the saved settings.
    Dim TextAttribute As String = Me.PlugIn.Settings.GetString("WS2D_AddRef_Attribute", "Reference")
    AddRefPreview.AttributeKey = TextAttribute
    Dim TextHeight As Double = Me.PlugIn.Settings.GetDouble("WS2D_AddRef_TextHeight", 60.0)
    AddRefPreview.TextHeight = TextHeight
    Dim TextFontName As String = Me.PlugIn.Settings.GetString("WS2D_AddRef_FontName", "Arial")
    AddRefPreview.FontName = TextFontName
    Dim UseCurveLayer As Boolean = Me.PlugIn.Settings.GetBool("WS2D_AddRef_UseCurveLayer", True)
    AddRefPreview.UseCurveLayer = UseCurveLayer


    ' Objects stay selected between loop passes and are not cleared on entry, so the selection
    ' that drives the preview survives each option pick; preselected objects are not taken as
    ' input.
    Dim go As New GetObject()
    go.GeometryFilter = ObjectType.Curve
    go.SubObjectSelect = True
    go.AcceptUndo(False)
    go.AcceptNothing(True)
    go.EnableClearObjectsOnEntry(False)
    go.EnableUnselectObjectsOnExit(False)
    go.DeselectAllBeforePostSelect = False
    go.EnablePreSelect(False, True)
    go.EnablePostSelect(True)
    go.SetCommandPrompt(My.Resources.STD_SelectCurves)
    ' Also serves as the chosen output layer index when labels do not follow the curve's own
    ' layer.
    Dim OriginalCurrentLayerIndex As Integer = doc.Layers.CurrentLayerIndex
    AddRefPreview.LayerIndex = OriginalCurrentLayerIndex


    ' Starts the timer so the preview reflects whatever is already selected.
    RefreshPreview("RunCommand()", Nothing)

    Do
      ' Options are rebuilt on every pass because their displayed values change after each pick.
      go.ClearCommandOptions()
      Dim OptionIndexAttributekey As Integer = go.AddOption(My.Resources.STD_Attribute, TextAttribute)

      ' Text height is kept between 1 and 500 by the option's limits.
      Dim ODblTxtH As OptionDouble = New OptionDouble(TextHeight, 1, 500)
      go.AddOptionDouble(My.Resources.STD_TextHeight, ODblTxtH)

      Dim OptionIndexFontName As Integer = go.AddOption(My.Resources.STD_FontName, TextFontName)

      Dim ToggleCurveLayer As OptionToggle = New OptionToggle(UseCurveLayer, My.Resources.STD_No, My.Resources.STD_Yes)
      go.AddOptionToggle(My.Resources.AddRef_UseCurveLayer, ToggleCurveLayer)

      ' Stays -1 when the Layer option is not offered, so the layer branch below is not taken in
      ' that case.
      Dim OptionIndexCurveLayer As Integer = -1
      If UseCurveLayer = False Then OptionIndexCurveLayer = go.AddOption("Layer", doc.Layers.FindIndex(OriginalCurrentLayerIndex).Name)

      go.SetDefaultString("Enter")

      ' At least one curve, no upper limit; because nothing is accepted, pressing Enter ends the
      ' pick without a selection.
      Dim go_rc As GetResult = go.GetMultiple(1, 0)

      ' Cancel or failure: undo everything the start of RunCommand set up, then return Failure
      ' without saving settings.
      If go.CommandResult() <> Commands.Result.Success Then
        AddRefPreview.Enabled = False
        AddRefPreview.InputCurveObjects = Nothing
        RemoveHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
        RemoveHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
        RemoveHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
        RemoveHandler PreviewTimer.Tick, AddressOf PreviewTimerTick
        PreviewTimer.Stop()
        doc.Views.Redraw()
        Return Commands.Result.Failure
      End If

      ' Any result other than an option pick ends the loop and moves on to adding the labels.
      If go_rc <> GetResult.Option Then Exit Do

      ' Height and toggle options are updated in place by the getter, so they are read back after
      ' every option pick.
      TextHeight = ODblTxtH.CurrentValue
      AddRefPreview.TextHeight = TextHeight
      UseCurveLayer = ToggleCurveLayer.CurrentValue
      AddRefPreview.UseCurveLayer = UseCurveLayer

      If go.OptionIndex() = OptionIndexAttributekey Then

        ' If the dialog returns nothing, the current attribute key is kept.
        TextAttribute = If(Rhino.UI.Dialogs.ShowListBox(My.Resources.AddRef_ExistingAttributes, My.Resources.AddRef_SelectAttribute, ExistingAttributes, TextAttribute), TextAttribute)
        AddRefPreview.AttributeKey = TextAttribute

      ElseIf go.OptionIndex() = OptionIndexFontName Then

        ' Names of every installed font family; the collection is disposed once the names are
        ' copied.
        Dim FontNameList As New List(Of String)
        Dim ifc As New InstalledFontCollection()
        Array.ForEach(ifc.Families, Sub(fontfamily) FontNameList.Add(fontfamily.Name))
        ifc.Dispose()
        TextFontName = If(Rhino.UI.Dialogs.ShowListBox("Font Name", "Select a Font", FontNameList), TextFontName)
        AddRefPreview.FontName = TextFontName

      ElseIf go.OptionIndex() = OptionIndexCurveLayer Then

        Rhino.UI.Dialogs.ShowSelectLayerDialog(OriginalCurrentLayerIndex, "Pick OutPut Layer", True, False, True)
        ' A negative index falls back to the document's current layer.
        If OriginalCurrentLayerIndex >= 0 Then
          AddRefPreview.LayerIndex = OriginalCurrentLayerIndex
        Else
          AddRefPreview.LayerIndex = doc.Layers.CurrentLayerIndex
        End If
      End If

      ' Restart the timer so the preview is redrawn with the new settings.
      RefreshPreview("RunCommand()", Nothing)
    Loop

    ' A selection change that the timer has not applied yet is applied before the labels are added.
    If PreviewTimer.Enabled Then PreviewTimerTick(Nothing, Nothing)

    ' Settings are saved only on this success path.
    Me.PlugIn.Settings.SetString("WS2D_AddRef_Attribute", TextAttribute)
    Me.PlugIn.Settings.SetDouble("WS2D_AddRef_TextHeight", TextHeight)
    Me.PlugIn.Settings.SetString("WS2D_AddRef_FontName", TextFontName)
    Me.PlugIn.Settings.SetBool("WS2D_AddRef_UseCurveLayer", UseCurveLayer)


    ' Adds what the preview last computed; nothing is added when it holds no annotations.
    If AddRefPreview.CreatedAnnotationsInfos IsNot Nothing Then
      For Each i As AnnotationInfo In AddRefPreview.CreatedAnnotationsInfos
        ' Labels that only hold the fallback text are not added.
        If i.IsTextUsingFallBackValue = False Then
          If i.IsLeader = False Then
            doc.Objects.AddText(i.TextEntity, i.Attributes)
          Else
            ' Create the entity.
            Dim newLeader As New Leader()

            ' Set the Properties of the leader.
            newLeader.DimensionStyleId = i.TextEntity.DimensionStyleId
            ' The leader reuses the text and dimension style of the computed text entity and lies
            ' on the world XY plane.
            newLeader.PlainText = i.TextEntity.PlainText
            newLeader.Plane = Plane.WorldXY

            ' Set the line points of the leader.
            newLeader.Points2D = i.LeaderPath2D.ToArray

            ' Add the new leader.
            doc.Objects.AddLeader(newLeader, i.Attributes)

          End If
        End If
      Next
    End If

    ' Same teardown as the cancel path, but the command reports Success.
    AddRefPreview.InputCurveObjects = Nothing
    AddRefPreview.Enabled = False
    RemoveHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
    RemoveHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
    RemoveHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
    RemoveHandler PreviewTimer.Tick, AddressOf PreviewTimerTick
    doc.Views.Redraw()
    Return Commands.Result.Success
  End Function

  ''' <summary>
  ''' Resolves the label text for a curve object, then places it on the curve's longest segment.
  ''' Layer-name text returns Nothing when the layer is missing or unnamed, and an empty key returns
  ''' Nothing. Example: a polyline with segments of length 3, 10 and 4 is labelled on the 10-long
  ''' segment. When there are no segments, the whole curve is used.
  ''' </summary>
  Public Shared Function CreateAnnotationInfo(ByVal CrvObj As CurveObject, ByVal TextHeight As Double, ByVal FontName As String, _
                                              Optional ByVal CurvesToIntersect As List(Of Curve) = Nothing, Optional ByVal CurvesToIgnore As List(Of Curve) = Nothing, _
                                              Optional ByRef ExistingAnnotations As List(Of AnnotationInfo) = Nothing, _
                                              Optional ByVal AttributeKey As String = Nothing, Optional ByVal MissingTextFallbackValue As String = "") As AnnotationInfo

    Dim doc As RhinoDoc = CrvObj.Document
    Dim Text As String = ""
    'GetTextAttribute
    If AttributeKey = "#ObjectName" Then
      Text = CrvObj.Name
    ElseIf AttributeKey = "#ObjectLayerName" Then
      Dim l As Layer = doc.Layers.FindIndex(CrvObj.Attributes.LayerIndex)
      If l IsNot Nothing AndAlso l.HasName Then Text = l.Name Else Return Nothing
    Else
      If String.IsNullOrEmpty(AttributeKey) Then Return Nothing
      Text = RhinoFunctions.GetUserString(CrvObj, AttributeKey, Nothing)
    End If

    Dim segments As Curve() = CrvObj.CurveGeometry.DuplicateSegments
    Dim segmentLength As Double = 0
    Dim LongerSegment As Curve = Nothing
    For Each c As Curve In segments
      If c.GetLength > segmentLength Then
        LongerSegment = c
        segmentLength = c.GetLength
      End If
    Next
    If LongerSegment Is Nothing Then
      LongerSegment = CrvObj.CurveGeometry
    End If

    ' Passes a duplicate of the curve's attributes, so the label gets its own copy.
    Return CreateAnnotationInfo(doc, LongerSegment, CrvObj.Attributes.Duplicate, Text, TextHeight, FontName, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations, MissingTextFallbackValue)

  End Function

  ''' <summary>
  ''' Returns Nothing for a null curve, and for empty text when no fallback is given. Otherwise it
  ''' slides the text along the curve on one side, then along the other side, and finally tries
  ''' leaders until nothing collides.
  ''' </summary>
  Public Shared Function CreateAnnotationInfo(ByVal doc As RhinoDoc, ByVal crv As Curve, ByVal attr As ObjectAttributes, ByVal Text As String, ByVal TextHeight As Double, ByVal FontName As String, _
                                              Optional ByVal CurvesToIntersect As List(Of Curve) = Nothing, Optional ByVal CurvesToIgnore As List(Of Curve) = Nothing,
                                              Optional ByRef ExistingAnnotations As List(Of AnnotationInfo) = Nothing, Optional ByVal MissingTextFallbackValue As String = "") As AnnotationInfo

    If crv Is Nothing Then Return Nothing

    Dim TextString As String = Text
    If String.IsNullOrEmpty(Text) Then
      If String.IsNullOrEmpty(MissingTextFallbackValue) Then Return Nothing
      TextString = MissingTextFallbackValue
    End If

    Dim intersectionResult As Boolean = False

    ' Template style; a document style is reused only when its name starts with RefDimStyle and
    ' every compared property matches.
    Dim textStyle As New DimensionStyle()

    textStyle.TextHeight = TextHeight
    textStyle.TextHorizontalAlignment = TextHorizontalAlignment.Center
    textStyle.TextVerticalAlignment = TextVerticalAlignment.BottomOfBoundingBox
    textStyle.DimensionScale = 1
    textStyle.LeaderArrowType = DimensionStyle.ArrowType.SolidTriangle
    textStyle.LeaderArrowLength = TextHeight
    textStyle.Font = New Rhino.DocObjects.Font(FontName)

    Dim DimStyle As DimensionStyle = Nothing
    ' When several styles match, the last one in table order is kept.
    For Each ds As DimensionStyle In doc.DimStyles
      If ds.Name IsNot Nothing AndAlso ds.Name.StartsWith("RefDimStyle") AndAlso _
         ds.TextHeight = textStyle.TextHeight AndAlso _
         ds.TextHorizontalAlignment = textStyle.TextHorizontalAlignment AndAlso _
         ds.TextVerticalAlignment = textStyle.TextVerticalAlignment AndAlso _
         ds.DimensionScale = textStyle.DimensionScale AndAlso _
         ds.LeaderArrowType = textStyle.LeaderArrowType AndAlso _
         ds.LeaderArrowLength = textStyle.LeaderArrowLength AndAlso _
         ds.Font.FaceName = textStyle.Font.FaceName Then
        DimStyle = ds
      End If
    Next

    If DimStyle Is Nothing Then

      ' First free suffix; for example, with RefDimStyle_0 and RefDimStyle_1 present, the new
      ' style is RefDimStyle_2.
      Dim intCOunt As Integer = 0
      While doc.DimStyles.FindName("RefDimStyle_" & intCOunt) IsNot Nothing
        intCOunt += 1
      End While
      textStyle.Name = "RefDimStyle_" & intCOunt
      DimStyle = doc.DimStyles.FindIndex(doc.DimStyles.Add(textStyle, False))
    End If

    ' The first call measures the real text box height. The second call passes it on so that
    ' taller text is pushed further off the curve. Example: style height 60 and box height 90 give
    ' an offset of 15 + 30 = 45.
    Dim TextBoxHeight As Double = GetTextOnCurve(crv.Domain.Mid, doc, crv, TextString, DimStyle.Id, attr, False).TextBoxHeight
    Dim myAnnotationInfo As AnnotationInfo = GetTextOnCurve(crv.Domain.Mid, doc, crv, TextString, DimStyle.Id, attr, False, TextBoxHeight)

    ' Sliding is tried only when the text is not wider than the whole curve; otherwise the code
    ' goes straight to a leader.
    If myAnnotationInfo.IsLongerThanCurve = False Then
      intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)


      Dim offset As Double = 0

      ' The offset grows by a quarter of the text width, turned from length into curve parameter.
      ' Each step tries mid+offset and then mid-offset, and stops once either leaves the domain.
      While intersectionResult = True
        ' Step in parameter units. Example: text width 200 on a curve 1000 long with domain 0..1
        ' gives a step of 0.05.
        offset += myAnnotationInfo.TextBoxWidth / 4 / crv.GetLength * crv.Domain.Length
        myAnnotationInfo = GetTextOnCurve(crv.Domain.Mid + offset, doc, crv, TextString, DimStyle.Id, attr, False, TextBoxHeight)
        intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)

        If intersectionResult = True Then
          myAnnotationInfo = GetTextOnCurve(crv.Domain.Mid - offset, doc, crv, TextString, DimStyle.Id, attr, False, TextBoxHeight)
          intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
        End If
        ' Bounds are checked after both directions were tried, so the last tries may lie just past
        ' the domain ends.
        If crv.Domain.Mid + offset > crv.Domain.Max Then Exit While
        If crv.Domain.Mid - offset < crv.Domain.Min Then Exit While
      End While
      ' Still colliding: flip to the opposite side of the curve at the middle.
      If intersectionResult = True Then
        myAnnotationInfo = GetTextOnCurve(crv.Domain.Mid, doc, crv, TextString, DimStyle.Id, attr, True, TextBoxHeight)
        intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
      End If

      ' Starting one step below zero makes the first pass test the middle again on the reverse
      ' side before stepping outward.
      offset = -myAnnotationInfo.TextBoxWidth / 4 / crv.GetLength * crv.Domain.Length
      While intersectionResult = True
        offset += myAnnotationInfo.TextBoxWidth / 4 / crv.GetLength * crv.Domain.Length
        myAnnotationInfo = GetTextOnCurve(crv.Domain.Mid + offset, doc, crv, TextString, DimStyle.Id, attr, True, TextBoxHeight)
        intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)

        If intersectionResult = True Then
          myAnnotationInfo = GetTextOnCurve(crv.Domain.Mid - offset, doc, crv, TextString, DimStyle.Id, attr, True, TextBoxHeight)
          intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
        End If
        If crv.Domain.Mid + offset > crv.Domain.Max Then Exit While
        If crv.Domain.Mid - offset < crv.Domain.Min Then Exit While
      End While
    End If

    ' A collision-free placement on the curve is returned as plain text.
    If intersectionResult = False AndAlso myAnnotationInfo.IsLongerThanCurve = False Then
      If TextString = MissingTextFallbackValue Then myAnnotationInfo.IsTextUsingFallBackValue = True
      Return myAnnotationInfo
    Else
      myAnnotationInfo.IsLeader = True

      myAnnotationInfo.Attributes = attr
      ' Leader elbow distance: four text heights, but at least 150. Example: height 60 gives 240,
      ' and diagonal vectors from (240,240) up to (840,840).
      Dim length As Double = 4 * TextHeight
      If length < 150 Then length = 150

      ' 35 elbow vectors: 11 diagonal, 11 steep, 11 shallow and 2 very flat or very steep. They
      ' are tried in this order, each from 5 start points in 4 quadrants, so up to 700 candidates.
      Dim Vectors As New List(Of Vector2d)
      For i As Integer = 0 To 10
        Vectors.Add(New Vector2d(length + i * TextHeight, length + i * TextHeight))
      Next
      For i As Integer = 0 To 10
        Vectors.Add(New Vector2d((length + i * TextHeight) / 2, length + i * TextHeight))
      Next
      For i As Integer = 0 To 10
        Vectors.Add(New Vector2d(length + i * TextHeight, (length + i * TextHeight) / 2))
      Next
      Vectors.Add(New Vector2d(length + 10 * TextHeight, (length + 10 * TextHeight) / 4))
      Vectors.Add(New Vector2d((length + 10 * TextHeight) / 4, length + 10 * TextHeight))

      Dim LeaderStartPoints As New List(Of Point3d)

      ' Start points: the parameter middle, then 30%, 70%, 10% and 90% of the arc length.
      LeaderStartPoints.Add(crv.PointAt(crv.Domain.Mid))
      LeaderStartPoints.Add(crv.PointAtNormalizedLength(0.3))
      LeaderStartPoints.Add(crv.PointAtNormalizedLength(0.7))

      LeaderStartPoints.Add(crv.PointAtNormalizedLength(0.1))
      LeaderStartPoints.Add(crv.PointAtNormalizedLength(0.9))

      'Test different Leader corners to find a clear space

      Dim pntList As New List(Of Point3d)


      intersectionResult = True
      For Each v As Vector2d In Vectors
        'direction 1
        For Each p As Point3d In LeaderStartPoints
          ' Candidate path: start on the curve flattened to z=0, an elbow at start plus the
          ' vector, then a horizontal shelf 200 units long. The text is centred half its width
          ' beyond the shelf end, so it begins at that end.
          Dim TextPlane As Plane = Plane.WorldXY
          pntList.Clear()
          pntList.Add(New Point3d(p.X, p.Y, 0))
          pntList.Add(New Point3d(p.X + v.X, p.Y + v.Y, 0))
          pntList.Add(New Point3d(p.X + v.X + 200, p.Y + v.Y, 0))

          myAnnotationInfo.LeaderPath3D = pntList

          TextPlane.Origin = myAnnotationInfo.LeaderPath3D(2)
          myAnnotationInfo.TextLeftStartPlane = New Plane(TextPlane)
          TextPlane.OriginX += myAnnotationInfo.TextBoxWidth / 2
          myAnnotationInfo.TextEntity = TextEntity.Create(TextString, TextPlane, DimStyle, False, 0, 0)


          ' The first candidate without a collision is returned.
          intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
          If intersectionResult = False Then
            If TextString = MissingTextFallbackValue Then myAnnotationInfo.IsTextUsingFallBackValue = True
            Return myAnnotationInfo
          End If

          'direction 2
          pntList.Clear()
          pntList.Add(New Point3d(p.X, p.Y, 0))
          pntList.Add(New Point3d(p.X - v.X, p.Y + v.Y, 0))
          pntList.Add(New Point3d(p.X - v.X - 200, p.Y + v.Y, 0))

          myAnnotationInfo.LeaderPath3D = pntList
          TextPlane.Origin = myAnnotationInfo.LeaderPath3D(2)
          ' Leftward shelves: the text centre sits half a width left of the shelf end, and
          ' TextLeftStartPlane a further half width left, at the text's left edge.
          TextPlane.OriginX -= myAnnotationInfo.TextBoxWidth / 2
          myAnnotationInfo.TextEntity = TextEntity.Create(TextString, TextPlane, DimStyle, False, 0, 0)

          TextPlane.OriginX -= myAnnotationInfo.TextBoxWidth / 2
          myAnnotationInfo.TextLeftStartPlane = New Plane(TextPlane)

          intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
          If intersectionResult = False Then
            If TextString = MissingTextFallbackValue Then myAnnotationInfo.IsTextUsingFallBackValue = True
            Return myAnnotationInfo
          End If

          'direction 3
          pntList.Clear()
          pntList.Add(New Point3d(p.X, p.Y, 0))
          ' Directions 3 and 4 mirror directions 1 and 2 below the start point.
          pntList.Add(New Point3d(p.X + v.X, p.Y - v.Y, 0))
          pntList.Add(New Point3d(p.X + v.X + 200, p.Y - v.Y, 0))

          myAnnotationInfo.LeaderPath3D = pntList

          TextPlane.Origin = myAnnotationInfo.LeaderPath3D(2)
          myAnnotationInfo.TextLeftStartPlane = New Plane(TextPlane)
          TextPlane.OriginX += myAnnotationInfo.TextBoxWidth / 2
          myAnnotationInfo.TextEntity = TextEntity.Create(TextString, TextPlane, DimStyle, False, 0, 0)

          intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
          If intersectionResult = False Then
            If TextString = MissingTextFallbackValue Then myAnnotationInfo.IsTextUsingFallBackValue = True
            Return myAnnotationInfo
          End If

          'direction 4
          pntList.Clear()
          pntList.Add(New Point3d(p.X, p.Y, 0))
          pntList.Add(New Point3d(p.X - v.X, p.Y - v.Y, 0))
          pntList.Add(New Point3d(p.X - v.X - 200, p.Y - v.Y, 0))

          myAnnotationInfo.LeaderPath3D = pntList
          TextPlane.Origin = myAnnotationInfo.LeaderPath3D(2)
          TextPlane.OriginX -= myAnnotationInfo.TextBoxWidth / 2
          myAnnotationInfo.TextEntity = TextEntity.Create(TextString, TextPlane, DimStyle, False, 0, 0)

          TextPlane.OriginX -= myAnnotationInfo.TextBoxWidth / 2
          myAnnotationInfo.TextLeftStartPlane = New Plane(TextPlane)

          intersectionResult = TextHasIntersections(doc, myAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
          If intersectionResult = False Then
            If TextString = MissingTextFallbackValue Then myAnnotationInfo.IsTextUsingFallBackValue = True
            Return myAnnotationInfo
          End If

        Next

      Next
      ' No clear candidate: the last tried leader is returned and flagged as unsolved.
      myAnnotationInfo.UnsolvedIntersection = intersectionResult

      If TextString = MissingTextFallbackValue Then myAnnotationInfo.IsTextUsingFallBackValue = True
      Return myAnnotationInfo


    End If
  End Function


  ''' <summary>
  ''' Builds a text entity beside the curve at parameter t and fills the info's box, bounding curve
  ''' and left-edge plane.
  ''' </summary>
  Public Shared Function GetTextOnCurve(ByVal t As Double, ByVal doc As RhinoDoc, ByVal crv As Curve, ByVal Text As String, ByVal DimStyleID As Guid, ByVal attr As ObjectAttributes, ByVal ReverseTextSide As Boolean, Optional ByVal RealTextHeight As Double = 0) As AnnotationInfo
    Dim myAnnotationInfo As New AnnotationInfo()
    Dim stext As DimensionStyle = doc.DimStyles.FindId(DimStyleID)
    Dim textLeftOffset As Double = stext.TextHeight / 4

    ' The real height is never less than the style's text height.
    If RealTextHeight <= 0 OrElse RealTextHeight < stext.TextHeight Then
      RealTextHeight = stext.TextHeight
    End If


    Dim xaxis As Vector3d = crv.TangentAt(t)
    xaxis.Z = 0
    ' Keeps text readable: the flattened tangent is reversed when it points more than 90° away
    ' from +X or lies within 2° of +Y. Example: (-1, 0.1) becomes (1, -0.1), and (0, 1) becomes
    ' (0, -1).
    If Math.Abs(Vector3d.VectorAngle(xaxis, Vector3d.XAxis)) > Math.PI / 2 OrElse Math.Abs(Vector3d.VectorAngle(xaxis, Vector3d.YAxis)) < 2 * Math.PI / 180 Then
      xaxis.Reverse()
    End If

    Dim yaxis As Vector3d = xaxis
    yaxis.Rotate(Math.PI / 2, Vector3d.ZAxis)
    yaxis.Unitize()


    ' Normal side: with bottom alignment, the text bottom sits a quarter text height off the
    ' curve, plus any extra real height.
    yaxis *= textLeftOffset + (RealTextHeight - stext.TextHeight)

    Dim TextPointAt As Point3d = crv.PointAt(t)
    TextPointAt.Z = 0
    If ReverseTextSide Then
      Dim Offset As Vector3d = yaxis
      Offset.Unitize()
      ' Reverse side: the origin moves a quarter height plus the full real height the other way.
      ' Example: height 60 moves it 75 down, leaving the text top 15 from the curve.
      Offset *= textLeftOffset + RealTextHeight
      Offset.Reverse()
      TextPointAt.Transform(Transform.Translation(Offset))

    Else


      TextPointAt.Transform(Transform.Translation(yaxis))
    End If

    Dim TextObj As TextEntity = TextEntity.Create(Text, New Plane(TextPointAt, xaxis, yaxis), stext, False, 0, 0)
    myAnnotationInfo.TextEntity = TextObj
    myAnnotationInfo.Box = RhinoFunctions.GetBox(TextObj)
    myAnnotationInfo.BoundingCurve = RhinoFunctions.GetTextEntityBoundingCurve(TextObj)
    ' Compared with the whole curve's length, not only the part beside the text.
    myAnnotationInfo.IsLongerThanCurve = myAnnotationInfo.TextBoxWidth > crv.GetLength()

    ' The text is centred, so moving back half its width along the text direction gives its left
    ' edge.
    Dim pln As New Plane(TextObj.Plane)
    xaxis.Unitize()
    xaxis.Reverse()
    xaxis *= myAnnotationInfo.TextBoxWidth / 2
    pln.Translate(xaxis)
    myAnnotationInfo.TextLeftStartPlane = pln
    myAnnotationInfo.Attributes = attr
    Return myAnnotationInfo
  End Function
  ''' <summary>
  ''' True when the text's bounding curve crosses any curve to intersect that is not ignored, or any
  ''' existing annotation's box or leader. Returns False outright when there are no curves to
  ''' intersect or no text entity. A tolerance of 0 means the document's absolute tolerance.
  ''' </summary>
  Private Shared Function TextHasIntersections(ByVal doc As RhinoDoc, ByRef TestedAnnotationInfo As AnnotationInfo,
                                               ByVal CurvesToIntersect As List(Of Curve),
                                               Optional ByVal CurvesToIgnore As List(Of Curve) = Nothing,
                                               Optional ByRef ExistingAnnotations As List(Of AnnotationInfo) = Nothing, Optional ByVal Tolerance As Double = 0) As Boolean
    If Tolerance = 0 Then Tolerance = doc.ModelAbsoluteTolerance
    If CurvesToIntersect Is Nothing OrElse CurvesToIntersect.Count = 0 OrElse TestedAnnotationInfo.TextEntity Is Nothing Then Return False
    ' Recomputed so callers that moved TextEntity, such as the leader search, are tested at the
    ' new position.
    TestedAnnotationInfo.BoundingCurve = RhinoFunctions.GetTextEntityBoundingCurve(TestedAnnotationInfo.TextEntity)
    For Each c As Curve In CurvesToIntersect

      If c IsNot Nothing Then
        If CurvesToIgnore Is Nothing OrElse CurvesToIgnore.Contains(c) = False Then

          Dim inct As Rhino.Geometry.Intersect.CurveIntersections
          inct = Rhino.Geometry.Intersect.Intersection.CurveCurve(c, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance)

          If inct.Count > 0 Then
            Return True
          End If
        End If
      End If
    Next

    If ExistingAnnotations IsNot Nothing AndAlso ExistingAnnotations.Count > 0 Then

      For Each ai As AnnotationInfo In ExistingAnnotations
        ' Existing leaders are tested against the tested leader's segments and against its text
        ' box.
        If ai.IsLeader AndAlso ai.LeaderCurves IsNot Nothing AndAlso ai.LeaderCurves.Count > 0 Then
          For Each lc As LineCurve In ai.LeaderCurves
            If TestedAnnotationInfo.IsLeader AndAlso TestedAnnotationInfo.LeaderCurves IsNot Nothing AndAlso TestedAnnotationInfo.LeaderCurves.Count > 0 Then
              For Each ltc As LineCurve In TestedAnnotationInfo.LeaderCurves
                Dim inct As Rhino.Geometry.Intersect.CurveIntersections
                inct = Rhino.Geometry.Intersect.Intersection.CurveCurve(lc, ltc, Tolerance, Tolerance)
                If inct.Count > 0 Then
                  Return True
                End If
              Next
            End If
            If TestedAnnotationInfo.BoundingCurve IsNot Nothing AndAlso Rhino.Geometry.Intersect.Intersection.CurveCurve(lc, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance).Count > 0 Then
              Return True
            End If
          Next
        End If
        If ai.BoundingCurve Is Nothing Then MsgBox("WS2D AddRef Error: TextEntity BoundingboxCurves was undefined", MsgBoxStyle.Exclamation, "Warning")
        ' Box against box, then the tested leader's segments against the existing box.
        If Rhino.Geometry.Intersect.Intersection.CurveCurve(ai.BoundingCurve, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance).Count > 0 Then
          Return True
        End If
        If TestedAnnotationInfo.IsLeader AndAlso TestedAnnotationInfo.LeaderCurves IsNot Nothing AndAlso TestedAnnotationInfo.LeaderCurves.Count > 0 Then
          For Each ltc As LineCurve In TestedAnnotationInfo.LeaderCurves
            If Rhino.Geometry.Intersect.Intersection.CurveCurve(ai.BoundingCurve, ltc, Tolerance, Tolerance).Count > 0 Then
              Return True
            End If
          Next
        End If

      Next
    End If
    Return False
  End Function

  ''' <summary>
  ''' Restarting the timer collapses rapid selection events into one tick. Its loose signature lets
  ''' it serve as the document event handler and also be called directly.
  ''' </summary>
  Sub RefreshPreview(sender As Object, e As Object)
    PreviewTimer.Stop()
    PreviewTimer.Start()
  End Sub

  Private Sub PreviewTimerTick(sender As Object, e As EventArgs)
    ' Stopped first so that each restart leads to exactly one refresh.
    PreviewTimer.Stop()

    Dim CrvObjList As New List(Of CurveObject)
    ' Reads the selection of the active document, not of the document passed to RunCommand.
    For Each rhObj As RhinoObject In RhinoDoc.ActiveDoc.Objects.GetSelectedObjects(False, False)
      If rhObj.Geometry.ObjectType = Rhino.DocObjects.ObjectType.Curve Then
        CrvObjList.Add(TryCast(rhObj, CurveObject))
      End If

    Next
    ' Ordered with SortByXLocation before being handed to the preview, then the views are redrawn.
    CrvObjList = SortByXLocation(CrvObjList)

    AddRefPreview.InputCurveObjects = CrvObjList
    RhinoDoc.ActiveDoc.Views.Redraw()
  End Sub


End Class
End Namespace
