// A stand-in for the repository server's client library: folders and documents, with their field
// data and electronic files.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml;

namespace LFSO80Lib
{
    public interface ILFEntry : IDisposable
    {
        int ID { get; }
        string FullPath { get; }
        string EntryGUID { get; }
    }

    public class LFEntry : ILFEntry
    {
        public int ID { get; internal set; }
        public string Name { get; internal set; }
        public LFFolder ParentFolder { get; internal set; }
        public LFDatabase Database { get; internal set; }
        internal DateTime Created, Modified;

        public string FullPath
        {
            get { return ParentFolder == null ? "\\" : ParentFolder.FullPath.TrimEnd('\\') + "\\" + Name; }
        }

        /// <summary>Made from the repository's GUID and the entry's ID, so it stays the same across loads.</summary>
        public string EntryGUID
        {
            get
            {
                byte[] hash = System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(Database.GUID + ID));
                return new Guid(hash).ToString("B").ToUpperInvariant();
            }
        }

        public void Dispose() { }
    }

    public interface ILFFolder : ILFEntry { }

    public class LFFolder : LFEntry, ILFFolder { }

    public interface ILFDocument : IDisposable
    {
        string Name { get; }
        object Pages { get; }
        object FieldData { get; }
        DateTime CreateDate { get; }
        void Create(string name, ILFFolder folder, ILFVolume volume, bool autoRename);
    }

    public class LFDocument : LFEntry, ILFDocument
    {
        internal string Extension = "";
        internal LFTemplate Template;
        internal LFVolume Volume;
        internal byte[] File;
        internal readonly List<string[]> Fields = new List<string[]>();
        internal readonly List<LFPage> PageList = new List<LFPage>();

        public LFDocument() { }

        internal LFDocument(LFDatabase db, XmlElement xel)
        {
            Extension = xel.GetAttribute("ext");
            if (xel.GetAttribute("template") != "") Template = db.GetTemplateByName(xel.GetAttribute("template"));
            if (xel.GetAttribute("volume") != "") Volume = db.GetVolumeByName(xel.GetAttribute("volume"));
            if (xel.GetAttribute("file") != "") File = System.IO.File.ReadAllBytes(Path.Combine(db.Folder, xel.GetAttribute("file")));
            foreach (XmlElement xf in xel.SelectNodes("field"))
                Fields.Add(new[] { xf.GetAttribute("name"), xf.InnerText });
            foreach (XmlElement xp in xel.SelectNodes("page"))
                PageList.Add(new LFPage(db, xp));
        }

        public object Pages { get { return new LFDocumentPages(PageList); } }
        public object FieldData { get { return new LFFieldData(Fields); } }
        public DateTime CreateDate { get { return Created; } }
        public LFElectFile ElectFile { get { return new LFElectFile(File); } }

        /// <summary>Adds the new document to the folder; autoRename gives it a free name "Name (2)", "Name (3)", ...</summary>
        public void Create(string name, ILFFolder folder, ILFVolume volume, bool autoRename)
        {
            LFFolder parent = (LFFolder)folder;
            Name = name;
            for (int n = 2; parent.Database.Entries.Any(o => o.ParentFolder == parent && o.Name == Name); n++)
            {
                if (!autoRename) throw new COMException("An entry named '" + name + "' already exists.");
                Name = name + " (" + n + ")";
            }
            ParentFolder = parent;
            Volume = (LFVolume)volume;
            parent.Database.Add(this);
        }
    }

    public class LFDocumentClass : LFDocument { }

    public class LFElectFile
    {
        private readonly byte[] m_data;

        internal LFElectFile(byte[] data)
        {
            m_data = data;
        }

        public bool IsEmpty { get { return m_data == null; } }
        public LFElectFileReadStream ReadStream { get { return new LFElectFileReadStream(m_data); } }
    }

    public class LFElectFileReadStream : LFAttachmentReadStream
    {
        internal LFElectFileReadStream(byte[] data) : base(data) { }

        public int DataLength { get { return Data.Length; } }
    }

    public interface ILFFieldData
    {
        int FieldCount { get; }
        string get_FieldName(int index);
        string get_FieldByIndexAsString(int index);
        void set_Field(string name, object value);
    }

    /// <summary>Field values as name and value pairs, 1-based; a field with several values has one pair for each.</summary>
    public class LFFieldData : ILFFieldData
    {
        private readonly List<string[]> m_fields;

        internal LFFieldData(List<string[]> fields)
        {
            m_fields = fields;
        }

        public int FieldCount { get { return m_fields.Count; } }

        public string get_FieldName(int index)
        {
            return m_fields[index - 1][0];
        }

        public string get_FieldByIndexAsString(int index)
        {
            return m_fields[index - 1][1];
        }

        public void set_Field(string name, object value)
        {
            string[] field = m_fields.FirstOrDefault(o => o[0] == name);
            if (field == null) m_fields.Add(new[] { name, Convert.ToString(value) });
            else field[1] = Convert.ToString(value);
        }
    }
}
