/*
 * Shows a dialog with two note panels: one for a single location's notes and one for a chosen
 * entry of an array of site notes, picked by a row of buttons. The constructor only wires up the
 * two NoteDisplay controls and starts a timer. Its single tick builds the selector buttons and
 * fills both panels, so content appears just after the form opens. Clicking an icon sets Selected.
 * Open or a double-click ends the dialog by setting DialogResult to Yes for add, OK for edit, or
 * Cancel when nothing is selected; the caller reads that result together with Selected. The static
 * DoDragDrop attaches a dropped file to a Notes object according to the extension found in its
 * name.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace com.PrineRex.RENTALIX
{
    public class NoteManager : System.Windows.Forms.Form
    {
        /// <summary>
        /// Opaque payload copied onto the Stats icon's Data every time the location panel is
        /// rebuilt; it must be set before the timer fires to appear on the first fill.
        /// </summary>
        private object _statsdata;
        public object StatsData { set { _statsdata = value; } }
        private System.Drawing.Font _normalfont = new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 8, 
            System.Drawing.FontStyle.Regular);
        /// <summary>
        /// Highlight for the active selector button. _regularcolor is replaced by a new button's
        /// default background in timerInit_Tick when location notes exist, and otherwise stays
        /// Gray.
        /// </summary>
        private System.Drawing.Color _selectedcolor = System.Drawing.Color.LightYellow;
        private System.Drawing.Color _regularcolor = System.Drawing.Color.Gray;
        /// <summary>
        /// Either notes source may be null; the matching panel is then disabled instead of filled.
        /// </summary>
        private com.PrineRex.FileLocation.Notes _notes;
        private com.PrineRex.FileLocation.Notes[] _sitenotes;
        /// <summary>
        /// Index into _sitenotes of the site shown in the lower panel. It starts at 0, which
        /// matches the button highlighted at start, and changes only in b_SiteClick.
        /// </summary>
        private int _selectedsitenotepos;

        /// <summary>
        /// Last icon chosen in either panel; each selection handler clears the other panel's
        /// highlight, so this refers to one note at a time.
        /// </summary>
        private com.PrineRex.FileLocation.NoteTagData _selected;
        public com.PrineRex.FileLocation.NoteTagData Selected { get { return _selected; } }

        private NoteDisplay _locnotedisplay;
        private NoteDisplay _sitenotedisplay;

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Button buttonOPEN;
        private System.Windows.Forms.Button buttonDelete;
        private System.Windows.Forms.Panel panelNoteDisplayLOC;
        private System.Windows.Forms.Panel panelNoteDisplaySITE;
        private System.Windows.Forms.CheckBox checkBoxThumbs;
        private System.Windows.Forms.Timer timerInit;
        private System.Windows.Forms.Panel panelSiteButtons;
        private System.Windows.Forms.Panel panelLocButton;
        private System.Windows.Forms.Label labelSite;
        private System.Windows.Forms.Label labelLoc;


        /// <summary>
        /// Stores the notes before InitializeComponent runs; filling the panels is deferred to
        /// timerInit_Tick, which the enabled timer runs after its 200 ms interval.
        /// </summary>
        public NoteManager(string name, com.PrineRex.FileLocation.Notes notes, com.PrineRex.FileLocation.Notes[] sitenotes)
        {
            _notes = notes;
            _sitenotes = sitenotes;
            InitializeComponent();
            
            
            com.PrineRex.Utilities.FormsRelated.StandardFormSettings(this);

            _locnotedisplay = new NoteDisplay();
            _locnotedisplay.NoteSelected += new NoteDisplay.NoteSelectedHandler(_locnotedisplay_NoteSelected);
            _locnotedisplay.Dock = DockStyle.Fill;
            panelNoteDisplayLOC.Controls.Add(_locnotedisplay);

            _sitenotedisplay = new NoteDisplay();
            // Marks the lower display as the site panel; its selections are routed to
            // _sitenotedisplay_NoteSelected.
            _sitenotedisplay.IsSite = true;
            _sitenotedisplay.NoteSelected += new NoteDisplay.NoteSelectedHandler(_sitenotedisplay_NoteSelected);
            _sitenotedisplay.Dock = DockStyle.Fill;
            panelNoteDisplaySITE.Controls.Add(_sitenotedisplay);

            timerInit.Enabled = true;

          
        }
        /// <summary>
        /// Rebuilds the location panel from _notes by clearing its icons, adding one per note and
        /// file name, then appending a Stats icon that carries _statsdata. The Stats icon is added
        /// only when GetAllNotesAndFileNames returns a non-null array. Refresh and Reflow then
        /// repaint and re-lay the icons.
        /// </summary>
        void InitLocNotes()
        {
            if(_notes == null)
            {
                _locnotedisplay.Enabled = false;
                return;
            }

            _locnotedisplay.Enabled = true;
            _locnotedisplay.Notes = _notes; 
            _locnotedisplay.ClearItems();
            com.PrineRex.FileLocation.NoteTagData[] notes = _notes.GetAllNotesAndFileNames();
            if(notes != null)
            {
                
                foreach(com.PrineRex.FileLocation.NoteTagData n in notes)
                {
                    _locnotedisplay.AddIcon(n,true);
                }


                // The Stats entry is not backed by a file; it is built from the location's full
                // name and takes its content from _statsdata.
                com.PrineRex.FileLocation.NoteTagData statsnote
                    = new com.PrineRex.FileLocation.NoteTagData(
                        com.PrineRex.FileLocation.Notes.NoteType.STATS, 
                        _notes.FullLocationName, "Stats", false, false);
               
                statsnote.Data = _statsdata;
                 _locnotedisplay.AddIcon(statsnote,true);
            }

            _locnotedisplay.Refresh();
            _locnotedisplay.Reflow();
        }

        /// <summary>
        /// pos must be a valid index into _sitenotes; every caller passes _selectedsitenotepos.
        /// Each returned note is flagged as a site note and as not addable before it is shown, so
        /// the Delete and Open handlers treat site entries as existing notes.
        /// </summary>
        void InitSiteNotes(int pos)
        {
            if(_sitenotes == null)
            {
                _sitenotedisplay.Enabled = false; 
                return;
            }

            _sitenotedisplay.Enabled = true;
            _sitenotedisplay.Notes = _sitenotes[pos];
            _sitenotedisplay.ClearItems();
            com.PrineRex.FileLocation.NoteTagData[] notes = _sitenotes[pos].GetAllNotesAndFileNames();
            if (notes != null)
            {
                for (int x = 0; x < notes.Length; x++)
                {
                    notes[x].SiteNote = true;
                    notes[x].Addable = false;
                }
                foreach (com.PrineRex.FileLocation.NoteTagData n in notes)
                {
                    _sitenotedisplay.AddIcon(n,true);
                  
                }
            }

            _sitenotedisplay.Refresh();
            _sitenotedisplay.Reflow();
        }

        void _locnotedisplay_NoteSelected(object sender, NoteDisplay.NoteSelectedArgs arg)
        {
            // Reload rebuilds this panel and reapplies the stored thumbnail setting to both
            // panels, without changing the selection.
            if (arg.nca == NoteDisplay.NoteClickActions.Reload)
            {
                InitLocNotes();
                DefaultThumbState();
                return;
            }


                _selected = arg.ntd;
                _sitenotedisplay.Deselect();
                // A double-click ends the dialog at once; the action reported by the display picks
                // add (Yes) or edit (OK).
                if(arg.isdoubleclick)
                {
                    if (arg.nca == NoteDisplay.NoteClickActions.Add)
                    {
                        DoAdd();
                    }
                    else
                    {
                        DoEdit();
                    }
                }
            }

        void _sitenotedisplay_NoteSelected(object sender, NoteDisplay.NoteSelectedArgs arg)
        {
            // Same flow as the location handler, except that reload uses the currently chosen site
            // index.
            if (arg.nca == NoteDisplay.NoteClickActions.Reload)
            {
                InitSiteNotes(_selectedsitenotepos);
                DefaultThumbState();
                return;
            }

            _locnotedisplay.Deselect();
            _selected = arg.ntd;
            if (arg.isdoubleclick)
            {
                if(arg.nca == NoteDisplay.NoteClickActions.Add)
                {
                    DoAdd();
                }
                else
                {
                    DoEdit();
                }
            }
        }

       

        /// <summary>
        /// Refuses addable entries, which have no attached file to remove, and any note whose type
        /// IsNoteDeletable rejects. Cancel is the default button of the confirmation, so pressing
        /// Enter does not delete.
        /// </summary>
        private void buttonDelete_Click(object sender, System.EventArgs e)
        {
            if (_selected != null)
            {
                if (_selected.Addable == true)
                {
                    MessageBox.Show("The plus icon next to the icon means the " + _selected.Text + 
                        " is NOT attached, but can be added.", 
                        "Delete", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }

                if (FileLocation.Notes.IsNoteDeletable(_selected.Type) == true)
                {
                    string delqa = "Are you sure you want to delete the selected " + _selected.Text + "?";

                    if (DialogResult.Yes == MessageBox.Show(delqa, "Delete",
                        MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,
                        MessageBoxDefaultButton.Button3))
                    {
                       
                        try
                        {
                            // Resetting attributes to Normal clears a read-only flag, which would
                            // otherwise make File.Delete fail.
                            System.IO.FileInfo fi = new System.IO.FileInfo(_selected.NotePath);
                            fi.Attributes = System.IO.FileAttributes.Normal;
                            
                            System.IO.File.Delete(_selected.NotePath);

                            // Both panels are rebuilt because the deleted file may have been
                            // listed in either one.
                            InitLocNotes();
                            InitSiteNotes(_selectedsitenotepos);

                        }
                        catch(Exception)
                        {
                            // Any failure, from the attribute change or the delete, ends in this
                            // single message; thumbnails are still reapplied afterwards.
                            MessageBox.Show("Unable to delete.", "Delete", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }
                        DefaultThumbState();
                    }
                }
                else
                {
                    MessageBox.Show("The " + _selected.Text + " note is not deletable.", "Delete",
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }
        }

        /// <summary>
        /// Addable entries take the add path and existing ones the edit path; with nothing selected
        /// the form closes with Cancel.
        /// </summary>
        private void buttonOPEN_Click_1(object sender, System.EventArgs e)
        {
            if (_selected != null)
            {
                if(_selected.Addable == true)
                {
                    DoAdd();
                }
                else
                {
                    DoEdit();
                }
            }
            else
            {
                this.DialogResult = DialogResult.Cancel;
            }
           
        }

        /// <summary>
        /// Setting DialogResult on a form shown with ShowDialog closes it and returns the value;
        /// Yes here means add, and OK in DoEdit means edit.
        /// </summary>
        void DoAdd()
        {
            this.DialogResult = DialogResult.Yes;
        }
        void DoEdit()
        {
            this.DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Applies the choice to both panels and stores it as 1 or 0 under NM:Thumbs so that
        /// DefaultThumbState can restore it later.
        /// </summary>
        private void checkBoxThumbs_CheckedChanged(object sender, EventArgs e)
        {
            _sitenotedisplay.ShowThumbs(checkBoxThumbs.Checked);
            _locnotedisplay.ShowThumbs(checkBoxThumbs.Checked);

            int thumbs = 0;
            if(checkBoxThumbs.Checked)
            {
                thumbs = 1;
            }
            com.PrineRex.Utilities.RegistryRelated.WriteRENTALIXRegistryItem("NM:Thumbs", thumbs);
        }

        /// <summary>
        /// Reads NM:Thumbs with 0 as the fallback; any positive value checks the box. When Checked
        /// actually changes, CheckedChanged also runs and writes the value back, so the explicit
        /// ShowThumbs calls cover the case where it stays the same.
        /// </summary>
        void DefaultThumbState()
        {
            int thumbs = (int)com.PrineRex.Utilities.RegistryRelated.GetRENTALIXRegistryItem("NM:Thumbs",0);
            checkBoxThumbs.Checked = thumbs > 0;
           
            _sitenotedisplay.ShowThumbs(checkBoxThumbs.Checked);
            _locnotedisplay.ShowThumbs(checkBoxThumbs.Checked);
        }

        
        /// <summary>
        /// Directories, hidden and system files, and files that IsFromLocation reports as already
        /// belonging to the location are ignored. Each extension test is independent, so a name
        /// containing more than one known substring runs every matching attach.
        /// </summary>
        public static void DoDragDrop(string filename, com.PrineRex.FileLocation.Notes notes, string droplabel)
        {
            System.IO.FileAttributes fa = System.IO.File.GetAttributes(filename);

            //if the file is a directory or is marked as a hidden or system file ignore it
            if ((fa & System.IO.FileAttributes.Directory) == System.IO.FileAttributes.Directory)
            {
                return;
            }

            if ((fa & System.IO.FileAttributes.Hidden) == System.IO.FileAttributes.Hidden)
            {
                return;
            }

            if ((fa & System.IO.FileAttributes.System) == System.IO.FileAttributes.System)
            {
                return;
            }

            bool isvalid = false;

            //you can't drop a file from the location itself on the location
            //tried this and it disappeared (no way to get it back)
            if (notes.IsFromLocation(filename) == true)
            {
                return;
            }

            // Contains matches anywhere in the lowered name: "a.JPG" and "a.jpg.bak" both take
            // this branch. Whenever ShowBox returns true for its key, the one-time box explains
            // the drop before the attach runs.
            if (filename.ToLower().Contains(".jpg") == true)
            {
                isvalid = true; ;
                if (com.PrineRex.Utilities.OneTimeBox.ShowBox("DROPPHOTO") == true)
                {
                    com.PrineRex.Utilities.OneTimeBox f2
                        = new Utilities.OneTimeBox("Drop Photos", "Dropping photos will automatically attach photos notes to '" + droplabel + "'.", "DROPPHOTO");
                    f2.ShowDialog();
                }

                notes.AttachPhoto(filename);
            }


            if (filename.ToLower().Contains(".txt") == true)
            {
                isvalid = true;
                if (com.PrineRex.Utilities.OneTimeBox.ShowBox("DROPTXT") == true)
                {
                    com.PrineRex.Utilities.OneTimeBox f2
                        = new Utilities.OneTimeBox("Drop Text", "Dropping text files will automatically attach or update Text notes to the '" + droplabel + "'.", "DROPTXT");
                    f2.ShowDialog();
                }

                // An existing TEXT note triggers an overwrite prompt; any answer other than Yes
                // returns without attaching anything.
                if (notes.HasType(FileLocation.Notes.NoteType.TEXT) == true)
                {
                    if (DialogResult.Yes != MessageBox.Show("There is already a TEXT NOTE attached to '" + droplabel + "', would you like to OVERWRITE IT?", "Overwrite", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation))
                    {
                        return;
                    }

                   
                }
                notes.AttachNote(FileLocation.Notes.NoteType.TEXT, filename);
            }


            if (filename.ToLower().Contains(".wmv") == true)
            {
                isvalid = true;
                if (com.PrineRex.Utilities.OneTimeBox.ShowBox("DROPVID") == true)
                {
                    com.PrineRex.Utilities.OneTimeBox f2
                        = new Utilities.OneTimeBox("Drop Video", "Dropping video files will automatically attach video notes to '" + droplabel + "'.", "DROPVID");
                    f2.ShowDialog();
                }

                notes.AttachVideo(filename);
            }

            if (filename.ToLower().Contains(".rtf") == true)
            {
                isvalid = true;
                if (com.PrineRex.Utilities.OneTimeBox.ShowBox("DROPRTF") == true)
                {
                    com.PrineRex.Utilities.OneTimeBox f2
                        = new Utilities.OneTimeBox("Drop Field Form", "Dropping RTF files will automatically attach field forms to '" + droplabel + "'.", "DROPRTF");
                    f2.ShowDialog();
                }

                notes.AttachFieldForm(filename);
            }


            //dont allow executables or DLLs
            if(filename.ToLower().Contains(".exe") == true || filename.ToLower().Contains(".dll") == true || filename.ToLower().Contains(".lnk") == true)
            {
                isvalid = true;
            }


            // A file that matched none of the known substrings is attached as a user note only
            // after a Yes.
            if (isvalid == false)
            {
                if (DialogResult.Yes != MessageBox.Show("The file you have dropped is not a standard note type, would you like to add it as a Custom Note?", "Custom Note", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation))
                {
                    return;
                }

                notes.AttachUser(filename);
            }
        }

        /// <summary>
        /// Disabling the timer first makes this run once, so a later tick cannot add a second set
        /// of buttons. The single location button is drawn selected.
        /// </summary>
        private void timerInit_Tick(object sender, EventArgs e)
        {
            timerInit.Enabled = false;

            if (_notes != null)
            {
                Button b = new Button();
                // Captures a fresh button's default back color as the unselected color before b is
                // recolored.
                _regularcolor = b.BackColor;
                b.FlatStyle = FlatStyle.Flat;
                b.Size = new System.Drawing.Size(60, 14);
                b.Text = _notes.ShortLocationName;
                b.AutoSize = true;
                b.Location = new System.Drawing.Point(3, 1);
                b.Click += new EventHandler(b_LocNoteClick);
                b.BackColor = _selectedcolor;
                panelLocButton.Controls.Add(b);


            }

            if (_sitenotes != null)
            {
                int x = 3;
                // Buttons are laid out left to right from the last site to the first, so index 0
                // ends up rightmost and is the one highlighted, matching _selectedsitenotepos of
                // 0. An exception while building a button skips only that site's button.
                for (int i = _sitenotes.Length - 1; i >= 0; i--)
                {
                    try
                    {
                        // The label is the last folder of the site's path, cut to 23 characters
                        // plus "...": a 30-character name shows its first 23 characters, then
                        // "...", then the " \ " suffix.
                        string label = com.PrineRex.Utilities.DirectoryRelated.GetLastPath(com.PrineRex.Utilities.DirectoryRelated.GetPath(_sitenotes[i].FullLocationName));
                        if (label.Length > 23)
                        {
                            label = label.Substring(0, 23) + "...";
                        }

                        Button b = new Button();

                        b.FlatStyle = FlatStyle.Flat;
                        b.Size = new System.Drawing.Size(60, 14);
                        b.Text = label + " \\ ";
                        b.AutoSize = true;
                        b.Location = new System.Drawing.Point(x, 1);
                        // Tag carries the array index that b_SiteClick reads back.
                        b.Tag = i;
                        if (i == 0)
                        {
                            b.BackColor = _selectedcolor;
                        }
                        else
                        {
                            b.BackColor = _regularcolor;
                        }
                        b.Enabled = true;
                        b.Click += new EventHandler(b_SiteClick);
                        panelSiteButtons.Controls.Add(b);
                        // The next button starts 2 pixels after this one's right edge.
                        x = x + b.Width + 2;
                    }
                    catch
                    {
                    }
                }
            }

            // Both panels are filled only after the buttons exist, then the stored thumbnail
            // setting is applied.
            InitLocNotes();
            InitSiteNotes(_selectedsitenotepos);
            DefaultThumbState();
        }

        /// <summary>
        /// Resets every selector button to the regular color, highlights the clicked one and
        /// reloads the lower panel for the index in its Tag; any exception is swallowed.
        /// </summary>
        void b_SiteClick(object sender, EventArgs e)
        {
            try
            {
                foreach (object o in panelSiteButtons.Controls)
                {
                    ((Control)o).BackColor = _regularcolor;
                }

                Button b = (Button)sender;
                b.BackColor = _selectedcolor;

                _selectedsitenotepos = (int)b.Tag;
                InitSiteNotes(_selectedsitenotepos);
                DefaultThumbState();
            }
            catch
            {
            }
        }
        /// <summary>
        /// There is only one location, so its button just reloads that panel and reapplies
        /// thumbnails.
        /// </summary>
        void b_LocNoteClick(object sender, EventArgs e)
        {
            InitLocNotes();
            DefaultThumbState();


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
            this.buttonOPEN = new System.Windows.Forms.Button();
            this.buttonDelete = new System.Windows.Forms.Button();
            this.panelNoteDisplayLOC = new System.Windows.Forms.Panel();
            this.panelNoteDisplaySITE = new System.Windows.Forms.Panel();
            this.checkBoxThumbs = new System.Windows.Forms.CheckBox();
            this.timerInit = new System.Windows.Forms.Timer(this.components);
            this.panelSiteButtons = new System.Windows.Forms.Panel();
            this.panelLocButton = new System.Windows.Forms.Panel();
            this.labelSite = new System.Windows.Forms.Label();
            this.labelLoc = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // buttonOPEN
            // 
            this.buttonOPEN.Location = new System.Drawing.Point(805, 612);
            this.buttonOPEN.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.buttonOPEN.Name = "buttonOPEN";
            this.buttonOPEN.Size = new System.Drawing.Size(100, 58);
            this.buttonOPEN.TabIndex = 2;
            this.buttonOPEN.Text = "Open";
            this.buttonOPEN.UseVisualStyleBackColor = true;
            this.buttonOPEN.Click += new System.EventHandler(this.buttonOPEN_Click_1);
            // 
            // buttonDelete
            // 
            this.buttonDelete.Location = new System.Drawing.Point(19, 612);
            this.buttonDelete.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.buttonDelete.Name = "buttonDelete";
            this.buttonDelete.Size = new System.Drawing.Size(100, 58);
            this.buttonDelete.TabIndex = 3;
            this.buttonDelete.Text = "Delete";
            this.buttonDelete.UseVisualStyleBackColor = true;
            this.buttonDelete.Click += new System.EventHandler(this.buttonDelete_Click);
            // 
            // panelNoteDisplayLOC
            // 
            this.panelNoteDisplayLOC.BackColor = System.Drawing.Color.White;
            this.panelNoteDisplayLOC.Location = new System.Drawing.Point(19, 50);
            this.panelNoteDisplayLOC.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.panelNoteDisplayLOC.Name = "panelNoteDisplayLOC";
            this.panelNoteDisplayLOC.Size = new System.Drawing.Size(888, 250);
            this.panelNoteDisplayLOC.TabIndex = 4;
            // 
            // panelNoteDisplaySITE
            // 
            this.panelNoteDisplaySITE.BackColor = System.Drawing.Color.White;
            this.panelNoteDisplaySITE.Location = new System.Drawing.Point(19, 348);
            this.panelNoteDisplaySITE.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.panelNoteDisplaySITE.Name = "panelNoteDisplaySITE";
            this.panelNoteDisplaySITE.Size = new System.Drawing.Size(888, 250);
            this.panelNoteDisplaySITE.TabIndex = 5;
            // 
            // checkBoxThumbs
            // 
            this.checkBoxThumbs.AutoSize = true;
            this.checkBoxThumbs.Location = new System.Drawing.Point(316, 631);
            this.checkBoxThumbs.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.checkBoxThumbs.Name = "checkBoxThumbs";
            this.checkBoxThumbs.Size = new System.Drawing.Size(268, 21);
            this.checkBoxThumbs.TabIndex = 8;
            this.checkBoxThumbs.Text = "Show Photo / Graph Note Thumbnails";
            this.checkBoxThumbs.UseVisualStyleBackColor = true;
            this.checkBoxThumbs.CheckedChanged += new System.EventHandler(this.checkBoxThumbs_CheckedChanged);
            // 
            // timerInit
            // 
            this.timerInit.Interval = 200;
            this.timerInit.Tick += new System.EventHandler(this.timerInit_Tick);
            // 
            // panelSiteButtons
            // 
            this.panelSiteButtons.Location = new System.Drawing.Point(64, 308);
            this.panelSiteButtons.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.panelSiteButtons.Name = "panelSiteButtons";
            this.panelSiteButtons.Size = new System.Drawing.Size(841, 41);
            this.panelSiteButtons.TabIndex = 9;
            // 
            // panelLocButton
            // 
            this.panelLocButton.Location = new System.Drawing.Point(87, 9);
            this.panelLocButton.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.panelLocButton.Name = "panelLocButton";
            this.panelLocButton.Size = new System.Drawing.Size(819, 42);
            this.panelLocButton.TabIndex = 10;
            // 
            // labelSite
            // 
            this.labelSite.AutoSize = true;
            this.labelSite.Location = new System.Drawing.Point(19, 320);
            this.labelSite.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelSite.Name = "labelSite";
            this.labelSite.Size = new System.Drawing.Size(36, 17);
            this.labelSite.TabIndex = 11;
            this.labelSite.Text = "Site:";
            // 
            // labelLoc
            // 
            this.labelLoc.AutoSize = true;
            this.labelLoc.Location = new System.Drawing.Point(16, 18);
            this.labelLoc.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelLoc.Name = "labelLoc";
            this.labelLoc.Size = new System.Drawing.Size(66, 17);
            this.labelLoc.TabIndex = 12;
            this.labelLoc.Text = "Location:";
            // 
            // NoteManager
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(925, 713);
            this.Controls.Add(this.labelLoc);
            this.Controls.Add(this.labelSite);
            this.Controls.Add(this.panelLocButton);
            this.Controls.Add(this.panelSiteButtons);
            this.Controls.Add(this.checkBoxThumbs);
            this.Controls.Add(this.panelNoteDisplaySITE);
            this.Controls.Add(this.panelNoteDisplayLOC);
            this.Controls.Add(this.buttonDelete);
            this.Controls.Add(this.buttonOPEN);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "NoteManager";
            this.Text = "Note Manager";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

    }
}
