/*
 * Turns selected Rhino curves into marking geometry: short offset segments spaced along each part
 * border (outline mode), or one barb line at each curve end (arrow mode), plus reference texts or
 * leaders taken from the preview. RunTkCommand loops on a curve prompt whose options edit the
 * shared setting fields, while document selection events and option clicks restart a Windows Forms
 * timer whose tick rebuilds the preview groups through GetOutlinesAndArrows. That method groups
 * curves by a PartID user string, or by shared end points when there is none, chooses up to two
 * border curve sets per group, and hands them to CreateOutline or CreateArrow, which ask
 * FindOutlineDirectionPoint for the side. PickGroup and the two GetPoint subclasses let the user
 * flip a group's side or hand-pick its base curves between prompts. When the loop ends without
 * cancel, the settings are saved, the preview groups are written to a layer, and source curves are
 * removed for groups left with two or more outlines.
 */
using DrawUserTexts.SelteRen;
using Microsoft.VisualBasic.CompilerServices;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;

namespace DrawUserTexts.DrawUserTexts
{
    /// <summary>
    /// Command class whose fields hold the option values across the prompt loop, so the timer tick
    /// and the outline builders read the values last confirmed by the user; RunTkCommand reloads
    /// these fields from the plug-in settings at the start of each run.
    /// </summary>
    public class WS2D_OutlineToLineCommand : SelteRenCommand
    {

        /// <summary>
        /// Creates the preview holder and a 100 ms timer that is neither started nor wired here;
        /// RunTkCommand attaches PreviewTimerTick and RefreshPreview starts it, so five ticks give
        /// roughly half a second of quiet before the preview is rebuilt.
        /// </summary>
        public WS2D_OutlineToLineCommand()
        {
            OTLPreview = new OutLineToLinePreview();
            PreviewTimer = new System.Windows.Forms.Timer();
            PreviewTimer.Interval = 100;
            TimerTicks = 0;
        }

        protected override string CommandContextHelpUrl => "https://wiki.example/doku.php?id=start:plugins:drawusertexts:drawusertexts-usermanual#outlinetoline";


        // -> Rhino export language switch code
        public override string EnglishName
        {
            // Command name Rhino registers independently of the interface language; the culture
            // switch in RunTkCommand only affects the localized prompt strings.
            get
            {
                return "OutlineToLine";
            }
        }
        // <- Rhino export language switch code


        private OutLineToLinePreview _OTLPreview;
        /// <summary>
        /// Preview holder shared by the prompt loop, the timer tick and the final write-out: it
        /// carries the current CurveObjectsGroup list plus the reference key, text height and
        /// add-reference flag, and its CreatedAnnotationsInfos are read back when the command
        /// finishes.
        /// </summary>
        private OutLineToLinePreview OTLPreview
        {
            get
            {
                return _OTLPreview;
            }
            set
            {
                _OTLPreview = value;
            }
        }

        /// <summary>
        /// Values match the positions in the Type option list (Auto, Outline, Arrow), which lets
        /// RunTkCommand cast the list index straight to the enum and store it as a byte setting.
        /// Auto chooses per group from the RhinoStructure:Type user string.
        /// </summary>
        public enum OTLMode : byte
        {
            Auto = 0,
            Outline = 1,
            Arrow = 2
        }




        /// <summary>
        /// Current mode; set from the Type list option and read by the mode switch inside
        /// GetOutlinesAndArrows when outlines or arrows are built.
        /// </summary>
        private OTLMode Type;
        /// <summary>
        /// Name of the layer that receives the results; it may be a list label or any existing
        /// layer name chosen from the dialog, and a layer with this name is created at the end if
        /// none exists.
        /// </summary>
        private string LayerName;
        private bool SnapPointAuto;
        /// <summary>
        /// Nominal gap between successive marks along an outline; a tenth of it also enters the end
        /// margin computed in CreateOutline.
        /// </summary>
        private double LengthBetweenOffsets;
        /// <summary>
        /// Distance from the base curve to the offset the marks are cut from; arrows use half of it
        /// for their side test.
        /// </summary>
        private double Offset;
        /// <summary>
        /// Length of each single mark cut out of the offset curve.
        /// </summary>
        private double LengthOffset;
        /// <summary>
        /// Barb angle in degrees from the curve tangent, converted to radians where the rotation is
        /// applied.
        /// </summary>
        private double AngleArrow;
        /// <summary>
        /// Wanted barb length; CreateArrow caps it at half the curve length.
        /// </summary>
        private double LengthArrow;
        private bool PickSideOffset;
        /// <summary>
        /// Whether reference annotations are written at the end; mirrored into
        /// OTLPreview.MustAddRef whenever an option is clicked.
        /// </summary>
        private bool MustAddRef;
        /// <summary>
        /// Debounce timer: each RefreshPreview restarts it, and PreviewTimerTick rebuilds the
        /// preview only after five uninterrupted ticks.
        /// </summary>
        private System.Windows.Forms.Timer PreviewTimer;
        /// <summary>
        /// Ticks counted since the last restart; reset to zero by RefreshPreview and after each
        /// rebuild.
        /// </summary>
        private int TimerTicks;





