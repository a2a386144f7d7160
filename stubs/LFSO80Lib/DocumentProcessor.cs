// A stand-in for the repository server's page processor (DocumentProcessor80). A renderer is not
// rebuilt: the exporter gives the page image as it is stored, and keeps the format, redaction,
// watermark and annotation settings without drawing them.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using LFSO80Lib;

namespace DocumentProcessor80
{
    public class DocumentExporterClass
    {
        private readonly List<LFDocumentPages> m_pages = new List<LFDocumentPages>();

        public Document_Format Format { get; set; }
        public bool BlackoutRedactions { get; set; }
        public string WatermarkText { get; set; }
        public bool Annotate { get; set; }

        public void AddSourcePages(ILFDocumentPages pages)
        {
            m_pages.Add((LFDocumentPages)pages);
        }

        /// <summary>The stored image bytes of the first page marked in the pages given so far.</summary>
        public object Export()
        {
            return m_pages.SelectMany(p => p.Marked).First().ImageData;
        }
    }

    public interface DocumentImporter
    {
        ILFDocument Document { get; set; }
        Import_Page_Action PageAction { get; set; }
        void ImportImagesFromFile(string path);
    }

    public class DocumentImporterClass : DocumentImporter
    {
        public ILFDocument Document { get; set; }
        public Import_Page_Action PageAction { get; set; }

        /// <summary>Appends a page that holds the file's bytes as its image.</summary>
        public void ImportImagesFromFile(string path)
        {
            LFDocument doc = (LFDocument)Document;
            doc.PageList.Add(new LFPage(doc.Database, File.ReadAllBytes(path)));
        }
    }
}
