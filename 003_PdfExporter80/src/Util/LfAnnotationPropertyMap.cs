/*
 * Copies annotation properties both ways between an iTextSharp annotation dictionary and an
 * annotation object reached through LfAnnotationWrapper. LfToPdf reads the wrapper and writes PDF
 * keys such as C, IC, Border, BE, DA, LE and CL, and PdfToLf reads those keys back into wrapper
 * properties. Both methods turn the annotation type into a single MyType bit and test it against
 * groups of types to decide which keys apply. The private helpers hold the shared encodings for
 * colours, dash patterns, line endings and border width, so that what one direction writes the
 * other can decode. Both directions rely on the order of entries in the Border array.
 */
using System;
using iTextSharp.text.pdf;
using LFSO80Lib;
using iTextSharp.text;

namespace PdfExporter80.Util
{
	/// <summary>
	/// Holds one dictionary and one wrapper for its lifetime, and each call to LfToPdf or PdfToLf
	/// changes one side from the other.
	/// </summary>
	class LfAnnotationPropertyMap
	{
		/// <summary>
		/// Non-standard dictionary key that LfToPdf fills with the wrapper's ID as a number;
		/// PdfToLf does not read it.
		/// </summary>
		public const string LFAnnotationIdPdfName = "LFAnnotationID";
		
		private PdfDictionary m_annotDict;
		private LfAnnotationWrapper m_wrapper;
		/// <summary>
		/// Line-ending names shared by both GetEndingStyle overloads, so a Line_Ending value and
		/// its PDF name map back to each other; Circle and Square reuse iTextSharp's predefined
		/// names.
		/// </summary>
		private static PdfName Diamond    = new PdfName("Diamond");
		private static PdfName OpenArrow  = new PdfName("OpenArrow");
		private static PdfName ClosedArrow = new PdfName("ClosedArrow");
		private static PdfName Butt       = new PdfName("Butt");
		private static PdfName Circle     = PdfName.Circle;
		private static PdfName Square     = PdfName.Square;
		private static PdfName OpenReversed = new PdfName("ROpenArrow");
		private static PdfName Slash      = new PdfName("Slash");

		public LfAnnotationPropertyMap(PdfDictionary annotDict, LfAnnotationWrapper wrapper)
		{
			m_annotDict = annotDict;
			m_wrapper = wrapper;
		}

		/// <summary>
		/// Wraps the raw annotation object so that every later read and write goes through
		/// reflection.
		/// </summary>
		public LfAnnotationPropertyMap(PdfDictionary annotDict, object lfannot)
			: this(annotDict, new LfAnnotationWrapper(lfannot))
		{
		}

