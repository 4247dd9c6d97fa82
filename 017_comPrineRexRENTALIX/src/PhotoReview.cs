/*
 * Shows one photo or video as a tile with a thumbnail, a caption link and three icon buttons for
 * delete, caption and view. The constructor picks the thumbnail and caption source by mode, and
 * the mode and file path stay fixed after that. Every user action goes to the host through
 * PhotoClicked. Clicking the picture or the view button sends ViewPC with the file path. Deleting,
 * or closing the caption dialog, sends Refresh with an empty path so the host can rebuild its
 * tiles.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;
using System.IO;

namespace com.PrineRex.RENTALIX
{
    public class PhotoReview : UserControl
    {
        /// <summary>
        /// Selects which Notes helpers are used for the thumbnail, the caption and the companion
        /// files removed on delete.
        /// </summary>
        public enum ReviewMode
        {
            Photo,
            Video
        }

        private System.ComponentModel.IContainer components;

        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Button pictureButtonDEL;
        private System.Windows.Forms.Button pictureButtonCAP;
        private System.Windows.Forms.Button pictureButtonVIEW;
        private System.Windows.Forms.LinkLabel linkLabelCaption;
        private ImageList imageList1;

        private string _photofile = "";
        /// <summary>
        /// Owner window for the delete confirmation box.
        /// </summary>
        private Form _parent;
        private ReviewMode _reviewmode;

        /// <summary>
        /// InitializeComponent must run before any child control is touched; the caption font,
        /// height and colour set after it override the designer values.
        /// </summary>
        public PhotoReview(Form parent, string photofile, ReviewMode mode)
        {
            _reviewmode = mode;
            _parent = parent;
            _photofile = photofile;

            InitializeComponent();
            this.linkLabelCaption.Font = FontManager.GetFont(FontManager.FontSize.Size4);
            this.linkLabelCaption.Height = 12;
            this.linkLabelCaption.ForeColor = Color.White;

            // These indices point into imageList1 as keyed in InitializeComponent: 3 is the
            // alternate play icon for videos and 0 the magnifier for photos.
            if (_reviewmode == ReviewMode.Video)
            {
                pictureButtonVIEW.ImageIndex = 3;
            }
            else
            {
                pictureButtonVIEW.ImageIndex = 0;
            }

            pictureButtonCAP.ImageIndex = 1;
            pictureButtonDEL.ImageIndex = 2;

            if (_reviewmode == ReviewMode.Photo)
            {
                // The photo thumbnail is sized to the picture box, which the designer makes 150 by
                // 109 and docks at the top.
                Image image = ImageRelated.SmartThumbnail(_photofile, pictureBox1.Width, pictureBox1.Height);
                pictureBox1.Image = image;

                // The date returned through the out parameter is ignored; only the caption text is
                // shown.
                DateTime dummy;
                linkLabelCaption.Text = Notes.GetPhotoCaption(_photofile, out dummy);
            }
            if (_reviewmode == ReviewMode.Video)
            {
                Image image = Notes.GetVideoThumbnail(_photofile);
                pictureBox1.Image = image;

                DateTime dummy;
                linkLabelCaption.Text = Notes.GetVideoCaption(_photofile, out dummy);
            }
        }

        /// <summary>
        /// Write-only, so hosts can repaint the tile and its buttons to match their own background.
        /// </summary>
        public Color TheBackgroundColor
        {
            set
            {
                this.BackColor = value;
                this.pictureButtonCAP.BackColor = value;
                this.pictureButtonDEL.BackColor = value;
                this.pictureButtonVIEW.BackColor = value;
                this.linkLabelCaption.BackColor = value;
            }
        }

        public event PhotoReviewPhotoClickedHandler PhotoClicked;

        private void pictureButtonDEL_Click(object sender, EventArgs e)
        {
            string pname = "photo";
            if (_reviewmode == ReviewMode.Video)
            {
                pname = "video";
            }
            // The default button is the third one, Cancel, so pressing Enter backs out; any answer
            // but Yes leaves all files untouched.
            if (DialogResult.Yes != MessageBox.Show(_parent, "Are you sure you want to delete the " + pname + "? There is no undo. Continue?", "Confirm", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3))
            {
                return;
            }

            FileInfo fi = new FileInfo(_photofile);
            // Clearing the attributes lets the delete go through on a read-only file.
            fi.Attributes = FileAttributes.Normal;
            // A failed delete is swallowed so the caption and thumbnail cleanup below still runs.
            try //file may be locked
            {
                fi.Delete();
            }
            catch
            {
            }
            // Removes the caption file and, for videos, the stored thumbnail, but only when they
            // exist; any error in this cleanup is ignored.
            try
            {
                string cappath = "";
                if (_reviewmode == ReviewMode.Photo)
                {
                    cappath = Notes.CaptionPathFromPhoto(_photofile);
                }
                if (_reviewmode == ReviewMode.Video)
                {
                    cappath = Notes.CaptionPathFromVideo(_photofile);
                }

                FileInfo cfi = new FileInfo(cappath);
                if (cfi.Exists)
                {
                    cfi.Delete();
                }
                if (_reviewmode == ReviewMode.Video)
                {
                    cappath = Notes.ThumbnailPathFromVideo(_photofile);
                    cfi = new FileInfo(cappath);
                    if (cfi.Exists)
                    {
                        cfi.Delete();
                    }
                }
            }
            catch
            {
            }

            // Refresh is raised even if the media file itself could not be deleted.
            if (PhotoClicked != null)
            {
                PhotoClicked(this, new PhotoReviewPhotoClickedArgs(PhotoReviewPhotoClickedArgs.PhotoReviewAction.Refresh, ""));
            }
        }

        private void pictureButtonCAP_Click(object sender, EventArgs e)
        {
            DoCaption();
        }
        private void pictureButtonVIEW_Click(object sender, EventArgs e)
        {
            if (PhotoClicked != null)
            {
                PhotoClicked(this, new PhotoReviewPhotoClickedArgs(PhotoReviewPhotoClickedArgs.PhotoReviewAction.ViewPC, _photofile));
            }
        }

        private void linkLabelCaption_Click(object sender, EventArgs e)
        {
            DoCaption();
        }
        /// <summary>
        /// Opens the caption editor modally; its second argument is true only for videos. Refresh
        /// is raised whatever the dialog returns, so the new caption shows up after the host
        /// re-lays its tiles.
        /// </summary>
        private void DoCaption()
        {
            if (_reviewmode == ReviewMode.Photo)
            {
                Caption cap = new Caption(_photofile, false, false);
                cap.ShowDialog();
                if (PhotoClicked != null)
                {
                    PhotoClicked(this, new PhotoReviewPhotoClickedArgs(PhotoReviewPhotoClickedArgs.PhotoReviewAction.Refresh, ""));
                }
            }
            if (_reviewmode == ReviewMode.Video)
            {
                Caption cap = new Caption(_photofile, true, false);
                cap.ShowDialog();
                if (PhotoClicked != null)
                {
                    PhotoClicked(this, new PhotoReviewPhotoClickedArgs(PhotoReviewPhotoClickedArgs.PhotoReviewAction.Refresh, ""));
                }
            }
        }

        private void pictureBox1_Click(object sender, EventArgs e)
        {
            if (PhotoClicked != null)
            {
                PhotoClicked(this, new PhotoReviewPhotoClickedArgs(PhotoReviewPhotoClickedArgs.PhotoReviewAction.ViewPC, _photofile));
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

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PhotoReview));
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.linkLabelCaption = new System.Windows.Forms.LinkLabel();
            this.pictureButtonVIEW = new System.Windows.Forms.Button();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.pictureButtonCAP = new System.Windows.Forms.Button();
            this.pictureButtonDEL = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // pictureBox1
            // 
            this.pictureBox1.Dock = System.Windows.Forms.DockStyle.Top;
            this.pictureBox1.Location = new System.Drawing.Point(0, 0);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(150, 109);
            this.pictureBox1.TabIndex = 15;
            this.pictureBox1.TabStop = false;
            this.pictureBox1.Click += new System.EventHandler(this.pictureBox1_Click);
            // 
            // linkLabelCaption
            // 
            this.linkLabelCaption.Dock = System.Windows.Forms.DockStyle.Top;
            this.linkLabelCaption.Location = new System.Drawing.Point(0, 109);
            this.linkLabelCaption.Name = "linkLabelCaption";
            this.linkLabelCaption.Size = new System.Drawing.Size(150, 20);
            this.linkLabelCaption.TabIndex = 14;
            this.linkLabelCaption.TabStop = true;
            this.linkLabelCaption.Text = "linkLabel1";
            this.linkLabelCaption.Click += new System.EventHandler(this.linkLabelCaption_Click);
            // 
            // pictureButtonVIEW
            // 
            this.pictureButtonVIEW.FlatAppearance.BorderSize = 0;
            this.pictureButtonVIEW.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.pictureButtonVIEW.ImageIndex = 0;
            this.pictureButtonVIEW.ImageList = this.imageList1;
            this.pictureButtonVIEW.Location = new System.Drawing.Point(98, 133);
            this.pictureButtonVIEW.Name = "pictureButtonVIEW";
            this.pictureButtonVIEW.Size = new System.Drawing.Size(32, 32);
            this.pictureButtonVIEW.TabIndex = 11;
            this.pictureButtonVIEW.Click += new System.EventHandler(this.pictureButtonVIEW_Click);
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Fuchsia;
            this.imageList1.Images.SetKeyName(0, "magnifier.png");
            this.imageList1.Images.SetKeyName(1, "caption24.png");
            this.imageList1.Images.SetKeyName(2, "trash24-255.png");
            this.imageList1.Images.SetKeyName(3, "play24-altcolor.png");
            this.imageList1.Images.SetKeyName(4, "play24.png");
            // 
            // pictureButtonCAP
            // 
            this.pictureButtonCAP.FlatAppearance.BorderSize = 0;
            this.pictureButtonCAP.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.pictureButtonCAP.ImageIndex = 1;
            this.pictureButtonCAP.ImageList = this.imageList1;
            this.pictureButtonCAP.Location = new System.Drawing.Point(55, 133);
            this.pictureButtonCAP.Name = "pictureButtonCAP";
            this.pictureButtonCAP.Size = new System.Drawing.Size(32, 32);
            this.pictureButtonCAP.TabIndex = 10;
            this.pictureButtonCAP.Click += new System.EventHandler(this.pictureButtonCAP_Click);
            // 
            // pictureButtonDEL
            // 
            this.pictureButtonDEL.FlatAppearance.BorderSize = 0;
            this.pictureButtonDEL.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.pictureButtonDEL.ImageIndex = 2;
            this.pictureButtonDEL.ImageList = this.imageList1;
            this.pictureButtonDEL.Location = new System.Drawing.Point(12, 133);
            this.pictureButtonDEL.Name = "pictureButtonDEL";
            this.pictureButtonDEL.Size = new System.Drawing.Size(32, 32);
            this.pictureButtonDEL.TabIndex = 9;
            this.pictureButtonDEL.Click += new System.EventHandler(this.pictureButtonDEL_Click);
            // 
            // PhotoReview
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.linkLabelCaption);
            this.Controls.Add(this.pictureButtonVIEW);
            this.Controls.Add(this.pictureButtonCAP);
            this.Controls.Add(this.pictureButtonDEL);
            this.Controls.Add(this.pictureBox1);
            this.Name = "PhotoReview";
            this.Size = new System.Drawing.Size(150, 170);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);

        }
    }
}
