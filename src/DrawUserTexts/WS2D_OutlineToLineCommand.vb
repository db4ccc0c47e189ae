' Turns selected curves into drafting marks: short tick segments offset along each border of a
' part, or small arrow wings at the ends of its base curves, added on a chosen layer together with
' the annotations the preview built when references are requested. While the prompt is open,
' selection events restart a debounce timer whose tick regroups the selected curves (one per
' curve, by Rhino group, by reference user text, or both), finds each group's orientation box and
' borders, and builds the mark curves into the shared preview. Options change the instance fields
' that the next rebuild reads. Two picking helpers, flipping one part's offset side and choosing
' base curves by hand, run at the start of the following prompt pass. On finish the settings are
' saved, the preview's curves and annotations are written to the document, and the event handlers
' are detached.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports System.Drawing
Imports DrawUserTexts.EvmeVo
Imports DrawUserTexts.SelteRen
Imports System.Globalization
Imports System.Windows.Forms


Namespace DrawUserTexts.DrawUserTexts
''' <summary>
''' Command state lives in instance fields, so the timer tick, the option loop and the border and
''' mark builders all read the same Type, lengths and grouping mode rather than receiving them as
''' arguments.
''' </summary>
Public Class WS2D_OutlineToLineCommand
  Inherits SelteRenCommand

  ''' <summary>
  ''' Saved to settings as a byte. Values 0 to 2 also equal the positions in the Type option list,
  ''' so the picked list index is assigned straight to the field.
  ''' </summary>
  Public Enum OTLMode As Byte

    Auto = 0

    Outline = 1

    Arrow = 2

  End Enum

  ''' <summary>
  ''' Filled from the GroupingMode enum option's list index, so the members must stay in this order
  ''' with values 0 to 3.
  ''' </summary>
  Public Enum OTL_GroupingMode As Integer

    None = 0

    Group = 1

    PartID = 2

    Both = 3

  End Enum


  ''' <summary>
  ''' Help page opened for this command from the command line.
  ''' </summary>
  Protected Overrides ReadOnly Property CommandContextHelpUrl As String
    Get
      Return "https://wiki.selteren.example/doku.php?id=start:plugins:drawusertexts:drawusertexts-usermanual#outlinetoline"
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "OutlineToLine"
    End Get
  End Property

  ''' <summary>
  ''' Shared between the prompt loop and the timer tick. It holds the groups being previewed, which
  ''' carry the user's side and base-curve choices, and the annotation infos used when references
  ''' are added at the end.
  ''' </summary>
  Private Property OTLPreview As OutLineToLinePreview = New OutLineToLinePreview

  Private Type As OTLMode

  ''' <summary>
  ''' Either one of the three preset names in the layer option list or the name of a layer chosen in
  ''' the layer dialog.
  ''' </summary>
  Private LayerName As String

  Private SnapPointAuto As Boolean

  ''' <summary>
  ''' Gap between successive ticks along a long outline, in model units. The stored default is 2000.
  ''' </summary>
  Private LengthBetweenOffsets As Double

  ''' <summary>
  ''' Distance from a base curve to its outline. Arrows offset by half of it to decide which wing to
  ''' keep.
  ''' </summary>
  Private Offset As Double

  ''' <summary>
  ''' Length of each tick mark cut from the offset outline. The default is 100.
  ''' </summary>
  Private LengthOffset As Double

  ''' <summary>
  ''' Angle between an arrow wing and the curve tangent, in degrees.
  ''' </summary>
  Private AngleArrow As Double

  ''' <summary>
  ''' Requested wing length. It is capped at half of each base curve's length when drawn.
  ''' </summary>
  Private LengthArrow As Double

  Private PickSideOffset As Boolean

  ''' <summary>
  ''' Mirrored into the preview on every option change, so the preview and the final write agree on
  ''' whether annotations are added.
  ''' </summary>
  Private MustAddRef As Boolean

  Private GroupingMode As OTL_GroupingMode

  ''' <summary>
  ''' Runs the option loop until the user confirms or cancels. A cancel returns Failure after
  ''' detaching the handlers and leaves the document unchanged. A confirm forces any pending preview
  ''' rebuild, saves the settings, and adds the previewed marks and annotations.
  ''' </summary>
  Protected Overrides Function RunTkCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As Result

    ' Each of these handlers is removed again on both the cancel path and the success path.
    ' Without that, they would keep firing after the command ends.
    OTLPreview.Enabled = True
    AddHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
    AddHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
    AddHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
    AddHandler PreviewTimer.Tick, AddressOf PreviewTimerTick

    Dim iLangID As Integer
    ' The resource strings used for prompts and option names are looked up with the current UI
    ' culture, so it is set to Rhino's interface language first.
    iLangID = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
    Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(iLangID)
    System.Threading.Thread.CurrentThread.CurrentUICulture = culture

    ' Settings keys are shared with the save block after the loop. A missing key falls back to
    ' these defaults.
    Type = CType(PlugIn.Settings.GetByte("WS2D_OutlineToLine_Type", CByte(OTLMode.Auto)), OTLMode)
    LayerName = PlugIn.Settings.GetString("WS2D_OutlineToLine_Layer", "Outlines")
    SnapPointAuto = PlugIn.Settings.GetBool("WS2D_OutlineToLine_SnapPointAuto", True)
    LengthBetweenOffsets = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthBetweenOffsets", 2000)
    Offset = PlugIn.Settings.GetString("WS2D_OutlineToLine_Offset", 8)
    LengthOffset = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthOffset", 100)
    AngleArrow = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_AngleArrow", 30)
    LengthArrow = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthArrow", 50)
    MustAddRef = PlugIn.Settings.GetBool("WS2D_OutlineToLine_MustAddRef", False)
    GroupingMode = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_GroupingMode", OTL_GroupingMode.None)


    ' The reference key is a global setting, not a per-command one, because other commands read
    ' the same key.
    OTLPreview.ReferenceAttrKey = PlugIn.Settings.GetString("ReferenceAttrKey", "Reference")
    OTLPreview.MustAddRef = MustAddRef
    Dim TextHeight As Double = PlugIn.Settings.GetDouble("WS2D_OutlineToLine_TextHeight", 60)
    OTLPreview.TextHeight = TextHeight

    ' Gathers every distinct user text key found on curve objects in the whole document. The list
    ' feeds both the fallback below and the key picker option.
    Dim userTextKeys As List(Of String) = New List(Of String)
    For Each obj As RhinoObject In doc.Objects.FindByObjectType(ObjectType.Curve)
      For Each KeyName As String In SelteRen.RhinoFunctions.GetUserStrings(obj)
        If Not userTextKeys.Contains(KeyName) Then
          userTextKeys.Add(KeyName)
        End If
      Next
    Next
    ' When the stored key is present on no curve, the key becomes the last gathered key ending in
    ' "reference", compared case-insensitively. For example, "PartReference" wins over
    ' "Reference2", which does not match at all.
    If Not userTextKeys.Contains(OTLPreview.ReferenceAttrKey) Then
      For Each KeyName As String In userTextKeys
        If KeyName.ToLower.EndsWith("Reference".ToLower) Then
          OTLPreview.ReferenceAttrKey = KeyName
        End If
      Next
    End If


    ' Picks curves, but the picked result itself is not used. The timer reads the document
    ' selection directly, and the prompt mainly serves as an option bar that ends on Enter.
    Dim go As Rhino.Input.Custom.GetObject = New Rhino.Input.Custom.GetObject()
    With go
      .GeometryFilter = Rhino.DocObjects.ObjectType.Curve
      .SubObjectSelect = True

      .AcceptUndo(False)
      .AcceptNothing(True)
      .EnableClearObjectsOnEntry(False)
      .EnableUnselectObjectsOnExit(False)
      .DeselectAllBeforePostSelect = False
      ' Curves already selected are not returned by the prompt, yet they stay selected, so the
      ' timer tick still includes them in the preview.
      .EnablePreSelect(False, True)
      .EnablePostSelect(True)
      .SetCommandPrompt(My.Resources.STD_SelectCurves)
    End With

    ' Set by option clicks and consumed at the top of the next loop pass, before the prompt is
    ' shown again.
    Dim bReverseOneGroupOffsetAsked As Boolean = False
    Dim blnPickSidesUserChoice As Boolean = False

    ' Builds a first preview from whatever is already selected. It arrives after the timer's five
    ' ticks.
    RefreshPreview("RunCommand()", Nothing)

    While True
      ' Options are rebuilt on every pass because the shown doubles depend on Type and the text
      ' height and key options depend on the references toggle.
      go.ClearCommandOptions()

      Dim lTypesList As New List(Of String)(New String() {"Auto", My.Resources.OTL_Outline, My.Resources.OTL_Arrow})
      ' The list order Auto, Outline, Arrow matches OTLMode's values, so the current Type value
      ' doubles as the default index.
      Dim idxOptionList As Integer = go.AddOptionList("Type", lTypesList, Type)

      Dim lLayersList As List(Of String) = New List(Of String)(New String() {My.Resources.STD_Marks, "Traces", My.Resources.OTL_Texts, My.Resources.OTL_OtherLayer})
      ' A stored layer name not among the three presets maps to index 3, the entry that opens the
      ' layer dialog.
      Dim idxLayersDefaultValue As Integer = lLayersList.FindIndex(Function(x As String) x = LayerName)
      If idxLayersDefaultValue = -1 Then idxLayersDefaultValue = 3
      Dim idxLayerOptionList As Integer = go.AddOptionList(My.Resources.STD_Layer, lLayersList, idxLayersDefaultValue)
      Dim idxChangeSide As Integer = go.AddOption(My.Resources.OTL_ChangeSide)

      Dim idxChangeAllSides As Integer = go.AddOption(My.Resources.OTL_ChangeAllSides)

      Dim idxManualPick As Integer = go.AddOption(My.Resources.OTL_ManualCurvesPick)

      ' Stays -1 when the references toggle is off, so no option index can match it below.
      Dim idxReferenceAttributeKey As Integer = -1

      ' All five doubles are created on each pass, even those not shown. Copying them back after
      ' an option click therefore keeps the unchanged values of the hidden ones.
      Dim optDbl_LengthBetweenOffsets As OptionDouble = New OptionDouble(LengthBetweenOffsets)
      Dim optDbl_Offset As OptionDouble = New OptionDouble(Offset)
      Dim optDbl_LengthOffset As OptionDouble = New OptionDouble(LengthOffset)
      Dim optDbl_AngleArrow As OptionDouble = New OptionDouble(AngleArrow)
      Dim optDbl_LengthArrow As OptionDouble = New OptionDouble(LengthArrow)
      ' Outline shows only tick spacing and lengths, Arrow shows only wing settings, and Auto
      ' shows both because its mode is chosen per group later.
      Select Case Type
        Case OTLMode.Outline
          go.AddOptionDouble(My.Resources.OTL_LengthBeetweenOffsets, optDbl_LengthBetweenOffsets)
          go.AddOptionDouble(My.Resources.STD_Offset, optDbl_Offset)
          go.AddOptionDouble(My.Resources.OTL_LengthOffset, optDbl_LengthOffset)

        Case OTLMode.Arrow
          go.AddOptionDouble(My.Resources.OTL_AngleArrow, optDbl_AngleArrow)
          go.AddOptionDouble(My.Resources.OTL_LengthArrow, optDbl_LengthArrow)

        Case OTLMode.Auto
          go.AddOptionDouble(My.Resources.OTL_LengthBeetweenOffsets, optDbl_LengthBetweenOffsets)
          go.AddOptionDouble(My.Resources.STD_Offset, optDbl_Offset)
          go.AddOptionDouble(My.Resources.OTL_LengthOffset, optDbl_LengthOffset)
          go.AddOptionDouble(My.Resources.OTL_AngleArrow, optDbl_AngleArrow)
          go.AddOptionDouble(My.Resources.OTL_LengthArrow, optDbl_LengthArrow)
      End Select

      Dim optToggle As OptionToggle = New OptionToggle(MustAddRef, My.Resources.STD_No, My.Resources.STD_Yes)
      go.AddOptionToggle(My.Resources.OTL_AddReferences, optToggle)
      Dim optDblTxtHeight As OptionDouble = New OptionDouble(TextHeight)
      ' Reads the toggle as just built from MustAddRef, so the extra options appear on the pass
      ' after the toggle is switched on.
      If optToggle.CurrentValue Then
        go.AddOptionDouble(My.Resources.STD_TextHeight, optDblTxtHeight)
        idxReferenceAttributeKey = go.AddOption("ReferenceAttributeKey", OTLPreview.ReferenceAttrKey)
      End If

      Dim idxGroupingMode As Integer = go.AddOptionEnumList("GroupingMode", GroupingMode)


      go.SetDefaultString("Enter")

      ' Runs the group picker for flipping one part's side. It then clears the flag and refreshes,
      ' so the flip is done once per option click.
      If bReverseOneGroupOffsetAsked Then
        OTLPreview.PreviewCurvesObjectsGroups = ReverseOneGroupOffset(OTLPreview.PreviewCurvesObjectsGroups)
        bReverseOneGroupOffsetAsked = False
        RefreshPreview("RunCommand()", Nothing)
        doc.Views.Redraw()
      End If

      ' Runs the manual base-curve picking for one group. The changes are made on the group
      ' objects, so the rebuild that follows keeps them through the reference carry-over.
      If blnPickSidesUserChoice Then
        OTLPreview.PreviewCurvesObjectsGroups = PickCurvesInsideAGroup(OTLPreview.PreviewCurvesObjectsGroups)
        blnPickSidesUserChoice = False
        RefreshPreview("RunCommand()", Nothing)
        doc.Views.Redraw()
      End If

      ' Requires at least one curve with no upper limit. Because AcceptNothing is on, pressing
      ' Enter also ends the prompt with a successful result.
      Dim rc As GetResult = go.GetMultiple(1, 0)
      ' Escape or another cancel ends here. The preview is cleared, the handlers are detached, and
      ' nothing is added or saved.
      If go.CommandResult() <> Result.Success Then
        OTLPreview.Enabled = False
        OTLPreview.PreviewCurvesObjectsGroups = Nothing
        RemoveHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
        RemoveHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
        RemoveHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
        RemoveHandler PreviewTimer.Tick, AddressOf PreviewTimerTick
        PreviewTimer.Stop()
        doc.Views.Redraw()
        Return Result.Failure
      End If

      ' Every option value is copied back whichever option was clicked. The index checks below
      ' then handle the option-specific actions.
      If rc = Rhino.Input.GetResult.Option Then
        LengthBetweenOffsets = optDbl_LengthBetweenOffsets.CurrentValue
        Offset = optDbl_Offset.CurrentValue
        LengthOffset = optDbl_LengthOffset.CurrentValue
        AngleArrow = optDbl_AngleArrow.CurrentValue
        MustAddRef = optToggle.CurrentValue
        OTLPreview.MustAddRef = MustAddRef
        LengthArrow = optDbl_LengthArrow.CurrentValue
        TextHeight = optDblTxtHeight.CurrentValue
        OTLPreview.TextHeight = optDblTxtHeight.CurrentValue
        If go.OptionIndex = idxChangeSide Then
          bReverseOneGroupOffsetAsked = True
        End If

        If go.OptionIndex = idxManualPick Then
          blnPickSidesUserChoice = True
        End If

        If go.OptionIndex = idxChangeAllSides Then
          ' Swaps the side of every previewed group, then refreshes so the outlines are rebuilt
          ' from the swapped state.
          If OTLPreview.PreviewCurvesObjectsGroups IsNot Nothing AndAlso OTLPreview.PreviewCurvesObjectsGroups.Count > 0 Then
            For Each COG As CurveObjectsGroup In OTLPreview.PreviewCurvesObjectsGroups
              COG.SwapOutlineSide()
            Next
            RefreshPreview("RunCommand()", Nothing)
          End If
        End If

        If go.OptionIndex = idxOptionList Then
          ' The list index 0 to 2 is stored directly as the OTLMode value.
          Type = go.Option.CurrentListOptionIndex
        End If

        If go.OptionIndex = idxLayerOptionList Then
          ' Index 3 is the "other layer" entry. It opens Rhino's layer picker preset to the
          ' current layer, or to layer index 0 when the current name is not found.
          If go.Option.CurrentListOptionIndex = 3 Then
            Dim idxLayer As Integer = 0
            Dim lyr As Layer = doc.Layers.FindName(LayerName, 0)
            If lyr IsNot Nothing AndAlso lyr.HasIndex Then
              idxLayer = lyr.Index
            End If
            Dim sPrompt As String = My.Resources.OTL_PickTracesLayer
            Dim bAllowNone As Boolean = True
            Dim bDeselectAllBeforePick As Boolean = False
            Dim bSelectLayer As Boolean = True
            ' When the dialog is cancelled, the index falls back to 0, so the layer at index 0
            ' becomes the target.
            If Rhino.UI.Dialogs.ShowSelectLayerDialog(idxLayer, sPrompt, bAllowNone, bDeselectAllBeforePick, bSelectLayer) = False Then
              idxLayer = 0
            End If

            LayerName = doc.Layers(idxLayer).Name

          Else
            LayerName = lLayersList(go.Option.CurrentListOptionIndex)

          End If
        End If

        If go.OptionIndex = idxReferenceAttributeKey Then
          ' ShowListBox gives Nothing when cancelled, and the If operator then keeps the current
          ' key.
          OTLPreview.ReferenceAttrKey = If(Rhino.UI.Dialogs.ShowListBox(My.Resources.AddRef_ExistingAttributes, My.Resources.AddRef_SelectAttribute, userTextKeys, OTLPreview.ReferenceAttrKey), OTLPreview.ReferenceAttrKey)
        End If

        If go.OptionIndex = idxGroupingMode Then
          ' The enum option's list index is stored straight into the field. This relies on the
          ' enum member order.
          GroupingMode = go.Option.CurrentListOptionIndex
        End If
        ' Every option click restarts the debounce, so the preview reflects the new values about
        ' half a second later.
        RefreshPreview("RunCommand()", Nothing)
        Continue While
      End If

      ' Reached when curves were picked or Enter was pressed, so the command goes on to save and
      ' add.
      Exit While
    End While

    ' A change that the timer has not applied yet is applied before the marks are added.
    If PreviewTimer.Enabled Then
      ' A rebuild still pending from the timer is forced now. Ticks are set to 5 so the tick
      ' handler's increment reaches 6, which passes the threshold at once and also stops the
      ' timer.
      TimerTicks = 5
      PreviewTimerTick(Nothing, Nothing)
    End If

    'Saving user choices
    PlugIn.Settings.SetByte("WS2D_OutlineToLine_Type", Type)
    PlugIn.Settings.SetString("WS2D_OutlineToLine_Layer", LayerName)
    PlugIn.Settings.SetBool("WS2D_OutlineToLine_SnapPointAuto", SnapPointAuto)
    PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthBetweenOffsets", LengthBetweenOffsets)
    PlugIn.Settings.SetString("WS2D_OutlineToLine_Offset", Offset)
    PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthOffset", LengthOffset)
    PlugIn.Settings.SetInteger("WS2D_OutlineToLine_AngleArrow", AngleArrow)
    PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthArrow", LengthArrow)
    PlugIn.Settings.SetBool("WS2D_OutlineToLine_MustAddRef", MustAddRef)
    PlugIn.Settings.SetDouble("WS2D_OutlineToLine_TextHeight", TextHeight)

    PlugIn.Settings.SetString("ReferenceAttrKey", OTLPreview.ReferenceAttrKey)
    PlugIn.Settings.SetInteger("WS2D_OutlineToLine_GroupingMode", GroupingMode)

    ' The target layer is looked up by name and created in light green when absent. The new marks
    ' take their colour from it.
    Dim targetLayer As Layer = doc.Layers.FindName(LayerName)
    If targetLayer Is Nothing Then
      targetLayer = doc.Layers(doc.Layers.Add(LayerName, Color.LightGreen))
    End If

    ' The marks added are the ones in the preview, not the curves returned by the prompt.
    If OTLPreview.PreviewCurvesObjectsGroups IsNot Nothing Then
      For Each COG As CurveObjectsGroup In OTLPreview.PreviewCurvesObjectsGroups

        If COG Is Nothing OrElse COG.Count = 0 Then
          Continue For
        End If

        ' New curves take the first curve's attributes, with the layer and colour source replaced.
        ' User text and other attributes of that curve therefore carry over to the marks.
        Dim NewObjAttributes As ObjectAttributes = COG(0).Attributes
        NewObjAttributes.LayerIndex = targetLayer.Index


        NewObjAttributes.ColorSource = ObjectColorSource.ColorFromLayer


        ' CurrentOutlines is the group's output for its current side state. The outline builders
        ' append the blended base curves to these lists too, so the base geometry is re-added
        ' along with the ticks or arrows.
        For Each Outline As Curve In COG.CurrentOutlines
          doc.Objects.AddCurve(Outline, NewObjAttributes)
        Next

        ' The original curves are deleted only when at least two outline curves were produced.
        ' Since the base curves are among the new curves, the part is not lost.
        If COG.CurrentOutlines.Count >= 2 Then
          For Each CurveObj As CurveObject In COG
            doc.Objects.Delete(CurveObj, True)
          Next
        End If

      Next
    End If

    ' Annotations come from the preview object and are placed on the same target layer as the
    ' marks.
    If MustAddRef AndAlso OTLPreview.CreatedAnnotationsInfos IsNot Nothing Then

      For Each textinfo As EvmeVo.AnnotationInfo In OTLPreview.CreatedAnnotationsInfos

        Dim NewObjAttributes As ObjectAttributes = textinfo.Attributes

        NewObjAttributes.LayerIndex = targetLayer.Index

        NewObjAttributes.ColorSource = ObjectColorSource.ColorFromLayer

        ' Leaders are rebuilt on the world XY plane from the stored 2D path, reusing the text and
        ' dimension style of the prepared text entity.
        If textinfo.IsLeader Then
          Dim l As Leader = New Leader
          l.DimensionStyleId = textinfo.TextEntity.DimensionStyleId
          l.PlainText = textinfo.TextEntity.PlainText
          l.Plane = Plane.WorldXY
          l.Points2D = textinfo.LeaderPath2D.ToArray()


          doc.Objects.AddLeader(l, NewObjAttributes)
        Else
          doc.Objects.AddText(textinfo.TextEntity, NewObjAttributes)
        End If

      Next

    End If

    ' The success path repeats the cancel cleanup so the preview stops drawing and the events stop
    ' restarting the timer.
    OTLPreview.Enabled = False
    OTLPreview.PreviewCurvesObjectsGroups = Nothing
    RemoveHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
    RemoveHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
    RemoveHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
    RemoveHandler PreviewTimer.Tick, AddressOf PreviewTimerTick
    doc.Views.Redraw()
    Return Result.Success

  End Function