		/// <summary>
		/// PDFの使用する非標準プロパティと共通のプロパティを、単純変換します。
		/// </summary>
		/// <param name="coords"></param>
		public void LfToPdf(LfCoordinates coords)
		{
			// Turns the type number into a one-bit flag so the group tests below can use a bitwise
			// AND; type number 13, for example, gives 1 << 13, which is RECTANGLE.
			MyType lfAnnotType = (MyType)(1 << (int)m_wrapper.AnnotationType);

			//変更日
			m_annotDict.Put(PdfName.M, new PdfDate(m_wrapper.LastModified));


			//色
			if ((lfAnnotType & (MyType.STRIKEOUT | MyType.UNDERLINE)) != 0)
			{
				// Strikeout and underline get only a stroke colour, while the next group also gets
				// the same colour as the interior colour IC.
				m_annotDict.Put(PdfName.C, ColorToFloat(m_wrapper.Color));
			}
			else if ((lfAnnotType & 
				(MyType.HIGHLIGHT | MyType.BLACKOUT | MyType.STICKYNOTE | MyType.LINE | MyType.POLYGON | MyType.FREEHAND)) != 0)
			{
				m_annotDict.Put(PdfName.C, ColorToFloat(m_wrapper.Color));
				m_annotDict.Put(new PdfName("IC"), ColorToFloat(m_wrapper.Color));
			}

			// Creates the Border array with zero corner radii. The width and dash steps below
			// append to this array, so they must run after it, and every type they handle must be
			// covered here or in the rectangle branch, or their Get(Border) returns null.
			if ((lfAnnotType & (MyType.TEXTBOX | MyType.LINE | MyType.POLYGON | MyType.CALLOUT | MyType.FREEHAND)) != 0)
			{
				PdfArray borderArray = new PdfArray();
				borderArray.Add(new PdfNumber(0));	// HorizontalCornerRadius
				borderArray.Add(new PdfNumber(0));	// VerticalCornerRadius
				m_annotDict.Put(PdfName.Border, borderArray);
			}
			else if (lfAnnotType == MyType.RECTANGLE)
			{
				PdfArray borderArray = new PdfArray();
				Box_Style boxStyle = m_wrapper.BoxStyle;

				if (boxStyle == Box_Style.Box_Rounded)
				{
					// PdfToLf restores Box_Rounded only from a non-zero horizontal radius, so any
					// non-zero value here would round-trip.
					borderArray.Add(new PdfNumber(10));	// HorizontalCornerRadius
					borderArray.Add(new PdfNumber(10));	// VerticalCornerRadius
				}
				else
				{
					borderArray.Add(new PdfNumber(0));	// HorizontalCornerRadius
					borderArray.Add(new PdfNumber(0));	// VerticalCornerRadius
				}

				m_annotDict.Put(PdfName.Border, borderArray);
			}

			//不透明度
			try
			{
				//階調弁のアノテーションではget_Opacityが失敗するので
				m_annotDict.Put(PdfName.CA, new PdfNumber(m_wrapper.Opacity));
			}
			catch (Exception e)
			{
				// The exception is discarded, so when the opacity read fails no CA key is written
				// and the export carries on.
				e.ToString();
			}

			//線幅
			if ((lfAnnotType & (MyType.TEXTBOX | MyType.LINE | MyType.RECTANGLE | MyType.POLYGON | MyType.CALLOUT | MyType.FREEHAND)) != 0)
			{
				// Border entry 2 is the width, the LF thickness times ThicknessConversion; a
				// thickness of 8 becomes 2.0.
				PdfArray borderArray = (PdfArray)m_annotDict.Get(PdfName.Border);
				borderArray.Add(new PdfNumber(m_wrapper.Thickness * ThicknessConversion));
			}

			//線種
			if ((lfAnnotType & (MyType.TEXTBOX | MyType.LINE | MyType.RECTANGLE | MyType.POLYGON | MyType.CALLOUT | MyType.FREEHAND)) != 0)
			{
				// Any dash array becomes Border entry 3, which is where PdfToLf looks for it.
				LFSO80Lib.Line_Style lineStyle = m_wrapper.LineStyle;
				
				PdfArray borderArray = (PdfArray)m_annotDict.Get(PdfName.Border);
				PdfArray dashArray = GetDashArray(lineStyle);
				if (dashArray != null)
				{
					borderArray.Add(dashArray);
				}
				// Cloud styles get no dash array from GetDashArray. They get a border-effect
				// dictionary instead, with style C and intensity 0 for Cloud or 1 for CloudDashed,
				// and PdfToLf uses the intensity to tell the two apart.
				if (lineStyle == LFSO80Lib.Line_Style.Line_Style_Cloud || 
					lineStyle == LFSO80Lib.Line_Style.Line_Style_CloudDashed)
				{
					PdfDictionary beDict = new PdfDictionary();
					beDict.Put(PdfName.S, PdfName.C);
					beDict.Put(PdfName.I, new PdfNumber(lineStyle == LFSO80Lib.Line_Style.Line_Style_Cloud ? 0 : 1));
					m_annotDict.Put(new PdfName("BE"), beDict);
				}
			}

			//四角
			if (lfAnnotType == MyType.RECTANGLE)
			{
				// Rectangles keep the line colour in C and the fill colour in IC, and PdfToLf
				// reads them back in that layout.
				m_annotDict.Put(PdfName.C, ColorToFloat(m_wrapper.LineColor));
				m_annotDict.Put(new PdfName("IC"), ColorToFloat(m_wrapper.FillColor));
			}

			//吹き出しと文字列
			else if (lfAnnotType == MyType.CALLOUT || lfAnnotType == MyType.TEXTBOX)
			{
				// DA carries the line colour as the three rg operands from ColorToFloat, plus the
				// text size in the Tf operator. PdfToLf finds the three tokens before "rg" to
				// recover the line colour, so the colour must stay directly before rg.
				PdfArray lineColor = ColorToFloat(m_wrapper.LineColor);
				PdfString ds = new PdfString(string.Format("{0} {1} {2} rg /helv {3} Tf", 
					lineColor.ArrayList[0], lineColor.ArrayList[1],	lineColor.ArrayList[2], m_wrapper.TextSize));
				m_annotDict.Put(PdfName.Da, ds);
				ds = new PdfString(string.Format("font: Helvetica,sans-serif {0}pt; text-align:left; color:#000000", m_wrapper.TextSize));
				m_annotDict.Put(PdfName.Ds, ds);

				// For these types C holds the fill colour, the reverse of the rectangle layout.
				m_annotDict.Put(PdfName.C, ColorToFloat(m_wrapper.FillColor));
			}

			//付箋
			//吹き出し
			//文字列
			if ((lfAnnotType == MyType.STICKYNOTE) ||
			    (lfAnnotType == MyType.CALLOUT) ||
				(lfAnnotType == MyType.TEXTBOX))
			{
				m_annotDict.Put(PdfName.Contents, new PdfString(m_wrapper.Text));
			}

			//直線
			if (lfAnnotType == MyType.LINE)
			{
				// A line's LE is a two-name array, begin then end, and PdfToLf reads entries 0 and
				// 1 in that order.
				PdfArray leaderArray = new PdfArray();
				leaderArray.Add(GetEndingStyle(m_wrapper.BeginStyle));
				leaderArray.Add(GetEndingStyle(m_wrapper.EndStyle));
				m_annotDict.Put(new PdfName("LE"), leaderArray);
			}

			//吹き出し
			if (lfAnnotType == MyType.CALLOUT)
			{
				// A callout's LE is a single name for the focus end, not an array.
				m_annotDict.Put(new PdfName("LE"), GetEndingStyle(m_wrapper.FocusStyle));
			}

			//吹き出し
			if (lfAnnotType == MyType.CALLOUT)
			{
				// The focus point and the box are both converted to PDF space before the
				// connection point is chosen, so the distances are compared in one coordinate
				// system.
				System.Drawing.Point focusPoint = coords.TransformToPdf(m_wrapper.FocusPosition);
				Rectangle boundary = coords.TransformToPdf(m_wrapper.Rectangle);

				System.Drawing.Point boundaryPoint = FindFocusConnectionPoint(boundary, focusPoint);
				PdfArray calloutArray = new PdfArray();
				calloutArray.Add(new PdfNumber(focusPoint.X));
				calloutArray.Add(new PdfNumber(focusPoint.Y));
				calloutArray.Add(new PdfNumber(boundaryPoint.X));
				calloutArray.Add(new PdfNumber(boundaryPoint.Y));
				// CL holds focus X and Y, then connection X and Y.
				m_annotDict.Put(new PdfName("CL"), calloutArray);
			}

			//添付
			if (lfAnnotType == MyType.ATTACHMENT)
			{
				m_annotDict.Put(new PdfName("MimeType"), new PdfString(m_wrapper.MimeType));
			}

			//注釈Idは単純に、LFAnnotationIDのプロパティに保存する
			m_annotDict.Put(new PdfName(LfAnnotationPropertyMap.LFAnnotationIdPdfName), new PdfNumber(m_wrapper.ID));
		}

