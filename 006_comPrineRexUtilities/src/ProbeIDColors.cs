/*
 * Maps a probe id to a display Color through a fixed table covering ids 1 to 25, with white for
 * any other id. The class holds no state: callers use the static method, and the constructor does
 * nothing.
 */
using System.Drawing;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for ProbeIDColors.
	/// </summary>
	public class ProbeIDColors
	{

        public ProbeIDColors()
        {
        }

        /// <summary>
        /// Each test is independent, and at most one can match because the ids differ. Ids 1–5 and
        /// 10–12 use RGB triples through FromArgb, which gives full opacity; the rest use named
        /// colors.
        /// </summary>
        public static Color GetProbeColorByID(int id)
        {
            // This is the default result: zero, negative ids and ids above 25 return it unchanged.
            Color c = Color.White;
            
            if (id == 1)
            {
                c = Color.FromArgb(0x01, 0x5e, 0xab);
            }
            if (id == 2)
            {
                c = Color.FromArgb(0x01, 0x83, 0xa7);
            }
            if (id == 3)
            {
                c = Color.FromArgb(0xef, 0x85, 0x16);
            }
            if (id == 4)
            {
                c = Color.FromArgb(0xd9, 0xc5, 0x24);
            }
            if (id == 5)
            {
                c = Color.FromArgb(0xb5, 0x2f, 0x2c);
            }
            if (id == 6)
            {
                c = Color.LightGoldenrodYellow;
            }
            if (id == 7)
            {
                c = Color.Cyan;
            }
            if (id == 8)
            {
                c = Color.Gray;
            }
            if (id == 9)
            {
                c = Color.Brown;
            }


            if (id == 10)
            {
                c = Color.FromArgb(0x7a, 0xc1, 0x41);
            }
            if (id == 11)
            {
                c = Color.FromArgb(0x67, 0x33, 0x71);
            }
            if (id == 12)
            {
                c = Color.FromArgb(0x52, 0x7A, 0x3C);
            }

            if (id == 13)
            {
                c = Color.CadetBlue;
            }

            if (id == 14)
            {
                c = Color.Firebrick;
            }
            if (id == 15)
            {
                c = Color.Gold;
            }
            if (id == 16)
            {
                c = Color.Aqua;
            }
            if (id == 17)
            {
                c = Color.Chartreuse;
            }
            if (id == 18)
            {
                c = Color.Peru;
            }
            if (id == 19)
            {
                c = Color.MediumPurple;
            }
            if (id == 20)
            {
                c = Color.MintCream;
            }
            if (id == 21)
            {
                c = Color.Navy;
            }
            if (id == 22)
            {
                c = Color.PapayaWhip;
            }
            if (id == 23)
            {
                c = Color.Plum;
            }
            if (id == 24)
            {
                c = Color.LawnGreen;
            }
            if (id == 25)
            {
                c = Color.Silver;
            }

            return c;
        }
	}
}
