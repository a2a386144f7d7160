using iTextSharp.text.pdf;
using System.IO;

namespace PdfExporter80.Util
{
    /// <summary>
    /// Static utility methods for the Tiff format.
    /// </summary>
    class Tiff
    {
        // data type size code
        private const short TYPE_BYTE = 1;
        private const short TYPE_ASCII = 2;
        private const short TYPE_SHORT = 3;
        private const short TYPE_LONG = 4;
        private const short TYPE_RATIONAL = 5;
 
        // tag code
        private const short TAG_WIDTH = 256;
        private const short TAG_HEIGHT = 257;
        private const short TAG_COMPRESSION = 259;
        private const short TAG_PHOTOMETRICINTERP = 262;
        private const short TAG_STRIPOFFSETS = 273;
        private const short TAG_ROWSPERSTRIP = 278;
        private const short TAG_STRIPBYTECOUNTS = 279;
        private const short TAG_XRESOLUTION = 282;
        private const short TAG_YRESOLUTION = 283;
        private const short TAG_RESOLUTIONUNIT = 296;

        public static void MakeTiffJpeg(PdfDictionary decodeParams, byte[] jpegdata, Stream outStream)
        {
            // Rows and columns are the Height and Width of the image dictionary passed in.
            int rows = int.Parse(decodeParams.Get(PdfName.Height).ToString());
            int cols = int.Parse(decodeParams.Get(PdfName.Width).ToString());

			/*
			 * The file is written in little endian ("II") byte order.
			 */
			BinaryWriter tiff = new BinaryWriter(outStream);
			tiff.Write((byte)'I');
			tiff.Write((byte)'I');
			// 42 marks a TIFF file; the first IFD starts at offset 8, right after this header.
			tiff.Write((short)42);
			tiff.Write(8);
			// Ten directory entries follow, each 12 bytes.
			tiff.Write((short)10);
			// tag: width
			tiff.Write(TAG_WIDTH);
			tiff.Write(TYPE_LONG);
			tiff.Write(1);
			tiff.Write(cols);
			// tag: height
			tiff.Write(TAG_HEIGHT);
			tiff.Write(TYPE_LONG);
			tiff.Write(1);
			tiff.Write(rows);
			// tag: compression -> jpeg
			tiff.Write(TAG_COMPRESSION);
			tiff.Write(TYPE_LONG);
			tiff.Write(1);
			tiff.Write(6);
			// tag: photointerp -> white is zero
			tiff.Write(TAG_PHOTOMETRICINTERP);
			tiff.Write(TYPE_LONG);
			tiff.Write(1);
			tiff.Write(0);
			// tag: stripoffsets -> 152
			tiff.Write(TAG_STRIPOFFSETS);
			tiff.Write(TYPE_LONG);
			tiff.Write(1);
			// The header is 8 bytes, the IFD 2 + 10 * 12 + 4 = 126, and the two rationals 16, plus
			// 2 bytes of padding, giving 152.
			tiff.Write(152);
			// tag: rowsperstrip -> rows
			tiff.Write(TAG_ROWSPERSTRIP);
			tiff.Write(TYPE_LONG);
			tiff.Write(1);
			// The whole image is one strip.
			tiff.Write(rows);
			// tag: bytecounts -> data.length
			tiff.Write(TAG_STRIPBYTECOUNTS);
			tiff.Write(TYPE_LONG);
			tiff.Write(1);
			tiff.Write(jpegdata.Length);
			// tag: xresolution -> 300
			tiff.Write(TAG_XRESOLUTION);
			tiff.Write(TYPE_RATIONAL);
			tiff.Write(1);
			// Offsets 134 and 142 point at the two rationals written after the next IFD pointer.
			tiff.Write(134);
			// tag: yresolution -> 300
			tiff.Write(TAG_YRESOLUTION);
			tiff.Write(TYPE_RATIONAL);
			tiff.Write(1);
			tiff.Write(142);
			// tag: resoulutioninchese -> 2
			tiff.Write(TAG_RESOLUTIONUNIT);
			tiff.Write(TYPE_LONG);
			tiff.Write(1);
			// Unit 2 means resolution is given per inch.
			tiff.Write(2);
			//next IDF
			tiff.Write(0);

			// Each rational is a numerator then a denominator: 300 / 1.
			tiff.Write(300);
			tiff.Write(1);
			tiff.Write(300);
			tiff.Write(1);
			// Two padding bytes bring the data to offset 152.
			tiff.Write((short)0);
			tiff.Write(jpegdata, 0, jpegdata.Length);
        }
    }
}
