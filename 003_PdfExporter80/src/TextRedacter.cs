using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace PdfExporter80
{
    /// <summary>
    /// Provides an iterator for collecting LF text for PDF export
    /// </summary>
    /// <remarks>The word-by-word gymnastics of this class are quite sensitive, and were developed empirically. In particular, words with no
    /// trailing delimeters should NOT be split by redactions. This is because unredacted words with trailing delimeters are split by the imaging
    /// process. Since LF text is rendered without any spaces, words that require a space between them must either have trailing delimeters in the
    /// textdb, or have their gaps materialize via PDF positioning (as no text is generated in the PDF file).</remarks>
    internal class TextRedacter
    {
        private LFSO80Lib.ILFPage m_page;
        private List<LFSO80Lib.ILFLinkedAnnotation> m_blackouts;

        /// <summary>
        /// Construct a text iterator using the provided page and collection of redactions
        /// </summary>
        public TextRedacter(LFSO80Lib.ILFPage page)
        {
            // Redactions are read 1-based from the page, in whatever order the page returns them;
            // the sort below puts them in order before use.
            m_blackouts = new List<LFSO80Lib.ILFLinkedAnnotation>();
            m_page = page;
            for (int i = 1; i <= page.get_AnnotationCount(LFSO80Lib.Annotation_Type.Redaction); i++)
            {
                LFSO80Lib.ILFLinkedAnnotation blackout = (LFSO80Lib.ILFLinkedAnnotation)page.get_Annotation(LFSO80Lib.Annotation_Type.Redaction, i);
                m_blackouts.Add(blackout);
            }

            // some documents seem to have weird data
            m_blackouts.RemoveAll(ann => ann == null);

            // sort to make sure redactions are processed in the correct order
            m_blackouts.Sort((bo1, bo2) => 
            {
                // Orders by Start, then by End, so RedactionHelper can treat the list as a queue
                // and only ever drop its head.
                int dif = bo1.Start - bo2.Start;
                if (dif == 0)
                    dif = bo1.End - bo2.End;
                return dif;
            });            
        }

        /// <summary>
        /// Gets the redacted text positions of the current page.
        /// </summary>
        public IEnumerable<TextPosition> GetPositions()
        {
            // The helper copies the sorted list, so each call to GetPositions starts from
            // character position zero with every redaction present.
            RedactionHelper redaction = new RedactionHelper(m_blackouts);
            LFSO80Lib.ILFText pageText = m_page.Text;
            // Word indexes are 1-based. CharPosition counts word text plus trailing delimiters,
            // because redaction offsets cover both.
            for (int w = 1; w <= pageText.WordCount; w++)
            {
                LFSO80Lib.ILFWord word = (LFSO80Lib.ILFWord)pageText.get_Word(w);

                string text = word.Text;
                string delims = word.TrailingDelimiters;
                LFSO80Lib.ILFRectangle rectangle = (LFSO80Lib.ILFRectangle)word.Dimensions;
                iTextSharp.text.Rectangle rect = new iTextSharp.text.Rectangle((float)rectangle.Left, (float)rectangle.Top, (float)rectangle.Right, (float)rectangle.Bottom);

                TextPosition textPosition;
                if (redaction.CurrentRedaction == null)
                {
                    // no redacations left, just return text normally
                    textPosition = new TextPosition(rect, text, delims);
                }
                else if (text.Length + delims.Length + redaction.CharPosition <= redaction.CurrentRedaction.Start)
                {
                    // word is an not redacated, no need to modify it or it's delimeters
                    redaction.AdvanceCharPosition(text.Length + delims.Length);
                    textPosition = new TextPosition(rect, text, delims);
                }
                else if (redaction.CharPosition >= redaction.CurrentRedaction.Start && redaction.CharPosition + text.Length - 1 <= redaction.CurrentRedaction.End)
                {
                    // word and delimeters are completely redacted, skip it
                    redaction.AdvanceCharPosition(text.Length + delims.Length);
                    continue;
                }
                else
                {
                    // one or the other or both are in range anywhere
                    var newWordSb = new StringBuilder();
                    // Partial overlap: each character is checked against the head redaction, which
                    // can change as the position moves past its End.
                    for (int i = 0; i < text.Length; i++)
                    {
                        var currentRedaction = redaction.CurrentRedaction;

                        // if we're not in a redaction or the current character isn't
                        if (currentRedaction == null || currentRedaction.Start > redaction.CharPosition || redaction.CharPosition > currentRedaction.End)
                            newWordSb.Append(text[i]);

                        redaction.AdvanceCharPosition(1);
                    }

                    var newWordDelimsSb = new StringBuilder();
                    for (int i = 0; i < delims.Length; i++)
                    {
                        var currentRedaction = redaction.CurrentRedaction;

                        // if we're not in a redaction or the current character isn't
                        if (currentRedaction == null || currentRedaction.Start > redaction.CharPosition || redaction.CharPosition > currentRedaction.End)
                            newWordSb.Append(delims[i]);

                        // Kept delimiter characters are appended to the word builder, so
                        // newWordDelimsSb stays empty on this path.
                        redaction.AdvanceCharPosition(1);
                    }
                    
                    textPosition = new TextPosition(rect, newWordSb.ToString(), newWordDelimsSb.ToString());
                }

                yield return textPosition;
            }
        }
    }

    /// <summary>
    /// Utility class for keeping track of redactions while keeping track of character position
    /// </summary>
    internal class RedactionHelper
    {
        private List<LFSO80Lib.ILFLinkedAnnotation> m_redactions; //locally this is the available blackouts to work with (not the same as TextRedacter.m_blackouts)
        private int m_charPosition;

        /// <summary>
        /// Creates a redaction helper using the provided redactions.
        /// </summary>
        /// <param name="redactions">The redactions to keep track of. These will be removed in order as necessary.</param>
        public RedactionHelper(List<LFSO80Lib.ILFLinkedAnnotation> redactions)
        {
            m_redactions = new List<LFSO80Lib.ILFLinkedAnnotation>(redactions);
        }

        public int CharPosition
        {
            get { return m_charPosition; }
        }

        /// <summary>
        /// Advances the character position ahead the specified number of characters
        /// </summary>
        /// <param name="charCount">Number of characters to advance</param>
        public void AdvanceCharPosition(int charCount)
        {
            m_charPosition += charCount;

            AdvanceRedactionIfBeyond(m_charPosition);
        }

        /// <summary>
        /// Gets the current redaction (first redaction in the stack)
        /// </summary>
        public LFSO80Lib.ILFLinkedAnnotation CurrentRedaction
        {
            get { return m_redactions.Count == 0 ? null : m_redactions[0]; }
        }

        /// <summary>
        /// Advances the current redaction if specified character position goes beyond the current redaction
        /// </summary>
        private void AdvanceRedactionIfBeyond(int charPosition)
        {
            // A redaction is dropped once the position passes its End, which is inclusive. Several
            // can be dropped at once when a long advance passes them all.
            while (CurrentRedaction != null && CurrentRedaction.End < charPosition)
                m_redactions.RemoveAt(0);
        }
    }

    /// <summary>
    /// Represents a redacted position in a textdb file
    /// </summary>
    internal class TextPosition
    {
        public iTextSharp.text.Rectangle Rect;
        public string Text;
        public string Delimeters;

        public TextPosition(iTextSharp.text.Rectangle rect, string text, string delims)
        {
            Rect = rect;
            Text = text;
            Delimeters = delims;
        }

        /// <summary>
        /// Constructs a text position from the provided word, using its dimensions, text and trailing delimeters.
        /// </summary>
        public TextPosition(LFSO80Lib.ILFWord word)
        {
            // Same conversion as in TextRedacter.GetPositions, but with no redaction applied.
            LFSO80Lib.ILFRectangle rect = (LFSO80Lib.ILFRectangle)word.Dimensions;

            this.Rect = new iTextSharp.text.Rectangle((float)rect.Left, (float)rect.Top, (float)rect.Right, (float)rect.Bottom);
            this.Text = word.Text;
            this.Delimeters = word.TrailingDelimiters;
        }

        public static IEnumerable<TextPosition> GetPositions(LFSO80Lib.ILFPage page)
        {
            LFSO80Lib.ILFText pageText = page.Text;
            for (int w = 1; w <= pageText.WordCount; w++)
            {
                LFSO80Lib.ILFWord word = (LFSO80Lib.ILFWord)pageText.get_Word(w);

                yield return new TextPosition(word);
            }
        }
    }
}
