// A stand-in for the repository server's client library: a repository loaded from its XML file,
// with its entries, templates, fields and volumes. IDs are given in document order from 1: entries
// (the root folder first), templates, template fields (across all templates) and volumes each
// count on their own.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml;

namespace LFSO80Lib
{
    public class LFDatabase
    {
        internal readonly XmlElement Xml;
        internal readonly string Folder;
        internal readonly List<LFEntry> Entries = new List<LFEntry>();
        private readonly List<LFTemplate> m_templates = new List<LFTemplate>();
        private readonly List<LFTemplateField> m_fields = new List<LFTemplateField>();
        private readonly List<LFVolume> m_volumes = new List<LFVolume>();
        internal int LastAnnotationId;

        internal LFDatabase(string file)
        {
            XmlDocument xdc = new XmlDocument();
            xdc.Load(file);
            Xml = xdc.DocumentElement;
            Folder = System.IO.Path.GetDirectoryName(file);
            foreach (XmlElement xel in Xml.SelectNodes("template"))
            {
                LFTemplate t = new LFTemplate { ID = m_templates.Count + 1, Name = xel.GetAttribute("name") };
                m_templates.Add(t);
                foreach (XmlElement xf in xel.SelectNodes("field"))
                {
                    LFTemplateField f = new LFTemplateField { ID = m_fields.Count + 1, Name = xf.GetAttribute("name") };
                    m_fields.Add(f);
                    t.Fields.Add(f);
                }
            }
            foreach (XmlElement xel in Xml.SelectNodes("volume"))
                m_volumes.Add(new LFVolume { ID = m_volumes.Count + 1, Name = xel.GetAttribute("name"), Source = xel.GetAttribute("source") });
            foreach (LFVolume v in m_volumes)
                v.SourceLogicalVolume = m_volumes.FirstOrDefault(o => o.Name == v.Source);
            Load(Xml, null);
        }

        private void Load(XmlElement xel, LFFolder parent)
        {
            LFEntry e = xel.Name == "document" ? new LFDocument(this, xel) : (LFEntry)new LFFolder();
            e.Database = this;
            e.ID = Entries.Count + 1;
            e.Name = xel.GetAttribute("name");
            e.ParentFolder = parent;
            e.Created = e.Modified = DateTime.Parse(xel.GetAttribute("created") == "" ? "2000-01-01" : xel.GetAttribute("created"));
            if (xel.GetAttribute("modified") != "") e.Modified = DateTime.Parse(xel.GetAttribute("modified"));
            Entries.Add(e);
            foreach (XmlElement child in xel.ChildNodes.OfType<XmlElement>().Where(c => c.Name == "folder" || c.Name == "document"))
                Load(child, e as LFFolder);
        }

        internal void Add(LFEntry e)
        {
            e.Database = this;
            e.ID = Entries.Count + 1;
            e.Created = e.Modified = DateTime.Now;
            Entries.Add(e);
        }

        public LFServer Server { get; internal set; }
        public LFConnection CurrentConnection { get; internal set; }
        public string Name { get { return Xml.GetAttribute("name"); } }
        public string GUID { get { return Xml.GetAttribute("guid"); } }
        public string Path { get { return Xml.GetAttribute("path"); } }

        public ILFEntry GetEntryByID(int id)
        {
            if (id < 1 || id > Entries.Count) throw new COMException("Entry not found: " + id);
            return Entries[id - 1];
        }

        /// <summary>Paths such as \Folder\Sub\Name, from the root folder.</summary>
        public ILFEntry GetEntryByPath(string path)
        {
            LFEntry e = Entries.FirstOrDefault(o => string.Equals(o.FullPath, path.TrimEnd('\\') == "" ? "\\" : path.TrimEnd('\\'), StringComparison.OrdinalIgnoreCase));
            if (e == null) throw new COMException("Entry not found: " + path);
            return e;
        }

        public LFTemplate GetTemplateByID(int id)
        {
            return Find(m_templates, o => o.ID == id, id);
        }

        public LFTemplate GetTemplateByName(string name)
        {
            return Find(m_templates, o => o.Name == name, name);
        }

        public LFTemplateField GetTemplateFieldByID(int id)
        {
            return Find(m_fields, o => o.ID == id, id);
        }

        public LFVolume GetVolumeByID(int id)
        {
            return Find(m_volumes, o => o.ID == id, id);
        }

        public LFVolume GetVolumeByName(string name)
        {
            return Find(m_volumes, o => o.Name == name, name);
        }

        private static T Find<T>(List<T> list, Func<T, bool> match, object key)
        {
            T found = list.FirstOrDefault(match);
            if (found == null) throw new COMException(typeof(T).Name.Substring(2) + " not found: " + key);
            return found;
        }

        public object CreateSearch()
        {
            return new LFSearch(this);
        }
    }

    public class LFTemplate
    {
        internal readonly List<LFTemplateField> Fields = new List<LFTemplateField>();
        public int ID { get; internal set; }
        public string Name { get; internal set; }

        public LFTemplateField ItemByName(string name)
        {
            LFTemplateField f = Fields.FirstOrDefault(o => o.Name == name);
            if (f == null) throw new COMException("Template field not found: " + name);
            return f;
        }
    }

    public class LFTemplateField
    {
        public int ID { get; internal set; }
        public string Name { get; internal set; }
    }

    public interface ILFVolume { }

    public class LFVolume : ILFVolume
    {
        internal string Source;
        public int ID { get; internal set; }
        public string Name { get; internal set; }
        public LFVolume SourceLogicalVolume { get; internal set; }
    }
}
