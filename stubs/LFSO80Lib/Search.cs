// A stand-in for the repository server's client library: searches. The query language is the part
// of the server's search syntax that the callers write: terms {LF:Name="...", Type=...} (the
// letters F for folders and D for documents; * is a wildcard), {LF:Ext="..."} and
// {LF:Lookin="\Path", Subfolders=Y|N}, joined by &. A query that doesn't parse fails the search.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace LFSO80Lib
{
    public interface ILFCollection : IEnumerable, IDisposable
    {
        int Count { get; }
        object this[int index] { get; }
    }

    public class LFCollection : ILFCollection
    {
        private readonly IList m_items;

        internal LFCollection(IList items)
        {
            m_items = items;
        }

        public int Count { get { return m_items.Count; } }
        public object this[int index] { get { return m_items[index - 1]; } }

        public IEnumerator GetEnumerator()
        {
            return m_items.GetEnumerator();
        }

        public void Dispose() { }
    }

    public interface ILFSearchHit
    {
        ILFEntry Entry { get; }
    }

    public class LFSearchHit : ILFSearchHit
    {
        public ILFEntry Entry { get; internal set; }
    }

    public interface ILFSearch : IDisposable
    {
        ILFCollection GetSearchHits();
    }

    public class LFSearch : ILFSearch
    {
        private static readonly Regex s_term = new Regex(@"^\s*\{LF:(Name|Ext|Lookin)\s*=\s*""([^""]*)""((?:\s*,\s*(?:Type|Subfolders)\s*=\s*\w+)*)\s*\}\s*$", RegexOptions.IgnoreCase);
        private readonly LFDatabase m_db;
        private List<LFEntry> m_hits;

        internal LFSearch(LFDatabase db)
        {
            m_db = db;
        }

        public string Command { get; set; }
        public bool IncludeShortcut { get; set; }

        /// <summary>Runs the search to its end; the argument (wait) is kept for the caller's form.</summary>
        public void BeginSearch(bool wait)
        {
            IEnumerable<LFEntry> hits = m_db.Entries.Where(e => e.ParentFolder != null);
            foreach (string term in (Command ?? "").Split('&'))
            {
                Match m = s_term.Match(term);
                if (!m.Success) throw new COMException("Invalid search syntax: " + Command);
                string value = m.Groups[2].Value;
                string options = m.Groups[3].Value;
                string types = Option(options, "Type");
                switch (m.Groups[1].Value.ToLowerInvariant())
                {
                    case "name":
                        hits = hits.Where(e => Like(e.Name, value) && (types == null || types.IndexOf(e is LFDocument ? 'D' : 'F') >= 0));
                        break;
                    case "ext":
                        hits = hits.Where(e => e is LFDocument && Like(((LFDocument)e).Extension, value));
                        break;
                    default:
                        bool subfolders = Option(options, "Subfolders") != "N";
                        hits = hits.Where(e => Under(e, value, subfolders));
                        break;
                }
            }
            m_hits = hits.ToList();
        }

        private static string Option(string options, string name)
        {
            Match m = Regex.Match(options, name + @"\s*=\s*(\w+)", RegexOptions.IgnoreCase);
            return m.Success ? m.Groups[1].Value.ToUpperInvariant() : null;
        }

        private static bool Like(string s, string pattern)
        {
            return Regex.IsMatch(s, "^" + Regex.Escape(pattern).Replace(@"\*", ".*") + "$", RegexOptions.IgnoreCase);
        }

        private static bool Under(LFEntry e, string path, bool subfolders)
        {
            for (LFFolder f = e.ParentFolder; f != null; f = subfolders ? f.ParentFolder : null)
                if (string.Equals(f.FullPath, path.TrimEnd('\\') == "" ? "\\" : path.TrimEnd('\\'), StringComparison.OrdinalIgnoreCase))
                    return true;
            return false;
        }

        public ILFCollection GetSearchHits()
        {
            return new LFCollection(m_hits.Select(e => new LFSearchHit { Entry = e }).ToList());
        }

        public object GetSearchResultListing(LFSearchListingParamsClass listingParams, int rows)
        {
            return new LFSearchResultListing(m_hits, listingParams);
        }

        public void Dispose() { }
    }

    public class LFSearchListingParamsClass
    {
        internal readonly List<Column_Type> Columns = new List<Column_Type>();
        internal Column_Type SortBy = Column_Type.COLUMN_TYPE_NAME;
        internal Sort_Direction SortDirection = Sort_Direction.SORT_DIRECTION_ASCENDING;

        public void set_ColumnTypeToSortBy(Column_Type column, Sort_Direction direction)
        {
            SortBy = column;
            SortDirection = direction;
        }

        public void AddStandardColumn(Column_Type column)
        {
            Columns.Add(column);
        }
    }

    public class LFSearchResultListing
    {
        private readonly List<LFEntry> m_rows;
        private readonly List<Column_Type> m_columns;

        internal LFSearchResultListing(List<LFEntry> hits, LFSearchListingParamsClass listingParams)
        {
            m_columns = listingParams.Columns;
            Comparison<LFEntry> compare = (a, b) =>
            {
                string x = Value(a, listingParams.SortBy), y = Value(b, listingParams.SortBy);
                long nx, ny;
                int c = long.TryParse(x, out nx) && long.TryParse(y, out ny) ? nx.CompareTo(ny) : string.Compare(x, y, StringComparison.OrdinalIgnoreCase);
                return listingParams.SortDirection == Sort_Direction.SORT_DIRECTION_DESCENDING ? -c : c;
            };
            m_rows = hits.ToList();
            m_rows.Sort(compare);
        }

        public int RowCount { get { return m_rows.Count; } }

        /// <summary>Fills rows (column, row) for count rows from the 1-based start: the name, then the standard columns in the order they were added.</summary>
        public void GetRowData(int start, int count, object columns, ref string[,] rows)
        {
            rows = new string[m_columns.Count + 1, count];
            for (int r = 0; r < count; r++)
            {
                LFEntry e = m_rows[start - 1 + r];
                rows[0, r] = e.Name;
                for (int c = 0; c < m_columns.Count; c++)
                    rows[c + 1, r] = Value(e, m_columns[c]);
            }
        }

        private static string Value(LFEntry e, Column_Type column)
        {
            LFDocument d = e as LFDocument;
            switch (column)
            {
                case Column_Type.COLUMN_TYPE_ID: return e.ID.ToString();
                case Column_Type.COLUMN_TYPE_NAME: return e.Name;
                case Column_Type.COLUMN_TYPE_ENTRY_TYPE: return d == null ? "Folder" : "Document";
                case Column_Type.COLUMN_TYPE_EXTENSION: return d == null ? "" : d.Extension;
                case Column_Type.COLUMN_TYPE_CREATION_DATE: return e.Created.ToString("yyyy-MM-dd HH:mm:ss");
                case Column_Type.COLUMN_TYPE_LAST_MODIFIED: return e.Modified.ToString("yyyy-MM-dd HH:mm:ss");
                case Column_Type.COLUMN_TYPE_PAGE_COUNT: return d == null ? "" : d.PageList.Count.ToString();
                case Column_Type.COLUMN_TYPE_PARENT_ID: return e.ParentFolder.ID.ToString();
                case Column_Type.COLUMN_TYPE_PATH: return e.ParentFolder.FullPath;
                case Column_Type.COLUMN_TYPE_TEMPLATE_ID: return d == null || d.Template == null ? "" : d.Template.ID.ToString();
                case Column_Type.COLUMN_TYPE_TEMPLATE_NAME: return d == null || d.Template == null ? "" : d.Template.Name;
                case Column_Type.COLUMN_TYPE_VOLUME_ID: return d == null || d.Volume == null ? "" : d.Volume.ID.ToString();
                case Column_Type.COLUMN_TYPE_VOLUME_NAME: return d == null || d.Volume == null ? "" : d.Volume.Name;
                default: throw new COMException("Unsupported column: " + column);
            }
        }
    }
}