        /// <summary>
        /// Loads settings, gathers user-string keys, then repeats a curve prompt whose options
        /// change the fields and raise deferred actions, until the prompt returns something other
        /// than an option. A cancelled prompt unhooks everything and returns Failure without
        /// writing anything; otherwise settings are saved and the preview groups and annotations
        /// are added to the document.
        /// </summary>
        protected override Result RunTkCommand(RhinoDoc doc, RunMode mode)
        {

            // Enabling the preview and hooking the static RhinoDoc selection events here makes
            // every selection change restart the debounce; static handlers stay attached after the
            // command returns unless removed, so both exit paths below detach them.
            OTLPreview.Enabled = true;
            RhinoDoc.SelectObjects += RefreshPreview;
            RhinoDoc.DeselectObjects += RefreshPreview;
            RhinoDoc.DeselectAllObjects += RefreshPreview;
            PreviewTimer.Tick += PreviewTimerTick;


            // -> Rhino export language switch code
            int lngRhinoLanguage = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier;
            // The localized resource strings used for prompts and option names follow the current
            // UI culture, so it is set to Rhino's language before any of them is read.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo(lngRhinoLanguage);
            // <- Rhino export language switch code


            // get those values from plugin settings
            Type = (OTLMode)PlugIn.Settings.GetByte("WS2D_OutlineToLine_Type", (byte)OTLMode.Auto);
            // Stored values from earlier runs are loaded here; each Get call returns the given
            // default when its key has not been saved yet.
            LayerName = PlugIn.Settings.GetString("WS2D_OutlineToLine_Layer", "Outlines");
            SnapPointAuto = PlugIn.Settings.GetBool("WS2D_OutlineToLine_SnapPointAuto", true);
            LengthBetweenOffsets = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthBetweenOffsets", 2000);
            // Offset is kept as a string so a fractional value survives; it is parsed with the
            // Visual Basic conversion, which follows the current culture, and written back with
            // its counterpart at the end.
            Offset = Conversions.ToDouble(PlugIn.Settings.GetString("WS2D_OutlineToLine_Offset", "8"));
            LengthOffset = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthOffset", 100);
            AngleArrow = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_AngleArrow", 30);
            LengthArrow = PlugIn.Settings.GetInteger("WS2D_OutlineToLine_LengthArrow", 50);
            MustAddRef = PlugIn.Settings.GetBool("WS2D_OutlineToLine_MustAddRef", false);
           
            // The reference key is a plug-in-wide setting rather than an OutlineToLine one, and it
            // may be replaced just below if no curve carries it.
            OTLPreview.ReferenceAttrKey = PlugIn.Settings.GetString("ReferenceAttrKey", "Reference");
            
            OTLPreview.MustAddRef = MustAddRef;
            // Local copy so the value can be saved at the end; the preview receives the same value
            // for its annotations.
            double TextHeight = PlugIn.Settings.GetDouble("WS2D_OutlineToLine_TextHeight", 60.0);
            OTLPreview.TextHeight = TextHeight;

            // extracting all user strings from all objects in order to add a pick list for the reference
            var usKeys = new List<string>();
            // Every distinct user-string key found on any curve in the document is collected once
            // per run; the list feeds the reference-key list box and the fallback key choice just
            // below.
            foreach (var rhObj in doc.Objects.FindByObjectType(ObjectType.Curve))
            {
                var rhObjUkeys = RhinoFunctions.GetUserStrings(rhObj);
                foreach (var ukey in rhObjUkeys)
                {
                    if (!usKeys.Contains(ukey))
                        usKeys.Add(ukey);
                }
            }
            // When the saved key is on no curve, a key ending in reference in any letter case is
            // taken instead; the loop does not stop at the first match, so with A_Reference then
            // B_reference collected in that order, B_reference wins. With no such key the saved
            // one is kept.
            if (!usKeys.Contains( OTLPreview.ReferenceAttrKey)) 
            {
                foreach (var ukey in usKeys)
                {
                    if (ukey.ToLower().EndsWith("Reference".ToLower()))
                    {
                        OTLPreview.ReferenceAttrKey = ukey;
                    }

                }
            }

            // Prompt for curves and curve sub-objects; Enter with nothing is accepted, and
            // selection is neither cleared on entry nor dropped on exit, so it survives each
            // re-prompt and the preview, which reads the document selection, stays in step with
            // it.
            GetObject gOTL = new GetObject();
            gOTL.GeometryFilter = ObjectType.Curve;
            gOTL.SubObjectSelect = true;
            gOTL.AcceptUndo(false);
            gOTL.AcceptNothing(true);
            gOTL.EnableClearObjectsOnEntry(false);
            gOTL.EnableUnselectObjectsOnExit(false);
            gOTL.DeselectAllBeforePostSelect = false;
            // Preselected objects are not returned as an immediate answer; since earlier selection
            // is not cleared before post-selection, the user adds to it instead.
            gOTL.EnablePreSelect(false, true);
            gOTL.EnablePostSelect(true);
            gOTL.SetCommandPrompt(My.Resources.Resources.STD_SelectCurves);

            // Side reversal and base-curve picking open their own point prompts, so clicking those
            // options only raises a flag that is acted on at the start of the next pass, before
            // the curve prompt is shown again.
            bool MustRevertSideOffset = false;
            bool MustSwitchCurvesInBase = false;

            // Starts the debounce once so curves already selected when the command begins get a
            // preview.
            RefreshPreview("RunCommand()", null);

            // Each pass rebuilds the option set, because which numeric options appear depends on
            // Type and on the add-reference toggle.
            while (true)
            {
                // Options from the previous pass must be removed before they are added again, or
                // they would pile up on the prompt.
                gOTL.ClearCommandOptions();
              
                // OTL Mode
                var TypeList = new List<string> { "Auto", My.Resources.Resources.OTL_Outline, My.Resources.Resources.OTL_Arrow };
                // The current index is the enum value cast to byte, which holds only while the
                // list order matches OTLMode.
                int opListOutLineType = gOTL.AddOptionList("Type", TypeList, (byte)Type);
                // Layer
                
                var LayerList = new List<string> { My.Resources.Resources.STD_Marks, "Traces", My.Resources.Resources.OTL_Texts, My.Resources.Resources.OTL_OtherLayer };
                // Finds the stored layer name among the list labels with an exact, case-sensitive
                // comparison; a name matching none of them is shown as the Other entry, index 3.
                int LayerIndex = LayerList.FindIndex(x => Operators.CompareString(x, LayerName, false)==0);
                if (LayerIndex == -1) LayerIndex = 3; // Other
                int opListLayer = gOTL.AddOptionList(My.Resources.Resources.STD_Layer, LayerList, LayerIndex);

                // Side offset inversion
                int opSwitchSide = gOTL.AddOption(My.Resources.Resources.OTL_ChangeSide);

                // Side offset inversion for all outlines
                int opSwitchSideAll = gOTL.AddOption(My.Resources.Resources.OTL_ChangeAllSides);

                // Pick Custom Base Curve
                int opPickCurves = gOTL.AddOption(My.Resources.Resources.OTL_ManualCurvesPick);

                // OutlineToLine command options

                OptionDouble ovLengthBetweenOffsets = new OptionDouble(LengthBetweenOffsets, 100, 100000);
                // Bounds clamp the values typed in: Offset 1 to 200, mark length 1 to 1000, arrow
                // angle 0 to 180 degrees, arrow length 1 to 200, with 100 to 100000 for the
                // spacing above. New option objects are made each pass from the fields, so an edit
                // is kept only by the copy-back after GetMultiple.
                OptionDouble ovOffset = new OptionDouble(Offset, 1, 200);
                OptionDouble ovLengthOffset = new OptionDouble(LengthOffset, 1, 1000);
                OptionDouble ovAngleArrow = new OptionDouble(AngleArrow, 0d, 180d);
                OptionDouble ovLengthArrow = new OptionDouble(LengthArrow, 1, 200);
                // Only the options a mode can use are shown; Auto shows all five because it may
                // build outlines for some groups and arrows for others.
                switch (Type)
                {
                    case OTLMode.Outline:

                        gOTL.AddOptionDouble(My.Resources.Resources.OTL_LengthBeetweenOffsets, ref ovLengthBetweenOffsets);
                        gOTL.AddOptionDouble(My.Resources.Resources.STD_Offset, ref ovOffset);
                        gOTL.AddOptionDouble(My.Resources.Resources.OTL_LengthOffset, ref ovLengthOffset);
                        break;

                    case OTLMode.Arrow:

                        gOTL.AddOptionDouble(My.Resources.Resources.OTL_AngleArrow, ref ovAngleArrow);
                        gOTL.AddOptionDouble(My.Resources.Resources.OTL_LengthArrow, ref ovLengthArrow);
                        break;

                    case OTLMode.Auto:

                        gOTL.AddOptionDouble(My.Resources.Resources.OTL_LengthBeetweenOffsets, ref ovLengthBetweenOffsets);
                        gOTL.AddOptionDouble(My.Resources.Resources.STD_Offset, ref ovOffset);
                        gOTL.AddOptionDouble(My.Resources.Resources.OTL_LengthOffset, ref ovLengthOffset);
                        gOTL.AddOptionDouble(My.Resources.Resources.OTL_AngleArrow, ref ovAngleArrow);
                        gOTL.AddOptionDouble(My.Resources.Resources.OTL_LengthArrow, ref ovLengthArrow);
                        break;
                }

                // according to https://discourse.mcneel.com/t/getobject-selecting-multiple-objects-by-clicking-on-each-and-reusing-last-list/146143/5
                // GetMultiple() returns Rhino.Input.GetResult.Option when clicking on a Command Option, or Rhino.Input.GetResult.Object when pressing Enter
                var ToggleAddRef = new OptionToggle(MustAddRef, My.Resources.Resources.STD_No, My.Resources.Resources.STD_Yes);
                // The toggle is added on every pass and its current value decides whether the text
                // height and key button appear in the same pass, so after flipping it the extra
                // options show on the next pass.
                gOTL.AddOptionToggle(My.Resources.Resources.OTL_AddReferences, ref ToggleAddRef);
                var ovTextHeight = new OptionDouble(TextHeight, 1.0, 500);
                // Stays -1 while the key button is hidden, a value no option index takes, so the
                // key-choice branch below cannot fire.
                int opKeywordBtn = -1;
                if (ToggleAddRef.CurrentValue)
                {
                    gOTL.AddOptionDouble(My.Resources.Resources.STD_TextHeight, ref ovTextHeight);
                    // The button label shows the current key as its value.
                    opKeywordBtn = gOTL.AddOption("ReferenceAttributeKey", OTLPreview.ReferenceAttrKey);
                }


                gOTL.SetDefaultString("Enter");

                // Deferred side reversal: asks for a group, flips it, and restarts the debounce so
                // the flipped group is recomputed.
                if (MustRevertSideOffset)
                {
                    OTLPreview.PreviewCurvesObjectsGroups = ReverseOneGroupOffset(OTLPreview.PreviewCurvesObjectsGroups);
                    MustRevertSideOffset = false;
                    RefreshPreview("RunCommand()", null);
                    doc.Views.Redraw();
                }

                // Deferred base-curve picking for one group; the picked indexes reach the next
                // rebuild through the PreviousList matching in GetOutlinesAndArrows.
                if (MustSwitchCurvesInBase)
                {
                    OTLPreview.PreviewCurvesObjectsGroups = PickCurvesInsideAGroup(OTLPreview.PreviewCurvesObjectsGroups);
                    MustSwitchCurvesInBase = false;
                    RefreshPreview("RunCommand()", null);
                    doc.Views.Redraw();
                }
                // At least one object is required and there is no upper limit; clicking an option
                // returns Option, while finishing the selection returns another result that ends
                // the loop.
                var res = gOTL.GetMultiple(1, 0);
                // Any non-success command result, such as Escape, undoes the setup: preview off
                // and emptied, events and tick handler detached, timer stopped. Nothing is saved
                // or added.
                if (gOTL.CommandResult() != Result.Success)
                {
                    OTLPreview.Enabled = false;
                    OTLPreview.PreviewCurvesObjectsGroups = null;
                    RhinoDoc.SelectObjects -= RefreshPreview;
                    RhinoDoc.DeselectObjects -= RefreshPreview;
                    RhinoDoc.DeselectAllObjects -= RefreshPreview;
                    PreviewTimer.Tick -= PreviewTimerTick;
                    PreviewTimer.Stop();
                    doc.Views.Redraw();
                    return Result.Failure;
                }
                else if (res == GetResult.Option)
                {
                    // Whichever option was clicked, all values are copied back from the option
                    // objects, since this click could have edited any of them.
                    LengthBetweenOffsets = ovLengthBetweenOffsets.CurrentValue;
                    Offset = ovOffset.CurrentValue;
                    LengthOffset = ovLengthOffset.CurrentValue;
                    AngleArrow = ovAngleArrow.CurrentValue;
                    MustAddRef = ToggleAddRef.CurrentValue;
                    OTLPreview.MustAddRef = MustAddRef;
                    LengthArrow = ovLengthArrow.CurrentValue;
                    TextHeight = ovTextHeight.CurrentValue;
                    OTLPreview.TextHeight = ovTextHeight.CurrentValue;

                    // The action options only set flags here; the work happens at the top of the
                    // next pass.
                    if (gOTL.OptionIndex() == opSwitchSide)
                    {
                        MustRevertSideOffset = true;
                    }

                    if (gOTL.OptionIndex() == opPickCurves)
                    {
                        MustSwitchCurvesInBase = true;
                    }

                    // Flipping every group needs no extra prompt, so it is done at once, and only
                    // when a preview exists.
                    if (gOTL.OptionIndex() == opSwitchSideAll && OTLPreview.PreviewCurvesObjectsGroups != null && OTLPreview.PreviewCurvesObjectsGroups.Count > 0)
                    {
                        foreach (var PreviewCurvesGroup in OTLPreview.PreviewCurvesObjectsGroups)
                        {
                            PreviewCurvesGroup.SwapOutlineSide();
                        }
                        RefreshPreview("RunCommand()", null);
                    }

                    if (gOTL.OptionIndex() == opListOutLineType)
                    {
                        // The list index maps directly to OTLMode; the new mode reaches the
                        // preview through the debounce restart at the end of this pass.
                        Type = (OTLMode)(byte)gOTL.Option().CurrentListOptionIndex;
                    }

                    // Layer changee
                    if (gOTL.OptionIndex() == opListLayer)
                    {
                        // Index 3 is the Other entry: the layer dialog is shown and the chosen
                        // layer's name is stored.
                        if (gOTL.Option().CurrentListOptionIndex == 3)
                        {
                            // Other

                            int iLayerIndex = 0;
                            // Size as LayerIndex Size check
                            string sLayerMessage = My.Resources.Resources.OTL_PickTracesLayer;
                            bool AllowNone = true;
                            bool AllowCreateNewLayer = false;
                            bool InitialCurrentButtonValue = true;
                            // The dialog writes the chosen layer index into iLayerIndex; the name
                            // is then read through doc.Layers at that index.
                            bool DialogResult = Dialogs.ShowSelectLayerDialog(ref iLayerIndex, sLayerMessage, AllowNone, AllowCreateNewLayer, ref InitialCurrentButtonValue);

                            // Unless the dialog returned true, layer 0 is used.
                            if (!DialogResult)
                            {
                                iLayerIndex = 0;
                            }

                            LayerName = doc.Layers[iLayerIndex].Name;
                        }
                        else
                        {
                            // Any other entry stores its label as the layer name; two of these
                            // labels are localized resource strings, so the resulting layer name
                            // depends on Rhino's language.
                            LayerName = LayerList[gOTL.Option().CurrentListOptionIndex];
                        }
                    }

                    // Key ref changee
                    if (gOTL.OptionIndex() == opKeywordBtn)
                    {
                        // Lets the user pick one of the keys collected at the start; a null result
                        // keeps the current key.
                        var SelectedKey = Dialogs.ShowListBox(My.Resources.Resources.AddRef_ExistingAttributes, My.Resources.Resources.AddRef_SelectAttribute, usKeys, OTLPreview.ReferenceAttrKey);
                        if (SelectedKey is not null)
                            OTLPreview.ReferenceAttrKey = (string)SelectedKey;

                    }
                }
                else
                {
                    // Anything other than an option click ends the prompt loop and moves on to
                    // writing the results.
                    break;
                }

                // Every option click restarts the debounce so the preview reflects the new values.
                RefreshPreview("RunCommand()", null);
            }

            // A change that the timer has not applied yet is applied before the marks are added.
            if (PreviewTimer.Enabled)
            {
                // Forcing the counter to 5 makes the direct call below reach the rebuild branch at
                // once: the tick adds one, giving 6, which passes the five-tick test, so the
                // groups are rebuilt with the final values before they are written.
                TimerTicks = 5;
                PreviewTimerTick(null, EventArgs.Empty);
            }

            // added to reload the command last values next time
            PlugIn.Settings.SetByte("WS2D_OutlineToLine_Type", (byte)Type);
            // Values are saved so the next run starts from them. The distances and angle are saved
            // as whole numbers, so a mark length of 12.6 comes back as 13 next time; only Offset
            // and the text height keep their fractions.
            PlugIn.Settings.SetString("WS2D_OutlineToLine_Layer", LayerName);
            PlugIn.Settings.SetBool("WS2D_OutlineToLine_SnapPointAuto", SnapPointAuto);
            PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthBetweenOffsets", (int)Math.Round(LengthBetweenOffsets));
            PlugIn.Settings.SetString("WS2D_OutlineToLine_Offset", Conversions.ToString(Offset));
            PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthOffset", (int)Math.Round(LengthOffset));
            PlugIn.Settings.SetInteger("WS2D_OutlineToLine_AngleArrow", (int)Math.Round(AngleArrow));
            PlugIn.Settings.SetInteger("WS2D_OutlineToLine_LengthArrow", (int)Math.Round(LengthArrow));
            PlugIn.Settings.SetBool("WS2D_OutlineToLine_MustAddRef", MustAddRef);
            PlugIn.Settings.SetDouble("WS2D_OutlineToLine_TextHeight", TextHeight);


            PlugIn.Settings.SetString("ReferenceAttrKey", OTLPreview.ReferenceAttrKey); // this one is user-specific


            // Looks the layer up by name and, if absent, adds it with a light green colour; Add
            // returns the new index, which is used to fetch the layer.
            Layer OutlineToLineLayer = doc.Layers.FindName(LayerName);
            if (OutlineToLineLayer == null)
            {
                OutlineToLineLayer = doc.Layers[doc.Layers.Add(LayerName, Color.LightGreen)];

            }

            // preview curves validation
            if (OTLPreview.PreviewCurvesObjectsGroups != null)
            {
                // Writes the preview result: null or empty groups are skipped, and each remaining
                // group's outlines are added on the target layer.
                foreach (var CurvesGroup in OTLPreview.PreviewCurvesObjectsGroups)
                {
                    if (CurvesGroup is null || CurvesGroup.Count == 0)
                    {
                        continue;
                    }

                    var ToKeepObjectsAttributes = CurvesGroup[0].Attributes; // getting first object attributes; if initial object is kept behind the OTL result then apply attribute change from OTL group first object
                    // Layer of first object in group has been checked equal to others before.
                    ToKeepObjectsAttributes.LayerIndex = OutlineToLineLayer.Index;
                    // Colour comes from the layer, so the added marks take the target layer's
                    // colour instead of the source object's own colour.
                    ToKeepObjectsAttributes.ColorSource = ObjectColorSource.ColorFromLayer;

                    // Each curve in the group's CurrentOutlines is added with the adjusted
                    // attributes of the group's first object.
                    foreach (var OutlinesduPlan in CurvesGroup.CurrentOutlines)
                        doc.Objects.AddCurve(OutlinesduPlan, ToKeepObjectsAttributes);

                    if (CurvesGroup.CurrentOutlines.Count >= 2)
                    // purge only if two outlines are kept; else this is an arrow and we keept the initial object
                    {
                        // Each source curve object of the group is deleted with quiet set to true.
                        foreach (var ToPurgeMultiSelectionedObject in CurvesGroup)
                            doc.Objects.Delete(ToPurgeMultiSelectionedObject, true);
                    }


                }
            }

            // Annotations are written only when the add-reference option is on; each preview entry
            // supplies its attributes, text entity, leader flag and 2D leader path.
            if (MustAddRef)
            {
                if (! ( OTLPreview.CreatedAnnotationsInfos == null))
                    foreach (var TextsIndex in OTLPreview.CreatedAnnotationsInfos)
                    {
                        // Each annotation keeps its own attributes except layer and colour source,
                        // which follow the outline layer like the curves do.
                        var ToAddAnnotationAttributes = TextsIndex.Attributes;


                        ToAddAnnotationAttributes.LayerIndex = OutlineToLineLayer.Index;
                        ToAddAnnotationAttributes.ColorSource = ObjectColorSource.ColorFromLayer;




                        // Entries without a leader are added as the prepared text entity
                        // unchanged.
                        if (!TextsIndex.IsLeader)
                        {
                            
                            doc.Objects.AddText(TextsIndex.TextEntity, ToAddAnnotationAttributes);
                        }
                        else
                        {
                            // Leader entries are rebuilt as a Leader that copies the text's
                            // dimension style and plain text, lies on the world XY plane and
                            // follows the stored 2D path points.
                            var RefLeader = new Leader();
                            RefLeader.DimensionStyleId = TextsIndex.TextEntity.DimensionStyleId;
                            RefLeader.PlainText = TextsIndex.TextEntity.PlainText;
                            RefLeader.Plane = Plane.WorldXY;
                            RefLeader.Points2D = TextsIndex.LeaderPath2D.ToArray();


                            doc.Objects.AddLeader(RefLeader, ToAddAnnotationAttributes);
                            
                        }



                     }
            }


            // Normal exit undoes the setup like the cancel branch; with the Tick handler detached,
            // a pending tick no longer rebuilds the preview.
            OTLPreview.Enabled = false;
            OTLPreview.PreviewCurvesObjectsGroups = null;
            RhinoDoc.SelectObjects -= RefreshPreview;
            RhinoDoc.DeselectObjects -= RefreshPreview;
            RhinoDoc.DeselectAllObjects -= RefreshPreview;
            PreviewTimer.Tick -= PreviewTimerTick;


            doc.Views.Redraw();
            return Result.Success;
        }





