/*
 * Previews text annotations for a list of Rhino curve objects in the viewport. Setting the curves,
 * text height, attribute key or font rebuilds the stored annotation list through
 * ComputeAnnotations, which asks WS2D_DrawUserTextsCommand.CreateAnnotationInfo for one
 * AnnotationInfo per curve. UseCurveLayer and LayerIndex do not trigger a rebuild, so they take
 * effect only when one of those other setters next runs. PostDrawObjects then draws every stored
 * annotation in the color of its layer, adding an arrow and a line for leaders.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;

namespace DrawUserTexts.DrawUserTexts
{
    internal class DrawUserTextsPreview : DisplayConduit
    {
        private readonly DisplayBitmap IconUndefinedBitmap;
        private string _MissingTextFallbackValue;
        private List<CurveObject> _InputCurveObjects;
        private double _TextHeight;
        private string _AttributeKey;
        private string _FontName;
        private bool _UseCurveLayer;
        private int _LayerIndex;
        /// <summary>
        /// Cleared and refilled on each rebuild, and passed by ref to CreateAnnotationInfo, so that
        /// call has access to the annotations already built earlier in the same pass.
        /// </summary>
        private List<AnnotationInfo> _CreatedAnnotationsInfos;

        public DrawUserTextsPreview()
        {
            IconUndefinedBitmap = new DisplayBitmap(new Bitmap(global::DrawUserTexts.My.Resources.Resources.Icon_Undefined));
            // Set before any recomputing setter runs, because those setters pass this value on to
            // ComputeAnnotations.
            MissingTextFallbackValue = "<?>";
            _InputCurveObjects = new List<CurveObject>();
            _CreatedAnnotationsInfos = new List<AnnotationInfo>();
        }

        public string MissingTextFallbackValue
        {
            get { return _MissingTextFallbackValue; }
            set { _MissingTextFallbackValue = value; }
        }

        public List<Curve> InputCurves
        {
            get
            {
                // Builds a new list on each read and skips null entries. It returns null only when
                // the backing list itself is null.
                return _InputCurveObjects == null ? null : (from c in _InputCurveObjects where c != null select c.CurveGeometry).ToList();
            }
        }

        public List<CurveObject> InputCurveObjects
        {
            get { return _InputCurveObjects; }
            set
            {
                // Assigning null clears the annotations and creates none, because InputCurves then
                // returns null.
                _InputCurveObjects = value;
                ComputeAnnotations(MissingTextFallbackValue);
            }
        }

        public double TextHeight
        {
            get { return _TextHeight; }
            set
            {
                _TextHeight = value;
                ComputeAnnotations(MissingTextFallbackValue);
            }
        }

        public string AttributeKey
        {
            get { return _AttributeKey; }
            set
            {
                _AttributeKey = value;
                ComputeAnnotations(MissingTextFallbackValue);
            }
        }

        public string FontName
        {
            get { return _FontName; }
            set
            {
                _FontName = value;
                ComputeAnnotations(MissingTextFallbackValue);
            }
        }

        public bool UseCurveLayer
        {
            get { return _UseCurveLayer; }
            set { _UseCurveLayer = value; }
        }

        public int LayerIndex
        {
            get { return _LayerIndex; }
            set { _LayerIndex = value; }
        }

        public List<AnnotationInfo> CreatedAnnotationsInfos
        {
            get { return _CreatedAnnotationsInfos; }
        }

        /// <summary>
        /// The parameter hides the property of the same name. Every shown caller passes the
        /// property, and the default of an empty string applies only when no argument is given.
        /// </summary>
        private void ComputeAnnotations(string MissingTextFallbackValue = "")
        {
            _CreatedAnnotationsInfos.Clear();

            // The count covers only non-null curves. For example, a list of three null entries
            // yields 0, so nothing is computed and no progress meter is shown.
            if (InputCurves != null && InputCurves.Count > 0)
            {
                // The range runs from 0 to Count - 1, and each loop pass advances it by 1,
                // including passes that skip a null entry. With 4 objects the range is 0..3, and
                // there are four steps.
                Rhino.UI.StatusBar.ShowProgressMeter(0, InputCurveObjects.Count - 1,
                                                    global::DrawUserTexts.My.Resources.Resources.AddRef_GeneratingAnnotations, true, true);

                foreach (CurveObject CrvObj in InputCurveObjects)
                {
                    Rhino.UI.StatusBar.UpdateProgressMeter(1, false);

                    if (CrvObj == null) continue;

                    // Receives the full list of non-null curves and the list being built. A null
                    // result means that curve gets no annotation.
                    AnnotationInfo InfoCrv = WS2D_DrawUserTextsCommand.CreateAnnotationInfo(CrvObj, TextHeight, _FontName, InputCurves, null,
                                                                                           ref _CreatedAnnotationsInfos, AttributeKey, MissingTextFallbackValue);
                    if (InfoCrv == null) continue;

                    // When UseCurveLayer is true, the layer chosen by CreateAnnotationInfo is
                    // kept. Otherwise every annotation is moved to LayerIndex.
                    if (!UseCurveLayer) InfoCrv.Attributes.LayerIndex = LayerIndex;

                    _CreatedAnnotationsInfos.Add(InfoCrv);
                }
                Rhino.UI.StatusBar.HideProgressMeter();
            }
        }

        protected override void PostDrawObjects(DrawEventArgs e)
        {
            // Layer colors are looked up in the active document.
            RhinoDoc Doc = RhinoDoc.ActiveDoc;

            // Keeps the preview visible on top of shaded geometry.
            e.Display.DepthMode = DepthMode.AlwaysInFront;

            foreach (var obj in _CreatedAnnotationsInfos)
            {
                Layer Lyr = Doc.Layers.FindIndex(obj.Attributes.LayerIndex);
                // An index with no matching layer, such as -1, falls back to the current layer's
                // color.
                if (Lyr == null) Lyr = Doc.Layers.CurrentLayer;

                if (!obj.IsLeader)
                {
                    e.Display.DrawAnnotation(obj.TextEntity, Lyr.Color);
                }
                else
                {
                    // Point 1 is the leader's bend. The arrow runs from point 1 to point 0, and
                    // the text line runs from point 1 to point 2, so a leader path needs at least
                    // three points. The values 15 and 0 are the screen and relative arrowhead
                    // sizes passed to DrawArrow.
                    e.Display.DrawArrow(new Line(obj.LeaderPath3D[1], obj.LeaderPath3D[0]), Lyr.Color, 15, 0);
                    e.Display.DrawLine(new Line(obj.LeaderPath3D[1], obj.LeaderPath3D[2]), Lyr.Color);
                    e.Display.DrawAnnotation(obj.TextEntity, Lyr.Color);
                }
            }
        }
    }

    /// <summary>
    /// Holds the data for one annotation: its text entity, bounding box, leader path and the object
    /// attributes whose layer index drives its preview color.
    /// </summary>
    public class AnnotationInfo
    {
        private Box _Box;
        private TextEntity _TextEntity;
        private bool _LongerThanCurve;
        private bool _IsLeader;
        private List<Point2d> _LeaderPath2D = new List<Point2d>();
        private List<Point3d> _LeaderPath3D = new List<Point3d>();
        private PolylineCurve _BoundingboxCurves;
        private ObjectAttributes _TextAttributes;
        private bool _UnsolvedIntersection;
        private ObjectAttributes _Attributes = new ObjectAttributes();
        private bool _IsTextUsingFallBackValue;
        private Plane _TextLeftStartPlane;

        public AnnotationInfo()
        {
            _Box = new Box();
            _TextEntity = null;
            _LongerThanCurve = false;
            _IsLeader = false;
            _LeaderPath2D = new List<Point2d>();
            _LeaderPath3D = new List<Point3d>();
            _UnsolvedIntersection = false;
            _Attributes = new ObjectAttributes();
            IsTextUsingFallBackValue = false;
        }

        public bool UnsolvedIntersection
        {
            get { return _UnsolvedIntersection; }
            set { _UnsolvedIntersection = value; }
        }

        public bool IsTextUsingFallBackValue
        {
            get { return _IsTextUsingFallBackValue; }
            set { _IsTextUsingFallBackValue = value; }
        }

        public Box Box
        {
            get { return _Box; }
            set { _Box = value; }
        }

        public TextEntity TextEntity
        {
            get { return _TextEntity; }
            // The value must not be null, because the setter dereferences it to force middle
            // vertical alignment on every entity assigned.
            set
            {
                _TextEntity = value;
                _TextEntity.TextVerticalAlignment = TextVerticalAlignment.Middle;
            }
        }

        public bool IsLongerThanCurve
        {
            get { return _LongerThanCurve; }
            set { _LongerThanCurve = value; }
        }

        public Plane TextLeftStartPlane
        {
            get { return _TextLeftStartPlane; }
            set { _TextLeftStartPlane = value; }
        }

        public double TextBoxWidth
        {
            get { return global::DrawUserTexts.SelteRen.RhinoFunctions.GetMaxLength(Box); }
        }

        public double TextBoxHeight
        {
            get { return global::DrawUserTexts.SelteRen.RhinoFunctions.GetMinLength(Box); }
        }

        public bool IsLeader
        {
            get { return _IsLeader; }
            set { _IsLeader = value; }
        }

        /// <summary>
        /// Has no setter. It is refreshed only when LeaderPath3D is assigned, so changing the 3D
        /// list in place leaves this 2D copy stale.
        /// </summary>
        public List<Point2d> LeaderPath2D
        {
            get { return _LeaderPath2D; }
        }

        public List<Point3d> LeaderPath3D
        {
            get { return _LeaderPath3D; }
            set
            {
                // Projects each point to 2D by dropping Z, so (1, 2, 5) becomes (1, 2). Assigning
                // null throws when the loop reads the list.
                _LeaderPath3D = value;
                LeaderPath2D.Clear();
                foreach (var item in LeaderPath3D)
                {
                    LeaderPath2D.Add(new Point2d(item.X, item.Y));
                }
            }
        }

        public PolylineCurve BoundingCurve
        {
            get { return _BoundingboxCurves; }
            set { _BoundingboxCurves = value; }
        }

        /// <summary>
        /// Returns the same two segments the preview draws. Points after index 2 are ignored, and a
        /// path with fewer than three points gives an empty list.
        /// </summary>
        public List<LineCurve> LeaderCurves
        {
            get
            {
                if (LeaderPath3D == null || LeaderPath3D.Count < 3)
                {
                    return new List<LineCurve>();
                }
                else
                {
                    return new List<LineCurve>(new LineCurve[] { new LineCurve(LeaderPath3D[1], LeaderPath3D[0]), new LineCurve(LeaderPath3D[1], LeaderPath3D[2]) });
                }
            }
        }

        public ObjectAttributes Attributes
        {
            get { return _Attributes; }
            set { _Attributes = value; }
        }
    }
}
