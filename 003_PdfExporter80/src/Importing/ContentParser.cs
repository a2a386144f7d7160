using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using iTextSharp.text.pdf;
using iTextSharp.text.pdf.codec;
using PdfExporter80.Util;

namespace PdfExporter80.Importing 
{
    /// <summary>
    /// This class extracts text and figure/image information from raw pdf syntax.
    /// </summary>
    class ContentParser
    {
        private const string SHOW_IMAGE = "Do";
        private const string MODIFY_MATRIX = "cm";
        private const string SHOW_TEXT = "Tj";
        private const string SET_FONT = "Tf";
        private const string SET_SCALING = "Tz";
        private const string SET_TEXT_MATRIX = "Tm";


        /// <summary>
        /// A simple text extraction utility for program testing
        /// Extracts the text and its coordinates from a pdf file
        /// Tj is the 'show text' operator
        /// </summary>
        /// <param name="reader">The pdf reader object used to read in the document</param>
        /// <param name="pageDict">The current page of the document</param>
        /// <returns>A list of shown text objects for this page.</returns>
        public static List <ShownText> ExtractText(PdfReader reader, PdfDictionary pageDict) 
        {
            //get the xref to the pdf stream
            PdfIndirectReference xref = (PdfIndirectReference)pageDict.Get(PdfName.Contents);
            // The Contents entry must be a single indirect reference to one stream; a direct array
            // of streams would fail this cast.
            PrStream contentstream = (PrStream)reader.GetPdfObject(xref.Number);

            //get the content stream itself
            byte[] contentBytes = PdfReader.GetStreamBytes(contentstream);

            // Text is decoded through fonts taken from this page's own Font resource only.
            ContentParser p = new ContentParser();
            return p.FindWords(contentBytes, GetFonts(pageDict, reader));
        
        }

        public static List<MemoryStream> ExtractBitmapStreams(PdfDictionary pageDict)
        {
            // Only a single content stream is read; the cast throws when Contents is an array of
            // streams.
            PrStream contentstream = (PrStream)PdfReader.GetPdfObject(pageDict.Get(PdfName.Contents));
            byte[] contentBytes = PdfReader.GetStreamBytes(contentstream);

            //get the resources dict for the context.
            PdfDictionary resources = (PdfDictionary)PdfReader.GetPdfObject(pageDict.Get(PdfName.Resources));

            //get the dictionary of XObjects for the resources dict.
            PdfDictionary xobj = (PdfDictionary)PdfReader.GetPdfObject(resources.Get(PdfName.Xobject));


            // Only images that the content stream draws are returned, matched by their XObject
            // name.
            return ExtractBitmapStreams(xobj, contentBytes);
        }

