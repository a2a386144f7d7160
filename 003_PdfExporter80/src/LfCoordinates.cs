/*
 * Converts points and rectangles between a page image's pixel coordinates and PDF coordinates at a
 * given rotation, handing every single-point conversion to one Transformation built from the image
 * and rotation. Rectangles are converted corner by corner and then re-sorted with min and max,
 * since the transform may change which corner is lowest or leftmost. Conversions from PDF write
 * into the caller's ILFPoint or ILFRectangle rather than returning a value.
 */
using System;
using iTextSharp.text;
using LFSO80Lib;
using System.Drawing;
using iTextSharp.text.pdf;
using Image = iTextSharp.text.Image;
using Rectangle = iTextSharp.text.Rectangle;

namespace PdfExporter80
{
    /// <summary>
    /// Use this class to stay in the realm of image coordinates and convert them to PdfCoords
    /// Note that image coords are in Image DPI and Pdf coordinates
    /// are 72 points per inch always. 
    /// </summary>
    class LfCoordinates
    {
        Transformation m_trans;
        public LfCoordinates(Image img, Rotation_Amount rot)
        {
            m_trans = new Transformation(img, rot);
        }

        public Point TransformToPdf(ILFPoint p)
        {
            return m_trans.TransformToPdf(new Point(p.x, p.y));
        }

        public Rectangle TransformToPdf(ILFRectangle r)
        {
            Point bl = new Point(r.Left, r.Bottom), tr = new Point(r.Right, r.Top);

            bl = m_trans.TransformToPdf(bl);
            tr = m_trans.TransformToPdf(tr);

            return new Rectangle(Math.Min(bl.X, tr.X), Math.Min(bl.Y, tr.Y),
                Math.Max(bl.X, tr.X), Math.Max(bl.Y, tr.Y));
        }

        public Rectangle TransformToPdf(Rectangle r)
        {
            // The float edges are truncated to whole units before transforming, so a Left of 10.9
            // becomes 10.
            Point bl = new Point((int)r.Left, (int)r.Bottom),
                tr = new Point((int)r.Right, (int)r.Top);

            bl = m_trans.TransformToPdf(bl);
            tr = m_trans.TransformToPdf(tr);

            return new Rectangle(Math.Min(bl.X, tr.X), Math.Min(bl.Y, tr.Y),
                Math.Max(bl.X, tr.X), Math.Max(bl.Y, tr.Y));
        }

        public void TransformFromPdf(ILFPoint p, float x, float y)
        {
            // PDF values are rounded to the nearest integer, so 10.4 becomes 10 and 10.6 becomes
            // 11; Math.Round's default sends exact halves to the even neighbour, so 10.5 becomes
            // 10 and 11.5 becomes 12.
            Point np = m_trans.TransformFromPdf(new Point((int)Math.Round(x),
                (int)Math.Round(y)));
            p.x = np.X;
            p.y = np.Y;
        }

        public void TransformFromPdf(ILFPoint p, PdfArray arr)
        {
            // The array is read as x then y; it needs at least two numeric entries, or the index
            // or the cast throws.
            TransformFromPdf(p,
                ((PdfNumber)arr.ArrayList[0]).FloatValue,
                ((PdfNumber)arr.ArrayList[1]).FloatValue);
        }

        public void TransformFromPdf(ILFRectangle rect, float x1, float y1, float x2, float y2)
        {
            Point p1 = new Point((int)Math.Round(x1),
                (int)Math.Round(y1));
            Point p2 = new Point((int)Math.Round(x2),
                (int)Math.Round(y2));

            p1 = m_trans.TransformFromPdf(p1);
            p2 = m_trans.TransformFromPdf(p2);

            // Top gets the smaller Y and Bottom the larger, which matches image coordinates where
            // Y grows downward.
            rect.Left = Math.Min(p1.X, p2.X);
            rect.Right = Math.Max(p1.X, p2.X);
            rect.Top = Math.Min(p1.Y, p2.Y);
            rect.Bottom = Math.Max(p1.Y, p2.Y);
        }

        public void TransformFromPdf(ILFRectangle rect, PdfArray arr)
        {
            // Reads four numeric entries as x1, y1, x2, y2; the two corners may come in either
            // order, because the overload above re-sorts them.
            TransformFromPdf(rect,
                ((PdfNumber)arr.ArrayList[0]).FloatValue,
                ((PdfNumber)arr.ArrayList[1]).FloatValue,
                ((PdfNumber)arr.ArrayList[2]).FloatValue,
                ((PdfNumber)arr.ArrayList[3]).FloatValue);
        }
    }
}
