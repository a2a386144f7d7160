/*
 * Gives typed access to a late-bound annotation object by calling its properties by name through
 * reflection. Each getter and setter passes a fixed member name to GetProperty or SetProperty,
 * which call Type.InvokeMember on the object's runtime type. Nothing is cached, so every access
 * reaches the wrapped object. Results are cast to the requested type, so a member that returns a
 * different type makes the cast throw.
 */
using System;

namespace PdfExporter80.Util
{
	class LfAnnotationWrapper
	{
		private object m_obj;
		/// <summary>
		/// The runtime type is taken once in the constructor and reused for every InvokeMember
		/// call.
		/// </summary>
		private Type m_type;

		public LfAnnotationWrapper(object obj)
		{
			m_obj = obj;
			// A null object throws here at GetType, so a constructed wrapper always has a target.
			m_type = obj.GetType();
		}

		public UInt32 Color
		{
			get { return GetProperty<UInt32>("Color"); }
			set { SetProperty<UInt32>("Color", value); }
		}


		public UInt32 LineColor
		{
			get { return GetProperty<UInt32>("LineColor"); }
			set { SetProperty<UInt32>("LineColor", value); }
		}

		public UInt32 FillColor
		{
			get { return GetProperty<UInt32>("FillColor"); }
			set { SetProperty<UInt32>("FillColor", value); }
		}

		public string Text
		{
			get { return GetProperty<string>("Text"); }
			set { SetProperty<string>("Text", value); }
		}

		public LFSO80Lib.Line_Ending BeginStyle
		{
			get { return GetProperty<LFSO80Lib.Line_Ending>("BeginStyle"); }
			set { SetProperty<LFSO80Lib.Line_Ending>("BeginStyle", value); }
		}

		public LFSO80Lib.Line_Ending EndStyle
		{
			get { return GetProperty<LFSO80Lib.Line_Ending>("EndStyle"); }
			set { SetProperty<LFSO80Lib.Line_Ending>("EndStyle", value); }
		}

		public LFSO80Lib.Box_Style BoxStyle
		{
			get { return GetProperty<LFSO80Lib.Box_Style>("BoxStyle"); }
			set { SetProperty<LFSO80Lib.Box_Style>("BoxStyle", value); }
		}

		public string MimeType
		{
			get { return GetProperty<string>("MimeType"); }
			set { SetProperty<string>("MimeType", value); }
		}

		public string Filename
		{
			get { return GetProperty<string>("Filename"); }
			set { SetProperty<string>("Filename", value); }
		}

		public LFSO80Lib.ILFPoint Position
		{
			get { return GetProperty<LFSO80Lib.ILFPoint>("Position"); }
		}

		public LFSO80Lib.ILFRectangle Rectangle
		{
			get { return GetProperty<LFSO80Lib.ILFRectangle>("Rectangle"); }
		}

		public LFSO80Lib.ILFPoint FocusPosition
		{
			get { return GetProperty<LFSO80Lib.ILFPoint>("FocusPosition"); }
		}

		public DateTime LastModified
		{
			get { return GetProperty<DateTime>("LastModified"); }
		}

		public int TextSize
		{
			get { return GetProperty<int>("TextSize"); }
			set { SetProperty<int>("TextSize", value); }
		}

		public string Comment
		{
			get { return GetProperty<string>("Comment"); }
			set { SetProperty<string>("Comment", value); }
		}

		public bool Protected
		{
			get { return GetProperty<bool>("Protected"); }
			set { SetProperty<bool>("Protected", value); }
		}

		public byte[] Bitmap
		{
			get { return GetProperty<byte[]>("Bitmap"); }
			set { SetProperty<byte[]>("Bitmap", value); }
		}

		public LFSO80Lib.Line_Style LineStyle
		{
			get { return GetProperty<LFSO80Lib.Line_Style>("LineStyle"); }
			set { SetProperty<LFSO80Lib.Line_Style>("LineStyle", value); }
		}

		public float Opacity
		{
			// Opacity is held as a whole percentage. The getter reads it as Int16 and divides by
			// 100, and the setter multiplies by 100 and rounds, so 0.456 is stored as 46 and read
			// back as 0.46.
			get { return GetProperty<Int16>("Opacity") / 100.0f;}
			set { SetProperty<int>("Opacity", (int)Math.Round(value * 100)); }
		}

		public int ID
		{
			get { return GetProperty<int>("ID");  }
		}

		public Int16 Thickness
		{
			get { return GetProperty<Int16>("Thickness"); }
			set { SetProperty<Int16>("Thickness", value); }
		}

		public LFSO80Lib.Line_Ending FocusStyle
		{
			get { return GetProperty<LFSO80Lib.Line_Ending>("FocusStyle"); }
			set { SetProperty<LFSO80Lib.Line_Ending>("FocusStyle", value); }
		}

		public LFSO80Lib.Annotation_Type AnnotationType
		{
			// Reads the member named Type, not AnnotationType.
			get { return GetProperty<LFSO80Lib.Annotation_Type>("Type"); }
		}

		protected T GetProperty<T>(string propName)
		{
			// The boxed result is cast straight to T, and unboxing a value type needs the exact
			// type, so an Int16 member read as int throws InvalidCastException.
			return (T) m_type.InvokeMember(propName, System.Reflection.BindingFlags.GetProperty, null, m_obj, new object[0]);
		}

		protected void SetProperty<T>(string propName, T val)
		{
			m_type.InvokeMember(propName, System.Reflection.BindingFlags.SetProperty, null, m_obj,
				new object[] { val });
		}
	}
}
