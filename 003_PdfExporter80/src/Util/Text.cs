/*
 * Reports whether a string contains any Hebrew or Arabic character by checking each char against
 * fixed Unicode ranges; an empty string returns false.
 */
using System;

namespace PdfExporter80.Util
{
	class Text
	{
		public static bool ContainsRTL(String s)
		{
			foreach(Char c in s)
			{
				// The ranges cover the Arabic, Arabic Supplement and Arabic presentation-form
				// blocks, plus Hebrew and Hebrew presentation forms.
				if( IsBetween(c, '\u0600', '\u06FF') || IsBetween(c, '\u0750', '\u077F') || IsBetween(c, '\uFB50', '\uFDFF') ||
				    IsBetween(c, '\uFE70', '\uFEFC') || IsBetween(c, '\u0590', '\u05FF') || IsBetween(c, '\uFB1D', '\uFB4F') )
				{
					return true;
				}
			}
			return false;
		}

		static bool IsBetween(Char c, Char l, Char h)
		{
			// Both bounds are inclusive.
			return c>=l && c<=h;
		}
	}
}
