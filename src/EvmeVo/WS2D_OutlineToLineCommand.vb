' Turns selected curves into marking strokes: a set of short dash lines offset beside each chosen
' edge, or arrowhead barbs at each curve end. Curves are grouped by a "PartID" user string, or by
' shared endpoints when that string is missing. RunCommand runs an option loop while selection
' events call RefreshPreview, which restarts a 300 ms timer. PreviewTimerTick then collects the
' selected curves and rebuilds the groups through GetOutlinesAndArrows, which uses
' GroupByContinuity, CreateOutline, CreateArrow and FindOutlineDirectionPoint. The mode and length
' fields are shared state read by those generators. OTLPreview.PreviewCurvesObjectsGroups carries
' the groups from one rebuild to the next, so per-part side flips and manual base curves survive
' it. Settings are read at the start of a run and written back only when it ends with Enter or a
' pick.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Drawing
Imports System.Globalization
Imports System.Threading

Namespace DrawUserTexts.EvmeVo
''' <summary>
''' Rhino command "OutlineToLine". Field values last for the lifetime of the command instance, but
''' RunCommand reloads them from plugin settings on every run.
''' </summary>
Friend Class WS2D_OutlineToLineCommand
    Inherits Command
    'static properties
    Private Shared _instance As WS2D_OutlineToLineCommand
    ''' <summary>
    ''' Receives the current groups, the reference flag and the text height. RunCommand turns it on
    ''' for the duration of a run and clears its groups on both exit paths.
    ''' </summary>
    Private _OTLPreview As New OutLineToLinePreview
    ''' <summary>
    ''' Registers this instance as the one returned by Instance. The command's preview debounce
    ''' interval is also set here.
    ''' </summary>
    Public Sub New()
        _instance = Me
        ' Debounce delay in milliseconds: a burst of selection events leads to a single rebuild
        ' 300 ms after the last one.
        PreviewTimer.Interval = 300
    End Sub
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            ' Builds a file URL to a help page anchor, starting from the folder the assembly runs
            ' from.
            Return SelteRen.SelteRen_DotNetFunctions.FileUrlFromPath(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "Help/UserManual.html#convert_outlines_to_single_lines_or_arrows"))
        End Get
    End Property
    ''' <summary>
    ''' Returns whichever instance was constructed last, because the constructor overwrites the
    ''' shared field.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As WS2D_OutlineToLineCommand
        Get
            Return _instance
        End Get
    End Property
    ''' <summary>
    ''' The numeric values follow the order of the "Type" option list built in RunCommand, so the
    ''' picked list index can be cast straight to this enum. The value is saved as a byte in the
    ''' plugin settings.
    ''' </summary>
    Public Enum OTLMode As Byte
        Auto = 0
        Outline = 1
        Arrow = 2
    End Enum

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "OutlineToLine"
        End Get
    End Property
    Private Property OTLPreview As OutLineToLinePreview
        Get
            Return _OTLPreview
        End Get
        Set(value As OutLineToLinePreview)
            _OTLPreview = value
        End Set
    End Property
    ''' <summary>
    ''' Current mode. The generator switch inside GetOutlinesAndArrows reads this field directly, so
    ''' a change takes effect at the next timer rebuild.
    ''' </summary>
    Private [Type] As OTLMode
    Private LayerName As String
    Private SnapPointAuto As Boolean
    ''' <summary>
    ''' Gap left between consecutive dash marks along an offset curve (default 2000).
    ''' </summary>
    Private LengthBetweenOffsets As Double
    ''' <summary>
    ''' Distance between a base curve and its dash marks. Arrow mode uses half of it as the probe
    ''' offset when choosing a barb.
    ''' </summary>
    Private Offset As Double
    ''' <summary>
    ''' Length of each dash mark (default 100).
    ''' </summary>
    Private LengthOffset As Double
    ''' <summary>
    ''' Angle in degrees between each arrow barb and the curve tangent (default 30).
    ''' </summary>
    Private AngleArrow As Double
    ''' <summary>
    ''' Requested barb length. CreateArrow caps it at half the length of the curve.
    ''' </summary>
    Private LengthArrow As Double
    Private PickSideOffset As Boolean
    ''' <summary>
    ''' Whether text or leader annotations from the preview are added at the end. The value is
    ''' copied into OTLPreview whenever it changes.
    ''' </summary>
    Private MustAddRef As Boolean

    ''' <summary>
    ''' Prompts repeatedly. Each pass rebuilds the options for the current mode, runs any pending
    ''' pick step, and waits for a pick, an option or Enter. An option updates the fields and
    ''' restarts the preview timer. A pick or Enter leaves the loop, after which the command saves
    ''' the settings and adds the generated curves and annotations to the output layer.
    ''' </summary>
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        OTLPreview.Enabled = True
        ' Every change to the selection re-triggers the preview. The handlers are removed on both
        ' the cancel path and the success path.
        AddHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
        AddHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
        AddHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
        AddHandler PreviewTimer.Tick, AddressOf PreviewTimerTick

        'fix for bug in RhinoCommon GetObject.AddOptionDouble
        Dim LanguageIdentifier As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        ' Sets the thread UI culture to Rhino's display language, so that the resource strings
        ' used as option names resolve in that language.
        Dim CultureInfo As CultureInfo = New CultureInfo(LanguageIdentifier)
        Thread.CurrentThread.CurrentUICulture = CultureInfo

        ' Each setting has its own default: Auto mode, layer "Outlines", 2000 gap, offset 8, dash
        ' 100, 30 degrees, barb 50, no references, text height 60.
        Type = CType(Me.PlugIn.Settings.GetByte("WS2D_OutlineToLine_Type", CByte(OTLMode.Auto)), OTLMode)
        LayerName = Me.PlugIn.Settings.GetString("WS2D_OutlineToLine_Layer", "Outlines")
        SnapPointAuto = Me.PlugIn.Settings.GetBool("WS2D_OutlineToLine_SnapPointAuto", True)
        ' Most lengths are stored as integers and saved through CInt, so fractions are rounded
        ' between runs. Offset is stored as text, so its fractional part is kept.
        LengthBetweenOffsets = Me.PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthBetweenOffsets", 2000)
        Offset = CDbl(Me.PlugIn.Settings.GetString("WS2D_OutlineToLine_Offset", "8"))
        LengthOffset = CDbl(Me.PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthOffset", 100))
        AngleArrow = CDbl(Me.PlugIn.Settings.GetInteger("WS2D_OutlineToLine_AngleArrow", 30))
        LengthArrow = CDbl(Me.PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthArrow", 50))
        MustAddRef = Me.PlugIn.Settings.GetBool("WS2D_OutlineToLine_MustAddRef", False)
        OTLPreview.MustAddRef = MustAddRef
        Dim TextHeight As Double = Me.PlugIn.Settings.GetDouble("WS2D_OutlineToLine_TextHeight", 60)
        OTLPreview.TextHeight = TextHeight

        ' Curve picker. It keeps the existing selection and never deselects on exit, so the
        ' preview keeps following the document selection while options are changed.
        Dim go As New GetObject
        go.GeometryFilter = ObjectType.Curve
        go.SubObjectSelect = True
        go.AcceptUndo(False)
        ' Lets Enter return GetResult.Nothing, which ends the loop in the same way a pick does.
        go.AcceptNothing(True)
        go.EnableClearObjectsOnEntry(False)
        go.EnableUnselectObjectsOnExit(False)
        go.DeselectAllBeforePostSelect = False
        ' Preselected objects are not taken as the result. Those already selected still feed the
        ' preview through the first RefreshPreview call.
        go.EnablePreSelect(False, True)
        go.EnablePostSelect(True)
        go.SetCommandPrompt(My.Resources.STD_SelectCurves)

        Dim res As Rhino.Input.GetResult

        ' These flags defer an interactive pick to the start of the next pass, after the options
        ' have been rebuilt. The pick runs its own getter, so it cannot run while this prompt is
        ' active.
        Dim PickOffsetDirection As Boolean = False
        Dim PickSideOffset As Boolean = False

        ' Starts the timer at once, so curves selected before the command appear in the preview.
        RefreshPreview("RunCommand()", Nothing)

        While True

            ' Options are cleared and added again on every pass, because the set shown depends on
            ' Type and on the reference toggle.
            go.ClearCommandOptions()
            'Current  Mode
            Dim TypeList As New List(Of String)({"Auto", My.Resources.OTL_Outline, My.Resources.OTL_Arrow})
            ' List entries line up with OTLMode: 0 Auto, 1 Outline, 2 Arrow.
            Dim TypeListIndex As Integer = go.AddOptionList("Type", TypeList, CByte(Type))

            'LayerName
            Dim LayerList As New List(Of String)({My.Resources.STD_Marks, "Traces", My.Resources.OTL_Texts, My.Resources.OTL_OtherLayer})
            ' A stored layer name that matches none of the first three labels selects entry 3, the
            ' "other layer" label, so a custom layer still shows as chosen.
            Dim LayerIndex As Integer = LayerList.FindIndex(Function(x) x = LayerName)
            If LayerIndex = -1 Then LayerIndex = 3
            Dim LayerListIndex As Integer = go.AddOptionList(My.Resources.STD_Layer, LayerList, LayerIndex)

            'Inverse side of offset
            Dim ChangeSide As Integer = go.AddOption(My.Resources.OTL_ChangeSide)

            Dim SwapAllSides As Integer = go.AddOption(My.Resources.OTL_ChangeAllSides)

            'Changer l'axe sur une courbe custom
            Dim SetOutlinesBase As Integer = go.AddOption(My.Resources.OTL_ManualCurvesPick)

            'Important Variables

            Dim olLengthBetweenOffsets As New OptionDouble(LengthBetweenOffsets, 100, 100000)
            Dim olOffset As New OptionDouble(Offset, 1, 200)
            Dim olLengthOffset As New OptionDouble(LengthOffset, 1, 1000)
            Dim olAngleArrow As New OptionDouble(AngleArrow, 0, 180)
            Dim olLengthArrow As New OptionDouble(LengthArrow, 1, 200)

            ' Only the values used by the current mode are shown. Auto shows all of them, because
            ' each group may become either outlines or arrows.
            Select Case Type
                Case OTLMode.Outline
                    go.AddOptionDouble(My.Resources.OTL_LengthBeetweenOffsets, olLengthBetweenOffsets)
                    go.AddOptionDouble(My.Resources.STD_Offset, olOffset)
                    go.AddOptionDouble(My.Resources.OTL_LengthOffset, olLengthOffset)
                Case OTLMode.Arrow
                    go.AddOptionDouble(My.Resources.OTL_AngleArrow, olAngleArrow)
                    go.AddOptionDouble(My.Resources.OTL_LengthArrow, olLengthArrow)
                Case OTLMode.Auto
                    go.AddOptionDouble(My.Resources.OTL_LengthBeetweenOffsets, olLengthBetweenOffsets)
                    go.AddOptionDouble(My.Resources.STD_Offset, olOffset)
                    go.AddOptionDouble(My.Resources.OTL_LengthOffset, olLengthOffset)
                    go.AddOptionDouble(My.Resources.OTL_AngleArrow, olAngleArrow)
                    go.AddOptionDouble(My.Resources.OTL_LengthArrow, olLengthArrow)
            End Select

            'add reference

            Dim otMustAddRef As New OptionToggle(MustAddRef, My.Resources.STD_No, My.Resources.STD_Yes)
            go.AddOptionToggle(My.Resources.OTL_AddReferences, otMustAddRef)

            Dim olTextHeight As New OptionDouble(TextHeight, 1, 500)
            ' The text height option appears only while references are on, judged by the toggle
            ' value when this pass was built.
            If otMustAddRef.CurrentValue = True Then go.AddOptionDouble(My.Resources.STD_TextHeight, olTextHeight)

            go.SetDefaultString("Enter")

            ' Set by the ChangeSide option on the previous pass. The user picks one group and its
            ' side is swapped. The refresh then rebuilds the groups, and the rebuild copies the
            ' flipped state back by PartID.
            If PickOffsetDirection = True Then
                OTLPreview.PreviewCurvesObjectsGroups = ReverseOneGroupOffset(OTLPreview.PreviewCurvesObjectsGroups)
                PickOffsetDirection = False
                RefreshPreview("RunCommand()", Nothing)
                doc.Views.Redraw()
            End If

            ' Set by the manual-curves option on the previous pass. The user toggles base curves
            ' within one group, and the rebuild carries the index list over.
            If PickSideOffset = True Then
                OTLPreview.PreviewCurvesObjectsGroups = PickCurvesInsideAGroup(OTLPreview.PreviewCurvesObjectsGroups)
                PickSideOffset = False
                RefreshPreview("RunCommand()", Nothing)
                doc.Views.Redraw()
            End If

            ' At least one curve, with no upper limit. The result is an option, picked objects, or
            ' Nothing on Enter.
            res = go.GetMultiple(1, 0)

            ' Cancel or Escape: the preview and handlers are torn down and nothing is added to the
            ' document.
            If go.CommandResult <> Result.Success Then
                OTLPreview.Enabled = False
                OTLPreview.PreviewCurvesObjectsGroups = Nothing
                RemoveHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
                RemoveHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
                RemoveHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
                RemoveHandler PreviewTimer.Tick, AddressOf PreviewTimerTick
                PreviewTimer.Stop()
                doc.Views.Redraw()
                Return Result.Failure
            ElseIf res <> GetResult.Option Then
                Exit While
            End If

            ' Every value is copied back on every option pass, whichever option was used. Values
            ' for options that were hidden keep what they had.
            LengthBetweenOffsets = olLengthBetweenOffsets.CurrentValue
            Offset = olOffset.CurrentValue
            LengthOffset = olLengthOffset.CurrentValue
            AngleArrow = olAngleArrow.CurrentValue
            MustAddRef = otMustAddRef.CurrentValue
            OTLPreview.MustAddRef = MustAddRef
            LengthArrow = olLengthArrow.CurrentValue
            TextHeight = olTextHeight.CurrentValue
            OTLPreview.TextHeight = olTextHeight.CurrentValue

            If go.OptionIndex = ChangeSide Then
                PickOffsetDirection = True
            End If

            If go.OptionIndex = SetOutlinesBase Then
                PickSideOffset = True
            End If

            ' Swaps the side of every current group, and only when there is at least one group.
            If go.OptionIndex = SwapAllSides AndAlso Not OTLPreview.PreviewCurvesObjectsGroups Is Nothing AndAlso OTLPreview.PreviewCurvesObjectsGroups.Count > 0 Then
                For Each Group As CurveObjectsGroup In OTLPreview.PreviewCurvesObjectsGroups
                    Group.SwapOutlineSide()
                Next
                RefreshPreview("RunCommand()", Nothing)
            End If

            If go.OptionIndex = TypeListIndex Then
                ' The list index becomes the mode through the matching enum order.
                Type = CType(go.Option.CurrentListOptionIndex, OTLMode)
            End If
            If go.OptionIndex = LayerListIndex Then
                ' Entry 3 opens the layer dialog. If the dialog is cancelled, the layer at index 0
                ' is used.
                If go.Option.CurrentListOptionIndex = 3 Then
                    Dim LayerIndexAsInteger As Integer = 0
                    Dim Title As String = My.Resources.OTL_PickTracesLayer
                    Dim Filter As Boolean = True
                    Dim NoNewLayer As Boolean = False
                    Dim Prefix As Boolean = True
                    Dim Result As Boolean = Rhino.UI.Dialogs.ShowSelectLayerDialog(LayerIndexAsInteger, Title, Filter, NoNewLayer, Prefix)
                    If Not Result Then LayerIndexAsInteger = 0
                    LayerName = doc.Layers(LayerIndexAsInteger).Name
                Else
                    ' For the first three entries the layer name is the displayed label itself. If
                    ' no layer by that name exists, it is created at the end.
                    LayerName = LayerList(go.Option.CurrentListOptionIndex)
                End If
            End If
            ' Any option change restarts the debounce timer, so the preview is rebuilt with the
            ' new values.
            RefreshPreview("RunCommand()", Nothing)
        End While

        ' A change that the timer has not applied yet is applied before the marks are added.
        If PreviewTimer.Enabled Then PreviewTimerTick(Nothing, Nothing)

        ' Values are saved only on this path. A cancelled run leaves the stored settings
        ' unchanged.
        Me.PlugIn.Settings.SetByte("WS2D_OutlineToLine_Type", CByte(Type))
        Me.PlugIn.Settings.SetString("WS2D_OutlineToLine_Layer", LayerName)
        Me.PlugIn.Settings.SetBool("WS2D_OutlineToLine_SnapPointAuto", SnapPointAuto)
        Me.PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthBetweenOffsets", CInt(LengthBetweenOffsets))
        Me.PlugIn.Settings.SetString("WS2D_OutlineToLine_Offset", CStr(Offset))
        Me.PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthOffset", CInt(LengthOffset))
        Me.PlugIn.Settings.SetInteger("WS2D_OutlineToLine_AngleArrow", CInt(AngleArrow))
        Me.PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthArrow", CInt(LengthArrow))
        Me.PlugIn.Settings.SetBool("WS2D_OutlineToLine_MustAddRef", MustAddRef)
        Me.PlugIn.Settings.SetDouble("WS2D_OutlineToLine_TextHeight", TextHeight)

        ' The output layer is looked up by name and created in light green when it is missing.
        Dim OutputLayer As Layer = doc.Layers.FindName(LayerName)
        If OutputLayer Is Nothing Then OutputLayer = doc.Layers(doc.Layers.Add(LayerName, Color.LightGreen))

        ' Each non-empty group adds its current outline curves to the document, using the
        ' attributes of its first curve object moved onto the output layer with color taken from
        ' that layer.
        For Each Group As CurveObjectsGroup In OTLPreview.PreviewCurvesObjectsGroups
            If Not Group Is Nothing AndAlso Group.Count <> 0 Then
                Dim OriginalGroupAttributes As ObjectAttributes = Group.Item(0).Attributes
                OriginalGroupAttributes.LayerIndex = OutputLayer.Index
                OriginalGroupAttributes.ColorSource = ObjectColorSource.ColorFromLayer
                For Each Edge As Curve In Group.CurrentOutlines
                    doc.Objects.AddCurve(Edge, OriginalGroupAttributes)
                Next
                ' Source curves are deleted only when the group produced two or more outline
                ' curves. A group with one or none keeps its originals.
                If Group.CurrentOutlines.Count >= 2 Then
                    For Each ObjToDelete As CurveObject In Group
                        doc.Objects.Delete(ObjToDelete, True)
                    Next
                End If
            End If
        Next

        ' Annotations built by the preview are added only when references are on. Plain text is
        ' added as is. A leader is rebuilt on the world XY plane from the stored 2D path, reusing
        ' the text's style and plain text.
        If MustAddRef = True AndAlso Not OTLPreview.CreatedAnnotationsInfos Is Nothing Then
            For Each AnnotationInfo As AnnotationInfo In OTLPreview.CreatedAnnotationsInfos
                Dim AnnotationAttributes As ObjectAttributes = AnnotationInfo.Attributes
                AnnotationAttributes.LayerIndex = OutputLayer.Index
                AnnotationAttributes.ColorSource = ObjectColorSource.ColorFromLayer
                If AnnotationInfo.IsLeader = False Then
                    doc.Objects.AddText(AnnotationInfo.TextEntity, AnnotationAttributes)
                Else
                    Dim NewLeader As New Leader
                    NewLeader.DimensionStyleId = AnnotationInfo.TextEntity.DimensionStyleId
                    NewLeader.PlainText = AnnotationInfo.TextEntity.PlainText
                    NewLeader.Plane = Plane.WorldXY
                    NewLeader.Points2D = AnnotationInfo.LeaderPath2D.ToArray
                    doc.Objects.AddLeader(NewLeader, AnnotationAttributes)
                End If
            Next
        End If

        ' The timer needs no Stop here: PreviewTimerTick stops it, and it was called just above
        ' whenever the timer was running.
        OTLPreview.Enabled = False
        OTLPreview.PreviewCurvesObjectsGroups = Nothing
        RemoveHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
        RemoveHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
        RemoveHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
        RemoveHandler PreviewTimer.Tick, AddressOf PreviewTimerTick
        doc.Views.Redraw()

        Return Result.Success
    End Function
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so the rebuild runs on the same thread
    ''' as document access and redraws.
    ''' </summary>
    Private PreviewTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Stopping and then starting the timer resets its countdown, so only the last of several rapid
    ''' calls leads to a rebuild. The parameters are unused, which lets the same method act as an
    ''' event handler and as a direct call.
    ''' </summary>
    Public Sub RefreshPreview(sender As Object, e As Object)
        PreviewTimer.Stop()
        PreviewTimer.Start()
    End Sub
    ''' <summary>
    ''' Stopping first makes each restart produce a single rebuild. The selected curves are sorted
    ''' by X, and the previous groups are passed in so their side and base-curve choices carry over.
    ''' </summary>
    Private Sub PreviewTimerTick(sender As Object, e As EventArgs)
        PreviewTimer.Stop()
        Dim SortedCurveObjList As New List(Of CurveObject)
        For Each RhinoObject As Rhino.DocObjects.RhinoObject In RhinoDoc.ActiveDoc.Objects.GetSelectedObjects(False, False)
            ' Only curve geometry is kept. The cast gives a CurveObject for the preview groups.
            If RhinoObject.Geometry.ObjectType = Rhino.DocObjects.ObjectType.Curve Then SortedCurveObjList.Add(TryCast(RhinoObject, Rhino.DocObjects.CurveObject))
        Next
        SortedCurveObjList = SelteRen.RhinoFunctions.SortByXLocation(SortedCurveObjList)
        OTLPreview.PreviewCurvesObjectsGroups = GetOutlinesAndArrows(RhinoDoc.ActiveDoc, SortedCurveObjList.ToArray, Type, OTLPreview.PreviewCurvesObjectsGroups)
        RhinoDoc.ActiveDoc.Views.Redraw()
    End Sub
    ''' <summary>
    ''' Groups the curves by part. For each group it restores the earlier state, builds an aligned
    ''' box, chooses two sets of base curves (one per side) and then generates outline or arrow
    ''' curves for both sets into Outlines1 and Outlines2.
    ''' </summary>
    Public Function GetOutlinesAndArrows(ByVal doc As Rhino.RhinoDoc, CurveObjectList() As Rhino.DocObjects.CurveObject, SelectedMode As OTLMode, PreviousList As List(Of CurveObjectsGroup)) As List(Of CurveObjectsGroup)
        ' An empty or missing selection gives an empty group list, which clears the preview.
        If CurveObjectList Is Nothing OrElse CurveObjectList.Length = 0 Then Return New List(Of CurveObjectsGroup)
        'Sort curves by Part
        Dim CurveObjGrpList As New List(Of CurveObjectsGroup)
        Dim ErrorgroupCurveObj As New CurveObjectsGroup
        ErrorgroupCurveObj.PartID = "Undefined"
        Dim TestedStrings As New List(Of String)
        For Each crvo As Rhino.DocObjects.CurveObject In CurveObjectList
            ' The part id is read from the object attributes first and from the geometry second.
            Dim PartID As String = crvo.Attributes.GetUserString("PartID")
            If String.IsNullOrEmpty(PartID) Then PartID = crvo.Geometry.GetUserString("PartID")
            If String.IsNullOrEmpty(PartID) Then
                ErrorgroupCurveObj.Add(crvo)
            Else
                ' Each part id is expanded only once, over the whole document. Selecting any one
                ' curve tagged "B12" therefore pulls every document curve tagged "B12" into the
                ' same group, including unselected ones.
                If Not TestedStrings.Contains(PartID) Then
                    Dim PartCurves As New CurveObjectsGroup
                    PartCurves.PartID = PartID
                    For Each crvobj As Rhino.DocObjects.RhinoObject In doc.Objects
                        If crvobj.ObjectType = Rhino.DocObjects.ObjectType.Curve AndAlso (crvobj.Attributes.GetUserString("PartID") = PartID OrElse crvobj.Geometry.GetUserString("PartID") = PartID) Then
                            PartCurves.Add(TryCast(crvobj, Rhino.DocObjects.CurveObject))
                        End If
                    Next
                    If PartCurves.Count > 0 Then
                        CurveObjGrpList.Add(PartCurves)
                        TestedStrings.Add(PartID)
                    End If
                End If
            End If
        Next
        ' Curves without a part id are split into groups by touching endpoints and appended after
        ' the tagged parts.
        If ErrorgroupCurveObj.Count > 0 Then CurveObjGrpList.AddRange(GroupByContinuity(ErrorgroupCurveObj))

        'Loop each Group
        For Each CurveObjectGroup As CurveObjectsGroup In CurveObjGrpList

            ' State is matched by PartID. Untagged groups are named "Undefined_k" by their
            ' position, so they match the previous group at the same position.
            If Not PreviousList Is Nothing Then
                For Each PreviousGroup As CurveObjectsGroup In PreviousList
                    If Not String.IsNullOrEmpty(PreviousGroup.PartID) AndAlso PreviousGroup.PartID = CurveObjectGroup.PartID Then
                        CurveObjectGroup.IsOutlineInversed = PreviousGroup.IsOutlineInversed
                        CurveObjectGroup.CustomBaseCurveIndexList = PreviousGroup.CustomBaseCurveIndexList
                        Exit For
                    End If
                Next
            End If

            If CurveObjectGroup.Curves Is Nothing OrElse CurveObjectGroup.Curves.Count = 0 Then Return CurveObjGrpList
            'Copie de curves
            Dim BaseCurve As Curve = Nothing
            'Find Longest Curve
            For Each crv As Curve In SelteRen.RhinoFunctions.SortByXLocation(CurveObjectGroup.Curves.ToArray)
                If BaseCurve Is Nothing Then
                    BaseCurve = crv
                ElseIf crv.GetLength > BaseCurve.GetLength Then
                    BaseCurve = crv
                End If
            Next

            'Calculate outline direction
            Dim DirectionVect As Vector3d = BaseCurve.TangentAtStart
            DirectionVect.Rotate(Math.PI / 2, Vector3d.ZAxis)
            Dim PolylinePlane As New Plane(BaseCurve.PointAtStart, BaseCurve.TangentAtStart, DirectionVect)

            'GroupCurve BoundingBox
            Dim GroupBoundingBox As BoundingBox = CurveObjectGroup.Item(0).CurveGeometry.GetBoundingBox(PolylinePlane)
            For Each CrvObj As Rhino.DocObjects.CurveObject In CurveObjectGroup
                GroupBoundingBox.Union(CrvObj.CurveGeometry.GetBoundingBox(PolylinePlane))
            Next

            'Get Transform to orient the curves
            ' create a transform to flatten the curve
            Dim XForm As Transform = Transform.ChangeBasis(PolylinePlane, Plane.WorldXY)
            Dim TransfCorners As New List(Of Point3d)
            For Each corner As Point3d In GroupBoundingBox.GetCorners
                corner.Transform(XForm)
                TransfCorners.Add(corner)
            Next
            Dim TransfBox As New Box(PolylinePlane, TransfCorners)

            'Setting properties
            CurveObjectGroup.Box = TransfBox

            'Do Not Regroup if Custer base curves are inside the CurveObjectsGroup
            Dim CrvsToKeep As New List(Of Curve)
            ' Two base sets. The first is generated with Swap False and the copy with Swap True.
            ' Generation only runs when both sets are non-empty.
            Dim CrvsToKeepCopy As New List(Of Curve)
            ' A single curve fills both sets, so in single-border mode it is marked on both of its
            ' sides through the Swap flag.
            If CurveObjectGroup.Curves.Count = 1 Then
                'Si le group a seulement 1 Curve, c'est assez simple
                CrvsToKeep.Add(CurveObjectGroup.Curves(0))
                CrvsToKeepCopy.Add(CurveObjectGroup.Curves(0))
                CurveObjectGroup.HasOnlyOneBorder = True
            ElseIf CurveObjectGroup.CustomBaseCurveOnList.Count > 0 Then
                CrvsToKeep.AddRange(CurveObjectGroup.CustomBaseCurveOnList)
                CrvsToKeepCopy.AddRange(CurveObjectGroup.CustomBaseCurveOnList)
                If CurveObjectGroup.CustomBaseCurveOffList.Count = 0 Then
                    CurveObjectGroup.HasOnlyOneBorder = True
                Else
                    CurveObjectGroup.HasOnlyOneBorder = False
                End If
            Else
                'Else beaucoup plus complexe...
                ' Longest edge is the longest length of the two sets of two parallel edges (ex: long side of a I beam)
                Dim web1 As LineCurve
                ' web1 and web2 are the two longer parallel box edges. For a 6000 by 300 profile
                ' they are the two 6000 edges, at minimum and maximum Y when the X extent is the
                ' larger one.
                Dim web2 As LineCurve
                If GroupBoundingBox.Corner(True, True, True).DistanceTo(GroupBoundingBox.Corner(False, True, True)) >= GroupBoundingBox.Corner(True, True, True).DistanceTo(GroupBoundingBox.Corner(True, False, True)) Then
                    web1 = New LineCurve(GroupBoundingBox.Corner(True, True, True), GroupBoundingBox.Corner(False, True, True))
                    web2 = New LineCurve(GroupBoundingBox.Corner(True, False, True), GroupBoundingBox.Corner(False, False, True))
                Else
                    web1 = New LineCurve(GroupBoundingBox.Corner(True, True, True), GroupBoundingBox.Corner(True, False, True))
                    web2 = New LineCurve(GroupBoundingBox.Corner(False, True, True), GroupBoundingBox.Corner(False, False, True))
                End If

                web1.Transform(XForm)
                web2.Transform(XForm)

                'Find all curves overlapping the longest edges (Group A)
                Dim ListCrvWeb1 As New List(Of Curve)
                Dim ListCrvOther As New List(Of Curve)
                For Each crv As Curve In CurveObjectGroup.Curves
                    ' Group A: curves that the tangency helper accepts against web1 within one
                    ' degree. If none match, web2 is tried instead, which covers a profile whose
                    ' long side lies only along the far edge.
                    Dim Tangent As Boolean = SelteRen.RhinoFunctions.CurvesAreTangent(crv, web1, Math.PI / 180, True)
                    If Tangent Then
                        ListCrvWeb1.Add(crv)
                    Else
                        ListCrvOther.Add(crv)
                    End If
                Next
                If ListCrvWeb1.Count = 0 Then
                    ListCrvOther.Clear()
                    For Each crv As Curve In CurveObjectGroup.Curves
                        Dim Tangent As Boolean = SelteRen.RhinoFunctions.CurvesAreTangent(crv, web2, Math.PI / 180, True)
                        If Tangent Then
                            ListCrvWeb1.Add(crv)
                        Else
                            ListCrvOther.Add(crv)
                        End If
                    Next
                End If

                'Find other curves overlapping the found curves (Group B) (ex: Short side of a I beam)
                Dim ListCrvWeb1Next As New List(Of Curve)
                Dim ListCrvRemainingNext As New List(Of Curve)
                For Each crv As Curve In ListCrvOther
                    Dim Tangent As Boolean = ListCrvWeb1.Exists(Function(web1crv) SelteRen.RhinoFunctions.CurvesAreTangent(crv, web1crv, Math.PI / 3, False))
                    If Tangent Then
                        ListCrvWeb1Next.Add(crv)
                    Else
                        ListCrvRemainingNext.Add(crv)
                    End If
                Next
                ListCrvWeb1.AddRange(ListCrvWeb1Next)

                'Find other curves overlapping the found curves (Group A)
                Dim ListCrvRemainingNextNext As New List(Of Curve)
                ListCrvWeb1Next.Clear()
                For Each RemainingCrv As Curve In ListCrvRemainingNext
                    ' Third pass over what is still left, with the same limit, which reaches one
                    ' step further from the edge-aligned curves.
                    Dim Tangent As Boolean = ListCrvWeb1.Exists(Function(web1Crv) SelteRen.RhinoFunctions.CurvesAreTangent(RemainingCrv, web1Crv, Math.PI / 3, False))
                    If Tangent Then
                        ListCrvWeb1Next.Add(RemainingCrv)
                    Else
                        ListCrvRemainingNextNext.Add(RemainingCrv)
                    End If
                Next
                ListCrvWeb1.AddRange(ListCrvWeb1Next)

                CrvsToKeep = ListCrvWeb1
                'Finalize
                'Calculate HasOnlyOneBorder

                Dim TotalLength As Double = 0
                ' Curves left after the passes become the opposite set only if each is longer than
                ' a third of the total kept length. With 6000 kept, a leftover curve must exceed
                ' 2000.
                For Each crv As Curve In CrvsToKeep
                    TotalLength += crv.GetLength
                Next
                For Each crv As Curve In ListCrvRemainingNextNext
                    If crv.GetLength > TotalLength / 3 Then CrvsToKeepCopy.Add(crv)
                Next
                CurveObjectGroup.HasOnlyOneBorder = False
                ' When no curve qualifies, the group is treated as single-sided and its direction
                ' point comes from the tangent, not the centroid. Its one side is marked on both
                ' sides, as a lone curve is.
                If CrvsToKeepCopy.Count = 0 Then
                    CurveObjectGroup.HasOnlyOneBorder = True
                    CrvsToKeepCopy.AddRange(CrvsToKeep)
                End If

                ' Both sets are sorted longest first, so index 0 is the longest kept curve.
                CrvsToKeep.Sort(Function(x As Curve, y As Curve) y.GetLength.CompareTo(x.GetLength))
                CrvsToKeepCopy.Sort(Function(x As Curve, y As Curve) y.GetLength.CompareTo(x.GetLength))
                Dim CrvsToKeepPriority As New List(Of Curve)
                ' A curve longer than the box edges and than the longest kept curve overrides
                ' detection. The longest such curve becomes the main set and the second longest
                ' the opposite set. With only one such curve, it fills both sets and the group
                ' counts as one border.
                For Each crv As Curve In CurveObjectGroup.Curves
                    If crv.GetLength > web1.GetLength AndAlso crv.GetLength > web2.GetLength Then
                        If CrvsToKeep.Count = 0 OrElse crv.GetLength > CrvsToKeep.Item(0).GetLength Then
                            CrvsToKeepPriority.Add(crv)
                        End If
                    End If
                Next
                If CrvsToKeepPriority.Count > 0 Then
                    CrvsToKeepPriority.Sort(Function(x As Curve, y As Curve) y.GetLength.CompareTo(x.GetLength))
                    CrvsToKeep = New List(Of Curve)(New Curve() {CrvsToKeepPriority.Item(0)})
                    If CrvsToKeepPriority.Count >= 2 Then
                        CrvsToKeepCopy = New List(Of Curve)(New Curve() {CrvsToKeepPriority.Item(1)})
                    Else
                        CrvsToKeepCopy = New List(Of Curve)(CrvsToKeep)
                        CurveObjectGroup.HasOnlyOneBorder = True
                    End If
                End If
            End If

            Dim CurvesToKeepOutline1 As New List(Of Curve)
            Dim CurvesToKeepOutline2 As New List(Of Curve)
            ' In Auto mode, the first curve object's "RhinoStructure:Type" user string (attributes
            ' first, then geometry) equal to "ARROW" in any case selects arrows. Any other value,
            ' or none, selects outlines.
            If CrvsToKeep.Count > 0 AndAlso CrvsToKeepCopy.Count > 0 Then
                Select Case Type
                    Case OTLMode.Outline
                        CreateOutline(CrvsToKeep, CurvesToKeepOutline1, CurveObjectGroup, False)
                        CreateOutline(CrvsToKeepCopy, CurvesToKeepOutline2, CurveObjectGroup, True)
                    Case OTLMode.Arrow
                        CreateArrow(CrvsToKeep, CurvesToKeepOutline1, CurveObjectGroup, False)
                        CreateArrow(CrvsToKeepCopy, CurvesToKeepOutline2, CurveObjectGroup, True)
                    Case OTLMode.Auto
                        Dim MarkType As String = CurveObjectGroup.Item(0).Attributes.GetUserString("RhinoStructure:Type")
                        If String.IsNullOrEmpty(MarkType) Then MarkType = CurveObjectGroup.Item(0).Geometry.GetUserString("RhinoStructure:Type")
                        If Not String.IsNullOrEmpty(MarkType) AndAlso MarkType.ToUpper = "ARROW" Then
                            CreateArrow(CrvsToKeep, CurvesToKeepOutline1, CurveObjectGroup, False)
                            CreateArrow(CrvsToKeepCopy, CurvesToKeepOutline2, CurveObjectGroup, True)
                        Else
                            CreateOutline(CrvsToKeep, CurvesToKeepOutline1, CurveObjectGroup, False)
                            CreateOutline(CrvsToKeepCopy, CurvesToKeepOutline2, CurveObjectGroup, True)
                        End If
                End Select
                CurveObjectGroup.Outlines1 = CurvesToKeepOutline1
                CurveObjectGroup.Outlines2 = CurvesToKeepOutline2
            End If
        Next
        Return CurveObjGrpList
    End Function
    ''' <summary>
    ''' Builds endpoint-connected groups named "Undefined_k" by list position. A closed curve always
    ''' forms its own group. An open curve gathers later-listed curves whose start or end exactly
    ''' equals an endpoint of a member, in one pass through the list.
    ''' </summary>
    Private Function GroupByContinuity(ByVal CurveObjects As List(Of Rhino.DocObjects.CurveObject)) As List(Of CurveObjectsGroup)
        Dim CurveObjGrpList As New List(Of CurveObjectsGroup)
        For k As Integer = 0 To CurveObjects.Count - 1
            Dim PartCurves As New CurveObjectsGroup
            PartCurves.PartID = "Undefined_" & k
            Dim crvobj As Rhino.DocObjects.CurveObject = CurveObjects.Item(k)
            ' A curve already placed in an earlier group does not start a new one. Curves are only
            ' checked against groups finished on earlier iterations.
            If CurveObjectsGroup.CrvObjGroupListContains(crvobj.Id, CurveObjGrpList) = False Then
                PartCurves.Add(crvobj)
                If crvobj.CurveGeometry.IsClosed Then
                    CurveObjGrpList.Add(PartCurves)
                    Continue For
                End If

                For Each CrvObj2 As Rhino.DocObjects.CurveObject In CurveObjects
                    ' Leaving the inner loop right after Add means the group is not enumerated any
                    ' further once it has changed.
                    For Each GroupCrvObj As Rhino.DocObjects.CurveObject In PartCurves
                        If GroupCrvObj.Id = CrvObj2.Id Then Continue For
                        If Not CrvObj2.CurveGeometry.IsClosed Then
                            ' Points must be exactly equal, with no tolerance. Ends that are a
                            ' tolerance apart do not connect.
                            If GroupCrvObj.CurveGeometry.PointAtStart = CrvObj2.CurveGeometry.PointAtStart OrElse _
                                                        GroupCrvObj.CurveGeometry.PointAtStart = CrvObj2.CurveGeometry.PointAtEnd OrElse _
                                                        GroupCrvObj.CurveGeometry.PointAtEnd = CrvObj2.CurveGeometry.PointAtStart OrElse _
                                                        GroupCrvObj.CurveGeometry.PointAtEnd = CrvObj2.CurveGeometry.PointAtEnd Then
                                ' A touching curve that already belongs to a finished group is not
                                ' taken. A chain listed as A, C, B therefore gives [A, B] and [C]
                                ' as separate groups.
                                If CurveObjectsGroup.CrvObjGroupListContains(CrvObj2.Id, CurveObjGrpList) Then Exit For
                                PartCurves.Add(CrvObj2)
                                Exit For
                            End If
                        End If
                    Next
                Next
                If CurveObjectsGroup.CrvObjGroupListContains(crvobj.Id, CurveObjGrpList) = False Then CurveObjGrpList.Add(PartCurves)
            End If
        Next
        Return CurveObjGrpList
    End Function

    ''' <summary>
    ''' Returns the point the offsets move toward. With one border it uses the left normal of the
    ''' start tangent, reversed by swap. Otherwise the group is joined into one closed shape, and
    ''' its area centroid is used when it lies inside. Swap is ignored in that case, so opposite
    ''' edges both mark toward the same interior point.
    ''' </summary>
    Private Function FindOutlineDirectionPoint(ByVal GroupCurvesToOutline As List(Of Curve), ByVal BlendedCurveToOffset As Curve, ByVal COG As CurveObjectsGroup, swap As Boolean) As Point3d
        'FindOffsetPoint
        Dim Tol As Double = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance
        If COG.HasOnlyOneBorder = True Then
            'If CurveObjectGroup has only one curve
            Dim OffsetDirection As Vector3d = BlendedCurveToOffset.TangentAtStart
            ' Z is zeroed so the 90 degree turn about world Z gives a normal in the drawing plane,
            ' one unit from the start point.
            OffsetDirection.Z = 0
            OffsetDirection.Rotate(Math.PI / 2.0, Vector3d.ZAxis)
            If swap = True Then OffsetDirection.Reverse()
            Dim Xform As Transform = Transform.Translation(OffsetDirection)
            Dim DirectionPoint = BlendedCurveToOffset.PointAtStart
            DirectionPoint.Transform(Xform)
            Return DirectionPoint
        Else
            'Else find the proper point
            Dim TokeepCurvesAndAllOtherCurves As New List(Of Curve)
            TokeepCurvesAndAllOtherCurves.AddRange(COG.Curves)
            ' All group curves are joined, not only the base set, so the centroid is that of the
            ' whole part outline.
            Dim TokeepCurvesAndAllOtherCurvesJoined As Curve() = Curve.JoinCurves(TokeepCurvesAndAllOtherCurves)
            If Not TokeepCurvesAndAllOtherCurvesJoined Is Nothing AndAlso TokeepCurvesAndAllOtherCurvesJoined.Length = 1 Then
                Dim JoinedCurve As Curve = TokeepCurvesAndAllOtherCurvesJoined(0)
                ' A gap within the model tolerance is closed, so an almost-closed join still
                ' yields an area.
                If JoinedCurve.IsClosable(Tol) Then JoinedCurve.MakeClosed(Tol)

                If JoinedCurve.IsClosed = True Then
                    Dim MAP As AreaMassProperties = AreaMassProperties.Compute(TokeepCurvesAndAllOtherCurvesJoined(0), Tol)
                    ' For a convex outline the centroid lies inside. For a C-shape it can fall in
                    ' the open gap, which is handled below.
                    If JoinedCurve.Contains(MAP.Centroid, Plane.WorldXY, Tol) = PointContainment.Inside Then
                        Return MAP.Centroid
                    Else
                        Dim OutlineDirectionParameter As Double = 0
                        ' The search for the nearest boundary point is limited to half of the
                        ' curve length.
                        TokeepCurvesAndAllOtherCurvesJoined(0).ClosestPoint(MAP.Centroid, OutlineDirectionParameter, TokeepCurvesAndAllOtherCurvesJoined(0).GetLength / 2)
                        Dim ClosestPoint As Point3d = TokeepCurvesAndAllOtherCurvesJoined(0).PointAt(OutlineDirectionParameter)
                        Dim OutlineDirectionLine As New Line(MAP.Centroid, ClosestPoint)
                        Dim Dir As Vector3d = OutlineDirectionLine.UnitTangent
                        ' The boundary point is pushed further along the centroid-to-boundary
                        ' direction, into the material, by a fiftieth of the box's smallest
                        ' length: 300 gives 6 units.
                        Dir *= SelteRen.RhinoFunctions.GetMinLength(COG.Box) / 50
                        Dim Xform As Transform = Transform.Translation(Dir)

                        ClosestPoint.Transform(Xform)
                        Return ClosestPoint
                    End If
                Else
                    ' An open join, or one that does not join into a single curve, falls back to
                    ' the box center.
                    Return COG.Box.Center
                End If
            Else
                Return COG.Box.Center
            End If
        End If
    End Function
    ''' <summary>
    ''' For each merged base curve, offsets it by Offset toward the direction point and cuts each
    ''' offset into dash marks of LengthOffset. The base curve itself is then appended once. Results
    ''' are added to OutlinesCurvesList.
    ''' </summary>
    Public Sub CreateOutline(ByVal CurvesToKeep As List(Of Curve), ByRef OutlinesCurvesList As List(Of Curve), ByVal COG As CurveObjectsGroup, ByVal Swap As Boolean)
        If CurvesToKeep Is Nothing Or CurvesToKeep.Count = 0 Then Exit Sub

        'define absoule tolerance for curve.Offset Method
        Dim AbsoluteTolerance As Double = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance

        For Each BlendedcurveToOffset As Curve In SelteRen.RhinoFunctions.BlendAndMergeCurves(CurvesToKeep)

            'FindOffsetPoint
            Dim OffsetDirectionPoint As Point3d = FindOutlineDirectionPoint(CurvesToKeep, BlendedcurveToOffset, COG, Swap)
            Dim Offsets As Curve() = BlendedcurveToOffset.Offset(OffsetDirectionPoint, Vector3d.ZAxis, Offset, AbsoluteTolerance, CurveOffsetCornerStyle.None)

            If Not Offsets Is Nothing Then
                ' End margin before the first dash. With the defaults it is 100 + 2000/10 = 300.
                Dim LengthToKeep As Double = LengthOffset + LengthBetweenOffsets / 10
                For Each Offset As Curve In Offsets
                    If Offset Is Nothing Then Continue For
                    Dim OffsetCurveLength As Double = Offset.GetLength
                    If OffsetCurveLength <= 0 Then Continue For
                    ' There are three cases: a short offset gets its middle half, a long one gets
                    ' end dashes plus evenly spaced inner dashes, and anything in between gets one
                    ' centered dash.
                    Select Case _
                        OffsetCurveLength
                        Case Is <= 2 * LengthOffset
                            ' With the default dash length of 100, an offset 160 long loses 40 at
                            ' each end and keeps an 80 long middle piece.
                            OutlinesCurvesList.Add(Offset.Trim(CurveEnd.Both, OffsetCurveLength / 4))
                        ' With the defaults the threshold is 2 * (100 + 300) + 2000 = 2800.
                        Case Is >= 2 * (LengthOffset + LengthToKeep) + LengthBetweenOffsets
                            'Trim at LengthToKeep - Length Offset
                            Dim TrimCurve As Curve = Nothing
                            ' For L = 6000, the trimmed curve runs from 300 to 5700. Cutting 5300
                            ' from either end leaves the end dashes 300 to 400 and 5600 to 5700.
                            If LengthToKeep > 0 Then TrimCurve = Offset.Trim(CurveEnd.Both, LengthToKeep)
                            Dim TrimIncrement As Double = TrimCurve.GetLength - LengthOffset
                            If TrimIncrement > 0 AndAlso Not TrimCurve Is Nothing Then
                                OutlinesCurvesList.Add(TrimCurve.Trim(CurveEnd.End, TrimIncrement))
                                OutlinesCurvesList.Add(TrimCurve.Trim(CurveEnd.Start, TrimIncrement))
                            End If

                            'Then Trim each at divisions
                            Dim CurveToTrim As Curve = Nothing
                            ' Here the extra half dash makes inner dashes centered on the division
                            ' points: for L = 6000 the working curve runs from 350 to 5650, a
                            ' length of 5300.
                            If LengthToKeep + LengthOffset / 2 > 0 Then CurveToTrim = Offset.Trim(CurveEnd.Both, LengthToKeep + LengthOffset / 2)

                            If Not CurveToTrim Is Nothing Then
                                ' For the 5300 working curve: CInt(3300/2100 - 1) = CInt(0.57) = 1
                                ' cut, with increment 5300/2 = 2650. CInt rounds to nearest, with
                                ' halves going to even.
                                Dim NumberOfCuts As Integer = CInt((CurveToTrim.GetLength - LengthBetweenOffsets) / (LengthOffset + LengthBetweenOffsets) - 1)
                                Dim MinIncrement As Double = CurveToTrim.GetLength / (NumberOfCuts + 1)
                                For k As Integer = 1 To NumberOfCuts
                                    ' For k = 1 the trim point is 2650 - 50 = 2600, so the dash
                                    ' covers 2950 to 3050 along the offset, centered on 3000 of
                                    ' 6000.
                                    Dim trimpoint As Double = k * MinIncrement - LengthOffset / 2
                                    If trimpoint > 0 Then
                                        Dim CurveToTrim2 As Curve = CurveToTrim.Trim(CurveEnd.Start, trimpoint)
                                        Dim TrimIncrement2 As Double = CurveToTrim2.GetLength - LengthOffset
                                        If TrimIncrement2 > 0 AndAlso Not CurveToTrim2 Is Nothing Then OutlinesCurvesList.Add(CurveToTrim2.Trim(CurveEnd.End, TrimIncrement2))
                                    End If
                                Next
                            Else
                                Dim TrimIncrement3 As Double = OffsetCurveLength / 2 - LengthOffset / 2
                                If TrimIncrement3 > 0 Then OutlinesCurvesList.Add(Offset.Trim(CurveEnd.Both, TrimIncrement3))
                            End If
                        Case Else
                            ' For an offset 1000 long, 450 is trimmed from each end, leaving one
                            ' 100 long dash at its middle.
                            Dim TrimIncrement3 As Double = OffsetCurveLength / 2 - LengthOffset / 2
                            If TrimIncrement3 > 0 Then OutlinesCurvesList.Add(Offset.Trim(CurveEnd.Both, TrimIncrement3))
                    End Select
                Next
            End If
            ' The base curve itself is kept with its dash marks, once.
            OutlinesCurvesList.Add(BlendedcurveToOffset)

        Next
    End Sub
    ''' <summary>
    ''' For each merged base curve, draws one arrow barb at each end, choosing the barb on the
    ''' marked side, and then appends the curve. Each candidate barb is a line LengthArrowMax long
    ''' from the tip, turned by plus or minus AngleArrow from the end tangent.
    ''' </summary>
    Public Sub CreateArrow(ByVal CurvesToKeep As List(Of Curve), ByRef OutlinesCurvesList As List(Of Curve), ByVal COG As CurveObjectsGroup, ByVal Swap As Boolean)
        If CurvesToKeep Is Nothing Or CurvesToKeep.Count = 0 Then Exit Sub

        'define absoule tolerance for curve.Offset Method
        Dim AbsoluteTolerance As Double = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance

        For Each BlendedcurveToOffset As Curve In SelteRen.RhinoFunctions.BlendAndMergeCurves(CurvesToKeep)

            'FindOffsetPoint
            Dim OffsetDirectionPoint As Point3d = FindOutlineDirectionPoint(CurvesToKeep, BlendedcurveToOffset, COG, Swap)

            Dim LengthArrowMax As Double = LengthArrow
            ' The barb length is capped at half the curve: a curve 80 long with LengthArrow 50
            ' gets barbs 40 long.
            If LengthArrow > BlendedcurveToOffset.GetLength / 2 Then LengthArrowMax = BlendedcurveToOffset.GetLength / 2

            Dim PointTip As Point3d = BlendedcurveToOffset.PointAtStart
            Dim VectorPt1 As Vector3d = BlendedcurveToOffset.TangentAtStart * LengthArrowMax

            ' When the start and end points coincide, both start candidates get an extra half
            ' turn.
            If PointTip.Equals(BlendedcurveToOffset.PointAtEnd) Then
                VectorPt1.Rotate(AngleArrow * Math.PI / 180 + Math.PI, Vector3d.ZAxis)
            Else : VectorPt1.Rotate(AngleArrow * Math.PI / 180, Vector3d.ZAxis)
            End If

            Dim XformPt1 As Transform = Transform.Translation(VectorPt1)
            Dim EndPointarrowPt1 As Point3d = PointTip
            EndPointarrowPt1.Transform(XformPt1)

            Dim VectorPt2 As Vector3d = BlendedcurveToOffset.TangentAtStart * LengthArrowMax
            If PointTip.Equals(BlendedcurveToOffset.PointAtEnd) Then
                VectorPt2.Rotate(-AngleArrow * Math.PI / 180 + Math.PI, Vector3d.ZAxis)
            Else : VectorPt2.Rotate(-AngleArrow * Math.PI / 180, Vector3d.ZAxis)
            End If


            Dim XformPt2 As Transform = Transform.Translation(VectorPt2)
            Dim EndPointarrowPt2 As Point3d = PointTip
            EndPointarrowPt2.Transform(XformPt2)

            ' With one border, the barb kept is the one whose end lies nearer a point one unit
            ' along the tangent's left normal, or its right normal when swapped.
            If COG.HasOnlyOneBorder = True Then
                Dim OffsetDirection As Vector3d = BlendedcurveToOffset.TangentAtStart
                OffsetDirection.Rotate(Math.PI / 2.0, Vector3d.ZAxis)
                If Swap = True Then OffsetDirection.Reverse()
                Dim XForm As Transform = Transform.Translation(OffsetDirection)
                Dim ExternPoint As Point3d = BlendedcurveToOffset.PointAtStart
                ExternPoint.Transform(XForm)
                If EndPointarrowPt1.DistanceTo(ExternPoint) < EndPointarrowPt2.DistanceTo(ExternPoint) Then
                    OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt1))
                Else : OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt2))
                End If
            Else

                ' With two borders, the curve is offset by half of Offset toward the direction
                ' point, and the first candidate that crosses an offset piece is kept. If neither
                ' crosses, no barb is added for this end. If an exception is thrown, the candidate
                ' nearer the direction point is chosen.
                Try
                    Dim OffsetArrows As Curve() = BlendedcurveToOffset.Offset(OffsetDirectionPoint, Vector3d.ZAxis, Offset / 2, AbsoluteTolerance, CurveOffsetCornerStyle.Sharp)
                    If Not OffsetArrows Is Nothing Then
                        For Each Offset As Curve In OffsetArrows
                            If Offset Is Nothing Then Continue For
                            Dim LinePT1 As LineCurve = New LineCurve(PointTip, EndPointarrowPt1)
                            Dim EvtList1 As Intersect.CurveIntersections = Intersect.Intersection.CurveCurve(Offset, LinePT1, AbsoluteTolerance, AbsoluteTolerance)
                            If EvtList1.Count > 0 Then
                                OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt1))
                                Exit For
                            End If
                            Dim LinePT2 As LineCurve = New LineCurve(PointTip, EndPointarrowPt2)
                            Dim EvtList2 As Intersect.CurveIntersections = Intersect.Intersection.CurveCurve(Offset, LinePT2, AbsoluteTolerance, AbsoluteTolerance)
                            If EvtList2.Count > 0 Then
                                OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt2))
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                    If EndPointarrowPt1.DistanceTo(OffsetDirectionPoint) < EndPointarrowPt2.DistanceTo(OffsetDirectionPoint) Then
                        OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt1))
                    Else : OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt2))
                    End If
                End Try
            End If

            ' The end tip uses the end tangent. PointTip has just been set to PointAtEnd, so the
            ' following comparisons always hold and the extra half turn always applies, pointing
            ' the barbs back along the curve.
            PointTip = BlendedcurveToOffset.PointAtEnd
            VectorPt1 = BlendedcurveToOffset.TangentAtEnd * LengthArrowMax

            If PointTip.Equals(BlendedcurveToOffset.PointAtEnd) Then
                VectorPt1.Rotate(AngleArrow * Math.PI / 180 + Math.PI, Vector3d.ZAxis)
            Else : VectorPt1.Rotate(AngleArrow * Math.PI / 180, Vector3d.ZAxis)
            End If

            XformPt1 = Transform.Translation(VectorPt1)
            EndPointarrowPt1 = PointTip
            EndPointarrowPt1.Transform(XformPt1)

            VectorPt2 = BlendedcurveToOffset.TangentAtEnd * LengthArrowMax
            If PointTip.Equals(BlendedcurveToOffset.PointAtEnd) Then
                VectorPt2.Rotate(-AngleArrow * Math.PI / 180 + Math.PI, Vector3d.ZAxis)
            Else : VectorPt2.Rotate(-AngleArrow * Math.PI / 180, Vector3d.ZAxis)
            End If

            XformPt2 = Transform.Translation(VectorPt2)
            EndPointarrowPt2 = PointTip
            EndPointarrowPt2.Transform(XformPt2)

            If COG.HasOnlyOneBorder = True Then
                Dim OffsetDirection As Vector3d = BlendedcurveToOffset.TangentAtEnd
                OffsetDirection.Rotate(Math.PI / 2.0, Vector3d.ZAxis)
                If Swap = True Then OffsetDirection.Reverse()
                Dim XForm As Transform = Transform.Translation(OffsetDirection)
                Dim ExternPoint As Point3d = BlendedcurveToOffset.PointAtEnd
                ExternPoint.Transform(XForm)
                If EndPointarrowPt1.DistanceTo(ExternPoint) < EndPointarrowPt2.DistanceTo(ExternPoint) Then
                    OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt1))
                Else : OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt2))
                End If
            Else

                Try
                    Dim OffsetArrows As Curve() = BlendedcurveToOffset.Offset(OffsetDirectionPoint, Vector3d.ZAxis, Offset / 2, AbsoluteTolerance, CurveOffsetCornerStyle.Sharp)
                    If Not OffsetArrows Is Nothing Then
                        For Each Offset As Curve In OffsetArrows
                            If Offset Is Nothing Then Continue For
                            Dim LinePT1 As LineCurve = New LineCurve(PointTip, EndPointarrowPt1)
                            Dim EvtList1 As Intersect.CurveIntersections = Intersect.Intersection.CurveCurve(Offset, LinePT1, AbsoluteTolerance, AbsoluteTolerance)
                            If EvtList1.Count > 0 Then
                                OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt1))
                                Exit For
                            End If
                            Dim LinePT2 As LineCurve = New LineCurve(PointTip, EndPointarrowPt2)
                            Dim EvtList2 As Intersect.CurveIntersections = Intersect.Intersection.CurveCurve(Offset, LinePT2, AbsoluteTolerance, AbsoluteTolerance)
                            If EvtList2.Count > 0 Then
                                OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt2))
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                    If EndPointarrowPt1.DistanceTo(OffsetDirectionPoint) < EndPointarrowPt2.DistanceTo(OffsetDirectionPoint) Then
                        OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt1))
                    Else : OutlinesCurvesList.Add(New LineCurve(PointTip, EndPointarrowPt2))
                    End If
                End Try
            End If

            ' The base curve is added once, after both of its barbs.
            OutlinesCurvesList.Add(BlendedcurveToOffset)
        Next

    End Sub
    ''' <summary>
    ''' Lets the user pick one group and then toggle curves in it as manual base curves, one click
    ''' at a time, until the getter returns something other than success. The picked group is an
    ''' element of the list, so the toggles show in the returned list.
    ''' </summary>
    Private Function PickCurvesInsideAGroup(ByVal CurvesGroups As List(Of CurveObjectsGroup)) As List(Of CurveObjectsGroup)
        If CurvesGroups Is Nothing OrElse CurvesGroups.Count < 1 Then Return CurvesGroups
        'LanguageIdentifier
        Dim LanguageIdentifier As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Dim CultureInfo As CultureInfo = New CultureInfo(LanguageIdentifier)
        Thread.CurrentThread.CurrentUICulture = CultureInfo

        ' Groups that already have manual curves can be picked here, because filtering is off.
        Dim PickedCurveObjectsGroup As CurveObjectsGroup = PickGroup(CurvesGroups, My.Resources.OTL_Str_PickItemForManualUpdate, False)
        If PickedCurveObjectsGroup Is Nothing Then Return CurvesGroups
        Dim UpdatedGroups As New List(Of CurveObjectsGroup)
        For Each IterationCurveObjectGroup As CurveObjectsGroup In CurvesGroups
            If IterationCurveObjectGroup.PartID = PickedCurveObjectsGroup.PartID Then
                Dim BaseCurveGroup As CurveObjectsGroup = IterationCurveObjectGroup
                Dim getPoint As New GetCurvesInOTLGroup(PickedCurveObjectsGroup)
                getPoint.SetCommandPrompt(My.Resources.OTL_Str_PickCurveAsOutlineBase)
                Dim PickingCurve As Boolean = True
                While PickingCurve = True
                    ' Each successful click toggles the curve nearest to the point. Enter or
                    ' Escape ends the picking.
                    getPoint.Get()
                    If getPoint.CommandResult() = Rhino.Commands.Result.Success Then
                        PickingCurve = True
                        PickedCurveObjectsGroup.AddRemoveOutlineBaseCurveIndexes(GetCurvesInOTLGroup.IdentifyPickedCurveIndex(PickedCurveObjectsGroup, getPoint.Point))
                    Else
                        PickingCurve = False
                    End If
                End While
                UpdatedGroups.Add(BaseCurveGroup)
            Else
                UpdatedGroups.Add(IterationCurveObjectGroup)
            End If
        Next
        Return UpdatedGroups
    End Function
    ''' <summary>
    ''' Swaps the offset side of the one group the user picks, found by PartID. Groups with manual
    ''' base curves are filtered out of the pick.
    ''' </summary>
    Private Function ReverseOneGroupOffset(ByVal CurvesGroups As List(Of CurveObjectsGroup)) As List(Of CurveObjectsGroup)
        If CurvesGroups Is Nothing OrElse CurvesGroups.Count < 1 Then Return CurvesGroups
        Dim PickedGroup As CurveObjectsGroup = PickGroup(CurvesGroups, "Click near a part to switch its offset side", True)
        If PickedGroup Is Nothing Then Return CurvesGroups
        Dim UpdatedGroups As New List(Of CurveObjectsGroup)
        For Each item As CurveObjectsGroup In CurvesGroups
            If item.PartID = PickedGroup.PartID Then
                Dim AlteredGroup As CurveObjectsGroup = item
                AlteredGroup.SwapOutlineSide()
                UpdatedGroups.Add(AlteredGroup)
            Else
                UpdatedGroups.Add(item)
            End If
        Next
        Return UpdatedGroups
    End Function
    ''' <summary>
    ''' Shared group picker for both pick steps. Cancelling the point prompt returns Nothing, and
    ''' the callers then hand back their list unchanged.
    ''' </summary>
    Private Function PickGroup(ByVal CurvesGroups As List(Of CurveObjectsGroup), ByVal commandPrompt As String, ByVal FilterGroupsWithCustomCurvesSelection As Boolean) As CurveObjectsGroup
        'Check if Input is correct
        If CurvesGroups Is Nothing OrElse CurvesGroups.Count < 1 Then Return Nothing

        'Pick Group
        Dim getPoint As New GetCurveObjectsGroup(CurvesGroups, FilterGroupsWithCustomCurvesSelection)
        getPoint.SetCommandPrompt(commandPrompt)
        getPoint.Get()
        If getPoint.CommandResult() <> Rhino.Commands.Result.Success Then
            Return Nothing
        Else
            Return GetCurveObjectsGroup.IdentifyPickedGroup(CurvesGroups, getPoint.Point, FilterGroupsWithCustomCurvesSelection)
        End If
    End Function

    ''' <summary>
    ''' Point getter that shows the group's curves while the cursor moves: all in white, manual base
    ''' curves in thick green, and the curve under the cursor thin red if a click would remove it or
    ''' thin green if a click would add it.
    ''' </summary>
    Public Class GetCurvesInOTLGroup
        Inherits Rhino.Input.Custom.GetPoint
        Public Sub New(ByVal CurveObjectsGroup As CurveObjectsGroup)
            _CurveObjectsGroup = CurveObjectsGroup
        End Sub
        Private _CurveObjectsGroup As CurveObjectsGroup
        Protected Overrides Sub OnDynamicDraw(e As Input.Custom.GetPointDrawEventArgs)
            MyBase.OnDynamicDraw(e)
            For Each crv As Curve In _CurveObjectsGroup.Curves
                e.Display.DrawCurve(crv, Color.White, 4)
            Next
            For Each idx As Integer In _CurveObjectsGroup.CustomBaseCurveIndexList
                e.Display.DrawCurve(_CurveObjectsGroup.Curves(idx), Color.Green, 4)
            Next
            Dim PickedIndex As Integer = IdentifyPickedCurveIndex(_CurveObjectsGroup, e.CurrentPoint)
            If _CurveObjectsGroup.CustomBaseCurveIndexList.Contains(PickedIndex) Then
                e.Display.DrawCurve(_CurveObjectsGroup.Curves(PickedIndex), Color.Red, 1)
            Else
                e.Display.DrawCurve(_CurveObjectsGroup.Curves(PickedIndex), Color.Green, 1)
            End If
        End Sub
        ''' <summary>
        ''' Nearest curve by closest-point distance. Only a strictly smaller distance wins, so ties
        ''' go to the lower index. An empty group gives -1 and a single curve gives 0 without
        ''' measuring.
        ''' </summary>
        Public Shared Function IdentifyPickedCurveIndex(ByVal CurvesGroup As CurveObjectsGroup, ByVal PickedPoint As Point3d) As Integer
            If CurvesGroup.Curves.Count = 0 Then Return -1
            If CurvesGroup.Curves.Count = 1 Then Return 0
            Dim CrvSelected As Integer = 0
            Dim t As Double = 0
            CurvesGroup.Curves(0).ClosestPoint(PickedPoint, t)
            Dim DistanceObserved As Double = PickedPoint.DistanceTo(CurvesGroup.Curves(0).PointAt(t))
            For j As Integer = 1 To CurvesGroup.Curves.Count - 1
                CurvesGroup.Curves(j).ClosestPoint(PickedPoint, t)
                Dim vDistance As Double = PickedPoint.DistanceTo(CurvesGroup.Curves(j).PointAt(t))
                If vDistance < DistanceObserved Then
                    DistanceObserved = vDistance
                    CrvSelected = j
                End If
            Next
            Return CrvSelected
        End Function
    End Class

    ''' <summary>
    ''' Point getter that highlights, in thick white, the group the cursor would pick, using the
    ''' same rule as the final pick.
    ''' </summary>
    Public Class GetCurveObjectsGroup
        Inherits Rhino.Input.Custom.GetPoint
        Public Sub New(ByVal CurvesGroups As List(Of CurveObjectsGroup), ByVal FilterGroupsWithCustomCurvesSelection As Boolean)
            _CurvesGroups = CurvesGroups
            _FilterGroupsWithCustomCurvesSelection = FilterGroupsWithCustomCurvesSelection
        End Sub
        Private _CurvesGroups As List(Of CurveObjectsGroup)
        Private _FilterGroupsWithCustomCurvesSelection As Boolean
        Protected Overrides Sub OnDynamicDraw(e As Input.Custom.GetPointDrawEventArgs)
            MyBase.OnDynamicDraw(e)

            Dim SelectedCurveObjectsGroup As CurveObjectsGroup = IdentifyPickedGroup(_CurvesGroups, e.CurrentPoint, _FilterGroupsWithCustomCurvesSelection)
            If Not SelectedCurveObjectsGroup Is Nothing Then
                For Each CrvObj As Rhino.DocObjects.CurveObject In SelectedCurveObjectsGroup
                    e.Display.DrawCurve(CrvObj.CurveGeometry, Color.White, 4)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Decides which group a point picks. Groups with manual curves are filtered out when
        ''' asked. A single remaining group always wins. Otherwise, groups whose box contains the
        ''' point (boundary included) are preferred. With none, or with several, the nearest box
        ''' center wins, and "&lt;=" gives ties to the later group.
        ''' </summary>
        Public Shared Function IdentifyPickedGroup(ByVal CurvesObjGroups As List(Of CurveObjectsGroup), ByVal PickedPoint As Point3d, ByVal IgnoreGroupsWithCustomCurvesSelection As Boolean) As CurveObjectsGroup
            If CurvesObjGroups Is Nothing OrElse CurvesObjGroups.Count = 0 Then Return Nothing
            'Declare variables
            Dim FilteredGroupsList As New List(Of CurveObjectsGroup)

            'Filter if necessary 
            If IgnoreGroupsWithCustomCurvesSelection = True Then
                For Each CurveObj As CurveObjectsGroup In CurvesObjGroups
                    If CurveObj.CustomBaseCurveIndexList Is Nothing OrElse CurveObj.CustomBaseCurveIndexList.Count = 0 Then
                        FilteredGroupsList.Add(CurveObj)
                    End If
                Next
            Else
                FilteredGroupsList = CurvesObjGroups
            End If
            'FilteredGroupsList has to have at least one item
            If FilteredGroupsList Is Nothing OrElse FilteredGroupsList.Count = 0 Then Return Nothing

            Dim SelectedCurveObjGroup As CurveObjectsGroup = Nothing
            If FilteredGroupsList.Count = 1 Then
                SelectedCurveObjGroup = FilteredGroupsList.Item(0)
            Else
                Dim ContainingGroups As New List(Of CurveObjectsGroup)
                'Loop in every group
                For Each Group As CurveObjectsGroup In FilteredGroupsList
                    Dim BoundingBox As Box = Group.Box
                    If BoundingBox.Contains(PickedPoint, False) Then ContainingGroups.Add(Group)
                Next
                Dim boundingBoxCount As Integer = ContainingGroups.Count
                ' if picked point is not contained in any box, then take closest center
                If boundingBoxCount = 0 Then
                    ' No box holds the point, so every remaining group is compared: centers 40 and
                    ' 120 away pick the group at 40.
                    Dim ptDistance As Double = FilteredGroupsList.Item(0).Box.Center.DistanceTo(PickedPoint)
                    SelectedCurveObjGroup = FilteredGroupsList.Item(0)
                    For j As Integer = 1 To FilteredGroupsList.Count - 1
                        If FilteredGroupsList.Item(j).Box.Center.DistanceTo(PickedPoint) <= ptDistance Then
                            SelectedCurveObjGroup = FilteredGroupsList.Item(j)
                            ptDistance = FilteredGroupsList.Item(j).Box.Center.DistanceTo(PickedPoint)
                        End If
                    Next
                ElseIf boundingBoxCount = 1 Then
                    SelectedCurveObjGroup = ContainingGroups.Item(0)
                Else
                    'If Group Box got two boxes with the good option continue, then take closest center
                    Dim ptDistance As Double = ContainingGroups.Item(0).Box.Center.DistanceTo(PickedPoint)
                    SelectedCurveObjGroup = ContainingGroups.Item(0)
                    For j As Integer = 1 To ContainingGroups.Count - 1
                        If ContainingGroups.Item(j).Box.Center.DistanceTo(PickedPoint) <= ptDistance Then
                            SelectedCurveObjGroup = ContainingGroups.Item(j)
                            ptDistance = ContainingGroups.Item(j).Box.Center.DistanceTo(PickedPoint)
                        End If
                    Next
                End If
            End If
            Return SelectedCurveObjGroup
        End Function
    End Class
End Class
End Namespace
