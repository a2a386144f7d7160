/*
 * Turns the annotation dictionaries of one PDF page into annotations on an ILFPage.
 * AddAnnotationsToPage walks the page's annotation entries and picks an LF annotation type from
 * each /Subtype, and for text and shape subtypes from further keys as well. It maps geometry
 * through an LfCoordinates converter built from the page image, copies the remaining properties
 * with LfAnnotationPropertyMap, and updates the page after each annotation. Square and circle
 * entries without a Border entry are held back during the loop and afterwards combined by
 * MultipartAnnotationCollector into burst markers. An unknown subtype throws and ends the import
 * of that page's remaining annotations.
 */
using System;
using LFSO80Lib;
using PdfExporter80.Util;
using iTextSharp.text;
using iTextSharp.text.pdf;
using System.Collections.Generic;
using System.Collections;

namespace PdfExporter80.Importing
{
    class AnnotationReader
    {
        /// <summary>
        /// When true, stamp annotations skip appearance-stream parsing, and no LF stamp or bitmap
        /// is created for them.
        /// </summary>
        private static bool debug = false;

        public void AddAnnotationsToPage(IList<PdfObject> pageAnnotations, ILFPage page, PdfDictionary pageDict, Image pageImage)
        {
            // Collects borderless square and circle parts across the whole loop; they become
            // annotations only after every entry has been seen, because parts from different
            // entries are combined.
            MultipartAnnotationCollector multipartAnnotationCollector = new MultipartAnnotationCollector();
            
            // All conversions are made against the page image's size and resolution, with no
            // rotation.
            LfCoordinates converter = new LfCoordinates(pageImage, Rotation_Amount.Rotate_0);

            foreach (PdfObject annotRef in pageAnnotations)
            {
                PdfDictionary annot = (PdfDictionary)PdfReader.GetPdfObject(annotRef);
                PdfObject subtype = annot.Get(PdfName.Subtype);
                PdfArray rect = (PdfArray)annot.Get(PdfName.Rect);
                // Declared outside the branches so the attachment's bytes can be written after
                // page.Update at the end of the iteration.
                ILFAttachmentAnnotation attachmentAnnotation = null;
                byte[] attachmentAnnotationStream = null;
                LfAnnotationWrapper lfAnnotation = null;

                // A text or free text annotation with no CA entry becomes a sticky note. With a CA
                // entry it becomes a textbox when there is no AP or CL entry and a callout when there
                // is one; LfToPdf writes text boxes and callouts as free text.
                if (subtype.Equals(PdfName.Text) || subtype.Equals(PdfName.Freetext))
                {
                    // sticky note
                    if(annot.Get(PdfName.CA) == null)
                    {
                        // Sticky notes get no rectangle; only the position set after the branches
                        // applies to them.
                        ILFStickyNote note = (ILFStickyNote)page.AddAnnotation(Annotation_Type.Lf_Sticky_Note);
                        lfAnnotation = new LfAnnotationWrapper(note);

                    }
                    else if(annot.Get(PdfName.Ap) == null && annot.Get(new PdfName("CL")) == null)
                    {
                        ILFTextboxAnnotation textbox = (ILFTextboxAnnotation)page.AddAnnotation(Annotation_Type.Lf_Textbox);
                        lfAnnotation = new LfAnnotationWrapper(textbox);

                        // The text box takes its bounds from the annotation's Rect array.
                        converter.TransformFromPdf((ILFRectangle)textbox.Rectangle, rect);
                    }
                    else
                    {
                        ILFCalloutAnnotation callout = (ILFCalloutAnnotation)page.AddAnnotation(Annotation_Type.Lf_Callout);
                        lfAnnotation = new LfAnnotationWrapper(callout);

                        converter.TransformFromPdf((ILFRectangle)callout.Rectangle, rect);
                    }
                }
                else if(subtype.Equals(PdfName.Fileattachment))
                {
                    // embedded object

                    PdfDictionary fs = (PdfDictionary)PdfReader.GetPdfObject(annot.Get(PdfName.Fs));
                    // The F entry of the file specification becomes the LF attachment's file name.
                    String file = fs.Get(PdfName.F).ToString();
                    PdfDictionary ef = (PdfDictionary)PdfReader.GetPdfObject(fs.Get(PdfName.EF));
                    // The embedded file stream under EF/F is decoded now, but its bytes are
                    // written to the LF attachment only after the page update below.
                    PrStream stream = (PrStream)PdfReader.GetPdfObject(ef.Get(PdfName.F));
                    attachmentAnnotationStream = PdfReader.GetStreamBytes(stream);

                    attachmentAnnotation = (ILFAttachmentAnnotation)page.AddAnnotation(Annotation_Type.Lf_Attachment);
                    attachmentAnnotation.Filename = file;

                    lfAnnotation = new LfAnnotationWrapper(attachmentAnnotation);
                }
                else if(subtype.Equals(PdfName.Stamp))
                {
                    // stamp or bitmap
                    if (!debug)
                    {
                        // parse the appearance stream which describes the bitmap
                        PdfDictionary ap = (PdfDictionary)PdfReader.GetPdfObject(annot.Get(PdfName.Ap));
                        // N is the normal appearance stream; its XObject resources hold the images
                        // it draws.
                        PrStream n = (PrStream)PdfReader.GetPdfObject(ap.Get(PdfName.N));
                        PdfDictionary appearanceResources = (PdfDictionary)PdfReader.GetPdfObject(n.Get(PdfName.Resources));
                        PdfDictionary images = (PdfDictionary)PdfReader.GetPdfObject(appearanceResources.Get(PdfName.Xobject));
                        byte[] contents = PdfReader.GetStreamBytes(n);

                        // The appearance stream's content bytes are parsed against those resources
                        // to find the bitmaps it paints.
                        List<Bitmap> appearanceStreamImages = ContentParser.ExtractBitmaps(images, contents);
                        // Exactly one image is required; zero or several throw, which stops
                        // importing the rest of this page's annotations.
                        if (appearanceStreamImages.Count != 1)
                        {
                            throw new Exception("multiple images in the sticky note appearance dictionary");
                        }

                        ICollection bitmapColors = appearanceStreamImages[0].GetBitmapColors();
                        // A two-colour image becomes a stamp whose colour is the first non-white
                        // colour in enumeration order, for example red for {white, red}; black is
                        // kept if no non-white colour is found. Any other count of colours becomes
                        // a full bitmap annotation.
                        if (bitmapColors.Count == 2)
                        {
                            BaseColor c = BaseColor.Black;
                            foreach (BaseColor color in bitmapColors)
                            {
                                if (!color.Equals(BaseColor.White))
                                {
                                    c = color;
                                    break;
                                }
                            }

                            ILFStampAnnotation stamp = (ILFStampAnnotation)page.AddAnnotation(Annotation_Type.Lf_Stamp);
                            lfAnnotation = new LfAnnotationWrapper(stamp);
                            // ToArgb packs alpha, red, green and blue into one int, and the cast
                            // to uint keeps the same bits.
                            stamp.Color = (uint)c.ToArgb();
                            byte[] pixelData = appearanceStreamImages[0].PixelData;
                            stamp.Data = pixelData;
                        }
                        else
                        {
                            ILFBitmapAnnotation bitmap = (ILFBitmapAnnotation)page.AddAnnotation(Annotation_Type.Lf_Bitmap);
                            lfAnnotation = new LfAnnotationWrapper(bitmap);
                            byte[] bitmapData = appearanceStreamImages[0].PixelData;
                            bitmap.Bitmap = bitmapData;
                        }
                    }
                }
                else if (subtype.Equals(PdfName.Square) || subtype.Equals(PdfName.Circle))
                {
                    // A missing Border entry marks one part of a burst or redaction marker; with
                    // Border, both squares and circles become LF rectangle annotations.
                    if (annot.Get(PdfName.Border) == null)
                    {
                        // this is a burst:redaction marker part of a multi-part entity
                        multipartAnnotationCollector.AddAnnotation(annot);
                        // Skips the position, the property mapping and the page update for this
                        // part; the burst built after the loop covers them.
                        continue;
                    }
                    else
                    {
                        // normal shape
                        ILFRectangleAnnotation rectAnnot = (ILFRectangleAnnotation)page.AddAnnotation(Annotation_Type.Lf_Rectangle);
                        lfAnnotation = new LfAnnotationWrapper(rectAnnot);
                        converter.TransformFromPdf((ILFRectangle)rectAnnot.Rectangle, rect);
                    }
                }
                else if (subtype.Equals(PdfName.Line))
                {
                    ILFLineAnnotation line = (ILFLineAnnotation)page.AddAnnotation(Annotation_Type.Lf_Line);
                    lfAnnotation = new LfAnnotationWrapper(line);
                    PdfArray l = (PdfArray)PdfReader.GetPdfObject(annot.Get(PdfName.L));
                    // L holds x1 y1 x2 y2, and the conversion reads the first two numbers, so
                    // removing two entries moves the end point to the front. The PdfArray is
                    // changed in place.
                    converter.TransformFromPdf((ILFPoint)line.BeginPosition, l);
                    l.ArrayList.RemoveAt(0);
                    l.ArrayList.RemoveAt(0);
                    converter.TransformFromPdf((ILFPoint)line.EndPosition, l);
                }
                else if (subtype.Equals(PdfName.Ink))
                {
                    ILFVectorAnnotation ink = (ILFVectorAnnotation)page.AddAnnotation(Annotation_Type.Lf_Vector);
                    lfAnnotation = new LfAnnotationWrapper(ink);
                    PdfArray inklist = (PdfArray)PdfReader.GetPdfObject(annot.Get(PdfName.Inklist));
                    // Each InkList entry is one stroke; AddBreak before every stroke but the first
                    // keeps the strokes apart, so two strokes of three points give p1 p2 p3,
                    // break, p4 p5 p6.
                    for (int polyline = 0; polyline < inklist.ArrayList.Count; polyline++)
                    {
                        if (polyline != 0)
                            ink.AddBreak();
                        PdfArray points = (PdfArray)inklist.ArrayList[polyline];
                        // Reads points two numbers at a time and empties the array as it goes, so
                        // it expects an even count of numbers.
                        while (points.ArrayList.Count > 0)
                        {
                            ILFPoint vectorPoint = (ILFPoint)ink.AddPoint();
                            converter.TransformFromPdf(vectorPoint, points);
                            points.ArrayList.RemoveAt(0);
                            points.ArrayList.RemoveAt(0);
                        }
                    }
                }
                else if (subtype.Equals(PdfName.Strikeout))
                {
                    ILFLinkedAnnotation strikeout = (ILFLinkedAnnotation)page.AddAnnotation(Annotation_Type.Lf_StrikeThrough);
                    lfAnnotation = new LfAnnotationWrapper(strikeout);
                    PdfArray quadpoints = (PdfArray)annot.Get(PdfName.Quadpoints);
                    // Each rectangle from the quad points becomes one rectangle of the linked
                    // strikeout annotation.
                    foreach (Rectangle rect2 in Annotations.FromQuadPoints(quadpoints))
                    {
                        converter.TransformFromPdf((ILFRectangle)strikeout.AddRectangle(), new PdfRectangle(rect2));
                    }
                }
                else if (subtype.Equals(PdfName.Underline))
                {
                    ILFLinkedAnnotation underline = (ILFLinkedAnnotation)page.AddAnnotation(Annotation_Type.Lf_Underline);
                    lfAnnotation = new LfAnnotationWrapper(underline);
                    PdfArray quadpoints = (PdfArray)annot.Get(PdfName.Quadpoints);
                    // Underlines are built in the same way as strikeouts, with one rectangle per
                    // quad-point rectangle.
                    foreach (Rectangle rect2 in Annotations.FromQuadPoints(quadpoints))
                    {
                        converter.TransformFromPdf((ILFRectangle)underline.AddRectangle(), new PdfRectangle(rect2));
                    }
                }
                else
                {
                    // Any other subtype, such as Link or Highlight, throws; annotations already
                    // added and updated stay on the page.
                    throw new Exception("Unknown annotation type: " + subtype);
                }

                try
                {
                    // Sets the position from the lower-left corner of Rect. Any exception here,
                    // for example from a missing Rect, is ignored, and the position stays as it
                    // was.
                    converter.TransformFromPdf(lfAnnotation.Position, ((PdfNumber)rect.ArrayList[0]).FloatValue, ((PdfNumber)rect.ArrayList[1]).FloatValue);
                }
                catch(Exception)
                {
                }
                // Copies the remaining PDF properties onto the LF annotation, using the same
                // converter for anything positional.
                new LfAnnotationPropertyMap(annot, lfAnnotation).PdfToLf(converter);

                page.Update();

                // Only the attachment branch sets this; the saved bytes are written with their
                // exact length, and Close runs even if Write throws.
                if (attachmentAnnotation != null)
                {
                    ILFWriteStream stream = (ILFWriteStream)attachmentAnnotation.WriteStream;
                    try
                    {
                        stream.Open(attachmentAnnotationStream.Length);
                        stream.Write(attachmentAnnotationStream);
                    }
                    finally
                    {
                        stream.Close();
                    }
                }
            }

            

            // Combine groups the collected parts under integer keys; each non-empty group becomes
            // one burst marker, and empty groups are skipped.
            Dictionary<int, List<PdfDictionary>> multipartAnnotations = multipartAnnotationCollector.Combine();
            foreach(KeyValuePair<int, List<PdfDictionary>> kv in multipartAnnotations)
            {
                List<PdfDictionary> multipartEntity = kv.Value;
                if (multipartEntity.Count == 0)
                    continue;
                ILFLinkedAnnotation burst = (ILFLinkedAnnotation)page.AddAnnotation(Annotation_Type.Lf_Burst_Marker);
                // Properties come from the group's first part only; the other parts contribute
                // only their rectangles.
                new LfAnnotationPropertyMap(multipartEntity[0], new LfAnnotationWrapper(burst)).PdfToLf(converter);

                foreach (PdfDictionary markerPart in multipartEntity)
                {
                    // Each part's Rect becomes one rectangle of the burst, so a group of three
                    // parts gives one marker with three rectangles.
                    converter.TransformFromPdf((ILFRectangle)burst.AddRectangle(), (PdfArray)markerPart.Get(PdfName.Rect));
                }
            }
   

            // Saves the burst markers, which are added after the per-annotation updates have run.
            page.Update();
        }

        /// <summary>
        /// Reads C, falling back to IC, and packs up to four components into successive bytes,
        /// lowest byte first, each scaled by 255 and truncated. For example [1 0 0.5] gives 255 |
        /// 0&lt;&lt;8 | 127&lt;&lt;16 = 0x7F00FF; a missing array gives 0.
        /// </summary>
        private static uint GetColor(PdfDictionary annot)
        {
            PdfArray carray = (PdfArray) PdfReader.GetPdfObject(annot.Get(PdfName.C));
            if(carray == null)
                carray = (PdfArray) PdfReader.GetPdfObject(annot.Get(new PdfName("IC")));
            int color = 0;
            if (carray != null)
            {
                for (int ii = 0; ii < System.Math.Min(carray.ArrayList.Count, 4); ii++)
                {
                    PdfNumber number = (PdfNumber)carray.ArrayList[ii];
                    color |= (int)(number.FloatValue * 255) << (8 * ii);
                }
            }

            return (uint)color;
        }
    }
}