        /// <summary>
        /// Builds one TIFF or bitmap stream per drawn image XObject, positioned at the start so
        /// callers can read it directly.
        /// </summary>
        public static List<MemoryStream> ExtractBitmapStreams(PdfDictionary xobj, byte[] contentstream)
        {
            List<MemoryStream> results = new List<MemoryStream>();
            ContentParser p = new ContentParser();

            Dictionary<PdfName, iTextSharp.text.Rectangle> objsOfInterest = new Dictionary<PdfName, iTextSharp.text.Rectangle>();
            foreach (DrawnImage img in p.FindImages(contentstream))
            {
                // A page that draws the same XObject twice keeps it once, with the last drawn size.
                objsOfInterest[new PdfName(img.ImageName)] = new iTextSharp.text.Rectangle(img.Width, img.Height);
            }


            
            // A page with no XObject dictionary yields an empty list rather than an error.
            if (xobj != null)
            {
                //iterate over the image objects in the xobject dict.
                foreach (PdfName name in xobj.Keys)
                {
                    PdfObject obj = xobj.Get(name);
                    iTextSharp.text.Rectangle sizeAndPosition;
                    // XObjects that are listed in the resources but never drawn are skipped.
                    if (objsOfInterest.TryGetValue(name, out sizeAndPosition))
                    {


                        //check that the object is an image and get its object data            
                        PdfDictionary objDict = (PdfDictionary)PdfReader.GetPdfObject(obj);
                        // Form XObjects and other subtypes are skipped; only Image XObjects are
                        // converted.
                        PdfName subType = (PdfName)PdfReader.GetPdfObject(objDict.Get(PdfName.Subtype));
                        if (PdfName.Image.Equals(subType))
                        {

                            // A filter given as an array rather than a single name fails this
                            // cast.
                            PdfName filter = (PdfName)objDict.Get(PdfName.Filter);
                            //first separate the height, width, bit-depth and color mode values
                            //these need to be provided in the tiff file so you know how to interperet the raw bitmap
                            int height = GetImageDimension(objDict, PdfName.Height);
                            int width = GetImageDimension(objDict, PdfName.Width);
                            MemoryStream tiff = new MemoryStream();

                            // CCITT data is Group 4 decoded into a one-bit-per-pixel buffer before
                            // it is written out.
                            if (PdfName.Ccittfaxdecode.Equals(filter))
                            {


                                //Perform the decode
                                byte[] data = PdfReader.GetStreamBytesRaw((PrStream)objDict);
                                // Each row is padded to a whole byte, e.g. width 1700 gives 213
                                // bytes per row.
                                byte[] bmpData = AllocateBitonalBuffer(width, height);
                                new TiffFaxDecoder(1, width, height).DecodeT6(bmpData, data, 0, height, 0);
                                int bitsPerPixel = 1;
                                // One bit per pixel marks the buffer as bitonal.
                                new Bitmap(width, height, bitsPerPixel, bmpData).WriteBitmap(sizeAndPosition, tiff);
                            }
                            else if (PdfName.Dctdecode.Equals(filter))
                            {
                                // JPEG data is passed through undecoded and wrapped in a TIFF
                                // header.
                                byte[] imgdata = PdfReader.GetStreamBytesRaw((PrStream)objDict);
                                Util.Tiff.MakeTiffJpeg(objDict, imgdata, tiff);
                            }
                            else
                            {

                                // Other filters are fully decoded by iTextSharp so the raw pixels
                                // reach the bitmap.
                                byte[] imgdata = PdfReader.GetStreamBytes((PrStream)objDict);
                                int bitsPerComponent = int.Parse(objDict.Get(PdfName.Bitspercomponent).ToString());
                                // Bits per pixel for the image's colour channels, e.g. 8 bits per
                                // component gives 24 for RGB and 8 for gray.
                                int bitsPerPixel = GetBitsPerPixel(objDict, bitsPerComponent, imgdata);
                                new Bitmap(width, height, bitsPerPixel, imgdata).WriteBitmap(sizeAndPosition, tiff);
                            }

                            // Rewind so the caller reads from the start of the written stream.
                            tiff.Seek(0, SeekOrigin.Begin);
                            results.Add(tiff);
                        }
                    }
                }
            }

            return results;
        }

        /// <summary>
        /// Same matching as ExtractBitmapStreams, but returns Bitmap objects; JPEG images take the
        /// generic decode branch here.
        /// </summary>
        public static List<Bitmap> ExtractBitmaps(PdfDictionary xobj, byte[] contentstream)
        {
            List<Bitmap> results = new List<Bitmap>();
            ContentParser p = new ContentParser();

            Dictionary<PdfName, iTextSharp.text.Rectangle> objsOfInterest = new Dictionary<PdfName, iTextSharp.text.Rectangle>();
            foreach (DrawnImage img in p.FindImages(contentstream))
            {
                objsOfInterest[new PdfName(img.ImageName)] = new iTextSharp.text.Rectangle(img.Width, img.Height);
            }



            if (xobj != null)
            {
                //iterate over the image objects in the xobject dict.
                foreach (PdfName name in xobj.Keys)
                {
                    PdfObject obj = xobj.Get(name);
                    iTextSharp.text.Rectangle sizeAndPosition;
                    if (objsOfInterest.TryGetValue(name, out sizeAndPosition))
                    {

                        //check that the object is an image and get its object data            
                        PdfDictionary objDict = (PdfDictionary)PdfReader.GetPdfObject(obj);
                        PdfName subType = (PdfName)PdfReader.GetPdfObject(objDict.Get(PdfName.Subtype));
                        if (PdfName.Image.Equals(subType))
                        {

                            PdfName filter = (PdfName)objDict.Get(PdfName.Filter);
                           
                                int height = GetImageDimension(objDict, PdfName.Height);
                                int width = GetImageDimension(objDict, PdfName.Width);
                            if (PdfName.Ccittfaxdecode.Equals(filter))
                            {

                                    //Perform the decode
                                    byte[] data = PdfReader.GetStreamBytesRaw((PrStream)objDict);
                                    byte[] bmpData = AllocateBitonalBuffer(width, height);
                                    new TiffFaxDecoder(1, width, height).DecodeT6(bmpData, data, 0, height, 0);
                                    int bitsPerPixel = 1;
                                    results.Add( new Bitmap(width, height, bitsPerPixel, bmpData));
                            }
                            else
                            {

                                byte[] imgdata = PdfReader.GetStreamBytes((PrStream)objDict);
                                int bitsPerComponent = int.Parse(objDict.Get(PdfName.Bitspercomponent).ToString());
                                int bitsPerPixel = GetBitsPerPixel(objDict, bitsPerComponent, imgdata);
                                results.Add(new Bitmap(width, height, bitsPerPixel, imgdata));
                            }
                        }
                    }
                }
            }

            return results;
        }

