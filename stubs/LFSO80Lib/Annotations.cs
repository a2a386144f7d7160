// A stand-in for the repository server's client library: annotations. Their properties are real
// properties, since PdfExporter80 reads and writes them by reflection.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;

namespace LFSO80Lib
{
    // Sticky notes, lines, attachments, stamps and bitmaps have no Opacity: PdfExporter80 writes CA
    // only for the types that have it, and reads a Text annotation without CA as a sticky note.
    public class LFAnnotation
    {
        public Annotation_Type Type { get; internal set; }
        public int ID { get; internal set; }
        public DateTime LastModified { get; internal set; } = DateTime.Now;
        public string Comment { get; set; }

        internal static LFAnnotation Create(Annotation_Type type)
        {
            LFAnnotation a;
            switch (type)
            {
                case Annotation_Type.Lf_Sticky_Note: a = new LFStickyNote(); break;
                case Annotation_Type.Lf_Attachment: a = new LFAttachmentAnnotation(); break;
                case Annotation_Type.Lf_Textbox: a = new LFTextboxAnnotation(); break;
                case Annotation_Type.Lf_Bitmap: a = new LFBitmapAnnotation(); break;
                case Annotation_Type.Lf_Line: a = new LFLineAnnotation(); break;
                case Annotation_Type.Lf_Rectangle: a = new LFRectangleAnnotation(); break;
                case Annotation_Type.Lf_Callout: a = new LFCalloutAnnotation(); break;
                case Annotation_Type.Lf_Stamp: a = new LFStampAnnotation(); break;
                case Annotation_Type.Lf_Vector:
                case Annotation_Type.ANNOTATION_TYPE_HIGHLIGHTED_VECTOR: a = new LFVectorAnnotation(); break;
                default: a = new LFLinkedAnnotation(); break;
            }
            a.Type = type;
            return a;
        }

        /// <summary>
        /// Sets each attribute of the element on the property of that name (an enum by member name,
        /// a byte array from the file of that name beside the repository's XML), and each child
        /// element on the object that Add&lt;name&gt;() gives, or else on the property of that name.
        /// </summary>
        internal static void Load(object target, XmlElement xel, string folder)
        {
            const BindingFlags flags = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;
            foreach (XmlAttribute xa in xel.Attributes)
            {
                PropertyInfo p = target.GetType().GetProperty(xa.Name, flags);
                if (p == null) continue;
                Type t = p.PropertyType;
                p.SetValue(target, t.IsEnum ? Enum.Parse(t, xa.Value)
                    : t == typeof(object) || t == typeof(byte[]) ? File.ReadAllBytes(Path.Combine(folder, xa.Value))
                    : Convert.ChangeType(xa.Value, t, CultureInfo.InvariantCulture));
            }
            foreach (XmlElement child in xel.ChildNodes.OfType<XmlElement>())
            {
                MethodInfo add = target.GetType().GetMethod("Add" + child.Name);
                object o = add != null ? add.Invoke(target, null) : target.GetType().GetProperty(child.Name).GetValue(target);
                if (o != null) Load(o, child, folder);
            }
        }
    }

    public interface ILFLinkedAnnotation
    {
        string Comment { get; }
        int Start { get; }
        int End { get; }
        int RectangleCount { get; }
        object get_Rectangle(int index);
        object AddRectangle();
    }

    /// <summary>Highlights, redactions, strikeouts, underlines and burst markers: rectangles, 1-based, and a text range.</summary>
    public class LFLinkedAnnotation : LFAnnotation, ILFLinkedAnnotation
    {
        public short Opacity { get; set; } = 100;
        private readonly List<LFRectangle> m_rects = new List<LFRectangle>();
        public uint Color { get; set; }
        public int Start { get; set; }
        public int End { get; set; }
        public int RectangleCount { get { return m_rects.Count; } }

        public object get_Rectangle(int index)
        {
            return m_rects[index - 1];
        }

        public object AddRectangle()
        {
            m_rects.Add(new LFRectangle());
            return m_rects[m_rects.Count - 1];
        }
    }

    public interface ILFStickyNote
    {
        ILFPoint Position { get; }
        string CreatorName { get; }
        string Text { get; }
    }

    public class LFStickyNote : LFAnnotation, ILFStickyNote
    {
        public uint Color { get; set; }
        public ILFPoint Position { get; } = new LFPoint();
        public string CreatorName { get; set; }
        public string Text { get; set; }
    }

