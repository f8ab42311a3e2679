// Stand-in for the CAD host's planar sketches (namespace Inventor). No constraint solver:
// constraints are kept as given, and only an offset dimension whose value is set moves geometry.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Inventor
{
    public enum DimensionOrientationEnum { kAlignedDim = 19201, kHorizontalDim, kVerticalDim }

    public class SketchEntitiesEnumerator : Coll<object> { internal SketchEntitiesEnumerator(IEnumerable<object> o) : base(o) { } }

    public class SketchPoint
    {
        internal PlanarSketch Sketch;
        public Point2d Geometry { get; internal set; }
        public Point Geometry3d => Sketch.To3d(Geometry);
        public bool HoleCenter { get; set; }
        public AttributeSets AttributeSets { get; } = new AttributeSets();
        public ObjectTypeEnum Type => ObjectTypeEnum.kSketchPointObject;
    }

    public abstract class SketchEntity
    {
        internal PlanarSketch Sketch;
        public bool Construction { get; set; }
        public AttributeSets AttributeSets { get; } = new AttributeSets();
        public SketchPoint StartSketchPoint { get; internal set; }
        public SketchPoint EndSketchPoint { get; internal set; }
        public abstract ObjectTypeEnum Type { get; }
        public void Delete() => Sketch.Entities.Remove(this);
    }

    public class SketchLine : SketchEntity
    {
        public override ObjectTypeEnum Type => ObjectTypeEnum.kSketchLineObject;
        public LineSegment2d Geometry => new LineSegment2d(StartSketchPoint.Geometry, EndSketchPoint.Geometry);
    }

    public class SketchArc : SketchEntity
    {
        public override ObjectTypeEnum Type => ObjectTypeEnum.kSketchArcObject;
        public SketchPoint CenterSketchPoint { get; internal set; }
    }

    public class SketchLines : Coll<SketchLine>
    {
        readonly PlanarSketch sketch;
        internal SketchLines(PlanarSketch s) { sketch = s; }
        internal void Refresh() => List = sketch.Entities.OfType<SketchLine>().ToList();
        /// <summary>A line between two sketch points (kept, so the line stays joined) or two new points.</summary>
        public SketchLine AddByTwoPoints(object start, object end) => sketch.AddLine(sketch.PointOf(start), sketch.PointOf(end));
    }

    public class SketchPoints : Coll<SketchPoint>
    {
        readonly PlanarSketch sketch;
        internal SketchPoints(PlanarSketch s) { sketch = s; }
        public SketchPoint Add(Point2d point, bool holeCenter = false)
        {
            var p = sketch.NewPoint(point);
            p.HoleCenter = holeCenter;
            return p;
        }
    }

    public class GeometricConstraint
    {
        internal List<GeometricConstraint> Owner;
        public ObjectTypeEnum Type { get; internal set; }
        public object EntityOne { get; internal set; }
        public object EntityTwo { get; internal set; }
        public void Delete() => Owner.Remove(this);
    }

    public class GeometricConstraints : Coll<GeometricConstraint>
    {
        GeometricConstraint Add(ObjectTypeEnum t, object a, object b)
        {
            var c = new GeometricConstraint { Owner = List, Type = t, EntityOne = a, EntityTwo = b };
            List.Add(c);
            return c;
        }
        public GeometricConstraint AddPerpendicular(object a, object b, bool c = false, bool d = false) => Add(ObjectTypeEnum.kPerpendicularConstraintObject, a, b);
        public GeometricConstraint AddParallel(object a, object b, bool c = false, bool d = false) => Add(ObjectTypeEnum.kParallelConstraintObject, a, b);
        public GeometricConstraint AddCollinear(object a, object b, bool c = false, bool d = false) => Add(ObjectTypeEnum.kCollinearConstraintObject, a, b);
        public GeometricConstraint AddCoincident(object a, object b) => Add(ObjectTypeEnum.kCoincidentConstraintObject, a, b);
    }

    public class DimensionConstraint
    {
        public string Kind { get; internal set; }
        public object EntityOne { get; internal set; }
        public object EntityTwo { get; internal set; }
        public Parameter Parameter { get; } = new Parameter();
    }

    public class DimensionConstraints : Coll<DimensionConstraint>
    {
        DimensionConstraint Add(string kind, object a, object b, double value)
        {
            var d = new DimensionConstraint { Kind = kind, EntityOne = a, EntityTwo = b };
            d.Parameter.Value = value;
            List.Add(d);
            return d;
        }

        /// <summary>Setting the value moves the second line parallel to the first, at that distance, on its side.</summary>
        public DimensionConstraint AddOffset(SketchEntity line, SketchEntity moved, Point2d textPoint, bool a = false, bool b = false)
        {
            var l = (SketchLine)line; var m = (SketchLine)moved;
            var d = Add("Offset", l, m, Math.Abs(PlanarSketch.SignedDistance(l, Mid(m))));
            d.Parameter.Changed += v => l.Sketch.MoveParallel(l, m, v);
            return d;
        }

        /// <summary>
        /// The orientation and text point are ignored, so a horizontal or vertical dimension still
        /// holds the straight-line distance between the points. In Inventor, a horizontal or
        /// vertical dimension measures only along that axis.
        /// </summary>
        public DimensionConstraint AddTwoPointDistance(SketchPoint p1, SketchPoint p2, DimensionOrientationEnum orientation, Point2d textPoint, bool driven = false) =>
            Add("TwoPointDistance", p1, p2, p1.Geometry.DistanceTo(p2.Geometry));

        /// <summary>
        /// The value is always 0 here, whatever the lines are; Inventor measures the angle between
        /// the two lines.
        /// </summary>
        public DimensionConstraint AddTwoLineAngle(SketchEntity l1, SketchEntity l2, Point2d textPoint, bool driven = false) =>
            Add("TwoLineAngle", l1, l2, 0);

        static Point2d Mid(SketchLine l) => l.Geometry.MidPoint;
    }

    public class RegionProperties { internal Profile P; public double Area => P.Loops().Sum(l => Math.Abs(PlanarSketch.Area(l))); }

    /// <summary>Follows the sketch's current non-construction closed loops whenever it is read.</summary>
    public class Profile
    {
        internal PlanarSketch Sketch;
        public RegionProperties RegionProperties => new RegionProperties { P = this };
        internal List<List<Point2d>> Loops() => Sketch.ClosedLoops();
    }

    public class Profiles : Coll<Profile>
    {
        internal PlanarSketch Sketch;
        public Profile AddForSolid(bool combine = true, object pathSegments = null, object reserved = null)
        {
            var p = new Profile { Sketch = Sketch };
            List.Add(p);
            return p;
        }
    }

    public class PlanarSketch
    {
        internal readonly List<SketchEntity> Entities = new List<SketchEntity>();
        readonly List<SketchPoint> points = new List<SketchPoint>();
        readonly Dictionary<Vertex, SketchPoint> projected = new Dictionary<Vertex, SketchPoint>();
        readonly Point origin, xAxis, yAxis;
        internal readonly Point Normal;
        public string Name { get; set; }
        public bool Editing { get; private set; }
        public SketchLines SketchLines { get { lines.Refresh(); return lines; } }
        readonly SketchLines lines;
        public SketchPoints SketchPoints { get { pts.List = points; return pts; } }
        readonly SketchPoints pts;
        public GeometricConstraints GeometricConstraints { get; } = new GeometricConstraints();
        public DimensionConstraints DimensionConstraints { get; } = new DimensionConstraints();
        public Profiles Profiles { get; }

        internal PlanarSketch(Point origin, Point normal, Point xDirection)
        {
            this.origin = origin; Normal = normal.Unit;
            xAxis = (xDirection - Normal * xDirection.Dot(Normal)).Unit;
            yAxis = Normal.Cross(xAxis);
            lines = new SketchLines(this); pts = new SketchPoints(this);
            Profiles = new Profiles { Sketch = this };
        }

        /// <summary>
        /// Edit and ExitEdit only flip the Editing flag here; in Inventor, Edit opens the sketch
        /// for editing in the user interface and ExitEdit closes it.
        /// </summary>
        public void Edit() => Editing = true;
        public void ExitEdit() => Editing = false;
        /// <summary>
        /// Does nothing in this stub, because a profile reads the sketch's closed loops each time
        /// it is used; in Inventor, this call recalculates the sketch's profiles.
        /// </summary>
        public void UpdateProfiles() { }

        internal Point To3d(Point2d p) => origin + xAxis * p.X + yAxis * p.Y;
        internal Point2d To2d(Point p) => new Point2d((p - origin).Dot(xAxis), (p - origin).Dot(yAxis));

        internal SketchPoint NewPoint(Point2d g)
        {
            var p = new SketchPoint { Sketch = this, Geometry = g };
            points.Add(p);
            return p;
        }

        internal SketchPoint PointOf(object o) => o as SketchPoint ?? NewPoint((Point2d)o);

        internal SketchLine AddLine(SketchPoint a, SketchPoint b)
        {
            var l = new SketchLine { Sketch = this, StartSketchPoint = a, EndSketchPoint = b };
            Entities.Add(l);
            return l;
        }

        /// <summary>An edge projected onto the sketch plane; edges meeting at a vertex share that sketch point.</summary>
        public SketchEntity AddByProjectingEntity(object entity)
        {
            var e = (Edge)entity;
            SketchPoint P(Vertex v) => projected.TryGetValue(v, out var p) ? p : projected[v] = NewPoint(To2d(v.Point));
            return AddLine(P(e.StartVertex), P(e.StopVertex));
        }

        /// <summary>
        /// Offsets the given line (with includeConnected, the whole chain joined to it) by distance to
        /// its left (direction True) or right, following the chain's own direction; returns the new lines in chain order.
        /// </summary>
        public SketchEntitiesEnumerator OffsetSketchEntitiesUsingDistance(ObjectCollection entities, double distance, bool direction, bool includeConnected = false, bool noConstraints = false)
        {
            // Only the first entity in the collection is offset, and noConstraints is ignored
            // because no constraints are ever added. Inventor offsets every entity given and adds
            // offset constraints unless noConstraints is true.
            var seed = (SketchLine)entities[1];
            var chain = includeConnected ? Chain(seed) : new List<(SketchLine l, bool rev)> { (seed, false) };
            bool closed = chain.Count > 2 && Start(chain[0]) == End(chain[chain.Count - 1]);
            var shifted = chain.Select(c =>
            {
                Point2d a = Start(c).Geometry, b = End(c).Geometry;
                double dx = b.X - a.X, dy = b.Y - a.Y, len = Math.Sqrt(dx * dx + dy * dy), s = direction ? distance : -distance;
                double nx = -dy / len * s, ny = dx / len * s;
                return (a: new Point2d(a.X + nx, a.Y + ny), b: new Point2d(b.X + nx, b.Y + ny));
            }).ToList();
            int n = shifted.Count;
            var corners = new List<SketchPoint>();
            for (int k = 0; k < n; k++)
            {
                if (k == 0 && !closed) { corners.Add(NewPoint(shifted[0].a)); continue; }
                var prev = shifted[(k - 1 + n) % n];
                corners.Add(NewPoint(Intersect(prev.a, prev.b, shifted[k].a, shifted[k].b) ?? shifted[k].a));
            }
            corners.Add(closed ? corners[0] : NewPoint(shifted[n - 1].b));
            return new SketchEntitiesEnumerator(Enumerable.Range(0, n).Select(k => (object)AddLine(corners[k], corners[k + 1])).ToList());
        }

        static SketchPoint Start((SketchLine l, bool rev) c) => c.rev ? c.l.EndSketchPoint : c.l.StartSketchPoint;
        static SketchPoint End((SketchLine l, bool rev) c) => c.rev ? c.l.StartSketchPoint : c.l.EndSketchPoint;

        List<(SketchLine l, bool rev)> Chain(SketchLine seed)
        {
            var chain = new List<(SketchLine l, bool rev)> { (seed, false) };
            var all = Entities.OfType<SketchLine>().ToList();
            SketchLine Next(SketchPoint p) => all.FirstOrDefault(l => chain.All(c => c.l != l) && (l.StartSketchPoint == p || l.EndSketchPoint == p));
            var end = seed.EndSketchPoint;
            for (var l = Next(end); l != null && end != seed.StartSketchPoint; l = Next(end))
            {
                chain.Add((l, l.EndSketchPoint == end));
                end = End(chain[chain.Count - 1]);
            }
            var start = seed.StartSketchPoint;
            if (end != start)
                for (var l = Next(start); l != null; l = Next(start))
                {
                    chain.Insert(0, (l, l.StartSketchPoint == start));
                    start = Start(chain[0]);
                }
            return chain;
        }

        static Point2d Intersect(Point2d a1, Point2d b1, Point2d a2, Point2d b2)
        {
            double d1x = b1.X - a1.X, d1y = b1.Y - a1.Y, d2x = b2.X - a2.X, d2y = b2.Y - a2.Y;
            double den = d1x * d2y - d1y * d2x;
            if (Math.Abs(den) < 1e-12 * Math.Sqrt((d1x * d1x + d1y * d1y) * (d2x * d2x + d2y * d2y))) return null;
            double t = ((a2.X - a1.X) * d2y - (a2.Y - a1.Y) * d2x) / den;
            return new Point2d(a1.X + d1x * t, a1.Y + d1y * t);
        }

        internal static double SignedDistance(SketchLine line, Point2d p)
        {
            var g = line.Geometry; double dx = g.EndPoint.X - g.StartPoint.X, dy = g.EndPoint.Y - g.StartPoint.Y, len = Math.Sqrt(dx * dx + dy * dy);
            return ((p.X - g.StartPoint.X) * -dy + (p.Y - g.StartPoint.Y) * dx) / len;
        }

        /// <summary>
        /// Moves the line parallel to reference at distance value, on the side it is on now. The lines
        /// joined to its ends keep their other end and their direction.
        /// </summary>
        internal void MoveParallel(SketchLine reference, SketchLine line, double value)
        {
            double sd = SignedDistance(reference, line.Geometry.MidPoint), sign = sd < -1e-9 ? -1 : 1;
            var g = reference.Geometry; double dx = g.EndPoint.X - g.StartPoint.X, dy = g.EndPoint.Y - g.StartPoint.Y, len = Math.Sqrt(dx * dx + dy * dy);
            double nx = -dy / len, ny = dx / len;
            var moves = new List<(SketchPoint p, Point2d to)>();
            foreach (var p in new[] { line.StartSketchPoint, line.EndSketchPoint })
            {
                double shift = sign * value - SignedDistance(reference, p.Geometry);
                var q = new Point2d(p.Geometry.X + nx * shift, p.Geometry.Y + ny * shift);
                var other = Entities.OfType<SketchLine>().FirstOrDefault(l => l != line && (l.StartSketchPoint == p || l.EndSketchPoint == p));
                Point2d to = null;
                if (other != null)
                {
                    var far = other.StartSketchPoint == p ? other.EndSketchPoint : other.StartSketchPoint;
                    to = Intersect(q, new Point2d(q.X + dx, q.Y + dy), far.Geometry, p.Geometry);
                }
                moves.Add((p, to ?? q));
            }
            foreach (var m in moves) m.p.Geometry = m.to;
        }

        /// <summary>A straight slot: side line, end arc, side line, end arc, centre line, centre point.</summary>
        public SketchEntitiesEnumerator AddStraightSlotBySlotCenter(Point2d center1, Point2d center2, double width)
        {
            double dx = center2.X - center1.X, dy = center2.Y - center1.Y, len = Math.Sqrt(dx * dx + dy * dy), r = width / 2;
            double nx = -dy / len * r, ny = dx / len * r;
            SketchPoint P(Point2d c, double s) => NewPoint(new Point2d(c.X + nx * s, c.Y + ny * s));
            SketchPoint a1 = P(center1, 1), a2 = P(center2, 1), b2 = P(center2, -1), b1 = P(center1, -1);
            SketchPoint c1 = NewPoint(center1), c2 = NewPoint(center2);
            SketchArc Arc(SketchPoint s, SketchPoint e, SketchPoint c) { var a = new SketchArc { Sketch = this, StartSketchPoint = s, EndSketchPoint = e, CenterSketchPoint = c }; Entities.Add(a); return a; }
            var centre = AddLine(c1, c2);
            centre.Construction = true;
            return new SketchEntitiesEnumerator(new object[] { AddLine(a1, a2), Arc(a2, b2, c2), AddLine(b2, b1), Arc(b1, a1, c1), centre, c1 });
        }

        /// <summary>The closed loops of non-construction lines and arcs, as corner lists.</summary>
        internal List<List<Point2d>> ClosedLoops()
        {
            var free = Entities.Where(e => !e.Construction).ToList();
            var loops = new List<List<Point2d>>();
            while (free.Count > 0)
            {
                var first = free[0]; free.RemoveAt(0);
                var loop = new List<Point2d> { first.StartSketchPoint.Geometry };
                var at = first.EndSketchPoint;
                while (at != first.StartSketchPoint)
                {
                    var next = free.FirstOrDefault(e => e.StartSketchPoint == at || e.EndSketchPoint == at);
                    if (next == null) { loop = null; break; }
                    free.Remove(next);
                    loop.Add(at.Geometry);
                    at = next.StartSketchPoint == at ? next.EndSketchPoint : next.StartSketchPoint;
                }
                if (loop != null) loops.Add(loop);
            }
            return loops;
        }

        internal static double Area(List<Point2d> loop) =>
            loop.Select((p, i) => p.X * loop[(i + 1) % loop.Count].Y - loop[(i + 1) % loop.Count].X * p.Y).Sum() / 2;
    }
}
