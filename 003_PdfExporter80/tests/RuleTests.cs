/*
 * Tests the rules under the export and import one at a time, on the test repository and on small
 * PDFs built with iTextSharp. Most tests export a repository document through TestRepository and
 * inspect it with PdfReader and ContentParser. The annotation tests instead write an annotation
 * into a bare PdfDictionary with LfAnnotationPropertyMap.LfToPdf and read it into a fresh
 * annotation on the same page with PdfToLf, both through the LfCoordinates of one page image.
 * Text, RoundTrip, Pixels and Pdf are local helpers for these checks.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using iTextSharp.text.pdf;
using LFSO80Lib;
using PdfExporter80.Importing;
using PdfExporter80.Util;
using Xunit;
using static PdfExporter80.Tests.TestRepository;

namespace PdfExporter80.Tests
{
    /// <summary>
    /// The rules that the jobs rest on.
    /// </summary>
    public class RuleTests
    {
        [Fact]
        public void LayersWithoutTextOrImageAreRefused()
        {
            // The check happens in the constructor; setting Layers directly gets around the setter
            // method.
            Assert.Throws<ArgumentException>(() => new PdfExporter(new ExportOptions { Layers = DocumentLayers.Annotations }));
        }

        [Fact]
        public void PagesToExportAreKeptAsGiven()
        {
            ExportOptions options = new ExportOptions();
            // Order and repeats are kept: pages 2, 1 and 2 give widths of 144, 288 and 144 points.
            options.SetPagesToExport(new[] { 2, 1, 2 });
            PdfReader reader = new PdfReader(Export(options));
            Assert.Equal(new[] { 144f, 288f, 144f }, Enumerable.Range(1, reader.NumberOfPages).Select(p => reader.GetPageSize(p).Width));
            // One exporter object gives each page asked for in turn.
            COMDocExp exp = new COMDocExp();
            // The stored images are 400 and 200 pixels wide, the same pages that become 288 and
            // 144 points at 100 dpi.
            Assert.Equal(new[] { 400, 200 }, new[] { 1, 2 }.Select(p => System.Drawing.Image.FromStream(new MemoryStream(exp.GetImageData(Document(), p, false, false))).Width));
        }

        [Fact]
        public void RedactionsAreAppliedOrIndicated()
        {
            // "abc def ghijk ": the redactions cover characters 4 to 7 ("def ") and 9 to 10 ("hi"),
            // both ends included.
            ILFPage page = (ILFPage)((ILFDocumentPages)Document().Pages)[1];
            // Characters are counted from 0 (a is 0), so removing "def " and "hi" leaves "abc "
            // and "gjk ".
            Assert.Equal("abc gjk ", string.Concat(new TextRedacter(page).GetPositions().Select(p => p.Text + p.Delimeters)));

            // With Indicate, the text layer keeps every word, and each redaction becomes one
            // annotation with a gray interior color.
            PdfReader reader = new PdfReader(Export(new ExportOptions(null, RedactionOptions.Indicate)));
            Assert.Equal(new[] { "abc", "def", "ghijk" }, Words(reader, 1));
            PdfArray annots = reader.GetPageN(1).GetAsArray(PdfName.Annots);
            Assert.Equal(2, annots.ArrayList.Count);
            Assert.Equal("[0.5, 0.5, 0.5]", Text(((PdfDictionary)PdfReader.GetPdfObject(annots.ArrayList[0])).Get(new PdfName("IC"))));
        }

        [Theory]
        [InlineData(Rotation_Amount.Rotation_0)]
        [InlineData(Rotation_Amount.Rotation_90)]
        [InlineData(Rotation_Amount.Rotation_180)]
        [InlineData(Rotation_Amount.Rotation_270)]
        public void TransformationMapsTheStoredImageOntoTheRenderedPageAndBack(Rotation_Amount rotation)
        {
            // A stored image of 400 x 300 pixels (or 300 x 200) at 100 dpi, rendered turned by the
            // rotation: wide.png (400 x 300, a 288 x 216 page) or, a quarter turned, tall.png (200 x 300, a 144 x 216 page).
            bool quarter = rotation == Rotation_Amount.Rotation_90 || rotation == Rotation_Amount.Rotation_270;
            // The image is the one as rendered, and the rotation says how it is turned from the
            // stored one.
            Transformation t = new Transformation(Image(quarter ? "tall.png" : "wide.png"), rotation);
            // w and h are the stored image's pixel size, and pw is the page width in points.
            int w = quarter ? 300 : 400, h = quarter ? 200 : 300, pw = quarter ? 144 : 288;
            // Sorting by X and then Y makes the check hold whichever page corner each stored
            // corner lands on under the rotation.
            var corners = new[] { new Point(0, 0), new Point(w, 0), new Point(0, h), new Point(w, h) }.Select(t.TransformToPdf);
            Assert.Equal(new[] { new Point(0, 0), new Point(0, 216), new Point(pw, 0), new Point(pw, 216) }, corners.OrderBy(p => p.X).ThenBy(p => p.Y));
            // Points are whole numbers, so the round trip may move by one pixel.
            Point back = t.TransformFromPdf(t.TransformToPdf(new Point(123, 45)));
            Assert.InRange(back.X, 122, 124);
            Assert.InRange(back.Y, 44, 46);
        }

        [Fact]
        public void AnnotationPropertiesGoToPdfAndBack()
        {
            // Annotations are added to the scratch document's first page; each original is the
            // first of its type there, and the copy from RoundTrip is the second.
            ILFPage page = (ILFPage)((ILFDocumentPages)Document(@"\Docs\Scratch").Pages)[1];
            // tall.png is 200 x 300 pixels at 100 dpi, so the page is 144 x 216 points, and one
            // pixel is 0.72 points.
            LfCoordinates coords = new LfCoordinates(Image("tall.png"), Rotation_Amount.Rotation_0);

            LFRectangleAnnotation rect = (LFRectangleAnnotation)page.AddAnnotation(Annotation_Type.Lf_Rectangle);
            rect.LineStyle = Line_Style.Line_Style_DashDot;
            rect.BoxStyle = Box_Style.Box_Rounded;
            rect.LineColor = 0x0000FF;
            rect.FillColor = 0x00FF00;
            rect.Thickness = 8;
            PdfDictionary dict = RoundTrip(rect, page, coords, PdfName.Square);
            // The PDF border array is horizontal radius, vertical radius, width and dash pattern:
            // the rounded box gives radii of 10, thickness 8 gives width 2, and DashDot gives the
            // dash [2, 2].
            Assert.Equal("[10, 10, 2, [2, 2]]", Text(dict.Get(PdfName.Border)));
            // 0x0000FF becomes red, [1, 0, 0], so the lowest byte of an LF color is its red part.
            Assert.Equal("[1, 0, 0]", Text(dict.Get(PdfName.C)));
            LFRectangleAnnotation rect2 = (LFRectangleAnnotation)page.get_Annotation(Annotation_Type.Lf_Rectangle, 2);
            Assert.Equal(new object[] { Line_Style.Line_Style_DashDot, Box_Style.Box_Rounded, 0x0000FFu, 0x00FF00u, (short)8 },
                new object[] { rect2.LineStyle, rect2.BoxStyle, rect2.LineColor, rect2.FillColor, rect2.Thickness });
            // Reading the same dictionary as a Circle turns the box style into an oval.
            dict.Put(PdfName.Subtype, PdfName.Circle);
            new LfAnnotationPropertyMap(dict, rect2).PdfToLf(coords);
            Assert.Equal(Box_Style.Box_Oval, rect2.BoxStyle);

            LFLineAnnotation line = (LFLineAnnotation)page.AddAnnotation(Annotation_Type.Lf_Line);
            line.BeginStyle = Line_Ending.Line_Ending_Diamond;
            line.EndStyle = Line_Ending.Line_Ending_Slash;
            line.Color = 0x00FF00;
            // LE holds the begin ending and then the end ending.
            Assert.Equal("[/Diamond, /Slash]", Text(RoundTrip(line, page, coords, PdfName.Line).Get(new PdfName("LE"))));
            LFLineAnnotation line2 = (LFLineAnnotation)page.get_Annotation(Annotation_Type.Lf_Line, 2);
            Assert.Equal(new object[] { Line_Ending.Line_Ending_Diamond, Line_Ending.Line_Ending_Slash, 0x00FF00u }, new object[] { line2.BeginStyle, line2.EndStyle, line2.Color });

            // A callout's line runs from its focus to the nearest corner or edge middle of its box.
            LFCalloutAnnotation callout = (LFCalloutAnnotation)page.AddAnnotation(Annotation_Type.Lf_Callout);
            callout.LineStyle = Line_Style.Line_Style_Cloud;
            callout.FocusStyle = Line_Ending.Line_Ending_Arro_Closed;
            callout.FocusPosition.x = 0;
            callout.FocusPosition.y = 0;
            callout.Rectangle.Left = 100;
            callout.Rectangle.Top = 100;
            callout.Rectangle.Right = 200;
            callout.Rectangle.Bottom = 200;
            callout.LineColor = 0x0000FF;
            callout.FillColor = 0x00FF00;
            dict = RoundTrip(callout, page, coords, PdfName.Freetext);
            // The focus (0, 0) maps to (0, 216) with y measured from the page bottom; the nearest
            // box corner (100, 100) is 72 points in, so it maps to (72, 216 - 72 = 144).
            Assert.Equal("[0, 216, 72, 144]", Text(dict.Get(new PdfName("CL"))));
            LFCalloutAnnotation callout2 = (LFCalloutAnnotation)page.get_Annotation(Annotation_Type.Lf_Callout, 2);
            Assert.Equal(new object[] { Line_Style.Line_Style_Cloud, Line_Ending.Line_Ending_Arro_Closed, 0, 0, 0x0000FFu, 0x00FF00u },
                new object[] { callout2.LineStyle, callout2.FocusStyle, callout2.FocusPosition.x, callout2.FocusPosition.y, callout2.LineColor, callout2.FillColor });

            // Ink from another program, with no Border entry, is solid.
            dict = new PdfDictionary();
            dict.Put(PdfName.Subtype, PdfName.Ink);
            LFVectorAnnotation ink = (LFVectorAnnotation)page.AddAnnotation(Annotation_Type.Lf_Vector);
            new LfAnnotationPropertyMap(dict, ink).PdfToLf(coords);
            Assert.Equal(Line_Style.Line_Style_Solid, ink.LineStyle);
        }

        /// <summary>
        /// Formats arrays recursively as "[a, b]" and everything else with ToString, so expected
        /// values can be written as strings.
        /// </summary>
        static string Text(PdfObject o)
        {
            PdfArray array = o as PdfArray;
            return array == null ? o.ToString() : "[" + string.Join(", ", array.ArrayList.Select(Text)) + "]";
        }

        /// <summary>
        /// Writes the annotation into a dictionary of the given subtype, then reads that dictionary
        /// into a new annotation of the same type added to the page; the dictionary is returned so
        /// its PDF entries can be checked.
        /// </summary>
        static PdfDictionary RoundTrip(LFAnnotation annotation, ILFPage page, LfCoordinates coords, PdfName subtype)
        {
            PdfDictionary dict = new PdfDictionary();
            dict.Put(PdfName.Subtype, subtype);
            new LfAnnotationPropertyMap(dict, annotation).LfToPdf(coords);
            new LfAnnotationPropertyMap(dict, page.AddAnnotation(annotation.Type)).PdfToLf(coords);
            return dict;
        }

        [Fact]
        public void ToUnicodeCMapDecodesEveryCodeOfItsRanges()
        {
            // Codes 1 to 3 map to A, B and C, counting up from 0x41, and code 0x10 maps to a.
            CMap map = new CMap(Encoding.ASCII.GetBytes("1 beginbfrange\n<0001> <0003> <0041>\n<0010> <0010> <0061>\nendbfrange"));
            // Codes in no range stay as they are.
            Assert.Equal("ABCa\u0020", map.ToUnicode("\0\u0001\0\u0002\0\u0003\0\u0010\0\u0020"));
        }

        [Fact]
        public void PageImagesComeBackPixelForPixel()
        {
            // 10 x 6 pixels: RGB rows of 30 bytes and one-bit gray rows of 2 bytes, each padded to
            // a multiple of 4 in the bitmap.
            PdfReader reader = new PdfReader(new PdfExporter(new ExportOptions()).ExportPages(Document(@"\Docs\Odd")));
            foreach (var page in new[] { (1, "rgb.png"), (2, "bitonal.png") })
            {
                System.Drawing.Bitmap original = new System.Drawing.Bitmap(Path.Combine(Folder, page.Item2));
                System.Drawing.Bitmap imported = new System.Drawing.Bitmap(ContentParser.ExtractBitmapStreams(reader.GetPageN(page.Item1)).Single());
                Assert.Equal(Pixels(original), Pixels(imported));
            }
        }

        static IEnumerable<int> Pixels(System.Drawing.Bitmap bitmap)
        {
            // Gives the ARGB value of each pixel, row by row.
            return Enumerable.Range(0, bitmap.Width * bitmap.Height).Select(i => bitmap.GetPixel(i % bitmap.Width, i / bitmap.Width).ToArgb());
        }

        [Fact]
        public void JpegPageImageIsWrappedAsOneStripTiff()
        {
            PdfReader reader = new PdfReader(Pdf(Image("page.jpg")));
            byte[] tiff = ContentParser.ExtractBitmapStreams(reader.GetPageN(1)).Single().ToArray();
            // Entries 1, 2 and 6 of the directory at offset 8: width 10, height 6, 6 rows per strip.
            Assert.Equal(new[] { 10, 6, 6 }, new[] { 10, 22, 70 }.Select(entry => BitConverter.ToInt32(tiff, entry + 8)));
        }

        [Fact]
        public void PageThatDrawsItsImageTwiceFromIndirectResourcesIsRead()
        {
            PdfReader reader = new PdfReader(Export(new ExportOptions(null, RedactionOptions.Omit)));
            PdfDictionary page = reader.GetPageN(1);
            // Makes the Resources dictionary an indirect object, so the parser has to resolve a
            // reference to find the image.
            page.Put(PdfName.Resources, reader.AddPdfObject(page.Get(PdfName.Resources)));
            PrStream content = (PrStream)PdfReader.GetPdfObject(page.Get(PdfName.Contents));
            byte[] drawing = PdfReader.GetStreamBytes(content);
            // Drawing the content twice repeats the text, but the image is still one XObject, so
            // only one bitmap comes out.
            drawing = drawing.Concat(drawing).ToArray();
            content.SetData(drawing);
            Assert.Equal(new[] { "abc", "def", "ghijk", "abc", "def", "ghijk" }, Words(reader, 1));
            Assert.Single(ContentParser.ExtractBitmapStreams(page));
            PdfDictionary xobj = (PdfDictionary)PdfReader.GetPdfObject(((PdfDictionary)PdfReader.GetPdfObject(page.Get(PdfName.Resources))).Get(PdfName.Xobject));
            // Reading the bitmaps straight from the XObject dictionary and the content bytes also
            // gives one image.
            Assert.Single(ContentParser.ExtractBitmaps(xobj, drawing));
        }

        [Fact]
        public void XmpTitleWithoutItemGivesNoName()
        {
            MemoryStream pdf = new MemoryStream();
            iTextSharp.text.Document document = new iTextSharp.text.Document();
            // The title holds an empty rdf:Alt, so there is no item to name the document, while
            // the field entry is still read.
            PdfWriter.GetInstance(document, pdf).XmpMetadata = Encoding.UTF8.GetBytes("<rdf:RDF xmlns:rdf='http://www.w3.org/1999/02/22-rdf-syntax-ns#' xmlns:dc='http://purl.org/dc/elements/1.1/' xmlns:lf='urn:lf'>"
                + "<rdf:Description><dc:title><rdf:Alt/></dc:title><lf:FieldValue lf:FieldName='F1'>one</lf:FieldValue></rdf:Description></rdf:RDF>");
            document.Open();
            document.Add(new iTextSharp.text.Paragraph("x"));
            document.Close();
            string title;
            Assert.Equal(new[] { "F1=one" }, PdfXmpReader.ReadLfXmp(new PdfReader(pdf.ToArray()), out title).Select(f => f.FieldName + "=" + f.FieldValue));
            Assert.Null(title);
        }

        [Fact]
        public void PageWithTwoImagesIsNotImported()
        {
            // The two images become two image draws on one page, which the importer refuses.
            byte[] pdf = Pdf(Image("wide.png"), Image("tall.png"));
            LFDatabase db = Open();
            Exception e = Assert.Throws<Exception>(() => new PdfImporter((ILFFolder)db.GetEntryByPath(@"\In"), db.GetVolumeByName("V")).ImportToLf(new MemoryStream(pdf)));
            Assert.Equal("2 images on the page", e.Message);
        }

        /// <summary>
        /// Adds each element in order to a new document of default page size and returns the
        /// finished PDF bytes.
        /// </summary>
        static byte[] Pdf(params iTextSharp.text.IElement[] elements)
        {
            MemoryStream pdf = new MemoryStream();
            iTextSharp.text.Document document = new iTextSharp.text.Document();
            PdfWriter.GetInstance(document, pdf);
            document.Open();
            foreach (iTextSharp.text.IElement element in elements)
                document.Add(element);
            document.Close();
            return pdf.ToArray();
        }
    }
}
