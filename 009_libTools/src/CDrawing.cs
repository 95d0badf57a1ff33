using System.Drawing;

namespace libTools
{
    public static class CDrawing
    {
        public enum RectToPointsModes
        {
            /// <summary>
            /// Top-left, top-right, bottom-right, bottom-left: clockwise on screen, where y grows down.
            /// </summary>
            clockwise
        }

        /// <summary>
        /// The four corners of rect in the order mode names; right and bottom are rect.Right and
        /// rect.Bottom, so PointsToRectangle gives rect back.
        /// </summary>
        public static Point[] RectangleToPoints(Rectangle rect, RectToPointsModes mode)
        {
            return new Point[]
            {
                new Point(rect.Left, rect.Top),
                new Point(rect.Right, rect.Top),
                new Point(rect.Right, rect.Bottom),
                new Point(rect.Left, rect.Bottom),
            };
        }

        /// <summary>
        /// The smallest rectangle holding every point; empty for no points.
        /// </summary>
        public static Rectangle PointsToRectangle(Point[] points)
        {
            if (points.Length == 0) return Rectangle.Empty;
            int l = points[0].X, t = points[0].Y, r = l, b = t;
            foreach (Point p in points)
            {
                if (p.X < l) l = p.X;
                if (p.X > r) r = p.X;
                if (p.Y < t) t = p.Y;
                if (p.Y > b) b = p.Y;
            }
            return Rectangle.FromLTRB(l, t, r, b);
        }
    }
}
