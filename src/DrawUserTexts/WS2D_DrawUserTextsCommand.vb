' Implements a Rhino command that places text labels, or leaders, showing a user-text value next
' to selected curves. It first gathers every user-string key found on the document's curves and
' restores the last settings. It then loops over a curve prompt whose options change the key, text
' height, font and output layer. Selection events and option changes restart a timer that, once it
' settles, copies the selected curves sorted by X into the shared preview object. On finish, the
' settings are saved, the preview's computed annotations are added to the document, and every
' handler is removed.
Imports System.Drawing.Text
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports DrawUserTexts.SelteRen
Imports DrawUserTexts.EvmeVo

Namespace DrawUserTexts.DrawUserTexts
Public Class WS2D_DrawUserTextsCommand
    Inherits SelteRenCommand

    ''' <summary>
    ''' Shared by the prompt loop and the timer handler: it receives the settings and input curves
    ''' and supplies the computed annotation infos at the end.
    ''' </summary>
    Private AddRefPreview As New DrawUserTextsPreview
    ''' <summary>
    ''' Ticks every 100 ms; the preview is refreshed only after five uninterrupted ticks, so a burst
    ''' of selection events causes one update about half a second after the last one.
    ''' </summary>
    Private PreviewTimer As New System.Windows.Forms.Timer With {.Interval = 100}
    ' ReSharper disable once InconsistentNaming
    Private TimerTicks As Integer = 0

    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.selteren.com/doku.php?id=start:plugins:drawusertexts:drawusertexts-usermanual#drawusertexts"
        End Get

    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "DrawUserTexts"
        End Get
    End Property

    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' === Add for references ====
        Dim sUserStrings As New List(Of String)

        ' search for common user strings
        Dim docObjectList = doc.Objects.FindByObjectType(ObjectType.Curve)
        ' Collects each key only once, so the attribute list box shows no repeats even when many
        ' curves share a key.
        For Each curve In docObjectList
            For Each userString As String In RhinoFunctions.GetUserStrings(curve)
                If Not sUserStrings.Contains(userString) Then
                    sUserStrings.Add(userString)
                End If
            Next
        Next

        ' These pseudo-keys are appended after the scan, so they always come last in the attribute
        ' list.
        sUserStrings.Add("#ObjectName")
        sUserStrings.Add("#ObjectLayerName")

        ' Enable preview and add event handler to object selection
        AddRefPreview.Enabled = True
        ' These are static document events, so the handlers outlive the command unless removed;
        ' both exit paths below remove them.
        AddHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
        AddHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
        AddHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
        AddHandler PreviewTimer.Tick, AddressOf PreviewTimerTick

        ' On the first run the defaults apply: key "Reference", height 60, font "Arial", curve
        ' layer on, and an empty layer Guid.
        Dim attributeKey As String = PlugIn.Settings.GetString("WS2D_AddRef_Attribute", "Reference")
        AddRefPreview.AttributeKey = attributeKey

        Dim textHeight As Double = PlugIn.Settings.GetDouble("WS2D_AddRef_TextHeight", 60)
        AddRefPreview.TextHeight = textHeight

        Dim fontName As String = PlugIn.Settings.GetString("WS2D_AddRef_FontName", "Arial")
        AddRefPreview.FontName = fontName

        Dim useCurveLayer As Boolean = PlugIn.Settings.GetBool("WS2D_AddRef_UseCurveLayer", True)
        AddRefPreview.UseCurveLayer = useCurveLayer
        AddRefPreview.LayerID = PlugIn.Settings.GetGuid("WS2D_AddRef_LayerID", Guid.Empty)

        ' set current layer as output layer if output layer was deleted
        If doc.Layers.FindId(AddRefPreview.LayerID) Is Nothing Then
            AddRefPreview.LayerID = doc.Layers.CurrentLayer.Id
        End If

        ' first pick curves
        Dim gObject As New GetObject With {.GeometryFilter = ObjectType.Curve, .SubObjectSelect = True}
        gObject.AcceptUndo(False)
        gObject.AcceptNothing(True)
        gObject.EnableClearObjectsOnEntry(False)
        gObject.EnableUnselectObjectsOnExit(False)
        gObject.DeselectAllBeforePostSelect = False
        ' Pre-selected curves are not returned as the pick result, but they stay selected because
        ' the selection is not cleared on entry, so the timer-driven preview still reads them.
        gObject.EnablePreSelect(False, True)
        gObject.EnablePostSelect(True)
        gObject.SetCommandPrompt(My.Resources.STD_SelectCurves)

        ' Starts the timer once, so a selection that already exists is previewed without any new
        ' pick.
        RefreshPreview("RunCommand()", Nothing)

        ' Options are rebuilt on every pass because their shown values, and whether the Layer
        ' option exists at all, depend on the current state.
        While True
            gObject.ClearCommandOptions()
            Dim attributeKeyIndex As Integer = gObject.AddOption(My.Resources.STD_Attribute, attributeKey)
            ' Limits the height to the range 1 to 500.
            Dim textheightOption As New OptionDouble(textHeight, 1.0, 500)
            gObject.AddOptionDouble(My.Resources.STD_TextHeight, textheightOption)
            Dim fontNameOptionIndex As Integer = gObject.AddOption(My.Resources.STD_FontName, fontName)
            Dim UseCurveLayerOption As New OptionToggle(useCurveLayer, My.Resources.STD_No, My.Resources.STD_Yes)
            gObject.AddOptionToggle(My.Resources.AddRef_UseCurveLayer, UseCurveLayerOption)

            ' Stays -1 whenever the Layer option is not offered.
            Dim layerOptionIndex As Integer = -1
            If Not useCurveLayer Then
                layerOptionIndex = gObject.AddOption("Layer", doc.Layers.FindId(AddRefPreview.LayerID).Name)
            End If
            gObject.SetDefaultString("Enter")

            ' Requires at least one object with no upper limit; because nothing is accepted,
            ' pressing Enter also ends the prompt.
            Dim getObjectResult As GetResult = gObject.GetMultiple(1, 0)

            ' A cancel ends the command at once: the same cleanup runs, the timer is stopped, and
            ' no annotations are added.
            If gObject.CommandResult() <> Result.Success Then
                AddRefPreview.Enabled = False
                AddRefPreview.InputCurveObjects = Nothing
                RemoveHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
                RemoveHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
                RemoveHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
                RemoveHandler PreviewTimer.Tick, AddressOf PreviewTimerTick
                PreviewTimer.Stop()
                doc.Views().Redraw()
                Return Result.Failure
            End If

            ' Picking objects or pressing Enter ends the loop; only an option click goes round
            ' again.
            If getObjectResult <> GetResult.Option Then
                Exit While
            End If

            ' Both the height and the toggle are read back on every option pass, whichever option
            ' was clicked.
            textHeight = textheightOption.CurrentValue
            AddRefPreview.TextHeight = textHeight

            useCurveLayer = UseCurveLayerOption.CurrentValue
            AddRefPreview.UseCurveLayer = useCurveLayer

            ' Check if selected option is Attribute
            If gObject.OptionIndex() = attributeKeyIndex Then
                ' A cancelled list box returns Nothing, and the If keeps the previous key.
                attributeKey = If(CStr(UI.Dialogs.ShowListBox(My.Resources.AddRef_ExistingAttributes, My.Resources.AddRef_SelectAttribute, sUserStrings, attributeKey)), attributeKey)
                AddRefPreview.AttributeKey = attributeKey
                ' check if selected option is FontName    
            ElseIf gObject.OptionIndex() = fontNameOptionIndex Then
                Dim FontNames As New List(Of String)
                Dim fontCollection As New InstalledFontCollection
                ' Names are copied out before the font collection is disposed.
                Array.ForEach(fontCollection.Families, Sub(fontfamily) FontNames.Add(fontfamily.Name))
                fontCollection.Dispose()
                fontName = If(CStr(UI.Dialogs.ShowListBox("Font Name", "Select a Font", FontNames)), fontName)
                AddRefPreview.FontName = fontName
                ' Check if selected option is layer
            ElseIf gObject.OptionIndex() = layerOptionIndex Then
                Dim currentLayerIndex = doc.Layers.FindId(AddRefPreview.LayerID).Index
                ' The index is passed by reference; the dialog writes the chosen layer's index
                ' back into it, and a cancel leaves it unchanged.
                Rhino.UI.Dialogs.ShowSelectLayerDialog(
                    currentLayerIndex,
                    "Pick OutPut Layer",
                    True,
                    False,
                    True)
                AddRefPreview.LayerID = doc.Layers.FindIndex(currentLayerIndex).Id
            End If
            ' Restarts the debounce so the changed settings appear in the preview.
            RefreshPreview("RunCommand()", Nothing)
        End While

        ' A selection change that the timer has not applied yet is applied before the labels are added.
        If PreviewTimer.Enabled Then
            ' Setting the counter to 5 makes the direct call pass its threshold at once, so the
            ' selection is copied synchronously.
            TimerTicks = 5
            PreviewTimerTick(Nothing, Nothing)
        End If

        ' Save settings for next time
        PlugIn.Settings.SetString("WS2D_AddRef_Attribute", attributeKey)
        PlugIn.Settings.SetDouble("WS2D_AddRef_TextHeight", textHeight)
        PlugIn.Settings.SetString("WS2D_AddRef_FontName", fontName)
        PlugIn.Settings.SetBool("WS2D_AddRef_UseCurveLayer", useCurveLayer)
        PlugIn.Settings.SetGuid("WS2D_AddRef_LayerID", AddRefPreview.LayerID)

        ' need to "build" text annotations here, otherwise derived classes are "losing" the overidden properies
        If AddRefPreview.CreatedAnnotationsInfos IsNot Nothing Then
            For Each annotationInfo In AddRefPreview.CreatedAnnotationsInfos
                ' Annotations flagged as using a fallback text can appear in the preview but are
                ' not added to the document.
                If annotationInfo.IsTextUsingFallBackValue Then
                    Continue For
                End If
                If Not annotationInfo.IsLeader Then
                    doc.Objects.AddText(annotationInfo.TextEntity, annotationInfo.Attributes)
                Else
                    ' add leader
                    Dim newLeader = New Leader With {
                           .DimensionStyleId = annotationInfo.TextEntity.DimensionStyleId,
                           .PlainText = annotationInfo.TextEntity.PlainText,
                           .Plane = Plane.WorldXY,
                           .Points2D = annotationInfo.LeaderPath2D.ToArray
                           }
                    doc.Objects.AddLeader(newLeader, annotationInfo.Attributes)
                End If
            Next
        End If

        AddRefPreview.InputCurveObjects = Nothing
        AddRefPreview.Enabled = False
        RemoveHandler RhinoDoc.SelectObjects, AddressOf RefreshPreview
        RemoveHandler RhinoDoc.DeselectObjects, AddressOf RefreshPreview
        RemoveHandler RhinoDoc.DeselectAllObjects, AddressOf RefreshPreview
        RemoveHandler PreviewTimer.Tick, AddressOf PreviewTimerTick
        doc.Views().Redraw()
        Return Result.Success

    End Function

    ''' <summary>
    ''' Acts only once the counter reaches 5; earlier ticks merely count up.
    ''' </summary>
    Private Sub PreviewTimerTick(sender As Object, e As EventArgs)
        TimerTicks += 1
        If TimerTicks >= 5 Then
            ' Transfer object references from selection to AddRefPreview
            Dim CurveObjectList As New List(Of CurveObject)
            For Each CrvObj In RhinoDoc.ActiveDoc.Objects.GetSelectedObjects(False, False)
                ' Only curve geometry is kept, so other selected objects never reach the preview.
                If CrvObj.Geometry.ObjectType = ObjectType.Curve Then
                    CurveObjectList.Add(TryCast(CrvObj, CurveObject))
                End If
            Next
            ' assure correct sorting
            CurveObjectList = RhinoFunctions.SortByXLocation(CurveObjectList)

            ' set InputCurveObjects for DrawUserTexts-Preview
            AddRefPreview.InputCurveObjects = CurveObjectList
            RhinoDoc.ActiveDoc.Views.Redraw()
            ' Resets and stops the timer, so it stays idle until the next RefreshPreview call.
            TimerTicks = 0
            PreviewTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' For example, three selection events 50 ms apart each restart the count, so the preview
    ''' updates once, about 500 ms after the third event.
    ''' </summary>
    Public Sub RefreshPreview(sender As Object, e As Object)
        PreviewTimer.Stop()
        TimerTicks = 0
        PreviewTimer.Start()
    End Sub

End Class
End Namespace
