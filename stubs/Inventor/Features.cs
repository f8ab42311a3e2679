// Stand-in for the CAD host's component definitions and modelling features (namespace Inventor).
// Features produce plain bodies and keep the definitions they were given; no constraint solver.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Inventor
{
    /// <summary>
    /// Imitates the CAD host's part definitions, sketches, work geometry, coordinate systems,
    /// occurrences, derived parts and sheet-metal features. Each factory keeps the values it was
    /// given and writes them into the feature's Values text. Face and flange features build a prism
    /// body and base features copy a body; every other feature records its values without any
    /// geometry.
    /// </summary>
    public enum PartFeatureExtentDirectionEnum { kPositiveExtentDirection = 20993, kNegativeExtentDirection, kSymmetricExtentDirection }
    public enum PartFeatureOperationEnum { kJoinOperation = 20481, kCutOperation, kIntersectOperation, kNewBodyOperation }
    public enum CornerReliefShapeEnum { kDefaultCornerReliefShape = 28417 }
    public enum BendReliefShapeEnum { kDefaultBendReliefShape = 27905 }
    public enum DerivedComponentStyleEnum { kDeriveAsSingleBodyWithSeams = 75009, kDeriveAsSingleBodyNoSeams, kDeriveAsMultipleBodies, kDeriveAsWorkSurface }

    public class ComponentDefinition
    {
        internal readonly Application App;
        internal readonly Document Document;
        internal ComponentDefinition(Application app, Document doc)
        {
            App = app; Document = doc;
            ClientGraphicsCollection = new ClientGraphicsCollection { View = app.ActiveView };
            SurfaceBodies.List.Add(new SurfaceBody());
            Parameters.List.Add(new Parameter { Name = "Thickness" });
            Features = new SheetMetalFeatures(this);
            ReferenceComponents = new ReferenceComponents(this);
            WorkPlanes.List.AddRange(new[] { new Point(1, 0, 0), new Point(0, 1, 0), new Point(0, 0, 1) }.Select(n => new WorkPlane { Normal = n, Origin = new Point(0, 0, 0) }));
        }
        public SurfaceBodies SurfaceBodies { get; } = new SurfaceBodies();
        public Parameters Parameters { get; } = new Parameters();
        public ClientGraphicsCollection ClientGraphicsCollection { get; }
        public SheetMetalFeatures Features { get; }
        public PlanarSketches Sketches { get; } = new PlanarSketches();
        public Coll<WorkSurface> WorkSurfaces { get; } = new Coll<WorkSurface>();
        public ReferenceComponents ReferenceComponents { get; }
        public WorkPoints WorkPoints { get; } = new WorkPoints();
        public Coll<WorkPlane> WorkPlanes { get; } = new Coll<WorkPlane>();
        public UserCoordinateSystems UserCoordinateSystems { get; } = new UserCoordinateSystems();
        public ComponentOccurrences Occurrences { get; } = new ComponentOccurrences();
        internal double Thickness => Parameters["Thickness"].Value;
    }

    public class SheetMetalComponentDefinition : ComponentDefinition
    {
        internal SheetMetalComponentDefinition(Application app, Document doc) : base(app, doc) { }
    }

    public class PlanarSketches : Coll<PlanarSketch>
    {
        /// <summary>A sketch on a planar face (its x axis along the face's first edge) or a work plane.</summary>
        public PlanarSketch Add(object planarEntity, bool useFaceEdges = false)
        {
            // The useFaceEdges argument is ignored here, whereas in Inventor true projects the
            // face's edges into the new sketch.
            var s = planarEntity is Face f ? new PlanarSketch(f.Polygon[0], f.Normal, f.Polygon[1] - f.Polygon[0])
                : new PlanarSketch(((WorkPlane)planarEntity).Origin, ((WorkPlane)planarEntity).Normal, new Point(1, 0, 0).Cross(((WorkPlane)planarEntity).Normal).Length > 0.1 ? new Point(1, 0, 0) : new Point(0, 1, 0));
            s.Name = "Sketch" + (Count + 1);
            List.Add(s);
            return s;
        }
    }

    public class WorkSurface
    {
        public SurfaceBodies SurfaceBodies { get; } = new SurfaceBodies();
        public bool Visible { get; set; } = true;
    }

    public class WorkPlane
    {
        public Point Normal { get; internal set; }
        public Point Origin { get; internal set; }
    }

    public class WorkPoint
    {
        internal WorkPoints Owner;
        public Point Point { get; internal set; }
        public void Delete(bool retainDependents = false) => Owner.List.Remove(this);
    }

    public class WorkPoints : Coll<WorkPoint>
    {
        WorkPoint Add(Point p) { var w = new WorkPoint { Owner = this, Point = p }; List.Add(w); return w; }
        public WorkPoint AddByPoint(object point, bool construction = false) => Add(point is Vertex v ? v.Point : (Point)point);
        public WorkPoint AddFixed(Point point, bool construction = false) => Add(point);
    }

    public class UserCoordinateSystemDefinition
    {
        internal Point Origin, X, Y;
        public void SetByThreePoints(object origin, object xAxisPoint, object yAxisPoint)
        {
            Point P(object o) => o is WorkPoint w ? w.Point : o is Vertex v ? v.Point : (Point)o;
            Origin = P(origin); X = P(xAxisPoint); Y = P(yAxisPoint);
        }
    }

    public class UserCoordinateSystem
    {
        internal UserCoordinateSystems Owner;
        public Matrix Transformation { get; internal set; }
        public void Delete(bool retainDependents = false, bool retainConsumed = false) => Owner.List.Remove(this);
    }

    public class UserCoordinateSystems : Coll<UserCoordinateSystem>
    {
        public UserCoordinateSystemDefinition CreateDefinition() => new UserCoordinateSystemDefinition();
        /// <summary>Origin at the first point, X towards the second, Y in the plane of the third.</summary>
        public UserCoordinateSystem Add(UserCoordinateSystemDefinition d)
        {
            var x = (d.X - d.Origin).Unit;
            var z = x.Cross(d.Y - d.Origin).Unit;
            var u = new UserCoordinateSystem { Owner = this, Transformation = Matrix.FromAxes(d.Origin, x, z.Cross(x), z) };
            List.Add(u);
            return u;
        }
    }

    public class ComponentOccurrence
    {
        public ComponentDefinition Definition { get; internal set; }
        public Matrix Transformation { get; internal set; }
        /// <summary>
        /// This gives only the file name without its extension, whereas Inventor names an
        /// occurrence with the document's display name followed by a colon and an index.
        /// </summary>
        public string Name => System.IO.Path.GetFileNameWithoutExtension(Definition.Document.FullFileName);
    }

    public class ComponentOccurrences : Coll<ComponentOccurrence>
    {
        public ComponentOccurrence AddByComponentDefinition(ComponentDefinition definition, Matrix position)
        {
            var o = new ComponentOccurrence { Definition = definition, Transformation = position };
            List.Add(o);
            return o;
        }
    }

    public class DerivedPartUniformScaleDef
    {
        public string FullFileName { get; internal set; }
        public DerivedComponentStyleEnum DeriveStyle { get; set; } = DerivedComponentStyleEnum.kDeriveAsSingleBodyNoSeams;
    }

    public class DerivedPartComponents : Coll<DerivedPartUniformScaleDef>
    {
        internal ComponentDefinition Owner;
        public DerivedPartUniformScaleDef CreateUniformScaleDef(string fullDocumentName) => new DerivedPartUniformScaleDef { FullFileName = fullDocumentName };

        /// <summary>Derives the open part of that file name: as a work surface, a copy of its body with faces and edges in the same order.</summary>
        public DerivedPartUniformScaleDef Add(DerivedPartUniformScaleDef def)
        {
            // Only a document already open in this application can be derived here, and First
            // throws otherwise; Inventor derives from the file on disk.
            var source = Owner.App.Documents.List.First(d => d.FullFileName == def.FullFileName);
            var copy = source.ComponentDefinition.SurfaceBodies[1].Copy();
            if (def.DeriveStyle == DerivedComponentStyleEnum.kDeriveAsWorkSurface)
            {
                var ws = new WorkSurface();
                ws.SurfaceBodies.List.Add(copy);
                Owner.WorkSurfaces.List.Add(ws);
            }
            else Owner.SurfaceBodies.List[0] = copy;
            List.Add(def);
            return def;
        }
    }

    public class ReferenceComponents
    {
        internal ReferenceComponents(ComponentDefinition o) { DerivedPartComponents = new DerivedPartComponents { Owner = o }; }
        public DerivedPartComponents DerivedPartComponents { get; }
    }

    /// <summary>A feature: its body (if it makes one) and the values it was given, for the host to show.</summary>
    public class PartFeature
    {
        internal List<PartFeature> Owner;
        internal SurfaceBody Body = new SurfaceBody();
        public string Name { get; set; }
        public string Values { get; internal set; }
        public Faces Faces => Body.Faces;
        /// <summary>
        /// This removes the feature only from the all-features list, not from its own kind's
        /// collection, and undoes no geometry, unlike Inventor's Delete.
        /// </summary>
        public void Delete(bool a = false, bool b = false, bool c = false) => Owner.Remove(this);
    }

    public class FaceFeature : PartFeature { public double Area { get; internal set; } }
    public class FlangeFeature : PartFeature { public FlangeDefinition Definition { get; internal set; } }
    public class HoleFeature : PartFeature { public double Diameter { get; internal set; } public int PointCount { get; internal set; } }
    public class ExtrudeFeature : PartFeature { public ExtrudeDefinition Definition { get; internal set; } }
    public class SketchDrivenPatternFeature : PartFeature { public int ElementCount { get; internal set; } public List<object> ParentFeatures { get; internal set; } }
    public class CornerFeature : PartFeature { public CornerDefinition Definition { get; internal set; } }
    public class CornerRoundFeature : PartFeature { public CornerRoundDefinition Definition { get; internal set; } }
    public class NonParametricBaseFeature : PartFeature { }

    public class FaceFeatureDefinition { internal Profile Profile; }
    public class FaceFeatures : Coll<FaceFeature>
    {
        internal SheetMetalFeatures F;
        public FaceFeatureDefinition CreateFaceFeatureDefinition(Profile profile) => new FaceFeatureDefinition { Profile = profile };

        /// <summary>The profile's largest loop thickened by the part's Thickness along the sketch normal.</summary>
        public FaceFeature Add(FaceFeatureDefinition def)
        {
            var sketch = def.Profile.Sketch;
            var loop = def.Profile.Loops().OrderByDescending(l => Math.Abs(PlanarSketch.Area(l))).First();
            var t = F.Def.Thickness;
            var f = F.Add(new FaceFeature { Area = Math.Abs(PlanarSketch.Area(loop)), Body = SurfaceBody.Prism(loop.Select(sketch.To3d).ToList(), sketch.Normal * t) });
            f.Values = $"area {f.Area:0.##}, thickness {t:0.##}";
            List.Add(f);
            return f;
        }
    }

    public class CornerOptions { public CornerReliefShapeEnum CornerReliefShape { get; set; } }
    public class BendOptions { public BendReliefShapeEnum BendReliefShape { get; set; } }

    public class FlangeDefinition
    {
        public Edge Edge { get; internal set; }
        public double Angle { get; internal set; }
        public double Length { get; internal set; }
        public double StartOffset { get; private set; }
        public double StopOffset { get; private set; }
        internal Vertex StartVertex;
        public CornerOptions CornerOptions { get; } = new CornerOptions();
        public BendOptions BendOptions { get; } = new BendOptions();
        public void SetOffsetDefaultWidthExtent(Vertex vertexOne, double offsetOne, Vertex vertexTwo, double offsetTwo)
        {
            StartVertex = vertexOne; StartOffset = offsetOne; StopOffset = offsetTwo;
        }
    }

    public class FlangeFeatures : Coll<FlangeFeature>
    {
        internal SheetMetalFeatures F;
        /// <summary>
        /// Only plain numbers, or numbers with a trailing mm (divided by 10 to give cm), are
        /// understood here, whereas Inventor evaluates any expression string with units.
        /// </summary>
        public FlangeDefinition CreateFlangeDefinition(EdgeCollection edges, object angle, object length) => new FlangeDefinition
        {
            Edge = (Edge)edges[1],
            Angle = Value(angle),
            Length = Value(length) / (length.ToString().Contains("mm") ? 10 : 1),
        };

        static double Value(object o) => o is string s ? double.Parse(s.Replace("mm", "").Trim(), CultureInfo.CurrentCulture) : Convert.ToDouble(o);

        /// <summary>
        /// A plate of the flange's length and the part's thickness on its base edge (less the offsets
        /// at its ends), turned by the angle from the base face's plane towards the base face's outer side.
        /// </summary>
        public FlangeFeature Add(FlangeDefinition d)
        {
            var e = d.Edge;
            Point a = e.StartVertex.Point, b = e.StopVertex.Point;
            if (d.StartVertex == e.StopVertex) { var x = a; a = b; b = x; }
            var along = (b - a).Unit;
            a = a + along * d.StartOffset; b = b - along * d.StopOffset;
            var faces = e.Faces.List.OrderBy(f => f.Evaluator.Area).ToList();
            Point u = faces[0].Normal, nb = faces[faces.Count - 1].Normal;
            // The angle is taken as degrees here, whereas Inventor reads a numeric angle as
            // radians.
            double th = d.Angle * Math.PI / 180, t = F.Def.Thickness;
            var dir = u * Math.Cos(th) + nb * Math.Sin(th);
            var tdir = u * Math.Sin(th) - nb * Math.Cos(th);
            var f2 = F.Add(new FlangeFeature { Definition = d, Body = SurfaceBody.Prism(new[] { a, b, b + dir * d.Length, a + dir * d.Length }, tdir * t) });
            f2.Values = $"angle {d.Angle:0.##}, length {d.Length:0.##}, offsets {d.StartOffset:0.##}/{d.StopOffset:0.##}";
            List.Add(f2);
            return f2;
        }
    }

    public class CornerDefinition { public List<Edge> Edges { get; internal set; } public double GapWidth { get; set; } }
    public class CornerFeatures : Coll<CornerFeature>
    {
        internal SheetMetalFeatures F;
        public CornerDefinition CreateCornerDefinition(EdgeCollection edges, bool extend = false) => new CornerDefinition { Edges = edges.List.Cast<Edge>().ToList() };
        public CornerFeature Add(CornerDefinition d)
        {
            // A corner feature adds no geometry here, unlike in Inventor.
            var c = F.Add(new CornerFeature { Definition = d, Values = $"{d.Edges.Count} edges, gap {d.GapWidth:0.##}" });
            List.Add(c);
            return c;
        }
    }

    public class CornerRoundDefinition
    {
        /// <summary>The first edge set is the collection itself, so edges added to it later are part of it.</summary>
        internal EdgeCollection FirstEdges;
        public List<(List<Edge> edges, double radius)> EdgeSets { get; } = new List<(List<Edge>, double)>();
        public void AddEdgeSet(EdgeCollection edges, object radius) => EdgeSets.Add((edges.List.Cast<Edge>().ToList(), Convert.ToDouble(radius)));
    }

    public class CornerRoundFeatures : Coll<CornerRoundFeature>
    {
        internal SheetMetalFeatures F;
        public CornerRoundDefinition CreateCornerRoundDefinition(EdgeCollection edges, object radius)
        {
            var d = new CornerRoundDefinition { FirstEdges = edges };
            d.EdgeSets.Add((null, Convert.ToDouble(radius)));
            return d;
        }

        public CornerRoundFeature Add(CornerRoundDefinition d)
        {
            d.EdgeSets[0] = (d.FirstEdges.List.Cast<Edge>().ToList(), d.EdgeSets[0].radius);
            var c = F.Add(new CornerRoundFeature { Definition = d, Values = string.Join("; ", d.EdgeSets.Select(s => $"{s.edges.Count} edges r {s.radius:0.##}")) });
            List.Add(c);
            return c;
        }
    }

    public class SketchHolePlacementDefinition { public List<SketchPoint> Points { get; internal set; } }
    public class HoleFeatures : Coll<HoleFeature>
    {
        internal SheetMetalFeatures F;
        public SketchHolePlacementDefinition CreateSketchPlacementDefinition(ObjectCollection points) => new SketchHolePlacementDefinition { Points = points.List.Cast<SketchPoint>().ToList() };
        public HoleFeature AddDrilledByDistanceExtent(SketchHolePlacementDefinition placement, object diameter, object distance, PartFeatureExtentDirectionEnum direction, bool flatBottom = false)
        {
            // The hole is only recorded here and no material is cut, unlike Inventor's drilled
            // hole.
            var h = F.Add(new HoleFeature { Diameter = Convert.ToDouble(diameter), PointCount = placement.Points.Count });
            h.Values = $"drilled, diameter {h.Diameter:0.##}, depth {Convert.ToDouble(distance):0.##}, {placement.Points.Count} point(s)";
            List.Add(h);
            return h;
        }
    }

    public class ExtrudeDefinition
    {
        internal Profile Profile;
        public PartFeatureOperationEnum Operation { get; internal set; }
        public double Distance { get; private set; }
        public PartFeatureExtentDirectionEnum Direction { get; private set; }
        public void SetDistanceExtent(object distance, PartFeatureExtentDirectionEnum direction) { Distance = Convert.ToDouble(distance); Direction = direction; }
    }

    public class ExtrudeFeatures : Coll<ExtrudeFeature>
    {
        internal SheetMetalFeatures F;
        public ExtrudeDefinition CreateExtrudeDefinition(Profile profile, PartFeatureOperationEnum operation) => new ExtrudeDefinition { Profile = profile, Operation = operation };
        public ExtrudeFeature Add(ExtrudeDefinition d)
        {
            // No body is extruded here, whereas Inventor joins, cuts or intersects material
            // according to Operation.
            var x = F.Add(new ExtrudeFeature { Definition = d, Values = $"{d.Operation}, {d.Profile.Loops().Count} loop(s), distance {d.Distance:0.##}, {d.Direction}" });
            List.Add(x);
            return x;
        }
    }

    public class SketchDrivenPatternDefinition { internal List<object> Features; internal PlanarSketch Sketch; }
    public class SketchDrivenPatternFeatures : Coll<SketchDrivenPatternFeature>
    {
        internal SheetMetalFeatures F;
        public SketchDrivenPatternDefinition CreateDefinition(ObjectCollection parentFeatures, PlanarSketch sketch) =>
            new SketchDrivenPatternDefinition { Features = parentFeatures.List.ToList(), Sketch = sketch };
        /// <summary>One element at every hole centre of the sketch.</summary>
        public SketchDrivenPatternFeature Add(SketchDrivenPatternDefinition d)
        {
            var n = d.Sketch.SketchPoints.List.Count(p => p.HoleCenter);
            var p2 = F.Add(new SketchDrivenPatternFeature { ElementCount = n, ParentFeatures = d.Features, Values = $"{n} elements on {d.Sketch.Name}" });
            List.Add(p2);
            return p2;
        }
    }

    public class NonParametricBaseFeatures : Coll<NonParametricBaseFeature>
    {
        internal SheetMetalFeatures F;
        public NonParametricBaseFeature Add(SurfaceBody body)
        {
            // Unlike in Inventor, the new feature goes into the all-features list but not into
            // this collection.
            var f = F.Add(new NonParametricBaseFeature { Body = body.Copy(), Values = "base body" });
            return f;
        }
    }

    /// <summary>All features of a part in the order they were made; each kind also has its own collection.</summary>
    public class SheetMetalFeatures : Coll<PartFeature>
    {
        internal readonly ComponentDefinition Def;
        internal SheetMetalFeatures(ComponentDefinition def)
        {
            Def = def;
            FaceFeatures = new FaceFeatures { F = this }; FlangeFeatures = new FlangeFeatures { F = this };
            CornerFeatures = new CornerFeatures { F = this }; CornerRoundFeatures = new CornerRoundFeatures { F = this };
            HoleFeatures = new HoleFeatures { F = this }; ExtrudeFeatures = new ExtrudeFeatures { F = this };
            SketchDrivenPatternFeatures = new SketchDrivenPatternFeatures { F = this }; NonParametricBaseFeatures = new NonParametricBaseFeatures { F = this };
        }
        /// <summary>
        /// Feature bodies stay on the feature and never change the definition's SurfaceBodies,
        /// which in Inventor reflect every feature.
        /// </summary>
        internal T Add<T>(T f) where T : PartFeature
        {
            f.Owner = List;
            f.Name = f.GetType().Name.Replace("Feature", "") + (List.Count(x => x.GetType() == f.GetType()) + 1);
            List.Add(f);
            return f;
        }
        public FaceFeatures FaceFeatures { get; }
        public FlangeFeatures FlangeFeatures { get; }
        public CornerFeatures CornerFeatures { get; }
        public CornerRoundFeatures CornerRoundFeatures { get; }
        public HoleFeatures HoleFeatures { get; }
        public ExtrudeFeatures ExtrudeFeatures { get; }
        public SketchDrivenPatternFeatures SketchDrivenPatternFeatures { get; }
        public NonParametricBaseFeatures NonParametricBaseFeatures { get; }
    }
}