        private static int GetImageDimension(PdfDictionary objDict, PdfName key)
        {
            // Width and height must be positive so the buffer size and decoder are valid.
            int value = int.Parse(objDict.Get(key).ToString());
            if (value <= 0)
            {
                throw new ArgumentException("Invalid image dimension: " + value);
            }
            return value;
        }

        /// <summary>
        /// Gray colour spaces have one channel, ICC-based ones N, the others are read as RGB. One-bit
        /// gray samples are 0 for black, so they are inverted to the bitonal bitmap's 1 for black.
        /// </summary>
        private static int GetBitsPerPixel(PdfDictionary objDict, int bitsPerComponent, byte[] imgdata)
        {
            PdfObject colorSpace = PdfReader.GetPdfObject(objDict.Get(PdfName.Colorspace));
            PdfArray array = colorSpace as PdfArray;
            PdfObject family = array == null ? colorSpace : array.ArrayList[0];
            int channels = 3;
            if (PdfName.Iccbased.Equals(family))
                channels = ((PdfNumber)((PdfDictionary)PdfReader.GetPdfObject(array.ArrayList[1])).Get(PdfName.N)).IntValue;
            else if (PdfName.Devicegray.Equals(family) || PdfName.Calgray.Equals(family))
                channels = 1;
            if (bitsPerComponent * channels == 1)
                for (int i = 0; i < imgdata.Length; i++)
                    imgdata[i] = (byte)~imgdata[i];
            return bitsPerComponent * channels;
        }

        private static byte[] AllocateBitonalBuffer(int width, int height)
        {
            // Computed in long so large dimensions cannot overflow before the check, e.g. 100000 x
            // 100000 gives 1250000000 bytes.
            long size = (((long)width + 7) / 8) * height;
            if (size > int.MaxValue)
            {
                throw new ArgumentException("Image dimensions too large: " + width + "x" + height);
            }
            return new byte[size];
        }

        /// <summary>
        /// Records the name of each drawn image with the scale from the last cm operator as its
        /// width and height.
        /// </summary>
        public List<DrawnImage> FindImages(byte[] contentstream)
        {
            List<DrawnImage> images = new List<DrawnImage>();

            //get a tokeniser on the bytes of the content
            PrTokeniser tokeniser = new PrTokeniser(contentstream);
            //create the stack for the tokens.
            List<string> stack = new List<string>();
            //create the array for the current transformation matrix.
            float[] ctm = new float[6];
                // Operands are collected until an operator token, then cleared, so each operator
                // sees only its own operands.
                while (tokeniser.NextToken())
                {

                    // if we find a keyword that is one of interest we process
                    //     if its an image we store the name and pos.
                    // else we store the keyword on the token stack.
                    if (tokeniser.TokenType == PrTokeniser.TK_OTHER)
                    {
                        if (tokeniser.StringValue == MODIFY_MATRIX)
                        {
                            // Only the six matrix entries are read; fewer operands leave the
                            // earlier values in place.
                            for (int i = 0; i < stack.Count && i < ctm.Length; i++)
                            {
                                ctm[i] = float.Parse(stack[i]);
                            }
                        }
                        else if (tokeniser.StringValue == SHOW_IMAGE)
                        {
                            // The first operand of Do is the XObject name.
                            string name = stack[0];
                            // Entries 0 and 3 are the horizontal and vertical scale of the matrix,
                            // used as the drawn size.
                            DrawnImage image = new DrawnImage(name, ctm[0], ctm[3]);
                            images.Add(image);
                        }
                        
                        stack.Clear();
                    }
                    else
                    {
                        stack.Add(tokeniser.StringValue);
                    }
                }
           
           return images;
        }