		/// <summary>
		/// Manhattan distance |dx| + |dy| in whole units, used only to rank candidates.
		/// </summary>
		private static int Distance(System.Drawing.Point p1, System.Drawing.Point p2)
		{
			return Math.Abs(p1.X - p2.X) + Math.Abs(p1.Y - p2.Y);
		}

		/// <summary>
		/// 焦点とPDF注釈の矩形から、焦点と最も近くPDF注釈の矩形上の点を割り出す。
		/// 単純に頂点と辺の中点上に焦点があるかどうかを計算。
		/// </summary>
		/// <param name="rect"></param>
		/// <param name="focusPosition"></param>
		/// <returns></returns>
		private static System.Drawing.Point FindFocusConnectionPoint(Rectangle rect, System.Drawing.Point focusPosition)
		{
			// The eight candidates are the four corners, then the four edge midpoints. The
			// midpoints cast the sum to int before halving, so Left 0 and Right 101 give X 50.
			System.Drawing.Point[] CandidatePoints 
				= new System.Drawing.Point[] {
					//頂点
					new System.Drawing.Point((int)rect.Left,	(int)rect.Top),
					new System.Drawing.Point((int)rect.Right,	(int)rect.Top),
					new System.Drawing.Point((int)rect.Left,	(int)rect.Bottom),
					new System.Drawing.Point((int)rect.Right,	(int)rect.Bottom),
					//辺の中点
					new System.Drawing.Point((int)(rect.Left + rect.Right) / 2,	(int)rect.Top),
					new System.Drawing.Point((int)(rect.Left + rect.Right) / 2,	(int)rect.Bottom),
					new System.Drawing.Point((int) rect.Left,					(int)(rect.Top + rect.Bottom) / 2),
					new System.Drawing.Point((int) rect.Right,					(int)(rect.Top + rect.Bottom) / 2),
				};
				
			// Ties keep the earlier candidate because the test is strict. For a box with Left 0,
			// Right 100, Bottom 0 and Top 50 and a focus at (150, 25), the right corners score 75,
			// and the right midpoint (100, 25) scores 50 and wins.
			int IndexOfNearestPoint = 0;
			int minDistance = Distance(CandidatePoints[0], focusPosition);
			for (int i = 1; i < CandidatePoints.Length; i++)
			{
				int distance = Distance(CandidatePoints[i], focusPosition);
				if (distance < minDistance)
				{
					minDistance = distance;
					IndexOfNearestPoint = i;
				}
			}
			
			return CandidatePoints[IndexOfNearestPoint];
		}

