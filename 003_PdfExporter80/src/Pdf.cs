/*
 * Shared PDF helpers: the points-per-inch constant used to convert PDF coordinates to pixels, a
 * null-tolerant ToString, and a mapping from a PDF border style dictionary to an LF line style.
 */
using System;
using System.Runtime.InteropServices;
using iTextSharp.text.pdf;

namespace PdfExporter80
{
    [Guid("3D29A1B6-F6D6-3B9D-92B0-6CA570EC5F22")]
    public class Pdf
    {
        /// <summary>
        /// PDF user-space units per inch; PdfImporter multiplies by the image DPI and divides by
        /// this value to get pixels.
        /// </summary>
        public const float PDF_UNITS = 72;

        public static String ToString(PdfObject obj)
        {
            // Returns null for a missing entry instead of throwing.
            if(obj == null)
                return null;
            return obj.ToString();
        }

        /// <summary>
        /// Reads S and D from the given dictionary. With S the style is solid; with D, a first dash
        /// number from 1 to 6 picks Lf_Solid_1 to Lf_Solid_6, for example D = [3 2] gives
        /// Lf_Solid_3. Other values, and a missing or unmatched S, keep Lf_Solid.
        /// </summary>
        public static LFSO80Lib.Line_Style GetLineStyle(PdfDictionary annotDict)
        {
            LFSO80Lib.Line_Style result = LFSO80Lib.Line_Style.Lf_Solid;

            PdfName subtype = (PdfName)annotDict.Get(PdfName.S);

            if (subtype != null)
            {
                if (subtype.Equals(PdfName.S))
                {
                    result = LFSO80Lib.Line_Style.Lf_Solid;
                }
                else if (subtype.Equals(PdfName.D))
                {
                    PdfArray darray = (PdfArray)annotDict.Get(PdfName.D);
                    if (darray != null && darray.ArrayList.Count > 0)
                    {
                        int penwidth = ((PdfNumber)darray.ArrayList[0]).IntValue;
                        if (penwidth > 0 && penwidth <= 6)
                        {
                            result = (new LFSO80Lib.Line_Style[]{
                            LFSO80Lib.Line_Style.Lf_Solid_1,
                            LFSO80Lib.Line_Style.Lf_Solid_2,
                            LFSO80Lib.Line_Style.Lf_Solid_3,
                            LFSO80Lib.Line_Style.Lf_Solid_4,
                            LFSO80Lib.Line_Style.Lf_Solid_5,
                            LFSO80Lib.Line_Style.Lf_Solid_6
                        })[penwidth - 1];
                        }
                        // Checked only in the dashed branch. A BE entry whose S is C overrides the
                        // result with Lf_Cloudy for a dash of 1 and Lf_Cloudy_2 for a dash of 2;
                        // other dash numbers keep the style chosen above.
                        PdfDictionary BE = (PdfDictionary)annotDict.Get(new PdfName("BE"));
                        if (BE != null && PdfName.C.Equals(BE.Get(PdfName.S)))
                        {
                            if (penwidth == 1)
                            {
                                result = LFSO80Lib.Line_Style.Lf_Cloudy;
                            }
                            else if (penwidth == 2)
                            {
                                result = LFSO80Lib.Line_Style.Lf_Cloudy_2;
                            }
                        }
                    }
                }
            }

            return result;
        }
    }
}
