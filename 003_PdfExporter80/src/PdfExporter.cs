using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Runtime.InteropServices;
using LFSO80Lib;

namespace PdfExporter80
{
    /// <summary>
    /// Represents PdfExporter created with VS2008. This .NET object is exposed as COM to support legacy code
    /// This object is used to export PDF files
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), Guid("186B5FB9-29B9-329F-B90D-788A3BBB32D8")]
    public class PdfExporter : IPdfExporter
    {
        private ExportOptions m_options;
        private LfText m_lftext = new LfText();

        /// <summary>
        /// Constructs a new pdf exporter object
        /// </summary>
        /// <param name="options">Export options and customizations to be used once you export</param>
        public PdfExporter(IExportOptions options)
        {
            SetOptions(options);
        }

        /// <summary>
        /// Constructs a new pdf exporter object. Please call SetOptions before exporting or exceptions will likely result
        /// </summary>
        public PdfExporter()
        {
            
        }

        /// <summary>
        /// Sets all available options for use
        /// </summary>
        public void SetOptions(IExportOptions options)
        {
            // The cast throws for any IExportOptions implementation other than ExportOptions.
            this.m_options = (ExportOptions)options;

            // Layers must include Text or Image. Annotations alone are rejected.
            if ((m_options.Layers & (DocumentLayers.Text|DocumentLayers.Image)) == 0)
                throw new ArgumentException("You must select either text or image", "options");
		}

        private IEnumerable<int> GetPagesToExport(LFSO80Lib.ILFDocumentPages pages)
        {
            if (m_options.PagesToExport != null && m_options.PagesToExport.Count > 0)
            {
                // Page numbers are passed through unchecked, with no sorting or removal of
                // duplicates; a listed page is exported once per time it appears.
                foreach (int pageNum in m_options.PagesToExport)
                    yield return pageNum;
            }
            else
            {
                for (int pageNum = 1; pageNum <= pages.Count; pageNum++) //include every page
                    yield return pageNum;
            }
        }

        private static iTextSharp.text.Document CreateDocument(iTextSharp.text.Rectangle rect, Stream pdfStream, out iTextSharp.text.pdf.PdfWriter writer)
        {
            iTextSharp.text.Document doc = new iTextSharp.text.Document(rect, 0f, 0f, 0f, 0f);
            writer = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, pdfStream);
            // Every page created later by this writer uses PDF version 1.6.
            writer.PdfVersion = iTextSharp.text.pdf.PdfWriter.VERSION_1_6;

            doc.Open();
            return doc;
        }

        /// <summary>
        /// Exports the contents of the LFile document to PDF, and formats it according to the options specified in the constructor
        /// </summary>
        public byte[] ExportPages(LFSO80Lib.ILFDocument doc)
        {
            MemoryStream pdfStream = new MemoryStream();

            iTextSharp.text.Document document = null;
            iTextSharp.text.pdf.PdfWriter writer = null; //the PdfWriter is used for annotations

			LFSO80Lib.ILFDocumentPages pages = (LFSO80Lib.ILFDocumentPages)doc.Pages;
            foreach(int pageNum in GetPagesToExport(pages))
            {
                bool applyAnnotations = (m_options.AnnotationOption == AnnotationOptions.RenderAnnotation) && (m_options.Layers & DocumentLayers.Annotations) == (DocumentLayers.Annotations);
                iTextSharp.text.Image pageImage = GetPageImage(doc, pageNum, m_options.RedactionOption == RedactionOptions.Apply, applyAnnotations);
                if (pageImage != null)
                {
					var imagePage = (LFSO80Lib.ILFPage)pages[pageNum];
					var rotation = ((LFSO80Lib.ILFImage)imagePage.Image).Rotation;

                    //scale the image down based on original DPI
                    pageImage.SetAbsolutePosition(0, 0);
                    // Turns pixels into points. Example: at 300 dpi, 72/300*100 = 24%, so 2550 px
                    // becomes 612 pt. DpiX and DpiY are whole numbers, so the division is in float.
                    pageImage.ScalePercent(
                        Pdf.PDF_UNITS / pageImage.DpiX * 100,
                        Pdf.PDF_UNITS / pageImage.DpiY * 100);

                    // The first exported page sets the size the document opens with. Each later
                    // page gets its own size before NewPage.
                    if (document == null)
                        document = CreateDocument(new iTextSharp.text.Rectangle(pageImage.ScaledWidth, pageImage.ScaledHeight), pdfStream, out writer);
                    else
                    {
                        document.SetPageSize(new iTextSharp.text.Rectangle(pageImage.ScaledWidth, pageImage.ScaledHeight));
                        document.NewPage();
                    }

                    if ((m_options.Layers & DocumentLayers.Annotations) == (DocumentLayers.Annotations))
                    {
                        if (this.m_options.AnnotationOption == AnnotationOptions.RenderAnnotation)
                        {
                            Annotations anns = new Annotations((ILFPage)pages[pageNum]);
                            // Annotations are drawn on top of the image here and also given as PDF
                            // annotations.
                            anns.WriteAnnotations(new LfCoordinates(pageImage, rotation), writer);
                        }
                    }

                    if (this.m_options.RedactionOption == RedactionOptions.Indicate)
                    {
                        Annotations anns = new Annotations((ILFPage)pages[pageNum]);
                        anns.IndicateRedactions(new LfCoordinates(pageImage, rotation), writer);
                    }

                    if ((m_options.Layers & DocumentLayers.Text) == (DocumentLayers.Text))
                    {
                        // When the image layer is present, text goes in as a hidden, searchable
                        // layer under it; otherwise the text is drawn visibly.
                        if ((m_options.Layers & DocumentLayers.Image) == (DocumentLayers.Image))
                            m_lftext.WritePageTextHidden((ILFPage)pages[pageNum], pageImage, writer, this.m_options.RedactionOption == RedactionOptions.Apply);
                        else
                            m_lftext.WritePageTextVisible((ILFPage)pages[pageNum], pageImage, writer, this.m_options.RedactionOption == RedactionOptions.Apply);
                    }

                    if ((m_options.Layers & DocumentLayers.Image) == (DocumentLayers.Image))
                        document.Add(pageImage);
                }
            }

            // If no page gave an image, an empty Letter-size document is still produced so the
            // caller gets a valid PDF.
            if (document == null)
                document = CreateDocument(iTextSharp.text.PageSize.Letter, pdfStream, out writer);

            if (m_options.MetadataOptions != MetaDataOptions.None)
            {
                PdfXmpWriter xmpWriter = new PdfXmpWriter(writer);
                xmpWriter.WriteXmpData(doc, m_options.MetadataOptions);
            }

            document.Close();

            // Encryption runs before signing, so the signature covers the encrypted file.
            if (m_options.encOptions != null)
            {
                // ToArray works even on a closed stream; the new stream is a fresh readable copy
                // for PdfReader.
                pdfStream = new MemoryStream(pdfStream.ToArray());
                IEncryptionOptions encOptions = m_options.encOptions;
                MemoryStream encryptedStream = new MemoryStream();

                iTextSharp.text.pdf.PdfEncryptor.Encrypt(
                    new iTextSharp.text.pdf.PdfReader(pdfStream),
                    encryptedStream,
                    true,
                    encOptions.GetUserPassword(),
                    encOptions.GetOwnerPassword(),
                    (int)encOptions.GetPermissions());

                pdfStream = encryptedStream;
            }

            if (m_options.Signer != null)
            {
                pdfStream = new MemoryStream(pdfStream.ToArray());
                MemoryStream signedStream = new MemoryStream();
                m_options.Signer.Sign(pdfStream, signedStream);
                pdfStream = signedStream;
            }

            return pdfStream.ToArray();
        }

		private static void SetImageRotation(iTextSharp.text.Image img, Rotation_Amount rotation)
		{
			switch (rotation) {
				case Rotation_Amount.Rotation_0:
				default:
					img.RotationDegrees = 0;
					break;

				case Rotation_Amount.Rotation_90:
					// Rotation_90 maps to 270 and Rotation_270 to 90, because the two rotation
					// settings turn in opposite directions.
					img.RotationDegrees = 270;
					break;

				case Rotation_Amount.Rotation_180:
					img.RotationDegrees = 180;
					break;

				case Rotation_Amount.Rotation_270:
					img.RotationDegrees = 90;
					break;
			}
		}
        
        /// <summary>
        /// Gets an image that represents the page specified in the doc. The image has already been redacted or annotations
        /// drawn according to the options argument passed in the constructor
        /// </summary>
        /// <param name="pageNum">The page to retrive the image for</param>
        /// <returns>An iTextSharp image ready to place on the PdfWriter</returns>
        internal iTextSharp.text.Image GetPageImage(LFSO80Lib.ILFDocument doc, int pageNum, bool applyRedactions, bool applyAnnotations)
        {
            byte[] originalSource = null;
            try
            {
                byte[] imageData = new COMDocExp() { WatermarkText = m_options.WatermarkText }.GetImageData(doc, pageNum, applyRedactions, applyAnnotations);
                originalSource = imageData;
                // The image data is read as a TIFF at page 1. If that throws, it is fetched again
                // as PNG.
                return iTextSharp.text.pdf.codec.TiffImage.GetTiffImage(new iTextSharp.text.pdf.RandomAccessFileOrArray(imageData), 1); //gets BMP (cast as TIFF callback to use tiff image callback)
            }
            catch (Exception) //probably 4GB error, load as PNG image instead
            {
                // When GetImageData itself threw, originalSource is still null and the page is
                // skipped rather than retried.
                if (originalSource == null)
                    return null;

                byte[] imageData = new COMDocExp() { WatermarkText = m_options.WatermarkText }.GetImageData(doc, pageNum, applyRedactions, applyAnnotations, DocumentProcessor80.Document_Format.Doc_Format_PNG);
                return iTextSharp.text.pdf.codec.PngImage.GetImage(imageData);
            }
        }

        /// <summary>
        /// Scales a rectangle (uniform scale for x and y)
        /// </summary>
        /// <param name="r">The rectangle to scale</param>
        /// <param name="s">The scale factor to use</param>
        /// <returns>A new rectangle with the sized by the scaling</returns>
        private static iTextSharp.text.Rectangle Scale(iTextSharp.text.Rectangle r, float s)
        {
            return Scale(r, s, s);
        }

        /// <summary>
        /// Scales a rectangle (applying different x and y scale factors)
        /// </summary>
        /// <param name="r">The rectangle to scale</param>
        /// <param name="xs">The x scale factor</param>
        /// <param name="ys">The y scale factor</param>
        /// <returns>A new rectangle with the sized by the scaling</returns>
        private static iTextSharp.text.Rectangle Scale(iTextSharp.text.Rectangle r, float xs, float ys)
        {
            // Both bottom and top are scaled by ys; the corners are given in the order left,
            // bottom, right, top.
            return new iTextSharp.text.Rectangle(xs * r.Left, ys * r.Bottom, xs * r.Right, ys * r.Top);
        }
    }
}