		/// <summary>
		/// PDFの使用する非標準プロパティと共通のプロパティを、単純変換します。
		/// </summary>
		/// <param name="coords"></param>
		public void PdfToLf(LfCoordinates coords)
		{
			// Same type-to-flag conversion as LfToPdf, so both directions test the same groups.
			MyType lfAnnotType = (MyType) (1 << (int) m_wrapper.AnnotationType);

			/******** 色 ********/
			if ((lfAnnotType & (MyType.HIGHLIGHT | MyType.BLACKOUT | MyType.STRIKEOUT | MyType.UNDERLINE | MyType.STICKYNOTE | MyType.LINE | MyType.POLYGON | MyType.FREEHAND)) != 0)
			{
				// A missing C gives a null array, which FloatToColor turns into colour 0.
				PdfArray colorArray = (PdfArray)m_annotDict.Get(PdfName.C);
				uint color = FloatToColor(colorArray);
				m_wrapper.Color = color;
			}

			/******** 線種 ********/
			if ((lfAnnotType & (MyType.TEXTBOX | MyType.LINE | MyType.RECTANGLE | MyType.POLYGON | MyType.CALLOUT | MyType.FREEHAND)) != 0)
			{
				//既定を指定、Borderプロパティから線種を指定できれば指定
				LFSO80Lib.Line_Style lineStyle = LFSO80Lib.Line_Style.Line_Style_Solid;
				// A dictionary with neither BE nor Border keeps the Solid default.
				PdfArray borderArray = (PdfArray)m_annotDict.Get(PdfName.Border);
				// BE takes priority over Border, so a cloud effect decides the style whatever dash
				// array is present.
				PdfDictionary beDict = (PdfDictionary)m_annotDict.Get(new PdfName("BE"));
				if (beDict != null)
				{
					// Intensity 1 means CloudDashed and any other value means Cloud, matching the
					// 0 and 1 written by LfToPdf.
					int beIntent = ((PdfNumber)beDict.Get(PdfName.I)).IntValue;
					if (beIntent == 1)
					{
						lineStyle = LFSO80Lib.Line_Style.Line_Style_CloudDashed;
					}
					else
					{
						lineStyle = LFSO80Lib.Line_Style.Line_Style_Cloud;
					}
				}
				else if (borderArray == null || borderArray.ArrayList.Count <= 3)
				{
					// Three or fewer Border entries mean radii and width only, with no dash array.
					lineStyle = LFSO80Lib.Line_Style.Line_Style_Solid;
				}
				else
				{
					// Entry 3 is taken to be the dash array LfToPdf writes, and its first number
					// is the style index.
					PdfArray dashArray = (PdfArray)borderArray.ArrayList[3];
					lineStyle = LFSO80Lib.Line_Style.Line_Style_Dash;

					int dashPattern = ((PdfNumber)dashArray.ArrayList[0]).IntValue;
					// Values 1 to 6 index this table in GetDashArray's order, so [3 3] gives
					// DashDotDot; any other value leaves Dash.
					if (dashPattern > 0 && dashPattern <= 6)
					{
						lineStyle = (new LFSO80Lib.Line_Style[]
							{
								LFSO80Lib.Line_Style.Line_Style_Dash,
								LFSO80Lib.Line_Style.Line_Style_DashDot,
								LFSO80Lib.Line_Style.Line_Style_DashDotDot,
								LFSO80Lib.Line_Style.Line_Style_Dot,
								LFSO80Lib.Line_Style.Line_Style_DotDot,
								LFSO80Lib.Line_Style.Line_Style_Small_Dot
							})[dashPattern - 1];

					}
				}
				m_wrapper.LineStyle = lineStyle;
			}

			/******** 不透明度 ********/

			try	//階調弁・直線では失敗するので…
			{
				// A missing CA makes Get return null and the FloatValue access throw, and the
				// catch then leaves the wrapper's opacity as it was.
				m_wrapper.Opacity = ((PdfNumber)m_annotDict.Get(PdfName.CA)).FloatValue;
			}
			catch (Exception e)
			{
				e.ToString();
			}

			/******** 線幅 ********/
			if ((lfAnnotType & (MyType.TEXTBOX | MyType.LINE | MyType.RECTANGLE | MyType.POLYGON | MyType.CALLOUT | MyType.FREEHAND)) != 0 && m_annotDict.Get(PdfName.Border) != null)
			{
				PdfArray borderArray = (PdfArray)m_annotDict.Get(PdfName.Border);
				// This reverses the width scaling and truncates to a whole number. A width of 2.1,
				// for example, becomes 8. Without a Border the thickness is left as it is.
				int thickness = (int)(((PdfNumber)borderArray.ArrayList[2]).FloatValue / ThicknessConversion);
				m_wrapper.Thickness = (Int16)thickness;
			}
			
			/******** 色 ********/
			if (lfAnnotType == MyType.RECTANGLE || lfAnnotType == MyType.TEXTBOX || lfAnnotType == MyType.CALLOUT)
			{
				// As LfToPdf writes them: a rectangle's line colour is C and its fill IC; a text box's
				// or callout's fill is C and its line colour the rg operands of DA. Without IC or DA
				// both colours come from C.
				uint color = FloatToColor((PdfArray)m_annotDict.Get(PdfName.C));
				m_wrapper.LineColor = color;
				m_wrapper.FillColor = color;
				if (lfAnnotType == MyType.RECTANGLE && m_annotDict.Get(new PdfName("IC")) != null)
				{
					m_wrapper.FillColor = FloatToColor((PdfArray)m_annotDict.Get(new PdfName("IC")));
				}
				else if (lfAnnotType != MyType.RECTANGLE && m_annotDict.Get(PdfName.Da) != null)
				{
					// DA is split on single spaces, and the three tokens before "rg" are parsed as
					// floats. In "0.5 0 1 rg /helv 12 Tf", rg sits at index 3, so tokens 0 to 2
					// are used. With rg below index 3 the line colour stays as read from C.
					string[] da = m_annotDict.Get(PdfName.Da).ToString().Split(' ');
					int rg = Array.IndexOf(da, "rg");
					if (rg >= 3)
						m_wrapper.LineColor = FloatToColor(new PdfArray(Array.ConvertAll(new[] { da[rg - 3], da[rg - 2], da[rg - 1] },
							v => float.Parse(v, System.Globalization.CultureInfo.InvariantCulture))));
				}
			}

			/******** 文字列 ********/
			if (lfAnnotType == MyType.STICKYNOTE || lfAnnotType == MyType.CALLOUT ||
				lfAnnotType == MyType.TEXTBOX)
			{
				// A missing Contents entry makes this ToString call throw.
				m_wrapper.Text = m_annotDict.Get(PdfName.Contents).ToString();
			}

			/******** 直線 ********/
			if (lfAnnotType == MyType.LINE)
			{
				PdfArray leaderArray = (PdfArray)m_annotDict.Get(new PdfName("LE"));
				// Reads the two names in the begin, end order written by LfToPdf; unknown names
				// map to Line_Ending_None.
				m_wrapper.BeginStyle = GetEndingStyle((PdfName) leaderArray.ArrayList[0]);
				m_wrapper.EndStyle = GetEndingStyle((PdfName)leaderArray.ArrayList[1]);
			}

			/******** 四角 ********/
			if (lfAnnotType == MyType.RECTANGLE)
			{
				LFSO80Lib.Box_Style boxStyle = LFSO80Lib.Box_Style.Box_Rectangle;
				// Subtype Circle gives Oval, and Square is split into plain or rounded by its
				// horizontal corner radius. Any other subtype keeps Box_Rectangle.
				PdfName subType = (PdfName)m_annotDict.Get(PdfName.Subtype);
				if (PdfName.Circle.Equals(subType))
				{
					boxStyle = LFSO80Lib.Box_Style.Box_Oval;
				}
				else if (PdfName.Square.Equals(subType))
				{
					//BorderArrayのHorizontalCornersRaduiusとVerticalCornersRaduiusが0⇒矩形・他⇒角丸四角
					PdfArray borderArray = (PdfArray)m_annotDict.Get(PdfName.Border);
					PdfNumber hrad = (PdfNumber)borderArray.ArrayList[0];
					
					if (hrad.IntValue == 0)
					{
						boxStyle = Box_Style.Box_Rectangle;
					}
					else
					{
						boxStyle = Box_Style.Box_Rounded;
					}
				}
				m_wrapper.BoxStyle = boxStyle;
			}

			/******** 吹き出し ********/
			if (lfAnnotType == MyType.CALLOUT)
			{
				// A missing LE leaves the focus style unchanged.
				PdfName beginStyleName = (PdfName)m_annotDict.Get(new PdfName("LE"));
				if (beginStyleName != null)
				{
					m_wrapper.FocusStyle = GetEndingStyle(beginStyleName);
				}
			}

			/******** 吹き出し ********/
			if (lfAnnotType == MyType.CALLOUT)
			{
				PdfArray calloutArray = (PdfArray) m_annotDict.Get(new PdfName("CL"));
				// CL entries 0 and 1 hold the focus point; entries 2 and 3 hold the box-side
				// connection point, which follows from the box and is not read back.
				if (calloutArray != null && calloutArray.ArrayList.Count > 3)
				{
					coords.TransformFromPdf(m_wrapper.FocusPosition,
						((PdfNumber)(calloutArray.ArrayList[0])).FloatValue,
						((PdfNumber)(calloutArray.ArrayList[1])).FloatValue);
				}
			}

			/******** 添付 ********/
			if (lfAnnotType == MyType.ATTACHMENT)
			{
				m_wrapper.MimeType = m_annotDict.Get(new PdfName("MimeType")).ToString();

			}

		}
		/// <summary>
		/// Maps each Line_Ending to its PDF name. Values without a case, Line_Ending_None among
		/// them, fall through to PdfName.None.
		/// </summary>
		private static PdfName GetEndingStyle(LFSO80Lib.Line_Ending endStyle)
		{
			switch (endStyle)
			{
				case LFSO80Lib.Line_Ending.Line_Ending_Butt: return Butt;
				case LFSO80Lib.Line_Ending.Line_Ending_Arro_Closed: return ClosedArrow;
				case LFSO80Lib.Line_Ending.Line_Ending_Diamond: return Diamond;
				case LFSO80Lib.Line_Ending.Line_Ending_Arro_Open: return OpenArrow;
				case LFSO80Lib.Line_Ending.Line_Ending_Revrs_Open: return OpenReversed;
				case LFSO80Lib.Line_Ending.Line_Ending_Circle: return Circle;
				case LFSO80Lib.Line_Ending.Line_Ending_Square: return Square;
				case LFSO80Lib.Line_Ending.Line_Ending_Slash: return Slash;
			}

			return PdfName.None;
		}

