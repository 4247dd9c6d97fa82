/*
 * Shows a row of 16-pixel note buttons followed by Site Notes, Note Manager and Review Photos
 * links, and forwards their clicks as its own events. AddNotes rebuilds the row from scratch
 * through ClearNotes, using _xpos and _ypos as a layout cursor that moves 18 pixels per added
 * button. When the row would not fit the parent, all buttons are dropped and only the Note Manager
 * link remains. Both the Site Notes and Note Manager links raise NoteManagerLinkClicked.
 */
using System;
using System.Windows.Forms;

namespace com.PrineRex.RENTALIX
{
    //NoteToolBar is a toolbar which displays note buttons
    //AddNotes is used to set up you notes of interest.

    public class NoteToolBar : System.Windows.Forms.UserControl
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.LinkLabel linkLabelNoteManager;
        private System.Windows.Forms.LinkLabel linkLabelSiteNotes;
        private System.Windows.Forms.LinkLabel linkLabelPhotoReview;

        /// <summary>
        /// AutoSize is turned off so the toolbar keeps its own size as buttons are added.
        /// </summary>
        public NoteToolBar()
        {

            InitializeComponent();
           
            this.AutoSize = false;
            this.AutoScaleMode = AutoScaleMode.Font;
        }

        /// <summary>
        /// Layout cursor for the next button. ClearNotes resets both values to 3, and _ypos is not
        /// advanced in this class, so all buttons sit on one row.
        /// </summary>
        int _xpos = 3;
        int _ypos = 3;


        /// <summary>
        /// Disposes every child except the three link labels, then re-adds the labels to the
        /// emptied collection. Site Notes and Note Manager are hidden here, while Review Photos
        /// keeps its visibility until AddNotes sets it.
        /// </summary>
        public void ClearNotes()
        {
            for (int i = this.Controls.Count - 1; i >= 0; i--)
            {
                Control c = this.Controls[i];
                if (c != linkLabelNoteManager && c != linkLabelSiteNotes && c != linkLabelPhotoReview)
                {
                    c.Dispose();
                }
            }
            this.Controls.Clear();
            _xpos = 3;
            _ypos = 3;
            linkLabelNoteManager.Visible = false;
            linkLabelSiteNotes.Visible = false;
            this.Controls.Add(linkLabelNoteManager);

            this.Controls.Add(linkLabelSiteNotes);

            this.Controls.Add(linkLabelPhotoReview);
        }

        /// <summary>
        /// Parent must be set, because its width bounds the row. Button IDs count up from 1, and
        /// the Stats button takes 1 when statsinfo is given.
        /// </summary>
        public void AddNotes(FileLocation.NoteTagData[] notes, bool hassitenotes, object statsinfo,string locationpath)
        {
            ClearNotes();

            int buttonid = 1;

            if (statsinfo != null)
            {
                NoteButton nb2 = new NoteButton();
                nb2.SiteNote = false;
                FileLocation.NoteTagData statsntd
                    = new FileLocation.NoteTagData(FileLocation.Notes.NoteType.STATS, locationpath, "Stats", false);
                statsntd.Data = statsinfo;
                nb2.NoteTag = statsntd;
                nb2.ButtonID = buttonid++;
                nb2.Size = new System.Drawing.Size(16, 16);
                nb2.Location = new System.Drawing.Point(_xpos, _ypos);
                nb2.NoteButtonClicked += new NoteButtonClickedHandler(nb_NoteButtonClicked);
                _xpos += 18;
                this.Controls.Add(nb2);
            }

            bool donephotos = false;
            if (notes != null)
            {
                foreach (FileLocation.NoteTagData n in notes)
                {
                    NoteButton nb = new NoteButton();
                    nb.SiteNote = false;
                    nb.NoteTag = n;
                    nb.ButtonID = buttonid++;
                    nb.Size = new System.Drawing.Size(16, 16);
                    nb.Location = new System.Drawing.Point(_xpos, _ypos);
                    nb.NoteButtonClicked += new NoteButtonClickedHandler(nb_NoteButtonClicked);

                    // Only the first PHOTO note gets a visible button; later photo buttons are
                    // created but not added, and donephotos later decides whether Review Photos is
                    // shown.
                    if (n.Type == FileLocation.Notes.NoteType.PHOTO)
                    {
                        if (donephotos == false)
                        {
                            _xpos += 18;
                            this.Controls.Add(nb);
                        }

                        donephotos = true;

                    }
                    else
                    {
                        _xpos += 18;
                        this.Controls.Add(nb);
                    }

                    // The check keeps 90 pixels free. With a parent 300 wide, after 12 added
                    // buttons _xpos is 3 + 12×18 = 219, and 219 + 90 exceeds 300, so every
                    // NoteButton is disposed and only the Note Manager link is shown at (6, 6).
                    if (_xpos + 90 > this.Parent.Width)
                    {
                        for (int i = this.Controls.Count - 1; i >= 0; i--)
                        {
                            if (this.Controls[i] is NoteButton)
                                this.Controls[i].Dispose();
                        }
                        this.Controls.Clear();
                        linkLabelNoteManager.Location = new System.Drawing.Point(6, 6);
                        linkLabelNoteManager.Visible = true;
                        this.Controls.Add(linkLabelNoteManager);
                        return;
                    }

                }
            }

            // The site link sits 25 pixels after the last button, and the cursor moves past its
            // width so the Note Manager link lands another 25 pixels further on.
            if (hassitenotes == true)
            {
                _xpos += 25;

                linkLabelSiteNotes.Visible = true;

                linkLabelSiteNotes.Location = new System.Drawing.Point(_xpos, 6);
                _xpos += linkLabelSiteNotes.Width;

            }
            else
            {
                linkLabelSiteNotes.Visible = false;
            }

            linkLabelNoteManager.Location = new System.Drawing.Point(_xpos + 25, 6);
            linkLabelNoteManager.Visible = true;

            // Review Photos is placed 140 pixels past the cursor and is visible only if at least
            // one PHOTO note was seen.
            linkLabelPhotoReview.Location = new System.Drawing.Point(_xpos + 140, 6);
            linkLabelPhotoReview.Visible = donephotos;

        }


