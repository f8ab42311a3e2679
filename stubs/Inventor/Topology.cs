// Stand-in for the CAD host's bodies (namespace Inventor): planar polygon faces with shared edges
// and vertices, 1-based collections, and attribute sets kept as plain data.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Inventor
{
    public enum ObjectTypeEnum
    {
        kFaceObject = 1, kEdgeObject, kVertexObject, kSketchLineObject, kSketchPointObject, kSketchArcObject,
        kTangentConstraintObject, kPerpendicularConstraintObject, kParallelConstraintObject, kCollinearConstraintObject,
        kCoincidentConstraintObject
    }

    public enum CurveTypeEnum { kCircularArcCurve = 5124, kLineSegmentCurve = 5128 }
    public enum ValueTypeEnum { kIntegerType, kDoubleType, kStringType }

    /// <summary>1-based list with a default Item, as the host's collections are.</summary>
    public class Coll<T> : IEnumerable
    {
        internal List<T> List = new List<T>();
        public Coll() { }
        internal Coll(IEnumerable<T> items) { List.AddRange(items); }
        public int Count => List.Count;
        public T this[int index] => List[index - 1];
        public IEnumerator GetEnumerator() => List.ToArray().GetEnumerator();
    }

    public class ObjectsEnumerator : Coll<object> { internal ObjectsEnumerator(IEnumerable<object> o) : base(o) { } }
    public class AttributesEnumerator : Coll<Attribute> { internal AttributesEnumerator(IEnumerable<Attribute> a) : base(a) { } }
    public class Faces : Coll<Face> { internal Faces(IEnumerable<Face> f) : base(f) { } public Faces() { } }
    public class Edges : Coll<Edge> { internal Edges(IEnumerable<Edge> e) : base(e) { } public Edges() { } }
    public class Vertices : Coll<Vertex> { }
    public class EdgeLoops : Coll<EdgeLoop> { }
    public class SurfaceBodies : Coll<SurfaceBody> { }

    public class ObjectCollection : Coll<object>
    {
        public void Add(object o) => List.Add(o);
        public void Remove(int index) => List.RemoveAt(index - 1);
        public void Clear() => List.Clear();
    }

    public class EdgeCollection : ObjectCollection { }

    public class TransientObjects
    {
        /// <summary>
        /// The items argument is ignored, so the collection always starts empty; in Inventor, the
        /// argument fills the new collection with those items.
        /// </summary>
        public ObjectCollection CreateObjectCollection(object items = null) => new ObjectCollection();
        public EdgeCollection CreateEdgeCollection(object items = null) => new EdgeCollection();
    }

    public class Attribute
    {
        internal AttributeSet Parent;
        public string Name { get; internal set; }
        public ValueTypeEnum ValueType { get; internal set; }
        public object Value { get; set; }
        public void Delete() => Parent.List.Remove(this);
    }

    public class AttributeSet : Coll<Attribute>
    {
        public string Name { get; internal set; }
        public bool NameIsUsed(string name) => List.Any(a => a.Name == name);
        public Attribute this[string name] => List.FirstOrDefault(a => a.Name == name) ?? throw new ArgumentException("no attribute " + name);
        public Attribute Add(string name, ValueTypeEnum type, object value)
        {
            if (NameIsUsed(name)) throw new ArgumentException("attribute exists: " + name);
            var a = new Attribute { Parent = this, Name = name, ValueType = type, Value = value };
            List.Add(a);
            return a;
        }
    }

    public class AttributeSets : Coll<AttributeSet>
    {
        public bool NameIsUsed(string name) => List.Any(s => s.Name == name);
        public AttributeSet this[string name] => List.FirstOrDefault(s => s.Name == name) ?? throw new ArgumentException("no attribute set " + name);
        public AttributeSet Add(string name, bool copyWithOwner = false)
        {
            if (NameIsUsed(name)) throw new ArgumentException("attribute set exists: " + name);
            var s = new AttributeSet { Name = name };
            List.Add(s);
            return s;
        }
    }

    public class Vertex
    {
        public Point Point { get; internal set; }
        public Edges Edges { get; } = new Edges();
        public ObjectTypeEnum Type => ObjectTypeEnum.kVertexObject;
    }

    public class Edge
    {
        public Vertex StartVertex { get; internal set; }
        public Vertex StopVertex { get; internal set; }
        public Faces Faces { get; } = new Faces();
        public AttributeSets AttributeSets { get; } = new AttributeSets();
        public ObjectTypeEnum Type => ObjectTypeEnum.kEdgeObject;
        /// <summary>
        /// Fixed to a line segment for every edge, as every edge here is straight; Inventor reports
        /// the edge's real curve type, for example a circular arc.
        /// </summary>
        public CurveTypeEnum GeometryType => CurveTypeEnum.kLineSegmentCurve;
        public CurveTypeEnum CurveType => GeometryType;
        public object Geometry => new LineSegment(StartVertex.Point, StopVertex.Point);
        public Point PointOnEdge => (StartVertex.Point + StopVertex.Point) * 0.5;
        /// <summary>
        /// Always empty here; Inventor returns the edges that are tangentially connected to this
        /// one.
        /// </summary>
        public EdgeCollection TangentiallyConnectedEdges => new EdgeCollection();
        internal double Length => StartVertex.Point.DistanceTo(StopVertex.Point);
    }

    public class EdgeLoop
    {
        /// <summary>
        /// Always true, since each face here has a single loop; Inventor gives false for the inner
        /// loops of a face, such as the boundary of a hole.
        /// </summary>
        public bool IsOuterEdgeLoop => true;
        public Edges Edges { get; internal set; }
    }

    public class SurfaceEvaluator
    {
        readonly Face face;
        internal SurfaceEvaluator(Face f) { face = f; }
        public double Area => Area2(face.Polygon) / 2;
        /// <summary>
        /// The parameters are ignored and only the first three entries are written, since the face
        /// is planar; Inventor writes one normal for each pair of parameters given.
        /// </summary>
        public void GetNormal(double[] parameters, double[] normals)
        {
            var n = face.Normal;
            normals[0] = n.X; normals[1] = n.Y; normals[2] = n.Z;
        }
        internal static double Area2(IList<Point> poly)
        {
            var s = new Point(0, 0, 0);
            for (int i = 0; i < poly.Count; i++) s = s + poly[i].Cross(poly[(i + 1) % poly.Count]);
            return s.Length;
        }
    }

    public class Face
    {
        internal List<Point> Polygon;
        public Edges Edges { get; internal set; }
        public EdgeLoops EdgeLoops { get; } = new EdgeLoops();
        public AttributeSets AttributeSets { get; } = new AttributeSets();
        public ObjectTypeEnum Type => ObjectTypeEnum.kFaceObject;
        internal Point Normal => MeasureTools.Normal(Polygon);
        public Point PointOnFace => Polygon.Aggregate((a, b) => a + b) * (1.0 / Polygon.Count);
        public SurfaceEvaluator Evaluator => new SurfaceEvaluator(this);
        public object Geometry => new Plane(Polygon[0], Normal);
        public Point GetClosestPointTo(Point p) => MeasureTools.ClosestOnPolygon(p, Polygon);
    }

    public class SurfaceBody
    {
        public Faces Faces { get; } = new Faces();
        public Edges Edges { get; } = new Edges();
        public Vertices Vertices { get; } = new Vertices();

        /// <summary>
        /// Builds faces from planar polygons (corners in order). Corners within 1e-6 are one vertex,
        /// and faces with two consecutive corners in common share that edge; all are numbered in order.
        /// An edge runs against the corner order of the first face that holds it (along that of the second).
        /// </summary>
        internal static SurfaceBody FromPolygons(IEnumerable<IList<Point>> polygons)
        {
            var body = new SurfaceBody();
            foreach (var poly in polygons)
            {
                var verts = poly.Select(body.VertexAt).ToList();
                var edges = new List<Edge>();
                var face = new Face { Polygon = verts.Select(v => v.Point).ToList() };
                for (int i = 0; i < verts.Count; i++)
                {
                    Vertex a = verts[i], b = verts[(i + 1) % verts.Count];
                    var e = body.Edges.List.FirstOrDefault(x => (x.StartVertex == a && x.StopVertex == b) || (x.StartVertex == b && x.StopVertex == a));
                    if (e == null)
                    {
                        e = new Edge { StartVertex = b, StopVertex = a };
                        a.Edges.List.Add(e); b.Edges.List.Add(e);
                        body.Edges.List.Add(e);
                    }
                    e.Faces.List.Add(face);
                    edges.Add(e);
                }
                face.Edges = new Edges(edges);
                face.EdgeLoops.List.Add(new EdgeLoop { Edges = face.Edges });
                body.Faces.List.Add(face);
            }
            return body;
        }

        Vertex VertexAt(Point p)
        {
            var v = Vertices.List.FirstOrDefault(x => x.Point.DistanceTo(p) < 1e-6);
            if (v == null) { v = new Vertex { Point = p }; Vertices.List.Add(v); }
            return v;
        }

        /// <summary>A polygon swept along offset: the start cap, the end cap, then one side per polygon edge.</summary>
        internal static SurfaceBody Prism(IList<Point> bottom, Point offset)
        {
            var top = bottom.Select(p => p + offset).ToList();
            var polys = new List<IList<Point>> { bottom.Reverse().ToList(), top };
            for (int i = 0; i < bottom.Count; i++)
            {
                int j = (i + 1) % bottom.Count;
                polys.Add(new[] { bottom[i], bottom[j], top[j], top[i] });
            }
            if (MeasureTools.Normal(bottom).Dot(offset) < 0) polys = polys.Select(p => (IList<Point>)p.Reverse().ToList()).ToList();
            return FromPolygons(polys);
        }

        internal SurfaceBody Copy() => FromPolygons(Faces.List.Select(f => f.Polygon));
    }
}