        /// <summary>
        /// Debounce restart, used both as a handler for the three RhinoDoc selection events, whose
        /// arguments its object parameters accept, and as a plain call. A burst of events keeps
        /// resetting the count, so the rebuild happens once, about five intervals after the last
        /// one.
        /// </summary>
        public void RefreshPreview(object sender, object e)
        {
            PreviewTimer.Stop();
            TimerTicks = 0;
            PreviewTimer.Start();

        }


        /// <summary>
        /// Counts ticks and, on the fifth since the last restart, rebuilds the preview from the
        /// current document selection, then stops the timer until the next restart.
        /// </summary>
        private void PreviewTimerTick(object sender, EventArgs e)
        {
            TimerTicks += 1;
            if (TimerTicks >= 5)
            {
                var CrvObjs = new List<CurveObject>();
                // Only curve objects from the active document's selection are kept; the two false
                // arguments leave out lights and grips.
                foreach (var rhObj in RhinoDoc.ActiveDoc.Objects.GetSelectedObjects(false, false))
                {
                    if (rhObj.Geometry.ObjectType == ObjectType.Curve)
                    {
                        CrvObjs.Add(rhObj as CurveObject);
                    }
                }
                // Sorting by X gives the groups the same order across rebuilds of the same
                // selection, which matters for continuity groups whose IDs come from their
                // position.
                CrvObjs = RhinoFunctions.SortByXLocation(CrvObjs);


                // passing the initial PreviewCurvesObjectsGroups allows pick custom curves behaviors
                OTLPreview.PreviewCurvesObjectsGroups = GetOutlinesAndArrows(RhinoDoc.ActiveDoc, CrvObjs.ToArray(), Type, OTLPreview.PreviewCurvesObjectsGroups);
                // The views are redrawn so the new groups show at once, then the count is cleared
                // and the timer halted.
                RhinoDoc.ActiveDoc.Views.Redraw();
                TimerTicks = 0;
                PreviewTimer.Stop();
            }
        }