		/// <summary>
		/// Reverse lookup by name equality. Null or unknown names, PdfName.None among them, give
		/// Line_Ending_None, so a None ending survives a round trip.
		/// </summary>
		private static LFSO80Lib.Line_Ending GetEndingStyle(PdfName endStyle)
		{
			if (Butt.Equals(endStyle))
			{
				return LFSO80Lib.Line_Ending.Line_Ending_Butt;
			}
			else if (ClosedArrow.Equals(endStyle))
			{
				return LFSO80Lib.Line_Ending.Line_Ending_Arro_Closed;
			}
			else if (Diamond.Equals(endStyle))
			{
				return LFSO80Lib.Line_Ending.Line_Ending_Diamond;
			}
			else if (OpenArrow.Equals(endStyle))
			{
				return LFSO80Lib.Line_Ending.Line_Ending_Arro_Open;
			}
			else if (OpenReversed.Equals(endStyle))
			{
				return LFSO80Lib.Line_Ending.Line_Ending_Revrs_Open;
			}
			else if (Circle.Equals(endStyle))
			{
				return LFSO80Lib.Line_Ending.Line_Ending_Circle;
			}
			else if (Square.Equals(endStyle))
			{
				return LFSO80Lib.Line_Ending.Line_Ending_Square;
			}
			else if (Slash.Equals(endStyle))
			{
				return LFSO80Lib.Line_Ending.Line_Ending_Slash;
			}

			return LFSO80Lib.Line_Ending.Line_Ending_None;
		}

