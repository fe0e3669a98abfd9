using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace AddFlow.Internals
{
    /// <summary>
    /// Helper class to optain a list of points from a geometry
    /// </summary>
    static class GeometryPointExtractor
    {
        /// <summary>
        /// Returns a list of points from a geometry
        /// </summary>
        /// <param name="geometry">Geometry</param>
        /// <returns>List of points</returns>
        static internal PointCollection GetBorderPoints(Geometry geometry)
        {
            // Points of every figure are appended in order into one flat list, with no marker
            // where one figure ends and the next begins.
            PointCollection list = new PointCollection();

            // The outline turns curves and strokes into figure boundaries, so open or stroked
            // shapes still give a border.
            PathGeometry outlinedPathGeometry = geometry.GetOutlinedPathGeometry();

            // Calculates figures
            foreach (PathFigure flattenedFigure in outlinedPathGeometry.Figures)
            {
                // Flattening turns arcs and Béziers into line pieces, so only PolyLineSegment and
                // LineSegment remain to be handled below.
                PathFigure fig = flattenedFigure.GetFlattenedPathFigure();

                PathSegmentCollection segs = fig.Segments;
                list.Add(fig.StartPoint);

                // Calculates segments
                foreach (PathSegment seg in segs)
                {
                    // Any other segment type adds nothing to the list.
                    if (seg is PolyLineSegment)
                    {
                        PolyLineSegment pl = seg as PolyLineSegment;

                        for (int i = 0; i < pl.Points.Count; i++)
                            list.Add(pl.Points[i]);
                    }
                    else if (seg is LineSegment)
                    {
                        LineSegment ls = seg as LineSegment;

                        list.Add(ls.Point);
                    }
                } // foreach (PathSegment seg in segs)
            } // foreach (PathFigure flattenedFigure in outlinedPathGeometry.Figures)

            return list;
        }

        /// <summary>
        /// Returns the centre of a rectangle
        /// </summary>
        static internal Point GetCenter(Rect rect)
        {
            return new Point(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2);
        }

        /// <summary>
        /// Returns the middle of the segment from p1 to p2
        /// </summary>
        static internal Point GetMiddlePoint(Point p1, Point p2)
        {
            return new Point((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2);
        }

        /// <summary>
        /// Rotates a point around a centre by an angle in degrees, the way a RotateTransform does
        /// (clockwise on the screen, where Y grows downwards)
        /// </summary>
        static internal Point RotatePoint(Point p, Point center, double angle)
        {
            if (angle == 0)
                return p;
            double rad = angle * Math.PI / 180;
            double cos = Math.Cos(rad);
            double sin = Math.Sin(rad);
            double dx = p.X - center.X;
            double dy = p.Y - center.Y;
            return new Point(center.X + dx * cos - dy * sin, center.Y + dx * sin + dy * cos);
        }

        /// <summary>
        /// Rotates every point of the collection in place (see RotatePoint)
        /// </summary>
        static internal void RotatePoints(PointCollection points, Point center, double angle)
        {
            if (angle == 0)
                return;
            for (int i = 0; i < points.Count; i++)
                points[i] = RotatePoint(points[i], center, angle);
        }

        /// <summary>
        /// True when the three points lie on one horizontal or one vertical line
        /// </summary>
        static internal bool AreOrthogonalPointsAligned(Point p1, Point p2, Point p3)
        {
            return (p1.X == p2.X && p2.X == p3.X) || (p1.Y == p2.Y && p2.Y == p3.Y);
        }

        /// <summary>
        /// Returns the point where the line from the centre towards "from" crosses the border of
        /// the ellipse inscribed in rect, the ellipse being rotated by angle (degrees) around the
        /// centre. An empty ellipse, or "from" at the centre, gives the centre.
        /// </summary>
        static internal Point GetEllipseBorderPoint(Rect rect, Point from, Point center, double angle)
        {
            double a = rect.Width / 2;
            double b = rect.Height / 2;
            // The ellipse is axis-aligned in its own frame, so "from" is turned back into it.
            Point p = RotatePoint(from, center, -angle);
            double dx = p.X - center.X;
            double dy = p.Y - center.Y;
            if (a <= 0 || b <= 0 || (dx == 0 && dy == 0))
                return center;
            double t = 1 / Math.Sqrt((dx * dx) / (a * a) + (dy * dy) / (b * b));
            return RotatePoint(new Point(center.X + t * dx, center.Y + t * dy), center, angle);
        }

        /// <summary>
        /// Returns the point where the line from the centre towards "from" crosses the border of the
        /// closed polygon. Of the crossings between the centre and "from", the one nearest to
        /// "from" is taken; when "from" lies inside the polygon, the first crossing beyond it. With
        /// no crossing at all, the centre is returned.
        /// </summary>
        static internal Point GetPolygonBorderPoint(PointCollection polygon, Point from, Point center)
        {
            Vector d = from - center;
            if (polygon.Count < 2 || d.LengthSquared == 0)
                return center;
            double best = double.NaN;
            double beyond = double.NaN;
            for (int i = 0; i < polygon.Count; i++)
            {
                Point a = polygon[i];
                Point b = polygon[(i + 1) % polygon.Count];
                Vector e = b - a;
                double denom = Vector.CrossProduct(d, e);
                if (denom == 0)
                    continue;
                Vector ac = a - center;
                double t = Vector.CrossProduct(ac, e) / denom;
                double u = Vector.CrossProduct(ac, d) / denom;
                if (u < 0 || u > 1 || t < 0)
                    continue;
                if (t <= 1)
                {
                    if (double.IsNaN(best) || t > best)
                        best = t;
                }
                else if (double.IsNaN(beyond) || t < beyond)
                {
                    beyond = t;
                }
            }
            double tt = !double.IsNaN(best) ? best : beyond;
            if (double.IsNaN(tt))
                return center;
            return center + tt * d;
        }

        /// <summary>
        /// For the spline segment from p1 to p2 (p0 before it, p3 after it), returns the Bézier
        /// control point next to p2, which lies on the tangent of the curve at p2. Passing the
        /// last points of a spline as (n-3, n-2, n-1, n-1) gives a point from which a line to the
        /// last point follows the end of the curve.
        /// </summary>
        static internal Point GetCentralControlPointForSpline(Point p0, Point p1, Point p2, Point p3)
        {
            return new Point(p2.X - (p3.X - p1.X) / 6, p2.Y - (p3.Y - p1.Y) / 6);
        }

        /// <summary>
        /// Returns the point of the cubic Bézier curve p0..p3 at 90 % of its parameter range, near
        /// p3; a line from it to p3 follows the end of the curve.
        /// </summary>
        static internal Point CalculateBezierControlPointAtRatio(Point p0, Point p1, Point p2, Point p3)
        {
            const double t = 0.9;
            double u = 1 - t;
            double c0 = u * u * u;
            double c1 = 3 * u * u * t;
            double c2 = 3 * u * t * t;
            double c3 = t * t * t;
            return new Point(c0 * p0.X + c1 * p1.X + c2 * p2.X + c3 * p3.X,
                             c0 * p0.Y + c1 * p1.Y + c2 * p2.Y + c3 * p3.Y);
        }

        /// <summary>
        /// Adds to the polyline the points of the spline (Catmull-Rom) that goes through all the
        /// given points, the first point excepted, which is the start point of the figure. Each
        /// piece between two given points is cut into SplineSteps lines.
        /// </summary>
        static internal void AddPointsToPolyline(PolyLineSegment polyline, PointCollection points)
        {
            const int SplineSteps = 12;
            int n = points.Count;
            for (int i = 0; i < n - 1; i++)
            {
                // The end points are repeated so the curve starts and ends on them.
                Point p0 = points[i > 0 ? i - 1 : i];
                Point p1 = points[i];
                Point p2 = points[i + 1];
                Point p3 = points[i + 2 < n ? i + 2 : i + 1];
                for (int step = 1; step <= SplineSteps; step++)
                {
                    double t = (double)step / SplineSteps;
                    double t2 = t * t;
                    double t3 = t2 * t;
                    double x = 0.5 * (2 * p1.X + (p2.X - p0.X) * t + (2 * p0.X - 5 * p1.X + 4 * p2.X - p3.X) * t2
                        + (3 * p1.X - p0.X - 3 * p2.X + p3.X) * t3);
                    double y = 0.5 * (2 * p1.Y + (p2.Y - p0.Y) * t + (2 * p0.Y - 5 * p1.Y + 4 * p2.Y - p3.Y) * t2
                        + (3 * p1.Y - p0.Y - 3 * p2.Y + p3.Y) * t3);
                    polyline.Points.Add(new Point(x, y));
                }
            }
        }
    }
}