        /// <summary>
        /// Builds one CurveObjectsGroup per part from the given curves, chooses up to two border
        /// curve sets for each, and fills Outlines1 and Outlines2 with marks or arrows. Groups
        /// whose PartID matches one in PreviousList inherit its side inversion and custom
        /// base-curve indexes.
        /// </summary>
        public List<CurveObjectsGroup> GetOutlinesAndArrows(RhinoDoc doc, CurveObject[] CurveObjectList, OTLMode SelectedMode, List<CurveObjectsGroup> PreviousList)
        {


            // A null or empty selection yields an empty list, which clears the preview instead of
            // keeping old groups.
            if (CurveObjectList == null || CurveObjectList.Length == 0)
            {
                return new List<CurveObjectsGroup>();
            }


            // OTL group database that will be returned 
            List<CurveObjectsGroup> CurveObjectsGroups = new List<CurveObjectsGroup>();

            // list of curves that have no part ID

            CurveObjectsGroup NoPartIDGroup = new CurveObjectsGroup() { PartID = "Undefined" };
            // PartIDs already turned into a group; later selected curves of the same part are then
            // skipped, so each part is gathered once.
            List<string> PartIDList = new List<string>();

            foreach (CurveObject PickedCrvObj in CurveObjectList)
            {
                // for each curve, we must check if the part has been considered already or must must be added to a group -> consider the first curve found for a given part id and put all the other part curves in its group

                string PartID = PickedCrvObj.Attributes.GetUserString("PartID");
                // PartID is read from the object attributes first and from the geometry's user
                // strings when the attributes lack it.
                if (string.IsNullOrEmpty(PartID))
                {
                    PartID = PickedCrvObj.Geometry.GetUserString("PartID");
                }
                if (string.IsNullOrEmpty(PartID))
                {
                   // Curves without any PartID are grouped afterwards by shared end points.
                   NoPartIDGroup.Add(PickedCrvObj);
                }
                else if (!(PartIDList.Contains( PartID)))
                {
                    // First selected curve of a new part: the whole document is scanned for curves
                    // carrying the same PartID in either place, so a part is grouped in full even
                    // when only one of its curves is selected; selecting one edge of a four-edge
                    // part gives a group of four.
                    CurveObjectsGroup LocalGroup = new CurveObjectsGroup() { PartID = PartID };
                    foreach (var rhObj in doc.Objects)
                    {
                        if (rhObj.ObjectType == ObjectType.Curve)
                        {
                            if (Operators.CompareString(rhObj.Attributes.GetUserString("PartID"), PartID, false)==0 || Operators.CompareString(rhObj.Geometry.GetUserString("PartID"), PartID, false)==0)
                            {
                                LocalGroup.Add(rhObj as CurveObject);
                            }
                        }
                        
                    }
                    var PreselectedCurvesInPart = new List<CurveObject>();
                    foreach (var PreselectedcurveObj in CurveObjectList)
                    {
                        string RefPartID = PickedCrvObj.Attributes.GetUserString("PartID");
                        if (string.IsNullOrEmpty(PartID))
                        {
                            PartID = PickedCrvObj.Geometry.GetUserString("PartID");
                        }
                        if (!string.IsNullOrEmpty(PartID))
                        {
                            if (Operators.CompareString(RefPartID, PartID, false)==0)
                            {
                                PreselectedCurvesInPart.Add(PreselectedcurveObj);
                            }
                        }
                    }
                    // A group is kept only if the scan found curves.
                    if (LocalGroup.Count > 0)
                    {
                        CurveObjectsGroups.Add(LocalGroup);
                        PartIDList.Add(PartID);
                    }

                }


            }

            // GroupByContinuity returns groups named Undefined_ plus an index, appended after the
            // PartID groups.
            if (NoPartIDGroup.Count > 0)
            {
                CurveObjectsGroups.AddRange(GroupByContinuity(NoPartIDGroup));
            }



            foreach (var COG in CurveObjectsGroups)
            {

                // Inheriting from the previous rebuild keeps a flipped side or hand-picked base
                // curves across selection changes; only the first previous group with the same
                // non-empty PartID is used.
                if (PreviousList != null)
                {
                    foreach (var PrevCOG in PreviousList)
                    {
                        if (!string.IsNullOrEmpty(PrevCOG.PartID) && Operators.CompareString(PrevCOG.PartID, COG.PartID, false)==0)
                        {
                            COG.IsOutlineInversed = PrevCOG.IsOutlineInversed;
                            COG.CustomBaseCurveIndexList = PrevCOG.CustomBaseCurveIndexList;
                            break;
                        }
                    }
                }



                // get group BoundingBox for XYZ orientation



                if (COG.Curves == null || COG.Curves.Count == 0)
                {
                    // An empty group returns the list at once, so groups after it are returned
                    // without outlines.
                    return CurveObjectsGroups;
                }


                // The longest curve fixes the frame of the group box; with equal lengths the first
                // in X order is kept, since only a strictly longer curve replaces it.
                Curve GroupBoundigBoxLongestCurve = null;
                var SortedCurvesFromLeftToRight = RhinoFunctions.SortByXLocation(COG.Curves.ToArray());


                // getting the longuest curve in the group
                foreach (Curve CurveIndex in SortedCurvesFromLeftToRight)
                {
                    if (GroupBoundigBoxLongestCurve is null)
                    {
                        GroupBoundigBoxLongestCurve = CurveIndex;
                    }
                    else if (CurveIndex.GetLength() > GroupBoundigBoxLongestCurve.GetLength())
                    {
                        GroupBoundigBoxLongestCurve = CurveIndex;
                    }
                }

                // getting XY from the longest curve
                Vector3d GroupBoundigBoxLongestCurveYAxis = GroupBoundigBoxLongestCurve.TangentAtStart;
                // Turning the start tangent by 90 degrees about world Z gives the second axis of a
                // plane whose first axis follows the longest curve, so the box below is aligned
                // with the part rather than with the world.
                GroupBoundigBoxLongestCurveYAxis.Rotate(Math.PI / 2d, Vector3d.ZAxis);


                var GroupBoundigBoxLongestCurvePlane = new Plane(GroupBoundigBoxLongestCurve.PointAtStart, GroupBoundigBoxLongestCurve.TangentAtStart, GroupBoundigBoxLongestCurveYAxis);

                // getting GroupBoundigBox

                BoundingBox GroupBoundigBox = COG[0].CurveGeometry.GetBoundingBox(GroupBoundigBoxLongestCurvePlane);

                // The box is measured in that plane's coordinates; the first curve is included
                // twice, which leaves the union unchanged.
                foreach (CurveObject CurveIndex in COG)
                {
                    GroupBoundigBox.Union(CurveIndex.CurveGeometry.GetBoundingBox(GroupBoundigBoxLongestCurvePlane));
                }

                // getting GroupBoundigBox center; not fully correct

                Transform TranfoMatGroup = Transform.ChangeBasis(GroupBoundigBoxLongestCurvePlane, Plane.WorldXY);

                // The change of basis built just above maps box corners from the group plane's
                // coordinates back into world coordinates before they define the oriented Box.
                var BoundingBoxPts = new List<Point3d>();



                foreach (var GroupPt in GroupBoundigBox.GetCorners())
                {
                    var EditableP = GroupPt;
                    EditableP.Transform(TranfoMatGroup);
                    BoundingBoxPts.Add(EditableP);

                }

                // COG.Box is what IdentifyPickedGroup tests picks against and what
                // FindOutlineDirectionPoint scales its nudge by.
                var BoundingBoxInModelView = new Box(GroupBoundigBoxLongestCurvePlane, BoundingBoxPts);
                COG.Box = BoundingBoxInModelView;

                // CurvesToAnalyze is the first border, handed to the builders with Swap false;
                // MultipleCurvesToAnalyze is the second, handed with Swap true. Swap only changes
                // the side when HasOnlyOneBorder is set.
                var CurvesToAnalyze = new List<Curve>();
                var MultipleCurvesToAnalyze = new List<Curve>();

                // if the group has only one curve --> CurvesToAnalyze is the group
                if (COG.Curves.Count == 1)
                {
                    // A lone curve is both borders, so with Swap false and then true it gets marks
                    // on each side.
                    CurvesToAnalyze.Add(COG.Curves[0]);
                    MultipleCurvesToAnalyze.Add(COG.Curves[0]);
                    COG.HasOnlyOneBorder = true;
                }
                // if the group has custom base curves picked, then CurvesToAnalyze is the list of curves previously picked
                else if (COG.CustomBaseCurveOnList.Count > 0)
                {
                    // Hand-picked base curves feed both lists; when CustomBaseCurveOffList is
                    // empty the group counts as having one border.
                    CurvesToAnalyze.AddRange(COG.CustomBaseCurveOnList);
                    MultipleCurvesToAnalyze.AddRange(COG.CustomBaseCurveOnList);
                    if (COG.CustomBaseCurveOffList.Count == 0)
                    {
                        COG.HasOnlyOneBorder = true;
                    }
                    else
                    {
                        COG.HasOnlyOneBorder = false;
                    }
                }
                // else we have to look for longest edges of the group
                else
                {
                    // Identify group faces : for this, identify parallel and close curves; parallel are probably connectors. Isolated from the inside looks to be faces. The one with the longuest distance to connetors are around

                    // create two lines parallels to the longest edge on each side of the bounding box
                    Point3d GroupBBOXLongestEdgeStart = GroupBoundigBox.Corner(true, true, true);
                    Point3d GroupBBOXLongestEdgeMid1 = GroupBoundigBox.Corner(false, true, true);
                    Point3d GroupBBOXLongestEdgeMid2 = GroupBoundigBox.Corner(true, false, true);
                    // Corner takes minX, minY, minZ flags: Start to Mid1 spans the box's X extent
                    // in the group plane and Start to Mid2 its Y extent. The two edges of the
                    // longer direction, on the low-Z face, become lines on opposite sides of the
                    // part; a box 1000 long in X and 200 in Y gives the two X edges.
                    double Len1 = GroupBBOXLongestEdgeStart.DistanceTo(GroupBBOXLongestEdgeMid1);
                    GroupBBOXLongestEdgeStart = GroupBoundigBox.Corner(true, true, true);
                    LineCurve LongestEdge1, LongestEdge2;
                    if (Len1 >= GroupBBOXLongestEdgeStart.DistanceTo(GroupBBOXLongestEdgeMid2))
                    {
                        LongestEdge1 = new LineCurve(GroupBoundigBox.Corner(true, true, true), GroupBoundigBox.Corner(false, true, true));
                        LongestEdge2 = new LineCurve(GroupBoundigBox.Corner(true, false, true), GroupBoundigBox.Corner(false, false, true));
                    }
                    else
                    {
                        LongestEdge1 = new LineCurve(GroupBoundigBox.Corner(true, true, true), GroupBoundigBox.Corner(true, false, true));
                        LongestEdge2 = new LineCurve(GroupBoundigBox.Corner(false, true, true), GroupBoundigBox.Corner(false, false, true));
                    }


                    // The edges were built from plane coordinates, so they go through the same
                    // change of basis as the corners.
                    LongestEdge1.Transform(TranfoMatGroup);
                    LongestEdge2.Transform(TranfoMatGroup);
                    var CrvTan1 = new List<Curve>();
                    var CrvNonTan1 = new List<Curve>();

                    // distribute the group curves to CrvTan1 if tangent to faces; else CrvNonTan1
                    foreach (Curve crvIndex in COG.Curves)
                    {
                        // A curve counts as part of the first border when
                        // RhinoFunctions.CurvesAreTangent accepts it against the first box edge
                        // within 1 degree.
                        if (RhinoFunctions.CurvesAreTangent(crvIndex, LongestEdge1, Math.PI / 180.0 * 1.0, true))
                        {
                            CrvTan1.Add(crvIndex);
                        }
                        else
                        {
                            CrvNonTan1.Add(crvIndex);
                        }
                    }

                    // if nothing is tangent to LongestEdge1...
                    if (CrvTan1.Count == 0)
                    {
                        // Nothing lay along the first edge, so the split is redone against the
                        // opposite edge; the non-tangent list is cleared first because it already
                        // holds every curve.
                        CrvNonTan1.Clear();
                        foreach (var crvIndex in COG.Curves)
                        {
                            // ...-> check is something is tangent to LongestEdge2
                            if (RhinoFunctions.CurvesAreTangent(crvIndex, LongestEdge2, Math.PI / 180.0 * 1.0, true))
                            {
                                CrvTan1.Add(crvIndex);
                            }
                            else
                            {
                                CrvNonTan1.Add(crvIndex);
                            }
                        }
                    }

                    // ...after the previous check, if something is tangent, meaning that CrvTan1 list is not empty -> is the face one
                    var CrvTan2 = new List<Curve>();
                    var CrvNonTan2 = new List<Curve>();


                    // Curves that CurvesAreTangent accepts within 60 degrees against any
                    // first-border curve join that border through CrvNonTan2; the rest wait in
                    // CrvTan2.
                    foreach (Curve CurveIndex in CrvNonTan1)
                    {
                        // check the other borders to check if tangent to the tangent ones previously identified.
                        if (CrvTan1.Exists(CurveIndex2 => RhinoFunctions.CurvesAreTangent(CurveIndex, CurveIndex2, Math.PI / 180.0 * 60.0, false)))
                        {
                            // should be a angle "connection"
                            CrvNonTan2.Add(CurveIndex);
                        }
                        else
                        {
                            // some sort of tangent
                            CrvTan2.Add(CurveIndex);
                        }
                    }


                    CrvTan1.AddRange(CrvNonTan2);
                    var CrvTan3 = new List<Curve>();
                    CrvNonTan2.Clear();

                    // tricky: another part connected to ?
                    foreach (Curve CurveIndex in CrvTan2)
                    {
                        // A second round over the leftovers, tested against the grown border,
                        // picks up curves one more step along the chain; what is still left in
                        // CrvTan3 are candidates for the opposite border.
                        if (CrvTan1.Exists(CurveIndex2 => RhinoFunctions.CurvesAreTangent(CurveIndex, CurveIndex2, Math.PI / 180.0 * 60.0, false)))
                        {
                            CrvNonTan2.Add(CurveIndex);
                        }
                        else
                        {
                            CrvTan3.Add(CurveIndex);
                        }
                    }

                    CrvTan1.AddRange(CrvNonTan2);
                    CurvesToAnalyze = CrvTan1;

                    // look for single edge outline curves like in an arrow
                    double TotLen = 0.0;
                    foreach (var crvIndex in CurvesToAnalyze)
                    {
                        // TotLen sums the lengths of the first border's curves.
                        TotLen += crvIndex.GetLength();
                    }

                    // let's test if the group has other curves on the outline than the longest ones. If not, then it has only one outline
                    foreach (var CrvIndex in CrvTan3)
                    {
                        // Leftover curves longer than a third of the first border's total become
                        // the second border: with a first border of 3000 in all, a 1200 curve
                        // qualifies and a 900 one does not.
                        if (CrvIndex.GetLength() > TotLen / 3d)
                        {
                            MultipleCurvesToAnalyze.Add(CrvIndex);
                        }
                    }

                    COG.HasOnlyOneBorder = false;

                    // With no second border, the one border is marked on both of its sides, as a
                    // lone curve is.
                    if (MultipleCurvesToAnalyze.Count == 0)
                    {
                        COG.HasOnlyOneBorder = true;
                        MultipleCurvesToAnalyze.AddRange(CurvesToAnalyze);
                    }


                    // finally sorting all the lists by length, longuest first
                    CurvesToAnalyze.Sort((Curve x, Curve y) => y.GetLength().CompareTo(x.GetLength()));
                    // Longest first, so index 0 holds the longest curve of each border, which the
                    // check below compares against.
                    MultipleCurvesToAnalyze.Sort((Curve x, Curve y) => y.GetLength().CompareTo(x.GetLength()));





                    // Curves longer than both box edges and than the longest first-border curve
                    // override the borders found so far.
                    var CrvTan4 = new List<Curve>();
                    foreach (Curve CurveIndex in COG.Curves)
                    {
                        if (CurveIndex.GetLength() > LongestEdge1.GetLength() && CurveIndex.GetLength() > LongestEdge2.GetLength())
                        {
                            if (CurvesToAnalyze.Count == 0 || CurveIndex.GetLength() > CurvesToAnalyze[0].GetLength())
                            {
                                CrvTan4.Add(CurveIndex);
                            }
                        }
                    }

                    if (CrvTan4.Count > 0)
                    {
                        CrvTan4.Sort((Curve x, Curve y) => y.GetLength().CompareTo(x.GetLength()));
                        // The longest such curve becomes the first border and the second longest,
                        // if any, the second; a single one serves as both and marks the group as
                        // having one border.
                        CurvesToAnalyze = new List<Curve>() { CrvTan4[0] };
                        if (CrvTan4.Count >= 2)
                        {
                            MultipleCurvesToAnalyze = new List<Curve>() { CrvTan4[1] };
                        }
                        else
                        {
                            MultipleCurvesToAnalyze = new List<Curve>(CurvesToAnalyze);
                            COG.HasOnlyOneBorder = true;
                        }
                    }
                }



                // prepare output curves list
                List<Curve> OutlineCrvList1 = new List<Curve>();
                List<Curve> OutlineCrvList2 = new List<Curve>();

                // Outlines are built only when both borders have curves; otherwise Outlines1 and
                // Outlines2 are not assigned in this rebuild. The mode switch reads the Type
                // field, which PreviewTimerTick also passes as SelectedMode.
                if (CurvesToAnalyze.Count > 0 && MultipleCurvesToAnalyze.Count > 0)
                {
                    // depending on which mode the user is asking in the command option, the GetOutlineAndArrow routines does a bit different stuff

                    switch (Type)
                    {
                        case OTLMode.Outline:
                            {
                                CreateOutline(CurvesToAnalyze, ref OutlineCrvList1, COG, false);
                                CreateOutline(MultipleCurvesToAnalyze, ref OutlineCrvList2, COG, true);
                                break;
                            }

                        case OTLMode.Arrow:
                            {
                                CreateArrow(CurvesToAnalyze, ref OutlineCrvList1, COG, false);
                                CreateArrow(MultipleCurvesToAnalyze, ref OutlineCrvList2, COG, true);
                                break;
                            }


                        case OTLMode.Auto:
                            {
                                // Auto mode reads the first curve's RhinoStructure:Type user
                                // string, attributes first, then geometry; ARROW in any letter
                                // case gives arrows, anything else, including no value, gives
                                // outlines.
                                string RhinoStructureType = COG[0].Attributes.GetUserString("RhinoStructure:Type");

                                if (string.IsNullOrEmpty(RhinoStructureType))
                                {
                                    RhinoStructureType = COG[0].Geometry.GetUserString("RhinoStructure:Type");
                                }
                                // Trick, arrow mode for those part kind made with lines
                                if (!string.IsNullOrEmpty(RhinoStructureType) && RhinoStructureType.ToUpper() == "ARROW")
                                {
                                    CreateArrow(CurvesToAnalyze, ref OutlineCrvList1, COG, false);
                                    CreateArrow(MultipleCurvesToAnalyze, ref OutlineCrvList2, COG, true);
                                }
                                else
                                {
                                    CreateOutline(CurvesToAnalyze, ref OutlineCrvList1, COG, false);
                                    CreateOutline(MultipleCurvesToAnalyze, ref OutlineCrvList2, COG, true);
                                }

                                break;
                            }
                    }

                    // Stored on the group for the preview and for the final write-out.
                    COG.Outlines1 = OutlineCrvList1;
                    COG.Outlines2 = OutlineCrvList2;
                }
            }

            return CurveObjectsGroups;
        }


