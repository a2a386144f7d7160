// A stand-in for the repository server's client library: the server, its repositories and the
// connections to them. A repository is the XML file <name>.xml in the folder that the environment
// variable LFSO80_DATA names (stubs/README.md gives the format). A loaded repository, with what
// was created in it, stays in memory for the rest of the process. No sign-in is checked.
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace LFSO80Lib
{
    public class LFApplication
    {
        public LFServer GetServerByName(string name)
        {
            return new LFServer(name, 0);
        }

        public LFServer GetServerByNameAndPort(string name, int port)
        {
            return new LFServer(name, port);
        }
    }

    public class LFApplicationClass : LFApplication { }

    public class LFServer
    {
        private static readonly Dictionary<string, LFDatabase> s_loaded = new Dictionary<string, LFDatabase>();
        private readonly string m_name;
        private readonly int m_port;
        private XmlElement m_xel;

        internal LFServer(string name, int port)
        {
            m_name = name;
            m_port = port;
        }

        public LFDatabase GetDatabaseByName(string name)
        {
            string file = Path.Combine(Environment.GetEnvironmentVariable("LFSO80_DATA") ?? ".", name + ".xml");
            if (!File.Exists(file))
                throw new System.Runtime.InteropServices.COMException("Repository '" + name + "' does not exist on server '" + m_name + "'.");
            file = Path.GetFullPath(file);
            LFDatabase db;
            lock (s_loaded)
            {
                if (!s_loaded.TryGetValue(file, out db))
                    s_loaded[file] = db = new LFDatabase(file);
            }
            m_xel = (XmlElement)db.Xml.SelectSingleNode("server");
            db.Server = this;
            return db;
        }

        private string Attr(string name)
        {
            return m_xel == null ? "" : m_xel.GetAttribute(name);
        }

        public string Name { get { return m_name; } }
        public string Company { get { return Attr("company"); } }
        public bool IsStandalone { get { return Attr("standalone") == "true"; } }
        public int ListeningPort { get { return m_port != 0 ? m_port : int.Parse("0" + Attr("listening_port")); } }
        public int NotificationPort { get { return int.Parse("0" + Attr("notification_port")); } }
        public int ProductID { get { return int.Parse("0" + Attr("product_id")); } }
        public string Serial { get { return Attr("serial"); } }
        public string Version { get { return Attr("version"); } }
        public bool FlexibleLic { get { return Attr("flexible_license") == "true"; } }
        public int FullConnectionsAllowed { get { return int.Parse("0" + Attr("full_connections")); } }
        public int NamedUserConnectionsAllowed { get { return int.Parse("0" + Attr("named_user_connections")); } }
        public int RetrievalConnectionsAllowed { get { return int.Parse("0" + Attr("retrieval_connections")); } }
    }

    public class LFConnection
    {
        private static int s_lastId;
        private LFDatabase m_db;
        private bool m_terminated = true;

        public string ApplicationName { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public int ID { get; private set; }
        public string SID { get; private set; }
        public string GUID { get; private set; }
        public int LicenseType { get; private set; }
        public int UserID { get; private set; }
        public string OSUserName { get { return Environment.UserName; } }
        public int TrusteeType { get; private set; }
        public bool IsTerminated { get { return m_terminated; } }

        /// <summary>Makes this the repository's current connection.</summary>
        public void Create(LFDatabase db)
        {
            XmlElement xel = (XmlElement)db.Xml.SelectSingleNode("connection") ?? db.Xml.OwnerDocument.CreateElement("connection");
            if (string.IsNullOrEmpty(UserName)) UserName = Environment.UserName;
            ID = System.Threading.Interlocked.Increment(ref s_lastId);
            SID = "S-1-5-21-" + ((uint)UserName.GetHashCode()).ToString();
            GUID = Guid.NewGuid().ToString("B").ToUpperInvariant();
            LicenseType = int.Parse("0" + xel.GetAttribute("license_type"));
            TrusteeType = int.Parse("0" + xel.GetAttribute("trustee_type"));
            UserID = int.Parse("0" + xel.GetAttribute("user_id"));
            m_db = db;
            db.CurrentConnection = this;
            m_terminated = false;
        }

        /// <summary>Answers from the repository's connection element: delete, import, process, scan, search.</summary>
        public bool HasFeatureRight(Feature_Right right)
        {
            XmlElement xel = (XmlElement)m_db.Xml.SelectSingleNode("connection");
            string name = right.ToString().Substring("LFFEATURERIGHT_".Length).ToLowerInvariant();
            return xel != null && xel.GetAttribute(name) == "true";
        }

        public void Terminate()
        {
            m_terminated = true;
            if (m_db != null && m_db.CurrentConnection == this) m_db.CurrentConnection = null;
        }
    }

    public class LFConnectionClass : LFConnection { }
}
