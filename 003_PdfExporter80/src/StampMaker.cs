/*
 * Turns LF stamp and bitmap annotations into System.Drawing images. For a stamp, it rebuilds a BMP
 * file in memory by writing a 14-byte file header before the stored data, patches a palette entry
 * with the stamp's colour, and then makes palette entry 1 transparent. Bitmap annotation data is
 * loaded as it is, and white is made transparent when the result is a Bitmap.
 */
using System.IO;
using LFSO80Lib;
using System.Drawing;

namespace PdfExporter80
{
    class StampMaker
    {
        public static System.Drawing.Image GetImage(ILFStampAnnotation stamp)
        {
            Bitmap image = new Bitmap(GetStampStream(stamp));
            // Needs an indexed image with at least two palette entries; entry 1 becomes
            // transparent.
            image.MakeTransparent(image.Palette.Entries[1]);
            return image;
        }

        public static System.Drawing.Image GetImage(ILFBitmapAnnotation lfbmp)
        {
            System.Drawing.Image image = System.Drawing.Image.FromStream(new MemoryStream((byte[])lfbmp.Bitmap));
            Bitmap bitmap = image as Bitmap;
            if (bitmap != null)
            {
                // Only Bitmap results get white made transparent; other image kinds are returned
                // unchanged.
                bitmap.MakeTransparent(Color.White);
            }
            return image;
        }

        /// <summary>
        /// Writes the standard 14-byte BMP file header: 'BM', a file size of data length + 14, two
        /// reserved shorts, and a pixel offset of 62, which is 14 + a 40-byte info header + two
        /// 4-byte palette entries.
        /// </summary>
        private static Stream GetStampStream(ILFStampAnnotation stamp)
        {
            MemoryStream s = new MemoryStream();
            BinaryWriter sw = new BinaryWriter(s);

            sw.Write((byte)'B');
            sw.Write((byte)'M');
            byte[] data = (byte[])stamp.Data;
            sw.Write(data.Length + 14);
            sw.Write((short)0);
            sw.Write((short)0);
            sw.Write(62);
            sw.Write(data, 0, data.Length);
            uint color = stamp.Color;
            // Offset 54 is the first palette entry after a 40-byte info header; it is overwritten
            // with bits 16-23, 8-15 and 0-7 of the colour, followed by a zero byte.
            sw.Seek(54, SeekOrigin.Begin);
            sw.Write((byte)(color >> 16));
            sw.Write((byte)(color >> 8));
            sw.Write((byte)color);
            sw.Write((byte)0);
            // Rewinds the stream so the Bitmap constructor reads from the header.
            s.Seek(0, SeekOrigin.Begin);

            return s;
        }

        private static Stream GetStampStream(ILFBitmapAnnotation lfbmp)
        {
            MemoryStream s = new MemoryStream();
            BinaryWriter sw = new BinaryWriter(s);

            sw.Write((byte)'B');
            sw.Write((byte)'M');
            byte[] data = (byte[])lfbmp.Bitmap;
            sw.Write(data.Length + 14);
            sw.Write((short)0);
            sw.Write((short)0);
            sw.Write(1078);
            sw.Write(data, 0, data.Length);
            s.Seek(0, SeekOrigin.Begin);

            return s;
        }
    }
}
