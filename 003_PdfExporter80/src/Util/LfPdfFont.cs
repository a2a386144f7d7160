/*
 * Turns a string shown in a PDF page into readable text for one font. The constructor maps the
 * font's encoding name to an encoding, and Decode then uses the ToUnicode CMap when one is given,
 * or that encoding otherwise. FontIsSufficient checks that a BaseFont can draw every character of
 * a string.
 */
using iTextSharp.text.pdf;
using System;
namespace PdfExporter80.Util
{
    class LfPdfFont
    {
        private CMap m_map;
        
        private String m_encoding;

        public LfPdfFont(PdfName encoding, CMap map)
        {
            m_map = map;
            
            //map the encoding to an encoding type the system can use..
            if(PdfName.WinAnsiEncoding.Equals(encoding))
            {
                m_encoding = "Cp1252";
            }
            else if(new PdfName("Identity-H").Equals(encoding))
            {
                m_encoding = "Identity-H";
            }
            else
            {
                // Any other encoding, a null one included, throws, so the font map for that page
                // cannot be built.
                throw new Exception("can't handle encoding: " + encoding);
            }
        }

        public string Decode(string text)
        {

            //if no mapping is provided return the native string
            if(m_map == null)
            {
                byte[] decodedBytes = new byte[text.Length];
                for (int i = 0; i < text.Length;i++ )
                {
                    // Each char is cut to its low byte, so a char such as 0xE9 becomes one byte
                    // before the encoding decodes it.
                    decodedBytes[i] = (byte)(text[i]);
                }
                
                return PdfEncodings.ConvertToString(decodedBytes, m_encoding);
            }
            else{
                return m_map.ToUnicode(text);
            }
           
        }

        public static bool FontIsSufficient(BaseFont f, string s)
        {
            foreach (char c in s)
            {
                if (!f.CharExists(c))
                {
                    // Stops at the first missing character, and an empty string counts as
                    // sufficient.
                    return false;
                }
            }
            return true;
        }

    }
}