		/// <summary>
		/// Encodes each dashed style as a two-number array whose numbers are the style's index from
		/// 1 to 6, and PdfToLf reads the first number back as that index. Any other style, such as
		/// Solid or the cloud styles, returns null, so no dash entry is added.
		/// </summary>
		private static PdfArray GetDashArray(LFSO80Lib.Line_Style lineStyle)
		{
			PdfArray pattern = new PdfArray();
			switch (lineStyle)
			{
				case LFSO80Lib.Line_Style.Line_Style_Dash:
					pattern.Add(new PdfNumber(1)); pattern.Add(new PdfNumber(1));
					break;
				case LFSO80Lib.Line_Style.Line_Style_DashDot:
					pattern.Add(new PdfNumber(2)); pattern.Add(new PdfNumber(2));
					break;
				case LFSO80Lib.Line_Style.Line_Style_DashDotDot:
					pattern.Add(new PdfNumber(3)); pattern.Add(new PdfNumber(3));
					break;
				case LFSO80Lib.Line_Style.Line_Style_Dot:
					pattern.Add(new PdfNumber(4)); pattern.Add(new PdfNumber(4));
					break;
				case LFSO80Lib.Line_Style.Line_Style_DotDot:
					pattern.Add(new PdfNumber(5)); pattern.Add(new PdfNumber(5));
					break;
				case LFSO80Lib.Line_Style.Line_Style_Small_Dot:
					pattern.Add(new PdfNumber(6)); pattern.Add(new PdfNumber(6));
					break;
				default:
					pattern = null;
					break;
			}
			return pattern;
		}