        // this routines look for same parts ID in curves without such atttribut
        private List<CurveObjectsGroup> GroupByContinuity(List<CurveObject> CurveObjects)
        {
            // Each not-yet-grouped curve, in list order, seeds a group named Undefined_ plus its
            // list index. A closed curve stays alone; an open one collects, in one pass over the
            // list, every other open curve with an end point equal to an end point of a curve
            // already in the seed's group, unless that curve sits in an earlier group.
            var CurveObjectsGroups = new List<CurveObjectsGroup>();

            // for all CurveObject in the no partID list

            for (int i = 0; i < CurveObjects.Count; i++)
            {
                // The index is the position in the input list, so names are unique within one call
                // but shift when the order of the input changes.
                var CurveObjectsLocalGroup = new CurveObjectsGroup() { PartID = "Undefined_" + i.ToString() };
                // Membership is decided in a single pass: with the list A, C, B forming the chain
                // A–B–C, A's group gets B, but C was checked before B joined, so C later starts a
                // group of its own.
                var CrvObj = CurveObjects[i];

                // only if not in groups yet
                if (!CurveObjectsGroup.CrvObjGroupListContains(CrvObj.Id, CurveObjectsGroups))
                {
                    CurveObjectsLocalGroup.Add(CrvObj);
                    // if the curve is closed, then we consider it American style : it is the single amongst a lot of parts
                    // we skip loop layer and put that curve in its owned group
                    if (CrvObj.CurveGeometry.IsClosed)
                    {
                        CurveObjectsGroups.Add(CurveObjectsLocalGroup);                         // CurveObjectsGroups got the new group with the closed curve in it
                    }
                    // otherwise it is LINEAR !!! WITCHCRAFT ! we have to sort all the other curves by assigning them to the correct group
                    else
                    {
                        // for all curves in the no partID list

                        foreach (CurveObject CurveObjectInner in CurveObjects)
                        {
                            // for all curves already in the group list

                            foreach (CurveObject CurveInInnerInCurrentList in CurveObjectsLocalGroup)
                            {
                                // skipping same curve of course, and checking the other is not closed;
                                // if so, not need to check about its continuity
                                if (!(CurveInInnerInCurrentList.Id == CurveObjectInner.Id) && !CurveObjectInner.CurveGeometry.IsClosed)
                                {
                                    // Point3d equality is exact, with no tolerance, so end points
                                    // that are only near each other do not connect.
                                    if (CurveInInnerInCurrentList.CurveGeometry.PointAtStart == CurveObjectInner.CurveGeometry.PointAtStart || CurveInInnerInCurrentList.CurveGeometry.PointAtStart == CurveObjectInner.CurveGeometry.PointAtEnd || CurveInInnerInCurrentList.CurveGeometry.PointAtEnd == CurveObjectInner.CurveGeometry.PointAtStart || CurveInInnerInCurrentList.CurveGeometry.PointAtEnd == CurveObjectInner.CurveGeometry.PointAtEnd)
                                    {
                                        // A curve already in an earlier group is not taken again,
                                        // so each curve ends up in one group.
                                        if (!CurveObjectsGroup.CrvObjGroupListContains(CurveObjectInner.Id, CurveObjectsGroups))
                                        {
                                            CurveObjectsLocalGroup.Add(CurveObjectInner);
                                        }
                                        // Leaving the inner loop right after the add is what
                                        // allows adding to the group being enumerated; it also
                                        // stops further checks once one touching curve is found.
                                        break;
                                    }
                                }
                            }
                        } // end of inner loop

                        if (!CurveObjectsGroup.CrvObjGroupListContains(CrvObj.Id, CurveObjectsGroups))
                            CurveObjectsGroups.Add(CurveObjectsLocalGroup);

                    } // end of else

                } // end of was not in list
            }

           

            return CurveObjectsGroups;

        }



        /// <summary>
        /// Returns a point on the side the base curve is offset towards. With one border it is the
        /// start point moved to the left of the start tangent, or to the right when swap is set.
        /// Otherwise it is the joined group's centroid when that lies inside, a point just beyond
        /// the joined curve, or the group box centre as a last resort; swap is not read in those
        /// cases.
        /// </summary>
        private Point3d FindOutlineDirectionPoint(List<Curve> GroupCurvesToOutline, Curve BlendedCurveToOffset, CurveObjectsGroup COG, bool swap)
        {
            double ModelTol = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance;

            // Define outline plan; if the group has only one curve, then what we need is the translated curve to the direction considered, previously defined in swap/no swap context
            if (COG.HasOnlyOneBorder)
            {
                Vector3d UnitVector = BlendedCurveToOffset.TangentAtStart;
                // Zeroing Z before the 90 degree turn keeps the side vector in the XY plane even
                // for a sloped tangent.
                UnitVector.Z = 0.0;

                UnitVector.Rotate(Math.PI / 2.0, Vector3d.ZAxis);

                if (swap)
                {
                    UnitVector.Reverse();
                }


                // Example: a curve starting at (0,0,0) heading along +X has tangent (1,0,0),
                // turned to (0,1,0), so the point is (0,1,0); with swap it is (0,-1,0).
                var TransMatTemp = Transform.Translation(UnitVector);
                var _DirectionPoint = BlendedCurveToOffset.PointAtStart;
                _DirectionPoint.Transform(TransMatTemp);

                return _DirectionPoint;

            }


            else
            {
                var CurvesClone = new List<Curve>();
                CurvesClone.AddRange(COG.Curves); // required with JoinCurves 

                // Only a single joined curve is used; joining into several pieces, or a failed
                // join, falls through to the box centre.
                Curve[] CurvesUnionEdges = Curve.JoinCurves(CurvesClone);
                if (CurvesUnionEdges != null && CurvesUnionEdges.Length == 1)
                {


                    var CurvesUnion = CurvesUnionEdges[0];
                    // A curve whose ends lie within model tolerance is closed so an area centroid
                    // can be computed.
                    if (CurvesUnion.IsClosable(ModelTol))
                    {
                        CurvesUnion.MakeClosed(ModelTol);
                    }

                    if (CurvesUnion.IsClosed)
                    {
                        // The centroid of the closed contour is tested for containment; a centroid
                        // inside makes the offset go inward.
                        AreaMassProperties AMP = AreaMassProperties.Compute(CurvesUnionEdges[0], ModelTol);

                        // test if contour centroid is inside the contour : we get it
                        if (CurvesUnion.Contains(AMP.Centroid, Plane.WorldXY, ModelTol) == PointContainment.Inside)
                        {
                            return AMP.Centroid;
                        }

                        // else we try to look for the nearest point of the offset contour, we get it even if it is a line. surprinsingly.
                        CurvesUnionEdges[0].ClosestPoint(AMP.Centroid, out double tCrv, CurvesUnionEdges[0].GetLength() / 2d);
                        // The closest point is searched within half the joined length, then moved
                        // past the curve along the centroid-to-curve direction.
                        var BaseCrv = CurvesUnionEdges[0].PointAt(tCrv);

                        var LineBaseCrv = new Line(AMP.Centroid, BaseCrv);

                        // then we move the point a bit on that line to get the offset direction
                        var UnitVectorBaseCrv = LineBaseCrv.UnitTangent;
                        // The nudge is a fiftieth of the box's smallest size as
                        // RhinoFunctions.GetMinLength reports it: for 200 the point lands 4 units
                        // beyond the curve, away from the centroid.
                        UnitVectorBaseCrv = UnitVectorBaseCrv * RhinoFunctions.GetMinLength(COG.Box) / 50.0;
                        BaseCrv.Transform(Transform.Translation(UnitVectorBaseCrv));

                        // we are done ; no need to use the initial basing curves

                        return BaseCrv;
                    }


                }

                // if all the other steps failed, then we have to return a value.           
                return COG.Box.Center;

            }

        }

