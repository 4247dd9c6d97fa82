using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;

namespace com.PrineRex.Utilities
{
    public class ImageRelated
    {
        /// <summary>A copy of the image shrunk (never enlarged) to fit maxw x maxh, keeping its proportions.</summary>
        public static Image ScaleToMax(Image src, int maxw, int maxh)
        {
            return ScaleToMax(src, maxw, maxh, 0);
        }

        /// <summary>As ScaleToMax, with a blank margin of border pixels kept inside maxw x maxh.</summary>
        public static Image ScaleToMax(Image src, int maxw, int maxh, int border)
        {
            int w = Math.Max(1, maxw - 2 * border), h = Math.Max(1, maxh - 2 * border);
            double scale = Math.Min(1.0, Math.Min((double)w / src.Width, (double)h / src.Height));
            int nw = Math.Max(1, (int)(src.Width * scale)), nh = Math.Max(1, (int)(src.Height * scale));
            Bitmap bmp = new Bitmap(nw + 2 * border, nh + 2 * border);
            using (Graphics g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.DrawImage(src, border, border, nw, nh);
            }
            return bmp;
        }

        /// <summary>Loads a picture file through the framework's file access (libgdiplus under Mono can't open the
        /// backslash paths the code builds), without keeping the file open.</summary>
        public static Bitmap Load(string path)
        {
            return new Bitmap(new MemoryStream(File.ReadAllBytes(path)));
        }

        /// <summary>Loads a picture file as a thumbnail fitting maxw x maxh without keeping the file open; null if it can't be read.</summary>
        public static Image SmartThumbnail(string path, int maxw, int maxh)
        {
            try
            {
                using (Image img = Load(path))
                    return ScaleToMax(img, maxw, maxh);
            }
            catch { return null; }
        }
    }
}
