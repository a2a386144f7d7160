/*
 * Imports a PDF as a new LF document in a given folder and volume. ImportToLf reads the XMP
 * metadata for a document name and field values, creates the document and sets the fields. For
 * each page it extracts the page's single embedded image, appends it as a new LF page through
 * ComDocImp by way of a temporary file, and then adds hidden text with word locations and the
 * annotations, both measured against that image. A page without exactly one image throws, and the
 * document is disposed whether or not the import finishes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using iTextSharp.text.pdf;
using LFSO80Lib;
using DocumentProcessor80;
using iTextSharp.text;

namespace PdfExporter80.Importing
{
    public class PdfImporter
    {
        private ILFFolder m_targetFolder;
        private ILFVolume m_targetVolume;
        /// <summary>
        /// One importer instance appends the image of every page.
        /// </summary>
        ComDocImp m_importer = new ComDocImp();

        public PdfImporter(ILFFolder targetFolder, ILFVolume targetVolume)
        {
            m_targetFolder = targetFolder;
            m_targetVolume = targetVolume;
        }

        public void ImportToLf(System.IO.Stream pdfData)
        {
            PdfReader reader = new PdfReader(pdfData);

            string docName;
            // Field values come back as the result and the document name through the out
            // parameter; a missing name becomes "untitled".
            List<FieldValueNode> fieldValues = PdfXmpReader.ReadLfXmp(reader, out docName);
            if (docName == null)
            {
                docName = "untitled";
            }
            ILFDocument doc = CreateDocument(docName);
            try
            {
                ILFFieldData fieldsController = (ILFFieldData)doc.FieldData;
                foreach (FieldValueNode valueNode in fieldValues)
                {
                    fieldsController.set_Field(valueNode.FieldName, valueNode.FieldValue);
                }

                PdfDictionary catalog = reader.Catalog;
                // Pages are taken straight from the root Pages node's Kids array by index, so
                // every page must be a direct child of that node, in order.
                PdfDictionary root = (PdfDictionary)PdfReader.GetPdfObject(catalog.Get(PdfName.Pages));
                PdfArray pageRefs = (PdfArray)root.Get(PdfName.Kids);
                for (int ii = 0; ii < reader.NumberOfPages; ii++)
                {
                    PdfDictionary pageDict = (PdfDictionary)PdfReader.GetPdfObject(pageRefs.ArrayList[ii]);

                    List<MemoryStream> imageDataStreams = ContentParser.ExtractBitmapStreams(pageDict);
                    // Zero or several images throw, for example with the message "2 images on the
                    // page", which ends the import at that page.
                    if (imageDataStreams.Count != 1)
                    {
                        throw new Exception(imageDataStreams.Count + " images on the page");
                    }
                    MemoryStream imageDataStream = imageDataStreams[0];
                    byte[] imageData = imageDataStream.ToArray();

                    ILFPage lfpage = WriteImageToNewPage(doc, imageData);
                    // The same bytes are parsed by iTextSharp to get the pixel height and DPI used
                    // to place text and annotations.
                    iTextSharp.text.Image pageImg = iTextSharp.text.Image.GetInstance(imageData);
                    // Text is added and saved before the annotations; each step is followed by its
                    // own page update.
                    ImportText(lfpage, reader, pageDict, pageImg);
                    lfpage.Update();
                    ImportAnnotations(lfpage, pageDict, pageImg);
                    lfpage.Update();
                }
            }
            finally
            {
                doc.Dispose();
            }
        }

        private static ILFPage GetLastPage(ILFDocument doc)
        {
            ILFDocumentPages pages = (ILFDocumentPages)doc.Pages;
            // Count is used as the index of the last page, the one AppendImage has just added.
            return (ILFPage)pages[pages.Count];
        }

        private void ImportText(ILFPage page, PdfReader reader, PdfDictionary pageDict, iTextSharp.text.Image pageImg)
        {
            ILFText lfHiddenText = (ILFText)page.Text;
            ILFWordLocations lfLocations = (ILFWordLocations)page.WordLocations;
            foreach(ShownText t in ContentParser.ExtractText(reader, pageDict))
            {
                ILFWord word = new LFWordClass();
                // The trailing space separates each word from the next in the hidden text.
                word.Text = t.Text + " ";
                lfHiddenText.AppendWord(word);
                ILFRectangle rect = new LFRectangleClass();

                // Converts PDF points (origin at the bottom, 72 per inch) to image pixels (origin
                // at the top) using DpiX for both axes. For example, with height 3300, 300 DPI and
                // Y = 720: 720 * 300 / 72 = 3000, so Bottom = 300.
                rect.Bottom = (int)pageImg.Height - (int)((t.Y * pageImg.DpiX) / Pdf.PDF_UNITS);
                rect.Left = (int)((t.X * pageImg.DpiX) / Pdf.PDF_UNITS);
                // The box height is the font size taken unscaled, and Right equals Left, so each
                // word location has zero width.
                rect.Top = rect.Bottom - (int)t.FontSize;
                rect.Right = rect.Left;
                lfLocations.AppendLocation(rect);
            }
            lfHiddenText.Update();
            lfLocations.Update();
        }

        private static void ImportAnnotations(ILFPage page, PdfDictionary pageDict, iTextSharp.text.Image pageImage)
        {
            // A page without an Annots entry gets no annotations and no extra update.
            PdfArray annots = (PdfArray)PdfReader.GetPdfObject(pageDict.Get(PdfName.Annots));
            AnnotationReader annotationReader = new AnnotationReader();
            if (annots != null)
            {
                annotationReader.AddAnnotationsToPage(annots.ArrayList, page, pageDict, pageImage);
                page.Update();
            }
        }

        private ILFPage WriteImageToNewPage(ILFDocument doc, byte[] imageData)
        {
            // GetTempFileName creates an empty file; it is written and closed by the using block
            // before AppendImage reads it by path, and the finally block deletes it whether or not
            // the append succeeds.
            string tempfile = Path.GetTempFileName();
            try
            {
                using (FileStream writer = new FileStream(tempfile, FileMode.OpenOrCreate))
                {
                    writer.Write(imageData, 0, imageData.Length);
                    writer.Flush();
                }

                m_importer.AppendImage(doc, tempfile);

                return GetLastPage(doc);
            }
            finally
            {
                File.Delete(tempfile);
            }
        }

        private ILFDocument CreateDocument(string docName)
        {
            ILFDocument newDoc = new LFDocumentClass();
            newDoc.Create(docName, m_targetFolder, m_targetVolume, true);
            return newDoc;
        }
    }
}