        /// <summary>
        /// For each curve that RhinoFunctions.BlendAndMergeCurves returns from the border, offsets
        /// it by Offset towards the side point, cuts marks of length LengthOffset out of each
        /// offset piece, then appends the base curve. Results go into OutlinesCurvesList, which the
        /// caller supplies and this method only extends.
        /// </summary>
        public void CreateOutline(List<Curve> CurvesToKeep, ref List<Curve> OutlinesCurvesList, CurveObjectsGroup COG, bool Swap)
        {

            // An empty border list adds nothing.
            if (CurvesToKeep == null | CurvesToKeep.Count == 0)
            {
                return;
            }



            // Model tolerance of the active document, used for the offset.
            double ModelTol = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance;

            foreach (var BlendedCurveToOffset in RhinoFunctions.BlendAndMergeCurves(CurvesToKeep))
            {

                // The side is recomputed for each blended curve because a single border uses that
                // curve's own start tangent.
                var DirectionPoint = FindOutlineDirectionPoint(CurvesToKeep, BlendedCurveToOffset, COG, Swap);

                // With no corner style the offset may come back as several curves, each cut into
                // marks on its own.
                var OffsetCrvs = BlendedCurveToOffset.Offset(DirectionPoint, Vector3d.ZAxis, Offset, ModelTol, CurveOffsetCornerStyle.None);
                if (OffsetCrvs != null)
                {
                    // gestion des cas ou LengthBetweenOffsets peut etre nulle
                    double LenBtwnOffsets = LengthOffset + LengthBetweenOffsets / 10.0;
                    // LenBtwnOffsets, set just above, is the margin trimmed from each end before
                    // the first and last mark: with LengthOffset 100 and LengthBetweenOffsets 2000
                    // it is 100 + 200 = 300.
                    foreach (Curve singleCrv in OffsetCrvs)
                    {
                        if (!(singleCrv is null))
                        {

                            // get the lenth of the offset curve
                            double currentCrvLength = singleCrv.GetLength();
                            // Three length classes follow; with those values they are: up to 200,
                            // two mark lengths; at least 2 × (100 + 300) + 2000 = 2800; and
                            // everything between.
                            if (currentCrvLength > 0d)
                            {
                                double offsetLength = currentCrvLength;

                                // traitement des cas ou la courbe est trop petite pour faire ce qui est demande en options

                                // Create outline for small curves
                                if (offsetLength <= 2d * LengthOffset)
                                {
                                    // Short offset: a quarter is trimmed from each end, keeping
                                    // the middle half, so a 160 long offset keeps its middle 80.
                                    OutlinesCurvesList.Add(singleCrv.Trim(CurveEnd.Both, currentCrvLength / 4d));
                                }
                                else if (offsetLength >= 2.0 * (LengthOffset + LenBtwnOffsets) + LengthBetweenOffsets) // offset curve is not small, main case here
                                {
                                    Curve StartOffset = null;

                                    // tronque de la courbe a l'offset
                                    if (LenBtwnOffsets > 0.0)
                                    {
                                        // The margin is trimmed from both ends: a 10000 long
                                        // offset gives StartOffset from 300 to 9700, 9400 long.
                                        StartOffset = singleCrv.Trim(CurveEnd.Both, LenBtwnOffsets);
                                    }
                                    // StartCrvLength is what remains beyond one mark: 9400 - 100 =
                                    // 9300.
                                    double StartCrvLength = StartOffset.GetLength() - LengthOffset;

                                    // Create  start and end circles
                                    if (StartCrvLength > 0.0 && !(StartOffset is null))
                                    {
                                        // Cutting 9300 off the end leaves the first mark, 300 to
                                        // 400 along the offset; the next line cuts from the start
                                        // and leaves the last mark, 9600 to 9700.
                                        OutlinesCurvesList.Add(StartOffset.Trim(CurveEnd.End, StartCrvLength));
                                        OutlinesCurvesList.Add(StartOffset.Trim(CurveEnd.Start, StartCrvLength));
                                    }
                                    Curve MidCrv = null;
                                    // Joint outlining
                                    if (LenBtwnOffsets + LengthOffset / 2 > 0.0)
                                    {                                      
                                        // The middle stretch between the end marks, trimmed by the
                                        // margin plus half a mark: 350 to 9650, 9300 long.
                                        MidCrv = singleCrv.Trim(CurveEnd.Both, LenBtwnOffsets + LengthOffset / 2.0);
                                    }
                                    // Joint outlining
                                    if (!(MidCrv is null))
                                    {
                                        // OutlineAmount means amount of circles stacked
                                        int OutlineAmount = (int)Math.Round((MidCrv.GetLength() - LengthBetweenOffsets) / (LengthOffset + LengthBetweenOffsets) - 1.0);
                                        // Number of inner marks: (9300 - 2000) / (100 + 2000) - 1
                                        // = 2.48, rounded to 2, so the stretch is split into 3
                                        // equal steps of 3100. A 5000 long offset gives 0.10,
                                        // rounded to 0, and keeps only its two end marks.
                                        double IntermediateCrvLength = MidCrv.GetLength() / (OutlineAmount + 1);

                                        for (int i = 1; i <= OutlineAmount; i++)
                                        {
                                            // Each inner mark is centred on a step boundary: for i
                                            // = 1 it starts 3050 into the middle stretch, 3400
                                            // along the offset, and for i = 2 at 6500.
                                            double OutlinePos = i * IntermediateCrvLength - LengthOffset / 2.0;
                                            if (OutlinePos > 0.0)
                                            {
                                                // Trimming the start up to the mark and then the end
                                                // down to LengthOffset leaves a piece exactly one
                                                // mark long.
                                                var ToOutlineCrvPart = MidCrv.Trim(CurveEnd.Start, OutlinePos);
                                                var CurrentCrvLength = ToOutlineCrvPart.GetLength() - LengthOffset;
                                                if (CurrentCrvLength > 0.0 && !(ToOutlineCrvPart is null))
                                                {
                                                    OutlinesCurvesList.Add(ToOutlineCrvPart.Trim(CurveEnd.End, CurrentCrvLength));
                                                }
                                            }
                                        }
                                    }
                                    else 
                                    {
                                        // When no middle stretch could be made, a single mark is
                                        // centred: trimming L/2 - 50 from both ends of an L long
                                        // offset leaves 100 in the middle.
                                        double OutlinePos = currentCrvLength / 2.0 - LengthOffset / 2.0; // center of gravity of curve Length
                                        if (OutlinePos > 0.0)
                                        {
                                            OutlinesCurvesList.Add(singleCrv.Trim(CurveEnd.Both, OutlinePos));
                                        }
                                    }
                                    // end of group of circles
                                }
                                else // if curve is too small, create simple outline in its middle
                                {
                                    // Between the short and long classes one centred mark is made;
                                    // a 1000 long offset is trimmed by 450 at each end and keeps
                                    // 450 to 550.
                                    double OutlinePos = currentCrvLength / 2.0 - LengthOffset / 2.0; // center of gravity of curve Length
                                    if (OutlinePos > 0.0)
                                    {
                                        OutlinesCurvesList.Add(singleCrv.Trim(CurveEnd.Both, OutlinePos));
                                    }
                                }

                            }
                        }
                    }
                }
                // The blended base curve itself goes into the output list, once.
                OutlinesCurvesList.Add(BlendedCurveToOffset);

            }


        }


        // Arrow version

