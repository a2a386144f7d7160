using System;
using System.Collections.Generic;
using System.Text;
using System.Collections;
using System.Text.RegularExpressions;
using System.Globalization;


namespace PdfExporter80.Util
{
    class CMap
    {
        SortedDictionary<CMapEndPoints, int> m_cmapData;
        CMapComparer m_comp;

        public CMap(byte[] definition)
        {            
            m_comp = new CMapComparer();
            m_cmapData = new SortedDictionary<CMapEndPoints, int>(m_comp);
            ParseDefinition(definition);
        }

        public string ToUnicode(string text)
        {
            StringBuilder buf = new StringBuilder();
            // Input is read as two-byte codes, most significant byte first; an odd length fails on
            // the last byte.
            for (int i = 0; i < text.Length; i += 2)
            {
                byte msb = (byte)text[i], lsb = (byte)text[i + 1];
                char u = (char)(ToUnicode((msb << 8) + lsb));
                buf.Append(u);
            }
            return buf.ToString();
        }

        private int ToUnicode(int ch)
        {
            // to get the range in which this value lies, I'm hijacking the tree search.
            CMapEndPoints? realEndPoints = null;
            CMapComparer.FoundMatchDelegate matchDel = new CMapComparer.FoundMatchDelegate(delegate(CMapEndPoints end)
            {
                realEndPoints = end;
            });

            m_comp.FoundMatch += matchDel;
            try
            {
                int uni;
                // The search key is a single code; the comparer reports the stored range that
                // holds it, and the offset from that range's start is added to its Unicode value.
                if (m_cmapData.TryGetValue(new CMapEndPoints(ch, ch), out uni))
                {
                    if (realEndPoints == null)
                    {
                        throw new Exception("Error: assert realEndPoints.HasValue");
                    }
                    return uni + ch - realEndPoints.Value.Begin;
                }
            }
            finally
            {
                m_comp.FoundMatch -= matchDel;
            }
            // Codes not found are returned as they are.
            return ch;
        }
        
        private void ParseDefinition(byte[] def)
        {
            // this relies on the fact that all the data
            // we need is positioned between convenient sentinal values
            // I'm going to use the \W regular expression to divide
            // the parts of the file and parse the parts we're interested in.

            string s = new string(Encoding.ASCII.GetChars(def));
            // Splitting on non-word characters leaves each bfrange as three hex tokens: first
            // code, last code, first Unicode value.
            string[] split = Regex.Split(s, @"[\W<>]+");
            for (int i = 0; i < split.Length; i++)
            {
                string x = split[i];
                if (x != null && x != "")
                {
                    if (x == "beginbfrange")
                    {
                        i++;
                        while (split[i] != "endbfrange")
                        {
                            string from = split[i++], to = split[i++], uni = split[i++];
                            m_cmapData.Add(new CMapEndPoints(int.Parse(from, NumberStyles.HexNumber),
                                int.Parse(to, NumberStyles.HexNumber)), (int.Parse(uni, NumberStyles.HexNumber)));
                        }
                    }
                }
            }
        }
    }

    // allow us to search with one puny value instead of building a whole range to
    // search within.
    internal class CMapComparer : IComparer<CMapEndPoints>
    {
        public delegate void FoundMatchDelegate(CMapEndPoints endPoint);
        public event FoundMatchDelegate FoundMatch;
        
        /// <summary>
        /// Ranges are ordered by their start; a single code compares equal to the range that holds
        /// it, so a lookup finds the range of any code in it.
        /// </summary>
        public int Compare(CMapEndPoints x, CMapEndPoints y)
        {
            int result = x.Begin - y.Begin;
            if ((x.Begin == x.End && x.Begin >= y.Begin && x.Begin <= y.End) || (y.Begin == y.End && y.Begin >= x.Begin && y.Begin <= x.End))
                result = 0;
            if (result == 0)
            {
                if (FoundMatch != null)
                {
                    if ((x.Begin != x.End))
                        FoundMatch(x);
                    else
                        FoundMatch(y);
                }
            }
            return result;
        }
    }
    internal struct CMapEndPoints
    {
        public int Begin;
        public int End;
        public CMapEndPoints(int begin, int end)
        {
            Begin = begin;
            End = end;
        }
    }
}
