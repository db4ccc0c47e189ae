/*
 * Runs an interactive Rhino command that labels curves with a text value taken from each curve's
 * user text, name or layer name, then adds those labels to the document as text or leaders.
 * RunTkCommand shows options in a loop while selection events restart a short timer. When the
 * timer settles, PreviewTimerTick hands the selected curves to the shared DrawUserTextsPreview,
 * and after the loop the annotations it holds are committed. The static CreateAnnotationInfo
 * overloads place each label: they slide text along the curve on one side and then the other via
 * GetTextOnCurve, and fall back to a leader when every position collides. TextHasIntersections is
 * the shared collision test against given curves and already placed annotations. Event handlers
 * are attached at the start of a run and detached on both the cancel and the success path.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Text;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using DrawUserTexts.My.Resources;
using DrawUserTexts.SelteRen;

namespace DrawUserTexts.DrawUserTexts
{
    public class WS2D_DrawUserTextsCommand : SelteRenCommand
    {
        /// <summary>
        /// Preview shared between the command loop and the timer: the loop writes display settings
        /// into it, the timer writes the selected curves, and the commit step after the loop reads
        /// its CreatedAnnotationsInfos.
        /// </summary>
        private DrawUserTextsPreview AddRefPreview;

        /// <summary>
        /// Debounce timer for selection changes; the preview is rebuilt only after five ticks pass
        /// without a new restart.
        /// </summary>
        private System.Windows.Forms.Timer PreviewTimer;
        /// <summary>
        /// Ticks counted since the last restart; reset to zero by RefreshPreview and after each
        /// rebuild.
        /// </summary>
        private int TimerTicks;

        protected override string CommandContextHelpUrl
        {
            get
            {
                return "https://wiki.example/doku.php?id=start:plugins:drawusertexts:drawusertexts-usermanual#drawusertexts";
            }
        }

        public override string EnglishName
        {
            get
            {
                return "DrawUserTexts";
            }
        }

        public WS2D_DrawUserTextsCommand()
        {
            AddRefPreview = new DrawUserTextsPreview();

            PreviewTimer = new System.Windows.Forms.Timer();
            // At 100 ms per tick and a five-tick threshold in PreviewTimerTick, the preview
            // updates about half a second after the last selection or option change.
            PreviewTimer.Interval = 100;
            TimerTicks = 0;
        }

        /// <summary>
        /// Returns Failure when the get is cancelled, after removing the handlers and clearing the
        /// preview. Returns Success after saving settings and adding each computed label whose text
        /// is not the fallback value. The option loop repeats until a result other than an option
        /// click arrives.
        /// </summary>
        protected override Result RunTkCommand(RhinoDoc doc, RunMode mode)
        {
            // Creating a list of all User Text Keys that occur on an curve object in the document
            var ExistingUserTextKeys = new List<string>();
            // Keys come from curve objects only and are deduplicated, so the attribute list box
            // shows each key once.
            foreach (RhinoObject RhinoObj in doc.Objects.FindByObjectType(ObjectType.Curve))
            {
                foreach (var UserTextKey in RhinoFunctions.GetUserStrings(RhinoObj))
                {
                    if (!ExistingUserTextKeys.Contains(UserTextKey))
                        ExistingUserTextKeys.Add(UserTextKey);
                }
            }
            // Adding special attributes that are not Object User Text but can still be used to create dimensions
            ExistingUserTextKeys.Add("#ObjectName");
            // This key and the one before are matched literally in CreateAnnotationInfo, which
            // then reads the object name or layer name instead of a user string.
            ExistingUserTextKeys.Add("#ObjectLayerName");

            AddRefPreview.Enabled = true;

            // These handlers only restart the debounce timer; the curve list is rebuilt later in
            // PreviewTimerTick, so a burst of selection events causes one rebuild.
            RhinoDoc.SelectObjects += this.RefreshPreview;
            RhinoDoc.DeselectObjects += this.RefreshPreview;
            RhinoDoc.DeselectAllObjects += this.RefreshPreview;
            this.PreviewTimer.Tick += this.PreviewTimerTick;

            int RhinoLocaleID = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier;
            var local = new System.Globalization.CultureInfo(RhinoLocaleID);

            // Settings use fixed keys with defaults Reference, 60, Arial and true; the same keys
            // are written back after a successful run, so renaming a key drops the stored value.
            var Attribute = this.PlugIn.Settings.GetString("WS2D_AddRef_Attribute", "Reference");
            AddRefPreview.AttributeKey = Attribute;

            var TextHeight = PlugIn.Settings.GetDouble("WS2D_AddRef_TextHeight", 60);
            AddRefPreview.TextHeight = TextHeight;

            var FontName = PlugIn.Settings.GetString("WS2D_AddRef_FontName", "Arial");
            AddRefPreview.FontName = FontName;

            var UseCurveLayer = PlugIn.Settings.GetBool("WS2D_AddRef_UseCurveLayer", true);
            AddRefPreview.UseCurveLayer = UseCurveLayer;

            // Curves only, with sub-object picks allowed.
            var gc = new GetObject { GeometryFilter = ObjectType.Curve, SubObjectSelect = true };
            gc.AcceptUndo(false);
            // Accepting nothing lets Enter with no new pick end the loop without cancelling.
            gc.AcceptNothing(true);
            // Keeping the selection on entry and on exit means the objects the preview reads from
            // the document stay selected while options are changed.
            gc.EnableClearObjectsOnEntry(false);
            gc.EnableUnselectObjectsOnExit(false);
            gc.DeselectAllBeforePostSelect = false;
            gc.EnablePreSelect(false, true);
            gc.EnablePostSelect(true);
            gc.SetCommandPrompt(Resources.STD_SelectCurves);

            // The output layer starts as the current layer and only matters while UseCurveLayer is
            // off.
            int OutputLayerIndex = doc.Layers.CurrentLayerIndex;
            AddRefPreview.LayerIndex = OutputLayerIndex;

            // Starts the debounce right away so the preview picks up curves that are already
            // selected.
            RefreshPreview("RunCommand()", null);

            while (true)
            {
                // Options are rebuilt on each round so their labels show the current values after
                // a dialog has changed them.
                gc.ClearCommandOptions();

                // Option Attribute
                var optEnumAttribute = gc.AddOption(Resources.STD_Attribute, Attribute);

                // Option TextHeight
                var optDblTextHeight = new OptionDouble(TextHeight, 1, 500);
                // The option itself limits the text height to the range 1 to 500.
                gc.AddOptionDouble(Resources.STD_TextHeight, ref optDblTextHeight);

                // Option FontName
                var optListFontName = gc.AddOption(Resources.STD_FontName, FontName);

                // Option UseCurveLayer
                var optBoolUseCurveLayer = new OptionToggle(UseCurveLayer, Resources.STD_No, Resources.STD_Yes);
                gc.AddOptionToggle(Resources.AddRef_UseCurveLayer, ref optBoolUseCurveLayer);

                // Stays -1 when the Layer option is not shown, so the comparison further down
                // cannot match it; the option is only added when curves' own layers are not used
                // and a layer index is known.
                int optEnumOutputLayer = -1;
                if (UseCurveLayer == false & OutputLayerIndex > -1)
                {
                    optEnumOutputLayer = gc.AddOption("Layer", doc.Layers.FindIndex(OutputLayerIndex).Name);
                }

                gc.SetDefaultString("Enter");
                // Asks for at least one curve with no upper limit; any result other than a clicked
                // option, such as picked curves or Enter, leaves the loop below.
                GetResult get_rc = gc.GetMultiple(1, 0);

                // If the command did not succeed, clean up and return failure.
                if (gc.CommandResult() != Result.Success)
                {
                    AddRefPreview.Enabled = false;
                    AddRefPreview.InputCurveObjects = null;

                    Rhino.RhinoDoc.SelectObjects -= this.RefreshPreview;
                    Rhino.RhinoDoc.DeselectObjects -= this.RefreshPreview;
                    Rhino.RhinoDoc.DeselectAllObjects -= this.RefreshPreview;
                    this.PreviewTimer.Tick -= this.PreviewTimerTick;
                    // Stopping the timer here keeps a pending tick from refilling the preview
                    // after the cancel.
                    this.PreviewTimer.Stop();

                    doc.Views.Redraw();

                    return Result.Failure;
                }

                if (get_rc != GetResult.Option)
                    break;

                // The numeric and toggle options change in place without a dialog, so they are
                // read back on every option round, whichever option was clicked.
                TextHeight = optDblTextHeight.CurrentValue;
                AddRefPreview.TextHeight = TextHeight;

                UseCurveLayer = optBoolUseCurveLayer.CurrentValue;
                AddRefPreview.UseCurveLayer = UseCurveLayer;

                if (gc.OptionIndex() == optEnumAttribute)
                {
                    // A cancelled list box returns null, so the ?? keeps the previous attribute.
                    Attribute = Dialogs.ShowListBox(Resources.AddRef_ExistingAttributes, Resources.AddRef_SelectAttribute, ExistingUserTextKeys, Attribute) as string ?? Attribute;
                    AddRefPreview.AttributeKey = Attribute;
                }

                else if (gc.OptionIndex() == optListFontName)
                {
                    // Installed font families are listed afresh each time the option is clicked,
                    // and the collection is disposed once its names are copied.
                    var AllFonts = new List<string>();
                    var installed_fonts = new InstalledFontCollection();
                    Array.ForEach(installed_fonts.Families, (fontfamily) => AllFonts.Add(fontfamily.Name));
                    installed_fonts.Dispose();

                    FontName = Dialogs.ShowListBox("Font Name", "Select a Font", AllFonts) as string ?? FontName;
                    AddRefPreview.FontName = FontName;
                }


                else if (gc.OptionIndex() == optEnumOutputLayer)
                {
                    var PickLayerMsg = "Pick OutPut Layer";
                    var showhidden = true;
                    var showdeleted = false;
                    var allowNone = true;
                    // allowNone lets the dialog return a negative index; the preview then falls
                    // back to the current layer, while OutputLayerIndex stays negative, so the
                    // Layer option is not offered on later rounds.
                    Dialogs.ShowSelectLayerDialog(ref OutputLayerIndex, PickLayerMsg, showhidden, showdeleted, ref allowNone);
                    if (OutputLayerIndex >= 0)
                    {
                        AddRefPreview.LayerIndex = OutputLayerIndex;
                    }
                    else
                        AddRefPreview.LayerIndex = doc.Layers.CurrentLayerIndex;

                }
                // Any option change restarts the debounce, so the preview is recomputed with the
                // new settings shortly afterwards.
                RefreshPreview("RunCommand()", null);
            }

            // A selection change that the timer has not applied yet is applied before the labels are added.
            if (this.PreviewTimer.Enabled)
            {
                // Setting the counter to five makes the direct call below cross the threshold at
                // once (it becomes six), so the preview holds the final selection before its
                // annotations are read.
                this.TimerTicks = 5;
                this.PreviewTimerTick(null, EventArgs.Empty);
            }

            // Loop ends ->
            // Commit selected settings to registry
            PlugIn.Settings.SetString("WS2D_AddRef_Attribute", Attribute);
            PlugIn.Settings.SetDouble("WS2D_AddRef_TextHeight", TextHeight);
            PlugIn.Settings.SetString("WS2D_AddRef_FontName", FontName);
            PlugIn.Settings.SetBool("WS2D_AddRef_UseCurveLayer", UseCurveLayer);

            // Labels flagged as using the fallback value are skipped; plain labels are added as
            // text, and leader labels are rebuilt below.
            if (!(AddRefPreview.CreatedAnnotationsInfos is null))
            {
                foreach (var item in AddRefPreview.CreatedAnnotationsInfos)
                {
                    if (!(item.IsTextUsingFallBackValue))
                    {
                        if (item.IsLeader == false)
                            doc.Objects.AddText(item.TextEntity, item.Attributes);
                        else
                        {
                            // The leader lies on world XY, takes its points from LeaderPath2D, and
                            // copies its style and text from the computed text entity.
                            var Leader = new Rhino.Geometry.Leader()
                            {
                                DimensionStyleId = item.TextEntity.DimensionStyleId,
                                PlainText = item.TextEntity.PlainText,
                                Plane = Rhino.Geometry.Plane.WorldXY,
                                Points2D = item.LeaderPath2D.ToArray()
                            };
                            doc.Objects.AddLeader(Leader, item.Attributes);
                        }
                    }
                }
            }

            // Clearing the inputs and disabling the preview end its drawing; the redraw below
            // refreshes the views without it.
            AddRefPreview.InputCurveObjects = null;
            AddRefPreview.Enabled = false;

            RhinoDoc.SelectObjects -= this.RefreshPreview;
            RhinoDoc.DeselectObjects -= this.RefreshPreview;
            RhinoDoc.DeselectAllObjects -= this.RefreshPreview;
            this.PreviewTimer.Tick -= this.PreviewTimerTick;
            doc.Views.Redraw();

            return Result.Success;
        }

        /// <summary>
        /// Resolves the label text for a curve object and delegates placement to the geometric
        /// overload using the object's longest segment. "#ObjectName" gives the object name, and
        /// "#ObjectLayerName" gives the layer name, returning null when the layer is missing or
        /// unnamed. An empty or null key returns null, and any other key is read as user text.
        /// Passing a duplicate of the attributes keeps the group removal in the overload off the
        /// object's own attributes.
        /// </summary>
        public static AnnotationInfo CreateAnnotationInfo(CurveObject CrvObj, double TextHeight, string FontName, [Optional, DefaultParameterValue(null)]  List<Curve> CurvesToIntersect, [Optional, DefaultParameterValue(null)]  List<Curve> CurvesToIgnore, [Optional, DefaultParameterValue(null)] ref List<AnnotationInfo> ExistingAnnotations, string AttributeKey = null, string MissingTextFallbackValue = "")
        {
            var doc = CrvObj.Document;
            var Text = "";

            if (AttributeKey == "#ObjectName")
                Text = CrvObj.Name;
            else if (AttributeKey == "#ObjectLayerName")
            {
                var layer = doc.Layers.FindIndex(CrvObj.Attributes.LayerIndex);
                if (layer is not null && layer.HasName)
                    Text = layer.Name;
                else
                    return null;
            }
            else if (string.IsNullOrEmpty(AttributeKey))
                return null;
            else
                Text = RhinoFunctions.GetUserString(CrvObj, AttributeKey);

            // If your curve has kinks in the leader will be created at the wrong portion so we will use t he longest segemnt ad the ref

            Curve[] split_crvs = CrvObj.CurveGeometry.DuplicateSegments();
            // Strict greater-than keeps the first of several equally long segments; for segment
            // lengths 10, 30, 30 the first 30 is used.
            double crv_length = 0;
            Curve crv_longest = null;
            foreach (var crv in split_crvs)
            {
                if (crv.GetLength() > crv_length)
                {
                    crv_longest = crv;
                    crv_length = crv.GetLength();
                }
            }

            // With no segments, or only zero-length ones, the whole curve is used.
            if (crv_longest is null)
                crv_longest = CrvObj.CurveGeometry;

            var AnnotationInfo = CreateAnnotationInfo(doc, crv_longest, CrvObj.Attributes.Duplicate(), Text, TextHeight, FontName, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations, MissingTextFallbackValue);

            return AnnotationInfo;
        }

        /// <summary>
        /// Places one label for a curve and returns its AnnotationInfo. Returns null when the curve
        /// is null or when both Text and the fallback value are empty. Positions are tried in
        /// order: centred beside the curve middle, then sliding along it in alternating steps, then
        /// the same on the opposite side, then a leader. The result is marked IsLeader when a
        /// leader was needed and UnsolvedIntersection when no leader position was free either.
        /// </summary>
        public static AnnotationInfo CreateAnnotationInfo(RhinoDoc doc, Curve crv, ObjectAttributes attr, string Text, double TextHeight, string FontName, [Optional, DefaultParameterValue(null)]  List<Curve> CurvesToIntersect, [Optional, DefaultParameterValue(null)]  List<Curve> CurvesToIgnore, [Optional, DefaultParameterValue(null)] ref List<AnnotationInfo> ExistingAnnotations, string MissingTextFallbackValue = "")
        {
            if (crv is null)
                return null;

            var AttributeValue = Text;
            if (string.IsNullOrEmpty(Text))
            {
                if (string.IsNullOrEmpty(MissingTextFallbackValue))
                    return null;
                else
                    AttributeValue = MissingTextFallbackValue;
            }

            bool IsIntersecting = false;

            // Group membership is stripped so committed labels join no group of the source object.
            attr.RemoveFromAllGroups();

            // define reference dimension style
            var DimStyle = new DimensionStyle()
            {
                TextHeight = TextHeight,
                TextHorizontalAlignment = TextHorizontalAlignment.Center,
                TextVerticalAlignment = TextVerticalAlignment.BottomOfBoundingBox,
                DimensionScale = 1d,
                LeaderArrowType = DimensionStyle.ArrowType.SolidTriangle,
                LeaderArrowLength = TextHeight,
                Font = new Font(FontName)
            };

            // Reuses an existing style whose name starts with RefDimStyle and whose height,
            // alignments, scale, arrow and font face all match; when several match, the last one
            // found wins. Face names are compared case-sensitively.
            var DimensionStyleNeedsCreating = true;
            DimensionStyle ExistingMatchingDimesionStyle = null;

            foreach (var ExistingDimStyle in doc.DimStyles)
            {
                if (ExistingDimStyle.Name is not null && ExistingDimStyle.Name.StartsWith("RefDimStyle") && ExistingDimStyle.TextHeight == DimStyle.TextHeight &&
                    ExistingDimStyle.TextHorizontalAlignment == DimStyle.TextHorizontalAlignment && ExistingDimStyle.TextVerticalAlignment == DimStyle.TextVerticalAlignment && ExistingDimStyle.DimensionScale == DimStyle.DimensionScale && ExistingDimStyle.LeaderArrowType == DimStyle.LeaderArrowType && ExistingDimStyle.LeaderArrowLength == DimStyle.LeaderArrowLength && Operators.CompareString(ExistingDimStyle.Font.FaceName, DimStyle.Font.FaceName, false) == 0)
                {
                    DimensionStyleNeedsCreating = false;
                    ExistingMatchingDimesionStyle = ExistingDimStyle;
                }
            }

            if (DimensionStyleNeedsCreating == true)
            {
                // Picks the lowest free suffix; with RefDimStyle_0 and RefDimStyle_1 present, the
                // new style is named RefDimStyle_2.
                var i = 0;
                while (!(doc.DimStyles.FindName("RefDimStyle_" + i.ToString()) is null))
                    i += 1;
                DimStyle.Name = "RefDimStyle_" + i.ToString();
                ExistingMatchingDimesionStyle = doc.DimStyles.FindIndex(doc.DimStyles.Add(DimStyle, false));
            }

            // get the minimal text box as starting point

            double TextHeightReal = GetTextOnCurve(crv.Domain.Mid, doc, crv, AttributeValue, ExistingMatchingDimesionStyle.Id, attr, false).TextBoxHeight;

            // The first call only measures the real text box height at the curve middle; this call
            // places the text with that height, so its offset from the curve fits the rendered
            // text.
            var AnnotationInfo = GetTextOnCurve(crv.Domain.Mid, doc, crv, AttributeValue, ExistingMatchingDimesionStyle.Id, attr, false, TextHeightReal);

            // Text wider than the whole curve skips both sliding searches and goes straight to a
            // leader.
            if (!AnnotationInfo.IsLongerThanCurve)
            {
                IsIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);

                // check for free space aterwards and place in between pieces

                var TestedDistance = 0d;
                while (IsIntersecting)
                {
                    // The step is a quarter of the text width converted into curve parameter. With
                    // width 40, length 200 and domain 0 to 1, the step is 0.05, so trials run at
                    // 0.55, 0.45, 0.60, 0.40 and so on until either side passes a domain end.
                    TestedDistance = TestedDistance + AnnotationInfo.TextBoxWidth/ 4d / crv.GetLength() * crv.Domain.Length;
                    AnnotationInfo = GetTextOnCurve(crv.Domain.Mid + TestedDistance, doc, crv, AttributeValue, ExistingMatchingDimesionStyle.Id, attr, false, TextHeightReal);
                    IsIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);
                    if (IsIntersecting)
                    {
                        AnnotationInfo = GetTextOnCurve(crv.Domain.Mid - TestedDistance, doc, crv, AttributeValue, ExistingMatchingDimesionStyle.Id, attr, false, TextHeightReal);
                        IsIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);
                    }

                    if (crv.Domain.Mid + TestedDistance > crv.Domain.Max || crv.Domain.Mid - TestedDistance < crv.Domain.Min)
                        break;
                }

                // If every position on the first side collides, the text is flipped to the other
                // side of the curve at the middle.
                if (IsIntersecting)
                {
                    AnnotationInfo = GetTextOnCurve(crv.Domain.Mid, doc, crv, AttributeValue, ExistingMatchingDimesionStyle.Id, attr, true, TextHeightReal);
                    IsIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);
                }

                // Starting one step below zero makes the first pass of the loop test zero offset;
                // the search then widens the same way as on the first side.
                TestedDistance = -(AnnotationInfo.TextBoxWidth / 4d / crv.GetLength() * crv.Domain.Length);
                while (IsIntersecting)
                {
                    // The step is turned from length into curve parameter, as in the first search.
                    TestedDistance += AnnotationInfo.TextBoxWidth / 4d / crv.GetLength() * crv.Domain.Length;
                    AnnotationInfo = GetTextOnCurve(crv.Domain.Mid + TestedDistance, doc, crv, AttributeValue, ExistingMatchingDimesionStyle.Id, attr, true, TextHeightReal);
                    IsIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);
                    if (IsIntersecting)
                    {
                        AnnotationInfo = GetTextOnCurve(crv.Domain.Mid - TestedDistance, doc, crv, AttributeValue, ExistingMatchingDimesionStyle.Id, attr, true, TextHeightReal);
                        IsIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);
                    }

                    if (crv.Domain.Mid + TestedDistance > crv.Domain.Max || crv.Domain.Mid - TestedDistance < crv.Domain.Min)
                        break;
                }
            }

            // Placed without a leader. The fallback flag is set whenever the shown value equals
            // the fallback string, including when the real text happens to equal it.
            if (IsIntersecting == false && AnnotationInfo.IsLongerThanCurve == false)
            {
                if (Operators.CompareString(AttributeValue, MissingTextFallbackValue, false) == 0)
                    AnnotationInfo.IsTextUsingFallBackValue = true;
                return AnnotationInfo;
            }

            // From here on the label is a leader, whichever position is found.
            AnnotationInfo.IsLeader = true;
            AnnotationInfo.Attributes = attr;

            // create leader

            var DistanceToCurve = 4d * TextHeight; // a little to the right side of the curve mid
            // Elbows start four text heights from the curve and the horizontal tail is 2.5 text
            // heights long; with TextHeight 60 these are 240 and 150.
            var TextLineSpace = 2.5d * TextHeight;
            var LL_SideVecList = new List<Vector2d>();
            // Elbow offsets are eleven 45-degree steps, eleven steeper ones with half the X,
            // eleven flatter ones with half the Y, and two extremes, 35 in all. With height 60 the
            // first is (240, 240), the last diagonal is (840, 840), and the extremes are (840,
            // 210) and (210, 840).
            for (var i = 0; i <= 10; i++)
                LL_SideVecList.Add(new Vector2d(DistanceToCurve + i * TextHeight, DistanceToCurve + i * TextHeight));
            for (var i = 0; i <= 10; i++)
                LL_SideVecList.Add(new Vector2d((DistanceToCurve + i * TextHeight) / 2d, DistanceToCurve + i * TextHeight));
            for (var i = 0; i <= 10; i++)
                LL_SideVecList.Add(new Vector2d(DistanceToCurve + i * TextHeight, (DistanceToCurve + i * TextHeight) / 2d));
            LL_SideVecList.Add(new Vector2d(DistanceToCurve + 10d * TextHeight, (DistanceToCurve + 10d * TextHeight) / 4d));
            LL_SideVecList.Add(new Vector2d((DistanceToCurve + 10d * TextHeight) / 4d, DistanceToCurve + 10d * TextHeight));

            // Leader start points on the curve are the middle parameter first, then 30, 70, 10 and
            // 90 percent of its length, so points near the middle are tried before points near the
            // ends.
            var LL_PointList = new List<Point3d> { crv.PointAt(crv.Domain.Mid), crv.PointAtNormalizedLength(0.3d), crv.PointAtNormalizedLength(0.7d), crv.PointAtNormalizedLength(0.1d), crv.PointAtNormalizedLength(0.9d) };
            var LL_Points = new List<Point3d>() { };

            var IsLeaderIntersecting = true;

            // For each offset and each start point four quadrants are tried: right-up, left-up,
            // right-down and left-down. That gives up to 700 candidates, and the first one without
            // a collision is returned.
            foreach (var LL_Vec in LL_SideVecList)
            {
                // since theres no intersection we can keep that leader
                // Or We Try this for every side of the dimension line as it can also happen that the first pionts fails as a start point for the leader but the seconds works

                foreach (var LL_P_Base in LL_PointList)
                {
                    var ActualLLTextBasePlane = Plane.WorldXY;
                    var LL_P = LL_P_Base;

                    // RIGHT

                    LL_Points.Clear();
                    // The path runs from the curve point to the elbow at the offset, then
                    // horizontally outward by the tail length; the text sits at the tail end.
                    LL_Points.Add(new Point3d(LL_P.X, LL_P.Y, 0));
                    LL_Points.Add(new Point3d(LL_P.X + LL_Vec.X, LL_P.Y + LL_Vec.Y, 0d));
                    LL_Points.Add(new Point3d(LL_P.X + LL_Vec.X + TextLineSpace, LL_P.Y + LL_Vec.Y, 0d));
                    AnnotationInfo.LeaderPath3D = LL_Points;

                    ActualLLTextBasePlane.Origin = AnnotationInfo.LeaderPath3D[2];
                    AnnotationInfo.TextLeftStartPlane = ActualLLTextBasePlane;

                    // The style centres text horizontally, so the origin moves half a text width
                    // past the tail end, while the left-edge plane was taken at the tail end
                    // itself.
                    ActualLLTextBasePlane.OriginX = ActualLLTextBasePlane.OriginX + AnnotationInfo.TextBoxWidth / 2d;
                    AnnotationInfo.TextEntity = TextEntity.Create(AttributeValue, ActualLLTextBasePlane, ExistingMatchingDimesionStyle, false, 0d, 0d);

                    IsLeaderIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);

                    if (IsLeaderIntersecting == false)
                    {
                        if (Operators.CompareString(AttributeValue, MissingTextFallbackValue, false) == 0)
                            AnnotationInfo.IsTextUsingFallBackValue = true;
                        return AnnotationInfo;
                    }

                    // Left

                    LL_Points.Clear();
                    LL_Points.Add(new Point3d(LL_P.X, LL_P.Y, 0));
                    LL_Points.Add(new Point3d(LL_P.X - LL_Vec.X, LL_P.Y + LL_Vec.Y, 0d));
                    LL_Points.Add(new Point3d(LL_P.X - LL_Vec.X - TextLineSpace, LL_P.Y + LL_Vec.Y, 0d));
                    AnnotationInfo.LeaderPath3D = LL_Points;

                    ActualLLTextBasePlane.Origin = AnnotationInfo.LeaderPath3D[2];
                    // On the left side the origin moves half a width left of the tail end and the
                    // left-edge plane a further half width, so the text ends at the tail.
                    ActualLLTextBasePlane.OriginX = ActualLLTextBasePlane.OriginX - AnnotationInfo.TextBoxWidth / 2d;
                    AnnotationInfo.TextEntity = TextEntity.Create(AttributeValue, ActualLLTextBasePlane, ExistingMatchingDimesionStyle, false, 0d, 0d);
                    ActualLLTextBasePlane.OriginX = ActualLLTextBasePlane.OriginX - AnnotationInfo.TextBoxWidth / 2d;
                    AnnotationInfo.TextLeftStartPlane = ActualLLTextBasePlane;

                    IsLeaderIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);

                    if (IsLeaderIntersecting == false)
                    {
                        if (Operators.CompareString(AttributeValue, MissingTextFallbackValue, false) == 0)
                            AnnotationInfo.IsTextUsingFallBackValue = true;
                        return AnnotationInfo;
                    }

                    // RIGHT BOTTOM

                    LL_Points.Clear();
                    LL_Points.Add(new Point3d(LL_P.X, LL_P.Y, 0));
                    LL_Points.Add(new Point3d(LL_P.X + LL_Vec.X, LL_P.Y - LL_Vec.Y, 0d));
                    LL_Points.Add(new Point3d(LL_P.X + LL_Vec.X + TextLineSpace, LL_P.Y - LL_Vec.Y, 0d));
                    AnnotationInfo.LeaderPath3D = LL_Points;

                    ActualLLTextBasePlane.Origin = AnnotationInfo.LeaderPath3D[2];
                    AnnotationInfo.TextLeftStartPlane = ActualLLTextBasePlane;
                    ActualLLTextBasePlane.OriginX = ActualLLTextBasePlane.OriginX + AnnotationInfo.TextBoxWidth / 2d;
                    AnnotationInfo.TextEntity = TextEntity.Create(AttributeValue, ActualLLTextBasePlane, ExistingMatchingDimesionStyle, false, 0d, 0d);

                    IsLeaderIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);

                    if (IsLeaderIntersecting == false)
                    {
                        if (Operators.CompareString(AttributeValue, MissingTextFallbackValue, false) == 0)
                            AnnotationInfo.IsTextUsingFallBackValue = true;
                        return AnnotationInfo;
                    }

                    // LEFT BOTTOM

                    LL_Points.Clear();
                    LL_Points.Add(new Point3d(LL_P.X, LL_P.Y, 0));
                    LL_Points.Add(new Point3d(LL_P.X - LL_Vec.X, LL_P.Y - LL_Vec.Y, 0d));
                    LL_Points.Add(new Point3d(LL_P.X - LL_Vec.X - TextLineSpace, LL_P.Y - LL_Vec.Y, 0d));
                    AnnotationInfo.LeaderPath3D = LL_Points;

                    ActualLLTextBasePlane.Origin = AnnotationInfo.LeaderPath3D[2];
                    ActualLLTextBasePlane.OriginX = ActualLLTextBasePlane.OriginX - AnnotationInfo.TextBoxWidth / 2d;
                    AnnotationInfo.TextEntity = TextEntity.Create(AttributeValue, ActualLLTextBasePlane, ExistingMatchingDimesionStyle, false, 0d, 0d);
                    ActualLLTextBasePlane.OriginX = ActualLLTextBasePlane.OriginX - AnnotationInfo.TextBoxWidth / 2d;
                    AnnotationInfo.TextLeftStartPlane = ActualLLTextBasePlane;

                    IsLeaderIntersecting = TextHasIntersections(doc, ref AnnotationInfo, CurvesToIntersect, CurvesToIgnore, ref ExistingAnnotations);

                    if (IsLeaderIntersecting == false)
                    {
                        if (Operators.CompareString(AttributeValue, MissingTextFallbackValue, false) == 0)
                            AnnotationInfo.IsTextUsingFallBackValue = true;
                        return AnnotationInfo;
                    }
                }
            }

            // if no free space leader
            AnnotationInfo.UnsolvedIntersection = IsLeaderIntersecting;
            // Reaching this point means every candidate collided, so the info holds the last tried
            // left-bottom position and UnsolvedIntersection is true.
            if (Operators.CompareString(AttributeValue, MissingTextFallbackValue, false) == 0)
                AnnotationInfo.IsTextUsingFallBackValue = true;
            return AnnotationInfo;
        }

        /// <summary>
        /// Builds a text entity at parameter t, offset sideways from the curve and aligned to its
        /// flattened tangent. It fills an AnnotationInfo with the entity's box, outline curve and
        /// left-edge plane, and records whether the text is wider than the whole curve. A
        /// RealTextHeight below the style height, including the default zero, is raised to the
        /// style height.
        /// </summary>
        public static AnnotationInfo GetTextOnCurve(double t, RhinoDoc doc, Curve crv, string Text, Guid DimStyleID, ObjectAttributes attr, bool ReverseTextSide, double RealTextHeight = 0d)
        {
            var InfoText = new AnnotationInfo();

            var DimStyle = doc.DimStyles.FindId(DimStyleID);

            double RealTextHeightWithSpacing = RealTextHeight;

            if (RealTextHeightWithSpacing <= 0d || RealTextHeightWithSpacing < DimStyle.TextHeight)
                RealTextHeightWithSpacing = DimStyle.TextHeight;

            // With height 60 the gap is 15, so the text plane sits 15 + 30 = 45 units from the
            // curve.
            double DistanceToRead = RealTextHeightWithSpacing / 4d; // Asuming text spacing to be 1/4 of text height

            var tangent = crv.TangentAt(t);
            tangent.Z = 0d; // reset Z so the text will be created horizontally

            // try the direction that is in negative x direction so we have a higher proability of being horizontal or in Left To Right direction
            if (Math.Abs(Vector3d.VectorAngle(tangent, Vector3d.XAxis)) > Math.PI / 2d || Math.Abs(Vector3d.VectorAngle(tangent, Vector3d.YAxis)) < Math.PI / 180d * 2d)
                tangent.Reverse();

            // After the flip above, a tangent pointing left such as (-1, 0.2), about 169 degrees
            // from X, becomes (1, -0.2), and one within 2 degrees of +Y is turned to point down.
            // The y axis is the tangent turned 90 degrees counterclockwise, so the text normally
            // sits on that side.
            var yaxis = tangent;
            yaxis.Rotate(Math.PI / 2d, Vector3d.ZAxis);

            yaxis.Unitize();
            yaxis = yaxis * (DistanceToRead + RealTextHeightWithSpacing / 2d);

            var AnchorPoint = crv.PointAt(t);
            AnchorPoint.Z = 0d;

            TextEntity te;

            // ReverseTextSide moves the anchor the same distance to the opposite side of the
            // curve.
            if (ReverseTextSide)
            {
                var ReversedVec = yaxis;
                ReversedVec.Reverse();
                AnchorPoint.Transform(Rhino.Geometry.Transform.Translation(ReversedVec));
            }
            else
            {
                AnchorPoint.Transform(Rhino.Geometry.Transform.Translation(yaxis));
            }

            te = TextEntity.Create(Text, new Plane(AnchorPoint, tangent, yaxis), DimStyle, false, 0d, 0d);

            InfoText.TextEntity = te;

            InfoText.Box = RhinoFunctions.GetBox(te);
            InfoText.BoundingCurve = RhinoFunctions.GetTextEntityBoundingCurve(ref te);
            // Compares against the full curve length, not against the free space around t.
            InfoText.IsLongerThanCurve = InfoText.TextBoxWidth > crv.GetLength();

            // Moving the plane back along the tangent by half the text width gives the left edge
            // of the centred text.
            var plane = new Plane(te.Plane);
            tangent.Unitize();
            tangent.Reverse();
            tangent = tangent * (InfoText.TextBoxWidth / 2d);
            plane.Translate(tangent);

            InfoText.TextLeftStartPlane = plane;
            InfoText.Attributes = attr;
            return InfoText;
        }

        /// <summary>
        /// Returns true when the candidate's outline crosses any listed curve not in
        /// CurvesToIgnore, or when the candidate or its leader crosses an existing annotation's
        /// outline or leader. The outline is recomputed from the text entity and written back into
        /// the info. A zero tolerance means the document's absolute tolerance.
        /// </summary>
        private static bool TextHasIntersections(RhinoDoc doc, ref AnnotationInfo TestedAnnotationInfo, List<Curve> CurvesToIntersect, [Optional, DefaultParameterValue(null)]  List<Curve> CurvesToIgnore, [Optional, DefaultParameterValue(null)] ref List<AnnotationInfo> ExistingAnnotations, double Tolerance = 0d)
        {
            if (Tolerance == 0d)
                Tolerance = doc.ModelAbsoluteTolerance;

            // With no curves to test, the result is false before existing annotations are looked
            // at, so annotation overlap is only checked when CurvesToIntersect has entries.
            if (CurvesToIntersect is null || CurvesToIntersect.Count == 0)
                return false;

            if (TestedAnnotationInfo.TextEntity is null)
                return false;

            var TestedTextEntity = TestedAnnotationInfo.TextEntity;
            // The helper takes the entity by ref, so both the entity and the new outline are
            // stored back on the tested info.
            var TestedBoundingCurve = RhinoFunctions.GetTextEntityBoundingCurve(ref TestedTextEntity);
            TestedAnnotationInfo.TextEntity = TestedTextEntity;
            TestedAnnotationInfo.BoundingCurve = TestedBoundingCurve;

            // check intersections with curves to test

            foreach (var crvToIntersect in CurvesToIntersect)
            {
                if (!(crvToIntersect is null))
                {
                    if (!(CurvesToIgnore is null))
                    {
                        if (CurvesToIgnore.Contains(crvToIntersect))
                            continue;
                    }

                    // Any intersection event within tolerance, crossing or overlap, counts as a
                    // collision.
                    var MyIntersectionEvents = Rhino.Geometry.Intersect.Intersection.CurveCurve(crvToIntersect, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance);

                    if (MyIntersectionEvents.Count > 0)
                        return true;
                }
            }

            // check intersections with existing annotation
            if (!(ExistingAnnotations is null) && ExistingAnnotations.Count > 0)
            {
                // For each existing annotation the checks run its leader against the tested
                // leader, its leader against the tested outline, outline against outline, then its
                // outline against the tested leader; the first hit returns true.
                foreach (var OtherAnnotation in ExistingAnnotations)
                {
                    if (OtherAnnotation.IsLeader == true && !(OtherAnnotation.LeaderCurves is null) && OtherAnnotation.LeaderCurves.Count > 0)
                    {
                        foreach (var OtherCrv in OtherAnnotation.LeaderCurves)
                        {
                            if (TestedAnnotationInfo.IsLeader == true && !(TestedAnnotationInfo.LeaderCurves is null) && TestedAnnotationInfo.LeaderCurves.Count > 0)
                            {
                                foreach (var LeaderCrv in TestedAnnotationInfo.LeaderCurves)
                                {
                                    var MyIntersectionEvents = Rhino.Geometry.Intersect.Intersection.CurveCurve(OtherCrv, LeaderCrv, Tolerance, Tolerance);
                                    if (MyIntersectionEvents.Count > 0)
                                        return true;
                                }
                            }

                            if (!(TestedAnnotationInfo.BoundingCurve is null))
                            {
                                var MyIntersectionEvents = Rhino.Geometry.Intersect.Intersection.CurveCurve(OtherCrv, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance);
                                if (MyIntersectionEvents.Count > 0)
                                    return true;
                            }
                        }
                    }

                    if (OtherAnnotation.BoundingCurve is null)
                        Interaction.MsgBox("WS2D AddRef Error: TextEntity BoundingboxCurves was undefined", MsgBoxStyle.Exclamation, "Warning");

                    var Intersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(OtherAnnotation.BoundingCurve, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance);
                    if (Intersections.Count > 0)
                        return true;

                    if (TestedAnnotationInfo.IsLeader == true && !(TestedAnnotationInfo.LeaderCurves is null) && TestedAnnotationInfo.LeaderCurves.Count > 0)
                    {
                        foreach (var OtherCrv in TestedAnnotationInfo.LeaderCurves)
                        {
                            var MyIntersectionEvents = Rhino.Geometry.Intersect.Intersection.CurveCurve(OtherAnnotation.BoundingCurve, OtherCrv, Tolerance, Tolerance);
                            if (MyIntersectionEvents.Count > 0)
                                return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Called by the selection events and by the command after option changes. It only resets
        /// the tick count and restarts the timer, so a burst of events leads to one rebuild after
        /// the last one.
        /// </summary>
        public void RefreshPreview(object sender, object e)
        {
            this.PreviewTimer.Stop();
            this.TimerTicks = 0;
            this.PreviewTimer.Start();
        }

        private void PreviewTimerTick(object sender, EventArgs e)
        {
            this.TimerTicks += 1;

            // On the fifth tick the selected curves are read from the active document, passed
            // through RhinoFunctions.SortByXLocation and handed to the preview; the timer then
            // stops until the next restart.
            if (this.TimerTicks >= 5)
            {
                var selectedCrvs = new List<CurveObject>();
                foreach (var obj in Rhino.RhinoDoc.ActiveDoc.Objects.GetSelectedObjects(false, false))
                {
                    // Selected objects that are not curves are left out of the preview input.
                    if (obj.Geometry.ObjectType == Rhino.DocObjects.ObjectType.Curve)
                        selectedCrvs.Add(obj as Rhino.DocObjects.CurveObject);
                }
                selectedCrvs = RhinoFunctions.SortByXLocation(selectedCrvs);
                this.AddRefPreview.InputCurveObjects = selectedCrvs;
                Rhino.RhinoDoc.ActiveDoc.Views.Redraw();
                this.TimerTicks = 0;
                this.PreviewTimer.Stop();
            }
        }
    }
}