        public void CreateArrow(List<Curve> CurvesToKeep, ref List<Curve> OutlinesCurvesList, CurveObjectsGroup COG, bool Swap)
        {
            // For each blended border curve, adds one barb line at its start and one at its end,
            // each chosen between a positive and a negative candidate turned by AngleArrow, then
            // the base curve itself. An empty border list adds nothing.
            if (CurvesToKeep == null | CurvesToKeep.Count == 0)
            {
                return;
            }


            double ModelTol = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance;

            foreach (var BlendedCurveToOffset in RhinoFunctions.BlendAndMergeCurves(CurvesToKeep))
            {

                // The side point is used by the fallbacks below, and the two-border test offsets
                // towards it.
                var DirectionPoint = FindOutlineDirectionPoint(CurvesToKeep, BlendedCurveToOffset, COG, Swap);

                // test if LengthArrow is too long; if so adapt
                double LenArrow = LengthArrow;
                // The barb length is capped at half the curve length: an 80 long curve with
                // LengthArrow 50 gets 40.
                if (LengthArrow > BlendedCurveToOffset.GetLength() / 2d)
                {
                    LenArrow = BlendedCurveToOffset.GetLength() / 2d;
                }


                // Algorithmes calcul provenant du script de Rhino

                //	 Create an arrowhead at each end of source curve

                var StartPoint = BlendedCurveToOffset.PointAtStart;
                // At the start the tangent points into the curve, so turning it by plus or minus
                // AngleArrow gives barbs angled off the curve's direction; for a closed curve,
                // whose start equals its end, 180 degrees is added.
                var StartLine = BlendedCurveToOffset.TangentAtStart * LenArrow;
                if (StartPoint.Equals(BlendedCurveToOffset.PointAtEnd))
                    StartLine.Rotate(AngleArrow * Math.PI / 180.0 + Math.PI, Vector3d.ZAxis);
                else
                    StartLine.Rotate(AngleArrow * Math.PI / 180.0, Vector3d.ZAxis);

                // The start point is moved along the positive barb to give its tip; the negative
                // tip is built the same way below.
                var ArMoveTransformPos = Transform.Translation(StartLine);
                var StartPointTransformPos = StartPoint;
                StartPointTransformPos.Transform(ArMoveTransformPos);

                var StartLineNeg = BlendedCurveToOffset.TangentAtStart * LenArrow;
                if (StartPoint.Equals(BlendedCurveToOffset.PointAtEnd))
                    StartLineNeg.Rotate(-AngleArrow * Math.PI / 180.0 + Math.PI, Vector3d.ZAxis);
                else
                    StartLineNeg.Rotate(-AngleArrow * Math.PI / 180.0, Vector3d.ZAxis);

                var ArMoveTransformNeg = Transform.Translation(StartLineNeg);
                var StartPointTransformNeg = StartPoint;
                StartPointTransformNeg.Transform(ArMoveTransformNeg);

                // Pour les traits de repère, il convient plutôt de créer une flèche du côté intérieur de la pièce et pas un trait du côté extérieur.
                // Il faut déterminer le coté dans lequel il y a le plus de géométrie

                if (COG.HasOnlyOneBorder)
                {
                    // One border: the kept barb is the one whose tip is nearer a point beside the
                    // start, on the left of the tangent or on the right with Swap, the same rule
                    // FindOutlineDirectionPoint uses.
                    var UnitVector = BlendedCurveToOffset.TangentAtStart;
                    UnitVector.Rotate(Math.PI / 2d, Vector3d.ZAxis);

                    if (Swap)
                    {
                        UnitVector.Reverse();
                    }

                    var TransMatset = Transform.Translation(UnitVector);
                    var PointForDirectVector = BlendedCurveToOffset.PointAtStart;
                    PointForDirectVector.Transform(TransMatset);


                    if (StartPointTransformPos.DistanceTo(PointForDirectVector) < StartPointTransformNeg.DistanceTo(PointForDirectVector))
                        OutlinesCurvesList.Add(new LineCurve(StartPoint, StartPointTransformPos));
                    else
                        OutlinesCurvesList.Add(new LineCurve(StartPoint, StartPointTransformNeg));
                }
                else
                {

                    // Two borders: the curve is offset by half of Offset towards DirectionPoint
                    // and the barb that crosses that offset is kept, the positive one tested
                    // first. With AngleArrow 30 and a barb of 50, the tip is 25 off the curve, so
                    // it crosses an offset at 4. If neither barb crosses any offset piece, this
                    // end gets no barb.
                    try
                    {
                        // çe foire (erreur d'activation d'objet null non gérée) si la courbe est trop petite pour recevoir une flèche courbe 
                        // The exception is general, so replaced by a line in any case.
                        Curve[] OffsetedLn = BlendedCurveToOffset.Offset(DirectionPoint, Vector3d.ZAxis, Offset / 2.0, ModelTol, CurveOffsetCornerStyle.Sharp);
                        if (OffsetedLn != null)
                        {
                            foreach (Curve CrvIndex in OffsetedLn)
                            {
                                if (!(CrvIndex is null))
                                {
                                    int PosInt = Intersection.CurveCurve(CrvIndex, new LineCurve(StartPoint, StartPointTransformPos), ModelTol, ModelTol).Count;
                                    if (PosInt > 0)
                                    {
                                        OutlinesCurvesList.Add(new LineCurve(StartPoint, StartPointTransformPos));
                                        break;
                                    }

                                    else
                                    {
                                        int NegInt = Intersection.CurveCurve(CrvIndex, new LineCurve(StartPoint, StartPointTransformNeg), ModelTol, ModelTol).Count;
                                        if (NegInt > 0)
                                        {
                                            OutlinesCurvesList.Add(new LineCurve(StartPoint, StartPointTransformNeg));
                                            break;
                                        }
                                    }
                                }
                            }
                        }


                    }
                    catch (Exception)
                    {
                        // Any exception from the offset or the intersection falls back to the barb
                        // whose tip is nearer DirectionPoint.
                        if (StartPointTransformPos.DistanceTo(DirectionPoint) < StartPointTransformNeg.DistanceTo(DirectionPoint))
                            OutlinesCurvesList.Add(new LineCurve(StartPoint, StartPointTransformPos));
                        else
                            OutlinesCurvesList.Add(new LineCurve(StartPoint, StartPointTransformNeg));
                    }
                }


                var EndPoint = BlendedCurveToOffset.PointAtEnd;

                // EndPoint is taken from PointAtEnd, so this test is always true and 180 degrees
                // is added: the end tangent is turned back along the curve before the AngleArrow
                // rotation.
                var EndLine = BlendedCurveToOffset.TangentAtEnd * LenArrow;
                if (EndPoint.Equals(BlendedCurveToOffset.PointAtEnd))
                    EndLine.Rotate(AngleArrow * Math.PI / 180.0 + Math.PI, Vector3d.ZAxis);
                else
                    EndLine.Rotate(AngleArrow * Math.PI / 180.0, Vector3d.ZAxis);

                ArMoveTransformPos = Transform.Translation(EndLine);
                var EndPointTransformPos = EndPoint;
                EndPointTransformPos.Transform(ArMoveTransformPos);

                var EndLineNeg = BlendedCurveToOffset.TangentAtEnd * LenArrow;

                if (EndPoint.Equals(BlendedCurveToOffset.PointAtEnd))
                    EndLineNeg.Rotate(-AngleArrow * Math.PI / 180.0 + Math.PI, Vector3d.ZAxis);
                else
                    EndLineNeg.Rotate(-AngleArrow * Math.PI / 180.0, Vector3d.ZAxis);

                ArMoveTransformNeg = Transform.Translation(EndLineNeg);
                var EndPointTransformNeg = EndPoint;
                EndPointTransformNeg.Transform(ArMoveTransformNeg);


                if (COG.HasOnlyOneBorder)
                {
                    // Same side choice as at the start, using the end tangent and a point beside
                    // the end.
                    var UnitVector = BlendedCurveToOffset.TangentAtEnd;
                    UnitVector.Rotate(Math.PI / 2d, Vector3d.ZAxis);

                    if (Swap)
                    {
                        UnitVector.Reverse();
                    }

                    var TransMatset = Transform.Translation(UnitVector);
                    var PointForDirectVector = BlendedCurveToOffset.PointAtEnd;
                    PointForDirectVector.Transform(TransMatset);


                    if (EndPointTransformPos.DistanceTo(PointForDirectVector) < EndPointTransformNeg.DistanceTo(PointForDirectVector))
                        OutlinesCurvesList.Add(new LineCurve(EndPoint, EndPointTransformPos));
                    else
                        OutlinesCurvesList.Add(new LineCurve(EndPoint, EndPointTransformNeg));
                
                }
                else
                {
                    try
                    {
                        // Same crossing test as at the start, against a fresh offset of half
                        // Offset.
                        Curve[] OffsetedLn = BlendedCurveToOffset.Offset(DirectionPoint, Vector3d.ZAxis, Offset / 2d, ModelTol, CurveOffsetCornerStyle.Sharp);
                        if (OffsetedLn != null)
                        {
                            foreach (Curve CrvIndex in OffsetedLn)
                            {
                                if (!(CrvIndex is null))
                                {
                                    int PosInt = Intersection.CurveCurve(CrvIndex, new LineCurve(EndPoint, EndPointTransformPos), ModelTol, ModelTol).Count;
                                    if (PosInt > 0)
                                    {
                                        OutlinesCurvesList.Add(new LineCurve(EndPoint, EndPointTransformPos));
                                        break;
                                    }
                                    else
                                    {
                                        int NegInt = Intersection.CurveCurve(CrvIndex, new LineCurve(EndPoint, EndPointTransformNeg), ModelTol, ModelTol).Count;
                                        if (NegInt > 0)
                                        {
                                            OutlinesCurvesList.Add(new LineCurve(EndPoint, EndPointTransformNeg));
                                            break;
                                        }
                                    }
                                }
                            }

                            // end of intersection line or arrow if too small
                        }
                    }
                    catch (Exception)
                    {
                        if (EndPointTransformPos.DistanceTo(DirectionPoint) < EndPointTransformNeg.DistanceTo(DirectionPoint))
                            OutlinesCurvesList.Add(new LineCurve(EndPoint, EndPointTransformPos));
                        else
                            OutlinesCurvesList.Add(new LineCurve(EndPoint, EndPointTransformNeg));

                    }

                } // end of group arrow
                // The base curve is added after its two barbs.
                OutlinesCurvesList.Add(BlendedCurveToOffset);
            }
        }

        // function to pick curves that are from a group into a other group curves unless first one
        //      CurvesGroups1: curves groups list where we extract curve from
        private List<CurveObjectsGroup> PickCurvesInsideAGroup(List<CurveObjectsGroup> CurvesGroups)
        {

            // Returns the list unchanged when it is empty or no group is picked; otherwise the
            // chosen group is changed in place. Groups that already have custom picks stay
            // pickable here, so earlier picks can be edited.
            if (CurvesGroups == null || CurvesGroups.Count < 1)
            {
                return CurvesGroups;
            }

            // The picking prompts use localized strings, so the UI culture is set to Rhino's
            // language as in RunTkCommand.
            int lngRhinoLanguage = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier;
            Thread.CurrentThread.CurrentUICulture = new CultureInfo(lngRhinoLanguage);




            var SelectedTraceGroup = PickGroup(CurvesGroups, My.Resources.Resources.OTL_Str_PickItemForManualUpdate, false);

            if (SelectedTraceGroup is null)
            {
                return CurvesGroups; // null if nothing
            }

            var OutputGroup = new List<CurveObjectsGroup>();

            foreach (var CrvGrp in CurvesGroups)
            {
                // test if the OTL PartID for the curves group is found in the PartIDList
                if (Operators.CompareString(CrvGrp.PartID, SelectedTraceGroup.PartID, false)==0)
                {
                    // get the curves list according to the partID-defined group
                    CurveObjectsGroup CurvesGroup = CrvGrp;
                    // The point prompt draws the group and highlights the curve nearest the
                    // cursor; each accepted point passes the index of the nearest curve to
                    // AddRemoveOutlineBaseCurveIndexes on the selected group.
                    GetCurvesInOTLGroup GC = new GetCurvesInOTLGroup(SelectedTraceGroup);
                    GC.SetCommandPrompt(My.Resources.Resources.OTL_Str_PickCurveAsOutlineBase);

                    bool ContinueCrvPicking = true;
                    while (ContinueCrvPicking)
                    {

                        GC.Get();

                        // Picking repeats until the point prompt ends without success, such as by
                        // Enter or Escape.
                        if (GC.CommandResult() == Result.Success)
                        {
                            ContinueCrvPicking = true;
                            SelectedTraceGroup.AddRemoveOutlineBaseCurveIndexes(GetCurvesInOTLGroup.IdentifyPickedCurveIndex(SelectedTraceGroup, GC.Point()));
                        }
                        else
                        {
                            ContinueCrvPicking = false;
                        }
                    } // end of While LoopforOTLgroupPicking

                    // The output keeps the input order; groups whose PartID differs from the
                    // picked one pass through unchanged.
                    OutputGroup.Add(CurvesGroup);
                }
                else
                {
                    OutputGroup.Add(CrvGrp);
                }

            }

            return OutputGroup;

        }




