using iTextSharp.text.pdf;
using PdfExporter80.Util;
using iTextSharp.text;

namespace PdfExporter80
{
	/// <summary>
	/// Holds a forward matrix and its inverse so that points can be converted between scanned-image
	/// pixels and PDF points in both directions.
	/// </summary>
	class Transformation
	{
		private System.Drawing.Drawing2D.Matrix m_toPdf;
		private System.Drawing.Drawing2D.Matrix m_fromPdf;
		
		public Transformation(Image img, LFSO80Lib.Rotation_Amount rotation)
		{
			/*
			 www.adobe.com /devnet/acrobat/pdfs/pdf_reference_1-7.pdf
			 300dpi -> 1 inch = 72 points
			 
			 
			 Native:       Matrix to PDF   Rot to PDF:    Stretch to PDF  Fit To PDF
			 --0---        [a b c d e f]	rot   0 rh      [rw 0 0 rh 0 0]
			 |   |	   a 0  72/300	    1 0 0
			 |   |      b 0	0	    0 1 0			x: rw - 1..72
			 --90--		c -h 0              0 -1 0			y: rh - 1..72
			 
			  90 rot 90 rw    [0  -1 1  0 0 rh]
			 |   |	    0 1h  1  0 0 			x: 0 	  .. -rw
			 |   |	    -1 0  0  1 0 0			y: rh - 1 .. 0
			  0


			 
			*/
			// x_bitmap = x_pdf*a + y_pdf*c + e;
			// y_bitmap = x_pdf*b + y_pdf*d + f;
			// Comvert a point in image to a point in pdf
			// Back conversion is obvious...
			
			const float pdf_dpi = Pdf.PDF_UNITS;

			// For 0 and 180 degrees the sx scale uses DpiX. For 90 and 270, xDpi and yDpi swap
			// their sources, and so do src_w and src_h.
			float xDpi;
			switch(rotation)
			{
				case LFSO80Lib.Rotation_Amount.Rotation_0:
				case LFSO80Lib.Rotation_Amount.Rotation_180:
					xDpi = img.DpiX;
					break;
				default:
					xDpi = img.DpiY;
					break;
			}
			
			// At 300 dpi, sx = 72 / 300 = 0.24, so 3300 pixels become 792 points.
			float sx = pdf_dpi/xDpi;
			
			float yDpi;
			
			switch(rotation)
			{
				case LFSO80Lib.Rotation_Amount.Rotation_0:
				case LFSO80Lib.Rotation_Amount.Rotation_180:
					yDpi = img.DpiY;
					break;
				default:
					yDpi = img.DpiX;
					break;
			}


			float sy = pdf_dpi/yDpi;
			
			float src_w;
			
			switch(rotation)
			{
				case LFSO80Lib.Rotation_Amount.Rotation_0:
				case LFSO80Lib.Rotation_Amount.Rotation_180:
					src_w = img.Width;
					break;
				default:
					src_w = img.Height;
					break;
			}

			float src_h;

			switch(rotation)
			{
				case LFSO80Lib.Rotation_Amount.Rotation_0:
				case LFSO80Lib.Rotation_Amount.Rotation_180:
					src_h = img.Height;
					break;
				default:
					src_h = img.Width;
					break;
			}
	
			// Flips y from a top-down image to the bottom-up PDF axis. With src_h = 3300 and
			// rotation 0, pixel (0, 0) becomes (0, 3300), then after scaling at 300 dpi it becomes
			// (0, 792).
			System.Drawing.Drawing2D.Matrix s_y0 = new System.Drawing.Drawing2D.Matrix (1,  0, 0, -1,   0, src_h);
			System.Drawing.Drawing2D.Matrix rot = new System.Drawing.Drawing2D.Matrix(1, 0, 0, 1, 0, 0);

			System.Drawing.Drawing2D.Matrix t = new System.Drawing.Drawing2D.Matrix(1,  0, 0, 1,   0, 0);
			System.Drawing.Drawing2D.Matrix s = new System.Drawing.Drawing2D.Matrix(1,  0,  0,  1, 0,  0);

			switch(rotation)
			{
				case LFSO80Lib.Rotation_Amount.Rotation_0:
					rot = new System.Drawing.Drawing2D.Matrix(1,  0, 0, 1,   0, 0);
					t = new System.Drawing.Drawing2D.Matrix(1,  0, 0, 1,   0, 0);
					s = new System.Drawing.Drawing2D.Matrix(sx,    0,   0,  sy,     0,   0);
					break;
				case LFSO80Lib.Rotation_Amount.Rotation_90:
					rot = new System.Drawing.Drawing2D.Matrix(0,  -1, 1, 0,   0, 0);
					// Shifts the rotated points back into positive coordinates.
					t = new System.Drawing.Drawing2D.Matrix(1,  0, 0, 1,   0, src_w);
					// The scale factors are swapped here because the axes have been turned by 90
					// degrees.
					s = new System.Drawing.Drawing2D.Matrix(sy,    0,   0,  sx,    0,   0);
					break;
				case LFSO80Lib.Rotation_Amount.Rotation_180:
					rot = new System.Drawing.Drawing2D.Matrix(-1,  0, 0, -1,   0, 0);
					t = new System.Drawing.Drawing2D.Matrix(1,  0, 0, 1,   src_w, src_h);
					s = new System.Drawing.Drawing2D.Matrix(sx,    0,   0,  sy,     0,   0);
					break;
				case LFSO80Lib.Rotation_Amount.Rotation_270:
					rot = new System.Drawing.Drawing2D.Matrix(0,  1, -1, 0,   0, 0);
					t = new System.Drawing.Drawing2D.Matrix(1,  0, 0, 1,   src_h, 0);
					s = new System.Drawing.Drawing2D.Matrix(sy,    0,   0,  sx,    0,   0);
					break;
			}

			// Append applies the steps in this order: flip, rotate, translate, then scale.
			// Changing the order changes the result.
			m_toPdf = s_y0.Clone();
			
			m_toPdf.Multiply(rot, System.Drawing.Drawing2D.MatrixOrder.Append);
			m_toPdf.Multiply(t, System.Drawing.Drawing2D.MatrixOrder.Append);
			m_toPdf.Multiply(s, System.Drawing.Drawing2D.MatrixOrder.Append);
			
			m_fromPdf = m_toPdf.Clone();
			
			// The inverse is taken once here, so TransformFromPdf can reverse TransformToPdf.
			m_fromPdf.Invert();
		}

		/// <summary>
		/// Point holds integers, so each result is rounded, and a round trip can be off by one
		/// unit.
		/// </summary>
		public System.Drawing.Point TransformToPdf(System.Drawing.Point p)
		{
			System.Drawing.Point[] pf = new System.Drawing.Point[1] { p };
			
			m_toPdf.TransformPoints(pf);
			
			return pf[0];
		}

		public System.Drawing.Point TransformFromPdf(System.Drawing.Point p)
		{
			System.Drawing.Point[] pf = new System.Drawing.Point[1] { p };

			m_fromPdf.TransformPoints(pf);

			return pf[0];
		}
	}
}