        /// <summary>
        /// Builds a decoder for each font in the page resources, keyed by its resource name.
        /// </summary>
        private static Dictionary<PdfName, LfPdfFont> GetFonts(PdfDictionary kid, PdfReader reader)
        {
            Dictionary<PdfName, LfPdfFont> fonts = new Dictionary<PdfName, LfPdfFont>();

            // The resources may be a direct dictionary on the page or an indirect reference to one.
            PdfDictionary resources = (PdfDictionary)PdfReader.GetPdfObject(kid.Get(PdfName.Resources));
            PdfDictionary fontDict = (PdfDictionary)PdfReader.GetPdfObject(resources.Get(PdfName.Font));
            if (fontDict != null)
            {
                foreach (KeyValuePair<PdfName, PdfObject> entry in fontDict)
                {

                    PdfName fontName = entry.Key;
                    if (!fonts.ContainsKey(fontName))
                    {
                        // Each font entry must be an indirect reference, otherwise this cast
                        // fails.
                        PdfIndirectReference fontNum = (PdfIndirectReference)entry.Value;
                        PdfDictionary font = (PdfDictionary)reader.GetPdfObject(fontNum.Number);
                        PdfName encoding = (PdfName)font.Get(PdfName.Encoding);

                        PdfIndirectReference toUnicodeNum = (PdfIndirectReference)font.Get(PdfName.Tounicode);
                        CMap map = null;
                        // Without a ToUnicode map the font falls back to its named encoding.
                        if (toUnicodeNum != null)
                        {
                            PdfStream toUnicode = (PdfStream)reader.GetPdfObject(toUnicodeNum.Number);
                            byte[] cmapData = PdfReader.GetStreamBytes((PrStream)toUnicode);
                            map = new CMap(cmapData);
                        }

                            // LfPdfFont throws for any encoding other than WinAnsi or Identity-H,
                            // which stops the whole page.
                            fonts[fontName] = new LfPdfFont(encoding, map);
                    }
                }
            }
            return fonts;
        }

        /// <summary>
        /// Contains the 'tokenisation' code.
        /// One of the nice things about the above content stream syntax in PDF is that you can always split on whitespace and make sense of what follows
        /// </summary>
        /// <param name="contentstream"> The bytes of the content stream, as extracted by iTextSharp</param>
        public List<ShownText> FindWords(byte[] contentstream, Dictionary<PdfName, LfPdfFont> fontMaps)
        {
            List<ShownText> shownText = new List<ShownText>();

            //get a tokeniser on the bytes of the content
            PrTokeniser tokeniser = new PrTokeniser(contentstream);
            //create the stack for the tokens.
            Stack<string> stack = new Stack<string>();
            //create the vars for the font information.
            float fontSize = 0, x = 0, y = 0;
            //font name
            PdfName font = null;
            // Operands are pushed until an operator, so the last operand is on top of the stack.
            while (tokeniser.NextToken())
            {

                // if we find a keyword that is one of interest we process
                //     if we find the append operator we grab the topmost token as our string.
                // else we store the keyword on the token stack.
                if (tokeniser.TokenType == PrTokeniser.TK_OTHER)
                {

                    string keyword = tokeniser.StringValue;
                    //the operator 'show text', gives us the text to append.
                    if (SHOW_TEXT == keyword)
                    {
                        if (stack.Count == 0)
                        {
                            throw new Exception("Error: invalid text stream");
                        }
                        // The top operand is the string shown by Tj.
                        string text = stack.Pop();

                        LfPdfFont fontMap;
                        // A Tj before any Tf looks up a null font name, which the dictionary
                        // rejects.
                        if(fontMaps.TryGetValue(font, out fontMap))
                            {
                                text = fontMap.Decode(text);
                            }
                            shownText.Add(new ShownText(text, fontSize, x, y));
                        


                    }
                    
                    else if (SET_TEXT_MATRIX == keyword)
                    {
                        // Tm operands are a b c d e f; e and f are the last two, so f (y) is
                        // popped before e (x).
                        y = float.Parse(stack.Pop());
                        x = float.Parse(stack.Pop());
                    }
                    else if(SET_FONT == keyword)
                    {
                        // Tf operands are name then size, so the size is on top.
                        fontSize = float.Parse(stack.Pop());
                        font = new PdfName(stack.Pop());

                    }
                    else if(SET_SCALING == keyword)
                    {
                        float scaling = float.Parse(stack.Pop());
                    }
                    
                    // Operands of unhandled operators are dropped here.
                    stack.Clear();
                }
                else
                {
                    stack.Push(tokeniser.StringValue);
                }

            }
            return shownText;
        }

