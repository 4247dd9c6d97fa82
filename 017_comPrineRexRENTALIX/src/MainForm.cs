/*
 * Runs the application's main window: an MDI parent that opens logged-data files into child
 * windows, dispatches toolbar, menu and tile-click commands, and starts separate transfer,
 * calibration and reporting programs. The constructor reads registry settings to choose between
 * the classic toolbar and a tile surface painted on the MDI client, and it restores the
 * recent-file list. It hands command-line opening, news, release notes and registration reminders
 * to one-shot timers, so they run after the form is shown. Files opened from the dialog, the
 * recent list, a drop or the command line go through SmartOpenFiles for packed .lcz files and
 * through the AddLocationForm overloads otherwise. Tile clicks and toolbar buttons resolve to
 * command names or image indexes that call the same Do* methods, and commands that need data reach
 * the active MDI child through IWSPCForm.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Diagnostics;

using com.PrineRex.FileLocation;
using com.PrineRex.Graph;
using com.PrineRex.Utilities;
using com.PrineRex.Reports;
using com.PrineRex.SerialComs;

using System.IO;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using Process = System.Diagnostics.Process;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Besides hosting the child windows, the form owns the recent-file menu, the error logger
	/// handed to the dialogs and child windows it creates, and the tile-mode flag that decides what
	/// the MDI client paints.
	/// </summary>
	public class MainForm : System.Windows.Forms.Form
	{
		/// <summary>
		/// Recent-file list bound to the MRU placeholder item under Recent Files. It loads from and
		/// saves to a registry key, and its clicks come back through OnMenuFileMru.
		/// </summary>
		private MruMenu mruMenu;

        private System.Windows.Forms.ToolBar toolBarMainForm;
        private System.Windows.Forms.MainMenu mainMenu;
        private System.Windows.Forms.MenuItem menuFile;
        private System.Windows.Forms.MenuItem menuItemFileOpen;
        private System.Windows.Forms.MenuItem menuItemFileRecent;
        private System.Windows.Forms.MenuItem menuItemFileMRU;
        private System.Windows.Forms.MenuItem menuItem1;
        private System.Windows.Forms.MenuItem menuItemFileExit;
        private System.Windows.Forms.MenuItem menuWindow;
        private System.Windows.Forms.MenuItem menuItemWindowCascade;
        private System.Windows.Forms.MenuItem menuItemWindowTile;
        private System.Windows.Forms.MenuItem menuOptions;
        private System.Windows.Forms.MenuItem menuItemPreferences;
        private System.Windows.Forms.ImageList imageListToolbar;
        private System.Windows.Forms.ToolBarButton toolBarButtonOpen;
        private System.Windows.Forms.ToolBarButton toolBarButtonTransfer;
        private System.Windows.Forms.ToolBarButton toolBarButtonPrint;
        private System.Windows.Forms.ToolBarButton toolBarButtonCopy;
        private System.Windows.Forms.ToolBarButton toolBarSep1;
        private System.Windows.Forms.ToolBarButton toolBarButtonGraph;
        private System.Windows.Forms.ToolBarButton toolBarSep2;
        private System.Windows.Forms.ToolBarButton toolBarButtonCompare;
        private System.Windows.Forms.ToolBarButton toolBarButtonHelp;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.MenuItem menuItemWindowCloseAll;
		private System.Windows.Forms.MenuItem menuItemFileTransfer;
		private System.Windows.Forms.MenuItem menuItemFileComposite;
		/// <summary>
		/// Fires once, 500 ms after construction, and only when arguments were given. Files named
		/// on the command line therefore open after the window exists; the tick disables the timer.
		/// </summary>
		private System.Windows.Forms.Timer timerOpenCmdLine;
		/// <summary>
		/// Built once in the constructor and rebuilt after the graph options dialog closes, so it
		/// reflects the options just saved.
		/// </summary>
		private Configuration _configuration;
		private System.Windows.Forms.MenuItem menuItemHelp;
		private System.Windows.Forms.MenuItem menuItemHelpAbout;
		private System.Windows.Forms.MenuItem menuItemHelpHelp;
		private System.Windows.Forms.MenuItem menuItemFileAdvReporting;
        private System.Windows.Forms.ToolBarButton toolBarButtonARG;
        private System.Windows.Forms.MenuItem menuItem2;
        private System.Windows.Forms.MenuItem menuItemFileCreateTableFromSite;
        private System.Windows.Forms.MenuItem menuItemFileTransferGW3016;
        private System.Windows.Forms.MenuItem menuItemEditAlarms;
        private System.Windows.Forms.ToolBarButton toolBarButtonXYGraph;
        private System.Windows.Forms.ToolBarButton toolBarButtonCompareLocations;
        private System.Windows.Forms.ToolBarButton toolBarButtonStripGraph;
        private System.Windows.Forms.MenuItem menuItemFileUploadSitesLocs;
        private System.Windows.Forms.MenuItem menuItemFileTransferFromClassicalLine;
        private System.Windows.Forms.MenuItem menuItem3;
        private System.Windows.Forms.MenuItem menuItem4;
        private System.Windows.Forms.MenuItem menuItemMIETransfer;
        private System.Windows.Forms.MenuItem menuItem5;
        private System.Windows.Forms.ToolBarButton toolBarButtonNoteHelp;
        private System.Windows.Forms.MenuItem menuItemHelpNotes;
        private System.Windows.Forms.MenuItem menuItem8;
        private System.Windows.Forms.ToolBarButton toolBarButtonTable;
        private System.Windows.Forms.MenuItem menuItemFM801Trans;
        private System.Windows.Forms.MenuItem menuItemNewsChannel;
        /// <summary>
        /// One-shot, 1 s after startup. It is enabled only when no command-line files were given
        /// and NewsChannel.ShowNewsFeed asks for the feed.
        /// </summary>
        private System.Windows.Forms.Timer timerShowNews;
        /// <summary>
        /// One-shot registration reminder, enabled at startup once the remind count has run down;
        /// its tick shows the Register dialog a single time.
        /// </summary>
        private System.Windows.Forms.Timer timerRegister;
        private System.Windows.Forms.MenuItem menuItemRegister;
        private System.Windows.Forms.MenuItem menuItemOpenExpFromDevice;
        private ToolBarButton toolBarButtonExportExcel;
        private MenuItem menuItemOpenGWL;
        private ToolBarButton toolBarButtonGWL;
        private MenuItem menuItem6;
        private MenuItem menuItem7;
        private MenuItem menuItem9;
        private MenuItem menuItem12HourFormat;
        private MenuItem menuItem24HourFormat;
        private MenuItem menuItemTimeFormatDefault;
        /// <summary>
        /// Clears the pressed-tile feedback. A click draws the highlight directly, and 350 ms later
        /// the tick invalidates the client so a normal paint replaces it.
        /// </summary>
        private Timer timerResetTileFeedback;
        /// <summary>
        /// Tile icons that TileManager draws by index, so the order in which the designer adds the
        /// images matters.
        /// </summary>
        private ImageList imageListTiles;
        private MenuItem menuItem10;
        private MenuItem menuItemShowToolbar;
        /// <summary>
        /// Bottom strip holding the APPS and DATA buttons plus the red status label; it is visible
        /// only in tile mode.
        /// </summary>
        private MenuStrip menuStripBottom;
        private ToolStripMenuItem aPPSToolStripMenuItemAPPS;
        private ToolStripMenuItem dATAToolStripMenuItem;
        /// <summary>
        /// Created with the field so it exists before the constructor body runs. It is shared
        /// through Logger and closed in MainForm_Closing.
        /// </summary>
        private ErrorLogger _logger = new ErrorLogger(true);
        private MenuItem menuItemUnpackLCZ;
        private MenuItem menuItemDownloadParticlePlus;
        /// <summary>
        /// Clears the status label once after SetStatusError, which sets its interval to 5000 ms on
        /// every call.
        /// </summary>
        private Timer timerResetError;
        /// <summary>
        /// Command-line arguments, kept until timerOpenCmdLine_Tick consumes them and sets this to
        /// null.
        /// </summary>
        private string[] _args;
        /// <summary>
        /// Passed to the report wizard, the designer and the questionnaire. Within this class only
        /// DoARG assigns it, setting None after a passing check.
        /// </summary>
        private LicenseType _licensetype = LicenseType.None;
        public ErrorLogger Logger { get { return _logger;  } }
        /// <summary>
        /// Status message area appended to the bottom strip in the constructor. SetStatusError
        /// writes to it and timerResetError empties it.
        /// </summary>
        private ToolStripLabel ToolStripStatusLabel = new ToolStripLabel();
        private MenuItem menuItemTileMode;
        private MenuItem menuItemClassicMode;
        /// <summary>
        /// One-shot, enabled by SetupDisplayMode whenever tile mode is on, so the tile instructions
        /// appear after the current call has returned.
        /// </summary>
        private Timer timerTileMessage;
        private MenuItem menuItem12;
        private MenuItem menuItemPC4000Cal;
        /// <summary>
        /// One-shot, 500 ms, enabled at startup when release notes are waiting; its tick hands over
        /// to TryReleaseNotes.
        /// </summary>
        private Timer timerNewRelease;
        private MenuItem menuItemTransferPrineRexSerial;
        private MenuItem menuItemTransferPM601;
        private MenuItem menuItemLocFilePwd;
        private MenuItem menuItemDownloadDSXMDataLogger;
        private ToolBarButton toolBarButtonAddPhoto;
        /// <summary>
        /// The MDI client created by IsMdiContainer. The tile surface is painted on it, and its
        /// mouse clicks become tile commands.
        /// </summary>
        private MdiClient ClientControl;
        /// <summary>
        /// True in tile mode: the client paints tiles and the bottom strip is shown. It comes from
        /// the DrawTiles registry value, and SetupDisplayMode keeps the two in step.
        /// </summary>
        private bool _drawtiles;

	    /// <summary>
	    /// Order matters here. InitForm runs first so the MDI client exists and has its handlers,
	    /// and the menu, toolbar and timer fields used below are non-null only after
	    /// InitializeComponent.
	    /// </summary>
	    public MainForm(string[] args)
	    {
	        this.InitForm();
	        //
	        // Required for Windows Form Designer support
	        //
	        InitializeComponent();
	        //
	        FormsRelated.StandardFormSettings(this);
	        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable;
	        //
            com.PrineRex.Shared.Location.ZipLocManager.CleanUp();

            // Hidden from the File menu; packed .lcz files are instead unpacked by SmartOpenFiles
            // when they are opened or dropped.
            menuItemUnpackLCZ.Visible = false;
	        //
	        mruMenu = new MruMenuInline(this.menuItemFileMRU, new MruMenu.ClickedHandler(this.OnMenuFileMru),
	            @"SOFTWARE\PrineRex\GarreLioPC\MRU");
	        // Loaded before any file opens, so later AddFile calls extend the stored list. The
	        // list is written back in MainForm_Closing.
	        mruMenu.LoadFromRegistry();
	        //
	        string[] mruList = mruMenu.GetFiles();
	        mruMenu.AddFiles(mruList);
	        //
	        //Used to disable buttons on toolbar for no data files open
	        EnableToolBarIcons(ChildWindowTypes.None);
	        //
            toolBarMainForm.TextAlign = ToolBarTextAlign.Underneath;
            
            // MainToolBar defaults to 0 here. SetupDisplayMode(0) below reads it again with a
            // default of 1, and does the same for DrawTiles; its result is the one that remains.
            Int32 key = Convert.ToInt32(RegistryRelated.GetRENTALIXRegistryItem("MainToolBar", 0));
            toolBarMainForm.Visible = (key > 0);
            menuItemShowToolbar.Checked = (key > 0);

            Int32 key2 = Convert.ToInt32(RegistryRelated.GetRENTALIXRegistryItem("DrawTiles", 1));
            if (key2 > 0)
                _drawtiles = true;
            else
                _drawtiles = false;

            menuStripBottom.Visible = _drawtiles;
            // Mode 0 is the startup case: it applies the stored display mode without forcing tile
            // or classic view.
            SetupDisplayMode(0);
            //
            _configuration = new Configuration(_logger);
            //
            string keystr =  RegistryRelated.GetRENTALIXRegistryItem("LIC:Key", "").ToString();
            string serialstr = RegistryRelated.GetRENTALIXRegistryItem("LIC:Serial", "").ToString(); ;
            //
            _logger.Add("Version: " + "2025.18", ErrorLogger.ErrorType.Info, "START");
            //
            _running(serialstr, keystr);
            //
            Boolean startnews = false;

            // The arguments are kept and opened later by timerOpenCmdLine. Having any also
            // suppresses the news, release-notes and registration prompts below, so they do not
            // compete with the opened files.
            _args = args;
            if ( _args!=null && _args.Length > 0 )
            {
                timerOpenCmdLine.Interval = 500;
                timerOpenCmdLine.Enabled = true;
                startnews = true;
                _logger.Add("Has Args: " + _args[0], ErrorLogger.ErrorType.Info, "MAINFORM");
            }


         
            menuItemFileComposite.Visible = true;
            //
	        string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
	        // Documents\GarreLio is the default folder for the open and site dialogs. Failing to
	        // create it is ignored.
	        try
	        {
	            docPath += "\\GarreLio";
	            System.IO.Directory.CreateDirectory(docPath);
	        }
	        catch { } // no nothing  will catch below
            if (startnews==false) // dont open both at the same time
            {
                // ShowNewsFeed only decides whether the feed is due. The window itself opens from
                // timerShowNews once the form is running.
                if (NewsChannel.ShowNewsFeed())
		        {
			        //
                    this.timerShowNews.Enabled = true;
			        //
		        }
                
            }
            if (startnews == false)
            {
                // Release notes take precedence: the registration reminder is considered only when
                // there are no notes to show. Any failure in this block is ignored, and then
                // nothing is shown.
                try
                {
                    String filepath;
                    var lst = com.PrineRex.Shared.ReleaseNotes.ReleaseNotes.NotesToShow(out filepath);
                    if (lst != null)
                        this.timerNewRelease.Enabled = true;
                    else
                    {
                        // The value is cast rather than converted, so a stored value that is not
                        // an Int32 throws and the catch below skips the reminder.
                        int val = (Int32)RegistryRelated.GetRENTALIXRegistryItem("ProductRegistered", 0);
                        if (val == 0)
                        {
                            // Worked example: with the default 3 and a snooze date in the past,
                            // the first start writes 2 and the second writes 1. The third computes
                            // 0, writes nothing and enables the reminder. Because 1 stays stored,
                            // every later start reminds until ProductRegistered is non-zero.
                            int count = (Int32)RegistryRelated.GetRENTALIXRegistryItem("RegisterRemindCount", 3);
                            // The default date lies in the past, so with no snooze stored the
                            // countdown runs on every start.
                            DateTime d1 = Parser.AutoDate((String)RegistryRelated.GetRENTALIXRegistryItem("RegisterRemindSnooze", "1-Jan-2000"));
                            if (d1 < DateTime.Now)
                            {
                                count--;
                                if (count > 0)
                                    RegistryRelated.WriteRENTALIXRegistryItem("RegisterRemindCount", count);
                                else
                                    this.timerRegister.Enabled = true; // the count has run out: remind
                            }
                        }
                    }
                }
                catch
                {
                }
            }
            // Default stays checked unless the current format is explicitly 12-hour or 24-hour;
            // the two checks below are independent.
            menuItem12HourFormat.Checked = false;
            menuItem24HourFormat.Checked = false;
            menuItemTimeFormatDefault.Checked = true;

            if (TimeFormat.CurrentFormat() == TimeFormat.TimeFormatType.Hour12)
            {
                menuItem12HourFormat.Checked = true;
                menuItemTimeFormatDefault.Checked = false;
            }
            if (TimeFormat.CurrentFormat() == TimeFormat.TimeFormatType.Hour24)
            {
                menuItem24HourFormat.Checked = true;
                menuItemTimeFormatDefault.Checked = false;
            }
            //
            menuStripBottom.Items.Add(ToolStripStatusLabel);
            ToolStripStatusLabel.Text = "";
            ToolStripStatusLabel.ForeColor = Color.Red;
           
            if (Screen.PrimaryScreen.WorkingArea.Height < 700)
                this.WindowState = FormWindowState.Maximized;
	    }

	    /// <summary>
	    /// Called by the recent-file menu with the item's position and path. A path that no longer
	    /// exists is reported and removed from the list, and an exception while checking abandons
	    /// the click silently. A file that SmartOpenFiles declines, including any non-.lcz file,
	    /// opens as a file-based LocationForm.
	    /// </summary>
	    private void OnMenuFileMru(int number, String filename)
	    {
	        try
	        {
	            if ( !System.IO.File.Exists(filename))
	            {
	                MessageBox.Show("The location file you are trying to open is no longer available. Did you move or delete the file?",
	                    "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning);
	                mruMenu.RemoveFile(filename);
	                return;
	            }
	        }
	        catch
	        {
	            return;
	        }
            if (!this.SmartOpenFiles(filename))
                AddLocationForm(filename);
	    }

	    /// <summary>
	    /// Runs before InitializeComponent, when only the form itself exists. It turns on MDI,
	    /// records the program folder on first run and hooks the MDI client's paint, resize and
	    /// click events. _drawtiles still holds its default false here, so SetupDisplayMode applies
	    /// the tile background colour later.
	    /// </summary>
	    protected void InitForm()
	    {
            // The form's own MDI client (made by IsMdiContainer) is the one the children and tiles use.
            this.IsMdiContainer = true;
	        // On first run the program's own folder becomes the stored application path, and it is
	        // persisted for later starts; the other programs are started from there.
	        string appdir = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "") as string;
	        // Only an empty stored value is replaced. Once set, every launcher below uses the
	        // stored folder, even if the program later runs from elsewhere.
	        if (appdir.Length < 1)
	        {
	            appdir = Application.StartupPath;
	            RegistryRelated.WriteRENTALIXRegistryItem("Directory:ApplicationPath", appdir);
	        }

            //find my client
            ClientControl = null;
            // The MdiClient is found by type, so the paint, resize and click handlers attach to it.
            foreach (Control c in this.Controls)
            {
                ClientControl = c as MdiClient;
                if (ClientControl != null)
                    break;
            }

            if (_drawtiles)
            {
                if (ClientControl != null)
                    ClientControl.BackColor = Color.FromArgb(0, 25, 64);
            }
            // Hooked once here. Paint checks _drawtiles each time it runs, so switching modes
            // later needs a repaint, not re-hooking.
            ClientControl.Paint += ClientControl_Paint;
            ClientControl.Resize += ClientControl_Resize;
            ClientControl.MouseClick += ClientControl_MouseClick;
        }

        /// <summary>
        /// Second half of the click feedback. Disabling the timer first keeps it one-shot, and
        /// invalidating repaints the tiles without the highlight.
        /// </summary>
        private void timerResetTileFeedback_Tick(object sender, EventArgs e)
        {
            this.timerResetTileFeedback.Enabled = false;
            ClientControl.Invalidate();
        }

        /// <summary>
        /// TileManager hit-tests the click, draws the pressed feedback through a temporary Graphics
        /// and returns the tile's command name. A miss yields an empty action, which ProcessAction
        /// ignores. The reset timer starts either way.
        /// </summary>
        private void ClientControl_MouseClick(object sender, MouseEventArgs e)
        {
            Graphics g = ClientControl.CreateGraphics();
            string action;
            if (TileManager.GetCommandAndDrawFeedbackAt(e.Location, g, out action) == false)
                action = "";
            g.Dispose();
            timerResetTileFeedback.Enabled = true;
            ProcessAction(action);
        }

        /// <summary>
        /// The tiles are drawn against the client's current size, so every resize repaints the
        /// whole surface.
        /// </summary>
        private void ClientControl_Resize(object sender, EventArgs e)
        {
            ClientControl.Invalidate();
        }

        /// <summary>
        /// The full client rectangle is passed on every paint, whatever part of the surface
        /// actually needs repainting.
        /// </summary>
        private void ClientControl_Paint(object sender, PaintEventArgs e)
        {
            if (_drawtiles)
                TileManager.DrawTiles(e.Graphics, new Rectangle(0, 0, ClientControl.Width, ClientControl.Height), imageListTiles);
        }

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
		    // Errors while disposing the designer container are swallowed, so base.Dispose always
		    // runs.
		    try
		    {
                if (disposing && components != null)
		            components.Dispose();
		    }
		    catch { }
            base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.toolBarMainForm = new System.Windows.Forms.ToolBar();
            this.toolBarButtonOpen = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonTransfer = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonGWL = new System.Windows.Forms.ToolBarButton();
            this.toolBarSep1 = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonPrint = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonCopy = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonXYGraph = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonStripGraph = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonTable = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonAddPhoto = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonARG = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonExportExcel = new System.Windows.Forms.ToolBarButton();
            this.toolBarSep2 = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonNoteHelp = new System.Windows.Forms.ToolBarButton();
            this.toolBarButtonHelp = new System.Windows.Forms.ToolBarButton();
            this.imageListToolbar = new System.Windows.Forms.ImageList(this.components);
            this.mainMenu = new System.Windows.Forms.MainMenu(this.components);
            this.menuFile = new System.Windows.Forms.MenuItem();
            this.menuItemFileOpen = new System.Windows.Forms.MenuItem();
            this.menuItemOpenGWL = new System.Windows.Forms.MenuItem();
            this.menuItemFileComposite = new System.Windows.Forms.MenuItem();
            this.menuItemFileCreateTableFromSite = new System.Windows.Forms.MenuItem();
            this.menuItemFileAdvReporting = new System.Windows.Forms.MenuItem();
            this.menuItem7 = new System.Windows.Forms.MenuItem();
            this.menuItem6 = new System.Windows.Forms.MenuItem();
            this.menuItemUnpackLCZ = new System.Windows.Forms.MenuItem();
            this.menuItem3 = new System.Windows.Forms.MenuItem();
            this.menuItemFileTransfer = new System.Windows.Forms.MenuItem();
            this.menuItemDownloadDSXMDataLogger = new System.Windows.Forms.MenuItem();
            this.menuItemTransferPrineRexSerial = new System.Windows.Forms.MenuItem();
            this.menuItemFileTransferGW3016 = new System.Windows.Forms.MenuItem();
            this.menuItemDownloadParticlePlus = new System.Windows.Forms.MenuItem();
            this.menuItemTransferPM601 = new System.Windows.Forms.MenuItem();
            this.menuItemFM801Trans = new System.Windows.Forms.MenuItem();
            this.menuItemOpenExpFromDevice = new System.Windows.Forms.MenuItem();
            this.menuItemMIETransfer = new System.Windows.Forms.MenuItem();
            this.menuItemFileTransferFromClassicalLine = new System.Windows.Forms.MenuItem();
            this.menuItem12 = new System.Windows.Forms.MenuItem();
            this.menuItemPC4000Cal = new System.Windows.Forms.MenuItem();
            this.menuItem5 = new System.Windows.Forms.MenuItem();
            this.menuItemFileUploadSitesLocs = new System.Windows.Forms.MenuItem();
            this.menuItem4 = new System.Windows.Forms.MenuItem();
            this.menuItemFileRecent = new System.Windows.Forms.MenuItem();
            this.menuItemFileMRU = new System.Windows.Forms.MenuItem();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.menuItemFileExit = new System.Windows.Forms.MenuItem();
            this.menuOptions = new System.Windows.Forms.MenuItem();
            this.menuItemPreferences = new System.Windows.Forms.MenuItem();
            this.menuItemEditAlarms = new System.Windows.Forms.MenuItem();
            this.menuItem9 = new System.Windows.Forms.MenuItem();
            this.menuItem12HourFormat = new System.Windows.Forms.MenuItem();
            this.menuItem24HourFormat = new System.Windows.Forms.MenuItem();
            this.menuItemTimeFormatDefault = new System.Windows.Forms.MenuItem();
            this.menuItemLocFilePwd = new System.Windows.Forms.MenuItem();
            this.menuWindow = new System.Windows.Forms.MenuItem();
            this.menuItemWindowCascade = new System.Windows.Forms.MenuItem();
            this.menuItemWindowTile = new System.Windows.Forms.MenuItem();
            this.menuItemWindowCloseAll = new System.Windows.Forms.MenuItem();
            this.menuItem10 = new System.Windows.Forms.MenuItem();
            this.menuItemShowToolbar = new System.Windows.Forms.MenuItem();
            this.menuItemTileMode = new System.Windows.Forms.MenuItem();
            this.menuItemClassicMode = new System.Windows.Forms.MenuItem();
            this.menuItemHelp = new System.Windows.Forms.MenuItem();
            this.menuItemHelpHelp = new System.Windows.Forms.MenuItem();
            this.menuItemHelpNotes = new System.Windows.Forms.MenuItem();
            this.menuItem8 = new System.Windows.Forms.MenuItem();
            this.menuItemNewsChannel = new System.Windows.Forms.MenuItem();
            this.menuItemRegister = new System.Windows.Forms.MenuItem();
            this.menuItem2 = new System.Windows.Forms.MenuItem();
            this.menuItemHelpAbout = new System.Windows.Forms.MenuItem();
            this.timerOpenCmdLine = new System.Windows.Forms.Timer(this.components);
            this.timerShowNews = new System.Windows.Forms.Timer(this.components);
            this.timerRegister = new System.Windows.Forms.Timer(this.components);
            this.timerResetTileFeedback = new System.Windows.Forms.Timer(this.components);
            this.imageListTiles = new System.Windows.Forms.ImageList(this.components);
            this.menuStripBottom = new System.Windows.Forms.MenuStrip();
            this.aPPSToolStripMenuItemAPPS = new System.Windows.Forms.ToolStripMenuItem();
            this.dATAToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.timerResetError = new System.Windows.Forms.Timer(this.components);
            this.timerTileMessage = new System.Windows.Forms.Timer(this.components);
            this.timerNewRelease = new System.Windows.Forms.Timer(this.components);
            this.menuStripBottom.SuspendLayout();
            this.SuspendLayout();
            // 
            // toolBarMainForm
            // 
            this.toolBarMainForm.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
            this.toolBarMainForm.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[] {
            this.toolBarButtonOpen,
            this.toolBarButtonTransfer,
            this.toolBarButtonGWL,
            this.toolBarSep1,
            this.toolBarButtonPrint,
            this.toolBarButtonCopy,
            this.toolBarButtonXYGraph,
            this.toolBarButtonStripGraph,
            this.toolBarButtonTable,
            this.toolBarButtonAddPhoto,
            this.toolBarButtonARG,
            this.toolBarButtonExportExcel,
            this.toolBarSep2,
            this.toolBarButtonNoteHelp,
            this.toolBarButtonHelp});
            this.toolBarMainForm.ButtonSize = new System.Drawing.Size(37, 27);
            this.toolBarMainForm.Divider = false;
            this.toolBarMainForm.DropDownArrows = true;
            this.toolBarMainForm.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.toolBarMainForm.ImageList = this.imageListToolbar;
            this.toolBarMainForm.Location = new System.Drawing.Point(0, 0);
            this.toolBarMainForm.Name = "toolBarMainForm";
            this.toolBarMainForm.ShowToolTips = true;
            this.toolBarMainForm.Size = new System.Drawing.Size(1076, 55);
            this.toolBarMainForm.TabIndex = 0;
            this.toolBarMainForm.Wrappable = false;
            this.toolBarMainForm.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.toolBarMainForm_ButtonClick);
            // 
            // toolBarButtonOpen
            // 
            this.toolBarButtonOpen.ImageIndex = 0;
            this.toolBarButtonOpen.Name = "toolBarButtonOpen";
            this.toolBarButtonOpen.Text = "Open";
            this.toolBarButtonOpen.ToolTipText = "Open Logged Data (Location File) stored on your computer";
            // 
            // toolBarButtonTransfer
            // 
            this.toolBarButtonTransfer.ImageIndex = 1;
            this.toolBarButtonTransfer.Name = "toolBarButtonTransfer";
            this.toolBarButtonTransfer.Text = "Transfer";
            this.toolBarButtonTransfer.ToolTipText = "Transfer and open Logged Data (Location files) from your attached PrineRex Datalog" +
                "ger";
            // 
            // toolBarButtonGWL
            // 
            this.toolBarButtonGWL.ImageIndex = 14;
            this.toolBarButtonGWL.Name = "toolBarButtonGWL";
            this.toolBarButtonGWL.Text = "GWL";
            this.toolBarButtonGWL.ToolTipText = "Open Logged Data (Location Files) from PrineRexLive";
            // 
            // toolBarSep1
            // 
            this.toolBarSep1.Name = "toolBarSep1";
            this.toolBarSep1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
            // 
            // toolBarButtonPrint
            // 
            this.toolBarButtonPrint.ImageIndex = 2;
            this.toolBarButtonPrint.Name = "toolBarButtonPrint";
            this.toolBarButtonPrint.Text = "Print";
            this.toolBarButtonPrint.ToolTipText = "Print";
            // 
            // toolBarButtonCopy
            // 
            this.toolBarButtonCopy.ImageIndex = 3;
            this.toolBarButtonCopy.Name = "toolBarButtonCopy";
            this.toolBarButtonCopy.Text = "Copy";
            this.toolBarButtonCopy.ToolTipText = "Copy to Clipboard";
            // 
            // toolBarButtonXYGraph
            // 
            this.toolBarButtonXYGraph.ImageIndex = 4;
            this.toolBarButtonXYGraph.Name = "toolBarButtonXYGraph";
            this.toolBarButtonXYGraph.Text = "Graph";
            this.toolBarButtonXYGraph.ToolTipText = "Create Graph";
            // 
            // toolBarButtonStripGraph
            // 
            this.toolBarButtonStripGraph.ImageIndex = 5;
            this.toolBarButtonStripGraph.Name = "toolBarButtonStripGraph";
            this.toolBarButtonStripGraph.Text = "Compare";
            this.toolBarButtonStripGraph.ToolTipText = "Compare Locations";
            // 
            // toolBarButtonTable
            // 
            this.toolBarButtonTable.ImageIndex = 11;
            this.toolBarButtonTable.Name = "toolBarButtonTable";
            this.toolBarButtonTable.Text = "Site Table";
            this.toolBarButtonTable.ToolTipText = "Create Site Table";
            // 
            // toolBarButtonAddPhoto
            // 
            this.toolBarButtonAddPhoto.ImageIndex = 13;
            this.toolBarButtonAddPhoto.Name = "toolBarButtonAddPhoto";
            this.toolBarButtonAddPhoto.Text = "Add Photo";
            // 
            // toolBarButtonARG
            // 
            this.toolBarButtonARG.ImageIndex = 8;
            this.toolBarButtonARG.Name = "toolBarButtonARG";
            this.toolBarButtonARG.Text = "Report";
            this.toolBarButtonARG.ToolTipText = "Advanced Report Generator";
            // 
            // toolBarButtonExportExcel
            // 
            this.toolBarButtonExportExcel.ImageIndex = 12;
            this.toolBarButtonExportExcel.Name = "toolBarButtonExportExcel";
            this.toolBarButtonExportExcel.Text = "Export ";
            // 
            // toolBarSep2
            // 
            this.toolBarSep2.Name = "toolBarSep2";
            this.toolBarSep2.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
            // 
            // toolBarButtonNoteHelp
            // 
            this.toolBarButtonNoteHelp.ImageIndex = 10;
            this.toolBarButtonNoteHelp.Name = "toolBarButtonNoteHelp";
            this.toolBarButtonNoteHelp.Text = "Note Help";
            this.toolBarButtonNoteHelp.ToolTipText = "Help Using Notes";
            // 
            // toolBarButtonHelp
            // 
            this.toolBarButtonHelp.ImageIndex = 7;
            this.toolBarButtonHelp.Name = "toolBarButtonHelp";
            this.toolBarButtonHelp.Text = "Help";
            this.toolBarButtonHelp.ToolTipText = "General Help";
            // 
            // imageListToolbar
            // 
            this.imageListToolbar.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListToolbar.ImageStream")));
            this.imageListToolbar.TransparentColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.imageListToolbar.Images.SetKeyName(0, "tool_open.bmp");
            this.imageListToolbar.Images.SetKeyName(1, "tool_trans.bmp");
            this.imageListToolbar.Images.SetKeyName(2, "tool_print.bmp");
            this.imageListToolbar.Images.SetKeyName(3, "tool_copy.bmp");
            this.imageListToolbar.Images.SetKeyName(4, "tool_xy.bmp");
            this.imageListToolbar.Images.SetKeyName(5, "tool_comp.bmp");
            this.imageListToolbar.Images.SetKeyName(6, "tool_web.bmp");
            this.imageListToolbar.Images.SetKeyName(7, "tool_help.bmp");
            this.imageListToolbar.Images.SetKeyName(8, "tool_arg.bmp");
            this.imageListToolbar.Images.SetKeyName(9, "");
            this.imageListToolbar.Images.SetKeyName(10, "notehelp.bmp");
            this.imageListToolbar.Images.SetKeyName(11, "tool_table.bmp");
            this.imageListToolbar.Images.SetKeyName(12, "excel1-icon.bmp");
            this.imageListToolbar.Images.SetKeyName(13, "photo-attach1-icon.bmp");
            this.imageListToolbar.Images.SetKeyName(14, "GW_Icon.bmp");
            // 
            // mainMenu
            // 
            this.mainMenu.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuFile,
            this.menuOptions,
            this.menuWindow,
            this.menuItemHelp});
            // 
            // menuFile
            // 
            this.menuFile.Index = 0;
            this.menuFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemFileOpen,
            this.menuItemOpenGWL,
            this.menuItemFileComposite,
            this.menuItemFileCreateTableFromSite,
            this.menuItemFileAdvReporting,
            this.menuItem7,
            this.menuItem6,
            this.menuItemUnpackLCZ,
            this.menuItem3,
            this.menuItemFileTransfer,
            this.menuItemDownloadDSXMDataLogger,
            this.menuItemTransferPrineRexSerial,
            this.menuItemFileTransferGW3016,
            this.menuItemDownloadParticlePlus,
            this.menuItemTransferPM601,
            this.menuItemFM801Trans,
            this.menuItemOpenExpFromDevice,
            this.menuItemMIETransfer,
            this.menuItemFileTransferFromClassicalLine,
            this.menuItem12,
            this.menuItemPC4000Cal,
            this.menuItem5,
            this.menuItemFileUploadSitesLocs,
            this.menuItem4,
            this.menuItemFileRecent,
            this.menuItem1,
            this.menuItemFileExit});
            this.menuFile.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuFile.Text = "&File";
            // 
            // menuItemFileOpen
            // 
            this.menuItemFileOpen.Index = 0;
            this.menuItemFileOpen.Text = "&Open...";
            this.menuItemFileOpen.Click += new System.EventHandler(this.menuItemFileOpen_Click);
            // 
            // menuItemOpenGWL
            // 
            this.menuItemOpenGWL.Index = 1;
            this.menuItemOpenGWL.Text = "Open from PrineRexLive...";
            this.menuItemOpenGWL.Click += new System.EventHandler(this.menuItemOpenGWL_Click);
            // 
            // menuItemFileComposite
            // 
            this.menuItemFileComposite.Index = 2;
            this.menuItemFileComposite.Text = "&Compare Location Files...";
            this.menuItemFileComposite.Click += new System.EventHandler(this.menuItemFileComposite_Click);
            // 
            // menuItemFileCreateTableFromSite
            // 
            this.menuItemFileCreateTableFromSite.Index = 3;
            this.menuItemFileCreateTableFromSite.Text = "Create Table from Site...";
            this.menuItemFileCreateTableFromSite.Click += new System.EventHandler(this.menuItemFileCreateTableFromSite_Click);
            // 
            // menuItemFileAdvReporting
            // 
            this.menuItemFileAdvReporting.Index = 4;
            this.menuItemFileAdvReporting.Text = "&Advanced Reporting...";
            this.menuItemFileAdvReporting.Click += new System.EventHandler(this.menuItemFileAdvReporting_Click);
            // 
            // menuItem7
            // 
            this.menuItem7.Index = 5;
            this.menuItem7.Text = "Export Entire Site to CSV...";
            this.menuItem7.Click += new System.EventHandler(this.menuItem7_Click);
            // 
            // menuItem6
            // 
            this.menuItem6.Enabled = false;
            this.menuItem6.Index = 6;
            this.menuItem6.Text = "NIOSH Dampness and Mold Summary...";
            this.menuItem6.Click += new System.EventHandler(this.menuItem6_Click);
            // 
            // menuItemUnpackLCZ
            // 
            this.menuItemUnpackLCZ.Index = 7;
            this.menuItemUnpackLCZ.Text = "Unpack Portable Location File (.LCZ)";
            this.menuItemUnpackLCZ.Click += new System.EventHandler(this.menuItemUnpackLCZ_Click);
            // 
            // menuItem3
            // 
            this.menuItem3.Index = 8;
            this.menuItem3.Text = "-";
            // 
            // menuItemFileTransfer
            // 
            this.menuItemFileTransfer.Index = 9;
            this.menuItemFileTransfer.Text = "Transfer from PrineRex Meter via USB...";
            this.menuItemFileTransfer.Click += new System.EventHandler(this.menuItemFileTransfer_Click);
            // 
            // menuItemDownloadDSXMDataLogger
            // 
            this.menuItemDownloadDSXMDataLogger.Index = 10;
            this.menuItemDownloadDSXMDataLogger.Text = "Transfer from DirectSense XM Datalogging Probe...";
            this.menuItemDownloadDSXMDataLogger.Click += new System.EventHandler(this.menuItemDownloadDSXMDataLogger_Click);
            // 
            // menuItemTransferPrineRexSerial
            // 
            this.menuItemTransferPrineRexSerial.Index = 11;
            this.menuItemTransferPrineRexSerial.Text = "Transfer from PrineRex Meter via Serial Cable...";
            this.menuItemTransferPrineRexSerial.Click += new System.EventHandler(this.menuItemTransferPrineRexSerial_Click);
            // 
            // menuItemFileTransferGW3016
            // 
            this.menuItemFileTransferGW3016.Index = 12;
            this.menuItemFileTransferGW3016.Text = "Transfer from PC-3016 Particulate Meter...";
            this.menuItemFileTransferGW3016.Click += new System.EventHandler(this.menuItemFileTransferGW3016_Click);
            // 
            // menuItemDownloadParticlePlus
            // 
            this.menuItemDownloadParticlePlus.Index = 13;
            this.menuItemDownloadParticlePlus.Text = "Transfer from PC-3500/4000/5000 Particulate Meters....";
            this.menuItemDownloadParticlePlus.Click += new System.EventHandler(this.menuItemDownloadParticlePlus_Click);
            // 
            // menuItemTransferPM601
            // 
            this.menuItemTransferPM601.Index = 14;
            this.menuItemTransferPM601.Text = "Transfer from PM-601 Particulate Meter...";
            this.menuItemTransferPM601.Click += new System.EventHandler(this.menuItemTransferPM601_Click);
            // 
            // menuItemFM801Trans
            // 
            this.menuItemFM801Trans.Index = 15;
            this.menuItemFM801Trans.Text = "Transfer from FM-801 Formaldehyde Meter...";
            this.menuItemFM801Trans.Click += new System.EventHandler(this.menuItemFM801Trans_Click);
            // 
            // menuItemOpenExpFromDevice
            // 
            this.menuItemOpenExpFromDevice.Index = 16;
            this.menuItemOpenExpFromDevice.Text = "Transfer Experiment Files from PrineRex Meter...";
            this.menuItemOpenExpFromDevice.Click += new System.EventHandler(this.menuItemOpenExpFromDevice_Click);
            // 
            // menuItemMIETransfer
            // 
            this.menuItemMIETransfer.Index = 17;
            this.menuItemMIETransfer.Text = "Transfer from pDR-1000/1500 Particulate Meter...";
            this.menuItemMIETransfer.Click += new System.EventHandler(this.menuItemMIETransfer_Click);
            // 
            // menuItemFileTransferFromClassicalLine
            // 
            this.menuItemFileTransferFromClassicalLine.Index = 18;
            this.menuItemFileTransferFromClassicalLine.Text = "Transfer from Zephyr/Surveyor Classical Line Instruments...";
            this.menuItemFileTransferFromClassicalLine.Click += new System.EventHandler(this.menuItemFileTransferFromClassicalLine_Click);
            // 
            // menuItem12
            // 
            this.menuItem12.Index = 19;
            this.menuItem12.Text = "-";
            // 
            // menuItemPC4000Cal
            // 
            this.menuItemPC4000Cal.Index = 20;
            this.menuItemPC4000Cal.Text = "Calibrate PC-4000/5000 Series Meter...";
            this.menuItemPC4000Cal.Click += new System.EventHandler(this.menuItemPC4000Cal_Click);
            // 
            // menuItem5
            // 
            this.menuItem5.Index = 21;
            this.menuItem5.Text = "-";
            // 
            // menuItemFileUploadSitesLocs
            // 
            this.menuItemFileUploadSitesLocs.Index = 22;
            this.menuItemFileUploadSitesLocs.Text = "Create Sites/Locations and Upload to PrineRex Meter...";
            this.menuItemFileUploadSitesLocs.Click += new System.EventHandler(this.menuItemFileUploadSitesLocs_Click);
            // 
            // menuItem4
            // 
            this.menuItem4.Index = 23;
            this.menuItem4.Text = "-";
            // 
            // menuItemFileRecent
            // 
            this.menuItemFileRecent.Index = 24;
            this.menuItemFileRecent.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemFileMRU});
            this.menuItemFileRecent.Text = "Recent Files...";
            // 
            // menuItemFileMRU
            // 
            this.menuItemFileMRU.Index = 0;
            this.menuItemFileMRU.Text = "MRU";
            // 
            // menuItem1
            // 
            this.menuItem1.Index = 25;
            this.menuItem1.Text = "-";
            // 
            // menuItemFileExit
            // 
            this.menuItemFileExit.Index = 26;
            this.menuItemFileExit.MergeOrder = 5;
            this.menuItemFileExit.Text = "E&xit";
            this.menuItemFileExit.Click += new System.EventHandler(this.menuItemFileExit_Click);
            // 
            // menuOptions
            // 
            this.menuOptions.Index = 1;
            this.menuOptions.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemPreferences,
            this.menuItemEditAlarms,
            this.menuItem9,
            this.menuItemLocFilePwd});
            this.menuOptions.MergeOrder = 3;
            this.menuOptions.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuOptions.Text = "&Options";
            // 
            // menuItemPreferences
            // 
            this.menuItemPreferences.Index = 0;
            this.menuItemPreferences.Text = "&Set Graph Options...";
            this.menuItemPreferences.Click += new System.EventHandler(this.menuItemPreferences_Click);
            // 
            // menuItemEditAlarms
            // 
            this.menuItemEditAlarms.Index = 1;
            this.menuItemEditAlarms.Text = "Edit &Alarm Data...";
            this.menuItemEditAlarms.Click += new System.EventHandler(this.menuItemEditAlarms_Click);
            // 
            // menuItem9
            // 
            this.menuItem9.Index = 2;
            this.menuItem9.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItem12HourFormat,
            this.menuItem24HourFormat,
            this.menuItemTimeFormatDefault});
            this.menuItem9.Text = "&Time Format...";
            // 
            // menuItem12HourFormat
            // 
            this.menuItem12HourFormat.Index = 0;
            this.menuItem12HourFormat.Text = "12-Hour Clock";
            this.menuItem12HourFormat.Click += new System.EventHandler(this.menuItem12HourFormat_Click);
            // 
            // menuItem24HourFormat
            // 
            this.menuItem24HourFormat.Index = 1;
            this.menuItem24HourFormat.Text = "24-Hour Clock";
            this.menuItem24HourFormat.Click += new System.EventHandler(this.menuItem24HourFormat_Click);
            // 
            // menuItemTimeFormatDefault
            // 
            this.menuItemTimeFormatDefault.Index = 2;
            this.menuItemTimeFormatDefault.Text = "Default";
            this.menuItemTimeFormatDefault.Click += new System.EventHandler(this.menuItemTimeFormatDefault_Click);
            // 
            // menuItemLocFilePwd
            // 
            this.menuItemLocFilePwd.Index = 3;
            this.menuItemLocFilePwd.Text = "Location File Password";
            this.menuItemLocFilePwd.Click += new System.EventHandler(this.menuItemLocFilePwd_Click);
            // 
            // menuWindow
            // 
            this.menuWindow.Index = 2;
            this.menuWindow.MdiList = true;
            this.menuWindow.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemWindowCascade,
            this.menuItemWindowTile,
            this.menuItemWindowCloseAll,
            this.menuItem10,
            this.menuItemShowToolbar,
            this.menuItemTileMode,
            this.menuItemClassicMode});
            this.menuWindow.MergeOrder = 5;
            this.menuWindow.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuWindow.Text = "&Window";
            // 
            // menuItemWindowCascade
            // 
            this.menuItemWindowCascade.Index = 0;
            this.menuItemWindowCascade.Text = "&Cascade";
            this.menuItemWindowCascade.Click += new System.EventHandler(this.menuItemWindowCascade_Click);
            // 
            // menuItemWindowTile
            // 
            this.menuItemWindowTile.Index = 1;
            this.menuItemWindowTile.Text = "&Tile";
            this.menuItemWindowTile.Click += new System.EventHandler(this.menuItemWindowTile_Click);
            // 
            // menuItemWindowCloseAll
            // 
            this.menuItemWindowCloseAll.Index = 2;
            this.menuItemWindowCloseAll.Text = "C&lose All";
            this.menuItemWindowCloseAll.Click += new System.EventHandler(this.menuItemWindowCloseAll_Click);
            // 
            // menuItem10
            // 
            this.menuItem10.Index = 3;
            this.menuItem10.Text = "-";
            // 
            // menuItemShowToolbar
            // 
            this.menuItemShowToolbar.Index = 4;
            this.menuItemShowToolbar.Text = "Show Tool&bar";
            this.menuItemShowToolbar.Click += new System.EventHandler(this.menuItemShowToolbar_Click);
            // 
            // menuItemTileMode
            // 
            this.menuItemTileMode.Index = 5;
            this.menuItemTileMode.Text = "Display Apps Tile Interface";
            this.menuItemTileMode.Click += new System.EventHandler(this.menuItemTileMode_Click);
            // 
            // menuItemClassicMode
            // 
            this.menuItemClassicMode.Index = 6;
            this.menuItemClassicMode.Text = "Change to Classical Menu View";
            this.menuItemClassicMode.Click += new System.EventHandler(this.menuItemClassicMode_Click);
            // 
            // menuItemHelp
            // 
            this.menuItemHelp.Index = 3;
            this.menuItemHelp.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemHelpHelp,
            this.menuItemHelpNotes,
            this.menuItem8,
            this.menuItemNewsChannel,
            this.menuItemRegister,
            this.menuItem2,
            this.menuItemHelpAbout});
            this.menuItemHelp.MergeOrder = 6;
            this.menuItemHelp.Text = "&Help";
            // 
            // menuItemHelpHelp
            // 
            this.menuItemHelpHelp.Index = 0;
            this.menuItemHelpHelp.Text = "&Help...";
            this.menuItemHelpHelp.Click += new System.EventHandler(this.menuItemHelpHelp_Click);
            // 
            // menuItemHelpNotes
            // 
            this.menuItemHelpNotes.Index = 1;
            this.menuItemHelpNotes.Text = "Help Using Notes...";
            this.menuItemHelpNotes.Click += new System.EventHandler(this.menuItemHelpNotes_Click);
            // 
            // menuItem8
            // 
            this.menuItem8.Index = 2;
            this.menuItem8.Text = "-";
            // 
            // menuItemNewsChannel
            // 
            this.menuItemNewsChannel.Index = 3;
            this.menuItemNewsChannel.Text = "PrineRex News Channel";
            this.menuItemNewsChannel.Click += new System.EventHandler(this.menuItemNewsChannel_Click);
            // 
            // menuItemRegister
            // 
            this.menuItemRegister.Index = 4;
            this.menuItemRegister.Text = "Register your Product....";
            this.menuItemRegister.Click += new System.EventHandler(this.menuItemRegister_Click);
            // 
            // menuItem2
            // 
            this.menuItem2.Index = 5;
            this.menuItem2.Text = "&Support Request...";
            this.menuItem2.Click += new System.EventHandler(this.menuItem2_Click);
            // 
            // menuItemHelpAbout
            // 
            this.menuItemHelpAbout.Index = 6;
            this.menuItemHelpAbout.Text = "&About...";
            this.menuItemHelpAbout.Click += new System.EventHandler(this.menuItemHelpAbout_Click);
            // 
            // timerOpenCmdLine
            // 
            this.timerOpenCmdLine.Tick += new System.EventHandler(this.timerOpenCmdLine_Tick);
            // 
            // timerShowNews
            // 
            this.timerShowNews.Interval = 1000;
            this.timerShowNews.Tick += new System.EventHandler(this.timerShowNews_Tick);
            // 
            // timerRegister
            // 
            this.timerRegister.Interval = 500;
            this.timerRegister.Tick += new System.EventHandler(this.timerRegister_Tick);
            // 
            // timerResetTileFeedback
            // 
            this.timerResetTileFeedback.Interval = 350;
            this.timerResetTileFeedback.Tick += new System.EventHandler(this.timerResetTileFeedback_Tick);
            // 
            // imageListTiles
            // 
            this.imageListTiles.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListTiles.ImageStream")));
            this.imageListTiles.TransparentColor = System.Drawing.Color.Transparent;
            this.imageListTiles.Images.SetKeyName(0, "0-open.png");
            this.imageListTiles.Images.SetKeyName(1, "1-print.png");
            this.imageListTiles.Images.SetKeyName(2, "2-meter.png");
            this.imageListTiles.Images.SetKeyName(3, "3-cloud.png");
            this.imageListTiles.Images.SetKeyName(4, "4-report.png");
            this.imageListTiles.Images.SetKeyName(5, "5-excel.png");
            this.imageListTiles.Images.SetKeyName(6, "6-attachphoto.png");
            this.imageListTiles.Images.SetKeyName(7, "7-info.png");
            this.imageListTiles.Images.SetKeyName(8, "8-help.png");
            this.imageListTiles.Images.SetKeyName(9, "9-report.png");
            this.imageListTiles.Images.SetKeyName(10, "10-stats.png");
            this.imageListTiles.Images.SetKeyName(11, "11-compare.png");
            this.imageListTiles.Images.SetKeyName(12, "12-graphs.png");
            this.imageListTiles.Images.SetKeyName(13, "13-Table.png");
            this.imageListTiles.Images.SetKeyName(14, "14-Email.png");
            this.imageListTiles.Images.SetKeyName(15, "15-check.png");
            this.imageListTiles.Images.SetKeyName(16, "16-clock.png");
            this.imageListTiles.Images.SetKeyName(17, "17-FM801.png");
            this.imageListTiles.Images.SetKeyName(18, "18-tank.png");
            this.imageListTiles.Images.SetKeyName(19, "19-tree.png");
            this.imageListTiles.Images.SetKeyName(20, "20-trees.png");
            this.imageListTiles.Images.SetKeyName(21, "21-Note.png");
            this.imageListTiles.Images.SetKeyName(22, "22-Dust.png");
            this.imageListTiles.Images.SetKeyName(23, "23-Classical.png");
            this.imageListTiles.Images.SetKeyName(24, "");
            this.imageListTiles.Images.SetKeyName(25, "alarms.png");
            this.imageListTiles.Images.SetKeyName(26, "24-Cal.png");
            this.imageListTiles.Images.SetKeyName(27, "25-Probe.png");
            // 
            // menuStripBottom
            // 
            this.menuStripBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.menuStripBottom.ImageScalingSize = new System.Drawing.Size(32, 32);
            this.menuStripBottom.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.aPPSToolStripMenuItemAPPS,
            this.dATAToolStripMenuItem});
            this.menuStripBottom.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow;
            this.menuStripBottom.Location = new System.Drawing.Point(0, 589);
            this.menuStripBottom.Name = "menuStripBottom";
            this.menuStripBottom.Size = new System.Drawing.Size(1076, 40);
            this.menuStripBottom.TabIndex = 1;
            this.menuStripBottom.Text = "menuStripAPPS";
            // 
            // aPPSToolStripMenuItemAPPS
            // 
            this.aPPSToolStripMenuItemAPPS.Image = global::RENTALIX.Properties.Resources.APPSBUTTON;
            this.aPPSToolStripMenuItemAPPS.Name = "aPPSToolStripMenuItemAPPS";
            this.aPPSToolStripMenuItemAPPS.Size = new System.Drawing.Size(135, 36);
            this.aPPSToolStripMenuItemAPPS.Text = "APPS MENU";
            this.aPPSToolStripMenuItemAPPS.Click += new System.EventHandler(this.aPPSToolStripMenuItemAPPS_Click);
            // 
            // dATAToolStripMenuItem
            // 
            this.dATAToolStripMenuItem.Image = global::RENTALIX.Properties.Resources.DATABUTTON;
            this.dATAToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Fuchsia;
            this.dATAToolStripMenuItem.Name = "dATAToolStripMenuItem";
            this.dATAToolStripMenuItem.Size = new System.Drawing.Size(92, 36);
            this.dATAToolStripMenuItem.Text = "DATA";
            this.dATAToolStripMenuItem.Click += new System.EventHandler(this.dATAToolStripMenuItem_Click);
            // 
            // timerResetError
            // 
            this.timerResetError.Interval = 3000;
            this.timerResetError.Tick += new System.EventHandler(this.timerResetError_Tick);
            // 
            // timerTileMessage
            // 
            this.timerTileMessage.Interval = 500;
            this.timerTileMessage.Tick += new System.EventHandler(this.timerTileMessage_Tick);
            // 
            // timerNewRelease
            // 
            this.timerNewRelease.Interval = 500;
            this.timerNewRelease.Tick += new System.EventHandler(this.timerNewRelease_Tick);
            // 
            // MainForm
            // 
            this.AllowDrop = true;
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(1076, 629);
            this.Controls.Add(this.toolBarMainForm);
            this.Controls.Add(this.menuStripBottom);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.menuStripBottom;
            this.Menu = this.mainMenu;
            this.Name = "MainForm";
           
            this.Text = "GarreLio PC";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.MainForm_Closing);
            this.MdiChildActivate += new System.EventHandler(this.MainForm_MdiChildActivate);
            this.ResizeEnd += new System.EventHandler(this.MainForm_ResizeEnd);
            this.DragDrop += new System.Windows.Forms.DragEventHandler(this.MainForm_DragDrop);
            this.DragEnter += new System.Windows.Forms.DragEventHandler(this.MainForm_DragEnter);
            this.menuStripBottom.ResumeLayout(false);
            this.menuStripBottom.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion

        #region Menu Event Handlers

        private void menuItemFileExit_Click(object sender, System.EventArgs e)
        {
            //close down the application
            Application.Exit();
        }

        private void menuItemFileOpen_Click(object sender, System.EventArgs e)
        {
            this.DoOpen();
        }
        /// <summary>
        /// Shows the open dialog in the last folder used and returns the chosen full path, or null
        /// when the dialog is cancelled. DoOpen and the QUICK report path both use it.
        /// </summary>
        private String GetFileNameToOpen()
        {
            string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            docPath += "\\GarreLio";
            // The last folder defaults to Documents\GarreLio. If its drive root no longer exists,
            // for example an unplugged drive, the dialog starts in Documents instead.
            string usepath = RegistryRelated.GetRENTALIXRegistryItem("LastPath", docPath).ToString();
            if (!Directory.Exists(Path.GetPathRoot(usepath)))
                usepath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            //
            OpenFileDialog dlg = new OpenFileDialog();
            // The first filter accepts .loc, .lxx, .lcz and .ljh. DoOpen routes .exp and .htm
            // files elsewhere.
            dlg.Filter = "Location Files (*.loc, *.lcz)|*.loc;*.lxx;*.lcz;*.ljh|Experiments (*.exp)|*.exp|Result Files (*.htm)|*.htm";
            dlg.FilterIndex = 0;
            dlg.InitialDirectory = usepath;
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                return dlg.FileName;
            }
            return null;
        }
        /// <summary>
        /// Opens whatever GetFileNameToOpen returns. Result pages (.htm) go to the shell's default
        /// program and experiments (.exp) to a separate ExperimentNoteForm; neither joins the
        /// recent list or changes LastPath. Any exception from these extension checks is swallowed,
        /// and control falls through to the null check.
        /// </summary>
        private void DoOpen()
        {
            String filename = GetFileNameToOpen();
            try
            {
                if (DirectoryRelated.GetExt(filename).ToLower().CompareTo("htm") == 0)
                {
                    Process.Start(filename);
                    return;
                }
                if (DirectoryRelated.GetExt(filename).ToLower().CompareTo("exp") == 0)
                {
                    var frm = new ExperimentNoteForm(filename, _logger);
                    frm.Show();
                    return;
                }
                
            }
            catch { }

            if (filename == null)
                return;

            // The file joins the recent list before it is opened, so a file that then fails to
            // open still appears there.
            this.mruMenu.AddFile(filename);
            if (!this.SmartOpenFiles(filename))
            {
                this.AddLocationForm(filename);
            }
                // Standard open file

                int pos = filename.LastIndexOfAny(new char[] { '\\', '/' });
                // LastPath keeps only the folder: C:\Data\site1.loc stores C:\Data. The next open
                // dialog and the transfer launchers start from that folder.
                string path = filename.Substring(0, pos);
                RegistryRelated.WriteRENTALIXRegistryItem("LastPath", path);
        }
        /// <summary>
        /// Opens a file-based LocationForm as an MDI child. Unless the child starts maximized, the
        /// children are cascaded, and a child almost as tall as the client area is shortened so the
        /// windows below stay visible. With a 629-pixel client and a 40-pixel bottom strip, any
        /// child 584 pixels or taller loses 90 pixels.
        /// </summary>
        public void AddLocationForm(String filename)
        {
            _logger.Add("Adding Location: " + filename, ErrorLogger.ErrorType.Info, "MAINFORM");
            LocationForm child = new LocationForm(this, filename);
            child.MdiParent = this;
            child.Show();
            // 
            if (child.WindowState != FormWindowState.Maximized)
            {
                LayoutMdi(System.Windows.Forms.MdiLayout.Cascade);
                // make the window smaller to show others below
                if (child.Height >=(this.ClientSize.Height- this.menuStripBottom.Height-5))
                    child.Height-=this.menuStripBottom.Height+50;
            }
        }
        /// <summary>
        /// Same as the one-path overload, except the refresh manager is attached before Show. The
        /// child is then tied to the packed file, image path and location path that the
        /// ZipRefreshManager was built from.
        /// </summary>
        public void AddLocationForm(String filename, com.PrineRex.Shared.Location.ZipRefreshManager refresmanager)
        {
            _logger.Add("Adding Location: " + filename, ErrorLogger.ErrorType.Info, "MAINFORM");
            LocationForm child = new LocationForm(this, filename);
            child.ZIPLOCRefreshManager = refresmanager;
            child.MdiParent = this;
            child.Show();
            // 
            if (child.WindowState != FormWindowState.Maximized)
            {
                LayoutMdi(System.Windows.Forms.MdiLayout.Cascade);
                // make the window smaller to show others below
                if (child.Height >= (this.ClientSize.Height - this.menuStripBottom.Height - 5))
                    child.Height -= this.menuStripBottom.Height + 50;
            }
        }
        /// <summary>
        /// Public entry for showing an in-memory table, with plotting disabled. The site name
        /// passed on is an empty string rather than null, so SetSiteNoteForSiteTable is still
        /// called with it.
        /// </summary>
        public void AddLocation(DataTable table,string  title)
        {
            this.AddLocationForm(table, title, null, LocationForm.AllowedPlotTypes.None, "");
        }
        /// <summary>
        /// Opens a LocationForm over an in-memory table. Notes are read from the packed file's path
        /// only when a refresh manager is given, and a failure leaves the form without notes.
        /// Plottable and the site note are set after Show, and a null site name skips the site
        /// note. Unlike the path overloads, this one applies no height reduction.
        /// </summary>
        private void AddLocationForm(DataTable table, string title, com.PrineRex.Shared.Location.ZipRefreshManager zipman, LocationForm.AllowedPlotTypes plottable, string sitename)
        {
            Notes notes = null;
            try
            {
                if (zipman != null)
                    notes = new Notes(zipman.ZipPath);
            }
            catch { }

            LocationForm child = new LocationForm(this, table, title, notes);
            child.MdiParent = this;
            child.ZIPLOCRefreshManager = zipman;
            child.Show();
            child.Plottable = plottable;
            if(sitename!=null)
                child.SetSiteNoteForSiteTable(sitename);

            if (child.WindowState != FormWindowState.Maximized)
            {
                LayoutMdi(System.Windows.Forms.MdiLayout.Cascade);
            }
        }

        /// <summary>
        /// Each dropped path is tried in turn. SmartOpenFiles handles packed files with data sets.
        /// When it declines, .loc and .lxx paths open as file-based windows, and .lcz paths are
        /// unpacked again and opened as one window on the unpacked image. The extension tests use
        /// Contains, so they match anywhere in the lower-cased path.
        /// </summary>
        private void MainForm_DragDrop(object sender, System.Windows.Forms.DragEventArgs e)
        {
            if (e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop))
            {
                string[] strfilenames = (string[])e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop);
                foreach (string file in strfilenames)
                {
                    if (!this.SmartOpenFiles(file))
                    {
                        if (file.ToLower().Contains(".loc") || file.ToLower().Contains(".lxx"))
                        {
                            AddLocationForm(file);
                        }
                        if (file.ToLower().Contains(".lcz"))
                        {
                            com.PrineRex.Shared.Location.ZipLocManager zipman = new com.PrineRex.Shared.Location.ZipLocManager(file);
                            String locpath;
                            String imgpath;
                            bool protect;
                            // Same unpack order as SmartOpenFiles: the standard format first, a
                            // password failure stops there, and then the alternative format is
                            // tried.
                            if (zipman.UnPack(out locpath, out imgpath, out protect))
                            {
                                AddLocationForm(imgpath, new com.PrineRex.Shared.Location.ZipRefreshManager(file, imgpath, locpath));
                            }
                            else if (protect)
                            {
                                MessageBox.Show("The password to open the PrineRex Location File is incorrect. Please make sure you have entered the correct password under OPTIONS menu.",
                                        "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);

                            }
                            else if (zipman.UnPackADVXM(out locpath, out imgpath))
                            {
                                AddLocationForm(imgpath, new com.PrineRex.Shared.Location.ZipRefreshManager(file, imgpath, locpath));
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Opens a packed .lcz file as one LocationForm per data set, all sharing one refresh
        /// manager, and returns true. It returns false for null, for any path without .lcz, for a
        /// wrong password (after a warning) and for a package with no readable sets; the caller
        /// then opens the path another way. A package with two sets yields windows titled
        /// '&lt;name&gt; Set 1' and '&lt;name&gt; Set 2'.
        /// </summary>
        public bool SmartOpenFiles(String filename)
        {
            if (filename == null)
                return false;
            //
               
                if (filename.ToLower().Contains(".lcz"))
                {
                    com.PrineRex.Shared.Location.ZipLocManager zipman = new com.PrineRex.Shared.Location.ZipLocManager(filename);
                    String locpath;
                    String imagepath;
                    bool protect;
                    if (zipman.UnPack(out locpath, out imagepath, out protect))
                    {
                        // The set count is checked before the full read; fewer than one set
                        // declines the file.
                        if (com.PrineRex.Shared.Location.LJHFileLocation.PeekNumSets(imagepath) < 1)
                            return false;

                        com.PrineRex.Shared.Location.ZipRefreshManager refreshman = new com.PrineRex.Shared.Location.ZipRefreshManager(filename, imagepath, locpath);
                        com.PrineRex.Shared.Location.LocationDataSet li = (new com.PrineRex.Shared.Location.Location()).ReadDataTable(imagepath);
                        int id = 1;
                        foreach (DataTable table in li.Tables)
                        {
                            String tit = StringRelated.SensibleLocationName(filename) + " Set " + id.ToString();
                            id++;
                            AddLocationForm(table, tit, refreshman, LocationForm.AllowedPlotTypes.Plottable,null);
                        }
                        return true;

                    }
                    if(protect)
                    {
                        MessageBox.Show("The password to open the PrineRex Location File is incorrect. Please make sure you have entered the correct password under OPTIONS menu.",
                                      "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return false;
                    }
                    // Fallback for packages that the standard unpack rejects without a password
                    // error. This route also checks after reading for a null data set and for zero
                    // sets.
                    if (zipman.UnPackADVXM(out locpath, out imagepath))
                    {
                        if (com.PrineRex.Shared.Location.LJHFileLocation.PeekNumSets(imagepath) < 1)
                            return false;
                        
                        com.PrineRex.Shared.Location.ZipRefreshManager refreshman = new com.PrineRex.Shared.Location.ZipRefreshManager(filename, imagepath, locpath);
                        com.PrineRex.Shared.Location.LocationDataSet li = (new com.PrineRex.Shared.Location.Location()).ReadDataTable(imagepath);
                        if (li == null)
                            return false;
                        if (li.NumSets==0)
                            return false;
                        int id = 1;
                        foreach (DataTable table in li.Tables)
                        {
                            String tit = StringRelated.SensibleLocationName(filename) + " Set " + id.ToString();
                            id++;
                            AddLocationForm(table, tit, refreshman, LocationForm.AllowedPlotTypes.Plottable,null);
                        }
                        return true;


                    }
                }
            //

            return false;
        }
	    /// <summary>
	    /// Only file drops are accepted, and only as a copy; AllowDrop is switched on in
	    /// InitializeComponent.
	    /// </summary>
	    private void MainForm_DragEnter(object sender,System.Windows.Forms.DragEventArgs e)
	    {
	        if (e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop))
	            e.Effect = System.Windows.Forms.DragDropEffects.Copy;
	        else e.Effect = System.Windows.Forms.DragDropEffects.None;
	    }

	    private void menuItemWindowCascade_Click(object sender, System.EventArgs e)
	    {
	        LayoutMdi(MdiLayout.Cascade);
	    }

	    private void menuItemWindowTile_Click(object sender, System.EventArgs e)
	    {
	        LayoutMdi(MdiLayout.TileHorizontal);
	    }
	    /// <summary>
	    /// Saves the recent list, closes the logger and runs ZipLocManager.CleanUp again, as the
	    /// constructor did at startup.
	    /// </summary>
	    private void MainForm_Closing(object sender,System.ComponentModel.CancelEventArgs e)
	    {
	        mruMenu.SaveToRegistry();
	        _logger.Close();
            com.PrineRex.Shared.Location.ZipLocManager.CleanUp();
        }

	    private void menuItemPreferences_Click(object sender, System.EventArgs e)
	    {
	        this.DoGraphOptions();
	    }

        private void DoGraphOptions()
        {
            GraphOptionsForm gof = new GraphOptionsForm(this.Logger);
            gof.ShowDialog();
            _configuration = new Configuration(_logger);
        }

	    private void toolBarMainForm_ButtonClick(object sender,
            System.Windows.Forms.ToolBarButtonClickEventArgs e)
	    {
	        try
	        {
                // Commands are chosen by the button's ImageIndex, not by which button was clicked.
                // Changing a button's image index changes what it does. For example, index 14
                // opens the PrineRexLive transfer and index 12 exports.
                int
                    cmd = e.Button.ImageIndex;
                // Commands that act on the active child cast it to IWSPCForm. With no child open
                // they do nothing; a child that does not implement the interface throws
                // InvalidCastException, which the catch logs.
                if (cmd == 0)
                {
                    // Open
                    this.DoOpen();
                }
                if (14 == cmd)
                {
                    DoOpenGWL();
                }

                if (cmd == 1)
                {
                    // Transfer
                    DoTransfer();
                }
                if (cmd == 2)
                {
                    IWSPCForm iwc = (IWSPCForm)this.ActiveMdiChild;
                    if (iwc != null)
                        iwc.DoPrint();
                }
                if (cmd == 3)
                {
                    IWSPCForm iwc = (IWSPCForm)this.ActiveMdiChild;
                    if (iwc != null)
                        iwc.DoCopy();
                }
                if (cmd == 4)
                {
                    this.DoMakeGraph();
                }
                if (cmd == 5)
                {
                this.DoComparison();
                }
                if (cmd == 7)
                {
                    this.DoHelp();
                }

                if (cmd == 8)
                {
                    this.DoARG();
                }
                if (cmd == 9)
                {
                    Assistant a = new Assistant("help_transcriber");
                    a.Show();
                }
                if (cmd == 10)
                {
                    Assistant a = new Assistant("help_notedrop");
                    a.Show();
                }
                
                if (cmd == 11)
                {
                    this.DoCreateSiteTable();
                }
                if (cmd == 12)
                {
                    IWSPCForm iwc = (IWSPCForm)this.ActiveMdiChild;
                    if (iwc != null)
                        iwc.DoExport();
                }
                    if (cmd == 13)
                    {
                        IWSPCForm iwc = (IWSPCForm)this.ActiveMdiChild;
                        if (iwc != null)
                            iwc.DoAttachPhoto();
                    }
	        }
	        catch( Exception ex)
	        {
                _logger.Add("Error Processing Toolbar command", ex, ErrorLogger.ErrorType.Error, "Main:Toolbar");
            }
	    }

	    /// <summary>
	    /// Keeps the toolbar in step with the active child. Only an exact LocationForm counts as
	    /// Loc (subclasses count as Other), and each of its activations also calls
	    /// OneTimeSizeReduction. Any child enables Print and Copy, and having no child disables
	    /// them.
	    /// </summary>
	    private void MainForm_MdiChildActivate(object sender, System.EventArgs e)
	    {
	        if (this.ActiveMdiChild != null)
	        {
	            ChildWindowTypes child = ChildWindowTypes.Other;
	            Type atype = typeof(LocationForm);
	            if (this.ActiveMdiChild.GetType() == atype)
	            {
	                child = ChildWindowTypes.Loc;
                    //
                    ((LocationForm)ActiveMdiChild).OneTimeSizeReduction();
	            }
	            EnableToolBarIcons(child);
	            return;
	        }
	        EnableToolBarIcons(ChildWindowTypes.None);
	    }

        /// <summary>
        /// MdiChildren returns an array copy, so closing children during the loop does not disturb
        /// it.
        /// </summary>
        private void menuItemWindowCloseAll_Click(object sender, System.EventArgs e)
        {
            foreach (Form cf in this.MdiChildren)
            {
                cf.Close();
            }
        }

        private void menuItemFileTransfer_Click(object sender, System.EventArgs e)
        {
            DoTransfer();
        }
	    #endregion

        #region Menu Events
        private void menuItemFileComposite_Click(object sender, System.EventArgs e)
        {
            this.DoComparison();
        }
        /// <summary>
        /// SelectCompare's result picks the comparison: Yes for several files, OK for several days
        /// of one series, and Ignore for automatic statistics with no file chosen. Any other result
        /// does nothing.
        /// </summary>
        private void DoComparison()
        {
            SelectCompare stc = new SelectCompare();
            DialogResult dr = stc.ShowDialog();
            if (dr == DialogResult.Yes)
            {
                DoMultiFileComparison();
            }
            if (dr == DialogResult.OK)
            {
                DoMultiDayComparison();
            }
            if (dr == DialogResult.Ignore)
            {
                AutoStats.DoAutoStats(this, null, null, Logger, this);
            }

        }
        /// <summary>
        /// Builds a composite table in its dialog, then shows it twice: as a plottable table window
        /// and as a trend graph. include lists the indexes 0 to Columns.Count − 2, so four columns
        /// give {0,1,2}. Errors anywhere are logged and reported as a composite failure.
        /// </summary>
        private void DoMultiFileComparison()
        {
            try
            {
                CompositeFiles cmf = new CompositeFiles(_logger);
                if (System.Windows.Forms.DialogResult.OK == cmf.ShowDialog(this))
                {
                    string title = cmf.Title;

                    // create a locform for this
                    this.AddLocationForm(cmf.CompositeTable, title, null, LocationForm.AllowedPlotTypes.Plottable, null);

                    // show graph

                    int np = cmf.CompositeTable.Columns.Count - 1;
                    int[] include = new int[np];
                    for (int i = 0; i < np; i++)
                        include[i] = i;

                    int[] invertedInclude = new int[0];

                    XYGraph gf = new XYGraph(_logger, cmf.CompositeTable, include, invertedInclude, title, null, RenderModeType.TREND);
                    gf.MdiParent = this;
                    gf.Show();
                    if (gf.WindowState != FormWindowState.Maximized)
                    {
                        LayoutMdi(System.Windows.Forms.MdiLayout.Cascade);
                    }
                }


            }
            catch (Exception ex)
            {
                _logger.Add("Unable to create composite table.", ex, ErrorLogger.ErrorType.Error, "Main:Composite");
                MessageBox.Show("Error producing composite table.", "Composite", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

        }
        /// <summary>
        /// Same flow as the multi-file comparison, with one series per day: a NumDays of 3 gives
        /// include {0,1,2}. The graph's primary axis is named after the compared parameter.
        /// </summary>
        private void DoMultiDayComparison()
        {
            try
            {
                MultiDayCompare mdc = new MultiDayCompare(_logger);
                if (System.Windows.Forms.DialogResult.OK == mdc.ShowDialog(this))
                {
                    string title = mdc.Title;

                    // create a locform for this
                    this.AddLocationForm(mdc.Table, title, null, LocationForm.AllowedPlotTypes.Plottable, null);

                    // show graph

                    int np = mdc.NumDays;
                    int[] include = new int[np];
                    for (int i = 0; i < np; i++)
                        include[i] = i;

                    int[] invertedInclude = new int[0];

                    XYGraph gf = new XYGraph(_logger, mdc.Table, include, invertedInclude, title, null, RenderModeType.TREND);
                    gf.PrimaryAxisName = mdc.ParameterName; 
                    gf.MdiParent = this;
                    gf.Show();
                    if (gf.WindowState != FormWindowState.Maximized)
                    {
                        LayoutMdi(System.Windows.Forms.MdiLayout.Cascade);
                    }
                }


            }
            catch (Exception ex)
            {
                _logger.Add("Unable to create composite table.", ex, ErrorLogger.ErrorType.Error, "Main:Composite");
                MessageBox.Show("Error producing composite table.", "Composite", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

        }

        #endregion

        #region Form events handlers
		/// <summary>
		/// Runs once, after construction. Each argument naming an existing file opens like a
		/// recent-file click. If any argument does not exist, the arguments are treated as a path
		/// split at its spaces: all of them, including ones that opened, are joined, each followed
		/// by a space, and that string is tried as one file. For example, 'C:\My' and 'Data\a.loc'
		/// give 'C:\My Data\a.loc ' with its trailing space.
		/// </summary>
		private void timerOpenCmdLine_Tick(object sender, System.EventArgs e)
		{
		    bool cmdlinebad = false;
		    String consol = "";
		    //
		    this.timerOpenCmdLine.Enabled = false;
		    //
            if (this._args == null)
                return;

            for (int i = 0; i < this._args.Length; i++)
            {
                String arg = _args[i]; ;
                consol += arg;
                consol += " ";
                if (System.IO.File.Exists(arg))
                {
                    _logger.Add("TRY ADDING " + arg,ErrorLogger.ErrorType.Info,"MAINFORM");  
                    if (!SmartOpenFiles(arg))
                        AddLocationForm(arg);
                }
                else
                {
                    cmdlinebad = true;
                    _logger.Add("DOES NOT EXIST= " + arg, ErrorLogger.ErrorType.Info, "MAINFORM");
                }
            }

            if (cmdlinebad)
            {
                _logger.Add("Consolidated for open = " + consol, ErrorLogger.ErrorType.Info, "MAINFORM");
                FileInfo fileinfonew = new FileInfo(consol);
                if (fileinfonew.Exists)
                    AddLocationForm(consol);
                else
                    _logger.Add("Consolidated for open NOT EXISTS! = " + consol, ErrorLogger.ErrorType.Info, "MAINFORM");
             
            }
            // Cleared so the arguments are never opened a second time.
            this._args = null;
		}

	    private void menuItemHelpAbout_Click(object sender, System.EventArgs e)
	    {
	        About af = new About();
	        af.ShowDialog();
	    }

	    private void menuItemHelpHelp_Click(object sender, System.EventArgs e)
	    {
	        this.DoHelp();
	    }

	    /// <summary>
	    /// Opens the general help topic modally; any failure is ignored.
	    /// </summary>
	    private void DoHelp()
	    {
	        try
	        {
	            Assistant a = new Assistant("help_rentalix");
	            a.ShowDialog();
	        }
	        catch { }
	    }
	    /// <summary>
	    /// Returns true only when IsAvailable_COM accepts s and Send then accepts s with c. The
	    /// constructor passes the stored serial and key.
	    /// </summary>
	    private bool _running(string s, string c)
	    {
	        var spc = new SerialPort();
	        if (spc.IsAvailable_COM(s) == false)
	            return false;
	        if (spc.Send(s, c) == false)
	            return false;
	        //
	        return true;
	    }
        #endregion

        #region ARG Related
        private void menuItemFileAdvReporting_Click(object sender, System.EventArgs e)
        {
            DoARG();
        }

        /// <summary>
        /// Gate in front of the report generator, run on every selection. A stored serial with no
        /// key first prompts LicenseForm, saves the serial and offers registration if the product
        /// is unregistered. The pair is then checked; on failure LicenseForm asks again, and
        /// registration is offered once the new pair passes. Cancelling any LicenseForm returns at
        /// once.
        /// </summary>
        private void DoARG()
        {

            String key = RegistryRelated.GetRENTALIXRegistryItem("LIC:Key", "").ToString();
            String serial = RegistryRelated.GetRENTALIXRegistryItem("LIC:Serial", "").ToString();

            if (serial.Length > 0 && key.Length == 0)
            {
                // just an serial no key entered, try
                LicenseForm lf = new LicenseForm(serial);
                if (DialogResult.Cancel == lf.ShowDialog())
                    return;
                key = lf.Key;
                serial = lf.Serial;

                RegistryRelated.WriteRENTALIXRegistryItem("LIC:Serial", serial);
                // For just serial, run remind
                var v = (Int32)RegistryRelated.GetRENTALIXRegistryItem("ProductRegistered", 0);
                if (v == 0)
                {
                    Register reg = new Register();
                    reg.ShowDialog();
                }
            }
            // Check together each time ARG is selected
            var spc = new SerialPort();
            var ghj = spc.IsAvailable_COM(serial);
            // Both checks run here even after the first prompt, so a pair entered there is
            // verified again.
            if (ghj == false || spc.Send(serial, key) == false)
            {
                //launch license inout
                LicenseForm lf = new LicenseForm(serial);
                if (DialogResult.Cancel == lf.ShowDialog())
                    return;
                key = lf.Key;
                serial = lf.Serial;
                if (spc.Send(serial, key) && ((Int32)RegistryRelated.GetRENTALIXRegistryItem("ProductRegistered", 0)) == 0)
                {
                    Register reg = new Register();
                    reg.ShowDialog();
                }
            }

            // final chec
            if (spc.IsAvailable_COM(serial))
            {
                // Only a pair that passes this final check is saved and lets Process.Go choose
                // between starting the generator and the trial-expired prompt. If it fails,
                // nothing is saved, the generator does not start and no message is shown.
                if (spc.Send(serial, key) == true)
                {
                    this._licensetype = LicenseType.None;
                    RegistryRelated.WriteRENTALIXRegistryItem("LIC:Key", key);
                    RegistryRelated.WriteRENTALIXRegistryItem("LIC:Serial", serial);
                    // Handle license timez
                    com.PrineRex.Utilities.Process p = new com.PrineRex.Utilities.Process();
                    if (p.Go())
                    {
             
                        this.StartARG();
                    }
                    else
                    {
                        if (DialogResult.Yes == MessageBox.Show(
                            "The trial period for the Advanced Report Generator has expired. If you have been issued a new serial number, please enter it in the About box. You may purchase a license from PrineRex by calling 1-800-555-0100 or visit our web-site www.vendor.example for more information.\n\nWould you like to visit our web-site?",
                            "Advanced Report Generator", MessageBoxButtons.YesNo, MessageBoxIcon.Warning))
                            Process.Start("https://www.vendor.example/software/");
                    }
                }
            }

        }

        /// <summary>
        /// Runs the report wizard after DoARG's check, converting legacy data first with failures
        /// ignored. CANCEL stops. QUICK builds a one-sheet report from a chosen file and opens it
        /// through the shell. FIRST starts the designer from a template or from the selected
        /// existing one. SECOND lets CreateReport choose expert input, user input or the
        /// questionnaire. Any exception is logged and reported as a fatal fault.
        /// </summary>
        private void StartARG()
        {
            try
            {

                
                    //
                    // Update from legacy rtf with updated flow documents
                    try
                    {
                        if (UpgradeToRTF.HasLegacyData())
                        {
                            UpgradeToRTF.ConvertText();
                            UpgradeToRTF.ConvertEquipment();
                            UpgradeToRTF.ConvertTips();
                        }
                    }
                    catch { }
                    //
                    // Find a file to open (if one already open)
                    String optfilename1 = null;
                    try
                    {
                        // The active window's file is offered to the designer only when its
                        // Plottable is None. Windows whose Plottable was set to Plottable or
                        // BarGraph, such as comparison, site-table and .lcz windows, give null.
                        if (this.ActiveMdiChild is LocationForm)
                        {
                            LocationForm lf = (LocationForm)this.ActiveMdiChild;
                            optfilename1 = lf.FileName;
                            if (lf.Plottable != LocationForm.AllowedPlotTypes.None)
                                optfilename1 = null;
                        }
                    }
                    catch { }
                    // 
                    // Start report generator wizard
                    String templatename = "";
                    ReportWiz_Start rsw = new ReportWiz_Start(_licensetype);
                    if (rsw.ShowDialog() == DialogResult.OK)
                    {
                        if (rsw.Action == ReportWiz_Start.StartActions.CANCEL)
                        {
                            return;
                        }

                        // InputExpert is the default mode and is kept whenever no branch below
                        // changes it.
                        ReportDesigner.StartMode sm = ReportDesigner.StartMode.InputExpert;
                        if (rsw.Action == ReportWiz_Start.StartActions.QUICK)
                        {
                            String quickfile = GetFileNameToOpen();
                            if (quickfile == null)
                                return;
                            if (Generator.GenerateOneSheet(quickfile, _logger, out templatename))
                            {
                                // 
                                if (templatename != null)
                                    System.Diagnostics.Process.Start(templatename);
                            }
                            return;
                        }
                        //
                        if (rsw.Action == ReportWiz_Start.StartActions.FIRST)
                        {
                            sm = ReportDesigner.StartMode.Template;
                            if (rsw.SelectedTemplate != null)
                            {
                                templatename = rsw.SelectedTemplate.path;
                                sm = ReportDesigner.StartMode.Existing;
                            }
                        }
                        //
                        if (rsw.Action == ReportWiz_Start.StartActions.SECOND)
                        {
                            CreateReport crw = new CreateReport(_licensetype);
                            if (crw.ShowDialog() == DialogResult.Cancel)
                            {
                                return;
                            }
                            if (crw.Mode == CreateReport.CreateMode.InputExpert)
                                sm = ReportDesigner.StartMode.InputExpert;
                            if (crw.Mode == CreateReport.CreateMode.InputUser)
                                sm = ReportDesigner.StartMode.InputUser;
                            if (crw.Mode == CreateReport.CreateMode.InputQuestionaire)
                            {
                                // The questionnaire is read from questionaire.xml under
                                // QuestionairePath. If RunQuestionaire returns false, the wizard
                                // ends without opening the designer.
                                string qpath = ReportQuestionaire.QuestionairePath + "questionaire.xml";
                                ReportQuestionaire q = new ReportQuestionaire(Logger, _licensetype);
                                if (q.RunQuestionaire(qpath))
                                {
                                    templatename = q.ReportTemplateName;
                                    sm = ReportDesigner.StartMode.Existing;
                                }
                                else
                                    return;
                            }
                        }

                        ReportDesigner rd = new ReportDesigner(this._logger, optfilename1, _licensetype, sm, templatename);
                        rd.ShowDialog();
                    }
            }
            catch (System.Exception ex)
            {
                _logger.Add("", ex, ErrorLogger.ErrorType.Exception, "ARG");
                MessageBox.Show("The Advanced Report Generator generated a fatal fault and will be shut down.",
                "Advanced Report Generator", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }

        }

        #endregion
        
        private void menuItem2_Click(object sender, EventArgs e)
        {
            //email support
            DoEmailSupport();

        }
        /// <summary>
        /// Opens the default mail program on a mailto link whose subject carries the stored serial,
        /// or 'unknown' when none is stored. If nothing handles the link, a message gives the
        /// support address instead.
        /// </summary>
        private void DoEmailSupport()
        {
            try
            {
                String serial = RegistryRelated.GetRENTALIXRegistryItem("LIC:Serial", "unknown").ToString();
                Process.Start("mailto:support@vendor.example?subject=RENTALIX Support Request from Serial number " + serial + "." +
                                "&body=Send this email to receive tech support. Please include a contact name and telephone number where you can be reached.");
            }
            catch
            {
                //no mailer?
                MessageBox.Show("Unable to send a message, please email 'support@vendor.example'",
                                "Support Request", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        
        }

        private void menuItemFileCreateTableFromSite_Click(object sender, EventArgs e)
        {
            this.DoCreateSiteTable();
        }

        /// <summary>
        /// Builds one summary table over every data file under a chosen site folder. The picker
        /// starts at the last site folder, and the chosen folder is stored back with a trailing
        /// backslash. Files are collected recursively with outdoor-air files moved first. The
        /// result opens as a bar-graph table window whose site note lives in Site_Note.loc in that
        /// folder, e.g. C:\Sites\A\Site_Note.loc. An empty table gets a warning and a null one
        /// nothing.
        /// </summary>
        private void DoCreateSiteTable()
        {
            try
            {
                string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                docPath += "\\GarreLio";
                string usepath = RegistryRelated.GetRENTALIXRegistryItem("Directory:LastSite", docPath).ToString();
                if (!usepath.EndsWith("\\"))
                    usepath += "\\";
                //
                FolderBrowserDialog dlg = new FolderBrowserDialog();
                dlg.Description = "Select a folder which contains the data files for the Site.";
                dlg.ShowNewFolderButton = false;
                dlg.SelectedPath = usepath;
                DialogResult r = dlg.ShowDialog();

                if (DialogResult.OK != r)
                    return;

                string path = dlg.SelectedPath;

                string usepath2 = path;
                if (!usepath2.EndsWith("\\"))
                    usepath2 += "\\";
                RegistryRelated.WriteRENTALIXRegistryItem("Directory:LastSite", usepath2);

                string sitename = com.PrineRex.FileLocation.Site.SiteName(path, path);

                Site si = new Site(path, null);
                si.DateFormat = com.PrineRex.FileLocation.Site.DateSpanFormats.Initial_Final;

                string[] files = si.GetFilesRecursive();
                si.MoveOutdoorAirToTop(ref files);

                DataTable table = si.CreateRecursiveSiteTable(files, path, sitename, true);

                if (table != null)
                {
                    if (table.Rows.Count > 0)
                    {
                        string dirpath = path;
                        if (!dirpath.EndsWith("\\"))
                            dirpath += "\\";
                        dirpath += "Site_Note.loc";
                        this.AddLocationForm(table, sitename, null, LocationForm.AllowedPlotTypes.BarGraph, dirpath);
                    }
                    else
                    {
                        MessageBox.Show("There is not any data to display!",
                               "Site", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                }

            } catch (Exception ex) {
                _logger.Add("Unable to create site table.", ex, ErrorLogger.ErrorType.Error, "Main:Composite");
                MessageBox.Show("Error producing site table.", "Site", 
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            
        }

        /// <summary>
        /// Writes every readable data file under a chosen site folder to its own UTF-8 CSV in a
        /// second chosen folder. Each CSV gets an added Filename column holding the
        /// site-and-location name. Tables that read as null are skipped, and cancelling either
        /// folder dialog stops before anything is written.
        /// </summary>
        private void ExportEntireSite()
        {
            try
            {
                string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                docPath += "\\GarreLio";
                string usepath = RegistryRelated.GetRENTALIXRegistryItem("Directory:LastSite", docPath).ToString();
                if (!usepath.EndsWith("\\"))
                    usepath += "\\";
                //
                FolderBrowserDialog dlg = new FolderBrowserDialog();
                dlg.Description = "Select a folder which contains the data files you wish to export.";
                dlg.ShowNewFolderButton = false;
                dlg.SelectedPath = usepath;
                DialogResult r = dlg.ShowDialog();

                if (DialogResult.OK != r)
                    return;

                string path = dlg.SelectedPath;

                string usepath2 = path;
                if (!usepath2.EndsWith("\\"))
                    usepath2 += "\\";
                RegistryRelated.WriteRENTALIXRegistryItem("Directory:LastSite", usepath2);

                string sitename = com.PrineRex.FileLocation.Site.SiteName(path, path);

                Site si = new Site(path, null);
                si.DateFormat = com.PrineRex.FileLocation.Site.DateSpanFormats.Initial_Final;

                string[] files = si.GetFilesRecursive();
                //
                System.Windows.Forms.FolderBrowserDialog dlgsave = new System.Windows.Forms.FolderBrowserDialog();
                dlgsave.Description = "Select a folder to store the EXPORTED data:";
                dlgsave.ShowNewFolderButton = true;
                dlgsave.SelectedPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                r = dlgsave.ShowDialog();

                if (DialogResult.OK != r)
                    return;

                string spath = dlgsave.SelectedPath;
                if (!spath.EndsWith("\\"))
                    spath += "\\";

                // Moving the outdoor-air files first changes only the order in which the CSVs are
                // written.
                si.MoveOutdoorAirToTop(ref files);

                //

                foreach (string filex2 in files)
                {
                    DataTable tab = new com.PrineRex.Shared.Location.Location().SafeReadSingleDataTable(filex2);
                    if (tab != null)
                    {
                        // preppend file name
                        tab = DataRelated.AddIdentityColumnToTable(tab, "Filename", StringRelated.SensibleSiteAndLocationName(filex2));

                        //
                        String OutFile;
                        String Suffix="";
                        int id = 0;
                        // Finds a free name. The first try has no suffix, then _1, _2 and so on,
                        // so with Site_Loc.csv and Site_Loc_1.csv already present the table goes
                        // to Site_Loc_2.csv. Backslashes in the name become underscores, so each
                        // file lands directly in the export folder.
                        do
                        {
                            OutFile = spath + StringRelated.SensibleSiteAndLocationName(filex2).Replace("\\", "_") + Suffix + ".csv";
                            id++;
                            Suffix = "_" + id.ToString();
                        }
                        while (File.Exists(OutFile));

                        if (tab != null)
                            DataRelated.ExportToCSV(ref tab, OutFile, System.Text.Encoding.UTF8, true);
                    }
                }
                r = MessageBox.Show("File(s) sucessfully exorted. Would you like to open the export folder?", "Exported", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                // Starting a folder path opens it in the shell's file browser.
                if (r == DialogResult.Yes)
                    Process.Start(spath);


            }
            catch (Exception ex)
            {
                _logger.Add("Unable to create site table.", ex, ErrorLogger.ErrorType.Error, "Main:Composite");
                MessageBox.Show("Error producing site table.", "Site",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

        }


        private void menuItemEditAlarms_Click(object sender, EventArgs e)
        {
            DoEditAlarms();
        }


        private void menuItemFileUploadSitesLocs_Click(object sender, EventArgs e)
        {
            DoUploadSites();
        }

        /// <summary>
        /// Uploading needs a connected logger: only a Yes from StartTransfer opens TransferForm in
        /// upload mode. Any other answer explains that the logger must be connected.
        /// </summary>
        private void DoUploadSites()
        {
            var st = new StartTransfer(true);
            if (System.Windows.Forms.DialogResult.Yes == st.ShowDialog())
            {
                try
                {
                    var form = new TransferForm(_logger, true);//uploadmode
                    form.ShowDialog(this);
                }
                catch (System.Exception ex)
                {
                    _logger.Add("Error executing transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                    MessageBox.Show("There was an error during transfer. Please contact Tech Support.",
                                    "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }

            }
            else
            {
                MessageBox.Show("You must connect your PrineRex Datalogger to your computer in order to use this feature.",
                                    "Upload", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        }

        private void menuItemFileTransferFromClassicalLine_Click(object sender, EventArgs e)
        {
            DoClassicalLineTransfer();
        }


        /// <summary>
        /// Starts the program in the DSXMDL subfolder of the stored application folder. On failure
        /// FixTransfer may offer the runtime installer; if the installer is started, the error
        /// message is skipped.
        /// </summary>
        private void DoDSXMDownload()
        {

            try
            {
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                if (!path.EndsWith("\\"))
                    path += "\\";
                path += "DSXMDL\\DSXM_Datalogger.exe";
                Process.Start(path);
            }
            catch (Exception ex)
            {
                if (FixTransfer())
                    return;

                _logger.Add("Unable to execute transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        
        }
        /// <summary>
        /// StartTransfer picks the source. Yes goes straight to the direct download, and OK
        /// dispatches on TransferMethod 1 to 7, with method 1 reaching the same download as Yes.
        /// Any other result or method number does nothing.
        /// </summary>
        private void DoTransfer()
        {
            StartTransfer st = new StartTransfer(false);
            DialogResult dlt = st.ShowDialog();
            if (System.Windows.Forms.DialogResult.Yes == dlt)
            {
                DoDirectSenseTransfer();
            }
            if (dlt == DialogResult.OK)
            {
                int m = st.TransferMethod;

                if (m == 1)
                    DoDirectSenseTransfer();
                if (m == 2)
                    DoClassicalLineTransfer();
                if (m == 3)
                    DoGW3016Transfer();
                if (m == 4)
                    DoMIETransfer();
                if (m == 5)
                    DoFM801Transfer();
                if (m == 6)
                    DoParticlePlusTransfer();
                if (m == 7)
                    DoDSXMDownload();
            }

        }

        /// <summary>
        /// Follows the shared launcher pattern: the executable name is appended to the stored
        /// application folder, and a start failure tries FixTransfer before logging and warning.
        /// </summary>
        private void DoClassicalLineTransfer()
        {

            try
            {
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                if (!path.EndsWith("\\"))
                    path += "\\";
                path += "classiclinetransfer.exe";
                Process.Start(path);
            }
            catch (Exception ex)
            {
                if (FixTransfer())
                    return;

                _logger.Add("Unable to execute transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        }
        /// <summary>
        /// Passes the last open-dialog folder, or the documents subfolder by default, as one quoted
        /// argument so the transfer program starts there.
        /// </summary>
        private void DoGW3016Transfer()
        {
            
            try
            {
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                if (!path.EndsWith("\\"))
                    path += "\\";
                path += "GW3016_Transfer.exe";
                string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                docPath += "\\GarreLio";
                string initialdir = RegistryRelated.GetRENTALIXRegistryItem("LastPath", docPath).ToString();
                Process.Start(path, "\"" + initialdir + "\""); // quoted: a folder name may hold spaces
            }
            catch (Exception ex)
            {
                if (FixTransfer())
                    return;

                _logger.Add("Unable to execute transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        }

        /// <summary>
        /// Shows the setup help page modally first, then starts the counter transfer program with
        /// the last folder as its argument.
        /// </summary>
        private void DoParticlePlusTransfer()
        {
           
            try
            {
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                if (!path.EndsWith("\\"))
                    path += "\\";
                path += "GWParticleCounterTransfer.exe";
                string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                docPath += "\\GarreLio";
                string initialdir = RegistryRelated.GetRENTALIXRegistryItem("LastPath", docPath).ToString();

                Assistant ast = new Assistant("help_pc4000set", (int)Assistant.MyPics.pages_prinerex_33);
                ast.ShowDialog();

                Process.Start(path, "\"" + initialdir + "\""); // quoted: a folder name may hold spaces
            }
            catch (Exception ex)
            {
                if (FixTransfer())
                    return;

                _logger.Add("Unable to execute transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        }
        /// <summary>
        /// Starts LegacyTransfer.exe from the application folder, with the same FixTransfer
        /// fallback.
        /// </summary>
        private void DoLegacyTransfer()
        {
            try
            {
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                if (!path.EndsWith("\\"))
                    path += "\\";
                path += "LegacyTransfer.exe";
                Process.Start(path);
            }
            catch (Exception ex)
            {
                if (FixTransfer())
                    return;

                _logger.Add("Unable to execute transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        
        }

        private void DoMIETransfer()
        {
            try
            {
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                if (!path.EndsWith("\\"))
                    path += "\\";
                path += "pdrTransfer.exe";
                string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                docPath += "\\GarreLio";
                string initialdir = RegistryRelated.GetRENTALIXRegistryItem("LastPath", docPath).ToString();

                Process.Start(path, "\"" + initialdir + "\""); // quoted: a folder name may hold spaces
            }
            catch (Exception ex)
            {
                if (FixTransfer())
                    return;

                _logger.Add("Unable to execute transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        }

        /// <summary>
        /// The only download run inside this process. On OK, each file that TransferForm saved
        /// locally joins the recent list and opens as a file-based window, without going through
        /// SmartOpenFiles' .lcz routing.
        /// </summary>
        private void DoDirectSenseTransfer()
        {
            try
            {
                // Create  form
                TransferForm form = new TransferForm(_logger, false);//downloadmode
                if (System.Windows.Forms.DialogResult.OK == form.ShowDialog(this))
                {
                    // must have downloaded stuff
                    foreach (string fileToOpen in form.LocalFilesToOpen)
                    {
                        mruMenu.AddFile(fileToOpen);
                        this.AddLocationForm(fileToOpen);
                    }
                }
            }
            catch (System.Exception ex)
            {
                _logger.Add("Error executing transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("There was an error during transfer. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        private void menuItemFileTransferGW3016_Click(object sender, EventArgs e)
        {
            DoGW3016Transfer();
        }


        private void menuItemDownloadParticlePlus_Click(object sender, EventArgs e)
        {
            DoParticlePlusTransfer();
        }

        private void menuItemMIETransfer_Click(object sender, EventArgs e)
        {
            DoMIETransfer();
        }


        private void menuItemFM801Trans_Click(object sender, EventArgs e)
        {
            DoFM801Transfer();
        }
        /// <summary>
        /// Unlike most launchers here, a start failure goes straight to the log and the warning
        /// without offering FixTransfer.
        /// </summary>
        private void DoFM801Transfer()
        {
            try
            {
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                if (!path.EndsWith("\\"))
                    path += "\\";
                path += "FM801Transfer.exe";
                string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                docPath += "\\GarreLio";
                string initialdir = RegistryRelated.GetRENTALIXRegistryItem("LastPath", docPath).ToString();

                Process.Start(path, "\"" + initialdir + "\""); // quoted: a folder name may hold spaces
            }
            catch (Exception ex)
            {
                _logger.Add("Unable to execute transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        }

        private void menuItemHelpNotes_Click(object sender, EventArgs e)
        {
            Assistant a = new Assistant("help_notedrop");
            a.Show();
        }

        /// <summary>
        /// Ctrl+T flips the LegacyTransfer registry value: 0 becomes 1 and any other value becomes
        /// 0. The key is still passed on to the base handler.
        /// </summary>
        protected override bool ProcessCmdKey(ref  System.Windows.Forms.Message msg, System.Windows.Forms.Keys keyData)
        {
            if (keyData == (Keys.T | Keys.Control))
            {
                Int32 key = Convert.ToInt32(RegistryRelated.GetRENTALIXRegistryItem("LegacyTransfer",0));
                //
                if (key == 0)
                    key = 1;
                else
                    key = 0;
                //
                RegistryRelated.WriteRENTALIXRegistryItem("LegacyTransfer", key);
                
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        #region News Channel

        private void menuItemNewsChannel_Click(object sender, EventArgs e)
        {
            this.DoGetNews();
        }

        /// <summary>
        /// Each call creates a new, non-modal news window and brings it to the front.
        /// </summary>
        private void DoGetNews()
        {
            NewsChannel nch = new NewsChannel();
            nch.Show();
            nch.BringToFront();
        }
        private void timerShowNews_Tick(object sender, EventArgs e)
        {
            this.timerShowNews.Enabled = false;
            NewsChannel nch = new NewsChannel();
            nch.Show();
            nch.BringToFront();
        }


        #endregion

        #region registration driver

        /// <summary>
        /// The timer is disabled before ShowDialog because the modal loop still dispatches timer
        /// ticks, which would otherwise open the dialog again.
        /// </summary>
        private void timerRegister_Tick(object sender, EventArgs e)
        {
            this.timerRegister.Enabled = false;
            Register reg = new Register();
            reg.ShowDialog();
        }

        private void menuItemRegister_Click(object sender, EventArgs e)
        {
            Register reg = new Register();
            reg.ShowDialog();
        }

        #endregion

        /// <summary>
        /// Experiment files copied from the device each open in their own ExperimentNoteForm,
        /// outside the MDI area.
        /// </summary>
        private void menuItemOpenExpFromDevice_Click(object sender, EventArgs e)
        {
            OpenExperiment oe = new OpenExperiment();
            if (oe.ShowDialog() == DialogResult.OK)
            {
                foreach (string f in oe.Transferred)
                {
                    var frm = new ExperimentNoteForm(f, _logger);
                    frm.Show();
                }
            }

        }

        /// <summary>
        /// Open, Transfer and Help always stay enabled. Print and Copy need any child window, and
        /// Add Photo and Export need a LocationForm. Buttons not set here keep whatever state they
        /// have.
        /// </summary>
        private void EnableToolBarIcons(ChildWindowTypes cwt)
        {
            toolBarButtonOpen.Enabled = true;
            toolBarButtonTransfer.Enabled = true;
            //
            toolBarButtonPrint.Enabled = (cwt != ChildWindowTypes.None);
            toolBarButtonCopy.Enabled = (cwt != ChildWindowTypes.None);
            //
            toolBarButtonHelp.Enabled = true;
            //
            toolBarButtonAddPhoto.Enabled=(cwt == ChildWindowTypes.Loc);
            toolBarButtonExportExcel.Enabled = (cwt == ChildWindowTypes.Loc);
        }

        private void menuItemOpenGWL_Click(object sender, EventArgs e)
        {
            //opengwl
            DoOpenGWL();

        }
        /// <summary>
        /// Starts LormeMex.exe from the stored application folder with the last folder as one
        /// quoted argument. Failure is logged and reported without offering FixTransfer.
        /// </summary>
        private void DoOpenGWL()
        {
            try
            {
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                path = Path.Combine(path, "LormeMex.exe"); // with the system's separator, so the child Mono finds its folder
                string docPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                docPath += "\\GarreLio";
                string initialdir = RegistryRelated.GetRENTALIXRegistryItem("LastPath", docPath).ToString();
                Process.Start(path, "\"" + initialdir + "\""); // quoted: a folder name may hold spaces
            }
            catch (Exception ex)
            {
                _logger.Add("Unable to execute PrineRexLive Transfer method", ex, ErrorLogger.ErrorType.Error, "Main:Transfer");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        }

        private void menuItem6_Click(object sender, EventArgs e)
        {
        }

        private void menuItem7_Click(object sender, EventArgs e)
        {
            ExportEntireSite();
        }


        private void menuItem12HourFormat_Click(object sender, EventArgs e)
        {
            Set12HrFormat();
        }
 
        /// <summary>
        /// Stores the 12-hour format string as the override and leaves only that menu item checked.
        /// </summary>
        private void Set12HrFormat()
        {
            menuItem12HourFormat.Checked = true;
            menuItem24HourFormat.Checked = false;
            //
            menuItemTimeFormatDefault.Checked = false;
            //
            RegistryRelated.WriteRENTALIXRegistryItem("OverrideTimeFormat", TimeFormat.FormatString(TimeFormat.TimeFormatType.Hour12));
        
        }
        private void menuItem24HourFormat_Click(object sender, EventArgs e)
        {
            Set24HrFormat();
        }
        private void Set24HrFormat()
        {
            menuItemTimeFormatDefault.Checked = false;
            //
            menuItem12HourFormat.Checked = false;
            menuItem24HourFormat.Checked = true;
            RegistryRelated.WriteRENTALIXRegistryItem("OverrideTimeFormat", TimeFormat.FormatString(TimeFormat.TimeFormatType.Hour24));
        }

        /// <summary>
        /// Stores an empty override string and leaves only Default checked.
        /// </summary>
        private void menuItemTimeFormatDefault_Click(object sender, EventArgs e)
        {
            menuItemTimeFormatDefault.Checked = true;
            menuItem12HourFormat.Checked = false;
            menuItem24HourFormat.Checked = false;
            //
            RegistryRelated.WriteRENTALIXRegistryItem("OverrideTimeFormat", "");
        }
        /// <summary>
        /// After the dialog, the checks follow TimeFormat.CurrentFormat. Any format other than
        /// 12-hour or 24-hour leaves the checks as they were.
        /// </summary>
        private void SelectTimeFormat()
        {
            SelectTimeFormat sel = new SelectTimeFormat();
            sel.ShowDialog();
            if (TimeFormat.CurrentFormat() == TimeFormat.TimeFormatType.Hour12)
            {
                menuItem12HourFormat.Checked = true;
                menuItem24HourFormat.Checked = false;
                menuItemTimeFormatDefault.Checked = false;
            }
            if (TimeFormat.CurrentFormat() == TimeFormat.TimeFormatType.Hour24)
            {
                menuItem12HourFormat.Checked = false;
                menuItem24HourFormat.Checked = true;
                menuItemTimeFormatDefault.Checked = false;
            }
        }

        /// <summary>
        /// Toggles the toolbar and stores 1 or 0 in MainToolBar, the value SetupDisplayMode reads
        /// at the next start.
        /// </summary>
        private void menuItemShowToolbar_Click(object sender, EventArgs e)
        {

            toolBarMainForm.Visible = !toolBarMainForm.Visible;
            menuItemShowToolbar.Checked = toolBarMainForm.Visible;
            Int32 key = 0;
            if (toolBarMainForm.Visible)
                key = 1;
            
            RegistryRelated.WriteRENTALIXRegistryItem("MainToolBar", key);
        }

        /// <summary>
        /// APPS minimises every child so the tile surface shows through; failures are ignored.
        /// </summary>
        private void aPPSToolStripMenuItemAPPS_Click(object sender, EventArgs e)
        {
            try
            {
                foreach (Form cf in this.MdiChildren)
                {
                    cf.WindowState = FormWindowState.Minimized;
                }

                foreach (Form cf in this.MdiChildren)
                {
                    cf.WindowState = FormWindowState.Minimized;
                }
            }
            catch { }
        }

        /// <summary>
        /// DATA restores every child to normal size and cascades them, bringing the open files back
        /// over the tiles.
        /// </summary>
        private void dATAToolStripMenuItem_Click(object sender, EventArgs e)
        {
            foreach (Form cf in this.MdiChildren)
            {
                cf.WindowState = FormWindowState.Normal;
            }
            LayoutMdi(MdiLayout.Cascade);
           
            
        }

        /// <summary>
        /// How toolbar enabling classifies the active child: none, an exact LocationForm, or any
        /// other form.
        /// </summary>
        private enum ChildWindowTypes
        {
            None, Loc, Other
        }



        /// <summary>
        /// Runs a tile command. The name is upper-cased, so its case does not matter, and each name
        /// is tested on its own; null, empty and unknown names do nothing. Commands that need data
        /// get the active child through GetMDIChild, whose mode decides what happens when no child
        /// is open.
        /// </summary>
        private void ProcessAction(String action)
        {
            if (action == null || action.Length == 0)
                return;

            action = action.ToUpper();
    
            if (action.CompareTo("OPEN") == 0)
                this.DoOpen();
            if (action.CompareTo("GWL") == 0)
                this.DoOpenGWL();
            if (action.CompareTo("TRANSFER") == 0)
                this.DoTransfer();
            if (action.CompareTo("DSXMDL") == 0)
                this.DoDSXMDownload();
            if (action.CompareTo("EXPORT") == 0)
            {
                IWSPCForm iwc = GetMDIChild(GetMDIActions.Open);
                if (iwc != null)
                    iwc.DoExport();
            }
            if (action.CompareTo("PRINT") == 0)
            {
                IWSPCForm iwc = GetMDIChild(GetMDIActions.Open);
                if (iwc != null)
                    iwc.DoPrint();
            }
            if (action.CompareTo("ARG") == 0)
                this.DoARG();
            if (action.CompareTo("ATTACHPHOTO") == 0)
            {
                IWSPCForm iwc = GetMDIChild(GetMDIActions.Open);
                if (iwc != null)
                    iwc.DoAttachPhoto();
            }
            // With no child open, statistics run without a file instead of prompting for one.
            if (action.CompareTo("COMPSTATS") == 0)
            {
                IWSPCForm iwc = GetMDIChild(GetMDIActions.Ignore);
                if (iwc != null)
                    iwc.DoAutoStats();
                else
                    AutoStats.DoAutoStats(this, null, null, Logger, this);
            }
            if (action.CompareTo("COMPARE") == 0)
                this.DoComparison();
            if (action.CompareTo("GRAPH") == 0)
                this.DoMakeGraph();
            if (action.CompareTo("SITETABLE") == 0)
                this.DoCreateSiteTable();
            if (action.CompareTo("NOTEMANAGER") == 0)
            {
                IWSPCForm iwc = GetMDIChild(GetMDIActions.Complain);
                if (iwc != null)
                    iwc.Execute("NOTEMANAGER");
            }
            if (action.CompareTo("GRAPHOPTIONS") == 0)
                this.DoGraphOptions();
            if (action.CompareTo("NEWS") == 0)
                this.DoGetNews();
            if (action.CompareTo("ENERGYEFF") == 0)
            {
                // The explanation box appears only while OneTimeBox.ShowBox allows it for this
                // key. The wizard then runs on the active child, prompting for a file first if
                // none is open.
                OneTimeBox ob = new OneTimeBox("Energy Savings/ IAQ Balance", "The Energy Savings/ IAQ Balance Wizard uses Carbon Dioxide to analyze the difference between Outdoor Air and the measured CO2. The file you analyze must contain CO2 data recorded in ppm units.\n\nFrom ASHRAE 62-2007: Thus, maintaining a steady-state CO2 concentration in a space no greater than about 700ppm above outdoor air levels will indicate that a substantial majority of visitors entering a space will be satisfied with respect to bioeffluents (body odor). A more detailed discussion of bioeffluents, as well as the use of indoor air CO2 to estimate building ventilation rates, is contained in ASTM Standard D6245.", "EnergyEffWiz1");
                if (OneTimeBox.ShowBox("EnergyEffWiz1"))
                    ob.ShowDialog();

                IWSPCForm iwc = GetMDIChild(GetMDIActions.Open);
                if (iwc != null)
                    iwc.Execute("ENERGYEFF");
            }
            if (action.CompareTo("EMAILSUPPORT") == 0)
                this.DoEmailSupport();
            if (action.CompareTo("PDRDOWNLOAD") == 0)
                this.DoMIETransfer();
            if (action.CompareTo("PC3016DOWNLOAD") == 0)
                this.DoGW3016Transfer();
            if (action.CompareTo("PC4000DOWNLOAD") == 0)
                this.DoParticlePlusTransfer();
            if (action.CompareTo("PM601DOWNLOAD") == 0)
                this.DoPM601Transfer();
            if (action.CompareTo("PC4000CAL") == 0)
                this.DoParticlePlusCal();
            if (action.CompareTo("TIMEFORMAT") == 0)
                this.SelectTimeFormat();
            if (action.CompareTo("KFACTOR") == 0)
            {
                IWSPCForm iwc = GetMDIChild(GetMDIActions.Open);
                if (iwc != null)
                    iwc.Execute("KFACTOR");
            }
            if (action.CompareTo("FM801") == 0)
                this.DoFM801Transfer();
            if (action.CompareTo("CLASSICAL") == 0)
                this.DoClassicalLineTransfer();
            if (action.CompareTo("UPLOADSITES") == 0)
                this.DoUploadSites();
            if (action.CompareTo("VIDHELP") == 0)
                System.Diagnostics.Process.Start("https://www.vendor.example/videos/");

            if (action.CompareTo("ALARMS") == 0)
                DoEditAlarms();
        }
        /// <summary>
        /// How GetMDIChild behaves when no child window is active.
        /// </summary>
        public enum GetMDIActions
        {
            Ignore, Complain, Open
        }
        /// <summary>
        /// Returns the active child as IWSPCForm. With none active, Complain sets the status error,
        /// shows its one-time box and returns null. Open shows its box, runs the open dialog and
        /// returns whatever is active afterwards, setting the status error if that is still
        /// nothing. Ignore returns null silently.
        /// </summary>
        private IWSPCForm GetMDIChild(GetMDIActions action)
        {
            string helper1 = "A Site or Location file must be opened to use this feature. Please use Open Site or Location File, to select a file to open.";
            string helper2 = "A Location file must be opened to use this feature. Please use the following Open Dialog box to select a file and complete this operation.";
            //
            // tryopen
            IWSPCForm iwf = (IWSPCForm)this.ActiveMdiChild;
            if (iwf == null && action==GetMDIActions.Complain)
            {
                SetStatusError(helper1);
                OneTimeBox ob = new OneTimeBox("Open File", helper1, "OPENERR1");
                if (OneTimeBox.ShowBox("OPENERR1"))
                    ob.ShowDialog();
                return null;
            }
            else if (iwf == null && action==GetMDIActions.Open)
            {
                OneTimeBox ob = new OneTimeBox("Open File", helper2, "OPENERR2");
                if (OneTimeBox.ShowBox("OPENERR2"))
                    ob.ShowDialog();
                DoOpen();
                iwf = (IWSPCForm)this.ActiveMdiChild;
                if (iwf == null)
                    SetStatusError(helper1);
                return iwf;
            }
            //
            return iwf;
        }

        private void menuItemUnpackLCZ_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// A LocationForm makes its own graph; otherwise the MakeGraph dialog opens with null data
        /// and empty names.
        /// </summary>
        private void DoMakeGraph()
        {
            if (this.ActiveMdiChild is LocationForm)
            {
                LocationForm lf = (LocationForm)this.ActiveMdiChild;
                lf.DoMakeGraph();
            }
            else
            {
                MakeGraph mgor = new MakeGraph(this, _logger, null, "", "", null, 1);
                mgor.ShowDialog();
            }
        }

        /// <summary>
        /// Shows the message in red on the bottom strip. The timer's interval is set to 5000 ms on
        /// every call, replacing the designer's 3000, before the timer is enabled to clear the
        /// message.
        /// </summary>
        private void SetStatusError(String s)
        {
            ToolStripStatusLabel.Text = s;
            this.timerResetError.Interval = 5000;
            this.timerResetError.Enabled = true;
        }

        private void timerResetError_Tick(object sender, EventArgs e)
        {
            this.timerResetError.Enabled = false;
            ToolStripStatusLabel.Text = "";
        }
        /// <summary>
        /// Applies and stores the display mode. Mode 1 forces tiles with no toolbar and mode 2 the
        /// classic view with a toolbar. Mode 0, at startup, keeps the stored MainToolBar and
        /// DrawTiles values (default 1 each) and writes them and the startup-mode value back
        /// unchanged. Mode 1, for example, stores MainToolBar 0, DrawTiles 1 and startup mode 1.
        /// Turning tiles on sets the client background and schedules the instructions.
        /// </summary>
        private void SetupDisplayMode(int mode)
        {
            int startupmode = 0;

            int key = Convert.ToInt32(RegistryRelated.GetRENTALIXRegistryItem("MainToolBar", 1));
            toolBarMainForm.Visible = (key > 0);
            menuItemShowToolbar.Checked = (key > 0);

            int key2 = Convert.ToInt32(RegistryRelated.GetRENTALIXRegistryItem("DrawTiles", 1));
            _drawtiles = (key2 > 0);


            menuStripBottom.Visible = _drawtiles;
            menuItemClassicMode.Checked = !_drawtiles;
            menuItemTileMode.Checked = _drawtiles;
            //
            DialogResult d = DialogResult.Abort;
            //
            if (mode == 1)
                d = DialogResult.Yes;
            if (mode == 2)
                d = DialogResult.No;
            //
            if (mode == 0)
            {
                startupmode = Convert.ToInt32(RegistryRelated.GetRENTALIXRegistryItem("GarreLioStartupMode", 1));
            }
            
                // d becomes Yes or No only for mode 1 or 2, so for mode 0 neither branch runs.
                if (d == System.Windows.Forms.DialogResult.Yes || mode==1)
                {
                    startupmode = 1;
                    key = 0;
                    key2 = 1;//enable
                }
                if (d == System.Windows.Forms.DialogResult.No || mode==2)
                {
                    startupmode = 2;
                    key = 1;
                    key2 = 0;
                }
                //
                RegistryRelated.WriteRENTALIXRegistryItem("MainToolBar", key);
                toolBarMainForm.Visible = (key > 0);
                menuItemShowToolbar.Checked = (key > 0);
                //
                RegistryRelated.WriteRENTALIXRegistryItem("DrawTiles", key2);
                _drawtiles = (key2 > 0);
                //
                menuStripBottom.Visible = _drawtiles;
                if (_drawtiles)
                    if (ClientControl != null)
                        ClientControl.BackColor = Color.FromArgb(0, 25, 64);
                //
                if (startupmode > 0)
                    RegistryRelated.WriteRENTALIXRegistryItem("GarreLioStartupMode", startupmode);
             
           
            if (_drawtiles)
                timerTileMessage.Enabled = true;

            menuItemClassicMode.Checked = !_drawtiles;
            menuItemTileMode.Checked = _drawtiles;
        }
        private void menuItemTileMode_Click(object sender, EventArgs e)
        {
            SetupDisplayMode(1);
        }

        private void menuItemClassicMode_Click(object sender, EventArgs e)
        {
            SetupDisplayMode(2);
        }
        /// <summary>
        /// Shows the APPS/DATA instructions only while OneTimeBox.ShowBox allows the
        /// TILEMODEINSTRUCT key.
        /// </summary>
        private void TileModeInstruction()
        {
            string helper1 = "To quickly switch between open Data/Location Files and the Apps/Features tiles, use the APPS and DATA buttons on the bottom menu.";
            if (OneTimeBox.ShowBox("TILEMODEINSTRUCT"))
            {
                OneTimeBox ob = new OneTimeBox("Instructions", helper1, "TILEMODEINSTRUCT");
                ob.ShowDialog();
            }

        }

        private void timerTileMessage_Tick(object sender, EventArgs e)
        {
            this.timerTileMessage.Enabled = false;
            TileModeInstruction();
        }

        /// <summary>
        /// Offers the runtime installer vcredist_x86.exe kept in the application folder. Returns
        /// false when that file is absent, when the answer is anything but Yes, or when it cannot
        /// be started. Returns true once the installer is started and the user has been told to
        /// retry; callers then skip their own error message.
        /// </summary>
        private bool FixTransfer()
        {
            _logger.Add("Try to install VCRedist", ErrorLogger.ErrorType.Error, "Main:Transfer");

            string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
            if (!path.EndsWith("\\"))
                path += "\\";
            path += "vcredist_x86.exe";
            if (!File.Exists(path))
                return false;

            if (DialogResult.Yes != MessageBox.Show(
                "The selected transfer component did not start correctly. An additional program from Microsoft may have to be installed to fix this program, would you like GarreLio PC to attempt to install this program?",
                "Transfer Error", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1))
                return false;

            try
            {
                Process.Start(path);
                MessageBox.Show("After install has completed. Please try starting the transfer component again.",
                                      "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return true;
                                
             
            }
            catch
            {}
            //
            return false;
        }

        private void menuItemPC4000Cal_Click(object sender, EventArgs e)
        {
            this.DoParticlePlusCal();
        }

        /// <summary>
        /// Locates the calibration program VELLENO.exe and starts it with the argument CAL. A copy
        /// in the application folder wins; otherwise the stored Directory:PC4000Cal path is used
        /// while that file exists, and failing that a chain of folder searches runs. Nothing found
        /// is logged and reported, and exceptions get their own message. The cable instructions are
        /// shown on every call.
        /// </summary>
        private void DoParticlePlusCal() 
        {
            try
            {
                OneTimeBox ob = new OneTimeBox("Particle Counter Calibration", 
                    "In order to calibrate the PC-4000, please use the provided CALIBRATION cable with the BLUE PrineRex label. Note this cable is different from the RED labeled cable used to download readings.", 
                    "PC4000CALCBL");
                ob.ShowDialog();
                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:PC4000Cal", "").ToString();
                // The suite's programs sit in RENTALIX's own folder: that copy is taken first.
                string own = Path.Combine(RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString(), "VELLENO.exe");
                if (File.Exists(own))
                    path = own;
                if (path.Length == 0 || !File.Exists(path))
                {
                    String inil = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                    if (!inil.EndsWith("\\"))
                        inil += "\\";
                    inil += "PrineRex Sensing Solutions\\";
                    // Each later search runs only while nothing has been found. The order is the
                    // PrineRex Sensing Solutions folder under Program Files, then Program Files,
                    // "C:\Program Files (x86)\", "C:\Program Files\" and finally "C:\".
                    path = Utilities.DirectoryRelated.FindFile(inil, "VELLENO.exe");
                    if (path == null)
                    {
                        inil = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);
                        path = Utilities.DirectoryRelated.FindFile(inil, "VELLENO.exe");
                    }
                    if (path == null)
                    {
                        inil = @"C:\Program Files (x86)\";
                        path = Utilities.DirectoryRelated.FindFile(inil, "VELLENO.exe");
                    }
                    if (path == null)
                    {
                        inil = @"C:\Program Files\";
                        path = Utilities.DirectoryRelated.FindFile(inil, "VELLENO.exe");
                    }
                    if (path == null)
                    {
                        inil = @"C:\";
                        path = Utilities.DirectoryRelated.FindFile(inil, "VELLENO.exe");
                    }
                    // A found path is stored, so later calls skip the search for as long as the
                    // file stays there.
                    if (path != null)
                        RegistryRelated.WriteRENTALIXRegistryItem("Directory:PC4000Cal", path);
                }
                if (path != null && path.Length > 0)
                {
                    Process.Start(path, "CAL");
                }
                else
                {
                    _logger.Add("Unable to execute PC-4000 Calibration", null, ErrorLogger.ErrorType.Error, "Main:PC4005");
                    MessageBox.Show("The calibration component for PC-4000 series is not installed. Please contact Tech Support.",
                                    "Calibration", MessageBoxButtons.OK, MessageBoxIcon.Warning);

                }
            }
            catch (Exception ex)
            {
                _logger.Add("Unable to start PC-4000 Calibration", ex, ErrorLogger.ErrorType.Error, "Main:PC4005");
                MessageBox.Show("The calibration component for PC-4000 series can not be started. Please contact Tech Support.",
                                    "Calibration", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        
        }
        /// <summary>
        /// Passes the active LocationForm's axis names to the alarm editor. With no child, another
        /// child type or an error, the editor gets null.
        /// </summary>
        private void DoEditAlarms()
        {
            ArrayList axisnames = null;

            try
            {
                IWSPCForm iwc = (IWSPCForm)this.ActiveMdiChild;
                if (iwc != null)
                    if (iwc.GetType().ToString().Contains("LocationForm"))
                        axisnames = ((LocationForm)iwc).GetAxesNames();
            }
            catch { }

            com.PrineRex.Graph.EditAlarm ea = new com.PrineRex.Graph.EditAlarm(axisnames);
            ea.ShowDialog();
        }

        private void timerNewRelease_Tick(object sender, EventArgs e)
        {
            this.timerNewRelease.Enabled = false;
            //
            com.PrineRex.Shared.ReleaseNotes.ReleaseNotes.TryReleaseNotes();
        }

        /// <summary>
        /// Same locate-and-launch scheme as DoParticlePlusCal, for the serial transfer program
        /// stored under Directory:PROTRANSER, with local application data searched before the drive
        /// root. When nothing is found, answering Yes opens the installer web page, and No or
        /// Cancel does nothing more.
        /// </summary>
        private void menuItemTransferPrineRexSerial_Click(object sender, EventArgs e)
        {
            try
            {
                OneTimeBox ob = new OneTimeBox("PrineRex Serial Transfer",
                    "Use the supplied AD-ASV-USB Serial Cable and connect it to a socket on your AdvancedSense PRO/BE or WolfPack II. Then exit GarreLio software on your meter and select the DATA TRANSFER option. If you do not have the proper cable or require additional instructions, please contact support.",
                    "GWSERIALCABADAVDUSBA");
                ob.ShowDialog();

                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:PROTRANSER", "").ToString();
                // The suite's programs sit in RENTALIX's own folder: that copy is taken first.
                string own = Path.Combine(RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString(), "AdvancedSenseTransferPC.exe");
                if (File.Exists(own))
                    path = own;
                if (path.Length == 0 || !File.Exists(path))
                {
                    String inil = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                    if (!inil.EndsWith("\\"))
                        inil += "\\";
                    inil += "PrineRex Sensing Solutions\\";
                    path = Utilities.DirectoryRelated.FindFile(inil, "AdvancedSenseTransferPC.exe");
                    if (path == null)
                    {
                        inil = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);
                        path = Utilities.DirectoryRelated.FindFile(inil, "AdvancedSenseTransferPC.exe");
                    }
                    if (path == null)
                    {
                        inil = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData);
                        path = Utilities.DirectoryRelated.FindFile(inil, "AdvancedSenseTransferPC.exe");
                    }
                    if (path == null)
                    {
                        inil = @"C:\";
                        path = Utilities.DirectoryRelated.FindFile(inil, "AdvancedSenseTransferPC.exe");
                    }
                    if (path != null)
                        RegistryRelated.WriteRENTALIXRegistryItem("Directory:PROTRANSER", path);
                }
                if (path != null && path.Length > 0)
                {
                    Process.Start(path, "");
                }
                else
                {
                    _logger.Add("Unable to execute AdvancedSense PRO Transfer", null, ErrorLogger.ErrorType.Error, "Main:ADVPRO");
                    if (System.Windows.Forms.DialogResult.Yes == MessageBox.Show("The Transfer Component is not installed on your system, would you like to visit our web page and install the component?",
                        "Missing Component", 
                        MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning))
                        { Process.Start("https://www.vendor.example/installs/protransfer/publish.htm"); }
                }
            }
            catch (Exception ex)
            {
                _logger.Add("Unable to start PC-4000 Calibration", ex, ErrorLogger.ErrorType.Error, "Main:PC4005");
                MessageBox.Show("The calibration component for PC-4000 series can not be started. Please contact Tech Support.",
                                    "Calibration", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

        }

        private void menuItemTransferPM601_Click(object sender, EventArgs e)
        {
            this.DoPM601Transfer();
        }

        /// <summary>
        /// Shows the cable note on every call, then starts PM601_Transfer.exe from the application
        /// folder. A failure is logged and warned about without offering FixTransfer.
        /// </summary>
        private void DoPM601Transfer()
        {
            try
            {
                OneTimeBox ob = new OneTimeBox("Particulate Meter Download",
                    "In order to download from the PM-601, please use the provided USB-A to USB-Mini-B Cable and connect it to the side of the PM-601. Note this cable is different than the cables used to connect the PM-601 to a Tablet or AdvancedSense PRO for real-time logging.",
                    "PM601TRANS");
                    ob.ShowDialog();

                string path = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath", "").ToString();
                if (!path.EndsWith("\\"))
                    path += "\\";
                path += "PM601_Transfer.exe";

                Process.Start(path);
            }
            catch (Exception ex)
            {
                _logger.Add("Unable to execute transfer method", ex, ErrorLogger.ErrorType.Error, "Main:PM601TRANS");
                MessageBox.Show("The Transfer component for the selected mode is not installed. Please contact Tech Support.",
                                "Transfer", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
        }

        /// <summary>
        /// Sets the password used for packed location files, and Cancel leaves the stored value
        /// alone. A non-empty entry is stored as typed. An empty entry is stored first; then Yes
        /// replaces it with the default password value and No writes it empty again.
        /// </summary>
        private void menuItemLocFilePwd_Click(object sender, EventArgs e)
        {

            string helper1 = "PrineRex Portable Location Files downloaded from PrineRexLive or sent via WolfMail or from the GarreLio Mobile App may be encrypted with a default password or custom password. The password must be entered in BOTH the mobile app and GarreLio PC. Do not use this option unless your company has instructed you to use a custom password. \r\n\r\nWARNING: PrineRex can NOT assist in password recovery or recover encrypted data if you use a custom password.";
            OneTimeBox ob = new OneTimeBox("Data File Password", helper1, "LCZPASS");
            ob.ShowDialog();

            TextInput ti = new TextInput("Data File Password", "If your organization is using a custom password to protect data files, enter it below. if unsure, press CANCEL. To remove custom password, enter a blank password and press OK.",
                "", false);
            ti.IsPassword = true;
            if (DialogResult.OK == ti.ShowDialog())
            {
                com.PrineRex.Shared.Location.ZipLocManager.SetCryptoPasswordinRegistry(ti.Value);
                if (ti.Value.Length == 0)
                {
                    if (DialogResult.Yes == MessageBox.Show("You have entered an empty password. Select YES to revert to PrineRex DEFAULT password or NO to disable " +
                                                            "encryption on any opened data files.", "Password", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                    {
                        com.PrineRex.Shared.Location.ZipLocManager.SetCryptoPasswordinRegistry("DEFAULT_PASSWORD_PLACEHOLDER");
                    }
                    else
                    {
                        com.PrineRex.Shared.Location.ZipLocManager.SetCryptoPasswordinRegistry("");
                    }
                }
            }

        }
        private void MainForm_ResizeEnd(object sender, EventArgs e)
        {
        }

        private void menuItemDownloadDSXMDataLogger_Click(object sender, EventArgs e)
        {
            this.DoDSXMDownload();
        }

    }
}