        /// <summary>
        /// Asks for one group, leaving groups with hand-picked base curves out of the choice, and
        /// flips the side of every group carrying its PartID. The prompt text is a fixed English
        /// string, not a resource.
        /// </summary>
        private List<CurveObjectsGroup> ReverseOneGroupOffset(List<CurveObjectsGroup> CurvesGroups)
        {

            if (CurvesGroups == null || CurvesGroups.Count < 1)
            {
                return CurvesGroups;
            }

            var SelectedGroup = PickGroup(CurvesGroups, "Click near a part to switch its offset side", true);

            if (SelectedGroup is null)
            {
                return CurvesGroups;
            }

            var OutputGroup = new List<CurveObjectsGroup>();

            foreach (var CrvGrp in CurvesGroups)
            {
                // test if the OTL PartID for the curves group is found in the PartIDList
                if (Operators.CompareString(CrvGrp.PartID, SelectedGroup.PartID, false)==0)
                {
                    // get the curves list according to the partID-defined group
                    var CurvesGroup = CrvGrp;

                    // SwapOutlineSide changes the group object itself, so the returned list holds
                    // the same objects as the input.
                    CurvesGroup.SwapOutlineSide();

                    OutputGroup.Add(CurvesGroup);

                }
                else
                {
                    OutputGroup.Add(CrvGrp);
                }
            }

            return OutputGroup;
        }


        /// <summary>
        /// Shows a point prompt that highlights the group nearest the cursor and returns the group
        /// IdentifyPickedGroup finds for the accepted point, with the same filter as the highlight;
        /// null for an empty list or a prompt that does not succeed.
        /// </summary>
        private CurveObjectsGroup PickGroup(List<CurveObjectsGroup> CurvesGroups, string commandPrompt, bool FilterGroupsWithCustomCurvesSelection)
        {
            if ( CurvesGroups == null || CurvesGroups.Count < 1)
            {
                return null;
            }
            // get the selected group

            GetCurveObjectsGroup GCOG = new GetCurveObjectsGroup(CurvesGroups, FilterGroupsWithCustomCurvesSelection);
            GCOG.SetCommandPrompt(commandPrompt);
            GCOG.Get();

            if (GCOG.CommandResult() != Result.Success)
            {
                return null;
            }

            return GetCurveObjectsGroup.IdentifyPickedGroup(CurvesGroups, GCOG.Point(), FilterGroupsWithCustomCurvesSelection);

        }




        /// <summary>
        /// Point prompt that draws one group's curves and shows which one the next click would hand
        /// to the custom base-curve list.
        /// </summary>
        public class GetCurvesInOTLGroup : GetPoint
        {
            CurveObjectsGroup _CurveObjectsGroup;


            public GetCurvesInOTLGroup(CurveObjectsGroup CurveObjectsGroup)
            {
                _CurveObjectsGroup = CurveObjectsGroup;
            }


            protected override void OnDynamicDraw(GetPointDrawEventArgs e)
            {
                base.OnDynamicDraw(e);

                // draw the common border we are asking to pick another curve from

                foreach (Curve crv in _CurveObjectsGroup.Curves)
                {
                    // All curves in thick white, then the already picked ones in thick green; the
                    // curve under the cursor is then drawn thin, red when it is already among the
                    // picks and green otherwise.
                    e.Display.DrawCurve(crv, Color.White, 4);
                }

                foreach (int Index in _CurveObjectsGroup.CustomBaseCurveIndexList)
                {
                    e.Display.DrawCurve(_CurveObjectsGroup.Curves[Index], Color.Green, 4);
                }


                // The highlighted curve follows the same nearest-curve rule that
                // PickCurvesInsideAGroup applies to the accepted point.
                int CrvIndex = IdentifyPickedCurveIndex(_CurveObjectsGroup, e.CurrentPoint);
                
                if (_CurveObjectsGroup.CustomBaseCurveIndexList.Contains(CrvIndex))
                {
                    e.Display.DrawCurve(_CurveObjectsGroup.Curves[CrvIndex], Color.Red, 1);
                }
                else
                {
                    e.Display.DrawCurve(_CurveObjectsGroup.Curves[CrvIndex], Color.Green, 1);
                } 


            }


            /// <summary>
            /// Nearest curve to a point by closest-point distance: -1 for an empty group, 0 for a
            /// one-curve group without measuring, otherwise a linear scan where a tie keeps the
            /// lower index because only a strictly smaller distance replaces it.
            /// </summary>
            public static int IdentifyPickedCurveIndex(CurveObjectsGroup CurvesGroup, Point3d PickedPoint)
            {
                if (CurvesGroup.Curves.Count == 0)
                {
                    return -1;
                }

                if (CurvesGroup.Curves.Count == 1)
                {
                    return 0;
                }

                int LocalCurveIndex = 0;
                double OutVal;

                CurvesGroup.Curves[0].ClosestPoint(PickedPoint, out OutVal);
                double LocalDist = PickedPoint.DistanceTo(CurvesGroup.Curves[0].PointAt(OutVal));

                for (int i = 1; i <= CurvesGroup.Curves.Count - 1; i++)
                {
                    CurvesGroup.Curves[i].ClosestPoint(PickedPoint, out OutVal);
                    double CurrentLocalDist = PickedPoint.DistanceTo(CurvesGroup.Curves[i].PointAt(OutVal));

                    if (CurrentLocalDist < LocalDist)
                    {
                        LocalDist = CurrentLocalDist;
                        LocalCurveIndex = i;
                    }

                }


                return LocalCurveIndex;

            }


        } // end of Class

        /// <summary>
        /// Point prompt that highlights, while the cursor moves, the group the current point would
        /// select.
        /// </summary>
        public class GetCurveObjectsGroup : GetPoint
        {
            List<CurveObjectsGroup> _CurvesGroups;
            bool _FilterGroupsWithCustomCurvesSelection;
        

            /// <summary>
            /// The filter flag is kept so the highlight and the final pick in PickGroup apply the
            /// same rule.
            /// </summary>
            public GetCurveObjectsGroup(List<CurveObjectsGroup> CurvesGroups, bool FilterGroupsWithCustomCurvesSelection)
            {
                _CurvesGroups = CurvesGroups;
                _FilterGroupsWithCustomCurvesSelection = FilterGroupsWithCustomCurvesSelection;
            }

            protected override void OnDynamicDraw(GetPointDrawEventArgs e)
            {
                base.OnDynamicDraw(e);

                // highlight the group nearest to the current point
                CurveObjectsGroup CurvesGroup = IdentifyPickedGroup(_CurvesGroups, e.CurrentPoint, _FilterGroupsWithCustomCurvesSelection);
                
                // Nothing is drawn when no group qualifies, for example when the filter removed
                // them all.
                if (!(CurvesGroup is null))
                {
                    foreach (CurveObject crv in CurvesGroup)
                    {
                        e.Display.DrawCurve(crv.CurveGeometry, Color.White, 4);
                    }
                }

            }




            /// <summary>
            /// Chooses a group for a point: groups with custom base-curve picks are dropped first
            /// when asked; a single remaining group wins outright; otherwise the groups whose Box
            /// contains the point compete, or all groups when none does, and the one with the box
            /// centre nearest the point wins.
            /// </summary>
            public static CurveObjectsGroup IdentifyPickedGroup(List<CurveObjectsGroup> CurvesObjGroups, Point3d PickedPoint, bool IgnoreGroupsWithCustomCurvesSelection)
            {

                if (CurvesObjGroups == null || CurvesObjGroups.Count == 0)
                {
                    return null;
                }

                // drop groups with custom boder curves selection if asked
                var CurvesObjGroups2 = new List<CurveObjectsGroup>();
                
                // The filtered set is a new list; without the filter the input list itself is
                // used.
                if (IgnoreGroupsWithCustomCurvesSelection)
                {
                    foreach (CurveObjectsGroup CurveObj in CurvesObjGroups)
                    {
                        if (CurveObj.CustomBaseCurveIndexList == null || CurveObj.CustomBaseCurveIndexList.Count == 0)
                        {
                            CurvesObjGroups2.Add(CurveObj);
                        }
                    }
                }
                else
                {
                    CurvesObjGroups2 = CurvesObjGroups;
                }

                // If the filter removed every group, nothing can be picked.
                if (CurvesObjGroups2 == null || CurvesObjGroups2.Count == 0)
                {
                    return null;
                }

                CurveObjectsGroup NearestCOG = null;

                // if only one => no choice...
                if (CurvesObjGroups2.Count == 1)
                {
                    NearestCOG = CurvesObjGroups2[0];
                }
                // else a bit tricky - strategy is picking a group that is really close to the pick point
                else
                {
                    var PtIncludedBoxList = new List<CurveObjectsGroup>();

                    // test for each group box if the PickedPoint is contained inside it
                    foreach (CurveObjectsGroup ListI in CurvesObjGroups2)
                    {
                        var MyBox = ListI.Box;
                        // Contains with strict set to false also accepts points on the box
                        // boundary.
                        if (MyBox.Contains(PickedPoint, false))
                        {
                            PtIncludedBoxList.Add(ListI);
                        }
                    }

                    switch (PtIncludedBoxList.Count)
                    {
                        case 0:
                            {
                                // no group include the pick point -> look for nearest box to the pick point
                                var MyBox = CurvesObjGroups2[0].Box;
                                var center = MyBox.Center;
                                // first test compare with first group
                                double Dist2 = center.DistanceTo(PickedPoint);
                                NearestCOG = CurvesObjGroups2[0];

                                // then compare to the rest of the groups and keep the nearest
                                for (int i = 1; i < CurvesObjGroups2.Count; i++)
                                {
                                    MyBox = CurvesObjGroups2[i].Box;
                                    center = MyBox.Center;
                                    // Because the comparison is <=, a later group at the same
                                    // centre distance replaces an earlier one: with centres 40, 30
                                    // and 30 away, the third group is chosen.
                                    if (center.DistanceTo(PickedPoint) <= Dist2)
                                    {
                                        NearestCOG = CurvesObjGroups2[i];
                                        MyBox = CurvesObjGroups2[i].Box;
                                        center = MyBox.Center;
                                        Dist2 = center.DistanceTo(PickedPoint);
                                    }
                                }

                                break;
                            }

                        case 1:
                            {
                                // only one group includes the pick point -> easy...
                                NearestCOG = PtIncludedBoxList[0];
                                break;
                            }

                        // Several boxes contain the point, as with nested or overlapping parts;
                        // the nearest-centre rule is applied among those only, so a box containing
                        // the point beats a nearer box that does not.
                        default:
                            {
                                // multiple groups overlap on the pick point; we choose the one for which the pick and the box center are the nearest
                                var MyBox = PtIncludedBoxList[0].Box;
                                var center = MyBox.Center;
                                double Dist2 = center.DistanceTo(PickedPoint);
                                NearestCOG = PtIncludedBoxList[0];
                                for (int i = 1; i < PtIncludedBoxList.Count; i++)
                                {
                                    MyBox = PtIncludedBoxList[i].Box;
                                    center = MyBox.Center;
                                    if (center.DistanceTo(PickedPoint) <= Dist2)
                                    {
                                        NearestCOG = PtIncludedBoxList[i];
                                        MyBox = PtIncludedBoxList[i].Box;
                                        center = MyBox.Center;
                                        Dist2 = center.DistanceTo(PickedPoint);
                                    }
                                }

                                break;
                            }
                    }
                }

                return NearestCOG;

            }


        } // end of Class
    }
}