        /*
         * It is used to process strings containing hex encoded chars.
         */
        private static string DecodePdfString(string s)
        {
            if (String.IsNullOrEmpty(s))
            {
                return "";
            }

            if (s[0] == '<')
            {
                StringBuilder sb = new StringBuilder();
                for (int k = 1; k < s.Length - 1; k += 2)
                {
                    sb.Append((char)int.Parse(s.Substring(k, 2), System.Globalization.NumberStyles.HexNumber));
                }
                return sb.ToString();
            }
            else if (s[0] == '(')
            {
                StringBuilder sb = new StringBuilder();
                for (int i = 1; i < s.Length - 1; i++)
                {
                    char c = s[i];
                    if (c != '\\')
                    {
                        sb.Append(s[i]);
                    }
                    else
                    {
                        // Unknown escapes are dropped, matching no case below.
                        char c1 = s[++i];
                        switch (c1)
                        {
                            case '\\':
                                {
                                    sb.Append('\\');
                                    break;
                                }
                            case 'n':
                                {
                                    sb.Append('\n');
                                    break;
                                }
                            case 'r':
                                {
                                    sb.Append('\r');
                                    break;
                                }
                            case 't':
                                {
                                    sb.Append('\t');
                                    break;
                                }
                            case 'b':
                                {
                                    sb.Append('\b');
                                    break;
                                }
                            case 'f':
                                {
                                    sb.Append('\f');
                                    break;
                                }
                            case '(':
                            case ')':
                                {
                                    sb.Append(c1);
                                    break;
                                }
                            case '0':
                            case '1':
                            case '2':
                            case '3':
                            case '4':
                            case '5':
                            case '6':
                            case '7':
                                {
                                    // Up to three octal digits form one character, e.g. "\101"
                                    // gives 'A'.
                                    int octal = int.Parse(new string(c1, 1));
                                    for (int j = 1; j < 3 && char.IsDigit(s[i + 1]); j++)
                                    {
                                        octal = octal * 8 + int.Parse(new string(s[++i], 1));
                                    }
                                    sb.Append((char)octal);
                                    break;
                                }
                        }
                    }
                }
                return sb.ToString();
            }
            else
            {
                throw new ArgumentException("Invalid pdf string");
            }
        }
    }

    /// <summary>
    /// A simple container to hold a piece of text and its associated formatting/location data.
    /// </summary>
    class ShownText
        {
            public float FontSize, X, Y;
            public string Text;

            public ShownText(string text, float size, float x, float y)
            {
                Text = text;
                X = x;
                Y = y;
                FontSize = size;
            }
        }

    /// <summary>
    /// Holds an image name with the drawn width and height taken from the matrix scale.
    /// </summary>
    class DrawnImage
    {
        public float Width,Height;

        public string ImageName;

        public DrawnImage(string name, float w, float h)
        {
            ImageName = name;
            Width = w;
            Height = h;
        }
    }
}
