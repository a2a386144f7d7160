/*
 * Writes a document's name, creation date and field values into a PDF's XMP metadata, and reads
 * the title and field values back out again. LfSchema appends field entries in its own lf
 * namespace to the base schema's output. PdfXmpWriter builds the packet from the sections selected
 * by the MetaDataOptions flags and stores it on the PdfWriter. PdfXmpReader scans the catalog's
 * metadata stream of a PDF that is read back in. Each field is written as an lf:TemplateField
 * wrapping an lf:FieldValue with an lf:FieldName attribute, which are the element and attribute
 * names the reader looks for.
 */
using System;
using System.Collections.Generic;
using System.Text;
using iTextSharp.text.xml.xmp;
using System.Xml;
using iTextSharp.text.pdf;

namespace PdfExporter80
{
    class LfSchema : XmpSchema
    {
        public const string DEFAULT_XPATH_ID = "lf";
        public const string DEFAULT_XPATH_URI = "http://obnevio.com/xmp/schema/1.0/";
        public const string PROP_NODE_NAME = "TemplateField";

        /// <summary>
        /// Entries are kept as they are set, so two values for the same field name become two
        /// separate entries.
        /// </summary>
        private List<FieldValueNode> m_lfprops = new List<FieldValueNode>();

        public LfSchema()
            : base("xmlns:lf=\"" + DEFAULT_XPATH_URI + "\"")
        {
        }

        public void SetFieldValue(string fieldname, string fieldvalue)
        {
            m_lfprops.Add(new FieldValueNode(fieldname, fieldvalue));
        }

        public override string ToString()
        {
            // The list is sorted in place by field name, so the output does not depend on the
            // order in which fields were set; List.Sort is not stable, so entries with equal names
            // may come out in any order, and a null name throws here.
            m_lfprops.Sort(delegate(FieldValueNode fvn1, FieldValueNode fvn2)
            {
                return fvn1.FieldName.CompareTo(fvn2.FieldName);
            });

            StringBuilder buf = new StringBuilder(base.ToString());
            foreach (FieldValueNode n in m_lfprops)
            {
                // Entries whose value is null are left out; the name and the value are passed
                // through the base schema's Escape before they go into the attribute and the
                // element text.
                if (n.FieldValue != null)
                    buf.AppendFormat("<{0}:{1}><{0}:FieldValue {0}:FieldName=\"{2}\">{3}</{0}:FieldValue></{0}:{1}>", DEFAULT_XPATH_ID, PROP_NODE_NAME, Escape(n.FieldName), Escape(n.FieldValue));
            }
            return buf.ToString();
        }
    }
    class FieldValueNode
    {
        public string FieldName;
        public string FieldValue;
        public FieldValueNode(string name, string value)
        {
            FieldName = name;
            FieldValue = value;
        }
    }

    class PdfXmpWriter
    {
        private PdfWriter m_writer;
        public PdfXmpWriter(PdfWriter writer)
        {
            m_writer = writer;
        }

        public void WriteXmpData(LFSO80Lib.ILFDocument doc, MetaDataOptions metaDataOptions)
        {
            System.IO.MemoryStream os = new System.IO.MemoryStream();

            // XmpWriter throws away last 20 chars of stream for padding to make it easier to update
            XmpWriter xmp = new XmpWriter(os);
            // Each section is added only when its flag is set, so with neither flag set no
            // description is added to the packet.
            if ((metaDataOptions & MetaDataOptions.DublinCore) == MetaDataOptions.DublinCore)
            {
                XmpSchema dc = new DublinCoreSchema();
                dc.SetProperty(DublinCoreSchema.TITLE, SingleString(doc.Name));
                dc.SetProperty(DublinCoreSchema.DATE, SingleString(XmpDate.Format(doc.CreateDate)));
                xmp.AddRdfDescription(dc);
            }
            if ((metaDataOptions & MetaDataOptions.LfFieldData) == MetaDataOptions.LfFieldData)
            {
                LfSchema lf = new LfSchema();

                // loop through the fields in case there are multiple
                // entries for a single field
                LFSO80Lib.ILFFieldData fieldData = (LFSO80Lib.ILFFieldData)doc.FieldData;
                // Field indexes run from 1 through FieldCount, not from 0.
                for (int fieldIndex = 1; fieldIndex <= fieldData.FieldCount; fieldIndex++)
                {
                    string val = fieldData.get_FieldByIndexAsString(fieldIndex);
                    string name = fieldData.get_FieldName(fieldIndex);
                    lf.SetFieldValue(name,val);
                }
                xmp.AddRdfDescription(lf);
            }
            // Close has to come before ToArray, so that the finished packet is in the memory
            // stream when its bytes are taken.
            xmp.Close();
            m_writer.XmpMetadata = os.ToArray();
        }

        private static XmpArray SingleString(string s)
        {
            // Puts one string into an unordered XMP array, which is the form the title and the
            // date are stored in here.
            return new XmpArray(XmpArray.UNORDERED){s};
        }
    }
    class PdfXmpReader
    {
        /// <summary>
        /// If the catalog has no metadata stream, this returns an empty list and leaves
        /// originalName null; if several dc:title elements appear, the last one read wins.
        /// </summary>
        public static List<FieldValueNode> ReadLfXmp(PdfReader reader, out string originalName)
        {
            List<FieldValueNode> fieldvalues = new List<FieldValueNode>();
            originalName = null;
            PdfDictionary catalog = reader.Catalog;


            PrStream stream = (PrStream)PdfReader.GetPdfObject(catalog.Get(PdfName.Metadata));
            if (stream != null)
            {

                byte[] data = PdfReader.GetStreamBytes(stream);
                // The decoded text is only written to debug output; parsing works on the raw
                // bytes.
                string s = new string(System.Text.Encoding.UTF8.GetChars(data));
                System.Diagnostics.Debug.Write(s);

                XmlTextReader xmlReader = new XmlTextReader(new System.IO.MemoryStream(data));
                // With no resolver set, external entities and DTD references in the metadata are
                // not fetched.
                xmlReader.XmlResolver = null;
                while (xmlReader.Read())
                {
                    if (xmlReader.Name == "dc:title" && xmlReader.NodeType == XmlNodeType.Element)
                    {
                        // Skips forward to the first list item of the title and reads its text as
                        // the name; a title with no list item leaves the name as it is.
                        if (xmlReader.ReadToDescendant("rdf:li"))
                        {
                            // Read moves off the rdf:li start tag into its content, so ReadString
                            // returns the item's text.
                            xmlReader.Read();
                            originalName = xmlReader.ReadString();
                        }
                    }
                    else if (xmlReader.Name == "lf:FieldValue" && xmlReader.NodeType == XmlNodeType.Element)
                    {
                        // The attribute is read while the reader is still on the element, because
                        // Read below moves off it; an element without the attribute gives a null
                        // name.
                        string fieldName = xmlReader["lf:FieldName"];
                        if (xmlReader.Read())
                        {
                            // ReadString collects the text content that follows, and that text
                            // becomes the stored value for this name.
                            string fieldValue = xmlReader.ReadString();
                            fieldvalues.Add(new FieldValueNode(fieldName, fieldValue));
                        }
                    }
                }
            }
            return fieldvalues;
        }
    }
}
