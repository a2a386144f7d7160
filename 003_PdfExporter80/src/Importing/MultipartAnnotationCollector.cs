/*
 * Collects PDF annotation dictionaries and groups them by the integer under their LFAnnotationID
 * key, so that all dictionaries sharing one ID end up in the same list.
 */
using System.Collections.Generic;
using iTextSharp.text.pdf;

namespace PdfExporter80.Importing
{
    class MultipartAnnotationCollector
    {
        List<PdfDictionary> m_seenHighlights = new List<PdfDictionary>();
        public void AddAnnotation(PdfDictionary annotDict)
        {
            m_seenHighlights.Add(annotDict);
        }

        public Dictionary<int, List<PdfDictionary>> Combine()
        {
            // multimap
            Dictionary<int, List<PdfDictionary>> dict = new Dictionary<int, List<PdfDictionary>>();

            foreach (PdfDictionary entry in m_seenHighlights)
            {
                // Every collected dictionary needs a numeric LFAnnotationID; a missing key ends in
                // a null access and any other object type fails the cast.
                int id = ((PdfNumber)(entry.Get(new PdfName("LFAnnotationID")))).IntValue;
                List<PdfDictionary> dicts = null;
                if (!dict.TryGetValue(id, out dicts))
                {
                    dicts = new List<PdfDictionary>();
                    dict.Add(id, dicts);
                }
                // Each list keeps collection order; adding A (id 5), B (id 7), C (id 5) gives {5:
                // [A, C], 7: [B]}.
                dicts.Add(entry);
            }
            return dict;
        }
    }
}
