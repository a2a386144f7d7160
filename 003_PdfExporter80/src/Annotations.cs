/*
 * Converts the annotations stored on one LFSO80Lib page into iTextSharp PDF annotations and adds
 * them through a PdfWriter. An Annotations object wraps one ILFPage. For each annotation kind,
 * WriteAnnotations pulls the items through GetAnnotations and maps their geometry into PDF space
 * with LfCoordinates.TransformToPdf. It then builds a PdfAnnotation, copies shared properties onto
 * it with LfAnnotationPropertyMap.LfToPdf, and hands it to writer.AddAnnotation.
 * IndicateRedactions is a separate public pass, meant to be called after WriteAnnotations. Stamps
 * and bitmaps are rendered to PNG and embedded as appearance streams, and markup kinds are
 * described with quad point arrays.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Drawing;
using iTextSharp.text;
using iTextSharp.text.pdf;
using LFSO80Lib;
using System.Drawing.Imaging;
using System.IO;
using Rectangle = iTextSharp.text.Rectangle;
using Image = iTextSharp.text.Image;

namespace PdfExporter80
{
    class Annotations
    {
        /// <summary>
        /// The page every Write method reads its annotations from; it is set once in the
        /// constructor and never replaced.
        /// </summary>
        ILFPage m_page;

        public Annotations(ILFPage page)
        {
            this.m_page = page;
        }

        /// <summary>
        /// Each call adds its annotations in the order listed, so this sequence is the order the
        /// annotations reach the page's annotation list. Every kind shares the same coords and
        /// writer.
        /// </summary>
        public void WriteAnnotations(LfCoordinates coords, PdfWriter writer)
        {
            WriteStickyNotes(coords, writer);
            WriteImageHighlights(coords,writer);
            WriteImageStrikeouts(coords,writer);
            WriteImageUnderlines(coords,writer);
            WriteStamps(coords,writer);
            WriteBitmaps(coords, writer);
            WriteVectorAnnotations(coords, writer);
            WriteAttachmentAnnotations(coords, writer);
            WriteLineAnnotations(coords, writer);
            WriteRectangleAnnotations(coords, writer);
            WriteCalloutAnnotations(coords, writer);
            WriteTextboxAnnotations(coords, writer);
        }

        public void IndicateRedactions(LfCoordinates coords, PdfWriter writer)
        {
            // Make sure this runs last. We don't want any annotations to be drawn after
            // we draw the gray bar
            
            foreach (ILFLinkedAnnotation linkedAnnot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_REDACTION))
            {
                // Linked annotations number their rectangles from 1, so index i maps to
                // get_Rectangle(i + 1).
                for (int i = 0; i < linkedAnnot.RectangleCount; i++)
                {
                    ILFRectangle r = (ILFRectangle)linkedAnnot.get_Rectangle(i + 1);
                    // Each redacted rectangle becomes its own semi-transparent square, built the
                    // same way as an image highlight.
                    PdfAnnotation annot = MakeImageHighlight(coords, writer, r, linkedAnnot.Comment);
                    new PdfExporter80.Util.LfAnnotationPropertyMap(annot, linkedAnnot).LfToPdf(coords);
                    // IC is the interior fill colour as RGB components from 0 to 1, so 0.5 on each
                    // is mid gray. Putting it after LfToPdf replaces any IC the property map may
                    // have set, so the gray always wins.
                    annot.Put(new PdfName("IC"), new PdfArray(new float[] { 0.5f, 0.5f, 0.5f }));
                    writer.AddAnnotation(annot);
                }
            }
        }

        /// <summary>
        /// A lazy iterator over one annotation type using the page's 1-based indexes. The count is
        /// re-read on every pass of the loop, and nothing is fetched until the caller enumerates.
        /// </summary>
        IEnumerable GetAnnotations(Annotation_Type type)
        {
            for (int i = 1; i <= this.m_page.get_AnnotationCount(type); i++)
            {
                yield return this.m_page.get_Annotation(type,i);
            }
        }

        /// <summary>
        /// Callouts are written as FreeText annotations on the transformed rectangle. Text, colours
        /// and other details come only from the property map.
        /// </summary>
        void WriteCalloutAnnotations(LfCoordinates coord, PdfWriter writer)
        {
            foreach (ILFCalloutAnnotation anot in GetAnnotations(Annotation_Type.ANNOTATION_TYPE_CALLOUT))
            {
                Rectangle r = coord.TransformToPdf((ILFRectangle)anot.Rectangle);
                PdfAnnotation annot = new PdfAnnotation(writer, r);
                annot.Put(PdfName.Subtype, new PdfName("FreeText"));
                new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coord);
                writer.AddAnnotation(annot);
            }
        }

        /// <summary>
        /// Textbox annotations (ANNOTATION_TYPE_TEXT) follow the same path as callouts and also
        /// become FreeText.
        /// </summary>
        void WriteTextboxAnnotations(LfCoordinates coord, PdfWriter writer)
        {
            foreach (ILFTextboxAnnotation anot in GetAnnotations(Annotation_Type.ANNOTATION_TYPE_TEXT))
            {
                Rectangle r = coord.TransformToPdf((ILFRectangle)anot.Rectangle);
                PdfAnnotation annot = new PdfAnnotation(writer, r);
                annot.Put(PdfName.Subtype, new PdfName("FreeText"));
                new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coord);
                writer.AddAnnotation(annot);
            }
        }

        void WriteRectangleAnnotations(LfCoordinates coord, PdfWriter writer)
        {
            foreach (ILFRectangleAnnotation anot in GetAnnotations(Annotation_Type.ANNOTATION_TYPE_RECTANGLE))
            {
                Rectangle r = coord.TransformToPdf((ILFRectangle)anot.Rectangle);

                PdfAnnotation annot = null;
                // The last argument of CreateSquareCircle picks Square when true and Circle when
                // false. Only BOX_STYLE_ELLIPSE gives a circle; rounded rectangles and any other
                // style fall through to a plain square.
                switch (anot.BoxStyle)
                {
                    case Box_Style.BOX_STYLE_ELLIPSE:
                        annot = PdfAnnotation.CreateSquareCircle(writer, r, anot.Comment, false);
                        break;
                    case Box_Style.BOX_STYLE_RECTANGLE:
                    case Box_Style.BOX_STYLE_ROUNDED_RECT:
                    default:
                        annot = PdfAnnotation.CreateSquareCircle(writer, r, anot.Comment, true);
                        break;
                }

                new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coord);
                writer.AddAnnotation(annot);
            }
        }

        void WriteLineAnnotations(LfCoordinates coords, PdfWriter writer)
        {
            // Arrow annotations are exported as PDF Line annotations between the two transformed
            // endpoints.
            foreach (ILFLineAnnotation anot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_ARROW))
            {
                Point p1 = coords.TransformToPdf((ILFPoint)anot.BeginPosition);
                Point p2 = coords.TransformToPdf((ILFPoint)anot.EndPosition);
                // Need rectangle
                Rectangle position = new Rectangle(
                    Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                    Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y));

                // The endpoints keep their original direction here, while position is only their
                // bounding box. For example, p1 (100, 200) and p2 (50, 300) give the box (50,
                // 200)-(100, 300), and the line still runs from p1 to p2.
                PdfAnnotation annot = PdfAnnotation.CreateLine(writer,
                    position,
                    anot.Comment,
                    p1.X,
                    p1.Y,
                    p2.X,
                    p2.Y);

                new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                writer.AddAnnotation(annot);
            }
        }

        void WriteAttachmentAnnotations(LfCoordinates coords, PdfWriter writer)
        {
            foreach (ILFAttachmentAnnotation anot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_ATTACHMENT))
            {
                // The 36-unit box is centred on the transformed point: 18 each way from p.
                Point p = coords.TransformToPdf((ILFPoint)anot.Position);
                // Make this at least big enough to click, regardless of scaling.
                Rectangle r = new Rectangle(p.X - 18, p.Y - 18, p.X + 18, p.Y + 18);

                ILFAttachmentReadStream read = (ILFAttachmentReadStream)anot.ReadStream;
                // The stream is opened before the try, and the finally block closes it even if
                // reading or building the annotation throws.
                read.Open();
                try
                {
                    MemoryStream ms = new MemoryStream();
                    byte[] buf;
                    // Reads chunks of up to 4096 bytes until ReadData returns an empty array,
                    // appending each chunk. An empty attachment ends after the first read and
                    // embeds zero bytes.
                    while ((buf = (byte[])read.ReadData(4096)).Length > 0)
                    {
                        ms.Write(buf, 0, buf.Length);
                    }

                    // The whole file is embedded in the PDF, and the LF filename is passed both as
                    // the stored file name and as the displayed name.
                    PdfAnnotation annot =
                        PdfAnnotation.CreateFileAttachment(writer,
                          r,
                          anot.Comment,
                          ms.ToArray(),
                          anot.Filename,
                          anot.Filename);

                    new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                    writer.AddAnnotation(annot);
                }
                finally { read.Close(); }
            }
        }

        void WriteStickyNotes(LfCoordinates coords, PdfWriter writer)
        {
            foreach (ILFStickyNote anot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_SNOTE))
            {
                Point p = coords.TransformToPdf((ILFPoint)anot.Position);

                // Make this at least big enough to click, regardless of scaling.
                Rectangle r = new Rectangle(p.X-18, p.Y-18, p.X+18, p.Y+18);
                // The creator's name becomes the note's title and the note text its contents.
                // Passing false creates the popup closed, and the null icon argument leaves the
                // icon to the library.
                PdfAnnotation annot = PdfAnnotation.CreateText(writer, r, anot.CreatorName, anot.Text, false, null);
                new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                writer.AddAnnotation(annot);
            }
        }

        void WriteVectorAnnotations(LfCoordinates coords, PdfWriter writer)
        {
            // Each vector becomes one Ink annotation, with its bounding box gathered from every
            // transformed point.
            foreach (ILFVectorAnnotation anot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_VECTOR))
            {
                // Calculate bounds
                float minX = float.MaxValue;
                float maxX = float.MinValue;
                float minY = float.MaxValue;
                float maxY = float.MinValue;
                PdfArray arr = new PdfArray();

                PdfArray subPath = null;
                foreach (ILFPoint p in anot)
                {
                    // A null point ends the current stroke. The next real point starts a new
                    // sub-array, so leading or repeated nulls never add an empty stroke.
                    if (p == null)
                    {
                        subPath = null;
                        continue;
                    }

                    Point transP = coords.TransformToPdf(p);
                    minX = Math.Min(minX, transP.X);
                    minY = Math.Min(minY, transP.Y);
                    maxX = Math.Max(maxX, transP.X);
                    maxY = Math.Max(maxY, transP.Y);

                    // InkList is an array of strokes, each a flat list of x, y pairs. For example,
                    // points A, B, null, C give [[Ax Ay Bx By] [Cx Cy]].
                    if (subPath == null)
                    {
                        subPath = new PdfArray();
                        arr.Add(subPath);
                    }
                    subPath.Add(new PdfNumber(transP.X));
                    subPath.Add(new PdfNumber(transP.Y));
                }

                Rectangle r = new Rectangle(minX, minY, maxX, maxY);

                PdfAnnotation annot = new PdfAnnotation(writer, r);
                annot.Put(PdfName.Subtype, PdfName.Ink);
                annot.Put(PdfName.Inklist, arr);

                new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                writer.AddAnnotation(annot);
            }

            // Handle also highlighted vector annotations
            foreach (ILFVectorAnnotation anot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_HIGHLIGHTED_VECTOR))
            {
                // Calculate bounds
                float minX = float.MaxValue;
                float maxX = float.MinValue;
                float minY = float.MaxValue;
                float maxY = float.MinValue;
                PdfArray arr = new PdfArray();

                PdfArray subPath = null;
                foreach (ILFPoint p in anot)
                {
                    if (p == null)
                    {
                        subPath = null;
                        continue;
                    }

                    Point transP = coords.TransformToPdf(p);
                    minX = Math.Min(minX, transP.X);
                    minY = Math.Min(minY, transP.Y);
                    maxX = Math.Max(maxX, transP.X);
                    maxY = Math.Max(maxY, transP.Y);

                    if (subPath == null)
                    {
                        subPath = new PdfArray();
                        arr.Add(subPath);
                    }
                    subPath.Add(new PdfNumber(transP.X));
                    subPath.Add(new PdfNumber(transP.Y));
                }

                Rectangle r = new Rectangle(minX, minY, maxX, maxY);

                PdfAnnotation annot = new PdfAnnotation(writer, r);
                annot.Put(PdfName.Subtype, PdfName.Ink);
                annot.Put(PdfName.Inklist, arr);

                new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                writer.AddAnnotation(annot);
            }
        }

        /// <summary>
        /// Splits a vector's points into lists at each null point. Unlike the Ink code, it yields
        /// empty lists for leading, trailing or repeated nulls, so A, null, null, B gives [A], [],
        /// [B].
        /// </summary>
        static IEnumerable<List<ILFPoint>> GetSegments(ILFVectorAnnotation vec)
        {
            List<ILFPoint> out_list = new List<ILFPoint>();
            foreach (ILFPoint p in vec)
            {
                if (p == null)
                {
                    yield return out_list;
                    out_list = new List<ILFPoint>();
                    continue;
                }
                out_list.Add(p);
            }
            yield return out_list;
        }

        void WriteImageHighlights(LfCoordinates coords, PdfWriter writer)
        {
            foreach (ILFLinkedAnnotation anot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_IMAGE_HIGHLIGHT))
            {
                // Each rectangle of a linked highlight becomes a separate half-opaque square
                // annotation, and each copy receives the same mapped properties.
                for (int i = 0; i < anot.RectangleCount; i++)
                {
                    ILFRectangle r = (ILFRectangle)anot.get_Rectangle(i + 1);

                    PdfAnnotation annot = MakeImageHighlight(coords, writer, r, anot.Comment);
                    new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                    writer.AddAnnotation(annot);
                }
            }
        }

        /// <summary>
        /// Emits one text-markup annotation per linked annotation, covering all of its rectangles.
        /// pdfAnnotType is one of PdfAnnotation's MARKUP_ constants.
        /// </summary>
        void WriteImageMarkupAnnotations(LfCoordinates coords, PdfWriter writer, 
            Annotation_Type annotType, int pdfAnnotType)
        {
            foreach (ILFLinkedAnnotation anot in this.GetAnnotations(annotType))
            {
                // Annotations with no rectangles are skipped, since there would be no box or quad
                // points to give.
                if (anot.RectangleCount > 0)
                {
                    // for now, might as well use the thing's bounding box.
                    Rectangle bounding = null;
                    
                    List<Rectangle> rList = new List<Rectangle>();
                    for (int i = 0; i < anot.RectangleCount; i++)
                    {
                        ILFRectangle r = (ILFRectangle)anot.get_Rectangle(i + 1);
                        Rectangle convRect = coords.TransformToPdf(r);
                        // The first rectangle seeds the bounding box, and each later one is merged
                        // into it through PdfWord.Combine.
                        if (bounding == null)
                        {
                            bounding = convRect;
                        }
                        else
                        {
                            
                            bounding = PdfWord.Combine(bounding, convRect);
                        }
                        
                        rList.Add(convRect);
                    }
                    string content = null;

                    // The annotation rectangle is the combined box, while the quad points keep one
                    // quad per rectangle, so each marked region is described on its own. The
                    // contents are passed as null.
                    PdfAnnotation annot = PdfAnnotation.CreateMarkup(writer,
                        bounding, content, pdfAnnotType, ToQuadPoints(rList));
                    new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                    
                    writer.AddAnnotation(annot);
                }
            }
        }

        void WriteImageStrikeouts(LfCoordinates coords, PdfWriter writer)
        {
            WriteImageMarkupAnnotations(coords, writer,
                Annotation_Type.ANNOTATION_TYPE_IMAGE_STRIKEOUT, PdfAnnotation.MARKUP_STRIKEOUT);
        }

        void WriteImageUnderlines(LfCoordinates coords, PdfWriter writer)
        {
            WriteImageMarkupAnnotations(coords, writer,
                Annotation_Type.ANNOTATION_TYPE_IMAGE_UNDERLINE, PdfAnnotation.MARKUP_UNDERLINE);
        }


        void WriteStamps(LfCoordinates coords, PdfWriter writer)
        {
            foreach (ILFStampAnnotation anot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_STAMP))
            {
                PdfAnnotation annot = MakeStamp(writer, anot, coords);
                new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                writer.AddAnnotation(annot);
            }
        }

        void WriteBitmaps(LfCoordinates coords, PdfWriter writer)
        {
            foreach (ILFBitmapAnnotation anot in this.GetAnnotations(Annotation_Type.ANNOTATION_TYPE_BITMAP))
            {
                // An ArgumentException while making, mapping or adding one bitmap is swallowed.
                // That bitmap is left out and the loop goes on to the next.
                try
                {
                    PdfAnnotation annot = MakeBitmap(writer, anot, coords);
                    new PdfExporter80.Util.LfAnnotationPropertyMap(annot, anot).LfToPdf(coords);
                    writer.AddAnnotation(annot);
                }
                catch (ArgumentException) {}
            }
        }

        /// <summary>
        /// Builds a Highlight markup whose single quad covers the transformed rectangle, at 0.5
        /// opacity.
        /// </summary>
        static PdfAnnotation MakeTextHighlight(LfCoordinates coords, PdfWriter writer, ILFRectangle location, string comment)
        {
            Rectangle rect = coords.TransformToPdf(location);
            PdfAnnotation annot = PdfAnnotation.CreateMarkup(writer,
                rect, comment, PdfAnnotation.MARKUP_HIGHLIGHT, ToQuadPoints(rect));
            SetOpacity(annot, 0.5f);

            return annot;
        }

        static PdfAnnotation MakeImageHighlight(LfCoordinates coords, PdfWriter writer, ILFRectangle location, string comment)
        {
            // The true argument makes this a Square annotation, not a Highlight markup. Image and
            // redaction highlights are drawn as half-opaque boxes.
            PdfAnnotation annot = PdfAnnotation.CreateSquareCircle(
                writer, coords.TransformToPdf(location), 
                comment, true);

            SetOpacity(annot, 0.5f);
            return annot;
        }

        /// <summary>
        /// Returns one quad as eight floats in the order (Left, Top), (Right, Top), (Left, Bottom),
        /// (Right, Bottom). For example, a rectangle with Left 10, Bottom 20, Right 110 and Top 40
        /// gives {10, 40, 110, 40, 10, 20, 110, 20}.
        /// </summary>
        static float[] ToQuadPoints(Rectangle r)
        {
            return new float[] { r.Left, r.Top,
                r.Right, r.Top,
                r.Left , r.Bottom ,
                r.Right, r.Bottom };
        }

        /// <summary>
        /// Concatenates the quads of every rectangle, giving 8 floats per rectangle in input order.
        /// Two rectangles yield 16 floats, and an empty input yields an empty array.
        /// </summary>
        static float[] ToQuadPoints(IEnumerable<Rectangle> rects)
        {
            List<float> qpList = new List<float>();
            // could use Combine on the overall bounding box but this preserves it better
            foreach (var rect in rects)
            {
                foreach (float f in ToQuadPoints(rect))
                {
                    qpList.Add(f);
                }
            }
            return qpList.ToArray();
        }

        /// <summary>
        /// Reads quad points in groups of 8 and takes elements 0, 1, 2 and 5 of each group as the
        /// rectangle's two corners. For the array {10, 40, 110, 40, 10, 20, 110, 20} it yields
        /// Rectangle(10, 40, 110, 20). The array length is expected to be a multiple of 8, or the
        /// element reads go past its end.
        /// </summary>
        public static IEnumerable<Rectangle> FromQuadPoints(PdfArray qp)
        {
            
            for (int i = 0; i < qp.ArrayList.Count; i += 8)
            {
                float lx = ((PdfNumber)qp.ArrayList[i]).FloatValue;
                float ly = ((PdfNumber)qp.ArrayList[i+1]).FloatValue;
                
                float ux = ((PdfNumber)qp.ArrayList[i + 2]).FloatValue;
                float uy = ((PdfNumber)qp.ArrayList[i + 5]).FloatValue;
                

                yield return new Rectangle(lx, ly, ux, uy);
            }
        }
        /// <summary>
        /// Renders the stamp through StampMaker into a System.Drawing image, then passes it to
        /// iText as PNG bytes.
        /// </summary>
        static PdfAnnotation MakeStamp(PdfWriter writer, ILFStampAnnotation stamp, LfCoordinates coords)
        {
            System.Drawing.Image img = StampMaker.GetImage(stamp);

            MemoryStream png = new MemoryStream();
            img.Save(png, ImageFormat.Png);
            Image itextImg = Image.GetInstance(png.ToArray());

            Rectangle r = coords.TransformToPdf((ILFRectangle)stamp.Rectangle);

            // Rotations of 90 and 270 swap when set as iText RotationDegrees, 180 stays 180, and
            // any other value leaves the image unrotated.
            switch (stamp.Rotation)
            {
                case (Rotation_Amount.ROTATION_90):
                    itextImg.RotationDegrees = 270;
                    break;
                case (Rotation_Amount.ROTATION_180):
                    itextImg.RotationDegrees = 180;
                    break;
                case (Rotation_Amount.ROTATION_270):
                    itextImg.RotationDegrees = 90;
                    break;
                default:
                    break;
            }

            // A new GUID names each stamp, so no two stamp annotations share a name.
            PdfAnnotation annot = PdfAnnotation.CreateStamp(writer,
                r,
                stamp.Comment, Guid.NewGuid().ToString());

            // The appearance matches the turned image's size with the image at its origin. The
            // viewer scales that box onto the annotation rectangle, so the stamp fills r whatever
            // the pixel size.
            itextImg.SetAbsolutePosition(0, 0);

            // Need to create a ful page, but leave the image in the lower left corner at 0, 0, to make it align
            // with the annot rect
            PdfAppearance app = writer.DirectContent.CreateAppearance(
                itextImg.ScaledWidth,
                itextImg.ScaledHeight);
            app.AddImage(itextImg);
            annot.SetAppearance(PdfName.N, app);
            return annot;


        }

        /// <summary>
        /// Works like MakeStamp but applies no rotation, and the appearance box uses the image's
        /// unscaled Width and Height. The PNG bytes from StampMaker are embedded as they are.
        /// </summary>
        static PdfAnnotation MakeBitmap(PdfWriter writer, ILFBitmapAnnotation bmp, LfCoordinates coords)
        {
            System.Drawing.Image img = StampMaker.GetImage(bmp);

            MemoryStream png = new MemoryStream();
            img.Save(png, ImageFormat.Png);
            iTextSharp.text.Image itextImg = iTextSharp.text.Image.GetInstance(png.ToArray());

            // The rectangle fixes where the bitmap sits on the page, and the appearance is mapped
            // onto it.
            Rectangle r = coords.TransformToPdf((ILFRectangle)bmp.Rectangle);

            PdfAnnotation annot = PdfAnnotation.CreateStamp(writer,
                r,
                bmp.Comment, Guid.NewGuid().ToString());

            // The image sits at the appearance's origin, so it lines up with the lower-left corner
            // of the annotation rectangle.
            itextImg.SetAbsolutePosition(0, 0);

            // Need to create a ful page, but leave the image in the lower left corner at 0, 0, to make it align
            // with the annot rect
            PdfAppearance app = writer.DirectContent.CreateAppearance(
                itextImg.Width,
                itextImg.Height);
            app.AddImage(itextImg);
            annot.SetAppearance(PdfName.N, app);
            return annot;
            
        }

        /// <summary>
        /// Sets CA, the annotation's constant opacity. Both callers pass 0.5.
        /// </summary>
        static void SetOpacity(PdfAnnotation annot, float op)
        {
            // Expect opacity between 1 and zero
            annot.Put(PdfName.CA, new PdfNumber(op));
        }
    }
}
