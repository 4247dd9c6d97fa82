/*
 * Shows a scrollable strip of note panels and reports clicks and file drops to the host through
 * the NoteSelected event. AddIcon appends a note and builds its panel, which holds a type icon, a
 * second button showing a clip or add image, and a caption label. Four ArrayLists are filled
 * together so that a note, its panel, its clip/add button and its type button share one index;
 * that index is also written into control names and ButtonIDs, which is how clicks find their
 * note. Attached notes are expected to be added before the rest, because _maxattachedindex marks
 * where the attached group ends. Reflow then positions the panels, starting unattached notes on a
 * new row and hiding the first 3 × scroll value panels.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Collections;
using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	public class NoteDisplay : System.Windows.Forms.UserControl
	{
		private System.Windows.Forms.ImageList imageListAddAttached;
		private System.Windows.Forms.ImageList imagesNotes;
        /// <summary>
        /// NoteTagData items in display order; the index into this list is the index into _panels,
        /// _icons and _picbuttons.
        /// </summary>
        private ArrayList _notes = new ArrayList(); // list of noteitems
        private ArrayList _panels = new ArrayList(); // list of panels which hold buttons for each noteitem
        /// <summary>
        /// Ranges over 0..5 (Maximum 5, LargeChange 1), so Reflow's offset runs from 0 to 15
        /// panels.
        /// </summary>
        private System.Windows.Forms.VScrollBar vScrollBar1;
        // array of buttons
        private ArrayList _icons = new ArrayList(); // one picture button on each panel
        /// <summary>
        /// The first button on each panel, showing the type icon or, after ShowThumbs(true), a
        /// photo thumbnail.
        /// </summary>
        private ArrayList _picbuttons = new ArrayList();

        private Notes _notesref = null;
        /// <summary>
        /// Stays -1 when no note is attached, which makes Reflow treat index 0 as the first
        /// unattached note.
        /// </summary>
        private int _maxattachedindex = -1; // last item on left of scroll bar -- attached
        private int _xpos = 4; // position to current add first pane
        private int _ypos = 8; // position to current add first row
        /// <summary>
        /// Written by Reflow as the y just below the last attached row.
        /// </summary>
        private int _seplineat = -1; // position to separate groups
                    private System.ComponentModel.IContainer components;
        // constructor
				
        public NoteDisplay()
        {
			this.InitializeComponent();
            this.AutoScaleMode = AutoScaleMode.Font;

            // init
            this.vScrollBar1.Maximum = 5;
            this.vScrollBar1.Minimum = 0;
            this.vScrollBar1.SmallChange = 1;
            this.vScrollBar1.LargeChange = 1;
        }

        public void ClearItems()
        {
            // Clearing Controls also removes the scroll bar, so it is added back at the end.
            this.Controls.Clear();

            // reset
            this._notes.Clear();
            this._panels.Clear();
            this._icons.Clear();
            this._picbuttons.Clear();

            this._maxattachedindex = -1; // last item on left of scroll bar -- attached


            // clear
            this.Controls.Add(this.vScrollBar1);

        }

        /// <summary>
        /// Maps a note type to its icon in imagesNotes. Types not listed fall back to image 7, the
        /// same icon NCUSTOM uses.
        /// </summary>
        public Image GetNoteImage(Notes.NoteType nt)
        {

                	Image img = imagesNotes.Images[7];

                    if (nt == Notes.NoteType.NTTEXT)
                    img = imagesNotes.Images[0];
                    if (nt == Notes.NoteType.NDRAW) // was NPICT?
                    img = imagesNotes.Images[1];
                    if (nt == Notes.NoteType.NCALENDAR)
                    img = imagesNotes.Images[2];
                    if (nt == Notes.NoteType.NEVENT) // event
                    img = imagesNotes.Images[3];

                    if (nt == Notes.NoteType.NDATAFORM) // 
                    img = imagesNotes.Images[4];
                    if (nt == Notes.NoteType.NPHOTO)
                    img = imagesNotes.Images[5];
                    if (nt == Notes.NoteType.NAUDIO)
                    img = imagesNotes.Images[6];
                    if (nt == Notes.NoteType.NCUSTOM)
                    img = imagesNotes.Images[7];
                    if (nt == Notes.NoteType.NSITEGRAPH)
                    img = imagesNotes.Images[8];// bmp
                    if (nt == Notes.NoteType.NVIDEO)
                    img = imagesNotes.Images[9];
                    if (nt == Notes.NoteType.NSTATS)
                    img = imagesNotes.Images[10]; //bmp
                    if (nt == Notes.NoteType.NEXTERNAL)
                    img = imagesNotes.Images[11];
                    if (nt == Notes.NoteType.NSENTDATA)
                    img = imagesNotes.Images[12];

                    return img;
            
        }

        public Notes Notes
        {
            set
            {
                this._notesref = value;
            }
       }


        // add - signals, show
        public void AddIcon(NoteTagData ntd, bool isattached) // main addup code
        {
            try
            {
                // The index returned here becomes the panel and label name suffix and both
                // buttons' ButtonID, which is what lets click handlers map back to this note.
                int ntdindex = this._notes.Add(ntd); // add item

                // Only the latest attached call is kept, so attached notes must all come before
                // unattached ones for Reflow's split to match.
                if (isattached == true)
                {
                   this._maxattachedindex =  ntdindex; // last item on left of button bar scroll bar is attached
                }

                Label ln = null;
                NoteButton pb = null;
                Panel pn = null;

                Notes.NoteType nt = ntd.Type; // get note type for images
                 
                Image bmp = GetNoteImage(nt);

                int bw = bmp.Width;
                int bh = bmp.Height;
          
                pn = new Panel (); // panel
            
            		    int w0 = 50; // width of pane
            		    int h0 = 38;
                        
                        // compensate
                        if (ntd.Text.Length > 8)
                        {
                            w0 = 85;
                        }
                        if (ntd.Text.Length > 10)
                        {
                            w0 = 95;
                        }
                        if (ntd.Text.Length > 12)
                        {
                            w0 = 115;
                        }

                        h0 = 58; // space for text
       
       				pn.Size = new System.Drawing.Size (w0, h0);
				
				        pn.Location = new System.Drawing.Point (this._xpos, this._ypos);
				
				        // DecodeHit recovers the index from the text after the colon.
				        pn.Name = "Panel:"+ntdindex.ToString(); // set index to it
				        pn.Click += new System.EventHandler(this.pn_Click);
				        pn.DoubleClick +=new EventHandler(this.pn_DoubleClick);
				
    				    pn.Visible = true;				

            		    pb = new NoteButton ();

            		    pb.NoteTag = ntd;
            		    pb.ButtonID = ntdindex;

       				    pb.Size = new System.Drawing.Size (bw, bh);
			            pb.Picture = bmp;
				    
       				    pb.Visible = true;	
       				    pb.NoteButtonClicked += new NoteButtonClickedHandler (this.pb_NoteButtonClicked);
           			    pb.Location = new System.Drawing.Point (3, 3);

	       				pn.Controls.Add(pb);

                        this._picbuttons.Add(pb); // save list

           			    // Carries the same ButtonID but no NoteTag, so a click on it selects this
           			    // note just as the type button does.
           			    pb = new NoteButton();

            		    pb.ButtonID = ntdindex;

       				    pb.Size = new System.Drawing.Size (bw, bh);
                        pb.Picture = this.imageListAddAttached.Images[1];
				    
       				    pb.Visible = true;	
           			    pb.NoteButtonClicked += new NoteButtonClickedHandler (this.pb_NoteButtonClicked);
           			    pb.Location = new System.Drawing.Point (bw + 3, 3);

	       				pn.Controls.Add(pb);

                        this._icons.Add(pb);

				        ln = new Label();
				
				        ln.Visible = true;
			
                        String st;
				        st = ntd.Text;
        			
				        ln.Text = st;

				        ln.Width = pn.Width;

                        ln.Font = new System.Drawing.Font (System.Drawing.FontFamily.GenericSansSerif ,6, System.Drawing.FontStyle.Regular);
                        ln.Height = 20;

                        // Places the caption 5 px below the icons.
                        System.Drawing.Point pt = new System.Drawing.Point(1, bh + 5);
				        ln.Location = pt;
        	
				        ln.TextAlign = System.Drawing.ContentAlignment.TopLeft;
				        ln.Name = "Label:" + ntdindex.ToString();
				        ln.Click +=new EventHandler(this.l_Click);
				        ln.DoubleClick +=new EventHandler(this.l_DoubleClick);
				
        				
				        pn.Controls.Add (ln);

				        this._panels.Add(pn);

				        this.Controls.Add(pn);

				        // Provisional placement only; Reflow sets the final location of every
				        // panel.
				        this._xpos = this._xpos + w0 + 1;
			}
            catch (Exception)
            {
            }

	}

        private void pb_NoteButtonClicked(object sender, NoteButtonArgs arg)
        {
            // Both of a panel's buttons raise this event with the note index as ButtonID.
            DoHit(arg.buttonID, arg.isdoubleclick);
        }
        private void pn_Click(object sender, System.EventArgs e)
        {
            DecodeHit(sender, false);
        }

        private void pn_DoubleClick(object sender, System.EventArgs e)
        {
            DecodeHit(sender, true);
        }

        private void l_Click(object sender, System.EventArgs e)
        {
            DecodeHit(sender, false);
        }

        private void l_DoubleClick(object sender, System.EventArgs e)
        {
            DecodeHit(sender, true);
        }

        /// <summary>
        /// Takes the index after the colon in the control's name, so "Label:3" selects note 3.
        /// Names without a colon, or with a non-numeric suffix, are ignored.
        /// </summary>
        private void DecodeHit(Object s, Boolean isdoubleclick)
        {
            try
            {
                Control c = (Control)s;

                int pos = c.Name.IndexOf(':');

                if (pos > 0)
                {
                    int sel = int.Parse(c.Name.Substring(pos + 1));

                    DoHit(sel, isdoubleclick);
                }
            }
            catch
            {
            }
        }
        // mouse stuff
        // event for external notification
        public delegate void NoteSelectedHandler(Object sender, NoteSelectedArgs arg);  // new delegate type
        /// <summary>
        /// Raised on a note click with Add or Edit, and after a file drop with Reload and a null
        /// note.
        /// </summary>
        public event NoteSelectedHandler NoteSelected;

        public void Deselect() // deselect all
        {
            for (int i = 0; i < _panels.Count; i++)
            {
                Panel panel = (Panel)_panels[i];

                panel.BorderStyle = BorderStyle.None; // no border
            }

        }

        /// <summary>
        /// Outlines only the selected panel. When no one has subscribed, the highlight is all that
        /// happens. Notes marked Addable are reported as Add, all others as Edit.
        /// </summary>
        private void DoHit(int sel, Boolean doubleclick)
        {
            try
            {
                for (int i = 0; i < _panels.Count; i++)
                {
                    Panel panel = (Panel)_panels[i];

                    if (i == sel)
                    {
                        panel.BorderStyle = BorderStyle.FixedSingle;
                    }
                    else
                    {
                        panel.BorderStyle = BorderStyle.None; // no border
                    }

                }

                if (NoteSelected != null)
                {
                    NoteTagData ntd = (NoteTagData)_notes[sel];

                    NoteClickActions nca = NoteClickActions.Edit;
                    if (ntd.Addable == true)
                        nca = NoteClickActions.Add;

                    // call external
                    NoteSelectedArgs arg = new NoteSelectedArgs(ntd, nca, doubleclick);
                    NoteSelected(this, arg);

                }
            }
            catch (Exception)
            {
            }

        }
        public enum NoteClickActions
        {
            Add,
            Edit,
            Reload
        }


        /// <summary>
        /// Public fields filled once by the constructor.
        /// </summary>
        public class NoteSelectedArgs : System.EventArgs
        {
            // inputs
            public NoteTagData ntd;
            public NoteClickActions nca;
            public Boolean isdoubleclick;

            public NoteSelectedArgs(NoteTagData n, NoteClickActions a, Boolean dblclk)
            {
                this.ntd = n;
                this.nca = a;
                this.isdoubleclick = dblclk;

            }
        }
        private void NoteDisplay_Resize(object sender, System.EventArgs e)
        {
            this.Reflow();
        }

        // make it flow
        public void Reflow()
        {
            try
            {
                int width = this.Width;
                int height = this.Height;
                int x = 3;
                int y = 5;
                int offset = vScrollBar1.Value * 3; // start here, 3 panels per scroll bar increment

                int w = 0;
                int h = 0;

                int maxit = -1; // track max here

                int dx_space = 3; // between panels
                int dy_space = 3; // between rows

                // Leaves 16 px for the docked scroll bar.
                int reflowlen = width - 16;

                for (int i = 0; i < _panels.Count; i++)
                {
                    bool isattached = true;


                    if (i >= this._maxattachedindex + 1)
                        isattached = false;

                    Panel panel = (Panel)_panels[i];
                    NoteButton icon = (NoteButton)_icons[i];

                    h = panel.Height;
                    w = panel.Width;

                    // Starts the unattached group on a fresh row; with no attached notes and 58 px
                    // panels, the first panel lands at y = 5 + 58 + 3 + 3 = 69.
                    if (i == this._maxattachedindex + 1) // separate first not attached line
                    {
                        x = 3;
                        y = y + h + dy_space;
                    }
                    else if ((x + w) > reflowlen) // reflow
                    {
                        x = 3;
                        y = y + h + dy_space;

                    }

                    if (i == this._maxattachedindex + 1) // separate first not attached line
                    {
                        this._seplineat = y + 1;
                        y = y + dy_space;
                        // Reflow stops at the first panel whose row begins below the control's
                        // bottom and hides that panel.
                        reflowlen = width;
                    }

                    // check we are done
                    if (y > this.Height)
                    {
                        panel.Visible = false;
                        break;
                    }

                    panel.Location = new System.Drawing.Point(x, y);

                    // The first Value × 3 panels are positioned but hidden, so a scroll value of 2
                    // starts the visible strip at the seventh panel.
                    if (i >= offset)
                    {

                        panel.Visible = true;

                        x = x + w + dx_space;

                        if (x > maxit)
                            maxit = x;

                        if (isattached == true)
                        {
                            icon.Picture = this.imageListAddAttached.Images[1]; //attachedl
                        }
                        else
                        {
                            icon.Picture = this.imageListAddAttached.Images[0]; // add
                        }

                    }
                    else
                    {
                        panel.Visible = false;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Touches only non-addable photo and site-graph notes. With thumbs on it loads the note's
        /// file and scales it to fit 32 × 32; with thumbs off it restores the type icon. A load
        /// failure shows the photo icon instead.
        /// </summary>
        public void ShowThumbs(Boolean thumbs)
	    {
		    for (int i = 0; i < this._notes.Count; i++)
		    {
			    NoteTagData ntd = (NoteTagData) _notes[i];

			    if (ntd.Addable == false)
			    {
				    if (ntd.Type == Notes.NoteType.NPHOTO || ntd.Type == Notes.NoteType.NSITEGRAPH )
				    {
					    // force as Photo
					    NoteButton pb = (NoteButton) _picbuttons[i];

                        // add first image thumbnaiil for entry
					    try
					    {
						    if (thumbs == true)
						    {
							    Bitmap tbmp = ImageRelated.Load(ntd.NotePath); // pathname if change

							    Image tiny = ImageRelated.ScaleToMax(tbmp, 32, 32); // 32 x 32 has too many blanks
    			               
							    pb.Picture = tiny;
							    // The full-size bitmap is released once the scaled copy is
							    // assigned.
							    tbmp.Dispose();
						    }
						    else
						    {
							    pb.Picture = GetNoteImage(ntd.Type);
						    }
					    }
	 				    catch (Exception) // custom pict
					    {
						    Image image = GetNoteImage(Notes.NoteType.NPHOTO);
	
                            pb.Picture = image;
					    }

	                    pb.Refresh();
				    }
			    }
		    }
	    }
        private void vScrollBar1_Scroll(object sender, System.Windows.Forms.ScrollEventArgs e)
        {
            this.Reflow();
        }

        private void NoteDisplay_DragOver(object sender, System.Windows.Forms.DragEventArgs e)
        {
            // Offers a copy only for dragged files; everything else is refused.
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
                e.Effect = DragDropEffects.Copy;
            else
                e.Effect = DragDropEffects.None;

        }

        Boolean _issite = false;

        public Boolean IsSite
        {
            set
            {
                _issite = value;
            }
       }
       

        /// <summary>
        /// Does nothing until Notes has been set. Each dropped file goes to NoteManager with the
        /// site or location short name, chosen by IsSite. Reload is raised even when the drop held
        /// no files.
        /// </summary>
        private void NoteDisplay_DragDrop(object sender, System.Windows.Forms.DragEventArgs e)
        {

            if (_notesref == null)
                return;

            String locname = "location";

            if (_issite == true)
            {
                locname = _notesref.ShortSiteName;
            }
            else
            {
                locname = _notesref.ShortLocationName;
            }

            // Ok
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                // Extract string 
                String[] asFileNamePaths = (String[])(e.Data.GetData(DataFormats.FileDrop));

                foreach (String sFileNamePath in asFileNamePaths)
                {
                    NoteManager.DoDragDrop(sFileNamePath, _notesref, locname); // no race in locnames


                }
            }
            // reload
            if (NoteSelected != null)
            {
                NoteSelectedArgs arg = new NoteSelectedArgs(null, NoteClickActions.Reload, false);
                NoteSelected(this, arg);
            }

        }


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
                if (components != null)
                {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}


		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NoteDisplay));
			this.imageListAddAttached = new System.Windows.Forms.ImageList(this.components);
			this.imagesNotes = new System.Windows.Forms.ImageList(this.components);
			this.vScrollBar1 = new System.Windows.Forms.VScrollBar();
			this.SuspendLayout();
			// 
			// imageListAddAttached
			// 
			this.imageListAddAttached.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListAddAttached.ImageStream")));
			this.imageListAddAttached.TransparentColor = System.Drawing.Color.Transparent;
			this.imageListAddAttached.Images.SetKeyName(0, "Add.BMP");
			this.imageListAddAttached.Images.SetKeyName(1, "clip.bmp");
			this.imageListAddAttached.Images.SetKeyName(2, "delete.BMP");
			// 
			// imagesNotes
			// 
			this.imagesNotes.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imagesNotes.ImageStream")));
			this.imagesNotes.TransparentColor = System.Drawing.Color.Transparent;
			this.imagesNotes.Images.SetKeyName(0, "note32_text.bmp");
			this.imagesNotes.Images.SetKeyName(1, "note32_draw.bmp");
			this.imagesNotes.Images.SetKeyName(2, "note32_cal.bmp");
			this.imagesNotes.Images.SetKeyName(3, "note32_event.bmp");
			this.imagesNotes.Images.SetKeyName(4, "note32_fieldform.bmp");
			this.imagesNotes.Images.SetKeyName(5, "note32_photo.bmp");
			this.imagesNotes.Images.SetKeyName(6, "note32_audio.bmp");
			this.imagesNotes.Images.SetKeyName(7, "note32_custom.bmp");
			this.imagesNotes.Images.SetKeyName(8, "WB_MinMaxAvg.bmp");
			this.imagesNotes.Images.SetKeyName(9, "note32_video.bmp");
			this.imagesNotes.Images.SetKeyName(10, "note32_stats.bmp");
			this.imagesNotes.Images.SetKeyName(11, "note32_exp.bmp");
			this.imagesNotes.Images.SetKeyName(12, "note32_dataform.bmp");
			// 
			// vScrollBar1
			// 
			this.vScrollBar1.Dock = System.Windows.Forms.DockStyle.Right;
			this.vScrollBar1.Location = new System.Drawing.Point(168, 0);
			this.vScrollBar1.Name = "vScrollBar1";
			this.vScrollBar1.Size = new System.Drawing.Size(16, 150);
			this.vScrollBar1.TabIndex = 0;
			this.vScrollBar1.Scroll += new System.Windows.Forms.ScrollEventHandler(this.vScrollBar1_Scroll);
			// 
			// NoteDisplay
			// 
			this.AllowDrop = true;
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
			this.Controls.Add(this.vScrollBar1);
			this.Name = "NoteDisplay";
			this.Size = new System.Drawing.Size(184, 150);
			this.DragOver += new System.Windows.Forms.DragEventHandler(this.NoteDisplay_DragOver);
			this.DragDrop += new System.Windows.Forms.DragEventHandler(this.NoteDisplay_DragDrop);
			this.Resize += new System.EventHandler(this.NoteDisplay_Resize);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
