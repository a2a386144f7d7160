/*
 * Converts between XMP date strings and DateTime, parsing with current-culture rules and writing
 * the sortable "s" pattern.
 */
using System;
using iTextSharp.text.pdf;
using LFSO80Lib;

namespace PdfExporter80
{
    internal static class XmpDate
    {
        public static DateTime Parse(string s)
        {
            return DateTime.Parse(s);
        }
        public static string Format(DateTime dt)
        {
            // The "s" pattern drops fractions of a second and any time-zone offset.
            return dt.ToString("s");
        }
    }
}