    public interface ILFAttachmentAnnotation
    {
        string Comment { get; }
        ILFPoint Position { get; }
        string Filename { get; set; }
        object ReadStream { get; }
        object WriteStream { get; }
    }

    public class LFAttachmentAnnotation : LFAnnotation, ILFAttachmentAnnotation
    {
        internal byte[] Content { get; set; }
        public ILFPoint Position { get; } = new LFPoint();
        public string Filename { get; set; }
        public string MimeType { get; set; }
        public object ReadStream { get { return new LFAttachmentReadStream(Content); } }
        public object WriteStream { get { return new LFWriteStream(b => Content = b); } }
    }

    public interface ILFTextboxAnnotation
    {
        ILFRectangle Rectangle { get; }
    }

    public class LFTextboxAnnotation : LFAnnotation, ILFTextboxAnnotation
    {
        public short Opacity { get; set; } = 100;
        public ILFRectangle Rectangle { get; } = new LFRectangle();
        public short Thickness { get; set; }
        public Line_Style LineStyle { get; set; }
        public uint LineColor { get; set; }
        public uint FillColor { get; set; }
        public int TextSize { get; set; }
        public string Text { get; set; }
    }

    public interface ILFCalloutAnnotation
    {
        ILFRectangle Rectangle { get; }
    }

    public class LFCalloutAnnotation : LFTextboxAnnotation, ILFCalloutAnnotation
    {
        public Line_Ending FocusStyle { get; set; }
        public ILFPoint FocusPosition { get; } = new LFPoint();
    }

    public interface ILFBitmapAnnotation
    {
        string Comment { get; }
        ILFRectangle Rectangle { get; }
        object Bitmap { get; set; }
    }

    public class LFBitmapAnnotation : LFAnnotation, ILFBitmapAnnotation
    {
        public ILFRectangle Rectangle { get; } = new LFRectangle();
        public object Bitmap { get; set; }
    }

    public interface ILFStampAnnotation
    {
        string Comment { get; }
        ILFRectangle Rectangle { get; }
        Rotation_Amount Rotation { get; }
        uint Color { get; set; }
        object Data { get; set; }
    }

    public class LFStampAnnotation : LFAnnotation, ILFStampAnnotation
    {
        public ILFRectangle Rectangle { get; } = new LFRectangle();
        public Rotation_Amount Rotation { get; set; }
        public uint Color { get; set; }
        public object Data { get; set; }
    }

    public interface ILFLineAnnotation
    {
        string Comment { get; }
        ILFPoint BeginPosition { get; }
        ILFPoint EndPosition { get; }
    }

    public class LFLineAnnotation : LFAnnotation, ILFLineAnnotation
    {
        public uint Color { get; set; }
        public short Thickness { get; set; }
        public Line_Style LineStyle { get; set; }
        public ILFPoint BeginPosition { get; } = new LFPoint();
        public ILFPoint EndPosition { get; } = new LFPoint();
        public Line_Ending BeginStyle { get; set; }
        public Line_Ending EndStyle { get; set; }
    }

    public interface ILFRectangleAnnotation
    {
        string Comment { get; }
        ILFRectangle Rectangle { get; }
        Box_Style BoxStyle { get; }
    }

    public class LFRectangleAnnotation : LFAnnotation, ILFRectangleAnnotation
    {
        public short Opacity { get; set; } = 100;
        public ILFRectangle Rectangle { get; } = new LFRectangle();
        public short Thickness { get; set; }
        public Line_Style LineStyle { get; set; }
        public Box_Style BoxStyle { get; set; }
        public uint LineColor { get; set; }
        public uint FillColor { get; set; }
    }

    public interface ILFVectorAnnotation : IEnumerable
    {
        object AddPoint();
        void AddBreak();
    }

    /// <summary>Enumerates its points; a null between two points breaks the stroke.</summary>
    public class LFVectorAnnotation : LFAnnotation, ILFVectorAnnotation
    {
        public short Opacity { get; set; } = 100;
        private readonly List<LFPoint> m_points = new List<LFPoint>();
        public uint Color { get; set; }
        public short Thickness { get; set; }
        public Line_Style LineStyle { get; set; }

        public object AddPoint()
        {
            m_points.Add(new LFPoint());
            return m_points[m_points.Count - 1];
        }

        public void AddBreak()
        {
            m_points.Add(null);
        }

        public IEnumerator GetEnumerator()
        {
            return m_points.GetEnumerator();
        }
    }
}
