/*
 * Modal window that lists one location's photos or videos as a paged grid of PhotoReview tiles.
 * Each LayoutPhotos call clears the panel and rebuilds it: a location label first, then tiles
 * filled left to right and wrapped into rows. Layout stops at the first tile that does not fit
 * vertically. Back and next buttons shift _startatphoto and lay out again. Tile events either
 * rebuild the grid (Refresh) or record the chosen path in Selected and close the dialog with OK
 * (ViewPC).
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
    public class PhotoReviewForm : Form
    {
        /// <summary>
        /// Stays empty unless a tile is viewed before the dialog closes.
        /// </summary>
        public string Selected
        {
            get
            {
                return _selectedPhoto;
            }
        }

        private Notes _notes;

        string _selectedPhoto = "";
        PhotoReview.ReviewMode _reviewmode;
        private string _locname = "";
        Color _background = Color.FromArgb(0, 25, 64);
        /// <summary>
        /// _startatphoto is the index of the first tile shown. _numphotosperpanel is how many tiles
        /// the last layout placed, and both paging buttons step by it.
        /// </summary>
        int _startatphoto = 0;
        int _numphotosperpanel = 1;

        public PhotoReviewForm(string locname, PhotoReview.ReviewMode reviewmode)
        {
            _locname = locname;
            _reviewmode = reviewmode;
            InitializeComponent();
            if (reviewmode == PhotoReview.ReviewMode.Photo)
            {
                this.Text = "Review Photos";
            }
            if (reviewmode == PhotoReview.ReviewMode.Video)
            {
                this.Text = "Review Videos";
            }
            this.BackColor = _background;
            this.panelWolfDialog.BackColor = _background;
            this.ControlBox = true;
            this.LayoutPhotos();
        }

        private void LayoutPhotos()
        {
            // Notes is rebuilt on every layout, so deleted files and edited captions are read
            // afresh.
            _notes = new Notes(_locname);
            string[] photos;
            if (_reviewmode == PhotoReview.ReviewMode.Photo)
            {
                photos = _notes.FindPhotoNotes(true);
            }
            else
            {
                photos = _notes.FindVideoNotes();
            }

            int xdistance = 5;  //across, then next row
            int ydistance = 5;

            this.panelWolfDialog.Controls.Clear();
            int labheight = 15;
            Label lab = new Label();
            lab.Name = "LocName";
            lab.Text = StringRelated.SensibleSiteAndLocationName(_locname);
            lab.Size = new Size(this.panelWolfDialog.Width -10, labheight);
            lab.Location = new Point(xdistance, 2);
            lab.ForeColor = Color.White;
            lab.Font = FontManager.GetFont(FontManager.FontSize.Size3);
            this.panelWolfDialog.Controls.Add(lab);

            // With no list, only the label appears, no paging buttons are added and the page size
            // keeps its old value.
            if (photos == null)
            {
                return;
            }

            int curx = xdistance;
            int cury = ydistance + lab.Height + 5;
            bool morefiles = false;

            int phindex = 0;
            // Clamps the start so the last page holds at least two files: with 5 files and a start
            // of 6 it becomes 3. With fewer than two files the start goes negative, and every file
            // passes the index test below.
            if (_startatphoto > photos.Length - 2)
            {
                _startatphoto = photos.Length - 2;
            }
            foreach (string photo in photos)
            {
                if(phindex >= _startatphoto)
                { 
                    PhotoReview pr = new PhotoReview(this, photo, _reviewmode);
                    pr.TheBackgroundColor = _background;
                    pr.Size = new Size(150, 170);

                    // Wrapping in the 704-wide panel: tiles land at x = 5, 160, 315, 470 and 625,
                    // and 625 + 150 > 704, so each row holds four tiles.
                    if (curx + pr.Width > this.panelWolfDialog.Width)
                    {
                        curx = xdistance;
                        cury += pr.Height;
                        cury += ydistance;
                    }
                    // Rows start at y = 25, 200 and 375. The next row at 550 needs 720 > 564, so a
                    // page holds 12 tiles. Breaking leaves phindex on the first tile that did not
                    // fit.
                    if (cury + pr.Height > this.panelWolfDialog.Height)
                    {
                        morefiles = true;
                        break;
                    }
                    pr.Location = new Point(curx, cury);
                    pr.Name = "PhotoReview" + phindex.ToString();
                    pr.PhotoClicked += new PhotoReviewPhotoClickedHandler(pr_PhotoClicked);
                    this.panelWolfDialog.Controls.Add(pr);

                    curx += pr.Width;
                    curx += xdistance;
                }
                phindex++;
            }
            // Counts the tiles placed: starting at 0 and breaking at index 12 gives 12. The floor
            // of 1 makes next always move forward.
            _numphotosperpanel = phindex - Math.Max(_startatphoto, 0);
            if (_numphotosperpanel < 1)
                _numphotosperpanel = 1;

            if (_startatphoto > 0)
            {
                Button b = new Button();
                b.Name = "PBBACK";
                b.ImageList = this.imageList1;
                b.ImageIndex = 0;
                b.Size = new Size(32, 32);
                b.Location = new Point(4, this.panelWolfDialog.Height - 32 - ydistance);
                b.Click += pb_ClickBACK;
                b.BackColor = this.panelWolfDialog.BackColor;
                this.panelWolfDialog.Controls.Add(b);
            }

            if (morefiles)
            {
                Button b = new Button();
                b.Name = "PBNEXT";
                b.BackColor = this.panelWolfDialog.BackColor;
                b.ImageList = this.imageList1;
                b.ImageIndex = 1;
                b.Size = new Size(32, 32);
                b.Location = new Point(this.panelWolfDialog.Width - 32 - xdistance, this.panelWolfDialog.Height - 32 - ydistance);
                b.Click += pb_ClickNEXT;
                this.panelWolfDialog.Controls.Add(b);
            }

        }

        void pb_ClickBACK(object sender, EventArgs e)
        {
            // Steps back by the size of the current page, never below zero. For example, from a
            // start of 12 showing 8 tiles, it goes to 4.
            _startatphoto = _startatphoto - _numphotosperpanel;
            if (_startatphoto < 0)
                _startatphoto = 0;
            this.LayoutPhotos();
        }
        void pb_ClickNEXT(object sender, EventArgs e)
        {
            _startatphoto = _startatphoto + _numphotosperpanel;
            this.LayoutPhotos();
        }

        void pr_PhotoClicked(object sender, PhotoReviewPhotoClickedArgs arg)
        {
            if (arg.Action == PhotoReviewPhotoClickedArgs.PhotoReviewAction.Refresh)
            {
                this.LayoutPhotos();
            }
            if (arg.Action == PhotoReviewPhotoClickedArgs.PhotoReviewAction.ViewPC)
            {
                _selectedPhoto = arg.PhotoPath;
                // Setting DialogResult closes the form when it was opened with ShowDialog.
                this.DialogResult = DialogResult.OK;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Panel panelWolfDialog;
        private ImageList imageList1;

        /// <summary>
        /// The designer turns the control box off, but the constructor turns it back on and
        /// replaces the title to match the mode.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PhotoReviewForm));
            this.panelWolfDialog = new System.Windows.Forms.Panel();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.SuspendLayout();
            // 
            // panelWolfDialog
            // 
            this.panelWolfDialog.Location = new System.Drawing.Point(5, 5);
            this.panelWolfDialog.Margin = new System.Windows.Forms.Padding(4);
            this.panelWolfDialog.Name = "panelWolfDialog";
            this.panelWolfDialog.Size = new System.Drawing.Size(704, 564);
            this.panelWolfDialog.TabIndex = 0;
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "wb_back.bmp");
            this.imageList1.Images.SetKeyName(1, "wb_next.bmp");
            // 
            // PhotoReviewForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(120F, 120F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(714, 570);
            this.ControlBox = false;
            this.Controls.Add(this.panelWolfDialog);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PhotoReviewForm";
            this.Text = "PhotoReviewForm";
            this.ResumeLayout(false);

        }
    }
}
