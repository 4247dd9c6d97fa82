/*
 * Shows one logged location as a read-only grid in a child window, with a note toolbar, menus for
 * notes, printing, export, graphs and analysis, and table edits. Both constructors build the
 * controls, wire the toolbar events and then call an Open overload; the file-path overload turns a
 * file into a DataTable and hands it to the table overload, which binds it to the grid and builds
 * the statistics text. Operations that change data (reduction, correction, truncation, time shift)
 * never touch the shown table; each opens a new LocationForm on the result and shares this form's
 * Notes. _table, _notes, _sitenotelist and _statsinfo hold the state that the menu and toolbar
 * handlers read. When the data came from an .lcz archive, a ZipRefreshManager keeps the unpacked
 * copy and repacks it when the form closes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Text;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;
using com.PrineRex.Analysis;
using com.PrineRex.Graph;
using com.PrineRex.Shared.Location;
using System.Diagnostics;
using com.PrineRex.Shared.Sensors;
using com.PrineRex.SerialComs;

namespace com.PrineRex.RENTALIX
{
    /// <summary>
    /// Summary description for LocationForm.
    /// </summary>
    public class LocationForm : System.Windows.Forms.Form, com.PrineRex.Utilities.IWSPCForm
    {
        public const int LOC_AUTO_DECIMAL = 200;
        /// <summary>
        /// Shown by DoEngEff in a OneTimeBox keyed "EnergyEffWiz1", so the text appears only while
        /// OneTimeBox.ShowBox returns true for that key.
        /// </summary>
        public const string ENGEFFINSTRUCTS = "The Energy Savings/ IAQ Balance Wizard uses Carbon Dioxide to analyze the difference between Outdoor Air and the measured CO2. The file you analyze must contain CO2 data recorded in ppm units.\n\n" +
            "From ASHRAE 62-2007: Thus, maintaining a steady-state CO2 concentration in a space no greater than about 700ppm above outdoor air levels will indicate that a substantial majority of visitors entering a space will be satisfied with respect to bioeffluents (body odor). A more detailed discussion of bioeffluents, as well as the use of indoor air CO2 to estimate building ventilation rates, is contained in ASTM Standard D6245.";
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.MainMenu childMenu;
        private System.Windows.Forms.MenuItem menuItemFilePrint;
        private System.Windows.Forms.MenuItem menuItemFileClose;
        private System.Windows.Forms.MenuItem menuItemFile;
        private System.Windows.Forms.MenuItem menuItemFilePreview;
        private System.Windows.Forms.MenuItem menuItem1;
        private System.Windows.Forms.MenuItem menuItemEditCopy;
        private System.Windows.Forms.MenuItem menuItemFileSaveExcel;
        private ImageList NotesImageList;
        /// <summary>
        /// Lines of statistics text passed to the note toolbar, the NoteManager and the trend-log
        /// window; set to a single message for an empty table and to null when
        /// DataRelated.Statistics throws.
        /// </summary>
        private string[] _statsinfo = null;
        public DataTable TheTable
        {
            get { return _table; }
        }
        public C1.Win.C1FlexGrid.C1FlexGrid TheGrid
        {
            get { return _grid; }
        }

        public Notes TheNotes
        {
            get { return _notes; }
        }

        public string FileName
        {
            get { return _filename; }
        }

        /// <summary>
        /// The table bound to the grid. Every menu operation reads it, and most of them return
        /// early when it is null, which is the case for a location file with no logged data.
        /// </summary>
        private DataTable _table = null;
        private string _filename = "";
        private Notes _notes = null;
        /// <summary>
        /// Every operation that changes the data, and the XY scatter graph, refuses to run unless
        /// this is Plottable; DoMakeGraph instead opens MakeGraph with no table.
        /// </summary>
        private AllowedPlotTypes _plottable = AllowedPlotTypes.Plottable;
        public enum AllowedPlotTypes
        {
            Plottable = 0,
            BarGraph = 1,
            None = 2
        }
        public AllowedPlotTypes Plottable
        {
            get { return _plottable; }
            set { _plottable = value; }
        }

        #region DeviceDataSite Notes Support

        private MenuItem menuItemLoggerInfo;
        private MenuItem menuItemKFactor;
        private MenuItem menuItemAutoStats;
        private MenuItem menuItemTimeCorrections;
        private MenuItem menuItemLast4;
        private MenuItem menuItemLast8;
        private MenuItem menuItemLast24;
        private MenuItem menuItemReviewPhotos;
        private MenuItem menuItemQuickReport;

        /// <summary>
        /// Site-level Notes objects for the location, or null. Site photo and text actions always
        /// use the first entry, and UpdateNotesIcons counts items across all entries.
        /// </summary>
        private Notes[] _sitenotelist = null;
        /// <summary>
        /// Indexes _sitenotelist directly, so it throws when the list is null or pos is past its
        /// end; callers inside try blocks depend on that to abort.
        /// </summary>
        protected Notes GetSiteNote(int pos) { return _sitenotelist[pos]; }

        private C1.Win.C1FlexGrid.C1FlexGrid _grid;
        private MenuItem menuItemGraph;
        private MenuItem menuItemXY;
        private MenuItem menuItem2;
        public MenuItem menuItemEditDownsample;
        private MenuItem menuItemXYNoTime;
        private MenuItem menuItemPageSetup;
        private MenuItem menuItemEditCorrectTime;
        private MenuItem menuItemCopyGrid;
        private MenuItem menuItemFileNote;
        private MenuItem menuItemNotesAttachPhoto;
        private MenuItem menuItemAddEvents;
        private MenuItem menuItemFileNotesEditText;
        private MainForm _mainform = null;
        private MenuItem menuItemFileNotesSiteNotes;
        private MenuItem menuItemFileNoteSiteNotesTextNote;
        private MenuItem menuItemFileNotesSiteNotesAttachPhoto;
        private Label labelEmpty;
        private MenuItem menuItemFileNotesNoteManager;
        private MenuItem menuItemAnalyze;
        private MenuItem menuItemEnergyEfficiency;
        private NoteToolBar noteToolBar1;
        private MenuItem menuItem3;
        private MenuItem menuItem4;
        private MenuItem menuItemNoteManager;
        /// <summary>
        /// Replaces the site note list from the given path and refreshes the toolbar icons. If
        /// GetSiteNotes throws, the old list and icons are kept and the error is discarded.
        /// </summary>
        public void SetSiteNoteForSiteTable(string virtuallocpath)
        {
            try
            {
                _sitenotelist = Notes.GetSiteNotes(virtuallocpath);
                UpdateNotesIcons();
            }
            catch { }
        }

        private string _title = "untitled";
        /// <summary>
        /// Grid column index of the column whose sensor code normalizes to 171, or -1 when none was
        /// found; the owner-draw handler uses it to pick the special number format.
        /// </summary>
        private int _hchocolumn = -1;
        /// <summary>
        /// Starts at -1 and is set to 51 or 23 by Open(DataTable, ...), but only when an HCHO
        /// column is found.
        /// </summary>
        private int _hchounits = -1;

        /// <summary>
        /// Compared with the current time when the form is activated, so icons are rescanned only
        /// when this stamp is more than two seconds old.
        /// </summary>
        private DateTime _lastnoteupdate = DateTime.MinValue;
        #endregion DeviceDataSite Notes Support

        /// <summary>
        /// Builds the form for a location file on disk. The title comes from the file name, and the
        /// table, notes and stats all come from Open(filename).
        /// </summary>
        public LocationForm(MainForm main, string filename)
        {
            _mainform = main;
            _logger = main.Logger;
            _title = StringRelated.SensibleLocationName(filename);
            _filename = filename;

            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            FormsRelated.StandardFormSettings(this);

            //Subscribe to object's notebutton events
            noteToolBar1.NoteButtonClicked += new NoteButtonClickedHandler(noteToolBar1_NoteButtonClicked);
            noteToolBar1.NoteManagerLinkClicked += new NoteToolBar.NoteManagerLinkHandler(noteToolBar1_NoteManagerLinkClicked);
            noteToolBar1.ReviewPhotoLinkClicked += new NoteToolBar.ReviewPhotoLinkHandler(noteToolBar1_ReviewPhotoLinkClicked);

            

            // Open needs the grid, label and note toolbar that InitializeComponent created. The
            // toolbar handlers are attached first, so icons added during Open already respond to
            // clicks.
            Open(filename);
            EnableMenus();
        }

        /// <summary>
        /// Non-null only after a successful .lcz unpack. Open(string) clears it at entry, and
        /// LocationForm_FormClosing calls Repack on it.
        /// </summary>
        protected com.PrineRex.Shared.Location.ZipRefreshManager _ziprefreshmanager = null;
        public com.PrineRex.Shared.Location.ZipRefreshManager ZIPLOCRefreshManager { set { _ziprefreshmanager = value; } }

        /// <summary>
        /// Builds the form around a table that is already in memory, as used for reduced, corrected
        /// and truncated results. _filename is empty here, so the form has no source file of its
        /// own, and it reuses the Notes of the form that created it.
        /// </summary>
        public LocationForm(MainForm main, DataTable table, string title, Notes notes)
        {
            _mainform = main;
            _logger = main.Logger;

            _title = title;
            _filename = "";

            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            FormsRelated.StandardFormSettings(this);

            //Subscribe to object's notebutton events
            noteToolBar1.NoteButtonClicked += new NoteButtonClickedHandler(noteToolBar1_NoteButtonClicked);
            noteToolBar1.NoteManagerLinkClicked += new NoteToolBar.NoteManagerLinkHandler(noteToolBar1_NoteManagerLinkClicked);
            noteToolBar1.ReviewPhotoLinkClicked += new NoteToolBar.ReviewPhotoLinkHandler(noteToolBar1_ReviewPhotoLinkClicked);
            
            Open(table, title, notes);
            EnableMenus();
        }

        bool _onetimereduction = false;
        /// <summary>
        /// Reduces the height by 100 pixels on the first call; the flag makes later calls do
        /// nothing, so repeated calls can't keep shrinking the window.
        /// </summary>
        public void OneTimeSizeReduction()
        {
            if (_onetimereduction)
                return;
            this.Height -= 100;
            _onetimereduction = true;
        }

        /// <summary>
        /// The toolbar's review link goes to the same photo review dialog as the Review Photos menu
        /// item.
        /// </summary>
        private void noteToolBar1_ReviewPhotoLinkClicked(object sender, EventArgs arg)
        {
            ShowPhotoReview();
        }
        private void EnableMenus()
        {
        }
        
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LocationForm));
            this.childMenu = new System.Windows.Forms.MainMenu(this.components);
            this.menuItemFile = new System.Windows.Forms.MenuItem();
            this.menuItemFileSaveExcel = new System.Windows.Forms.MenuItem();
            this.menuItemFileNote = new System.Windows.Forms.MenuItem();
            this.menuItemNotesAttachPhoto = new System.Windows.Forms.MenuItem();
            this.menuItemAddEvents = new System.Windows.Forms.MenuItem();
            this.menuItemFileNotesEditText = new System.Windows.Forms.MenuItem();
            this.menuItemReviewPhotos = new System.Windows.Forms.MenuItem();
            this.menuItem3 = new System.Windows.Forms.MenuItem();
            this.menuItemFileNotesNoteManager = new System.Windows.Forms.MenuItem();
            this.menuItemLoggerInfo = new System.Windows.Forms.MenuItem();
            this.menuItemFileNotesSiteNotes = new System.Windows.Forms.MenuItem();
            this.menuItemFileNoteSiteNotesTextNote = new System.Windows.Forms.MenuItem();
            this.menuItemFileNotesSiteNotesAttachPhoto = new System.Windows.Forms.MenuItem();
            this.menuItem4 = new System.Windows.Forms.MenuItem();
            this.menuItemNoteManager = new System.Windows.Forms.MenuItem();
            this.menuItemFilePrint = new System.Windows.Forms.MenuItem();
            this.menuItemFilePreview = new System.Windows.Forms.MenuItem();
            this.menuItemPageSetup = new System.Windows.Forms.MenuItem();
            this.menuItemQuickReport = new System.Windows.Forms.MenuItem();
            this.menuItemFileClose = new System.Windows.Forms.MenuItem();
            this.menuItem2 = new System.Windows.Forms.MenuItem();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.menuItemCopyGrid = new System.Windows.Forms.MenuItem();
            this.menuItemEditCopy = new System.Windows.Forms.MenuItem();
            this.menuItemEditDownsample = new System.Windows.Forms.MenuItem();
            this.menuItemKFactor = new System.Windows.Forms.MenuItem();
            this.menuItemTimeCorrections = new System.Windows.Forms.MenuItem();
            this.menuItemLast4 = new System.Windows.Forms.MenuItem();
            this.menuItemLast8 = new System.Windows.Forms.MenuItem();
            this.menuItemLast24 = new System.Windows.Forms.MenuItem();
            this.menuItemEditCorrectTime = new System.Windows.Forms.MenuItem();
            this.menuItemGraph = new System.Windows.Forms.MenuItem();
            this.menuItemXY = new System.Windows.Forms.MenuItem();
            this.menuItemXYNoTime = new System.Windows.Forms.MenuItem();
            this.menuItemAnalyze = new System.Windows.Forms.MenuItem();
            this.menuItemEnergyEfficiency = new System.Windows.Forms.MenuItem();
            this.menuItemAutoStats = new System.Windows.Forms.MenuItem();
            this._grid = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.NotesImageList = new System.Windows.Forms.ImageList(this.components);
            this.labelEmpty = new System.Windows.Forms.Label();
            this.noteToolBar1 = new NoteToolBar();
            ((System.ComponentModel.ISupportInitialize)(this._grid)).BeginInit();
            this.SuspendLayout();
            // 
            // childMenu
            // 
            this.childMenu.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemFile,
            this.menuItem1,
            this.menuItemGraph,
            this.menuItemAnalyze});
            // 
            // menuItemFile
            // 
            this.menuItemFile.Index = 0;
            this.menuItemFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemFileSaveExcel,
            this.menuItemFileNote,
            this.menuItemFileNotesSiteNotes,
            this.menuItemFilePrint,
            this.menuItemFilePreview,
            this.menuItemPageSetup,
            this.menuItemQuickReport,
            this.menuItemFileClose,
            this.menuItem2});
            this.menuItemFile.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuItemFile.Text = "&File";
            // 
            // menuItemFileSaveExcel
            // 
            this.menuItemFileSaveExcel.Index = 0;
            this.menuItemFileSaveExcel.MergeOrder = 2;
            this.menuItemFileSaveExcel.Text = "&Export to Excel...";
            this.menuItemFileSaveExcel.Click += new System.EventHandler(this.menuItemFileSaveExcel_Click);
            // 
            // menuItemFileNote
            // 
            this.menuItemFileNote.Index = 1;
            this.menuItemFileNote.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemNotesAttachPhoto,
            this.menuItemAddEvents,
            this.menuItemFileNotesEditText,
            this.menuItemReviewPhotos,
            this.menuItem3,
            this.menuItemFileNotesNoteManager,
            this.menuItemLoggerInfo});
            this.menuItemFileNote.MergeOrder = 2;
            this.menuItemFileNote.Text = "Location &Notes...";
            // 
            // menuItemNotesAttachPhoto
            // 
            this.menuItemNotesAttachPhoto.Index = 0;
            this.menuItemNotesAttachPhoto.Text = "Attach Photo...";
            this.menuItemNotesAttachPhoto.Click += new System.EventHandler(this.menuItemNotesAttachPhoto_Click);
            // 
            // menuItemAddEvents
            // 
            this.menuItemAddEvents.Index = 1;
            this.menuItemAddEvents.Text = "Create/Add Events...";
            this.menuItemAddEvents.Click += new System.EventHandler(this.menuItemAddEvents_Click);
            // 
            // menuItemFileNotesEditText
            // 
            this.menuItemFileNotesEditText.Index = 2;
            this.menuItemFileNotesEditText.Text = "Edit Text Note...";
            this.menuItemFileNotesEditText.Click += new System.EventHandler(this.menuItemFileNotesEditText_Click);
            // 
            // menuItemReviewPhotos
            // 
            this.menuItemReviewPhotos.Index = 3;
            this.menuItemReviewPhotos.Text = "Review Photos...";
            this.menuItemReviewPhotos.Click += new System.EventHandler(this.menuItemReviewPhotos_Click);
            // 
            // menuItem3
            // 
            this.menuItem3.Index = 4;
            this.menuItem3.Text = "-";
            // 
            // menuItemFileNotesNoteManager
            // 
            this.menuItemFileNotesNoteManager.Index = 5;
            this.menuItemFileNotesNoteManager.Text = "Note Manager...";
            this.menuItemFileNotesNoteManager.Click += new System.EventHandler(this.menuItemFileNotesNoteManager_Click);
            // 
            // menuItemLoggerInfo
            // 
            this.menuItemLoggerInfo.Index = 6;
            this.menuItemLoggerInfo.Text = "Logger Info";
            this.menuItemLoggerInfo.Click += new System.EventHandler(this.menuItemLoggerInfo_Click);
            // 
            // menuItemFileNotesSiteNotes
            // 
            this.menuItemFileNotesSiteNotes.Index = 2;
            this.menuItemFileNotesSiteNotes.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemFileNoteSiteNotesTextNote,
            this.menuItemFileNotesSiteNotesAttachPhoto,
            this.menuItem4,
            this.menuItemNoteManager});
            this.menuItemFileNotesSiteNotes.MergeOrder = 2;
            this.menuItemFileNotesSiteNotes.Text = "&Site Notes....";
            // 
            // menuItemFileNoteSiteNotesTextNote
            // 
            this.menuItemFileNoteSiteNotesTextNote.Index = 0;
            this.menuItemFileNoteSiteNotesTextNote.Text = "View/Edit Text Note...";
            this.menuItemFileNoteSiteNotesTextNote.Click += new System.EventHandler(this.menuItemFileNoteSiteNotesTextNote_Click);
            // 
            // menuItemFileNotesSiteNotesAttachPhoto
            // 
            this.menuItemFileNotesSiteNotesAttachPhoto.Index = 1;
            this.menuItemFileNotesSiteNotesAttachPhoto.Text = "Attach Photo...";
            this.menuItemFileNotesSiteNotesAttachPhoto.Click += new System.EventHandler(this.menuItemFileNotesSiteNotesAttachPhoto_Click);
            // 
            // menuItem4
            // 
            this.menuItem4.Index = 2;
            this.menuItem4.Text = "-";
            // 
            // menuItemNoteManager
            // 
            this.menuItemNoteManager.Index = 3;
            this.menuItemNoteManager.Text = "Note Manager";
            this.menuItemNoteManager.Click += new System.EventHandler(this.menuItemNoteManager_Click);
            // 
            // menuItemFilePrint
            // 
            this.menuItemFilePrint.Index = 3;
            this.menuItemFilePrint.MergeOrder = 2;
            this.menuItemFilePrint.Text = "&Print...";
            this.menuItemFilePrint.Click += new System.EventHandler(this.menuItemFilePrint_Click);
            // 
            // menuItemFilePreview
            // 
            this.menuItemFilePreview.Index = 4;
            this.menuItemFilePreview.MergeOrder = 2;
            this.menuItemFilePreview.Text = "Print Pre&view...";
            this.menuItemFilePreview.Click += new System.EventHandler(this.menuItemFilePreview_Click);
            // 
            // menuItemPageSetup
            // 
            this.menuItemPageSetup.Index = 5;
            this.menuItemPageSetup.MergeOrder = 2;
            this.menuItemPageSetup.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuItemPageSetup.Text = "Page Set&up...";
            this.menuItemPageSetup.Click += new System.EventHandler(this.menuItemPageSetup_Click);
            // 
            // menuItemQuickReport
            // 
            this.menuItemQuickReport.Index = 6;
            this.menuItemQuickReport.Text = "Quick Report";
            this.menuItemQuickReport.Click += new System.EventHandler(this.menuItemQuickReport_Click);
            // 
            // menuItemFileClose
            // 
            this.menuItemFileClose.Index = 7;
            this.menuItemFileClose.MergeOrder = 3;
            this.menuItemFileClose.Text = "&Close";
            this.menuItemFileClose.Click += new System.EventHandler(this.menuItemFileClose_Click);
            // 
            // menuItem2
            // 
            this.menuItem2.Index = 8;
            this.menuItem2.MergeOrder = 4;
            this.menuItem2.Text = "-";
            // 
            // menuItem1
            // 
            this.menuItem1.Index = 1;
            this.menuItem1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemCopyGrid,
            this.menuItemEditCopy,
            this.menuItemEditDownsample,
            this.menuItemKFactor,
            this.menuItemTimeCorrections});
            this.menuItem1.MergeOrder = 1;
            this.menuItem1.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuItem1.Text = "&Edit";
            // 
            // menuItemCopyGrid
            // 
            this.menuItemCopyGrid.Index = 0;
            this.menuItemCopyGrid.Text = "&Copy (entire grid)";
            this.menuItemCopyGrid.Click += new System.EventHandler(this.menuItemCopyGrid_Click);
            // 
            // menuItemEditCopy
            // 
            this.menuItemEditCopy.Index = 1;
            this.menuItemEditCopy.Text = "C&opy (selection)";
            this.menuItemEditCopy.Click += new System.EventHandler(this.menuItemEditCopy_Click);
            // 
            // menuItemEditDownsample
            // 
            this.menuItemEditDownsample.Index = 2;
            this.menuItemEditDownsample.Text = "&Data point reduction...";
            this.menuItemEditDownsample.Click += new System.EventHandler(this.menuItemEditDownsample_Click);
            // 
            // menuItemKFactor
            // 
            this.menuItemKFactor.Index = 3;
            this.menuItemKFactor.Text = "K Factor/Reading Correction (incl. Temp. Adjustment...)";
            this.menuItemKFactor.Click += new System.EventHandler(this.menuItemKFactor_Click);
            // 
            // menuItemTimeCorrections
            // 
            this.menuItemTimeCorrections.Index = 4;
            this.menuItemTimeCorrections.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemLast4,
            this.menuItemLast8,
            this.menuItemLast24,
            this.menuItemEditCorrectTime});
            this.menuItemTimeCorrections.Text = "Time Corrections...";
            // 
            // menuItemLast4
            // 
            this.menuItemLast4.Index = 0;
            this.menuItemLast4.Text = "Truncate to Last 4 Hours";
            this.menuItemLast4.Click += new System.EventHandler(this.menuItemLast4_Click);
            // 
            // menuItemLast8
            // 
            this.menuItemLast8.Index = 1;
            this.menuItemLast8.Text = "Truncate to Last 8 Hours";
            this.menuItemLast8.Click += new System.EventHandler(this.menuItemLast8_Click);
            // 
            // menuItemLast24
            // 
            this.menuItemLast24.Index = 2;
            this.menuItemLast24.Text = "Truncate to Last 24 Hours";
            this.menuItemLast24.Click += new System.EventHandler(this.menuItemLast24_Click);
            // 
            // menuItemEditCorrectTime
            // 
            this.menuItemEditCorrectTime.Index = 3;
            this.menuItemEditCorrectTime.Text = "Correct &Time...";
            this.menuItemEditCorrectTime.Click += new System.EventHandler(this.menuItemEditCorrectTime_Click);
            // 
            // menuItemGraph
            // 
            this.menuItemGraph.Index = 2;
            this.menuItemGraph.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemXY,
            this.menuItemXYNoTime});
            this.menuItemGraph.MergeOrder = 2;
            this.menuItemGraph.Text = "&Graph";
            // 
            // menuItemXY
            // 
            this.menuItemXY.Index = 0;
            this.menuItemXY.Text = "Create Graph...";
            this.menuItemXY.Click += new System.EventHandler(this.menuItemXY_Click);
            // 
            // menuItemXYNoTime
            // 
            this.menuItemXYNoTime.Index = 1;
            this.menuItemXYNoTime.Text = "XY Scatter Graph...";
            this.menuItemXYNoTime.Click += new System.EventHandler(this.menuItemXYNoTime_Click);
            // 
            // menuItemAnalyze
            // 
            this.menuItemAnalyze.Index = 3;
            this.menuItemAnalyze.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemEnergyEfficiency,
            this.menuItemAutoStats});
            this.menuItemAnalyze.MergeOrder = 3;
            this.menuItemAnalyze.Text = "Analyze";
            // 
            // menuItemEnergyEfficiency
            // 
            this.menuItemEnergyEfficiency.Index = 0;
            this.menuItemEnergyEfficiency.Text = "Energy Savings/ IAQ Balance";
            this.menuItemEnergyEfficiency.Click += new System.EventHandler(this.menuItemEnergyEfficiency_Click);
            // 
            // menuItemAutoStats
            // 
            this.menuItemAutoStats.Index = 1;
            this.menuItemAutoStats.Text = "Comparative Stats";
            this.menuItemAutoStats.Click += new System.EventHandler(this.menuItemAutoStats_Click);
            // 
            // _grid
            // 
            this._grid.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this._grid.AllowEditing = false;
            this._grid.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
            this._grid.AutoClipboard = true;
            this._grid.ColumnInfo = "1,0,0,0,0,85,Columns:";
            this._grid.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this._grid.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this._grid.Location = new System.Drawing.Point(0, -2);
            this._grid.Name = "_grid";
            this._grid.Rows.DefaultSize = 17;
            this._grid.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.CellRange;
            this._grid.Size = new System.Drawing.Size(931, 532);
            this._grid.StyleInfo = resources.GetString("_grid.StyleInfo");
            this._grid.TabIndex = 0;
            // 
            // NotesImageList
            // 
            this.NotesImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("NotesImageList.ImageStream")));
            this.NotesImageList.TransparentColor = System.Drawing.Color.Lime;
            this.NotesImageList.Images.SetKeyName(0, "");
            this.NotesImageList.Images.SetKeyName(1, "");
            this.NotesImageList.Images.SetKeyName(2, "");
            this.NotesImageList.Images.SetKeyName(3, "");
            this.NotesImageList.Images.SetKeyName(4, "");
            this.NotesImageList.Images.SetKeyName(5, "");
            this.NotesImageList.Images.SetKeyName(6, "");
            this.NotesImageList.Images.SetKeyName(7, "");
            this.NotesImageList.Images.SetKeyName(8, "");
            this.NotesImageList.Images.SetKeyName(9, "");
            this.NotesImageList.Images.SetKeyName(10, "");
            this.NotesImageList.Images.SetKeyName(11, "");
            this.NotesImageList.Images.SetKeyName(12, "");
            this.NotesImageList.Images.SetKeyName(13, "");
            this.NotesImageList.Images.SetKeyName(14, "");
            this.NotesImageList.Images.SetKeyName(15, "");
            this.NotesImageList.Images.SetKeyName(16, "dataform.BMP");
            // 
            // labelEmpty
            // 
            this.labelEmpty.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelEmpty.Location = new System.Drawing.Point(0, 0);
            this.labelEmpty.Name = "labelEmpty";
            this.labelEmpty.Size = new System.Drawing.Size(776, 0);
            this.labelEmpty.TabIndex = 2;
            this.labelEmpty.Text = "Empty Location";
            this.labelEmpty.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.labelEmpty.Visible = false;
            // 
            // noteToolBar1
            // 
            this.noteToolBar1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.noteToolBar1.Location = new System.Drawing.Point(0, -27);
            this.noteToolBar1.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.noteToolBar1.Name = "noteToolBar1";
            this.noteToolBar1.Size = new System.Drawing.Size(776, 27);
            this.noteToolBar1.TabIndex = 3;
            // 
            // LocationForm
            // 
            this.AllowDrop = true;
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(776, 0);
            this.Controls.Add(this.noteToolBar1);
            this.Controls.Add(this._grid);
            this.Controls.Add(this.labelEmpty);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Menu = this.childMenu;
            this.Name = "LocationForm";
            this.Text = "GarreLio PC";
            this.Activated += new System.EventHandler(this.LocationForm_Activated);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.LocationForm_FormClosing);
            this.Shown += new System.EventHandler(this.LocationForm_Shown);
            this.DragDrop += new System.Windows.Forms.DragEventHandler(this.LocationForm_DragDrop);
            this.DragEnter += new System.Windows.Forms.DragEventHandler(this.LocationForm_DragEnter);
            this.Resize += new System.EventHandler(this.LocationForm_Resize);
            ((System.ComponentModel.ISupportInitialize)(this._grid)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion
        
        /// <summary>
        /// Loads a location file into the form. For an .lcz archive it unpacks the archive to a
        /// real file and calls itself on that file. Otherwise it reads a DataTable and passes it to
        /// Open(DataTable, ...), or it shows the empty-location label when there is no data. A null
        /// filename leaves the form unloaded.
        /// </summary>
        protected void Open(string filename)
        {
            // Cleared first because the recursive call for an unpacked archive passes through here
            // as well; the caller sets the manager again after that call returns.
            _ziprefreshmanager = null;
            if (filename == null)
                return;

            // The test is a case-insensitive substring match, so any path that contains ".lcz"
            // anywhere, not only at the end, takes the archive branch.
            if (filename.ToLower().Contains(".lcz"))
            {
                ZipLocManager zipmanager = new ZipLocManager(filename);
                string tempdir;
                string reallocfile;
                bool pwerr;
                bool res = zipmanager.UnPack(out tempdir, out reallocfile, out pwerr);
                // The second unpack format counts as a success only if the unpacked file holds at
                // least one data set according to PeekNumSets; otherwise res becomes false.
                if (!res) //Try ADVXM unpack
                {
                    // Reset so that a failure in the second format reports the general error and
                    // not the password message.
                    pwerr = false;
                    res = zipmanager.UnPackADVXM(out tempdir, out reallocfile);
                    if (LJHFileLocation.PeekNumSets(reallocfile) < 1)
                        res = false;
                }
                if (res)
                {
                    // _filename points at the unpacked file, so stats, the .lsx lookup, photo
                    // review and exports all use the extracted copy, while LCZ_PATH keeps the
                    // archive path on the table.
                    _filename = reallocfile;
                    Open(reallocfile);
                    if(_table != null)
                        _table.ExtendedProperties.Add("LCZ_PATH", filename);
                    // Created after the recursive Open, because that call sets _ziprefreshmanager
                    // to null at entry and would wipe a manager made earlier.
                    _ziprefreshmanager = new ZipRefreshManager(filename, reallocfile, tempdir);
                }
                else
                {
                    // pwerr can only be true when the first unpack format reports a password
                    // failure.
                    if (pwerr)
                        MessageBox.Show("The password to open the PrineRex Location File is incorrect. Please make sure you have entered the correct password.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    else
                        MessageBox.Show("Unable to open the file. Code WX7716", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
                return;
            }
            
            this.Cursor = Cursors.WaitCursor;
            Location loc = new Location();

            DataTable table = null;

            // An empty file skips reading entirely, so table stays null and the empty-label branch
            // below runs.
            if (!loc.IsEmpty(filename))
            {
                // The registry value defaults to 0, which keeps debug mode off.
                loc.DebugMode = ((int)RegistryRelated.GetRENTALIXRegistryItem("DEBUGMODE", 0) > 0);
                table = loc.SafeReadSingleDataTable(filename);
                if (loc.ZipPasswordError)
                {
                    MessageBox.Show("The password to open the PrineRex Location File is incorrect. Please make sure you have entered the correct password under OPTIONS menu.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
                // The password check and the error check are separate, so a single read can show
                // both messages one after the other.
                if (loc.Error == true)
                {
                    MessageBox.Show("An error occured while opening the file: " + loc.ErrorText, "Open File", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }
            if (table != null)
            {
                bool issimulation = false;
                // The "Simulated" property is parsed as a Boolean. When it is true, a warning is
                // shown and "SIMULATED" is added to the window title.
                if (table.ExtendedProperties.ContainsKey("Simulated"))
                {
                    issimulation = Boolean.Parse(table.ExtendedProperties["Simulated"].ToString());
                    if (issimulation == true)
                    {
                        MessageBox.Show("NOTE: The data shown in these tables was generated by simulation and does not represent actual measured data.", "Simulated Data", MessageBoxButtons.OK,MessageBoxIcon.Exclamation);
                    }
                }
                string title = "Location: " + StringRelated.SensibleLocationName(filename);
                if (issimulation)
                    title = "SIMULATED Location: " + StringRelated.SensibleLocationName(filename);
                
                // The table overload binds the grid, computes stats and loads the site notes. Each
                // file-based load creates a fresh Notes for the file.
                Open(table, title, new Notes(filename));
            }
            else
            {
                // Without data the grid is hidden and disabled, but notes and site notes still
                // load, so the toolbar can still show attachments.
                _notes = new Notes(filename);
                _sitenotelist = Notes.GetSiteNotes(filename); 

                _grid.Enabled = false;
                _grid.Visible = false;

                labelEmpty.Visible = true;
                labelEmpty.Font = new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 10.0f, System.Drawing.FontStyle.Regular);
                labelEmpty.Text = "The selected location file does not contain logged data but may have notes and experiment files attached. (See note icons below.)";
                
                string title = "Location: " + StringRelated.SensibleLocationName(filename);
                this.Text = title;
            }
            UpdateNotesIcons();

            // Clears the current cell so that nothing is highlighted when the window opens.
            _grid.Row = -1;
            _grid.Col = -1;

            // Owner drawing is switched on only for forms loaded from a file. Forms built from a
            // table in memory show cells through the column Format strings set in Open(DataTable,
            // ...).
            _grid.DrawMode = DrawModeEnum.OwnerDraw;
            _grid.OwnerDrawCell += new OwnerDrawCellEventHandler(_grid_OwnerDrawCell);
            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// Reformats numeric cells when they are drawn. Text that Parser.IsNumber rejects, such as
        /// dates and captions, is drawn unchanged. Numbers in the HCHO column, below the first row,
        /// go through FormatHCHODouble. All other numbers use the column's "Format_" table
        /// property, or "N2" when it is missing.
        /// </summary>
        private void _grid_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
        {
            if (!Parser.IsNumber(e.Text))
            {
                e.DrawCell(DrawCellFlags.All);
                return;
            }

            double num = double.Parse(e.Text);
            // Example: with _hchocolumn = 3, a number in column 3 of row 5 takes the HCHO path,
            // while the same number in column 2, or in row 0 of column 3, takes this branch.
            if (_hchocolumn < 0 || e.Col != _hchocolumn || e.Row <= 0)
            {
                // Grid and table columns line up one to one because Open(DataTable, ...) sets the
                // column count to the table's and fixes no columns.
                string colname = _table.Columns[e.Col].ColumnName;
                string format;
                try
                {
                    // A missing key returns null from ExtendedProperties and a non-string value
                    // throws on the cast; both cases fall back to "N2".
                    format = (string)_table.ExtendedProperties["Format_" + colname];
                    if (format == null)
                        format = "N2";
                }
                catch { format = "N2"; }
                e.Text = DoubleHelper.FormatGarreLioDouble(num, format);
                e.DrawCell(DrawCellFlags.All);
                return;
            }
            e.Text = DoubleHelper.FormatHCHODouble(num);
            e.DrawCell(DrawCellFlags.All);
        }

        /// <summary>
        /// Binds a table to the grid and sets up columns, statistics and notes. Column 0 is treated
        /// as the timestamp, and every other column is right-aligned data. It is called directly by
        /// the in-memory constructor and indirectly by Open(string).
        /// </summary>
        protected void Open(DataTable table, string title, Notes notes)
        {
            // An empty value means no override, and the time column keeps its own format.
            string overridetimeformat = (string)RegistryRelated.GetRENTALIXRegistryItem("OverrideTimeFormat", "");
            _table = table;
            //Generate stats

            try
            {
                // An empty table gets a one-line notice in place of statistics.
                if (_table.Rows.Count == 0)
                {
                    _statsinfo = new string[] { "Stats info not calculated for empty location files." };
                }
                else
                {
                    _statsinfo = DataRelated.Statistics(_table);
                    
                    //Include STEL and TWA info
                    try
                    {
                        // Looks for a file next to the source with the same base name and the .lsx
                        // extension. Its ALARMDATA element, if present, adds STEL/TWA lines after
                        // the statistics. Any failure here is ignored and leaves the basic
                        // statistics in place.
                        string lsxfile = DirectoryRelated.RemoveExt(_filename) + ".lsx";
                        if (File.Exists(lsxfile))
                        {
                            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                            doc.Load(lsxfile);
                            System.Xml.XmlNode stelnode = doc.DocumentElement["ALARMDATA"];
                            if (stelnode != null)
                            {
                                System.Xml.XmlDocument alarmdoc = new System.Xml.XmlDocument();
                                // The element's inner XML is loaded as a separate document because
                                // StatisticsAlarmDecode takes a whole XmlDocument.
                                alarmdoc.LoadXml(stelnode.InnerXml);
                                StatisticsAlarmDecode sad = new StatisticsAlarmDecode(alarmdoc);
                                string report = "\r\n-----------------------------------------------\r\nSTEL and TWA data collected during log cycle.\r\n\r\n" + sad.FormatReadings()
                                    + "\r\n";

                                // CRLF pairs become single CRs before the split, so each line
                                // becomes one array entry and no blank entries are left behind
                                // from the LF characters.
                                string[] join = report.Replace("\r\n", "\r").Split('\r');
                                System.Collections.ArrayList arr = new ArrayList();
                                foreach (string s in _statsinfo)
                                    arr.Add(s);
                                foreach (string s in join)
                                    arr.Add(s);

                                string[] _statsinfo2 = new string[arr.Count];
                                for (int i = 0; i < arr.Count; i++)
                                    _statsinfo2[i] = (string)arr[i];

                                _statsinfo = _statsinfo2;
                            }
                        }
                    } catch {}
                }

            }
            catch {_statsinfo = null;}
            // The grid reads straight from the table; later changes to _table rows show in the
            // grid.
            _grid.DataSource = table;
            _grid.Name = title;
            
            _grid.ShowSort = false;


            // Matching the column count with no fixed columns keeps grid column i on table column
            // i, which the owner-draw handler and PreselectColumn rely on.
            _grid.Cols.Count = table.Columns.Count;
            _grid.Cols.Fixed = 0;

            // Column 0 is typed as DateTime and given a fixed width of 120 for the timestamp.
            Column col = _grid.Cols[0];
            col.DataType = (new DateTime()).GetType();
            col.Width = 120;
            col.DataType = Type.GetType("System.DateTime");
            this.Text = title;


            for (int i = 0; i < table.Columns.Count; i++)
            {
                string colname = table.Columns[i].ColumnName;

                string probeloc;
                long serialnum;
                // When the table can map the column to a probe serial number and the registry
                // setting (on by default) allows it, the caption shows the name, the serial number
                // and the probe location on three lines.
                bool lookup = com.PrineRex.Shared.Location.Location.LookUpProbeSerialNum(table, colname, out probeloc, out serialnum);
                bool showcolumnprobe = ((int)RegistryRelated.GetRENTALIXRegistryItem("ExtendedProbeInfoColumnNames", 1) > 0);
                if(lookup && showcolumnprobe)
                {
                    // The first row is made taller so that the three-line caption fits.
                    _grid.Rows[0].Height = 60;
                    _grid.Cols[i].Caption = colname + "\n(Serial #" + serialnum.ToString() + ")\nProbe " + probeloc;
                }

                col = _grid.Cols[i];
                
                string format;
                try
                {
                    // Same lookup as the draw handler, but a missing format becomes an empty
                    // string, which leaves the grid's default formatting in place.
                    format = (string)table.ExtendedProperties["Format_" + colname];
                    if (format == null)
                        format = "";
                }
                catch { format = ""; }
                // The time column falls back to a day-month-year 12-hour pattern when it has no
                // format of its own, and a registry override replaces either one.
                if (i == 0 && format.Length==0)
                    format = "dd-MMM-yy hh:mm:ss tt";
                col.Format = format;
                if (i == 0 && overridetimeformat.Length > 0)
                    col.Format = overridetimeformat;

                if (i > 0)
                {
                    col.TextAlign = TextAlignEnum.RightBottom;

                    //Auto adjust HCHO
                    string sensstr = (string)table.ExtendedProperties["Sensor_" + colname];
                    int sens = -1;
                    // The sensor code comes from the column's "Sensor_" property. A missing
                    // property casts to null, TryParse fails, and the column is treated as an
                    // ordinary data column.
                    if(int.TryParse(sensstr, out sens))
                    {
                        sens = Sensors.NormalizeSensorCode(sens);
                        // If several columns normalize to 171, the last one wins, because each
                        // match overwrites _hchocolumn.
                        if(sens == 171) //HCHO
                        {
                            _hchocolumn = i;
                            // 51 is the default. The "Unit_" property changes it only when it
                            // parses to exactly 23.
                            _hchounits = 51;
                            string unitsstr = (string)table.ExtendedProperties["Unit_" + colname];
                            int unit = -1;
                            if(int.TryParse(unitsstr, out unit))
                            {
                                if (unit == 23)
                                    _hchounits = 23;
                            }
                        }
                    }
                }
            }

            // Column widths are fitted to the new content; the resize handler fits them again
            // whenever the window size changes.
            _grid.AutoSizeCols();
            _notes = notes;
            // Site notes are looked up from the Notes object's full location name. With null
            // notes, the previous site list is kept.
            if (_notes != null)
                _sitenotelist = Notes.GetSiteNotes(_notes.FullLocationName);
            UpdateNotesIcons();

            _grid.Row = -1;
            _grid.Col = -1;
            this.Cursor = Cursors.Default;
        }

        private void menuItemFileClose_Click(object sender, System.EventArgs e)
        {
            Close();
        }

        private void menuItemFilePrint_Click(object sender, System.EventArgs e)
        {
            DoPrint();
        }

        /// <summary>
        /// Prints the whole grid scaled to page width after a print dialog, using the form title as
        /// the document name and page header. Failures are logged but not shown to the user.
        /// </summary>
        public void DoPrint()
        {
            try
            {
                // Clears the current cell before printing; the preview and page-setup handlers do
                // the same.
                _grid.Row = -1;
                _grid.Col = -1;

                // The grid replaces {0} and {1} with the page number and the page count, and the
                // tabs split the footer into sections.
                string footer = "Printed on " + DateTime.Now.ToShortDateString() + "\t\t" +
                    "Page {0} of {1}";
                _grid.PrintGrid(_title, PrintGridFlags.FitToPageWidth
                    | PrintGridFlags.ShowPrintDialog, _title, footer);
            }
            catch (Exception ex)
            {
                _logger.Add("Unable to print", ex, ErrorLogger.ErrorType.Error, "LOCFRM:Print");
            }
        }

        private void menuItemFilePreview_Click(object sender, System.EventArgs e)
        {
            try
            {
                _grid.Row = -1;
                _grid.Col = -1;

                string footer = "Printed on " + DateTime.Now.ToShortDateString() + "\t\t" +
                    "Page {0} of {1}";
                _grid.PrintGrid(_title, PrintGridFlags.FitToPageWidth
                    | PrintGridFlags.ShowPreviewDialog, _title, footer);
            }
            catch (Exception ex)
            {
                _logger.Add("Unable to print preview", ex, ErrorLogger.ErrorType.Error, "LOCFRM:PrintPreview");
            }
        }

        /// <summary>
        /// Shows the page setup dialog and then the preview, combining both flags in a single
        /// PrintGrid call.
        /// </summary>
        private void menuItemPageSetup_Click(object sender, System.EventArgs e)
        {
            try
            {
                _grid.Row = -1;
                _grid.Col = -1;

                string footer = "Printed on " + DateTime.Now.ToShortDateString() + "\t\t" +
                    "Page {0} of {1}";
                _grid.PrintGrid(_title, PrintGridFlags.FitToPageWidth
                    | PrintGridFlags.ShowPageSetupDialog | PrintGridFlags.ShowPreviewDialog, _title, footer);
            }
            catch (Exception ex)
            {
                _logger.Add("Unable to print preview", ex, ErrorLogger.ErrorType.Error, "LOCFRM:PrintPreview");
            }
        }

        private void menuItemEditCopy_Click(object sender, System.EventArgs e)
        {
            DoCopy();
        }

        /// <summary>
        /// Selects every row and column, headers included, then copies that range through the same
        /// path as a copy of the selection.
        /// </summary>
        private void menuItemCopyGrid_Click(object sender, System.EventArgs e)
        {
            CellRange allcells = _grid.GetCellRange(0, 0, _grid.Rows.Count - 1, _grid.Cols.Count - 1);
            _grid.Select(allcells);
            DoCopy();
        }

        private void menuItemFileSaveExcel_Click(object sender, System.EventArgs e)
        {
            DoExportExcel();
        }

        /// <summary>
        /// Exports the table to CSV, or the grid to Excel, depending on the chosen file name.
        /// Errors are logged and reported with a message box.
        /// </summary>
        private void DoExportExcel()
        {
        try
        {
            if (_table == null)
                return;

            // Above 50,000 rows the user is only warned; the export still goes ahead.
            if (_table.Rows.Count > 50000)
                MessageBox.Show("This location file contains a large number of rows. You may need to export as CSV if the direct export to Excel does not work. In the FILE SAVE dialog box, change the format to CSV.", "Too many rows", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

            string localname = "";
            SaveFileDialog dlg = new SaveFileDialog();
            dlg.Filter = "Excel files (*.xls)|*.xls|CSV files (*.csv)|*.csv";
            dlg.RestoreDirectory = true;
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                // Excel sheet names are limited to 31 characters, so the location name is cut to
                // 30; for example, a 42-character name keeps only its first 30 characters.
                string friendly = StringRelated.SensibleLocationName(_filename);
                if (friendly.Length > 30)
                    friendly = friendly.Substring(0, 30);
                localname = dlg.FileName;
                // The format is chosen by whether the name contains ".csv", not by the selected
                // filter index.
                if (localname.ToLower().Contains(".csv"))
                {
                    com.PrineRex.Utilities.DataRelated.ExportToCSV(ref _table, localname, Encoding.UTF8, true);
                }
                else
                {
                    // The Excel path saves the grid as displayed, with the header row and column
                    // formats; the CSV path writes the raw table.
                    _grid.SaveExcel(localname, friendly, FileFlags.IncludeFixedCells | FileFlags.AsDisplayed);
                }
            }
        
        }catch(Exception e)
        {
            _logger.Add("Unable to Save To Excel", e, ErrorLogger.ErrorType.Error, "LOCFRM:SaveExcel");
                    MessageBox.Show("Unable to export data.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
        }
    }

        /// <summary>
        /// Re-docks the toolbar and fits the grid into the space above it, then refits the columns
        /// and redraws the note icons for the new width.
        /// </summary>
        private void LocationForm_Resize(object sender, System.EventArgs e)
        {
            noteToolBar1.Dock = DockStyle.Bottom;
            // Example: a client height of 600 with a 27-pixel toolbar leaves a grid 568 pixels
            // high, after a 5-pixel gap.
            int usedheight = this.ClientSize.Height - noteToolBar1.ClientSize.Height - 5;
            _grid.Size = new System.Drawing.Size(this.ClientSize.Width - 1, usedheight);
            _grid.AutoSizeCols();
            UpdateNotesIcons();
        }
        
        #region Note operations

        /// <summary>
        /// Rebuilds the toolbar from scratch. It rescans the location's notes, checks whether any
        /// site note holds items, and passes the statistics and location name along.
        /// </summary>
        private void UpdateNotesIcons()
        {
            noteToolBar1.ClearNotes();

            int sitenotebuttons = 0;
            // Counting stops as soon as it passes one, because the toolbar only needs to know
            // whether there is at least one site item; any error while counting is ignored.
            try { if (_sitenotelist != null) { for (int i = 0; i < _sitenotelist.Length; i++) { NoteTagData[] items = GetSiteNote(i).GetAllNotesAndFileNames(); sitenotebuttons += items.Length; if (sitenotebuttons > 1) break; } } } catch { }

            if (_notes != null)
            { 
                // GetAllNotesAndFileNames reads the location directory on every call, so each
                // refresh reflects files added outside this form.
                NoteTagData[] notes = _notes.GetAllNotesAndFileNames(); //Scan location dir.
                noteToolBar1.AddNotes(notes, sitenotebuttons>0, _statsinfo, _notes.FullLocationName);
            }
            else { noteToolBar1.AddNotes(null, sitenotebuttons > 0, _statsinfo, null); }
        }

        /// <summary>
        /// Photo notes open the photo review dialog instead of a single-photo window; a button with
        /// no note data does nothing.
        /// </summary>
        private void noteToolBar1_NoteButtonClicked(object sender, NoteButtonArgs arg)
        {
            if (arg.ntd != null && arg.ntd.Type == Notes.NoteType.Photo)
            {
                ShowPhotoReview();
                return;
            }

            if (arg.ntd == null)
                return;
            OpenMDIEditor(arg.ntd);

        }

        /// <summary>
        /// Opens the right viewer for a note as an MDI child of the main form, with a type prefix
        /// on the title. Some note types go to the editor that Notes provides; the others get their
        /// own form. Any exception is logged and not shown.
        /// </summary>
        private void OpenMDIEditor(NoteTagData ntd)
        {
            try
            {
                Notes.NoteType type = ntd.Type;
                string fullpath = ntd.NotePath;
                string title = _title;
                switch (type)
                {
                    case Notes.NoteType.Text: title = "Text: " + title; break;
                    case Notes.NoteType.TrendLog: title = "Trend Log Stats: " + title; break;
                    case Notes.NoteType.Calibration: title = "Calibration: " + title; break;
                    case Notes.NoteType.Drawing: title = "Drawing: " + title; break;
                    case Notes.NoteType.Photo: title = "Photo: " + title; break;
                    case Notes.NoteType.Results: title = "Experiment: " + title; break;
                    case Notes.NoteType.DataForm: title = "Data Form: " + title; break;
                }
                // Example: a site photo note for "Location: A" gets the title "Site Photo:
                // Location: A".
                if (ntd.SiteNote)
                    title = "Site " + title;
                switch (type)
                {
                    case Notes.NoteType.TrendLog:
                        // Trend-log notes show the in-memory statistics lines, not the contents of
                        // the note's file.
                        TextFileForm tmpbm1 = new TextFileForm(_logger, _statsinfo);
                        tmpbm1.MdiParent = _mainform; tmpbm1.DisplayTitle = title;
                        tmpbm1.Show();
                        return;
                    case Notes.NoteType.Text:
                        TextFileForm tmpbm = new TextFileForm(_logger, fullpath);
                        tmpbm.MdiParent = _mainform; tmpbm.DisplayTitle = title;
                        tmpbm.Show();
                        return;
                    case Notes.NoteType.Calibration:
                    case Notes.NoteType.CalibrationExplorer:
                        CalibrationExplorer cb = new CalibrationExplorer(fullpath, "Calibration");
                        cb.MdiParent = _mainform;
                        cb.Show();
                        break;
                    case Notes.NoteType.Drawing:
                        // The drawing always comes from the location's Notes object, so the note's
                        // own path is not used for this type.
                        Image im2 = _notes.GetDrawingNote();
                        DrawingAndPhotoForm dwa = new DrawingAndPhotoForm(_logger, im2, true, false);
                        dwa.MdiParent = _mainform;
                        dwa.DisplayTitle = title;
                        dwa.Show();
                        break;
                    case Notes.NoteType.Photo:
                        DrawingAndPhotoForm dwp = new DrawingAndPhotoForm(_logger, fullpath, true, true);
                        dwp.MdiParent = _mainform;
                        dwp.DisplayTitle = title;
                        dwp.Show();
                        break;
                    case Notes.NoteType.Experiment:
                        _notes.OpenEditor(fullpath);
                        break;
                    case Notes.NoteType.GraphFile:
                        DrawingAndPhotoForm dfg = new DrawingAndPhotoForm(_logger, fullpath, false, false);
                        dfg.MdiParent = _mainform;
                        // These types add a second prefix to a title that may already have one;
                        // for example, a Results note for "Location: A" becomes "Results:
                        // Experiment: Location: A".
                        dfg.DisplayTitle = "Graph File: " + title;
                        dfg.Show();
                        break;
                    case Notes.NoteType.Events:
                        Events ev = new Events(fullpath);
                        EventsForm evf = new EventsForm(_logger, ev);
                        evf.DisplayTitle = "Events: " + title;
                        evf.MdiParent = _mainform;
                        evf.Show();
                        break;
                    case Notes.NoteType.Results:
                        ExperimentNoteForm enf = new ExperimentNoteForm(fullpath, _logger);
                        enf.MdiParent = _mainform;
                        enf.DisplayTitle = "Results: " + title;
                        enf.Show();
                        break;
                    // Merges the data form with an HTML template and opens the result. The
                    // template is <template dir>\<short report name>.html. The template directory
                    // comes from the registry, or defaults to a folder under the user's Documents,
                    // and a trailing backslash is added when missing.
                    case Notes.NoteType.DataForm:
                        string reportname = _notes.GetShortReportName(fullpath);
                        string docPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                        docPath += "\\PrineRex\\";
                        docPath += "Advanced Report Generator\\GarreLio Field Forms\\HTML Templates\\";
                        string thepath = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:HTMLTemplates", docPath);
                        if (!thepath.EndsWith("\\"))
                            thepath += "\\";
                        thepath += reportname;
                        thepath += ".html";
                        string mergedfiletext = com.PrineRex.Analysis.DataForms.MergeDataForm(fullpath, thepath);
                        // The merged HTML is written next to the note file under the same base
                        // name, overwriting any earlier merge; if the merge returns null, nothing
                        // is written or opened.
                        string tempdatpath = DirectoryRelated.RemoveExt(fullpath) + ".html";
                        if (mergedfiletext != null)
                        {
                            //Special one time file save.
                            FileRelated.WriteTextFile(tempdatpath, mergedfiletext, false);
                            _notes.OpenEditor(tempdatpath);
                        }
                        break;
                    default:
                        _notes.OpenEditor(fullpath);
                        break;
                }
            }
            catch (Exception error)
            {
                _logger.Add("Unable to Display Note", error, ErrorLogger.ErrorType.Error, "LOCFRM:DisplayNote");
            }
        }

        #endregion Note Operations

        #region Other Misc Operations

        /// <summary>
        /// Returns false when there is no table, or when a table of more than 15,000 rows was sent
        /// to the reduction dialog. Answering No continues with the full table.
        /// </summary>
        private bool SizeCheck() //returns ok to continue
        {
            if (_table == null)
                return false;

            if (_table.Rows.Count > 15000)
            {
                if (MessageBox.Show("This file contains a large number of points. Graph performance may be slow. It is recommended that you reduce the number of data points before graphing.\nWould you like to reduce the number of points now?", "Large File Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    DoDownSample();
                    return false;
                }
            }
            return true;

        }
        /// <summary>
        /// Opens the graph builder as a modal dialog on the current table. Tables that are not
        /// plottable get a builder with no data.
        /// </summary>
        public void DoMakeGraph()
        {
            try
            {
                if (_plottable != AllowedPlotTypes.Plottable)
                {
                    MakeGraph theform = new MakeGraph(MdiParent, _logger, null, "", "", null, 1);
                    theform.ShowDialog();
                    return;
                }

                if (!SizeCheck())
                    return;


                // The builder receives this form's own table object; assigning it to a local
                // variable does not copy it.
                DataTable dupetable = _table;
                
                MakeGraph embedded = new MakeGraph(MdiParent, _logger, dupetable, this._filename, _title, _notes,1);
                

                embedded.ShowDialog();
                

            }
            catch (Exception error)
            {
                _logger.Add("Unable to display graph", error, ErrorLogger.ErrorType.Error, "LOCFRM:MakeGraph");
                MessageBox.Show("Unable to display graph", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        /// <summary>
        /// Converts the selection's left grid column to an axis index that excludes the time
        /// column; for example, grid column 3 becomes 2, and a selection that starts on column 0
        /// gives -1, meaning no preselection.
        /// </summary>
        private int PreselectColumn()
        {
            CellRange range = _grid.Selection;
            int res = -1;
            if (range.LeftCol > 0)
                res = range.LeftCol - 1;
            return res;
        }

        /// <summary>
        /// Asks the user for axes and opens a scatter graph that plots one data column against
        /// another, with no time axis. Only the first primary and the first secondary axis chosen
        /// are used.
        /// </summary>
        public void DoMakeNoTimeXYGraph()
        {
            try
            {
                if (_plottable != AllowedPlotTypes.Plottable)
                {
                    MessageBox.Show("This table can not be graphed.", "Create Graph", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }

                if (!SizeCheck())
                    return;
                DataTable dupetable = _table;
                SelectAxes axesselect = new SelectAxes(dupetable, SelectAxes.AxesMode.NoTimeXY, PreselectColumn());

                DialogResult result = axesselect.ShowDialog();
                if (DialogResult.OK == result)
                {
                    NoTimeXYGraph tmpgraph = new NoTimeXYGraph(_logger, dupetable, axesselect.PrimaryAxes[0], axesselect.SecondaryAxes[0], _title, _notes, RenderModeType.NormalRENTALIX);
                    tmpgraph.MdiParent = this.MdiParent;
                    tmpgraph.Show();
                    if (tmpgraph.WindowState != FormWindowState.Maximized)
                        MdiParent.LayoutMdi(MdiLayout.Cascade);
                }
            }
            catch (Exception error)
            {
                _logger.Add("Unable to display graph", error, ErrorLogger.ErrorType.Error, "LOCFRM:MakeGraph");
                MessageBox.Show("Unable to display graph", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        /// <summary>
        /// Condenses the table with the sample and averaging choices from DownSampleForm and shows
        /// the result in a new location window; this form's table stays as it is.
        /// </summary>
        private void DoDownSample()
        {
            if (Plottable != AllowedPlotTypes.Plottable)
            {
                MessageBox.Show("Operation not allowed with current data table.", "Location", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            if (_table == null)
                return;

            // Tables with fewer than 30 rows are refused before the dialog opens.
            if (_table.Rows.Count < 30)
            {
                MessageBox.Show("You do not have enough data points to reduce.", "Reduce", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return;
            }

            DownSampleForm dlg = new DownSampleForm();
            DialogResult result = dlg.ShowDialog();
            if (DialogResult.OK == result)
            {
                DataTable resulttable = DataRelated.CondenseData(_table, dlg.Sample, dlg.Average);
                string title = "Location: (reduced) " + StringRelated.SensibleLocationName(_filename);
                // The new window shares this form's Notes, so notes added there appear on the same
                // location. Windows are cascaded unless the new window opens maximized.
                LocationForm newform = new LocationForm(_mainform, resulttable, title, _notes);
                newform.MdiParent = _mainform;
                newform.Show();
                if (newform.WindowState != FormWindowState.Maximized)
                    MdiParent.LayoutMdi(MdiLayout.Cascade);
            }
        }

        private void menuItemEditDownsample_Click(object sender, System.EventArgs e)
        {
            DoDownSample();
        }

        private ErrorLogger _logger;
        public ErrorLogger Logger
        {
            get { return _logger; }
        }



        #endregion Other Misc

        public void DoCopy()
        {
            if (!_grid.Selection.IsValid)
            {
                MessageBox.Show("The selected range is invalid.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            // Copies the grid's text for the selected range and keeps it on the clipboard after
            // the program exits.
            Clipboard.SetDataObject(_grid.Clip,true);
        }

        private void menuItemXYNoTime_Click(object sender, System.EventArgs e)
        {
            DoMakeNoTimeXYGraph();
        }

        private void menuItemKFactor_Click(object sender, System.EventArgs e)
        {
            DoKFactor();
        }
        /// <summary>
        /// Applies the equation from the KFactor dialog to the chosen column and opens the result
        /// in a new window; the equation, column, new name and decimal count all come from that
        /// dialog.
        /// </summary>
        private void DoKFactor()
        {
            try
            {
                if (Plottable != AllowedPlotTypes.Plottable)
                {
                    MessageBox.Show("Operation not allowed with current data table.", "Location", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                if (_table == null)
                    return;

                KFactor kf = new KFactor(_table);
                DialogResult result = kf.ShowDialog();
                if (result == DialogResult.OK)
                {
                    // OK with no equation set closes the dialog without changing anything.
                    if (kf.Equation == null)
                        return;

                    DataTable resulttable = Mathematics.ApplyEquation(_table, kf.Equation, kf.SelectedColumn, kf.NewName, kf.Decimals);
                    //Points to new table
                    string title = "Location: (corrected) " + StringRelated.SensibleLocationName(_filename);
                    LocationForm newform = new LocationForm(_mainform, resulttable, title, _notes);
                    newform.MdiParent = _mainform;
                    newform.Show();
                    if (newform.WindowState != FormWindowState.Maximized)
                        MdiParent.LayoutMdi(MdiLayout.Cascade);
                }
            }
            catch (Exception error)
            {
                _logger.Add("Unable to adjust time", error, ErrorLogger.ErrorType.Error, "LOCFRM:CorrectTime");
                MessageBox.Show("An error occurred while correcting the time.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }

        }

        /// <summary>
        /// Shifts every timestamp by the span chosen in FixTime and opens the shifted copy in a new
        /// window.
        /// </summary>
        private void menuItemEditCorrectTime_Click(object sender, System.EventArgs e)
        {
            try
            {
                if (Plottable != AllowedPlotTypes.Plottable)
                {
                    MessageBox.Show("Operation not allowed with current data table.", "Location", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                if (_table == null)
                    return;

                FixTime ft = new FixTime(_table);
                DialogResult result = ft.ShowDialog();
                if (result == DialogResult.OK)
                {
                    TimeSpan sp = ft.SelectedSpan;
                    DataTable resulttable = DataRelated.AdjustTime(_table, sp);
                    //Points to new table
                    string title = "Location: (time corrected) " + StringRelated.SensibleLocationName(_filename);
                    LocationForm newform = new LocationForm(_mainform, resulttable, title, _notes);
                    newform.MdiParent = _mainform;
                    newform.Show();
                    if (newform.WindowState != FormWindowState.Maximized)
                        MdiParent.LayoutMdi(MdiLayout.Cascade);
                }
            }
            catch (Exception error)
            {
                _logger.Add("Unable to adjust time", error, ErrorLogger.ErrorType.Error, "LOCFRM:CorrectTime");
                MessageBox.Show("An error occurred while correcting the time.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        private void menuItemNotesAttachPhoto_Click(object sender, System.EventArgs e)
        {
            DoOperationAttachPhoto(false);
        }

        /// <summary>
        /// Copies a chosen .jpg into the location's notes, or into the first site note when issite
        /// is true, and then refreshes the icons. Cancel or any exception does nothing.
        /// </summary>
        private void DoOperationAttachPhoto(bool issite)
        {
            try
            {
                OpenFileDialog openName = new OpenFileDialog();
                openName.Filter = "Image (*.jpg)|*.jpg";
                openName.FilterIndex = 0;
                openName.Title = "Select Image";
                DialogResult result = openName.ShowDialog();
                if (result == DialogResult.OK)
                {
                    if (issite)
                        GetSiteNote(0).AttachPhoto(openName.FileName);
                    else
                    _notes.AttachPhoto(openName.FileName);
                    UpdateNotesIcons();
                    return;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Opens the events editor for the location. If no events note exists yet, one is saved
        /// first so that the icon refresh at the end finds it.
        /// </summary>
        private void menuItemAddEvents_Click(object sender, System.EventArgs e)
        {
            Events ev = new Events(_notes.Path(Notes.NoteType.Events));
            if (!_notes.HasType(Notes.NoteType.Events))
            {
                ev.Save();
            }
            EventsForm evf = new EventsForm(_logger, ev);
            evf.DisplayTitle = "Events: " + _notes.ShortLocationName;
            evf.MdiParent = _mainform;
            evf.Show();
            UpdateNotesIcons();
        }

        private void menuItemFileNotesEditText_Click(object sender, System.EventArgs e)
        {
            DoAttachText(false);
        }
        /// <summary>
        /// Opens the text note of the location, or of the first site note. If the note doesn't
        /// exist, an empty file is created first, so the editor always has a file to open.
        /// Exceptions end the action without a message.
        /// </summary>
        private void DoAttachText(bool issite)
        {
            try
            {
                Notes usenotes = _notes;
                if(issite)
                    usenotes = GetSiteNote(0);
                if (usenotes == null)
                    return;
                string noteloc = usenotes.Path(Notes.NoteType.Text);
                if (!usenotes.HasType(Notes.NoteType.Text))
                {
                    FileRelated.WriteTextFile(noteloc, "", false);
                    UpdateNotesIcons();
                }
                NoteTagData ntd = new NoteTagData(Notes.NoteType.Text,noteloc, "Text Note",false, issite);
                OpenMDIEditor(ntd);
            }
            catch { return; }
        }

        /// <summary>
        /// Rescans the note icons when the window regains focus, so notes added from other windows
        /// show up.
        /// </summary>
        private void LocationForm_Activated(object sender, System.EventArgs e)
        {
            if((DateTime.Now-_lastnoteupdate).TotalSeconds > 2)
                UpdateNotesIcons();
        }

        private void menuItemFileNoteSiteNotesTextNote_Click(object sender, System.EventArgs e)
        {
            DoAttachText(true);
        }

        /// <summary>
        /// Attaching a site photo needs a first site note to exist.
        /// </summary>
        private void menuItemFileNotesSiteNotesAttachPhoto_Click(object sender, System.EventArgs e)
        {
            Notes note = GetSiteNote(0);
            if (note != null)
                DoOperationAttachPhoto(true);
        }

        private void menuItemFileNotesNoteManager_Click(object sender, System.EventArgs e)
        {
            DoNoteManager();
        }

        /// <summary>
        /// Shows the NoteManager for the location and its site notes. OK opens the selected note,
        /// and Yes starts a new attachment of the selected kind and scope. Icons are refreshed
        /// afterwards whatever the result.
        /// </summary>
        private void DoNoteManager()
        {
            NoteManager nm = new NoteManager(_title, _notes, _sitenotelist);
            nm.StatsData = this._statsinfo;
            DialogResult res = nm.ShowDialog();
            if (res == DialogResult.OK)
            {
                OpenMDIEditor(nm.Selected);
            }else if(res == DialogResult.Yes)
            {
                // Only the photo and text kinds have a create action; a Yes on any other kind just
                // refreshes.
                if (nm.Selected.Type == Notes.NoteType.Photo)
                    DoOperationAttachPhoto(nm.Selected.SiteNote);
                if (nm.Selected.Type == Notes.NoteType.Text)
                    DoAttachText(nm.Selected.SiteNote);
            }
            UpdateNotesIcons();

        }
        private void menuItemXY_Click(object sender, EventArgs e)
        {
            DoMakeGraph();
        }

        private void menuItemEnergyEfficiency_Click(object sender, EventArgs e)
        {
            DoEngEff();
        }
        /// <summary>
        /// Graphs the CO2 column against ventilation alarm lines derived from the outdoor-air CO2
        /// level the user enters, then shows the reference text in a read-only window. Any failure
        /// ends with one generic error message.
        /// </summary>
        public void DoEngEff()
        {
            try
            {
                OneTimeBox box = new OneTimeBox("Energy Savings/ IAQ Balance", ENGEFFINSTRUCTS, "EnergyEffWiz1");
                if (OneTimeBox.ShowBox("EnergyEffWiz1"))
                    box.ShowDialog();

                int colforiaqid = -1;
                // Column names are matched without regard to case, and the last matching column
                // wins.
                for (int i = 0; i < _table.Columns.Count; i++)
                {
                    if (_table.Columns[i].ColumnName.ToLower().Contains("carbon dioxide") || _table.Columns[i].ColumnName.ToLower().Contains("co2"))
                        colforiaqid = i;
                }

                // Index 0 is the time column and -1 means no match, so both are rejected.
                if (colforiaqid <= 0)
                {
                    MessageBox.Show("Unable to find a CO2 ppm column in the selected data!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }

                com.PrineRex.Analysis.OutdoorAir oa = new com.PrineRex.Analysis.OutdoorAir(_filename);
                if (oa.ShowDialog() == DialogResult.Cancel)
                    return;
                double outdoorair = oa.OutdoorAirCO2;

                // The graph's axis index leaves out the time column, matching PreselectColumn; for
                // example, a CO2 column at table index 4 is passed as axis 3.
                int[] primary = new int[] { colforiaqid - 1 };
                int[] secondary = new int[0];
                com.PrineRex.Graph.XYGraph tmpgraph = new com.PrineRex.Graph.XYGraph(this.Logger, _table, primary, secondary,
                    _title, _notes, RenderModeType.NormalRENTALIX);

                tmpgraph.MdiParent = this.MdiParent;
                tmpgraph.Show();
                if (tmpgraph.WindowState != FormWindowState.Maximized)
                    MdiParent.LayoutMdi(MdiLayout.Cascade);

                string aaname = "Ventilation Alarm Lines";
                // The named standards path and the default standards are created before
                // AutoAddAlarms, which places the alarm lines relative to the outdoor-air value.
                AutoAxisStandards.CreatePath(aaname);
                AutoAxisStandards.CreateDefaultStandards();
                tmpgraph.AutoAddAlarms(aaname, outdoorair);
                tmpgraph.AutoScaleAxes();

                string[] instr = new string[] { "From ASHRAE 62-2007: Thus, maintaining a steady-state CO2 concentration in a space no greater than about 700ppm above outdoor air levels will indicate that a substantial majority of visitors entering a space will be satisfied with respect to bioeffluents (body odor). A more detailed discussion of bioeffluents, as well as the use of indoor air CO2 to estimate building ventilation rates, is contained in ASTM Standard D6245." };
                TextFileForm bm = new TextFileForm(Logger, instr);
                bm.DisplayTitle = "ASHRAE 62-2007";
                bm.ReadOnly = true;
                bm.Show(this);
            }
            catch
            {
                MessageBox.Show("An error occured while producing the graph.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }
        private void noteToolBar1_NoteManagerLinkClicked(object sender, EventArgs arg)
        {
            DoNoteManager();
        }
        private void menuItemNoteManager_Click(object sender, EventArgs e)
        {
            DoNoteManager();
        }
        /// <summary>
        /// Shows a one-time usage hint, then adds each dropped file to the location's notes through
        /// NoteManager and refreshes the icons.
        /// </summary>
        private void LocationForm_DragDrop(object sender, DragEventArgs e)
        {
            if(OneTimeBox.ShowBox("DRAGDROP"))
            {
                OneTimeBox box = new OneTimeBox("Drag Drop","You can drag notes to other applications like Word or Dragon Naturally Speaking or you may drop them on your desktop to create copies. Use a single-click to open the note in GarreLio PC or click and drag to copy the file.\r\n\r\nNote that on some machines using Windows 7, you will use the right-click to open the note and left-click to drag the note.", "DRAGDROP");
                    box.ShowDialog();

            }
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                string[] files = (string[])e.Data.GetData(DataFormats.FileDrop);

                foreach (string file in files)
                    NoteManager.DoDragDrop(file, _notes, this._notes.ShortLocationName);
                UpdateNotesIcons();
            }
        }

        /// <summary>
        /// Only file drops are accepted, as copies; any other data shows the no-drop cursor.
        /// </summary>
        private void LocationForm_DragEnter(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
                e.Effect = DragDropEffects.Copy;
            else
                e.Effect = DragDropEffects.None;
        }

        /// <summary>
        /// Builds a summary of the logged data (file, row and column counts, time span, end time,
        /// device and source) and shows it as a text window. Any exception falls through to the
        /// notice at the end.
        /// </summary>
        private void menuItemLoggerInfo_Click(object sender, EventArgs evargs)
        {
            try
            {
                int cols = _table.Columns.Count;
                int rows = _table.Rows.Count;
                DateTime begin, end;
                TimeSpan deltatime = new TimeSpan(0);
                TimeSpan actualspan;
                DataRelated.TableDateAndSpan(_table, out begin, out end, out actualspan);
                // The span stays zero unless the end time is after the start time, so a single-row
                // or reversed table reports no duration.
                if (end > begin)
                    deltatime = end - begin;
                string devicename = "";
                if (_table.ExtendedProperties.ContainsKey("DeviceInfo"))
                    devicename = (string)_table.ExtendedProperties["DeviceInfo"];
                string datasource = "";
                if (_table.ExtendedProperties.ContainsKey("DataSource"))
                    datasource = (string)_table.ExtendedProperties["DataSource"];
                // When both are present, "Description" replaces "DataSource".
                if (_table.ExtendedProperties.ContainsKey("Description"))
                    datasource = (string)_table.ExtendedProperties["Description"];

                StringBuilder text = LoggerInfo.BuildDisplayScreen(_filename, rows, cols, deltatime, end, devicename, datasource);

                TextFileForm bm = new TextFileForm(this._logger, ref text);
                bm.MdiParent = _mainform;
                bm.DisplayTitle = "Log Info " + _title;
                bm.Show();
                // Returning here skips the "not available" notice that is meant only for the
                // failure path.
                return;                
            }
            catch { }
            MessageBox.Show("Logger information is not available for the current Location file. Note that only GarreLio 2010.56 logger software and higer supports the Logger Info file.", "GarreLioPC", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
        }

        public void DoExport()
        {
            DoExportExcel();
        }
        public void DoAttachPhoto()
        {
            DoOperationAttachPhoto(false);
        }


        /// <summary>
        /// Passes the main form, table, notes, logger and MDI parent to AutoStats, which runs the
        /// comparative statistics.
        /// </summary>
        public void DoAutoStats()
        {
            AutoStats.DoAutoStats(this._mainform, this._table, this._notes, this.Logger, this.MdiParent);
        }
        private void menuItemAutoStats_Click(object sender, EventArgs e)
        {
            DoAutoStats();
        }

        private void menuItemLast4_Click(object sender, EventArgs e)
        {
            TimeTruncate(new TimeSpan(4, 0, 0));
        }

        private void menuItemLast8_Click(object sender, EventArgs e)
        {
            TimeTruncate(new TimeSpan(8, 0, 0));
        }

        private void menuItemLast24_Click(object sender, EventArgs e)
        {
            TimeTruncate(new TimeSpan(24, 0, 0));
        }

        /// <summary>
        /// Keeps only the final span of data (4, 8 or 24 hours from the menu) and shows it in a new
        /// window under a "(truncated)" title.
        /// </summary>
        private void TimeTruncate(TimeSpan span)
        {
            try
            {
                if (Plottable != AllowedPlotTypes.Plottable)
                {
                    MessageBox.Show("Operation not allowed with current data table.", "Location", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                if (_table == null)
                    return;

                DataTable resulttable = DataRelated.TimeTruncate_LastSpan(_table, null, span, false);
                //Points to new table
                string title = "Location: (truncated) " + StringRelated.SensibleLocationName(_filename);
                LocationForm newform = new LocationForm(_mainform, resulttable, title, _notes);
                newform.MdiParent = _mainform;
                newform.Show();
                if (newform.WindowState != FormWindowState.Maximized)
                    MdiParent.LayoutMdi(MdiLayout.Cascade);
            }
            catch (Exception error)
            {
                _logger.Add("Unable to adjust time", error, ErrorLogger.ErrorType.Error, "LOCFRM:CorrectTime");
                MessageBox.Show("An error occurred while correcting the time.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        /// <summary>
        /// For data opened from an .lcz archive, the refresh manager repacks the extracted copy
        /// when the window closes.
        /// </summary>
        private void LocationForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (_ziprefreshmanager != null)
                _ziprefreshmanager.Repack();
        }

        /// <summary>
        /// Runs a menu action by name; the name is upper-cased first, so "kfactor" matches KFACTOR.
        /// Names that match no action are ignored.
        /// </summary>
        public void Execute(string cmd)
        {
            cmd = cmd.ToUpper();
            if (cmd.CompareTo("NOTEMANAGER") == 0)
                DoNoteManager();
            if (cmd.CompareTo("ENERGYEFF") == 0)
                DoEngEff();
            if (cmd.CompareTo("KFACTOR") == 0)
                DoKFactor();
        }

        private void menuItemReviewPhotos_Click(object sender, EventArgs e)
        {
            ShowPhotoReview();
        }

        /// <summary>
        /// Lists photos attached to the source file and opens the one the user selects.
        /// </summary>
        private void ShowPhotoReview()
        {
            PhotoReviewForm dlg = new PhotoReviewForm(_filename, PhotoReview.ReviewMode.Photo);

            DialogResult rres = dlg.ShowDialog();
            if (DialogResult.OK == rres)
            {
                string selected = dlg.Selected;
                if (selected != null && selected.Length > 0)
                {
                    // The chosen photo opens in the shell's default application for its file type,
                    // or in the program's own photo window where the system can't open it.
                    try { System.Diagnostics.Process.Start(selected); }
                    catch (Exception)
                    {
                        DrawingAndPhotoForm dwp = new DrawingAndPhotoForm(_logger, selected, true, true);
                        dwp.MdiParent = _mainform;
                        dwp.DisplayTitle = "Photo: " + _title;
                        dwp.Show();
                    }
                }
            }

        }

        /// <summary>
        /// GarreLioHR specific, but named in general LocationForm sense
        /// </summary>
        public ArrayList GetAxesNames()
        {
            if (_table == null)
                return null;

            ArrayList tmp = new ArrayList();
            foreach(DataColumn dc in _table.Columns)
            {
                string colname = dc.ColumnName;
                // Drops the bracketed suffix so that unit variants merge into one name; for
                // example, "Temp (F)" and "Temp (C)" both become "Temp " and appear once. A name
                // that starts with '(' is kept whole.
                int lpos = colname.IndexOf('(');
                int rpos = colname.IndexOf(')');
                if(lpos>0 && rpos>lpos)
                    colname = colname.Substring(0, lpos);

                if(!tmp.Contains(colname))
                    tmp.Add(colname);
            }
            return tmp;
        }

        /// <summary>
        /// Reads a key and a port name from the registry and sends the key to that serial port.
        /// Only if the port is available and the send succeeds is a one-sheet report generated for
        /// _filename and opened.
        /// </summary>
        private void menuItemQuickReport_Click(object sender, EventArgs e)
        {
            string key = (string)RegistryRelated.GetRENTALIXRegistryItem("LIC:Key", "");
            string comport = (string)RegistryRelated.GetRENTALIXRegistryItem("LIC:Serial", "");
            com.PrineRex.SerialComs.SerialPort sp = new com.PrineRex.SerialComs.SerialPort();
            // Both registry values default to empty strings, which reach the serial calls
            // unchanged.
            if (sp.IsAvailable_COM(comport) && sp.Send(comport, key))
            {
                string outputfile;
                if (Reports.Generator.GenerateOneSheet(_filename, _logger, out outputfile))
                {
                    if (outputfile != null)
                        System.Diagnostics.Process.Start(outputfile);
                }
            }
            else
            {
                MessageBox.Show("An ARG license is required to generate a Quick Report, please contact salesteam@vendor.example.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        private void LocationForm_Shown(object sender, EventArgs e)
        {
        }
    }
}