#Region "Timer"

  ''' <summary>
  ''' Counts 100 ms ticks since the last restart. The rebuild happens on the fifth tick.
  ''' </summary>
  Private TimerTicks As Integer = 0

  ''' <summary>
  ''' A Windows Forms timer ticks on the UI thread, so the tick handler can read the active document
  ''' and redraw the views.
  ''' </summary>
  Private PreviewTimer As System.Windows.Forms.Timer = New System.Windows.Forms.Timer With {.Interval = 100}

  ''' <summary>
  ''' Debounce for selection events and option changes. Each call restarts the count, so a burst of
  ''' changes gives one rebuild about 500 ms after the last one.
  ''' </summary>
  Public Sub RefreshPreview(sender As Object, e As Object)

    PreviewTimer.Stop()
    TimerTicks = 0
    PreviewTimer.Start()

  End Sub

  ''' <summary>
  ''' Once five ticks have passed without a restart, rebuilds the preview groups from the current
  ''' selection and stops the timer until the next refresh.
  ''' </summary>
  Private Sub PreviewTimerTick(sender As Object, e As EventArgs)

    TimerTicks += 1
    If TimerTicks >= 5 Then
      Dim SelectedCurves As List(Of CurveObject) = New List(Of CurveObject)
      ' Only curve objects among the selected ones are kept, whether normal or reference objects,
      ' while grips are excluded.
      For Each obj As RhinoObject In RhinoDoc.ActiveDoc.Objects.GetSelectedObjects(False, False)
        If obj.Geometry.ObjectType = ObjectType.Curve Then
          SelectedCurves.Add(TryCast(obj, CurveObject))
        End If
      Next
      ' Sorting by X makes group creation and the order of groups follow the curves' left-to-right
      ' placement.
      SelectedCurves = SelteRen.RhinoFunctions.SortByXLocation(SelectedCurves)
      ' The previous groups are passed in so that groups with the same reference keep their
      ' flipped side and custom base curves across rebuilds.
      OTLPreview.PreviewCurvesObjectsGroups = GetOutlinesAndArrows(RhinoDoc.ActiveDoc, SelectedCurves.ToArray(), Type,
                                                                 OTLPreview.PreviewCurvesObjectsGroups)

      RhinoDoc.ActiveDoc.Views.Redraw()
      TimerTicks = 0
      PreviewTimer.Stop()
    End If

  End Sub

#End Region

  ''' <summary>
  ''' Splits curves into groups according to GroupingMode. A curve already placed in an earlier
  ''' group is skipped. Group and reference members are searched among all curves in the document,
  ''' so unselected curves can join a group.
  ''' </summary>
  Function ComputeCurvesGroups(ByVal doc As RhinoDoc, ByVal CurveObjectList() As CurveObject) As List(Of CurveObjectsGroup)

    If CurveObjectList Is Nothing OrElse CurveObjectList.Length = 0 Then
      Return New List(Of CurveObjectsGroup)
    End If

    Dim CurvesGroupsList As List(Of CurveObjectsGroup) = New List(Of CurveObjectsGroup)

    For Each CurveObj As CurveObject In CurveObjectList

      ' Skipping curves already in a group keeps each curve in at most one group, even when a
      ' grouped or same-reference partner appears later in the input.
      If CurvesGroupsList.Exists(Function(COG) COG.Exists(Function(Obj) Obj.Id = CurveObj.Id)) Then
        Continue For
      End If

      ' The reference is read from the object attributes first and from the geometry's user text
      ' only when the attributes give nothing. Nothing is turned into an empty string.
      Dim curve_Reference As String = CurveObj.Attributes.GetUserString(OTLPreview.ReferenceAttrKey)

      If String.IsNullOrEmpty(curve_Reference) Then
        curve_Reference = CurveObj.Geometry.GetUserString(OTLPreview.ReferenceAttrKey)
      End If

      If curve_Reference Is Nothing Then
        curve_Reference = ""
      End If

      ' One curve forms its own group in None mode, in Group mode when the curve belongs to no
      ' Rhino group, and in PartID mode when the curve has no reference.
      If GroupingMode = OTL_GroupingMode.None OrElse
        (GroupingMode = OTL_GroupingMode.Group AndAlso CurveObj.GroupCount <= 0) OrElse
        (GroupingMode = OTL_GroupingMode.PartID AndAlso String.IsNullOrEmpty(curve_Reference)) Then

        Dim CurveObjGroup As CurveObjectsGroup = New CurveObjectsGroup(OTLPreview.ReferenceAttrKey)

        CurveObjGroup.Add(CurveObj)

        If CurveObjGroup.Count > 0 Then
          CurvesGroupsList.Add(CurveObjGroup)
        End If

      ElseIf GroupingMode = OTL_GroupingMode.Group AndAlso CurveObj.GroupCount > 0 Then

        ' In Group mode, the group is every curve object the grouping helper returns for this
        ' curve from the document's curves.
        Dim CurveObjGroup As CurveObjectsGroup = New CurveObjectsGroup(OTLPreview.ReferenceAttrKey)

        CurveObjGroup.AddRange(RhinoFunctions.GetGroupedObjects(CurveObj, doc.Objects.GetObjectList(ObjectType.Curve)).OfType(Of CurveObject).ToList)

        If CurveObjGroup.Count > 0 Then
          CurvesGroupsList.Add(CurveObjGroup)
        End If

      Else

        ' Reached in PartID mode with a reference, and in Both mode. Both starts from the Rhino
        ' group members and adds the curve alone when there are none.
        Dim CurveObjGroup As CurveObjectsGroup = New CurveObjectsGroup(OTLPreview.ReferenceAttrKey)

        If GroupingMode = OTL_GroupingMode.Both AndAlso CurveObj.GroupCount > 0 Then
          CurveObjGroup.AddRange(RhinoFunctions.GetGroupedObjects(CurveObj, doc.Objects.GetObjectList(ObjectType.Curve)).OfType(Of CurveObject).ToList)
        End If

        If CurveObjGroup.Count = 0 Then
          CurveObjGroup.Add(CurveObj)
        End If

        ' The group's reference, read by its own lookup, decides which further curves join. An
        ' empty reference stops the search, leaving the group as is.
        Dim Ref As String = CurveObjGroup.GetReferenceValue(False)
        If Not String.IsNullOrEmpty(Ref) Then
          ' Any document curve whose attribute or geometry user text equals the reference joins,
          ' unless it is already in the group. For example, three curves tagged "P12", with only
          ' one of them selected, still form one group of three.
          For Each item As RhinoObject In doc.Objects.GetObjectList(ObjectType.Curve)

            If CurveObjGroup.Exists(Function(Obj) Obj.Id = item.Id) Then
              Continue For
            End If

            If item.Attributes.GetUserString(OTLPreview.ReferenceAttrKey) = Ref OrElse
            item.Geometry.GetUserString(OTLPreview.ReferenceAttrKey) = Ref Then
              CurveObjGroup.Add(item)
            End If
          Next
        End If

        If CurveObjGroup.Count > 0 Then
          CurvesGroupsList.Add(CurveObjGroup)
        End If

      End If

    Next

    Return CurvesGroupsList

  End Function

  ''' <summary>
  ''' Builds groups from the curves, restores side and base-curve choices per reference from the
  ''' previous list, fits each group an oriented box, picks a first and a second border, and fills
  ''' the group's two outline lists with ticks or arrows according to the Type field.
  ''' </summary>
  Function GetOutlinesAndArrows(ByVal doc As RhinoDoc, ByVal CurveObjectList() As CurveObject, ByVal SelectedMode As OTLMode, Optional PreviousList As List(Of CurveObjectsGroup) = Nothing) As List(Of CurveObjectsGroup)

    Dim GroupsList As List(Of CurveObjectsGroup) = ComputeCurvesGroups(doc, CurveObjectList)

    For Each COG As CurveObjectsGroup In GroupsList

      'Compare datas from previous list
      If PreviousList IsNot Nothing Then
        ' Matching is by non-empty reference value only, so groups without references lose their
        ' side and manual choices on every rebuild.
        For Each previousCOG As CurveObjectsGroup In PreviousList
          If Not String.IsNullOrEmpty(previousCOG.GetReferenceValue(False)) AndAlso previousCOG.GetReferenceValue(False) = COG.GetReferenceValue(False) Then
            COG.IsOutlineInversed = previousCOG.IsOutlineInversed
            COG.CustomBaseCurveIndexList = previousCOG.CustomBaseCurveIndexList
            Exit For
          End If
        Next
      End If

      If COG.Curves Is Nothing OrElse COG.Curves.Count = 0 Then
        Return GroupsList
      End If

      'Identifying group orientation
      Dim longestBorder As Curve = Nothing

      ' The longest curve sets the group's orientation. On equal lengths, the leftmost one is kept
      ' because of the X sort and the strict comparison.
      For Each crv As Curve In SelteRen.RhinoFunctions.SortByXLocation(COG.Curves.ToArray)

        If longestBorder Is Nothing Then
          longestBorder = crv
          Continue For
        End If


        If crv.GetLength > longestBorder.GetLength Then
          longestBorder = crv
        End If

      Next

      ' The start tangent rotated a quarter turn about Z gives the plane's Y axis, so the plane's
      ' X axis runs along the longest curve and the plane lies in world XY for planar curves.
      Dim LongestCurveTangent As Vector3d = longestBorder.TangentAtStart
      LongestCurveTangent.Rotate(Math.PI / 2, Vector3d.ZAxis)

      Dim RefPlane As Rhino.Geometry.Plane = New Plane(longestBorder.PointAtStart, longestBorder.TangentAtStart, LongestCurveTangent)
      Dim curvesBoundingBox As Rhino.Geometry.BoundingBox
      ' The aligned boxes of all members are unioned. They are in the reference plane's own
      ' coordinates, which is why their corners are mapped back to world space below.
      curvesBoundingBox = COG(0).CurveGeometry.GetBoundingBox(RefPlane)

      For Each cr As CurveObject In COG
        curvesBoundingBox.Union(cr.CurveGeometry.GetBoundingBox(RefPlane))
      Next

      ' ChangeBasis from the reference plane to world XY converts plane-local coordinates into
      ' world coordinates. Both the box corners and the fake base lines are converted with it.
      Dim WorldXYPlaneFromRefPlanetransform As Transform = Rhino.Geometry.Transform.ChangeBasis(RefPlane, Plane.WorldXY)

      Dim MyBoxPoints As List(Of Point3d) = New List(Of Point3d)

      For Each pt As Point3d In curvesBoundingBox.GetCorners
        pt.Transform(WorldXYPlaneFromRefPlanetransform)
        MyBoxPoints.Add(pt)
      Next

      ' The box is stored on the group. Group picking tests points against it, and the
      ' direction-point code uses its center and size.
      Dim CurveGroupBox As Box = New Box(RefPlane, MyBoxPoints)

      COG.Box = CurveGroupBox
      'End Identifying group orientation from COGBox property


      'Creating first and second borders lists
      Dim firstBorder As List(Of Curve) = New List(Of Curve)

      Dim secondBorder As List(Of Curve) = New List(Of Curve)
      ' A lone curve is both borders. With HasOnlyOneBorder set, the direction code marks one side
      ' for the first border and the opposite side for the second.
      If COG.Curves.Count = 1 Then
        firstBorder.Add(COG.Curves(0))
        secondBorder.Add(COG.Curves(0))
        COG.HasOnlyOneBorder = True
      Else
        ' Manually chosen base curves replace automatic detection. The group counts as having one
        ' border when no curves are switched off.
        If COG.CustomBaseCurveOnList.Count > 0 Then
          firstBorder.AddRange(COG.CustomBaseCurveOnList)
          secondBorder.AddRange(COG.CustomBaseCurveOnList)
          If COG.CustomBaseCurveOffList.Count = 0 Then
            COG.HasOnlyOneBorder = True
          Else
            COG.HasOnlyOneBorder = False
          End If

        Else
          'Creating 2 fake borders as linecurve
          Dim FakeBaseLine1 As LineCurve
          Dim FakeBaseLine2 As LineCurve

          ' Compares the box's X extent with its Y extent in plane coordinates. The two fake base
          ' lines run along the longer pair of bottom edges. For a box 3000 by 200, both lines are
          ' 3000 long, one at the minimum Y and one at the maximum Y.
          If curvesBoundingBox.Corner(True, True, True).DistanceTo(curvesBoundingBox.Corner(False, True, True)) >= curvesBoundingBox.Corner(True, True, True).DistanceTo(curvesBoundingBox.Corner(True, False, True)) Then

            FakeBaseLine1 = New LineCurve(curvesBoundingBox.Corner(True, True, True), curvesBoundingBox.Corner(False, True, True))
            FakeBaseLine2 = New LineCurve(curvesBoundingBox.Corner(True, False, True), curvesBoundingBox.Corner(False, False, True))
          Else
            FakeBaseLine1 = New LineCurve(curvesBoundingBox.Corner(True, True, True), curvesBoundingBox.Corner(True, False, True))
            FakeBaseLine2 = New LineCurve(curvesBoundingBox.Corner(False, True, True), curvesBoundingBox.Corner(False, False, True))
          End If

          FakeBaseLine1.Transform(WorldXYPlaneFromRefPlanetransform)
          FakeBaseLine2.Transform(WorldXYPlaneFromRefPlanetransform)

          Dim SideLines_In, SideLines_Out As List(Of Curve)
          SideLines_In = New List(Of Curve)
          SideLines_Out = New List(Of Curve)

          For Each AllCurves_cr As Curve In COG.Curves
            ' Curves that the tangency helper reports as tangent to the first fake line within one
            ' degree form the first border.
            If SelteRen.RhinoFunctions.CurvesAreTangent(AllCurves_cr, FakeBaseLine1, Math.PI / 180, True) Then
              SideLines_In.Add(AllCurves_cr)
            Else
              SideLines_Out.Add(AllCurves_cr)
            End If
          Next

          ' When nothing lies along the first long edge, the split is redone against the opposite
          ' edge.
          If SideLines_In.Count = 0 Then
            SideLines_Out.Clear()
            For Each AllCurves_cr As Curve In COG.Curves
              If SelteRen.RhinoFunctions.CurvesAreTangent(AllCurves_cr, FakeBaseLine2, Math.PI / 180, True) Then
                SideLines_In.Add(AllCurves_cr)
              Else
                SideLines_Out.Add(AllCurves_cr)
              End If
            Next
          End If

          Dim CurvesOtherBase_In As List(Of Curve)
          CurvesOtherBase_In = New List(Of Curve)
          Dim CurvesOtherBase_Out As List(Of Curve)
          CurvesOtherBase_Out = New List(Of Curve)

          ' Remaining curves within 60 degrees of a first-border curve, by the helper's test, join
          ' the first border, since they continue along the same side.
          For Each cr_out As Curve In SideLines_Out
            If Not SideLines_In.Exists(Function(cr_in) SelteRen.RhinoFunctions.CurvesAreTangent(cr_out, cr_in, Math.PI / 3, False)) Then
              CurvesOtherBase_Out.Add(cr_out)
            Else
              CurvesOtherBase_In.Add(cr_out)
            End If
          Next

          SideLines_In.AddRange(CurvesOtherBase_In)

          Dim CurvesOtherBaseTyped As List(Of Curve)
          CurvesOtherBaseTyped = New List(Of Curve)
          CurvesOtherBase_In.Clear()

          ' A second pass against the enlarged first border catches curves that connect only
          ' through the curves added just before. What is left becomes the candidates for the
          ' other side.
          For Each cr_out As Curve In CurvesOtherBase_Out
            If SideLines_In.Exists(Function(cr_in) SelteRen.RhinoFunctions.CurvesAreTangent(cr_out, cr_in, Math.PI / 3, False)) Then
              CurvesOtherBase_In.Add(cr_out)
            Else
              CurvesOtherBaseTyped.Add(cr_out)
            End If
          Next

          SideLines_In.AddRange(CurvesOtherBase_In)

          firstBorder = SideLines_In

          ' The total first-border length sets the threshold for the other side.
          Dim LengthSideLines As Double = 0
          For Each lin As Curve In firstBorder
            LengthSideLines += lin.GetLength
          Next

          ' Candidates longer than a third of that total form the second border. With a first
          ' border of 3000, a 1200 curve is kept and an 800 end piece is dropped.
          For Each lin As Curve In CurvesOtherBaseTyped
            If lin.GetLength > LengthSideLines / 3 Then
              secondBorder.Add(lin)
            End If
          Next

          COG.HasOnlyOneBorder = False

          ' A single border gives marks on both of its sides, as a lone curve does.
          If secondBorder.Count = 0 Then
            COG.HasOnlyOneBorder = True
            secondBorder.AddRange(firstBorder)
          End If

          ' Both borders are sorted longest first, so index 0 below is the longest first-border
          ' curve.
          firstBorder.Sort(Function(x As Curve, y As Curve) y.GetLength().CompareTo(x.GetLength()))
          secondBorder.Sort(Function(x As Curve, y As Curve) y.GetLength().CompareTo(x.GetLength()))

          'Pour les cas où il existe les deux séries de bords
          Dim DoubleBasesList As List(Of Curve) = New List(Of Curve)

          ' Curves longer than both fake lines and longer than the longest first-border curve,
          ' such as curves bent well out of the box edges, replace the detected borders. The
          ' longest two become the first and second border.
          For Each cr As Curve In COG.Curves
            If cr.GetLength > FakeBaseLine1.GetLength AndAlso cr.GetLength > FakeBaseLine2.GetLength Then
              If firstBorder.Count = 0 OrElse cr.GetLength > firstBorder(0).GetLength Then
                DoubleBasesList.Add(cr)
              End If
            End If
          Next

          If DoubleBasesList.Count > 0 Then
            DoubleBasesList.Sort(Function(x As Curve, y As Curve) y.GetLength().CompareTo(x.GetLength()))
            firstBorder = New List(Of Curve)
            firstBorder.Add(DoubleBasesList(0))
            If DoubleBasesList.Count >= 2 Then
              secondBorder = New List(Of Curve)
              secondBorder.Add(DoubleBasesList(1))
            Else
              secondBorder = New List(Of Curve)(firstBorder)
              COG.HasOnlyOneBorder = True
            End If
          End If
        End If
      End If
      'End Creating first and second borders lists

      'Create outlines and arrows
      Dim Outlines1 As List(Of Curve) = New List(Of Curve)
      Dim Outlines2 As List(Of Curve) = New List(Of Curve)
      ' Marks are built only when both borders have curves. Otherwise the group keeps outline
      ' lists from earlier.
      If firstBorder.Count > 0 AndAlso secondBorder.Count > 0 Then
        ' The Type field is used here, so the mode comes from the command's current option.
        Select Case Type
          Case OTLMode.Outline
            CreateOutline(firstBorder, Outlines1, COG, False)
            CreateOutline(secondBorder, Outlines2, COG, True)

          Case OTLMode.Arrow
            CreateArrow(firstBorder, Outlines1, COG, False)
            CreateArrow(secondBorder, Outlines2, COG, True)

          Case OTLMode.Auto

            ' In Auto mode, the first curve's "RhinoStructure:Type" user text, from the attributes
            ' or else the geometry, chooses arrows when it equals "ARROW" in any case. Any other
            ' value, or none, gives outlines.
            Dim RhinoStructureType As String = COG(0).Attributes.GetUserString("RhinoStructure:Type")
            If String.IsNullOrEmpty(RhinoStructureType) Then
              RhinoStructureType = COG(0).Geometry.GetUserString("RhinoStructure:Type")
            End If

            If Not String.IsNullOrEmpty(RhinoStructureType) AndAlso RhinoStructureType.ToUpper = "ARROW" Then
              CreateArrow(firstBorder, Outlines1, COG, False)
              CreateArrow(secondBorder, Outlines2, COG, True)

            Else
              CreateOutline(firstBorder, Outlines1, COG, False)
              CreateOutline(secondBorder, Outlines2, COG, True)

            End If


        End Select
        ' The first list is built with the side flag off and the second with it on. A
        ' single-border group therefore gets marks on opposite sides in the two lists.
        COG.Outlines1 = Outlines1
        COG.Outlines2 = Outlines2
      End If
      'End Create outlines and arrows

    Next

    Return GroupsList

  End Function

  ''' <summary>
  ''' Returns the point the offset should move toward. For a single border it is a point one unit
  ''' beside the curve start, on the left or, with swap, the right. For a part that joins into one
  ''' closed loop, it is an inside point. For any other part it is the box center.
  ''' </summary>
  Private Function FindOutlineDirectionPoint(ByVal GroupCurvesToOutline As List(Of Curve), ByVal BlendedCurveToOffset As Curve, ByVal COG As CurveObjectsGroup, ByVal swap As Boolean) As Point3d

    Dim Tolerance As Double = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance

    ' The start tangent is a unit vector flattened to XY, so the rotated copy moves the start
    ' point one unit sideways.
    If COG.HasOnlyOneBorder Then
      Dim crTan As Vector3d = BlendedCurveToOffset.TangentAtStart
      crTan.Z = 0
      crTan.Rotate(Math.PI / 2, Vector3d.ZAxis)
      If swap Then
        crTan.Reverse()
      End If

      Dim Xform As Rhino.Geometry.Transform = Transform.Translation(crTan)
      Dim DirectionPoint As Point3d = BlendedCurveToOffset.PointAtStart
      DirectionPoint.Transform(Xform)
      Return DirectionPoint

    Else
      ' The whole group is joined, not only the border being offset, so the inside point belongs
      ' to the full part outline.
      Dim listcrv As List(Of Curve) = New List(Of Curve)
      listcrv.AddRange(COG.Curves)

      Dim CopyJoinedCrvArray() As Curve = Curve.JoinCurves(listcrv)

      If CopyJoinedCrvArray IsNot Nothing AndAlso CopyJoinedCrvArray.Length = 1 Then
        Dim CopyJoinedCrv As Curve = CopyJoinedCrvArray(0)
        ' Near-closed joins within tolerance are closed so that area properties and containment
        ' can be computed.
        If CopyJoinedCrv.IsClosable(Tolerance) Then CopyJoinedCrv.MakeClosed(Tolerance)

        If CopyJoinedCrv.IsClosed Then

          ' The area centroid is returned directly when it lies inside the loop, which holds for
          ' convex parts.
          Dim am As AreaMassProperties = Rhino.Geometry.AreaMassProperties.Compute(CopyJoinedCrvArray(0), Tolerance)

          'AreaMassProperties centroid

          If CopyJoinedCrv.Contains(am.Centroid, Plane.WorldXY, Tolerance) = Rhino.Geometry.PointContainment.Inside Then

            Return am.Centroid

          Else 'Si le point de surface n'est pas à l'intérièur de la courbe

            'On va chercher un point entre am.Centroid et con point le plus proche de croix

            Dim par As Double = 0
            ' For a shape whose centroid falls outside, the closest loop point within half the
            ' loop length is found. Its parameter stays 0 when nothing is found within that
            ' distance.
            CopyJoinedCrvArray(0).ClosestPoint(am.Centroid, par, CopyJoinedCrvArray(0).GetLength / 2)

            Dim onCurvePt As Point3d = CopyJoinedCrvArray(0).PointAt(par)

            Dim line As Line = New Line(am.Centroid, onCurvePt)

            Dim VectorPoint As Vector3d = line.UnitTangent
            ' The step continues past the loop point along the centroid-to-loop direction, which
            ' leads inside. It is a fiftieth of the box's smallest size, so a part 400 wide is
            ' stepped 8 units in.
            VectorPoint *= RhinoFunctions.GetMinLength(COG.Box) / 50

            'on translate ce vector jusqu'au point on crv le plus proche
            Dim transform_LinePoint As Transform = Transform.Translation(VectorPoint)

            onCurvePt.Transform(transform_LinePoint)

            Return onCurvePt

          End If

        Else 'NOt Closable

          ' An open join has no inside, so the box center serves as the side hint.
          Return COG.Box.Center

        End If

      Else 'More than one curve => not closable

        Return COG.Box.Center

      End If
    End If

  End Function

  'Returns outlines offset
  Sub CreateOutline(ByVal CurvesToKeep As List(Of Curve), ByRef OutlinesCurvesList As List(Of Curve), ByVal COG As CurveObjectsGroup, ByVal Swap As Boolean)

    ' Splits the kept curves into blended pieces, offsets each toward the direction point by
    ' Offset, and cuts tick marks from each offset curve by length. Each blended base curve is
    ' then appended once. Ticks and base curves both go into the given list.
    If CurvesToKeep Is Nothing Or CurvesToKeep.Count = 0 Then Exit Sub

    Dim Tolerance As Double = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance

    ' Blending can merge the kept curves into fewer pieces, and each piece is offset and marked
    ' separately.
    For Each blendedCurve In SelteRen.RhinoFunctions.BlendAndMergeCurves(CurvesToKeep)

      Dim PointForOutLineOK As Point3d = FindOutlineDirectionPoint(CurvesToKeep, blendedCurve, COG, Swap)

      ' Offsetting can give several curves or none, and it can fail on degenerate input. When it
      ' fails, only the base curve is added.
      Dim OutlineArraysArray As Curve() = blendedCurve.Offset(PointForOutLineOK, Vector3d.ZAxis, Offset, Tolerance, CurveOffsetCornerStyle.None)

      If OutlineArraysArray IsNot Nothing Then

        ' With the defaults LengthOffset 100 and LengthBetweenOffsets 2000, the end margin is 100
        ' + 200 = 300.
        Dim Part1CurveLength As Double = LengthOffset + LengthBetweenOffsets / 10

        For Each OutlineArray As Curve In OutlineArraysArray


          If OutlineArray Is Nothing Then Continue For

          Dim OALength As Double = OutlineArray.GetLength


          If OALength <= 0 Then Continue For

          ' Offset curves up to 2 × LengthOffset keep their middle half. Curves of at least 2 ×
          ' (LengthOffset + margin) + spacing get end ticks plus evenly spread ticks. Curves in
          ' between get one centered tick. With the defaults, the limits are 200 and 2800.
          Select Case OALength

            Case <= 2 * LengthOffset

              ' Trimming a quarter from each end keeps the middle half. A 160 offset curve keeps
              ' an 80 tick centered on it.
              OutlinesCurvesList.Add(OutlineArray.Trim(CurveEnd.Both, OALength / 4))

            Case >= 2 * (LengthOffset + Part1CurveLength) + LengthBetweenOffsets

              Dim Part1Crv As Curve = Nothing

              If Part1CurveLength > 0 Then
                ' The margin is removed from both ends. On a 6000 curve, 5400 remains, running
                ' from 300 to 5700 along the original.
                Part1Crv = OutlineArray.Trim(CurveEnd.Both, Part1CurveLength)
              End If

              If Part1Crv IsNot Nothing Then

                Dim OutBorderCurve_Part1 As Double = Part1Crv.GetLength - LengthOffset

                If OutBorderCurve_Part1 > 0 Then
                  ' Cutting all but LengthOffset from the far end keeps the first 100, from 300 to
                  ' 400. Cutting from the near end keeps the last 100, from 5600 to 5700.
                  OutlinesCurvesList.Add(Part1Crv.Trim(CurveEnd.End, OutBorderCurve_Part1))
                  OutlinesCurvesList.Add(Part1Crv.Trim(CurveEnd.Start, OutBorderCurve_Part1))
                End If

              End If

              Dim Part2Crv As Curve = Nothing

              If Part1CurveLength + LengthOffset / 2 > 0 Then
                ' The middle part stops half a tick beyond the end margins. On a 6000 curve it is
                ' 5300 long, from 350 to 5650.
                Part2Crv = OutlineArray.Trim(CurveEnd.Both, Part1CurveLength + LengthOffset / 2)
              End If

              If Part2Crv IsNot Nothing Then

                ' Number of inner ticks, rounded on conversion to Integer. For 5300: (5300 − 2000)
                ' / 2100 − 1 ≈ 0.57, which rounds to 1, so the spacing is 5300 / 2 = 2650 and one
                ' tick sits at the middle.
                Dim nbOfOffsets As Integer = (Part2Crv.GetLength - LengthBetweenOffsets) / (LengthOffset + LengthBetweenOffsets) - 1
                Dim intervAbscisses As Double = Part2Crv.GetLength / (nbOfOffsets + 1)

                For i As Integer = 1 To nbOfOffsets

                  ' Removing i × spacing − half a tick from the start, then all but LengthOffset
                  ' from the end, leaves a tick centered at i × spacing. For 2650, the tick runs
                  ' from 2600 to 2700, which is 2950 to 3050 on the original 6000 curve.
                  Dim LengthToTrimTo As Double = i * intervAbscisses - LengthOffset / 2

                  If LengthToTrimTo <= 0 Then Continue For

                  Dim NextCurve As Curve = Part2Crv.Trim(CurveEnd.Start, LengthToTrimTo)
                  Dim OutCrvLength As Double = NextCurve.GetLength - LengthOffset

                  If OutCrvLength <= 0 Then Continue For

                  If NextCurve Is Nothing Then Continue For

                  OutlinesCurvesList.Add(NextCurve.Trim(CurveEnd.End, OutCrvLength))

                Next

              Else
                ' When the middle part cannot be cut, one tick is centered on the whole offset
                ' curve instead.
                Dim LengthToTrim As Double = OALength / 2 - LengthOffset / 2
                If LengthToTrim > 0 Then
                  OutlinesCurvesList.Add(OutlineArray.Trim(CurveEnd.Both, LengthToTrim))
                End If


              End If

            ' Mid-length curves get one LengthOffset tick at their center. A 1000 curve is trimmed
            ' by 450 at each end.
            Case Else
              Dim LengthToTrim As Double = OALength / 2 - LengthOffset / 2
              If LengthToTrim > 0 Then
                OutlinesCurvesList.Add(OutlineArray.Trim(CurveEnd.Both, LengthToTrim))
              End If

          End Select

        Next
      End If
      ' The blended base curve itself goes into the output list, once.
      OutlinesCurvesList.Add(blendedCurve)

    Next


  End Sub

  'Returns arrows offset
  Sub CreateArrow(ByVal CurvesToKeep As List(Of Curve), ByRef OutlinesCurvesList As List(Of Curve), ByVal COG As CurveObjectsGroup, ByVal Swap As Boolean)

    ' For each blended piece of the kept curves, adds one wing at its start and one at its end,
    ' then the piece itself. Each wing is chosen from the two candidates at plus or minus
    ' AngleArrow, according to which lies on the marked side.
    If CurvesToKeep Is Nothing Or CurvesToKeep.Count = 0 Then Exit Sub

    Dim Tolerance As Double = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance

    For Each blendedCurve In SelteRen.RhinoFunctions.BlendAndMergeCurves(CurvesToKeep)
      Dim PointForOutLineOK As Point3d = FindOutlineDirectionPoint(CurvesToKeep, blendedCurve, COG, Swap)

      ' The wing length is capped at half the curve length. A 60 curve with LengthArrow 50 gets
      ' wings 30 long.
      Dim loc_LengthArrow As Double = LengthArrow

      If LengthArrow > blendedCurve.GetLength / 2 Then loc_LengthArrow = blendedCurve.GetLength / 2

      Dim tang As Vector3d = blendedCurve.TangentAtStart
      Dim StPt As Point3d = blendedCurve.PointAtStart

      ' The start tangent points into the curve, so rotating it by AngleArrow gives a wing along
      ' the curve at that angle. With tangent (1,0), a length of 50 and 30 degrees, the wing end
      ' is (43.3, 25) from the start.
      Dim vect As Vector3d = tang * loc_LengthArrow

      ' On a closed curve, where the start equals the end, the wing is turned a further half turn
      ' so it points backward.
      If StPt.Equals(blendedCurve.PointAtEnd) Then
        vect.Rotate((AngleArrow * Math.PI / 180) + Math.PI, Vector3d.ZAxis)
      Else
        vect.Rotate(AngleArrow * Math.PI / 180, Vector3d.ZAxis)
      End If

      Dim XformPt1 As Rhino.Geometry.Transform = Transform.Translation(vect)
      Dim EndPointarrowPt1 As Point3d = StPt
      EndPointarrowPt1.Transform(XformPt1)

      ' The second candidate mirrors the first across the tangent, at minus AngleArrow.
      Dim VectorPt2 As Vector3d = blendedCurve.TangentAtStart * loc_LengthArrow
      If StPt.Equals(blendedCurve.PointAtEnd) Then
        VectorPt2.Rotate(-AngleArrow * Math.PI / 180 + Math.PI, Vector3d.ZAxis)
      Else
        VectorPt2.Rotate(-AngleArrow * Math.PI / 180, Vector3d.ZAxis)
      End If


      Dim XformPt2 As Rhino.Geometry.Transform = Transform.Translation(VectorPt2)
      Dim EndPointarrowPt2 As Point3d = StPt
      EndPointarrowPt2.Transform(XformPt2)

      ' For a single border, the wing whose end is nearer to a point one unit off the start, on
      ' the side picked by Swap, is kept. The two lists of such a group therefore get opposite
      ' wings.
      If COG.HasOnlyOneBorder Then
        Dim crTan As Vector3d = blendedCurve.TangentAtStart
        crTan.Rotate(Math.PI / 2, Vector3d.ZAxis)
        If Swap Then
          crTan.Reverse()
        End If

        Dim XForm As Rhino.Geometry.Transform = Transform.Translation(crTan)
        Dim ExternPoint As Point3d = blendedCurve.PointAtStart
        ExternPoint.Transform(XForm)

        Dim dist1 As Double = EndPointarrowPt1.DistanceTo(ExternPoint)


        Dim dist2 As Double = EndPointarrowPt2.DistanceTo(ExternPoint)
        If dist1 < dist2 Then
          OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt1))
        Else
          OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt2))
        End If

      Else

        Try
          ' For two borders, the curve is offset by half of Offset toward the part's inside point,
          ' and the first candidate wing that crosses that offset is kept. When neither crosses,
          ' no start wing is added.
          Dim crvArray As Curve() = blendedCurve.Offset(PointForOutLineOK, Vector3d.ZAxis, Offset / 2, Tolerance, CurveOffsetCornerStyle.Sharp)

          If crvArray IsNot Nothing Then
            For Each crvFromArray As Curve In crvArray


              If crvFromArray Is Nothing Then Continue For
              Dim ListInt1 As CurveIntersections = Intersection.CurveCurve(crvFromArray, New LineCurve(StPt, EndPointarrowPt1), Tolerance, Tolerance)
              If ListInt1.Count > 0 Then
                OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt1))
                Exit For
              End If


              Dim ListInt2 As CurveIntersections = Intersection.CurveCurve(crvFromArray, New LineCurve(StPt, EndPointarrowPt2), Tolerance, Tolerance)
              If ListInt2.Count > 0 Then
                OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt2))
                Exit For
              End If
            Next
          End If

        Catch ex As Exception
          ' When the offset or intersection throws, the wing whose end is nearer the direction
          ' point is kept.
          If EndPointarrowPt1.DistanceTo(PointForOutLineOK) < EndPointarrowPt2.DistanceTo(PointForOutLineOK) Then
            OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt1))
          Else
            OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt2))
          End If
        End Try

      End If

      ' The same selection is repeated at the end of the curve, with the end tangent.
      StPt = blendedCurve.PointAtEnd
      vect = blendedCurve.TangentAtEnd * loc_LengthArrow

      ' StPt was just set to the end point, so this test holds and both end candidates get the
      ' extra half turn. The end tangent points off the curve, and the half turn brings the wings
      ' back alongside it.
      If StPt.Equals(blendedCurve.PointAtEnd) Then
        vect.Rotate((AngleArrow * Math.PI / 180) + Math.PI, Vector3d.ZAxis)
      Else
        vect.Rotate((AngleArrow * Math.PI / 180), Vector3d.ZAxis)
      End If

      Dim XformPt1AtEnd As Rhino.Geometry.Transform = Transform.Translation(vect)
      Dim EndPointarrowPt1AtEnd As Point3d = StPt
      EndPointarrowPt1AtEnd.Transform(XformPt1AtEnd)

      VectorPt2 = blendedCurve.TangentAtEnd * loc_LengthArrow

      If StPt.Equals(blendedCurve.PointAtEnd) Then
        VectorPt2.Rotate(-(AngleArrow * Math.PI / 180) + Math.PI, Vector3d.ZAxis)
      Else
        VectorPt2.Rotate(-AngleArrow * Math.PI / 180, Vector3d.ZAxis)
      End If

      XformPt2 = Transform.Translation(VectorPt2)
      EndPointarrowPt2 = StPt
      EndPointarrowPt2.Transform(XformPt2)

      ' Single-border side choice at the end, mirroring the start: a unit perpendicular, flipped
      ' by Swap, decides which wing is nearer the marked side.
      If COG.HasOnlyOneBorder Then
        Dim crTan As Vector3d = blendedCurve.TangentAtEnd
        crTan.Rotate(Math.PI / 2, Vector3d.ZAxis)
        If Swap Then
          crTan.Reverse()
        End If
        Dim XForm As Rhino.Geometry.Transform = Transform.Translation(crTan)
        Dim ExternPoint As Point3d = blendedCurve.PointAtEnd
        ExternPoint.Transform(XForm)

        Dim dist1 As Double = EndPointarrowPt1AtEnd.DistanceTo(ExternPoint)


        Dim dist2 As Double = EndPointarrowPt2.DistanceTo(ExternPoint)
        If dist1 < dist2 Then
          OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt1AtEnd))
        Else
          OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt2))
        End If

      Else

        Try
          ' Same half-offset crossing test as at the start, using the end candidates.
          Dim crvArray As Curve() = blendedCurve.Offset(PointForOutLineOK, Vector3d.ZAxis, Offset / 2, Tolerance, CurveOffsetCornerStyle.Sharp)

          If crvArray IsNot Nothing Then
            For Each crvFromArray As Curve In crvArray


              If crvFromArray Is Nothing Then Continue For
              Dim ListInt1 As CurveIntersections = Intersection.CurveCurve(crvFromArray, New LineCurve(StPt, EndPointarrowPt1AtEnd), Tolerance, Tolerance)
              If ListInt1.Count > 0 Then
                OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt1AtEnd))
                Exit For
              End If


              Dim ListInt2 As CurveIntersections = Intersection.CurveCurve(crvFromArray, New LineCurve(StPt, EndPointarrowPt2), Tolerance, Tolerance)
              If ListInt2.Count > 0 Then
                OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt2))
                Exit For
              End If
            Next
          End If

        Catch ex As Exception
          If EndPointarrowPt1AtEnd.DistanceTo(PointForOutLineOK) < EndPointarrowPt2.DistanceTo(PointForOutLineOK) Then
            OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt1AtEnd))
          Else
            OutlinesCurvesList.Add(New LineCurve(StPt, EndPointarrowPt2))
          End If

        End Try

      End If

      ' The blended base curve is added after its two wings, so each piece contributes up to three
      ' curves.
      OutlinesCurvesList.Add(blendedCurve)

    Next

  End Sub

  ''' <summary>
  ''' Lets the user pick one previewed group, then repeatedly click near its curves to toggle them
  ''' as manual base curves until the point prompt ends. The group is edited in place, and a list of
  ''' the same groups in the same order is returned.
  ''' </summary>
  Private Function PickCurvesInsideAGroup(ByVal CurvesGroups As List(Of CurveObjectsGroup)) As List(Of CurveObjectsGroup)

    If CurvesGroups Is Nothing OrElse CurvesGroups.Count < 1 Then
      Return CurvesGroups
    End If

    ' The culture is set again because this runs from inside the option loop and uses localized
    ' prompts.
    Dim iLangID As Integer
    iLangID = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
    Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(iLangID)
    System.Threading.Thread.CurrentThread.CurrentUICulture = culture

    Dim selectedCurveGroupByUser As CurveObjectsGroup = PickGroup(CurvesGroups, My.Resources.OTL_Str_PickItemForManualUpdate)

    If selectedCurveGroupByUser Is Nothing Then
      Return CurvesGroups
    End If

    Dim lstNewOTLCurvesGroupsList As List(Of CurveObjectsGroup) = New List(Of CurveObjectsGroup)

    For Each CG As CurveObjectsGroup In CurvesGroups

      ' Only the picked group is edited; the others are kept as they are.
      If CG Is selectedCurveGroupByUser Then

        ' The point getter highlights the group's curves while picking. Each successful click
        ' passes the nearest curve's index to the group's add/remove method.
        Dim go As GetCurvesInOTLGroup = New GetCurvesInOTLGroup(selectedCurveGroupByUser)

        go.SetCommandPrompt(My.Resources.OTL_Str_PickCurveAsOutlineBase)
        Dim continuePicking As Boolean = True

        While continuePicking

          ' Any non-success result, such as Enter or Escape, ends the picking. The changes made so
          ' far stay on the group.
          go.Get()

          If go.CommandResult() = Result.Success Then
            continuePicking = True
            selectedCurveGroupByUser.AddRemoveOutlineBaseCurveIndexes(GetCurvesInOTLGroup.IdentifyPickedCurveIndex(selectedCurveGroupByUser, go.Point))

          Else
            continuePicking = False
          End If
        End While

        lstNewOTLCurvesGroupsList.Add(CG)

      Else 'Pour les autres parts
        lstNewOTLCurvesGroupsList.Add(CG)
      End If
    Next

    Return lstNewOTLCurvesGroupsList

  End Function

  ''' <summary>
  ''' Point prompt that draws one group's curves while the user picks base curves. Thick green marks
  ''' chosen curves, and the thin hover highlight is red for a chosen curve and green for one not
  ''' yet chosen.
  ''' </summary>
  Public Class GetCurvesInOTLGroup : Inherits GetPoint

    Private _CurveObjectsGroup As CurveObjectsGroup

    Public Sub New(ByVal CurveObjectsGroup As CurveObjectsGroup)
      _CurveObjectsGroup = CurveObjectsGroup
    End Sub

    Protected Overrides Sub OnDynamicDraw(e As GetPointDrawEventArgs)
      MyBase.OnDynamicDraw(e)

      For Each c As Curve In _CurveObjectsGroup.Curves
        e.Display.DrawCurve(c, Color.White, 4)
      Next

      For Each CustomBaseCurveIndex As Integer In _CurveObjectsGroup.CustomBaseCurveIndexList
        e.Display.DrawCurve(_CurveObjectsGroup.Curves(CustomBaseCurveIndex), Color.Green, 4)
      Next

      ' The hovered curve is found by the same nearest-curve rule used after the click, so the
      ' highlight matches what the click will toggle.
      Dim idxIdentifiedCurve As Integer = IdentifyPickedCurveIndex(_CurveObjectsGroup, e.CurrentPoint)

      If _CurveObjectsGroup.CustomBaseCurveIndexList.Contains(idxIdentifiedCurve) Then
        e.Display.DrawCurve(_CurveObjectsGroup.Curves(idxIdentifiedCurve), Color.Red, 1)
      Else 'If selected curve is out of list
        e.Display.DrawCurve(_CurveObjectsGroup.Curves(idxIdentifiedCurve), Color.Green, 1)
      End If

    End Sub

    ''' <summary>
    ''' Returns the index of the curve nearest to the point by closest-point distance, -1 for an
    ''' empty group, or 0 for a single curve. On equal distances, the lower index wins.
    ''' </summary>
    Public Shared Function IdentifyPickedCurveIndex(ByVal CurvesGroup As CurveObjectsGroup, ByVal PickedPoint As Point3d) As Integer
      If CurvesGroup.Curves.Count = 0 Then
        Return -1
      ElseIf CurvesGroup.Curves.Count = 1 Then
        Return 0
      Else
        Dim curveIndex As Integer = 0
        Dim par As Double

        CurvesGroup.Curves(0).ClosestPoint(PickedPoint, par)
        Dim FirstCurvePickDistance As Double = PickedPoint.DistanceTo(CurvesGroup.Curves(0).PointAt(par))

        For i As Integer = 1 To CurvesGroup.Curves.Count - 1
          CurvesGroup.Curves(i).ClosestPoint(PickedPoint, par)
          Dim PickDistance As Double = PickedPoint.DistanceTo(CurvesGroup.Curves(i).PointAt(par))
          If PickDistance < FirstCurvePickDistance Then
            FirstCurvePickDistance = PickDistance
            curveIndex = i
          End If
        Next

        Return curveIndex
      End If
    End Function

  End Class

  ''' <summary>
  ''' Point prompt that returns the group identified at the clicked point, or Nothing when there are
  ''' no groups or the prompt is cancelled. With the filter on, groups with manual base curves
  ''' cannot be returned.
  ''' </summary>
  Private Function PickGroup(ByVal CurvesGroups As List(Of CurveObjectsGroup), commandPrompt As String, Optional ByVal FilterGroupsWithCustomCurvesSelection As Boolean = False) As CurveObjectsGroup


    If CurvesGroups Is Nothing OrElse CurvesGroups.Count < 1 Then
      Return Nothing
    End If
    Dim go As GetCurveObjectsGroup = New GetCurveObjectsGroup(CurvesGroups, FilterGroupsWithCustomCurvesSelection)
    go.SetCommandPrompt(commandPrompt)
    go.Get()

    If go.CommandResult() <> Result.Success Then
      Return Nothing
    Else
      Dim pickedCurveGroup As CurveObjectsGroup = GetCurveObjectsGroup.IdentifyPickedGroup(CurvesGroups, go.Point, FilterGroupsWithCustomCurvesSelection)
      Return pickedCurveGroup
    End If

  End Function

  ''' <summary>
  ''' Point prompt that highlights, in thick white, the group that a click at the cursor would
  ''' select.
  ''' </summary>
  Public Class GetCurveObjectsGroup : Inherits GetPoint

    Private _CurvesGroups As List(Of CurveObjectsGroup)
    Private _FilterGroupsWithCustomCurvesSelection As Boolean

    Public Sub New(ByVal CurvesGroups As List(Of CurveObjectsGroup), ByVal FilterGroupsWithCustomCurvesSelection As Boolean)
      _CurvesGroups = CurvesGroups
      _FilterGroupsWithCustomCurvesSelection = FilterGroupsWithCustomCurvesSelection
    End Sub

    Protected Overrides Sub OnDynamicDraw(e As GetPointDrawEventArgs)
      MyBase.OnDynamicDraw(e)

      Dim pickedCurveGroup As CurveObjectsGroup = GetCurveObjectsGroup.IdentifyPickedGroup(_CurvesGroups, e.CurrentPoint, _FilterGroupsWithCustomCurvesSelection)

      If pickedCurveGroup IsNot Nothing Then
        For Each c As CurveObject In pickedCurveGroup
          e.Display.DrawCurve(c.CurveGeometry, Color.White, 4)
        Next
      End If

    End Sub

    ''' <summary>
    ''' Chooses a group from a point. A single eligible group is returned directly. Otherwise, among
    ''' the groups whose box contains the point, or among all eligible groups when none does, the
    ''' one with the nearest box center wins.
    ''' </summary>
    Public Shared Function IdentifyPickedGroup(ByVal CurvesObjGroups As List(Of CurveObjectsGroup), ByVal PickedPoint As Point3d, ByVal IgnoreGroupsWithCustomCurvesSelection As Boolean) As CurveObjectsGroup
      If CurvesObjGroups Is Nothing OrElse CurvesObjGroups.Count = 0 Then
        Return Nothing
      Else
        Dim listGroupsOk As List(Of CurveObjectsGroup) = New List(Of CurveObjectsGroup)
        ' With the filter on, groups that have manual base-curve indexes are left out.
        If IgnoreGroupsWithCustomCurvesSelection Then
          For Each cog As CurveObjectsGroup In CurvesObjGroups
            If cog.CustomBaseCurveIndexList Is Nothing OrElse cog.CustomBaseCurveIndexList.Count = 0 Then
              listGroupsOk.Add(cog)
            End If
          Next
        Else
          listGroupsOk = CurvesObjGroups
        End If
        If listGroupsOk Is Nothing OrElse listGroupsOk.Count = 0 Then
          Return Nothing
        End If

        Dim pickedCurvesObjGroup As CurveObjectsGroup = Nothing

        ' One eligible group is returned wherever the point is.
        If listGroupsOk.Count = 1 Then
          pickedCurvesObjGroup = listGroupsOk(0)
        Else
          Dim lstCurvesObjGroup As List(Of CurveObjectsGroup) = New List(Of CurveObjectsGroup)
          Dim GroupBox As Box

          For Each COG As CurveObjectsGroup In listGroupsOk
            GroupBox = COG.Box
            ' The containment test is not strict, so a point on a box face counts as inside.
            If GroupBox.Contains(PickedPoint, False) Then
              lstCurvesObjGroup.Add(COG)
            End If
          Next

          Select Case lstCurvesObjGroup.Count
            ' With no containing box, the nearest box center among all eligible groups decides.
            ' Since the comparison uses <=, a later group wins a tie.
            Case 0
              'Pointed in no box
              GroupBox = listGroupsOk(0).Box
              Dim PointOnList As Point3d = GroupBox.Center
              Dim Distance As Double = PointOnList.DistanceTo(PickedPoint)
              pickedCurvesObjGroup = listGroupsOk(0)

              For i As Integer = 1 To listGroupsOk.Count - 1
                GroupBox = listGroupsOk(i).Box
                PointOnList = GroupBox.Center
                If PointOnList.DistanceTo(PickedPoint) <= Distance Then
                  pickedCurvesObjGroup = listGroupsOk(i)
                  GroupBox = listGroupsOk(i).Box
                  PointOnList = GroupBox.Center
                  Distance = PointOnList.DistanceTo(PickedPoint)
                End If
              Next

            Case 1
              'Pointed in one box
              pickedCurvesObjGroup = lstCurvesObjGroup.Item(0)
            ' Overlapping boxes are resolved by the nearest center. For example, a point 40 from
            ' one center and 90 from another picks the first.
            Case Else
              'Pointed in more than one box
              GroupBox = lstCurvesObjGroup.Item(0).Box
              Dim PointOnList As Point3d = GroupBox.Center
              Dim Distance As Double = PointOnList.DistanceTo(PickedPoint)
              pickedCurvesObjGroup = lstCurvesObjGroup.Item(0)

              For i As Integer = 1 To lstCurvesObjGroup.Count - 1
                GroupBox = lstCurvesObjGroup.Item(i).Box
                PointOnList = GroupBox.Center
                If PointOnList.DistanceTo(PickedPoint) <= Distance Then
                  pickedCurvesObjGroup = lstCurvesObjGroup.Item(i)
                  GroupBox = lstCurvesObjGroup.Item(i).Box
                  PointOnList = GroupBox.Center
                  Distance = PointOnList.DistanceTo(PickedPoint)
                End If
              Next

          End Select

        End If

        Return pickedCurvesObjGroup
      End If
    End Function

  End Class

  ''' <summary>
  ''' Asks the user to click near a part and flips the offset side of that group and of every group
  ''' sharing its non-empty reference. The groups are flipped in place and returned in the same
  ''' order in a new list.
  ''' </summary>
  Private Function ReverseOneGroupOffset(ByVal CurvesGroups As List(Of CurveObjectsGroup)) As List(Of CurveObjectsGroup)

    If CurvesGroups Is Nothing OrElse CurvesGroups.Count < 1 Then
      Return CurvesGroups
    End If

    ' Groups with manual base curves are filtered out of the pick, so their side cannot be flipped
    ' here. Cancelling returns the list unchanged.
    Dim CurvesGroup_ToBe_Reversed As CurveObjectsGroup = PickGroup(CurvesGroups, "Click near a part to switch its offset side", True)

    If CurvesGroup_ToBe_Reversed Is Nothing Then
      Return CurvesGroups
    Else
      Dim lst As List(Of CurveObjectsGroup) = New List(Of CurveObjectsGroup)

      For Each CG As CurveObjectsGroup In CurvesGroups
        ' The picked group, and every group sharing its non-empty reference value, is flipped in place.
        If CG Is CurvesGroup_ToBe_Reversed OrElse (Not String.IsNullOrEmpty(CG.GetReferenceValue(False)) AndAlso CG.GetReferenceValue(False) = CurvesGroup_ToBe_Reversed.GetReferenceValue(False)) Then
          CG.SwapOutlineSide()
          lst.Add(CG)
        Else
          lst.Add(CG)

        End If
      Next

      Return lst

    End If

  End Function

End Class
End Namespace
