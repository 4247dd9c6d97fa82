/*
 * Measures a string's rendered width in whole pixels by truncating the float width. It works from
 * a given Graphics and Font, or from a form, whose own font is then used; -1 means measuring
 * failed.
 */
#region Using directives

using System.Drawing;
using System.Windows.Forms;
#endregion

namespace com.PrineRex.Utilities
{
	public class CalculateTextSize
	{
		public CalculateTextSize()
		{
		}
		
		
		public static int MeasureStringWidth(string s,Graphics g,Font f)
		{
			try
			{
				SizeF sz = g.MeasureString(s,f);
				return (int) sz.Width;
			}
			catch
			{
			}
			return -1;
			
		}
		
		public static int MeasureStringWidth(string s,Form f)
		{
			try
			{
				Graphics g = f.CreateGraphics();
				int sz =  MeasureStringWidth(s,g,f.Font);
				g.Dispose();
				g = null;
				return sz;
			}
			catch
			{
			}
			return -1;
			
		}
		
	}
}
