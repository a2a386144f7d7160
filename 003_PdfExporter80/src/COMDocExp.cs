using LFSO80Lib;
using DocumentProcessor80;

namespace PdfExporter80
{
    /// <summary>
    /// Wraps the exporter object; each call gets a new one, so no source pages or settings from
    /// one export carry into the next.
    /// </summary>
    internal class COMDocExp
    {
        private DocumentExporterClass m_docExp;
        private string m_watermarkText;

        public string WatermarkText
        {
            get
            {
                return m_watermarkText;
            }

            set
            {
                m_watermarkText = value;
            }
        }

        public byte[] GetImageData(ILFDocument doc, int pageNum, bool applyRedaction, bool applyAnnotations)
        {
            return GetImageData(doc, pageNum, applyRedaction, applyAnnotations, Document_Format.DF_JPEG);
        }
        /// <summary>
        /// Marks only the requested page and returns the encoded bytes in the given format; the
        /// parameterless-format overload uses JPEG.
        /// </summary>
        public byte[] GetImageData(ILFDocument doc, int pageNum, bool applyRedaction, bool applyAnnotations, Document_Format format)
        {
            ILFDocumentPages pages = (ILFDocumentPages)doc.Pages;
            pages.MarkPageByIndex(pageNum);
            m_docExp = new DocumentExporterClass();
            m_docExp.AddSourcePages(pages);
            m_docExp.BlackoutRedactions = applyRedaction;
            m_docExp.Format = format;
            // A null watermark is passed through as null.
            m_docExp.WatermarkText = m_watermarkText;
            m_docExp.Annotate = applyAnnotations;

            return (byte[])m_docExp.Export();
        }
    }
}
