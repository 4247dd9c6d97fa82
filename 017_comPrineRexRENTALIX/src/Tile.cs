/*
 * Lays out, paints and hit-tests a grid of colored command tiles, and keeps a per-action usage
 * count in the registry that sets their order. TileManager.GetTiles builds a fixed list of TileDef
 * entries. It seeds each action's stored count with a default on first use, reads the count back,
 * and sorts the list by count, highest first, using TileSort. DrawTiles fills the shared static
 * _TheTiles list only when it is null or empty, computes each tile's rectangle, stores it back
 * into the list and paints it through a short-lived Tile. GetCommandAndDrawFeedbackAt hit-tests
 * against those stored rectangles, so DrawTiles must run first; a hit repaints that tile in the
 * selection color and increments its action's count. The new count changes the order only when the
 * list is rebuilt.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;
using C1.Win.C1FlexGrid;

using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;
using com.PrineRex.Shared;
using Newtonsoft.Json;
using com.PrineRex.Analysis;
using System.IO;



namespace com.PrineRex.RENTALIX
{
    /// <summary>
    /// Paints one tile from a TileDef into its rectangle, with an optional icon in the top half and
    /// the label in the bottom half. It owns GDI objects that DisposeTile releases.
    /// </summary>
    public class Tile
    {
        TileDef _def;
        Color _normalcolor = Color.White;
        Color _actioncolor = Color.FromArgb(128,128,128);
        Font _thefont = new Font(FontFamily.GenericSansSerif,8,FontStyle.Regular);
        Brush _thebrush = new SolidBrush(Color.White);
        StringFormat _stringformat = new StringFormat();
        Rectangle _rectangle;
        /// <summary>
        /// Label lines, made by splitting the definition's text on '|'.
        /// </summary>
        string[] _thelabel;

        /// <summary>
        /// Background brush in the definition's color, created by the constructor.
        /// </summary>
        Brush _theBKbrush;
        /// <summary>
        /// Dark fill used instead of the background while the tile is shown as selected.
        /// </summary>
        Brush _theSELbrush = new SolidBrush(Color.FromArgb(80,80,80));


        /// <summary>
        /// Releases the font and brushes; TileManager calls this right after each paint, so a Tile
        /// is not painted again after disposal.
        /// </summary>
        public void DisposeTile()
        {
            _theSELbrush.Dispose();
            _thebrush.Dispose();
            _thefont.Dispose();
            if (_theBKbrush != null)
            {
                _theBKbrush.Dispose();
            }
        }
        public Rectangle TileRect
        {
            set { _rectangle = value; }
        }
        /// <summary>
        /// Uses r's Location and Size, its bounds in its parent's coordinates, so c is centered
        /// over r when both share a parent.
        /// </summary>
        public static void CenterControlinControl(Control c,Control r)
        {
            Rectangle rect = new Rectangle(r.Location.X,
                r.Location.Y,r.Size.Width,r.Size.Height);
            CenterControlinRectangle(c,rect);
        }
        /// <summary>
        /// Centers c inside r by moving it; size is unchanged. If c is larger than r on an axis the
        /// offset clamps to 0, aligning c to r's left or top edge. Example: r width 100, c width 60
        /// gives dx 20; c width 140 gives dx -20, clamped to 0.
        /// </summary>
        public static void CenterControlinRectangle(Control c,Rectangle r)
        {
            Point ptemp = new Point();
            int dx = (r.Width - c.Width)/2;
            int dy = (r.Height - c.Height)/2;
            if (dx < 0)
            {
                dx = 0;
            }
            if (dy < 0)
            {
                dy = 0;
            }
            ptemp.X = r.X + dx;
            ptemp.Y = r.Y + dy;
            c.Location = ptemp;

        }
        /// <summary>
        /// Same centering as CenterControlinRectangle, applied to a rectangle passed by ref; only
        /// its Location changes.
        /// </summary>
        public static void CenterRectangleinRectangle(ref Rectangle c,Rectangle r)
        {
            Point ptemp = new Point();
            int dx = (r.Width - c.Width)/2;
            int dy = (r.Height - c.Height)/2;
            if (dx < 0)
            {
                dx = 0;
            }
            if (dy < 0)
            {
                dy = 0;
            }
            ptemp.X = r.X + dx;
            ptemp.Y = r.Y + dy;
            c.Location = ptemp;

        }
        public Tile(TileDef def,Rectangle r)
        {
            _def = def;

            _rectangle = r;
            _normalcolor = def.standard;
            // For example "Open Site or|Location File" becomes two lines.
            _thelabel = def.text.Split('|');
            _theBKbrush = new SolidBrush(_normalcolor);
            _stringformat.Alignment = StringAlignment.Center;
            _stringformat.LineAlignment = StringAlignment.Center;
            // NoWrap keeps each label line on one row, so the row arithmetic in SmartDraw holds.
            _stringformat.FormatFlags = StringFormatFlags.NoWrap;


        }
        /// <summary>
        /// Vertically centers the lines by whole rows. right_y is how many rows of fontheight fit,
        /// and delta is the spare rows. Lines shift down by delta/2 only when more than one row is
        /// spare. Example: height 60, fontheight 13 gives right_y 4; three lines leave delta 1 and
        /// start at the top, two lines leave delta 2 and start one row down. fontheight must be
        /// positive.
        /// </summary>
        void SmartDraw(Graphics g,Rectangle entirerect,int fontheight,string[] lines)
        {
            int right_y = entirerect.Height/fontheight;
            if (lines == null)
            {
                return;
            }
            int l = lines.Length;
            int delta = right_y - l;
            int startpos = 0;
            if (delta > 1)
            {
                startpos = delta/2;
            }
            for (int i=0;i < l;i++)
            {
                // Each line gets a box two pixels taller than a row and shifted up two pixels.
                Rectangle rectangle_to_draw_in = new Rectangle(
                    entirerect.X,
                    entirerect.Y + ((startpos+i)*fontheight)-2,
                    entirerect.Width,
                    (fontheight+2));
                g.DrawString(lines[i],_thefont,_thebrush,(RectangleF)rectangle_to_draw_in,_stringformat);
            }
        }

        /// <summary>
        /// Selected tiles get only the dark fill, with no icon or label. Otherwise the icon goes in
        /// the top half when an image list is given and iconindex is not negative, and the label
        /// always goes in the bottom half. Line height comes from measuring "AAA" in the tile font.
        /// </summary>
        public void DoPaint(Graphics g,bool selecting,ImageList imlist)
        {
            float h = g.MeasureString("AAA",_thefont).Height;
            if (selecting == true)
            {
                g.FillRectangle(_theSELbrush,_rectangle);
            }
            else
            {
                g.FillRectangle(_theBKbrush,_rectangle);
            }
            if (selecting == false)
            {
                int dy = 0;
                Rectangle partrect = new Rectangle();
                if (imlist != null && _def.iconindex >= 0)
                {
                    dy = _rectangle.Height/2;
                    partrect = new Rectangle(
                        _rectangle.X,
                        _rectangle.Y,
                        _rectangle.Width,
                        dy);
                    Image img = imlist.Images[_def.iconindex];

                    Rectangle rimg = new Rectangle(0,0,img.Width,img.Height);
                    // rimg keeps the image's own size, so the icon is centered unscaled in the top
                    // half.
                    CenterRectangleinRectangle(ref rimg,partrect);
                    ImageAttributes a = new ImageAttributes();
                    Color from = Color.FromArgb(255,0,255);
                    // Pixels of exactly this color are treated as transparent when the icon is
                    // drawn.
                    a.SetColorKey(from,from);
                    // The source region is the whole image, since rimg has the image's width and
                    // height.
                    g.DrawImage(img,rimg,0,0,rimg.Width,rimg.Height,GraphicsUnit.Pixel,a);
                }
                // Recomputed here so the label area is the bottom half even when no icon was
                // drawn; a 120-pixel tile puts the label in Y+60 to Y+120.
                dy = _rectangle.Height/2;
                partrect = new Rectangle(
                    _rectangle.X,
                    _rectangle.Y + dy,
                    _rectangle.Width,
                    _rectangle.Height-dy);

                // The measured height is truncated to whole pixels for the row arithmetic.
                SmartDraw(g,partrect,(int)h,_thelabel);
            }
        }


    }

    /// <summary>
    /// Orders TileDef entries by usage, highest first. A larger usage returns -1 so it sorts
    /// earlier, and equal usages compare as 0. ArrayList.Sort is not stable, so ties such as
    /// TIMEFORMAT and ALARMS, both seeded with 119, have no fixed order.
    /// </summary>
    public class TileSort : IComparer
    {
        public TileSort()
        {
        }
        int IComparer.Compare(object x,object y)
        {
            TileDef xt = (TileDef)x;
            TileDef yt = (TileDef)y;
            if (xt.usage < yt.usage)
            {
                return(1);
            }
            if (xt.usage > yt.usage)
            {
                return(-1);
            }
            return(0);
        }
    }
    class TileManager
    {
        /// <summary>
        /// Tile size and gaps in pixels, used by DrawTiles for layout.
        /// </summary>
        public const int STANDARDTILEWIDTH = 140;
        public const int STANDARDTILEWIDTHSPACER = 10;

        public const int STANDARDTILEHEIGHT = 120;
        public const int STANDARDTILEHEIGHTSPACER = 10;

        /// <summary>
        /// Shared cache of TileDef entries. DrawTiles fills it lazily and rewrites each entry's
        /// rectangle on every draw, and the hit test reads those rectangles.
        /// </summary>
        public static ArrayList _TheTiles = new ArrayList();

        /// <summary>
        /// Each entry runs the same sequence: color, action key, '|'-separated label, icon index,
        /// seed default, then read the stored count. On first run the seeds alone set the order,
        /// with OPEN at 500 first and TRANSFER at 300 second. Any exception discards the partly
        /// built list and returns null.
        /// </summary>
        public static ArrayList GetTiles()
        {
            ArrayList tileslist = new ArrayList();
            try
            {
                TileDef def = new TileDef();

                def.standard = TranslateTileColor("STEEL");
                def.action = "OPEN";
                def.text = "Open Site or|Location File";
                def.iconindex = 0;
                SetUsageOnEmpty(def.action,500);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("CRIMSOM");
                def.action = "TRANSFER";
                def.text = "Download from|PrineRex Meter";
                def.iconindex = 2;
                SetUsageOnEmpty(def.action,300);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("TEAL");
                def.action = "GRAPH";
                def.text = "Create Graphs|From Data";
                def.iconindex = 12;
                SetUsageOnEmpty(def.action,200);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("BROWN");
                def.action = "DSXMDL";
                def.text = "Download from|DirectSense XM|Datalogging Probe";
                def.iconindex = 27;
                SetUsageOnEmpty(def.action,290);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("COBALT");
                def.action = "GRAPHOPTIONS";
                def.text = "Set Graph Options";
                def.iconindex = 15;
                SetUsageOnEmpty(def.action,198);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("PRINEREX");
                def.action = "GWL";
                def.text = "Download from|PrineRexLive|Cloud-based System";
                def.iconindex = 3;
                SetUsageOnEmpty(def.action,210);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);




                def = new TileDef();
                def.standard = TranslateTileColor("LIME");
                def.action = "PRINT";
                def.text = "Print";
                def.iconindex = 1;
                SetUsageOnEmpty(def.action,190);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("ORANGE");
                def.action = "EXPORT";
                def.text = "Export to|Excel";
                def.iconindex = 5;
                SetUsageOnEmpty(def.action,185);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("INDIGO");
                def.action = "ARG";
                def.text = "Advanced|Report|Generator";
                def.iconindex = 9;
                SetUsageOnEmpty(def.action,240);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("OLIVE");
                def.action = "COMPSTATS";
                def.text = "Comparative|Stats";
                def.iconindex = 10;
                SetUsageOnEmpty(def.action,175);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("STEEL");
                def.action = "COMPARE";
                def.text = "Compare|Location Files";
                def.iconindex = 11;
                SetUsageOnEmpty(def.action,170);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);


                def = new TileDef();
                def.standard = TranslateTileColor("CYAN");
                def.action = "ATTACHPHOTO";
                def.text = "Attach|Photo";
                def.iconindex = 6;
                SetUsageOnEmpty(def.action,165);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("EMERALD");
                def.action = "SITETABLE";
                def.text = "Create Summary|Table from Site";
                def.iconindex = 13;
                SetUsageOnEmpty(def.action,160);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("BROWN");
                def.action = "NOTEMANAGER";
                def.text = "Note Manager";
                def.iconindex = 21;
                SetUsageOnEmpty(def.action,155);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("AMBER");
                def.action = "ENERGYEFF";
                def.text = "Energy Savings|IAQ Balance";
                def.iconindex = 19;
                SetUsageOnEmpty(def.action,150);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);


                def = new TileDef();
                def.standard = TranslateTileColor("CRIMSOM");
                def.action = "EMAILSUPPORT";
                def.text = "Email Technical|Support Request";
                def.iconindex = 14;
                // Seeds with STANDARDTILEWIDTH, so this action's default count is 140.
                SetUsageOnEmpty(def.action,STANDARDTILEWIDTH);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("PRINEREX");
                def.action = "NEWS";
                def.text = "PrineRex|News";
                def.iconindex = 7;
                SetUsageOnEmpty(def.action,135);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("AMBER");
                def.action = "PC3016DOWNLOAD";
                def.text = "Download from|PC-3016|Particle Counter";
                def.iconindex = 22;
                SetUsageOnEmpty(def.action,201);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("ORANGE");
                def.action = "PC4000DOWNLOAD";
                def.text = "Download from|PC-3500/4000/5000|Particle Counter";
                def.iconindex = 22;
                SetUsageOnEmpty(def.action,202);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("ORANGE");
                def.action = "PC4000CAL";
                def.text = "Calibrate|PC-3500/4000/5000|Particle Counter";
                def.iconindex = 26;
                // Seeds with STANDARDTILEHEIGHT, giving a default count of 120.
                SetUsageOnEmpty(def.action,STANDARDTILEHEIGHT);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);



                def = new TileDef();
                def.standard =
                    TranslateTileColor("INDIGO");
                def.action = "TIMEFORMAT";
                def.text = "Set Time Format";
                def.iconindex = 16;
                SetUsageOnEmpty(def.action,119);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("CRIMSOM");
                def.action = "ALARMS";
                def.text = "Edit High and|Low Alarms";
                def.iconindex = 25;
                SetUsageOnEmpty(def.action,119);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);


            
                def = new TileDef();
                def.standard = TranslateTileColor("OLIVE");
                def.action = "KFACTOR";
                def.text = "Add 'K' Correction|Factors";
                // A negative icon index makes DoPaint skip the icon; the label still occupies the
                // bottom half.
                def.iconindex = -1;
                SetUsageOnEmpty(def.action,118);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                def = new TileDef();
                def.standard = TranslateTileColor("STEEL");
                def.action = "VIDHELP";
                def.text = "View PrineRex|Video Help";
                def.iconindex = 8;
                SetUsageOnEmpty(def.action,116);
                def.usage = GetUsage(def.action);
                tileslist.Add(def);

                tileslist.Sort(new TileSort());
                return(tileslist);
            }
            catch
            {
            }
            return(null);

        }
        /// <summary>
        /// Reads the action's count from the TILES registry item with a default of 0. Any failure,
        /// including a value that does not cast to int, also yields 0, so 0 means both "never
        /// stored" and "unreadable".
        /// </summary>
        public static int GetUsage(string action)
        {
            try
            {
                return((int)RegistryRelated.GetRENTALIXRegistryItem(action,"TILES",0));
            }
            catch
            {
            }
            return(0);
        }
        /// <summary>
        /// Adds one to the stored count. Once the count reaches int.MaxValue-2 it stops growing and
        /// the same value is written back, so it cannot overflow.
        /// </summary>
        public static void IncrementUsage(string action)
        {
            int currentuse = GetUsage(action);
            if (currentuse < int.MaxValue-2)
            {
                currentuse++;
            }
            RegistryRelated.WriteRENTALIXRegistryItem(action,"TILES",currentuse);
        }
        /// <summary>
        /// Writes the default only when GetUsage returns 0. A stored count of 0 or an unreadable
        /// value is therefore also replaced by the default.
        /// </summary>
        public static void SetUsageOnEmpty(string action,int def)
        {
            int currentuse = GetUsage(action);
            if (currentuse != 0)
            {
                return;
            }
            RegistryRelated.WriteRENTALIXRegistryItem(action,"TILES",def);

        }
        /// <summary>
        /// Builds a new table on every call. Keys are upper case to match TranslateTileColor's
        /// lookup, and Hashtable.Add would throw on a repeated key.
        /// </summary>
        public static Hashtable TileColors()
        {
            Hashtable h = new Hashtable();
            h.Add("MAGENTA",Color.FromArgb(216,0,115));
            h.Add("PURPLE",Color.FromArgb(162,0,255));
            h.Add("TEAL",Color.FromArgb(0,171,169));
            h.Add("LIME",Color.FromArgb(140,191,38));
            h.Add("BROWN",Color.FromArgb(160,80,0));
            h.Add("PINK",Color.FromArgb(244,114,208));
            h.Add("ORANGE",Color.FromArgb(254,124,34));
            h.Add("YELLOW",Color.FromArgb(227,200,0));
            h.Add("RED",Color.FromArgb(229,20,0));
            h.Add("GREEN",Color.FromArgb(96,169,23));
            h.Add("EMERALD",Color.FromArgb(0,138,0));
            h.Add("AMBER",Color.FromArgb(240,163,10));
            h.Add("MAUVE",Color.FromArgb(118,96,138));
            h.Add("STEEL",Color.FromArgb(100,118,135));
            h.Add("SLATE",Color.FromArgb(0,77,96));
            h.Add("OLIVE",Color.FromArgb(109,135,100));
            h.Add("CRIMSOM",Color.FromArgb(162,0,37));
            h.Add("INDIGO",Color.FromArgb(106,0,255));
            h.Add("CYAN",Color.FromArgb(27,161,226));
            h.Add("COBALT",Color.FromArgb(0,80,239));
            h.Add("PRINEREX",Color.FromArgb(0,88,169));
            return(h);
        }
        /// <summary>
        /// Upper-cases the name before lookup. An unknown name yields null, and unboxing it to
        /// Color throws. A null name throws as well. Both cases are caught and return HotPink.
        /// </summary>
        public static Color TranslateTileColor(string name)
        {
            Hashtable h = TileColors();
            try
            {
                return((Color)(h[name.ToUpper()]));
            }
            catch
            {
            }
            return(Color.HotPink);
        }
        public string CommandHit(Point pt)
        {
            return("");
        }

        /// <summary>
        /// Lays tiles left to right from x 10, y 15, advancing 150 pixels per tile. A tile wraps to
        /// a new row 130 pixels lower when its right edge plus 10 would pass the area's width.
        /// Example: width 500 puts tiles at x 10, 160 and 310; the next, at 460, needs 610 and
        /// wraps. An area narrower than 160 wraps even the first tile, leaving the first row empty.
        /// </summary>
        public static void DrawTiles(Graphics g,Rectangle drawingarea,ImageList imlist)
        {
            Rectangle rect = Rectangle.Empty;
            if (_TheTiles == null || _TheTiles.Count == 0)
            {
                // Built only when the cache is empty, so stored counts changed by clicks do not
                // reorder tiles already cached.
                _TheTiles = GetTiles();
            }

            int right = STANDARDTILEWIDTHSPACER; //10;
            int bottom = 15;


            for (int i=0;i < _TheTiles.Count;i++)
            {
                TileDef def = (TileDef)_TheTiles[i];
                Rectangle rectofile = new Rectangle(right,bottom,STANDARDTILEWIDTH,STANDARDTILEHEIGHT);
                if ((right + rectofile.Width + 10) > drawingarea.Width)
                {
                    right = STANDARDTILEWIDTHSPACER;
                    bottom +=  (STANDARDTILEHEIGHT + STANDARDTILEHEIGHTSPACER);
                    rectofile = new Rectangle(right,bottom,STANDARDTILEWIDTH,STANDARDTILEHEIGHT);
                }
                def.rectangle = rectofile;
                // Writes the entry back so the list holds the new rectangle even if TileDef is a
                // value type.
                _TheTiles[i] = def;
                // A fresh Tile is made and disposed for each paint, so no GDI objects outlive the
                // call.
                Tile ctl = new Tile(def,rectofile);
                ctl.DoPaint(g,false,imlist);
                ctl.DisposeTile();
                right += STANDARDTILEWIDTH;
                right += STANDARDTILEWIDTHSPACER;
            }
        }
        /// <summary>
        /// Returns the action of the first tile whose stored rectangle contains pt, after painting
        /// that tile in the selection color. Rectangles come from the last DrawTiles call, so a
        /// resize without a redraw is tested against the old layout. A hit returns true even when
        /// the action is empty, but only a non-empty action has its count incremented.
        /// </summary>
        public static bool GetCommandAndDrawFeedbackAt(Point pt,Graphics g,out string command)
        {
            command = null;
            if (_TheTiles == null || _TheTiles.Count == 0)
            {
                return(false); // not done initializing yet
            }

            IEnumerator myEnumerator = _TheTiles.GetEnumerator();
            while (myEnumerator.MoveNext())
            {
                TileDef item = (TileDef)myEnumerator.Current;
                Rectangle rect = item.rectangle;
                if (rect.Contains(pt) == true)
                {
                    Tile ctl = new Tile(item,item.rectangle);
                    ctl.DoPaint(g,true,null);
                    ctl.DisposeTile();
                    command = item.action;
                    if (command != null && command.Length > 0)
                    {
                        IncrementUsage(command);
                    }
                    return(true);
                }
            }
            return(false);
        }
        
    }


}
