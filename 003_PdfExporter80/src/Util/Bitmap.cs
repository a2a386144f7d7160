using System;
using System.IO;
using iTextSharp.text;
using System.Collections;

namespace PdfExporter80.Util
{
    /// <summary>
    /// Internal simple bitmap structure for bitonal or 24-bit color RGB bitmaps (interleaved)
    /// </summary>
    /// <remarks>Only implements the bare minimum necessary to build a full color bitmap</remarks>
    internal class Bitmap
    {
        private int m_width;
        private int m_height;
        private byte[] m_pixelData;
        private int m_bpp;

        /// <summary>
        /// Constructs a new bitmap with the provided attributes
        /// </summary>
        /// <param name="width">Image width in pixels</param>
        /// <param name="height">Image height in pixels</param>
        /// <param name="bpp">Bits per pixel</param>
        /// <param name="pixelData">Raw data for image based on bpp. Should conform to .BMP file specifications.</param>
        public Bitmap(int width, int height, int bpp, byte[] pixelData)
        {
            m_width = width;
            m_height = height;
            m_pixelData = pixelData;
            m_bpp = bpp;
        }

        /// <summary>
        /// Gets the image width in pixels
        /// </summary>
        public int Width { get { return m_width; } }

        /// <summary>
        /// Gets the iamge height in pixels
        /// </summary>
        public int Height { get { return m_height; } }

        /// <summary>
        /// Gets the raw pixel data.
        /// </summary>
        public byte[] PixelData { get { return m_pixelData; } }

        /// <summary>
        /// Gets all the RGB colors in the bitmap.
        /// </summary>
        /// <returns>A collection of colors</returns>
        public ICollection GetBitmapColors()
        {
            // Pixel data is read as B,G,R triples. A trailing part of a triple ends the loop
            // without being used.
            if (m_bpp != 24)
                throw new System.Exception("not implemented for B&W");

            Hashtable hst = new Hashtable();
            MemoryStream ms = new MemoryStream(m_pixelData);
            while (true)
            {
                int b = ms.ReadByte();
                int g = ms.ReadByte();
                int r = ms.ReadByte();
                if (r == -1)
                    break;
                BaseColor color = new BaseColor(r, g, b);
                // Color is used as a hashtable key, so duplicate colors are counted only once.
                if (!hst.ContainsKey(color))
                    hst.Add(color, null);
            }
            return hst.Keys;
        }

        /// <summary>
        /// Writes the bitmap to the provided stream
        /// </summary>
        /// <param name="imageLocation">The location the bitmap was extracted from (specifies DPI and location)</param>
        /// <param name="outStream">Output stream for the bitmap</param>
        public void WriteBitmap(Rectangle imageLocation, Stream outStream)
        {
            if (m_bpp != 1 && m_bpp != 24)
                throw new System.ArgumentException("Images must be bitonal or 24 bit");

            BinaryWriter bw = new BinaryWriter(outStream);

            //WRITE THE BITMAP HEADER
            bw.Write((byte)0x42); bw.Write((byte)0x4d); //magic marker "BM"
            // The file-size field counts the headers, the palette and the pixel rows, each padded
            // to a multiple of 4 bytes.
            bw.Write(54 + (m_bpp == 1 ? 8 : 0) + m_height * ((m_width * m_bpp + 31) / 32 * 4)); //length of (pixular data + header)
            bw.Write((Int16)0);
            bw.Write((Int16)0);
            // 54 = 14-byte file header + 40-byte info header. Bitonal images add an 8-byte,
            // two-entry palette.
            int biBitsOffset = 54;
            if (m_bpp == 1)
                biBitsOffset += 8;
            bw.Write(biBitsOffset);

            // WRITE THE INFO HEADER
            bw.Write(40);
            bw.Write(m_width);
            bw.Write(m_height);
            bw.Write((Int16)1);
            bw.Write((Int16)m_bpp);
            bw.Write(0);
            bw.Write(0);
            // Example: 2550 px across a 612 pt width gives 2550 * 72 * 39.38 / 612 ≈ 11813 px/m,
            // which is 300 dpi.
            bw.Write((int)System.Math.Round((m_width * Pdf.PDF_UNITS * 39.38) / imageLocation.Width)); //pixels/meter = (pixels/inch)*(72.dpi)*(39.38inches/meter)
            bw.Write((int)System.Math.Round((m_height * Pdf.PDF_UNITS * 39.38) / imageLocation.Height));
            bw.Write(0);
            bw.Write(0);

            // bitmap instructions are inverted vertically (we assume the file is in proper order and flip internally)
            if (m_bpp == 1) // BITONAL
            {
                //Add the pallette
                bw.Write(0x00FFFFFF);
                // Palette entry 0 is white and entry 1 is black, so set bits draw black.
                bw.Write(0x00000000);

                // Each row is padded with zeros to a multiple of 4 bytes, as the BMP format requires.
                int bytesPerScanline = (m_width + 7) / 8;
                // BMP stores the bottom row first, so rows are written from last to first.
                for (int h = m_height - 1; h >= 0; h--) //assuming memoryimage is in proper order
                {
                    int page_y = h * bytesPerScanline;
                    bw.Write(m_pixelData, page_y, bytesPerScanline);
                    bw.Write(new byte[(4 - bytesPerScanline % 4) % 4]);
                }
            }
            else //24-bit
            {
                for (int h = m_height - 1; h >= 0; h--)
                {
                    for (int w = 0; w < m_width; w++)
                    {
                        // Output bytes go in the order index+2, +1, +0, which reverses the order
                        // of each source triple.
                        int page_y = h * m_width + w;
                        //3 bytes per pixel (written in BGR order)
                        bw.Write(m_pixelData[3 * page_y + 2]); //B
                        bw.Write(m_pixelData[3 * page_y + 1]); //G
                        bw.Write(m_pixelData[3 * page_y + 0]); //R
                    }
                    bw.Write(new byte[(4 - m_width * 3 % 4) % 4]);
                }
            }
        }
    }
}
