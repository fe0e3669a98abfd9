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
    }
}