		/// <summary>
		/// Splits a packed colour into three components from 0 to 1, low byte first; 0x0080FF
		/// becomes about [1, 0.502, 0].
		/// </summary>
		private static PdfArray ColorToFloat(uint color)
		{
			return new PdfArray(new float[]{
					(float)((color >> 0) & 0xFF) / 255,
					(float)((color >> 8) & 0xFF) / 255,
					(float)((color >> 16) & 0xFF) / 255 });
		}

		/// <summary>
		/// Reverses ColorToFloat by multiplying each component, up to four, by 255, truncating, and
		/// shifting it into byte i. [1, 0.5, 0] gives 0x007FFF because 0.5 × 255 = 127.5 truncates
		/// to 127. A null array gives 0.
		/// </summary>
		private static uint FloatToColor(PdfArray colorArray)
		{
			int color = 0;
			if (colorArray != null)
			{
				for (int i = 0; i < Math.Min(colorArray.ArrayList.Count, 4); i++)
				{
					PdfNumber component = (PdfNumber)(colorArray.ArrayList[i]);
					color |= ((int)(component.FloatValue * 0xFF)) << (8 * i);
				}
			}

			return (uint)color;
		}


		/// <summary>
		/// PDF border width equals LF thickness × 0.25, and PdfToLf divides by the same value.
		/// </summary>
		const float ThicknessConversion = 0.25f;


		/// <summary>
		/// Bit n stands for annotation type number n because both conversions build the flag as 1
		/// &lt;&lt; type, and the group tests combine several of these bits.
		/// </summary>
		[Flags]
		enum MyType
		{
			NONE = 0,
			HIGHLIGHT = 1 << 0,
			BLACKOUT = 1 << 2,
			STRIKEOUT = 1 << 4,
			UNDERLINE = 1 << 6,
			
			STICKYNOTE = 1 << 8,
			ATTACHMENT = 1 << 9,
			TEXTBOX = 1 << 10,

			BITMAP = 1 << 11,
			LINE = 1 << 12,
			RECTANGLE = 1 << 13,
			POLYGON = 1 << 14,	//SDK要素名通り、PolyGonではなくPolyLine
			CALLOUT = 1 << 15,
			STAMP = 1 << 16,
			FREEHAND= 1 << 17,
			UNKNOWN = 1 << 18,
		}
	}
}
