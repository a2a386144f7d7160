/*
 * Appends image files as new pages at the end of a document, using one importer that each instance
 * creates once and reuses.
 */
using System.Collections.Generic;
using LFSO80Lib;
using DocumentProcessor80;

namespace PdfExporter80.Importing
{
    class ComDocImp
    {
        private DocumentImporter m_importer = new DocumentImporterClass();

        public void AppendImages(ILFDocument doc, List<string> imageFiles)
        {
            // The target document and append action are set again on every call, because the
            // shared importer may have been pointed at another document before.
            m_importer.Document = doc;
            m_importer.PageAction = Import_Page_Action.IPA_APPEND_PAGES;
            foreach (string item in imageFiles)
            {
                // Files are imported in list order; an empty list adds no pages.
                m_importer.ImportImagesFromFile(item);
            }
        }

        internal void AppendImage(ILFDocument doc, string tempfile)
        {
            m_importer.Document = doc;
            m_importer.PageAction = Import_Page_Action.IPA_APPEND_PAGES;
            m_importer.ImportImagesFromFile(tempfile);
        }
    }
}