        public event NoteButtonClickedHandler NoteButtonClicked;

        /// <summary>
        /// Re-raises each button's click with the toolbar as sender and the button's arguments
        /// unchanged.
        /// </summary>
        void nb_NoteButtonClicked(object sender, NoteButtonArgs arg)
        {
            if (this.NoteButtonClicked != null)
            {
                NoteButtonClicked(this, arg);
            }
        }

        public delegate void NoteManagerLinkHandler(object sender, EventArgs arg);
        public event NoteManagerLinkHandler NoteManagerLinkClicked;

        private void linkLabelNoteManager_LinkClicked(object sender, EventArgs e)
        {
            if (this.NoteManagerLinkClicked != null)
            {
                NoteManagerLinkClicked(this, e);
            }
        }
     
        private void linkLabelNoteManager_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            if (this.NoteManagerLinkClicked != null)
            {
                NoteManagerLinkClicked(this, e); ;
            }
        }

        /// <summary>
        /// Site Notes raises NoteManagerLinkClicked as well, with the toolbar as sender.
        /// </summary>
        private void linkLabelSiteNotes_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            if (this.NoteManagerLinkClicked != null)
            {
                NoteManagerLinkClicked(this, e);
            }
        }

        public delegate void ReviewPhotoLinkHandler(object sender, EventArgs arg);
        public event ReviewPhotoLinkHandler ReviewPhotoLinkClicked;

        private void linkLabelPhotoReview_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            if (ReviewPhotoLinkClicked!= null)
            {
                ReviewPhotoLinkClicked(this, e);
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
            this.linkLabelNoteManager = new System.Windows.Forms.LinkLabel();
            this.linkLabelSiteNotes = new System.Windows.Forms.LinkLabel();
            this.linkLabelPhotoReview = new System.Windows.Forms.LinkLabel();
            this.SuspendLayout();
            // 
            // linkLabelNoteManager
            // 
            this.linkLabelNoteManager.AutoSize = true;
            this.linkLabelNoteManager.Location = new System.Drawing.Point(459, 7);
            this.linkLabelNoteManager.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.linkLabelNoteManager.Name = "linkLabelNoteManager";
            this.linkLabelNoteManager.Size = new System.Drawing.Size(98, 17);
            this.linkLabelNoteManager.TabIndex = 0;
            this.linkLabelNoteManager.TabStop = true;
            this.linkLabelNoteManager.Text = "Note Manager";
            this.linkLabelNoteManager.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelNoteManager_LinkClicked);
            // 
            // linkLabelSiteNotes
            // 
            this.linkLabelSiteNotes.AutoSize = true;
            this.linkLabelSiteNotes.Location = new System.Drawing.Point(261, 7);
            this.linkLabelSiteNotes.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.linkLabelSiteNotes.Name = "linkLabelSiteNotes";
            this.linkLabelSiteNotes.Size = new System.Drawing.Size(73, 17);
            this.linkLabelSiteNotes.TabIndex = 1;
            this.linkLabelSiteNotes.TabStop = true;
            this.linkLabelSiteNotes.Text = "Site Notes";
            this.linkLabelSiteNotes.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelSiteNotes_LinkClicked);
            // 
            // linkLabelPhotoReview
            // 
            this.linkLabelPhotoReview.AutoSize = true;
            this.linkLabelPhotoReview.Location = new System.Drawing.Point(656, 7);
            this.linkLabelPhotoReview.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.linkLabelPhotoReview.Name = "linkLabelPhotoReview";
            this.linkLabelPhotoReview.Size = new System.Drawing.Size(101, 17);
            this.linkLabelPhotoReview.TabIndex = 2;
            this.linkLabelPhotoReview.TabStop = true;
            this.linkLabelPhotoReview.Text = "Review Photos";
            this.linkLabelPhotoReview.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelPhotoReview_LinkClicked);
            // 
            // NoteToolBar
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.linkLabelPhotoReview);
            this.Controls.Add(this.linkLabelSiteNotes);
            this.Controls.Add(this.linkLabelNoteManager);
            this.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.Name = "NoteToolBar";
            this.Size = new System.Drawing.Size(859, 30);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
