// Stand-in for the CAD host's geometry API (namespace Inventor): points, vectors, matrices,
// transient geometry and measuring, all computed from coordinates (lengths in cm, angles in radians).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Inventor
{
    /// <summary>
    /// Imitates the host's points, vectors, matrices, transient geometry, bodies and measuring
    /// tools, computing everything directly from coordinates. Edges are straight segments and faces
    /// are flat polygons.
    /// </summary>
    public class Point
    {
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }
        public Point(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double DistanceTo(Point p) => (this - p).Length;
        public static Point operator +(Point a, Point b) => new Point(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Point operator -(Point a, Point b) => new Point(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Point operator *(Point a, double s) => new Point(a.X * s, a.Y * s, a.Z * s);
        internal double Dot(Point b) => X * b.X + Y * b.Y + Z * b.Z;
        internal Point Cross(Point b) => new Point(Y * b.Z - Z * b.Y, Z * b.X - X * b.Z, X * b.Y - Y * b.X);
        internal double Length => Math.Sqrt(Dot(this));
        internal Point Unit => Length == 0 ? this : this * (1 / Length);
        public override string ToString() => $"({X:0.###}, {Y:0.###}, {Z:0.###})";
    }

    public class Point2d
    {
        public double X { get; set; }
        public double Y { get; set; }
        public Point2d(double x, double y) { X = x; Y = y; }
        public double DistanceTo(Point2d p) => Math.Sqrt((X - p.X) * (X - p.X) + (Y - p.Y) * (Y - p.Y));
    }

    public class Vector
    {
        public double X, Y, Z;
        public Vector(double x, double y, double z) { X = x; Y = y; Z = z; }
        internal Point P => new Point(X, Y, Z);
    }

    public class UnitVector
    {
        internal Point P;
        internal UnitVector(Point p) { P = p.Unit; }
        public Vector AsVector() => new Vector(P.X, P.Y, P.Z);
    }

    public class Vector2d
    {
        public double X { get; set; }
        public double Y { get; set; }
        public Vector2d(double x, double y) { X = x; Y = y; }
        public void ScaleBy(double s) { X *= s; Y *= s; }
    }

    public class UnitVector2d
    {
        double x, y;
        internal UnitVector2d(double dx, double dy) { var l = Math.Sqrt(dx * dx + dy * dy); x = dx / l; y = dy / l; }
        public Vector2d AsVector() => new Vector2d(x, y);
    }

    public class LineSegment
    {
        public Point StartPoint { get; }
        public Point EndPoint { get; }
        public LineSegment(Point a, Point b) { StartPoint = a; EndPoint = b; }
        public UnitVector Direction => new UnitVector(EndPoint - StartPoint);
        public Point MidPoint => (StartPoint + EndPoint) * 0.5;

        /// <summary>The points where the segment meets the plane, or Nothing when it does not.</summary>
        public ObjectsEnumerator IntersectWithSurface(Plane plane, double tolerance = 0)
        {
            var d = EndPoint - StartPoint;
            var den = d.Dot(plane.Normal);
            if (Math.Abs(den) < 1e-12) return null;
            var t = (plane.RootPoint - StartPoint).Dot(plane.Normal) / den;
            if (t < -1e-9 || t > 1 + 1e-9) return null;
            return new ObjectsEnumerator(new object[] { StartPoint + d * t });
        }
    }

    public class LineSegment2d
    {
        public Point2d StartPoint { get; }
        public Point2d EndPoint { get; }
        public LineSegment2d(Point2d a, Point2d b) { StartPoint = a; EndPoint = b; }
        public UnitVector2d Direction => new UnitVector2d(EndPoint.X - StartPoint.X, EndPoint.Y - StartPoint.Y);
        public Point2d MidPoint => new Point2d((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2);
    }

    public class Plane
    {
        public Point RootPoint { get; }
        public Point Normal { get; }
        internal Plane(Point root, Point normal) { RootPoint = root; Normal = normal.Unit; }
    }

    public class Box
    {
        internal Point Min, Max;
        public void Extend(Point p)
        {
            Min = Min == null ? p : new Point(Math.Min(Min.X, p.X), Math.Min(Min.Y, p.Y), Math.Min(Min.Z, p.Z));
            Max = Max == null ? p : new Point(Math.Max(Max.X, p.X), Math.Max(Max.Y, p.Y), Math.Max(Max.Z, p.Z));
        }
    }

    /// <summary>A 4x4 transformation, applied as M * p.</summary>
    public class Matrix
    {
        internal double[,] M = { { 1, 0, 0, 0 }, { 0, 1, 0, 0 }, { 0, 0, 1, 0 }, { 0, 0, 0, 1 } };
        internal Point Apply(Point p) => new Point(
            M[0, 0] * p.X + M[0, 1] * p.Y + M[0, 2] * p.Z + M[0, 3],
            M[1, 0] * p.X + M[1, 1] * p.Y + M[1, 2] * p.Z + M[1, 3],
            M[2, 0] * p.X + M[2, 1] * p.Y + M[2, 2] * p.Z + M[2, 3]);

        /// <summary>Rotation by angle (radians) about the axis through center (Rodrigues).</summary>
        public void SetToRotation(double angle, Vector axis, Point center)
        {
            var k = axis.P.Unit;
            double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            var r = new double[,] {
                { t * k.X * k.X + c, t * k.X * k.Y - s * k.Z, t * k.X * k.Z + s * k.Y },
                { t * k.X * k.Y + s * k.Z, t * k.Y * k.Y + c, t * k.Y * k.Z - s * k.X },
                { t * k.X * k.Z - s * k.Y, t * k.Y * k.Z + s * k.X, t * k.Z * k.Z + c } };
            M = new double[4, 4];
            for (int i = 0; i < 3; i++)
            {
                for (int j = 0; j < 3; j++) M[i, j] = r[i, j];
                M[i, 3] = new[] { center.X, center.Y, center.Z }[i] - (r[i, 0] * center.X + r[i, 1] * center.Y + r[i, 2] * center.Z);
            }
            M[3, 3] = 1;
        }

        internal static Matrix FromAxes(Point origin, Point x, Point y, Point z)
        {
            var m = new Matrix();
            var cols = new[] { x, y, z, origin };
            for (int j = 0; j < 4; j++) { m.M[0, j] = cols[j].X; m.M[1, j] = cols[j].Y; m.M[2, j] = cols[j].Z; }
            return m;
        }
    }

    public class TransientGeometry
    {
        public Point CreatePoint(double x = 0, double y = 0, double z = 0) => new Point(x, y, z);
        public Point2d CreatePoint2d(double x = 0, double y = 0) => new Point2d(x, y);
        public LineSegment CreateLineSegment(Point a, Point b) => new LineSegment(a, b);
        public LineSegment2d CreateLineSegment2d(Point2d a, Point2d b) => new LineSegment2d(a, b);
        public Matrix CreateMatrix() => new Matrix();
        public Box CreateBox() => new Box();
    }

    public class TransientBRep
    {
        /// <summary>A box body; its faces come top (high Z), bottom (low Z), then the four sides.</summary>
        public SurfaceBody CreateSolidBlock(Box box)
        {
            Point a = box.Min, b = box.Max;
            Func<double, double, double, Point> p = (x, y, z) => new Point(x, y, z);
            var bottom = new[] { p(a.X, a.Y, a.Z), p(a.X, b.Y, a.Z), p(b.X, b.Y, a.Z), p(b.X, a.Y, a.Z) };
            var body = SurfaceBody.Prism(bottom, new Point(0, 0, b.Z - a.Z));
            body.Faces.List.Reverse(0, 2);
            return body;
        }

        public void Transform(SurfaceBody body, Matrix matrix)
        {
            foreach (Vertex v in body.Vertices) v.Point = matrix.Apply(v.Point);
            foreach (Face f in body.Faces) f.Polygon = f.Polygon.Select(matrix.Apply).ToList();
        }
    }

    public enum InferredTypeEnum { kNoInference = 0 }

    /// <summary>Distances and angles between points, vertices, edges, faces, work planes and sketch entities.</summary>
    public class MeasureTools
    {
        /// <summary>
        /// Only straight edges and flat polygon faces are measured here, so Inventor's curved
        /// geometry has no counterpart. Any argument type that Shapes does not list throws
        /// ArgumentException.
        /// </summary>
        public double GetMinimumDistance(object a, object b, InferredTypeEnum ia = 0, InferredTypeEnum ib = 0, object context = null)
        {
            var pa = Shapes(a); var pb = Shapes(b);
            return pa.SelectMany(x => pb.Select(y => Distance(x, y))).Min();
        }

        /// <summary>The angle between two lines, two planes, or a line and a plane: 0 to 90 degrees, in radians.</summary>
        public double GetAngle(object a, object b, object c = null)
        {
            Point da = Direction(a), db = Direction(b);
            double cos = Math.Abs(Math.Max(-1, Math.Min(1, da.Unit.Dot(db.Unit))));
            return IsLine(a) == IsLine(b) ? Math.Acos(cos) : Math.Asin(cos);
        }

        static bool IsLine(object o) => o is Edge || o is SketchLine;

        static Point Direction(object o)
        {
            switch (o)
            {
                case Edge e: return e.StopVertex.Point - e.StartVertex.Point;
                case SketchLine l: return l.EndSketchPoint.Geometry3d - l.StartSketchPoint.Geometry3d;
                case Face f: return f.Normal;
                case WorkPlane w: return w.Normal;
            }
            throw new ArgumentException("no direction for " + o);
        }

        // Each entity as a list of point sets: one point, a segment (2 points) or a planar polygon.
        internal static List<Point[]> Shapes(object o)
        {
            switch (o)
            {
                case Point p: return new List<Point[]> { new[] { p } };
                case Vertex v: return new List<Point[]> { new[] { v.Point } };
                case WorkPoint w: return new List<Point[]> { new[] { w.Point } };
                case Edge e: return new List<Point[]> { new[] { e.StartVertex.Point, e.StopVertex.Point } };
                case SketchLine l: return new List<Point[]> { new[] { l.StartSketchPoint.Geometry3d, l.EndSketchPoint.Geometry3d } };
                case SketchPoint s: return new List<Point[]> { new[] { s.Geometry3d } };
                case Face f: return new List<Point[]> { f.Polygon.ToArray() };
                // A work plane becomes a square of side 2e6 cm through the world origin,
                // regardless of its Origin, whereas Inventor measures to the unbounded plane.
                case WorkPlane w:
                    var u = Math.Abs(w.Normal.X) < 0.9 ? new Point(1, 0, 0).Cross(w.Normal).Unit : new Point(0, 1, 0).Cross(w.Normal).Unit;
                    var v2 = w.Normal.Cross(u);
                    const double big = 1e6;
                    return new List<Point[]> { new[] { u * big + v2 * big, u * -big + v2 * big, u * -big + v2 * -big, u * big + v2 * -big } };
            }
            throw new ArgumentException("cannot measure " + o);
        }

        internal static double Distance(Point[] a, Point[] b)
        {
            if (a.Length > 2 && b.Length > 2)
                return Math.Min(Edges(a).Min(s => Distance(s, b)), Edges(b).Min(s => Distance(s, a)));
            if (a.Length > 2) return Distance(b, a);
            if (b.Length > 2)
            {
                if (a.Length == 1) return PointPolygon(a[0], b);
                var n = Normal(b);
                double da = (a[0] - b[0]).Dot(n), db = (a[1] - b[0]).Dot(n);
                if (da * db < 0)
                {
                    var hit = a[0] + (a[1] - a[0]) * (da / (da - db));
                    if (Inside(hit, b, n)) return 0;
                }
                return Math.Min(Math.Min(PointPolygon(a[0], b), PointPolygon(a[1], b)), Edges(b).Min(s => Distance(a, s)));
            }
            if (a.Length == 1 && b.Length == 1) return a[0].DistanceTo(b[0]);
            if (a.Length == 1) return PointSegment(a[0], b[0], b[1]);
            if (b.Length == 1) return PointSegment(b[0], a[0], a[1]);
            return SegmentSegment(a[0], a[1], b[0], b[1]);
        }

        static IEnumerable<Point[]> Edges(Point[] poly) => poly.Select((p, i) => new[] { p, poly[(i + 1) % poly.Length] });

        internal static Point Normal(IList<Point> poly)
        {
            var n = new Point(0, 0, 0);
            for (int i = 0; i < poly.Count; i++) n = n + poly[i].Cross(poly[(i + 1) % poly.Count]);
            return n.Unit;
        }

        internal static bool Inside(Point p, IList<Point> poly, Point n)
        {
            for (int i = 0; i < poly.Count; i++)
            {
                var a = poly[i]; var b = poly[(i + 1) % poly.Count];
                if ((b - a).Cross(p - a).Dot(n) < -1e-9) return false;
            }
            return true;
        }

        internal static Point ClosestOnPolygon(Point p, IList<Point> poly)
        {
            var n = Normal(poly);
            var proj = p - n * (p - poly[0]).Dot(n);
            if (Inside(proj, poly, n) || Inside(proj, poly.Reverse().ToList(), n)) return proj;
            return Edges(poly.ToArray()).Select(s => ClosestOnSegment(p, s[0], s[1])).OrderBy(q => q.DistanceTo(p)).First();
        }

        static double PointPolygon(Point p, Point[] poly) => ClosestOnPolygon(p, poly).DistanceTo(p);

        internal static Point ClosestOnSegment(Point p, Point a, Point b)
        {
            var d = b - a; var l = d.Dot(d);
            var t = l == 0 ? 0 : Math.Max(0, Math.Min(1, (p - a).Dot(d) / l));
            return a + d * t;
        }

        static double PointSegment(Point p, Point a, Point b) => ClosestOnSegment(p, a, b).DistanceTo(p);

        static double SegmentSegment(Point p1, Point q1, Point p2, Point q2)
        {
            Point d1 = q1 - p1, d2 = q2 - p2, r = p1 - p2;
            double a = d1.Dot(d1), e = d2.Dot(d2), f = d2.Dot(r), c = d1.Dot(r), b = d1.Dot(d2), den = a * e - b * b;
            double s = den > 1e-12 ? Math.Max(0, Math.Min(1, (b * f - c * e) / den)) : 0;
            double t = e > 0 ? (b * s + f) / e : 0;
            if (t < 0) { t = 0; s = a > 0 ? Math.Max(0, Math.Min(1, -c / a)) : 0; }
            else if (t > 1) { t = 1; s = a > 0 ? Math.Max(0, Math.Min(1, (b - c) / a)) : 0; }
            var d = Math.Min((p1 + d1 * s).DistanceTo(p2 + d2 * t), Math.Min(PointSegment(p1, p2, q2), PointSegment(q1, p2, q2)));
            return Math.Min(d, Math.Min(PointSegment(p2, p1, q1), PointSegment(q2, p1, q1)));
        }
    }
}
