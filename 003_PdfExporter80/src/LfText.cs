using System;
using System.Collections.Generic;
using iTextSharp.text;
using LFSO80Lib;
using System.Drawing;
using PdfExporter80.Util;
using iTextSharp.text.pdf;
using Image = iTextSharp.text.Image;
using Rectangle = iTextSharp.text.Rectangle;

namespace PdfExporter80
{
    class LfText
    {
        private BaseFont m_font;
        private BaseFont m_backupFont = null;

        public LfText(BaseFont font)
        {
            m_font = font;
        }

        public LfText()
            : this(BaseFont.CreateFont("Helvetica", BaseFont.CP1252, false))
        {
        }

        /// <summary>
        /// Looked up once and cached; returns null when the Unicode font file is absent, and
        /// callers then skip the word.
        /// </summary>
        private BaseFont GetBackupFont()
        {
            if (m_backupFont == null)
            {
                string arialuni = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System), @"..\fonts\arialuni.ttf");
                if (System.IO.File.Exists(arialuni))
                {
                    m_backupFont = BaseFont.CreateFont(arialuni, BaseFont.IDENTITY_H, false);
                }
            }
            return m_backupFont;
        }
        public void WritePageTextVisible(ILFPage page, Image img, PdfWriter writer,
             bool applyRedactions)
        {

            // Redacted positions drop text under redactions so it is not searchable in the output.
            IEnumerable<TextPosition> words = applyRedactions ?
                (IEnumerable<TextPosition>)new TextRedacter(page).GetPositions() :
                TextPosition.GetPositions(page);


            // Order matters: font sizes are evened out before merging, because merging needs equal
            // font sizes on neighbouring words.
            List<PdfWord> pdfwords = GetPdfWords(words, img, writer);
            TweakFontSizes(pdfwords);
            pdfwords = MergeWords(pdfwords);

            PdfContentByte cb = writer.DirectContent;
            cb.BeginText();

            foreach (var word in pdfwords)
            {
                word.Write(cb);
            }
            cb.EndText();
        }
        public void WritePageTextHidden(ILFPage page, Image img, PdfWriter writer,
            bool applyRedactions)
        {
            PdfContentByte cb = writer.DirectContent;

            cb.BeginText();
            cb.SetTextRenderingMode(PdfContentByte.TEXT_RENDER_MODE_INVISIBLE);
            // you can also set any kind of color here but not useful for our purposes.

            foreach (var word in (applyRedactions ?
                (IEnumerable<TextPosition>)new TextRedacter(page).GetPositions() :
                TextPosition.GetPositions(page)))
            {
                // Empty words would give a zero text width and divide by zero in the scaling
                // below.
                if (word.Text == "")
                    continue;

                BaseFont bf = m_font;
                if (!LfPdfFont.FontIsSufficient(bf, word.Text))
                {
                    bf = GetBackupFont();
                    if (bf == null)
                        continue;
                }

                // Image pixels become PDF points at 72 per inch, e.g. 300 pixels at 300 DPI is 72
                // points.
                Rectangle r = Scale(word.Rect, Pdf.PDF_UNITS / img.DpiX, Pdf.PDF_UNITS / img.DpiY);
                // The image origin is top-left and PDF is bottom-left, so y is flipped against the
                // page height.
                float y = writer.PageSize.Height - (r.Height + r.Bottom);

                cb.SetTextMatrix(r.Left, y);
                cb.SetFontAndSize(bf, r.Height);
                int descend;
                float textWidth = GetWordDimensions(word.Text, bf, out descend).width * r.Height / 1000f;
                // Stretches the glyphs so the invisible word spans the same width as the word in
                // the image; e.g. 50 points of box over 40 points of text gives 125.
                float hs = r.Width * 100 / textWidth;
                cb.SetHorizontalScaling((int)hs);
                
                cb.ShowText(word.Text);
            }
            cb.EndText();
        }

        private List<PdfWord> GetPdfWords(IEnumerable<TextPosition> words, Image img, PdfWriter writer)
        {
            List<PdfWord> pdfWords = new List<PdfWord>();

            foreach (var word in words)
            {
                if (word.Text == "")
                    continue;

                BaseFont bf = m_font;
                if (!LfPdfFont.FontIsSufficient(bf, word.Text))
                {
                    bf = GetBackupFont();
                    if (bf == null)
                        continue;
                }
                Rectangle lfr = word.Rect;
                Rectangle r = Scale(lfr, Pdf.PDF_UNITS / img.DpiX, Pdf.PDF_UNITS / img.DpiY);
                float y = writer.PageSize.Height - (r.Height + r.Bottom);

                int descend;
                Dimension wordDims = GetWordDimensions(word.Text, bf, out descend);
                // Measurements are in thousandths of the font size, so a box of 12 points over a
                // glyph height of 1000 gives size 12.
                int fontSize = (int)Math.Round(r.Height * 1000 / wordDims.height);
                // Raises the baseline so descenders land inside the word box instead of below it.
                if (descend > 0)
                    y += fontSize * descend / 1000f;

                float scaleRatio = 0;
                // Words narrower than one em keep scale 0, which Write treats as leaving the
                // current scaling unchanged.
                if (wordDims.width >= 1000)
                {
                    float textWidth = wordDims.width * fontSize / 1000f;
                    scaleRatio = r.Width / textWidth;
                }

                PdfWord pdfWord = new PdfWord(fontSize, word.Text + word.Delimeters,  r.Left, y, bf, scaleRatio);
                pdfWord.WordRect = r;
                pdfWords.Add(pdfWord);
            }
            return pdfWords;
        }

        /// <summary>
        /// Joins consecutive words on the same line with the same font and size into one run, so
        /// fewer, longer strings are written.
        /// </summary>
        private List<PdfWord> MergeWords(List<PdfWord> words)
        {
            List<PdfWord> pdfWords = new List<PdfWord>();
            PdfWord prev = null;
            
            foreach (PdfWord word in words)
            {
                bool merged = false;
                if (prev != null && prev.Font == word.Font &&
                    prev.FontSize == word.FontSize &&
                    Math.Abs(prev.Y - word.Y) <= 1)
                {
                    // of course chars in a language character set
                    // should not be separated by spaces such that these
                    // two words count as separate words. As long as the
                    // spaces are not too far apart, merge the words anyway.

                    // note: languages like Hebrew and Arabic that read right to left
                    // will have whitespace that breaks the text they do the practice of 
                    // mixing RTL Hebrew text with the delimiters that signal the
                    // end of a sentence, and those delimiters would not be bunched with the
                    // character set, so, we want to check if any delimiters are present,
                    // and take that into account when calculating if these words are too
                    // far apart. 
                    int white = 0;
                    // Counts trailing whitespace on the previous run; each space widens the
                    // allowed gap by half the font size, e.g. size 10 with one space allows a gap
                    // under 10.
                    for (; white < prev.Text.Length &&
                        char.IsWhiteSpace(prev.Text[prev.Text.Length - 1 - white]); white++)
                        ;
                    if (word.WordRect.Left - prev.WordRect.Right < word.FontSize * (white + 1) / 2)
                    {
                        prev.Merge(word);
                        merged = true;
                    }
                }

                if (!merged)
                {
                    prev = word;
                    pdfWords.Add(word);
                }
            }

            return pdfWords;
        }

        private static void TweakFontSizes(List<PdfWord> words)
        {
            // sometimes OCR'ed text will result in a character that is ridiculously sized
            // e.g. if there's a swash character embedded in the midst of a run of 10 point text,
            // it could appear to be 80 pt, but that's because the OCR'ed character is a whole line
            // tall. The result is that text goes whacky in terms of having no baseline. We need
            // to detect these cases and cap the font size at the size of its surroundings

            // the condition to be met is the swash character will not be on the same line as
            // its neighbor.

            // if it is bigger than the surrounding text, make it the same size as the part of the word
            // with the biggest font. 
            // therefore, if two points are within a half a point of its left and its right
            // and are smaller, make it the same size as the right, (if it exists)
            // bonus provision for when you get margin notes that would be smaller, don't let that
            // change the historical font size (we compare the appearance frequency of the font sizes)
            Dictionary<int, int> fontFreq = new Dictionary<int, int>();
            foreach (PdfWord w in words)
            {
                if (!fontFreq.ContainsKey(w.FontSize))
                    fontFreq[w.FontSize] = 1;
                else
                    fontFreq[w.FontSize]++;
            }

            // if characters in the middle of sets of text are weird aberrations, change the font to
            // something more reasonable. Compare the two sides
            for (int wordIndex = 1; wordIndex < words.Count - 1; wordIndex++)
            {
                PdfWord word = words[wordIndex];
                PdfWord prev = words[wordIndex - 1];
                PdfWord next = words[wordIndex + 1];

                bool hasRight = Math.Abs(word.Y - next.Y) <= 1;
                bool hasLeft = Math.Abs(word.Y - prev.Y) <= 1;

                // A word is pulled to a neighbour's size only when within one point of it and that
                // size is more common on the page.
                if (hasLeft && Math.Abs(word.FontSize - prev.FontSize) <= 1 &&
                    fontFreq[word.FontSize] < fontFreq[prev.FontSize])
                {
                    word.FontSize = prev.FontSize;
                }
                else if (hasRight && Math.Abs(word.FontSize - next.FontSize) <= 1)
                    if (fontFreq[word.FontSize] < fontFreq[next.FontSize])
                        word.FontSize = next.FontSize;
            }
        }

        private static Dimension GetWordDimensions(string text, BaseFont bf, out int descendAmount)
        {
            // measurements are in 1000ths.
            descendAmount = -bf.GetDescent(text);
            return new Dimension(bf.GetWidth(text), bf.GetAscent(text) + descendAmount);
        }

        private static Rectangle Scale(Rectangle r, float s)
        {
            return Scale(r, s, s);
        }
        private static Rectangle Scale(Rectangle r, float xs, float ys)
        {
            return new Rectangle(xs * r.Left, ys * r.Bottom, xs * r.Right, ys * r.Top);
        }
    }
    class PdfWord
    {
        public int FontSize;
        public string Text;
        public float X;
        public float Y;
        public BaseFont Font;
        public float HorizontalScale;
        public Rectangle WordRect;

        public PdfWord(int fontSize, string text, float x, float y, BaseFont bf, float scale)
        {
            FontSize = fontSize;
            Text = text;
            X = x;
            Y = y;
            Font = bf;
            HorizontalScale = scale;
        }

        public void Write(PdfContentByte cb)
        {
            // Scale 0 means no value was computed, so the scaling left from the previous word
            // stays in effect.
            if (this.HorizontalScale > 0)
                cb.SetHorizontalScaling((int)(this.HorizontalScale * 100));

            cb.SetTextMatrix(X, Y);
            cb.SetFontAndSize(Font, FontSize);
            cb.ShowText(Text);
        }

        public void Merge(PdfWord other)
        {
            // Widths weight the average, e.g. 0.9 over 30 and 1.1 over 10 gives 0.95.
            if (HorizontalScale > 0 && other.HorizontalScale > 0)
            {
                float totalArea = WordRect.Width + other.WordRect.Width;
                HorizontalScale = (HorizontalScale * WordRect.Width + other.HorizontalScale * other.WordRect.Width) / totalArea;
            }
            else
            {
                HorizontalScale = Math.Max(HorizontalScale, other.HorizontalScale);
            }
            Text = Text + other.Text;
            WordRect = PdfWord.Combine(WordRect, other.WordRect);            
        }


        public static Rectangle Combine(Rectangle r1, Rectangle r2)
        {
            float left = Math.Min(r1.Left, r2.Left),
                right = Math.Max(r1.Right, r2.Right),
                top = Math.Max(r1.Top, r2.Top),
                bottom = Math.Min(r1.Bottom, r2.Bottom);
            return new Rectangle(left, bottom, right, top);
        }
    }
}
