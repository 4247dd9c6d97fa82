/*
 * Lists the data files on a connected data logger and copies, opens, deletes or clears them, or,
 * when opened as an upload box, creates empty location files on the device from a site/location
 * grid. The constructor picks the transport, first a removable drive with a LoggerData folder and
 * then the RAPI bridge, and arms timerControl so that Connect runs from the first tick instead of
 * inside the constructor. Each later operation follows the same path: a click handler sets _mode,
 * DoSelect turns the selected rows into five parallel lists, a Start method sets _timerdata, and
 * the next tick runs GetFiles, DeleteFiles or CreateFiles. Delete, clear, create and a new
 * destination end with Reconnect, which reloads the device list and keeps the result text in the
 * status line. The overwrite mode, destination root and recent transfers are kept through the
 * registry helper, and a plain-text log is appended to on every tick.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using System.Threading;
using System.Data;

using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Summary description for TransferForm.
	/// </summary>
	public class TransferForm : System.Windows.Forms.Form
	{
        /// <summary>
        /// Names the single step that timerControl_Tick runs next. The constructor and the Start
        /// methods set it just before enabling the timer, and every tick resets it to None after
        /// running the step, so only one step is pending at a time.
        /// </summary>
        private enum TimerControl { None, Connect, Get, Delete, Create };
        /// <summary>
        /// Chosen once in the constructor and not changed afterwards. It decides how paths are
        /// built, which extension is used (.loc for RAPI, .lcz for XMUSB) and how files are
        /// fetched. Unknown means neither probe found a device, so no connect step is scheduled.
        /// </summary>
        private enum TransferProtocol { RAPI, XMUSB, XMSERIAL, Unknown };

        /// <summary>
        /// Caps the create grid. The constructor sets c1FlexGridCreateSites to this many rows,
        /// replacing the designer's 100, and both DoDupSiteStruct and the CSV import stop filling
        /// once the next row index reaches it. Row 0 is the header, so at most 249 site/location
        /// entries fit, in rows 1 to 249.
        /// </summary>
        private const int MAXUPLOADROWS = 250;
        /// <summary>
        /// Full path of the LoggerData folder on the removable drive found by IsXMConnected, such
        /// as E:\LoggerData. Connect searches under it for .lcz files, and DoSelect builds XMUSB
        /// remote paths from it. It stays empty when no such drive was found.
        /// </summary>
        private string _xmfolder;

		private System.Windows.Forms.Button buttonOpen;
		private System.Windows.Forms.Button buttonCancel;
		private System.ComponentModel.IContainer components;
        private C1.Win.C1FlexGrid.C1FlexGrid c1FlexGrid1;
        private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label labelStatus;
		/// <summary>
		/// Rebuilt by each Connect as a five-column table (Date, Name, Size, Site, Memory) and
		/// bound to c1FlexGrid1. DoSelect, DoDupSiteStruct and UpdateTheDestination read the grid
		/// or the table by column position, so the column order is shared by these methods.
		/// </summary>
		private System.Data.DataTable _remotefiles =new DataTable("RemoteFiles");
		private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog;
		private System.Windows.Forms.Button buttonSetDest;
		private System.Windows.Forms.RadioButton radioButtonOverwriteSkip;
		private System.Windows.Forms.RadioButton radioButtonOverwritePrompt;
		private System.Windows.Forms.RadioButton radioButtonOverwriteAuto;
		/// <summary>
		/// Persisted as an int under the TransferOverwriteMode registry item, so the order of
		/// members is what gets stored: PromptAction is 0, Skip 1, Auto 2. The constructor reads
		/// that item with default 0, so a machine without the value starts in PromptAction.
		/// Reordering the members would change what saved settings mean.
		/// </summary>
		private enum OverwriteMode { PromptAction, Skip, Auto };
		/// <summary>
		/// Set by each click handler before it calls DoSelect, which reads it to decide which rows
		/// qualify and how entries are queued. DeleteFiles reads it again to tell Clean from
		/// Delete, and GetFiles reads it to decide whether to close the dialog so the files can be
		/// opened. Clean is the mode behind the Clear button.
		/// </summary>
		private enum TransferMode { None, Transfer, Open, Delete, Clean };
		private OverwriteMode _overwritemode;
        private TransferProtocol _transferprotocol = TransferProtocol.Unknown;
		/// <summary>
		/// Local root folder that transferred files go under, with one subfolder per site. It comes
		/// from the TransferRoot registry item at construction and from the folder browser in
		/// buttonSetDest_Click. DoSelect trims it and adds a trailing backslash before building
		/// paths.
		/// </summary>
		private string _destinationroot;
		private System.Windows.Forms.Button buttonTransfer;
		private System.Windows.Forms.Timer timerControl;
		private System.Windows.Forms.ProgressBar progressBar;
		private System.Windows.Forms.Button buttonDelete;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Button buttonClean;
		private System.Windows.Forms.Button buttonUpload;
		private C1.Win.C1FlexGrid.C1FlexGrid c1FlexGridCreateSites;
		private com.PrineRex.Utilities.ErrorLogger _logger;
        private System.Windows.Forms.ComboBox comboBoxMemoryList;
        /// <summary>
        /// Used as a set of memory names seen in RAPI listings. Connect adds each name as both key
        /// and value and ignores the duplicate-key exception. Connect adds to it but does not clear
        /// it, so names from earlier connects stay in the memory drop-down.
        /// </summary>
        private System.Collections.Hashtable _memorypreference = new Hashtable();
        /// <summary>
        /// Memory folder name that buttonUpload_Click puts first in every remote path it builds.
        /// The drop-down handler sets it from the chosen item and falls back to this default when
        /// the item is blank.
        /// </summary>
        private string _memoryselected = "my documents";
		private System.Windows.Forms.Label labelCreateIn;
		private System.Windows.Forms.Label labelSelectCount;
		private System.Windows.Forms.ContextMenuStrip contextMenuAdvanced;
		private System.Windows.Forms.ToolStripMenuItem duplicateSiteToolStripMenuItem;
		private System.Windows.Forms.Panel panelUpload;
		private System.Windows.Forms.Panel panelTransfer;
		private System.Windows.Forms.Button buttonCloseUpload;
		private System.Windows.Forms.Button buttonCopySiteStructure;
        /// <summary>
        /// Static, so the path worked out by one constructor stays in place for later instances and
        /// for DoViewLog. The constructor replaces it with a file in the user's Personal folder
        /// whenever that folder path is non-empty.
        /// </summary>
        private static string _transferlogfile = "c:\\rentalix_transfer_log.txt";  // this gets reset as the file is created
        private static string _errormessage;
		/// <summary>
		/// Opened by the constructor only to write the header. After that, each timer tick opens it
		/// with AppendText and closes it at the end of the same tick, so no writer stays open
		/// between steps.
		/// </summary>
		private System.IO.TextWriter _transfer_log = null;
		private System.Windows.Forms.Timer timerDoOpen;
		private System.Windows.Forms.LinkLabel linkLabelRecent;
		private System.Windows.Forms.Label labelWhereItGoes;
		private System.Windows.Forms.Button buttonHelp;
		private System.Windows.Forms.LinkLabel linkLabelImportCSV;
		private System.Windows.Forms.LinkLabel linkLabelHelp;
        private string _savelabel = "";
        private bool _isuploadbox;
        /// <summary>
        /// These five lists are parallel: DoSelect appends one item to each list per queued row,
        /// and GetFiles and DeleteFiles read index i of all five together. An empty remote path
        /// marks an entry to skip. _selectedlocalfiles also backs LocalFilesToOpen, so it holds the
        /// final datestamped local names.
        /// </summary>
        private System.Collections.ArrayList _selectedlocalfiles = null;       // destination files
        private System.Collections.ArrayList _remotesearchpaths = null;        // remote file paths
        private System.Collections.ArrayList _selectedlocalpaths = null;       // destination file paths
        private System.Collections.ArrayList _targetdatestamps = null;         // destination file datestamps ' (dd-mmm-yy)'
        private System.Collections.ArrayList _localtempfiles = null;            // place to put the file before it's renamed
        /// <summary>
        /// Maps each site name seen by Connect to its memory name for RAPI, or to XM for XMUSB;
        /// only the first memory seen for a site is kept. DoDupSiteStruct passes its keys to the
        /// duplicate dialog, so that dialog depends on a completed Connect.
        /// </summary>
        private System.Collections.Hashtable _remotesitenames = null;
        /// <summary>
        /// The hashtable only answers whether a path is already listed, while the list holds the
        /// order, with the newest entry at index 0. AddToRecentTransfers keeps both in step, and
        /// SaveRecentTransfers writes the first ten entries of the list.
        /// </summary>
        private System.Collections.Hashtable _recenttransfers_hash = new System.Collections.Hashtable();
        private System.Collections.ArrayList _recenttransfers_list = new System.Collections.ArrayList();
        private TimerControl _timerdata;
        /// <summary>
        /// Set true only after a Connect that found the device. Connect clears it at the start, so
        /// a failed reconnect leaves it false. buttonHelp_Click uses it to pick the no-connection
        /// help.
        /// </summary>
        private bool _connected = false;
        private bool _startingup = true;
        /// <summary>
        /// Full remote .loc paths built by buttonUpload_Click from the create grid, one per row
        /// that has a location name. CreateFiles creates one empty file for each.
        /// </summary>
        private ArrayList _createlocations;     // build this from the grid c1FlexGridCreateSites
		
        /// <summary>
        /// The order of steps matters. The registry values are read before InitializeComponent, the
        /// radio buttons can only be checked after it, and the connect step is armed last so that
        /// Connect runs from the first timer tick. If the upload box finds only an XM drive,
        /// construction stops early with DialogResult set to Cancel and no connect scheduled.
        /// </summary>
        public TransferForm(com.PrineRex.Utilities.ErrorLogger logger,bool openasuploadbox)
		{
            _logger = logger;
            _isuploadbox = openasuploadbox;
            // setup up transfer log file
            string foldername = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            // Builds the log path from the Personal folder, adding the separator only when it is
            // missing; an empty folder path keeps the static default. For example, D:\Docs becomes
            // D:\Docs\rentalix_transfer_log.txt.
            if (foldername.Length > 0)
            {
                if (foldername.EndsWith("\\")==false)
                {
                    foldername += "\\";
                }
                _transferlogfile = foldername + "rentalix_transfer_log.txt";
            }
            // CreateText truncates an existing log, so each construction of the form starts the
            // log again with just the header. The writer is closed at once so that each timer tick
            // can reopen it with AppendText.
            _transfer_log = System.IO.File.CreateText(_transferlogfile);

            _transfer_log.WriteLine("*********** Transfer Log **********");
            _transfer_log.Flush();
            _transfer_log.Close();

            // TransferRoot
            string d = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            // buttonSetDest_Click builds the same default in the same way as the folder browser's
            // start folder, so the two stay in agreement.
            d += "\\GarreLio";
            // When the registry has no TransferRoot, the default destination is
            // Personal\GarreLio.
            string rootpath = (string)RegistryRelated.GetRENTALIXRegistryItem("TransferRoot", d);
            _destinationroot = rootpath;

            // get the overwite policy
            _overwritemode = (OverwriteMode)RegistryRelated.GetRENTALIXRegistryItem("TransferOverwriteMode",0);

			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

            // Standard shared lib code
            FormsRelated.StandardFormSettings(this);

            // uploadbox max size - a limitation
            c1FlexGridCreateSites.Rows.Count = MAXUPLOADROWS;

            // the UI setup - based on how it's called
            if (_isuploadbox)
            {
                // Both panels sit in the same area of the form, so exactly one of them is made
                // visible. The title and the starting status text follow the same choice.
                this.Text = "Create and Upload Sites/Locations to PrineRex Datalogger";
                panelUpload.Visible = true;
                panelTransfer.Visible = false;
            }
            else
            {
                panelTransfer.Visible = true;
                panelUpload.Visible = false;
                this.Text = "Transfer and Open from PrineRex Datalogger";
            }
			
            // init stuff
            if (_isuploadbox)
            {
                labelStatus.Text = "Connecting to your PrineRex Datalogger. Please wait...";
            }
            else
            {
                labelStatus.Text = "Downloading data from your PrineRex Datalogger. Please wait...";
            }

            // Everything stays disabled until a successful Connect calls EnableButtons, so no
            // selection can be made before the file list is loaded. After a failed connect the
            // buttons stay disabled.
            DisableButtons();
            c1FlexGrid1.Visible = false;
            buttonOpen.Enabled = false;
            labelSelectCount.Visible = true;

            // overwrite policy
            if (OverwriteMode.Auto == _overwritemode)
            {
                // Setting Checked raises the matching CheckedChanged handler, which writes the
                // same mode back into _overwritemode. A stored value outside the three members
                // checks no button.
                radioButtonOverwriteAuto.Checked = true;
            }
            if (OverwriteMode.Skip == _overwritemode)
            {
                radioButtonOverwriteSkip.Checked = true;
            }
            if (OverwriteMode.PromptAction == _overwritemode)
            {
                radioButtonOverwritePrompt.Checked = true;
            }
            //////////////////////////////
            // configuration for transfer protocol

            // advanced sense xm usb cable
            string errmessage = "";
            // The XM probe runs first and wins when both could answer; it also fills _xmfolder.
            // The RAPI probe runs only if no LoggerData folder was found on a removable drive.
            _transferprotocol = TransferProtocol.Unknown; // reset this
            if (IsXMConnected(out _xmfolder))
            {
                _transferprotocol = TransferProtocol.XMUSB;
            }

            // UNKNOWN - check for an xm usb first on the grounds it's easier to detect and it has precidence 
            // over RAPI if an XM is connected - even if mobile device center is open with a synced
            // fresh connect - if not sync mobile device will starve the (invisible port) from the XM
            // which is basically a fantom Activesync device.
            if (_transferprotocol == TransferProtocol.Unknown)
            {
                // errmessage is filled by the probe on failure, but the constructor reports the
                // failure with its own status text and the help dialog instead.
                if (CheckRAPIConnection(out errmessage))
                {
                    _transferprotocol = TransferProtocol.RAPI;
                }
            }
            //////////////////////////////
            
            // its an upload box and we have an XM ?
            if (_isuploadbox && _transferprotocol == TransferProtocol.XMUSB)
            {
                // Creating files goes through the RAPI bridge only, so an upload box with an XM
                // drive is refused before any connect is scheduled.
                MessageBox.Show(this,"Uploading and Creating files on an XM is not supported in this version.","Transfer", MessageBoxButtons.OK, MessageBoxIcon.Information);
                this.DialogResult = DialogResult.Cancel;
                return;
            }

            // select nothing 
            c1FlexGrid1.Select(-1, -1);

            // load most recent files
            LoadRecentTransfers();

            // do the async connect operation
            if (_transferprotocol == TransferProtocol.RAPI | _transferprotocol == TransferProtocol.XMUSB)
            {
                // Arms the Connect step. timerControl has a 200 ms interval, so Connect runs on
                // the UI thread shortly after the dialog starts its message loop, and by then
                // LoadRecentTransfers has already filled the recent list. The wait cursor is reset
                // at the end of the tick.
                labelStatus.Text = "Connecting...";
                labelStatus.ForeColor = Color.Blue;
                _timerdata = TimerControl.Connect;
                timerControl.Enabled = true;
                this.Cursor = Cursors.WaitCursor;
            }
            else
            {
                // No transport was found, so the status turns red and the sync help dialog is
                // shown modally from inside the constructor, before this form appears. The buttons
                // remain disabled.
                labelStatus.Text = "Can not connect to device! Check USB Connection.";
                labelStatus.ForeColor = Color.Red;
                // do the syncing help box...
                SyncHelp box = new SyncHelp();
                box.ShowDialog();
            }
            _startingup = false;
		}



        /// <summary>
        /// Copies _selectedlocalfiles into an array for the caller after the dialog closes with OK.
        /// The list is only created by DoSelect or by the recent transfers link, so it must be read
        /// after one of them has run. In Skip mode an already existing local file is still in the
        /// list, so Open opens the existing copy.
        /// </summary>
        public String[] LocalFilesToOpen
        {
            get 
            {
                String[] files = new string[_selectedlocalfiles.Count];
                for (int i = 0; i < _selectedlocalfiles.Count; i++)
                {
                    files[i] = (string)_selectedlocalfiles[i];
                }
                return files;
            }
        }

        /// <summary>
        /// Walks the drives in the order DriveInfo.GetDrives returns them and stops at the first
        /// removable drive whose root holds a LoggerData folder. The root's FullName already ends
        /// with a backslash, so E:\ gives E:\LoggerData. Any exception ends the scan with false and
        /// an empty folderpath.
        /// </summary>
        public static bool IsXMConnected(out string folderpath)
        {
            folderpath = "";
            try
            {
                DriveInfo[] allDrives = DriveInfo.GetDrives();
                foreach (DriveInfo d in allDrives)
                {
                    if (d.DriveType == DriveType.Removable)
                    {
                        if (d.RootDirectory.Exists)
                        {
                            string lgfolder = d.RootDirectory.FullName + "LoggerData";
                            if (System.IO.Directory.Exists(lgfolder))
                            {
                                folderpath = lgfolder;
                                return true;
                            }
                        }
                    }
                }
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Asks the RAPI bridge once whether a device is connected. A false answer returns the
        /// meter-not-detected text. An exception from the bridge, including a DllNotFoundException,
        /// falls through to the generic unable-to-connect text. Both messages end with two line
        /// breaks.
        /// </summary>
        public static bool CheckRAPIConnection(out string message)
        {
            message = "";
            try
            {
                if (RAPI2Wrapper.rentalix_rapi_IsConnected())
                {
                    return true;
                }
                else
                {
                    message = "Meter not detected\n\nAdvancedSense PRO/BE require Microsoft Mobile Device Center (Built in to Win 7/8/10/11) to transfer data from your PrineRex Datalogger. If you are having issues please contact Tech Support or visit support.loggervendor.example.\n\n";
                    return false;
                }
            }
            catch (System.Exception ex)
            {
            }
            message = "Unable to connect to your PrineRex Datalogger. Is the unit connected to the USB port and powered on?\n\n";

            return false;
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TransferForm));
            this.buttonOpen = new Button();
            this.buttonCancel = new Button();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.buttonDelete = new System.Windows.Forms.Button();
            this.buttonSetDest = new System.Windows.Forms.Button();
            this.buttonTransfer = new System.Windows.Forms.Button();
            this.c1FlexGrid1 = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.label1 = new Label();
            this.radioButtonOverwriteSkip = new RadioButton();
            this.radioButtonOverwritePrompt = new RadioButton();
            this.radioButtonOverwriteAuto = new RadioButton();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.linkLabelHelp = new System.Windows.Forms.LinkLabel();
            this.linkLabelImportCSV = new System.Windows.Forms.LinkLabel();
            this.buttonCopySiteStructure = new System.Windows.Forms.Button();
            this.buttonCloseUpload = new System.Windows.Forms.Button();
            this.labelCreateIn = new System.Windows.Forms.Label();
            this.comboBoxMemoryList = new System.Windows.Forms.ComboBox();
            this.c1FlexGridCreateSites = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.contextMenuAdvanced = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.duplicateSiteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.buttonUpload = new System.Windows.Forms.Button();
            this.labelStatus = new Label();
            this.folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
            this.timerControl = new System.Windows.Forms.Timer(this.components);
            this.buttonClean = new System.Windows.Forms.Button();
            this.labelSelectCount = new System.Windows.Forms.Label();
            this.panelUpload = new System.Windows.Forms.Panel();
            this.panelTransfer = new System.Windows.Forms.Panel();
            this.buttonHelp = new System.Windows.Forms.Button();
            this.linkLabelRecent = new System.Windows.Forms.LinkLabel();
            this.labelWhereItGoes = new System.Windows.Forms.Label();
            this.timerDoOpen = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.c1FlexGrid1)).BeginInit();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.c1FlexGridCreateSites)).BeginInit();
            this.contextMenuAdvanced.SuspendLayout();
            this.panelUpload.SuspendLayout();
            this.panelTransfer.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonOpen
            // 
            this.buttonOpen.Location = new System.Drawing.Point(713, 315);
            this.buttonOpen.Name = "buttonOpen";
            this.buttonOpen.Size = new System.Drawing.Size(121, 46);
            this.buttonOpen.TabIndex = 1;
            this.buttonOpen.Text = "Open";
            this.buttonOpen.Click += new System.EventHandler(this.buttonOpen_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.Location = new System.Drawing.Point(841, 315);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(121, 46);
            this.buttonCancel.TabIndex = 2;
            this.buttonCancel.Text = "Close";
            this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
            // 
            // c1FlexGrid1
            // 
            this.c1FlexGrid1.AllowEditing = false;
            this.c1FlexGrid1.ColumnInfo = "4,0,0,0,0,85,Columns:";
            this.c1FlexGrid1.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.c1FlexGrid1.ExtendLastCol = true;
            this.c1FlexGrid1.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.c1FlexGrid1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.c1FlexGrid1.Location = new System.Drawing.Point(6, 6);
            this.c1FlexGrid1.Name = "c1FlexGrid1";
            this.c1FlexGrid1.Rows.DefaultSize = 17;
            this.c1FlexGrid1.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.RowRange;
            this.c1FlexGrid1.Size = new System.Drawing.Size(958, 195);
            this.c1FlexGrid1.StyleInfo = resources.GetString("c1FlexGrid1.StyleInfo");
            this.c1FlexGrid1.TabIndex = 3;
            this.c1FlexGrid1.SelChange += new System.EventHandler(this.c1FlexGrid1_SelChange);
            this.c1FlexGrid1.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.c1FlexGrid1_OwnerDrawCell);
            this.c1FlexGrid1.DoubleClick += new System.EventHandler(this.c1FlexGrid1_DoubleClick);
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(10, 226);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(134, 19);
            this.label1.TabIndex = 5;
            this.label1.Text = "If File Already Exists:";
            // 
            // radioButtonOverwriteSkip
            // 
            this.radioButtonOverwriteSkip.Location = new System.Drawing.Point(151, 247);
            this.radioButtonOverwriteSkip.Name = "radioButtonOverwriteSkip";
            this.radioButtonOverwriteSkip.Size = new System.Drawing.Size(178, 18);
            this.radioButtonOverwriteSkip.TabIndex = 6;
            this.radioButtonOverwriteSkip.Text = "Skip - Do not retrieve file ";
            this.radioButtonOverwriteSkip.CheckedChanged += new System.EventHandler(this.radioButtonOverwriteNever_CheckedChanged);
            // 
            // radioButtonOverwritePrompt
            // 
            this.radioButtonOverwritePrompt.Location = new System.Drawing.Point(151, 222);
            this.radioButtonOverwritePrompt.Name = "radioButtonOverwritePrompt";
            this.radioButtonOverwritePrompt.Size = new System.Drawing.Size(234, 23);
            this.radioButtonOverwritePrompt.TabIndex = 7;
            this.radioButtonOverwritePrompt.Text = "Prompt for action";
            this.radioButtonOverwritePrompt.CheckedChanged += new System.EventHandler(this.radioButtonOverwritePrompt_CheckedChanged);
            // 
            // radioButtonOverwriteAuto
            // 
            this.radioButtonOverwriteAuto.Location = new System.Drawing.Point(151, 272);
            this.radioButtonOverwriteAuto.Name = "radioButtonOverwriteAuto";
            this.radioButtonOverwriteAuto.Size = new System.Drawing.Size(221, 19);
            this.radioButtonOverwriteAuto.TabIndex = 8;
            this.radioButtonOverwriteAuto.Text = "Automatically Rename File";
            this.radioButtonOverwriteAuto.CheckedChanged += new System.EventHandler(this.radioButtonOverwriteAlways_CheckedChanged);
            // 
            // labelStatus
            // 
            this.labelStatus.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labelStatus.Location = new System.Drawing.Point(12, 383);
            this.labelStatus.Name = "labelStatus";
            this.labelStatus.Size = new System.Drawing.Size(962, 27);
            this.labelStatus.TabIndex = 9;
            this.labelStatus.DoubleClick += new System.EventHandler(this.labelStatus_DoubleClick);
            // 
            // buttonSetDest
            // 
            this.buttonSetDest.Location = new System.Drawing.Point(22, 314);
            this.buttonSetDest.Name = "buttonSetDest";
            this.buttonSetDest.Size = new System.Drawing.Size(110, 45);
            this.buttonSetDest.TabIndex = 10;
            this.buttonSetDest.Text = "Set Destination";
            this.buttonSetDest.Click += new System.EventHandler(this.buttonSetDest_Click);
            // 
            // buttonTransfer
            // 
            this.buttonTransfer.Location = new System.Drawing.Point(584, 315);
            this.buttonTransfer.Name = "buttonTransfer";
            this.buttonTransfer.Size = new System.Drawing.Size(122, 46);
            this.buttonTransfer.TabIndex = 11;
            this.buttonTransfer.Text = "Transfer";
            this.buttonTransfer.Click += new System.EventHandler(this.buttonTransfer_Click);
            // 
            // timerControl
            // 
            this.timerControl.Interval = 200;
            this.timerControl.Tick += new System.EventHandler(this.timerControl_Tick);
            // 
            // progressBar
            // 
            this.progressBar.Location = new System.Drawing.Point(440, 218);
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(518, 27);
            this.progressBar.TabIndex = 12;
            this.progressBar.Visible = false;
            // 
            // buttonDelete
            // 
            this.buttonDelete.Location = new System.Drawing.Point(139, 314);
            this.buttonDelete.Name = "buttonDelete";
            this.buttonDelete.Size = new System.Drawing.Size(81, 45);
            this.buttonDelete.TabIndex = 13;
            this.buttonDelete.Text = "Delete";
            this.buttonDelete.Click += new System.EventHandler(this.buttonDelete_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.linkLabelHelp);
            this.groupBox1.Controls.Add(this.linkLabelImportCSV);
            this.groupBox1.Controls.Add(this.buttonCopySiteStructure);
            this.groupBox1.Controls.Add(this.buttonCloseUpload);
            this.groupBox1.Controls.Add(this.labelCreateIn);
            this.groupBox1.Controls.Add(this.comboBoxMemoryList);
            this.groupBox1.Controls.Add(this.c1FlexGridCreateSites);
            this.groupBox1.Controls.Add(this.buttonUpload);
            this.groupBox1.Location = new System.Drawing.Point(16, 14);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(948, 326);
            this.groupBox1.TabIndex = 14;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Create Sites and Locations";
            // 
            // linkLabelHelp
            // 
            this.linkLabelHelp.AutoSize = true;
            this.linkLabelHelp.Location = new System.Drawing.Point(716, 230);
            this.linkLabelHelp.Name = "linkLabelHelp";
            this.linkLabelHelp.Size = new System.Drawing.Size(37, 17);
            this.linkLabelHelp.TabIndex = 7;
            this.linkLabelHelp.TabStop = true;
            this.linkLabelHelp.Text = "Help";
            this.linkLabelHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelHelp_LinkClicked);
            // 
            // linkLabelImportCSV
            // 
            this.linkLabelImportCSV.AutoSize = true;
            this.linkLabelImportCSV.Location = new System.Drawing.Point(716, 199);
            this.linkLabelImportCSV.Name = "linkLabelImportCSV";
            this.linkLabelImportCSV.Size = new System.Drawing.Size(114, 17);
            this.linkLabelImportCSV.TabIndex = 6;
            this.linkLabelImportCSV.TabStop = true;
            this.linkLabelImportCSV.Text = "Import From CSV";
            this.linkLabelImportCSV.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelImportCSV_LinkClicked);
            // 
            // buttonCopySiteStructure
            // 
            this.buttonCopySiteStructure.Location = new System.Drawing.Point(712, 142);
            this.buttonCopySiteStructure.Name = "buttonCopySiteStructure";
            this.buttonCopySiteStructure.Size = new System.Drawing.Size(217, 44);
            this.buttonCopySiteStructure.TabIndex = 5;
            this.buttonCopySiteStructure.Text = "Copy Site Structure";
            this.buttonCopySiteStructure.Click += new System.EventHandler(this.buttonCopySiteStructure_Click);
            // 
            // buttonCloseUpload
            // 
            this.buttonCloseUpload.Location = new System.Drawing.Point(713, 257);
            this.buttonCloseUpload.Name = "buttonCloseUpload";
            this.buttonCloseUpload.Size = new System.Drawing.Size(215, 52);
            this.buttonCloseUpload.TabIndex = 4;
            this.buttonCloseUpload.Text = "Close";
            this.buttonCloseUpload.Click += new System.EventHandler(this.buttonCloseUpload_Click);
            // 
            // labelCreateIn
            // 
            this.labelCreateIn.Location = new System.Drawing.Point(713, 33);
            this.labelCreateIn.Name = "labelCreateIn";
            this.labelCreateIn.Size = new System.Drawing.Size(151, 18);
            this.labelCreateIn.TabIndex = 3;
            this.labelCreateIn.Text = "Create In: ";
            this.labelCreateIn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // comboBoxMemoryList
            // 
            this.comboBoxMemoryList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxMemoryList.Location = new System.Drawing.Point(709, 58);
            this.comboBoxMemoryList.Name = "comboBoxMemoryList";
            this.comboBoxMemoryList.Size = new System.Drawing.Size(219, 24);
            this.comboBoxMemoryList.TabIndex = 2;
            this.comboBoxMemoryList.SelectedIndexChanged += new System.EventHandler(this.comboBoxMemoryList_SelectedIndexChanged);
            // 
            // c1FlexGridCreateSites
            // 
            this.c1FlexGridCreateSites.AllowDelete = true;
            this.c1FlexGridCreateSites.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this.c1FlexGridCreateSites.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
            this.c1FlexGridCreateSites.AutoClipboard = true;
            this.c1FlexGridCreateSites.ColumnInfo = "2,0,0,250,0,130,Columns:0{Caption:\"Site\";AllowDragging:False;Style:\"DataType:S" +
    "ystem.String;TextAlign:LeftCenter;\";}\t1{Caption:\"Location \";Style:\"DataType:S" +
    "ystem.String;TextAlign:LeftCenter;\";}\t";
            this.c1FlexGridCreateSites.ContextMenuStrip = this.contextMenuAdvanced;
            this.c1FlexGridCreateSites.Cursor = System.Windows.Forms.Cursors.IBeam;
            this.c1FlexGridCreateSites.EditOptions = ((C1.Win.C1FlexGrid.EditFlags)((C1.Win.C1FlexGrid.EditFlags.CycleOnDoubleClick | C1.Win.C1FlexGrid.EditFlags.ExitOnLeftRightKeys)));
            this.c1FlexGridCreateSites.ExtendLastCol = true;
            this.c1FlexGridCreateSites.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F);
            this.c1FlexGridCreateSites.KeyActionTab = C1.Win.C1FlexGrid.KeyActionEnum.MoveDown;
            this.c1FlexGridCreateSites.Location = new System.Drawing.Point(14, 28);
            this.c1FlexGridCreateSites.Name = "c1FlexGridCreateSites";
            this.c1FlexGridCreateSites.Rows.Count = 100;
            this.c1FlexGridCreateSites.Rows.DefaultSize = 26;
            this.c1FlexGridCreateSites.ShowCursor = true;
            this.c1FlexGridCreateSites.Size = new System.Drawing.Size(680, 281);
            this.c1FlexGridCreateSites.StyleInfo = resources.GetString("c1FlexGridCreateSites.StyleInfo");
            this.c1FlexGridCreateSites.TabIndex = 1;
            this.c1FlexGridCreateSites.EnterCell += new System.EventHandler(this.c1FlexGridCreateSites_EnterCell);
            this.c1FlexGridCreateSites.ValidateEdit += new C1.Win.C1FlexGrid.ValidateEditEventHandler(this.c1FlexGridCreateSites_ValidateEdit);
            // 
            // contextMenuAdvanced
            // 
            this.contextMenuAdvanced.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.contextMenuAdvanced.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.duplicateSiteToolStripMenuItem});
            this.contextMenuAdvanced.Name = "contextMenuAdvanced";
            this.contextMenuAdvanced.Size = new System.Drawing.Size(235, 28);
            // 
            // duplicateSiteToolStripMenuItem
            // 
            this.duplicateSiteToolStripMenuItem.Name = "duplicateSiteToolStripMenuItem";
            this.duplicateSiteToolStripMenuItem.Size = new System.Drawing.Size(234, 24);
            this.duplicateSiteToolStripMenuItem.Text = "Duplicate Site Structure";
            this.duplicateSiteToolStripMenuItem.Click += new System.EventHandler(this.duplicateSiteToolStripMenuItem_Click);
            // 
            // buttonUpload
            // 
            this.buttonUpload.Location = new System.Drawing.Point(712, 92);
            this.buttonUpload.Name = "buttonUpload";
            this.buttonUpload.Size = new System.Drawing.Size(217, 44);
            this.buttonUpload.TabIndex = 0;
            this.buttonUpload.Text = "Upload to Data Logger";
            this.buttonUpload.Click += new System.EventHandler(this.buttonUpload_Click);
            // 
            // buttonClean
            // 
            this.buttonClean.Location = new System.Drawing.Point(227, 314);
            this.buttonClean.Name = "buttonClean";
            this.buttonClean.Size = new System.Drawing.Size(79, 45);
            this.buttonClean.TabIndex = 15;
            this.buttonClean.Text = "Clear";
            this.buttonClean.Click += new System.EventHandler(this.buttonClean_Click);
            // 
            // labelSelectCount
            // 
            this.labelSelectCount.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labelSelectCount.Location = new System.Drawing.Point(392, 218);
            this.labelSelectCount.Name = "labelSelectCount";
            this.labelSelectCount.Size = new System.Drawing.Size(563, 27);
            this.labelSelectCount.TabIndex = 19;
            // 
            // panelUpload
            // 
            this.panelUpload.Controls.Add(this.groupBox1);
            this.panelUpload.Location = new System.Drawing.Point(7, 14);
            this.panelUpload.Name = "panelUpload";
            this.panelUpload.Size = new System.Drawing.Size(972, 347);
            this.panelUpload.TabIndex = 21;
            // 
            // panelTransfer
            // 
            this.panelTransfer.Controls.Add(this.buttonHelp);
            this.panelTransfer.Controls.Add(this.linkLabelRecent);
            this.panelTransfer.Controls.Add(this.labelWhereItGoes);
            this.panelTransfer.Controls.Add(this.buttonTransfer);
            this.panelTransfer.Controls.Add(this.c1FlexGrid1);
            this.panelTransfer.Controls.Add(this.buttonOpen);
            this.panelTransfer.Controls.Add(this.buttonCancel);
            this.panelTransfer.Controls.Add(this.progressBar);
            this.panelTransfer.Controls.Add(this.labelSelectCount);
            this.panelTransfer.Controls.Add(this.label1);
            this.panelTransfer.Controls.Add(this.radioButtonOverwriteSkip);
            this.panelTransfer.Controls.Add(this.radioButtonOverwritePrompt);
            this.panelTransfer.Controls.Add(this.buttonClean);
            this.panelTransfer.Controls.Add(this.radioButtonOverwriteAuto);
            this.panelTransfer.Controls.Add(this.buttonDelete);
            this.panelTransfer.Controls.Add(this.buttonSetDest);
            this.panelTransfer.Location = new System.Drawing.Point(7, 13);
            this.panelTransfer.Name = "panelTransfer";
            this.panelTransfer.Size = new System.Drawing.Size(972, 407);
            this.panelTransfer.TabIndex = 22;
            // 
            // buttonHelp
            // 
            this.buttonHelp.Location = new System.Drawing.Point(316, 315);
            this.buttonHelp.Name = "buttonHelp";
            this.buttonHelp.Size = new System.Drawing.Size(79, 46);
            this.buttonHelp.TabIndex = 24;
            this.buttonHelp.Text = "Help";
            this.buttonHelp.Click += new System.EventHandler(this.buttonHelp_Click);
            // 
            // linkLabelRecent
            // 
            this.linkLabelRecent.AutoSize = true;
            this.linkLabelRecent.Location = new System.Drawing.Point(437, 328);
            this.linkLabelRecent.Name = "linkLabelRecent";
            this.linkLabelRecent.Size = new System.Drawing.Size(118, 17);
            this.linkLabelRecent.TabIndex = 23;
            this.linkLabelRecent.TabStop = true;
            this.linkLabelRecent.Text = "Recent Transfers";
            this.linkLabelRecent.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabel1_LinkClicked);
            // 
            // labelWhereItGoes
            // 
            this.labelWhereItGoes.Location = new System.Drawing.Point(396, 254);
            this.labelWhereItGoes.Name = "labelWhereItGoes";
            this.labelWhereItGoes.Size = new System.Drawing.Size(568, 55);
            this.labelWhereItGoes.TabIndex = 22;
            this.labelWhereItGoes.Text = "...";
            // 
            // timerDoOpen
            // 
            this.timerDoOpen.Interval = 4000;
            this.timerDoOpen.Tick += new System.EventHandler(this.timerDoOpen_Tick);
            // 
            // TransferForm
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(994, 468);
            this.Controls.Add(this.panelTransfer);
            this.Controls.Add(this.labelStatus);
            this.Controls.Add(this.panelUpload);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "TransferForm";
            this.Text = "Transfer";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.TransferForm_Closing);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.TransferForm_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.c1FlexGrid1)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.c1FlexGridCreateSites)).EndInit();
            this.contextMenuAdvanced.ResumeLayout(false);
            this.panelUpload.ResumeLayout(false);
            this.panelTransfer.ResumeLayout(false);
            this.panelTransfer.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion

		/// <summary>
		/// Open, Transfer and double-click all follow the same pattern: set _mode first, because
		/// DoSelect reads it, then start the Get step only if DoSelect queued at least one entry.
		/// </summary>
		private void buttonOpen_Click(object sender, System.EventArgs e)
		{
			_mode = TransferMode.Open;
			if(DoSelect())
			{
				StartGetFiles();
			}
		}

		private void buttonTransfer_Click(object sender, System.EventArgs e)
		{
			_mode = TransferMode.Transfer;
			if(DoSelect())
			{
				StartGetFiles();
			}
		}

		/// <summary>
		/// A double-click asks for Open, so it goes through the same more-than-20-rows question in
		/// DoSelect as the Open button.
		/// </summary>
		private void c1FlexGrid1_DoubleClick(object sender, System.EventArgs e)
		{
            _mode = TransferMode.Open;
			if(DoSelect())
			{
				StartGetFiles();
			}
		}
        /// <summary>
        /// Starts as None. Every click handler that uses DoSelect sets it first, and it keeps its
        /// last value between operations.
        /// </summary>
        private TransferMode _mode = TransferMode.None;

        /// <summary>
        /// Turns the selected grid rows into the five parallel lists, resetting them first. For
        /// each row it derives the datestamp from the date column, builds the local and remote
        /// paths for the active protocol, resolves an existing local file by the overwrite mode for
        /// Open and Transfer, and makes sure the local folder exists. Rows shown as Empty or
        /// Logging are skipped and counted, except in Delete mode. It returns false when nothing
        /// was queued, when the user cancels, or when an exception is logged.
        /// </summary>
        private bool DoSelect()
        {
            try
            {
                int skiprowcount = 0;
                CellRange sel = c1FlexGrid1.Selection;
                // The grid uses row-range selection, so the selection is one contiguous block from
                // TopRow to BottomRow. For example, rows 3 to 7 give 5 rows.
                int rowcount = sel.BottomRow - sel.TopRow + 1;
                if (rowcount == 0)
                {
                    return false;
                }

                // alert if lots of rows selected and it's OPEN (not transfer)
                if (rowcount > 20 && _mode == TransferMode.Open)
                {
                    // Only Open with more than 20 rows asks. Cancel ends the selection; No
                    // downgrades the operation to Transfer, so the files are fetched but the
                    // dialog does not close to open them; Yes keeps Open.
                    DialogResult result = MessageBox.Show(this, "You have chosen to transfer and open a large number of files. Are you sure you want to OPEN all the transferred files?", "Transfer", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                    if (result == DialogResult.Cancel)
                    {
                        return false;
                    }
                    if (result == DialogResult.No)
                    {
                        _mode = TransferMode.Transfer;
                    }
                }

                // Fresh lists are made on every call, so entries from an earlier selection never
                // mix with this one.
                _selectedlocalfiles = new System.Collections.ArrayList();
                _remotesearchpaths = new System.Collections.ArrayList();
                _selectedlocalpaths = new System.Collections.ArrayList();
                _targetdatestamps = new System.Collections.ArrayList();
                _localtempfiles = new System.Collections.ArrayList();

                string selectedlocalfile;
                string localpath;
                string tempfilepath;
                string remotesearchpath;
                string datestamp;


                selectedlocalfile = "";
                localpath = "";
                tempfilepath = "";
                remotesearchpath = "";
                datestamp = "";

                for (int i = 0; i < rowcount; i++)
                {
                    // A date cell that cannot be cast falls back to the current date, so every row
                    // gets a datestamp.
                    DateTime selecteddatetime = DateTime.MinValue;
                    try
                    {
                        selecteddatetime = (DateTime)c1FlexGrid1.Rows[sel.TopRow + i][0];
                    }
                    catch
                    {
                        selecteddatetime = DateTime.Now;
                    }
                    // The datestamp has a leading space and uses the current culture's month
                    // abbreviation. For example, 5 March 2021 gives " (05-Mar-21)".
                    datestamp = selecteddatetime.ToString(" (dd-MMM-yy)");

                    string remotefilename = (string)c1FlexGrid1.Rows[sel.TopRow + i][1];
                    string size = (string)c1FlexGrid1.Rows[sel.TopRow + i][2];
                    string site = (string)c1FlexGrid1.Rows[sel.TopRow + i][3];
                    string memory = (string)c1FlexGrid1.Rows[sel.TopRow + i][4];
                    // Only the site is trimmed; the name and memory are used exactly as they
                    // appear in the grid.
                    site = site.Trim();
                    string lwrsize = size.ToLower();
                    bool entire = false;
                    // Connect writes Empty and Logging into the size column, so comparing the
                    // lower-cased text against these words is how a row's state is recognised. Any
                    // other size text counts as a file with data.
                    bool issizeempty = lwrsize.CompareTo("empty") == 0;
                    bool issizelogging = lwrsize.CompareTo("logging") == 0;
                    // flex grid is so messed up i can't figure out how to tell what file
                    // is an empty file or a logging file because the data type is defined as a string
                    // do a ghetto test and just look at the file length - that looks like the history of the list

                    if (_mode == TransferMode.Delete)
                    {
                        // Delete queues every selected row, including Empty and Logging ones.
                        // Clean, Open and Transfer only queue rows with data, so clearing an Empty
                        // row is skipped and counted.
                        entire = true;
                    }

                    if (issizeempty == false && issizelogging == false)
                    {
                        entire = true;
                    }
                        
                    if (entire)
                    {
                        // The trailing backslash lets the concatenations below join the root
                        // directly to site or file names.
                        string destroot = _destinationroot.Trim();
                        if (destroot.EndsWith("\\") == false)
                        {
                            destroot += "\\";
                        }
                        // CF card for this memory - not the right way but the only way due to serial port limitations
                        if (_transferprotocol == TransferProtocol.RAPI)
                        {
                            // For RAPI, the device file is fetched into the local site folder
                            // under its device name (tempfilepath), and RenameFiles later renames
                            // it to the datestamped name. For example, root C:\Data\, site North,
                            // file L1 and datestamp (05-Mar-21) give C:\Data\North\L1
                            // (05-Mar-21).loc and the temp path C:\Data\North\L1. An empty site
                            // puts both directly in C:\Data\.
                            if (site.Length > 0)
                            {
                                localpath = destroot + site + "\\";
                                // The RAPI remote path has no extension, e.g. memory "My
                                // Documents", site "North", file "L1" gives "\My
                                // Documents\garrelio\North\L1".
                                remotesearchpath = "\\" + memory + "\\garrelio\\" + site + "\\" + remotefilename;
                            }
                            else
                            {
                                localpath = destroot;
                                remotesearchpath = "\\" + memory + "\\garrelio\\" + remotefilename;
                            }

                            selectedlocalfile = localpath + remotefilename + datestamp +  ".loc";
                            tempfilepath = localpath + remotefilename;
                        }
                        // xm usb is user selectable
                        if (_transferprotocol == TransferProtocol.XMUSB)
                        {
                            // For XMUSB, the .lcz file is copied straight to its datestamped name,
                            // so tempfilepath equals the final name and GetFiles does no renaming
                            // for this protocol. For example, E:\LoggerData with site North and
                            // file L1 gives E:\LoggerData\North\L1.lcz, copied to C:\Data\North\L1
                            // (05-Mar-21).lcz.
                            if (site.Length > 0)
                            {
                                localpath = destroot + "";
                                selectedlocalfile = destroot + site + "\\" + remotefilename + datestamp + ".lcz";
                                remotesearchpath = _xmfolder + "\\" + site + "\\" + remotefilename + ".lcz";
                            }
                            else
                            {
                                localpath = destroot + site + "\\";
                                selectedlocalfile = destroot + remotefilename + datestamp + ".lcz";
                                remotesearchpath = _xmfolder + "\\" + remotefilename + ".lcz";
                            }
                            tempfilepath = selectedlocalfile;
                        }
                        // The name without folder or extension, used only in the overwrite prompt
                        // text.
                        string showfilename = remotefilename + datestamp;

                        // Existing local files matter only when fetching. The check is made on the
                        // final datestamped name, so a file transferred on another day does not
                        // clash.
                        if (_mode == TransferMode.Open || _mode == TransferMode.Transfer)
                        {
                            if (System.IO.File.Exists(selectedlocalfile))
                            {
                                // Skip queues an empty remote path, which GetFiles counts as
                                // skipped, but keeps the existing local name so that an Open still
                                // opens it.
                                if (_overwritemode == OverwriteMode.Skip)
                                {
                                    _selectedlocalpaths.Add("");
                                    _selectedlocalfiles.Add(selectedlocalfile);
                                    _remotesearchpaths.Add("");
                                    _targetdatestamps.Add("");
                                    _localtempfiles.Add("");
                                }
                                // Auto tries -2, -3 and so on after the datestamp until a name is
                                // free, for example (05-Mar-21)-2 and then (05-Mar-21)-3. autonum
                                // is checked after it is incremented, so the last candidate tried
                                // is -98, and the loop ends there even if that name also exists.
                                if (_overwritemode == OverwriteMode.Auto)
                                {
                                    _selectedlocalpaths.Add(localpath);
                                    _remotesearchpaths.Add(remotesearchpath);
                                    string datestampfiller = datestamp;
                                    int autonum = 2;
                                    do
                                    {
                                        datestamp = datestampfiller + "-";
                                        datestamp += autonum.ToString();
                                        // CF card for this memory - not the right way but the only way due to serial port limitations
                                        if (_transferprotocol == TransferProtocol.XMUSB)
                                        {
                                            selectedlocalfile = localpath + remotefilename + datestamp + ".lcz";
                                        }
                                        if (_transferprotocol == TransferProtocol.RAPI)
                                        {
                                            selectedlocalfile = localpath + remotefilename + datestamp + ".loc";
                                        }
                                        autonum++;
                                    } while (System.IO.File.Exists(selectedlocalfile) && autonum < 99);
                                    // The numbered datestamp is what RenameFiles inserts into the
                                    // fetched file names, so the renamed file matches the name
                                    // checked above.
                                    _targetdatestamps.Add(datestamp);  // rename to this
                                    _localtempfiles.Add(tempfilepath); // add it with this name
                                    _selectedlocalfiles.Add(selectedlocalfile);

                                }
                                // The prompt's Skip behaves like Skip mode. Otherwise any text the
                                // user typed is appended after a space, so rev gives (05-Mar-21)
                                // rev. With no text the name is unchanged, and RenameFiles then
                                // deletes the existing file before moving the new one onto that
                                // name.
                                if (OverwriteMode.PromptAction == _overwritemode)
                                {
                                    // ask  - user - what to do
                                    TransferOverwritePrompt box = new TransferOverwritePrompt("File '" + showfilename + "' already exists on the local computer.");
                                    box.ShowDialog();
                                    if (box.Skip)
                                    {
                                        _selectedlocalpaths.Add("");
                                        _remotesearchpaths.Add("");
                                        _selectedlocalfiles.Add(selectedlocalfile);
                                        _targetdatestamps.Add("");
                                        _localtempfiles.Add("");
                                    }
                                    else
                                    {
                                        // custom - modify the name
                                        if (box.Value.Length > 0)
                                        {
                                            datestamp = datestamp + " " + box.Value;
                                            // CF card for this memory - not the right way but the only way due to serial port limitations
                                            if (_transferprotocol == TransferProtocol.XMUSB)
                                            {
                                                selectedlocalfile = localpath + remotefilename + datestamp + ".lcz";
                                            }
                                            if (_transferprotocol == TransferProtocol.RAPI)
                                            {
                                                selectedlocalfile = localpath + remotefilename + datestamp + ".loc";
                                            }
                                        }
                                        _selectedlocalpaths.Add(localpath);
                                        _remotesearchpaths.Add(remotesearchpath);
                                        _selectedlocalfiles.Add(selectedlocalfile);
                                        _targetdatestamps.Add(datestamp);
                                        _localtempfiles.Add(tempfilepath);
                                    }
                                }
                            }
                            else
                            {
                                // No local file exists yet, so the row is queued with its plain
                                // datestamp.
                                _selectedlocalpaths.Add(localpath);
                                _remotesearchpaths.Add(remotesearchpath);
                                _selectedlocalfiles.Add(selectedlocalfile);
                                _targetdatestamps.Add(datestamp);
                                _localtempfiles.Add(tempfilepath);
                            }
                        }

                        // Delete and Clean only need the remote path. The local path is still
                        // added so the indexes stay aligned, and the datestamp and temp name are
                        // left blank.
                        if (_mode == TransferMode.Delete || _mode == TransferMode.Clean)
                        {
                            _selectedlocalpaths.Add(localpath);
                            _remotesearchpaths.Add(remotesearchpath);
                            _selectedlocalfiles.Add(selectedlocalfile);
                            _targetdatestamps.Add("");
                            _localtempfiles.Add("");
                        }

                        // for sync box the file path better exist or this bombs
                        try
                        {
                            // Created for every queued row, including Delete and Clean ones;
                            // failures are ignored here.
                            System.IO.Directory.CreateDirectory(localpath);
                        }
                        catch
                        {
                        }
                    }
                    else
                    {
                        skiprowcount++;
                    }
                }

                if (skiprowcount > 0)
                {
                    // The notice is considered once per selection that had skipped rows, and shown
                    // only while OneTimeBox.ShowBox allows the DONTOPENEMPTYORLOGGING key; the box
                    // itself is built either way.
                    OneTimeBox box = new OneTimeBox("Unable to open", "Empty files and files that are currently being logged to can not be Opened or Transferred.", "DONTOPENEMPTYORLOGGING");
                    if (OneTimeBox.ShowBox("DONTOPENEMPTYORLOGGING"))
                    {
                        box.ShowDialog();
                    }
                }
                // For example, a selection made only of Empty rows in Transfer mode ends here with
                // false, after the notice above.
                if (_selectedlocalfiles.Count == 0)
                {
                    return false;
                }
                return true;
            }
            catch (System.Exception ex)
            {
                // Any exception ends the whole selection. The lists keep whatever was added, but
                // returning false stops the caller from starting a step.
                _logger.Add("Error selecting files", ex, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected, "DoSelect");
                _logger.Add("Dest Path = " + _destinationroot, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected, "DoSelect");
                labelStatus.Text = "Unable to Transfer files.";
                labelStatus.ForeColor = Color.Red;
                return false;
            }
        }

        /// <summary>
        /// The Get step runs on the next tick of timerControl, so this handler returns before the
        /// transfer starts. The controls stay disabled until GetFiles calls EnableButtons.
        /// </summary>
        private void StartGetFiles()
		{
			labelStatus.Text = "Retrieving Files...";
			labelStatus.ForeColor = Color.Blue;
			DisableButtons();
			this.Cursor = Cursors.WaitCursor;
			_timerdata = TimerControl.Get;
			timerControl.Enabled = true;
		}

		/// <summary>
		/// Shared by Delete and Clear; only the status text differs here. DeleteFiles checks _mode
		/// again to recreate empty files for Clean.
		/// </summary>
		private void StartDeleteFiles()
		{
            if (_mode == TransferMode.Clean)
            {
                labelStatus.Text = "Cleaning Files...";
            }
            else
            {
                labelStatus.Text = "Deleting Files...";
            }
			labelStatus.ForeColor = Color.Blue;
			DisableButtons();
			this.Cursor = Cursors.WaitCursor;
			_timerdata = TimerControl.Delete;
			timerControl.Enabled = true;
		}

		/// <summary>
		/// Schedules the Create step, which reads the _createlocations list that buttonUpload_Click
		/// has just filled.
		/// </summary>
		private void StartCreateFiles()
		{
			labelStatus.Text = "Creating Files...";
			labelStatus.ForeColor = Color.Blue;
			DisableButtons();
			this.Cursor = Cursors.WaitCursor;
			_timerdata = TimerControl.Create;
			timerControl.Enabled = true;
		}


		private void buttonCancel_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.Cancel;
		}

		/// <summary>
		/// Dispatches the pending step once. The timer is stopped first so the next 200 ms interval
		/// cannot start the step again while it runs, and only the constructor and the Start
		/// methods re-enable it. The log writer is opened before the step and closed after it, and
		/// any Reconnect made inside a step runs within this same tick.
		/// </summary>
		private void timerControl_Tick(object sender, System.EventArgs e)
		{
			timerControl.Stop();

            // open log file
            _transfer_log = System.IO.File.AppendText(_transferlogfile);

            // Connect steps, including the first one, get no start line in the log. Get, Delete
            // and Create steps log the time and the step name.
            if (TimerControl.Connect != _timerdata)
            {
                _transfer_log.WriteLine(String.Format("{0} Start Transfer {1}",DateTime.Now.ToLongTimeString(), _timerdata.ToString()));
            }
            // The destination preview is cleared before every step and comes back on the next
            // selection change.
            labelWhereItGoes.Text = "";

            if (TimerControl.Connect == _timerdata)
            {
                Connect();
            }
            if (TimerControl.Get == _timerdata)
            {
                GetFiles();
            }
            if (TimerControl.Delete == _timerdata)
            {
                DeleteFiles();
            }
            if (TimerControl.Create == _timerdata)
            {
                CreateFiles();
            }

            _transfer_log.Flush();
            _transfer_log.Close();
			// Reset to None, so a stray tick with nothing pending runs no step.
			_timerdata = TimerControl.None;
            this.Cursor = Cursors.Default;
		}

		/// <summary>
		/// The browser starts at the saved TransferRoot, or the default under the Personal folder,
		/// rather than at _destinationroot. On OK the new root is saved and the list is reloaded
		/// with Reconnect, which keeps the current status text. Cancel changes nothing.
		/// </summary>
		private void buttonSetDest_Click(object sender, System.EventArgs e)
		{
			// memorized folder location
			string d = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
			d += "\\GarreLio";
			string rootpath = (string)RegistryRelated.GetRENTALIXRegistryItem("TransferRoot",d);
			folderBrowserDialog.SelectedPath = rootpath;
			folderBrowserDialog.Description = "Select the folder on your computer where data files will be transferred to:";
			if(DialogResult.OK == folderBrowserDialog.ShowDialog(this))
			{
				_destinationroot = folderBrowserDialog.SelectedPath;
                RegistryRelated.WriteRENTALIXRegistryItem("TransferRoot", _destinationroot);
				Reconnect();
			}
		}

		/// <summary>
		/// Runs through the Closing event. It stores the overwrite mode as its int value and the
		/// first ten recent transfers, however the dialog closes.
		/// </summary>
		private void TransferForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
            RegistryRelated.WriteRENTALIXRegistryItem("TransferOverwriteMode", (int)_overwritemode);
            SaveRecentTransfers();
		}
		/// <summary>
		/// CheckedChanged fires both for the button being cleared and for the one being set, so
		/// each handler acts only when its own button is checked. The handler names differ from the
		/// button names, but each one sets the mode of the button it is wired to.
		/// </summary>
		private void radioButtonOverwriteNever_CheckedChanged(object sender, System.EventArgs e)
		{
			if(this.radioButtonOverwriteSkip.Checked)
			{
				_overwritemode = OverwriteMode.Skip;
			}
		}

		private void radioButtonOverwritePrompt_CheckedChanged(object sender, System.EventArgs e)
		{
			if(this.radioButtonOverwritePrompt.Checked)
			{
				_overwritemode = OverwriteMode.PromptAction;
			}
		}

		private void radioButtonOverwriteAlways_CheckedChanged(object sender, System.EventArgs e)
		{
			if(this.radioButtonOverwriteAuto.Checked)
			{
				_overwritemode = OverwriteMode.Auto;
			}
		}
        /// <summary>
        /// name is the local path without datestamp or extension. Every file in that folder whose
        /// name starts with the location name gets the datestamp inserted right after the name of
        /// the location it belongs to, the longest data file name it starts with: with " (05-Mar-21)"
        /// "L1.loc" becomes "L1 (05-Mar-21).loc", the note file "L1_photo1.jpg" becomes
        /// "L1 (05-Mar-21)_photo1.jpg", so it stays the location's, and "L10.loc" brought along
        /// becomes "L10 (05-Mar-21).loc". Only files with the data
        /// extension go into recent transfers. Any exception ends the renaming silently, and
        /// GetFiles still counts the file as transferred.
        /// </summary>
        private void RenameFiles(string name, string datestamp)
        {
            // name is a path with possible number appended
            try
            {
                // The extension is kept without a dot because it is compared with the lower-cased
                // result of DirectoryRelated.GetExt below; a dot is added where the location name
                // and the search pattern are built.
                string ext = "loc";
                if (_transferprotocol == TransferProtocol.XMUSB)
                {
                    ext = "lcz";
                }

                // p is the folder of the fetched file. The search pattern is the location name
                // followed by *.*, so it also returns files of other locations whose names start
                // the same way; ownname below sorts them out.
                string p = DirectoryRelated.GetParentPath(name);
                string locname = DirectoryRelated.GetLocationName(name +
                    "." + ext);
                string[] sitenames = System.IO.Directory.GetFiles(p, locname + "*.*");
                // Names of the data files brought along; each file belongs to the longest one
                // its name starts with, e.g. "L10_photo1.jpg" to "L10", not "L1".
                string[] locnames = System.Array.ConvertAll(System.IO.Directory.GetFiles(p, locname + "*." + ext), System.IO.Path.GetFileNameWithoutExtension);
                foreach (string s in sitenames)
                {
                    string filename = System.IO.Path.GetFileName(s);
                    string ownname = locname;
                    foreach (string n in locnames)
                    {
                        if (filename.StartsWith(n) && n.Length > ownname.Length)
                        {
                            ownname = n;
                        }
                    }
                    // A name containing a parenthesis is taken as already datestamped, such as an
                    // earlier L1 (04-Mar-21).loc in the same folder. It is left in place, and if
                    // it is a data file it is still added to recent transfers.
                    if (!filename.Contains("(") && !filename.Contains(")"))
                    {
                        // s minus its file name is the folder with its separator, and adding
                        // ownname.Length keeps the owner part. For example, s
                        // C:\Data\North\L1_photo1.jpg with owner L1 gives C:\Data\North\L1, then
                        // the datestamp, then _photo1.jpg.
                        string newname = s.Substring(0, s.Length - filename.Length + ownname.Length) + datestamp + filename.Substring(ownname.Length);
                        // File.Move fails when the target exists, so an existing target has its
                        // attributes reset to Normal, which clears read-only, and is deleted
                        // first.
                        if (System.IO.File.Exists(newname))
                        {
                            System.IO.File.SetAttributes(newname, System.IO.FileAttributes.Normal);
                            System.IO.File.Delete(newname);
                        }
                        System.IO.File.Move(s, newname);
                        // Only the renamed data file goes into recent transfers, not the note or
                        // photo files that belong to it.
                        if (DirectoryRelated.GetExt(newname).ToLower().CompareTo(ext) == 0)
                        {
                            AddToRecentTransfers(newname);
                        }
                    }
                    else
                    {
                        if (DirectoryRelated.GetExt(s).ToLower().CompareTo(ext) == 0)
                        {
                            AddToRecentTransfers(s);
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// Walks the parallel lists by index and fetches each queued file with the protocol's
        /// method, so it must run after DoSelect has filled them. It counts transferred, failed and
        /// skipped entries for the status line, then re-enables the controls and, in Open mode,
        /// schedules the dialog to close.
        /// </summary>
        private void GetFiles()
        {
            int filestransferred = 0;
            int fileerrors = 0;
            int fileskip = 0;
            int count = _remotesearchpaths.Count;
            progressBar.Minimum = 0;
            // The bar's maximum is the entry count and its value is set to i before each entry, so
            // it reaches count minus one at most; the bar is hidden when the loop ends.
            progressBar.Maximum = count;
            progressBar.Step = 1;
            progressBar.Value = 0;
            progressBar.Visible = true;
            labelSelectCount.Visible = false;
            System.Collections.Specialized.StringCollection hegit;
            hegit = new System.Collections.Specialized.StringCollection();

            try
            {
                int transfertype = 0;

                // transfer files - don't open
                for (int i = 0; i < count; i++)
                {
                    progressBar.Value = i;
                    string r = (string)_remotesearchpaths[i];
                    string l = (string)_selectedlocalpaths[i];
                    string f = (string)_selectedlocalfiles[i];
                    string d = (string)_targetdatestamps[i];
                    string t = (string)_localtempfiles[i];

                    // Skipped entries carry an empty remote path, so a length of 1 or less counts
                    // as a skip instead of a fetch.
                    if (r.Length > 1)
                    {
                        // RAPI - use the bridge
                        if (_transferprotocol == TransferProtocol.RAPI)
                        {
                            // The bridge writes into the local folder l. Only after it reports
                            // success is the temp name renamed with the entry's datestamp and
                            // counted.
                            if (RAPI2Wrapper.rentalix_rapi_Get(r, l, transfertype) == true)
                            {
                                RenameFiles(t, d);
                                filestransferred++;
                            }
                            else
                            {
                                fileerrors++;
                            }
                            // send over the site note file if required...
                            bool ishegitted = false;
                            // The remote folder's Site_Note file is fetched at most once per
                            // GetFiles call, because hegit collects the note paths already tried.
                            // Two selected locations in the same remote site folder fetch its
                            // Site_Note once. A fetched note adds to the transferred count, so
                            // three files can be reported for two locations, and a failed note
                            // fetch is not counted as an error.
                            string sn = DirectoryRelated.GetPath(r) + "Site_Note";
                            for (int si = 0; si < hegit.Count; si++)
                            {
                                if (hegit[si].CompareTo(sn) == 0)
                                {
                                    ishegitted = true;
                                    break;
                                }
                            }
                            // The note path is recorded whether or not the fetch below succeeds,
                            // so a failed note is not tried again for the next location in that
                            // folder.
                            hegit.Add(sn);
                            if (ishegitted == false)
                            {
                                if (RAPI2Wrapper.rentalix_rapi_Get(sn, l, transfertype))
                                {
                                    filestransferred++;
                                }
                            }
                        }
                        // XM USB - just copy the file
                        if (_transferprotocol == TransferProtocol.XMUSB)
                        {
                            // The target folder is created first, and File.Copy overwrites.
                            // Overwriting matters in Prompt mode when the user kept the same name.
                            try
                            {
                                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(f));
                                System.IO.File.Copy(r, f, true);
                                filestransferred++;
                            }
                            catch
                            {
                                fileerrors++;
                            }
                        }
                    }
                    else
                    {
                        fileskip++;
                    }

                }
            }
            catch (System.Exception ex)
            {
                // An exception outside the per-file handling stops the remaining entries and
                // counts as one error.
                _logger.Add("Error retrieving files", ex, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected, "GetFiles");
                fileerrors++;
            }
            this.Cursor = Cursors.Default;
            // With any error the line reports the error count and turns red; otherwise it reports
            // skips in green. For example, 3 transferred and 1 skipped gives: Completed. 3 file(s)
            // transferred. 1 skipped.
            if (fileerrors > 0)
            {
                labelStatus.Text = "Completed. " + filestransferred.ToString() + " file(s) transferred. " + fileerrors.ToString() + " error(s) occurred.";
                labelStatus.ForeColor = Color.Red;
            }
            else
            {
                labelStatus.Text = "Completed. " + filestransferred.ToString() + " file(s) transferred. " + fileskip.ToString() + " skipped.";
                labelStatus.ForeColor = Color.Green;
            }
            EnableButtons();
            progressBar.Visible = false;
            labelSelectCount.Visible = true;

            // Open mode closes the dialog one second later through timerDoOpen, whose tick sets
            // DialogResult to OK so the caller can read LocalFilesToOpen. The one-second interval
            // replaces the designer's four seconds. Open and Transfer are disabled meanwhile so a
            // second Get cannot start.
            if (_mode == TransferMode.Open)
            {
                timerDoOpen.Interval = 1000;
                buttonOpen.Enabled = false;
                buttonTransfer.Enabled = false;
                timerDoOpen.Enabled = true;
            }
        }



        /// <summary>
        /// For each queued remote path, wipes the matching device files through the RAPI bridge; in
        /// Clean mode it then recreates an empty .loc for the location. Each wipe or create that
        /// reports failure adds an error. Afterwards the list is reloaded, and Reconnect keeps the
        /// result text in the status line.
        /// </summary>
        private void DeleteFiles()
        {
            int filestransferred = 0;
            int fileerrors = 0;
            int createcount = 0;
            int count = _remotesearchpaths.Count;
            progressBar.Minimum = 0;
            progressBar.Maximum = count;
            progressBar.Step = 1;
            progressBar.Value = 0;
            progressBar.Visible = true;

            try
            {
                for (int i = 0; i < count; i++)
                {
                    progressBar.Value = i;
                    string r = (string)_remotesearchpaths[i];
                    // The .loc name is built before the wildcard is added, so Clean recreates
                    // exactly one empty data file. E.g. "\My Documents\garrelio\North\L1" is
                    // wiped with the pattern "L1*.*" and recreated as "\My
                    // Documents\garrelio\North\L1.loc".
                    string e = r + ".loc";

                    if (_transferprotocol == TransferProtocol.RAPI)
                    {
                        r = r + "*.*";
                    }
                    string path;
                    string filename;
                    // The helpers split the path into its folder and its final file pattern, which
                    // are passed separately to the wipe call.
                    path = DirectoryRelated.GetPath(r);
                    filename = DirectoryRelated.RemovePath(r);
                    if (RAPI2Wrapper.rentalix_rapi_WipeRemote(path, filename))
                    {
                        filestransferred++;
                    }
                    else
                    {
                        fileerrors++;
                    }

                    // In Clean mode a failed re-create counts as an error, and the success message
                    // reports the created count rather than the wiped count.
                    if (_mode == TransferMode.Clean)
                    {
                        if (RAPI2Wrapper.rentalix_rapi_CreateEmpty(e))
                        {
                            createcount++;
                        }
                        else
                        {
                            fileerrors++;
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                _logger.Add("Error deleting files", ex, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected, "GetFiles");
                fileerrors++;
            }
            this.Cursor = Cursors.Default;
            if (fileerrors > 0)
            {
                labelStatus.Text = "Completed. " + filestransferred.ToString() + " file(s) deleted. " + fileerrors.ToString() + " error(s) occurred.";
                labelStatus.ForeColor = Color.Red;
            }
            else
            {
                string mymsg = "Completed. " + filestransferred.ToString() + " file(s) deleted. ";
                if (_mode == TransferMode.Clean)
                {
                    mymsg = "Completed. " + createcount.ToString() + " file(s) cleaned. ";
                }
                labelStatus.Text = mymsg;
                labelStatus.ForeColor = Color.Green;
            }
            labelSelectCount.Visible = true;
            progressBar.Visible = false;
            EnableButtons();
            // Reconnect reloads the grid so the deleted or cleared files show their new state, and
            // _savelabel carries this status text past the Connected. text that Connect would
            // otherwise show.
            Reconnect();
        }


        /// <summary>
        /// Creates one empty remote file per entry in _createlocations through the RAPI bridge and
        /// reports the counts. It then empties every data row of the create grid (row 0 is the
        /// header), moves the cursor to the first data row's Site cell and reloads the device list.
        /// </summary>
        private void CreateFiles()
        {
            int filestransferred = 0;
            int fileerrors = 0;
            int count = _createlocations.Count;
            progressBar.Minimum = 0;
            progressBar.Maximum = count;
            progressBar.Step = 1;
            progressBar.Value = 0;
            progressBar.Visible = true;
            labelSelectCount.Visible = false;

            try
            {
                for (int i = 0; i < count; i++)
                {
                    progressBar.Value = i;
                    if (RAPI2Wrapper.rentalix_rapi_CreateEmpty((string)_createlocations[i]))
                    {
                        filestransferred++;
                    }
                    else
                    {
                        fileerrors++;
                    }
                }
            }
            catch (System.Exception ex)
            {
                _logger.Add("Error creating files", ex, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected, "CreateFiles");
                fileerrors++;
            }
            this.Cursor = Cursors.Default;
            if (fileerrors > 0)
            {
                labelStatus.Text = "Completed. " + filestransferred.ToString() + " file(s) created. " + fileerrors.ToString() + " error(s) occurred.";
                labelStatus.ForeColor = Color.Red;
            }
            else
            {
                labelStatus.Text = "Completed. " + filestransferred.ToString() + " file(s) created. ";
                labelStatus.ForeColor = Color.Green;
            }
            EnableButtons();
            labelSelectCount.Visible = true;
            // clear the entry grid
            int rowcount = this.c1FlexGridCreateSites.Rows.Count;
            progressBar.Visible = false;
            for (int i = 1; i < rowcount;i++ )
            {
                this.c1FlexGridCreateSites.Rows[i][0] = "";
                this.c1FlexGridCreateSites.Rows[i][1] = "";
            }
            c1FlexGridCreateSites.Select(1, 0);
            Reconnect();
        }


        /// <summary>
        /// Reloads the device listing into a new table and site map, binds the table to the grid
        /// and refreshes the memory drop-down. RAPI success means the bridge reports a device;
        /// XMUSB success means at least one file of any kind was found under _xmfolder, though only
        /// .lcz files become rows. On success it enables the controls, sorts newest first and sets
        /// _connected. On failure or exception only the status line and the error log change.
        /// </summary>
        private void Connect()
        {
            try
            {
                _remotesitenames = new System.Collections.Hashtable();
                _connected = false;
                _remotefiles = new DataTable("RemoteFiles");
                _remotefiles.Columns.Add("Date", typeof(System.DateTime));
                _remotefiles.Columns.Add("Name", typeof(string));
                _remotefiles.Columns.Add("Size", typeof(string));
                _remotefiles.Columns.Add("Site", typeof(string));
                _remotefiles.Columns.Add("Memory", typeof(string));
                bool success = false;

                // RAPI PROTOCOL
                if (_transferprotocol == TransferProtocol.RAPI)
                {
                    if (RAPI2Wrapper.rentalix_rapi_IsConnected() == true)
                    {
                        success = true;
                        // wrap the rapi dll for .net - ugly c++ code upon ugly c++ code yuck
                        string ms = "";
                        RAPI2Wrapper.rentalix_rapi_GetAvailableFiles(ref ms);
                        char[] seps = new char[] { '?' };
                        // The device listing has records separated by '?' and fields separated by
                        // '"': size, month, day, year, full path, e.g. 2048"3"5"2021"\My
                        // Documents\garrelio\North\L1.loc. Records without exactly five fields,
                        // such as an empty trailing one, are ignored. A non-numeric field throws
                        // out of the whole Connect.
                        string[] recs = ms.Split(seps);
                        // One items array is reused for every record. Rows.Add copies the values
                        // into a new row, so reusing the array does not change earlier rows.
                        object[] items = new object[5];
                        foreach (string rec in recs)
                        {
                            char[] seps2 = new char[] { '"' };
                            string[] fields = rec.Split(seps2);
                            if (fields.Length == 5)
                            {
                                int size;
                                int month;
                                int day;
                                int year;
                                string fullname;
                                string barename;
                                string site;
                                string memory;
                                DateTime date;

                                size = int.Parse(fields[0]);
                                month = int.Parse(fields[1]);
                                day = int.Parse(fields[2]);
                                year = int.Parse(fields[3]);
                                fullname = fields[4];
                                string sizegoo = "";
                                barename = "error";
                                // The name after the last backslash is kept. When .loc appears
                                // after its first character, the last four characters are dropped,
                                // so L1.loc becomes L1. A path with no backslash after index 0
                                // keeps the name error.
                                int slashpos = fullname.LastIndexOf('\\');
                                if (slashpos > 0)
                                {
                                    barename = fullname.Substring(slashpos + 1);
                                    // parse out the .loc extension
                                    if (barename.IndexOf(".loc") > 0)
                                    {
                                        barename = barename.Substring(0, barename.Length - 4);
                                    }
                                }
                                memory = "error";
                                site = "error";
                                string lower = fullname.ToLower();
                                // we can't differentiate inbuilt memory from an SD card because it's the same
                                // name CF DATA MY DOCUMENTS
                                // SD CARD DATA GARRELIO
                                const string GARRELIO = "\\garrelio\\";
                                // For the example path, memory is "My Documents", the text between
                                // the leading backslash and "\garrelio\". Site is "North", the
                                // folders between "\garrelio\" and the file name. A file directly
                                // under garrelio gets an empty site. A path without "\garrelio\"
                                // keeps "error" in both columns.
                                int sp_wolf = lower.IndexOf(GARRELIO) - 1;
                                if (sp_wolf >= 0)
                                {
                                    memory = fullname.Substring(1, sp_wolf);
                                    // For the example path, the constant starts at index 13, so
                                    // sp_wolf is 12 and memory is the 12 characters from index 1.
                                    // The constant is 10 characters long, so siteposition is 1 +
                                    // 12 + 10 = 23, and with the last backslash at 28, sitelen is
                                    // 5.
                                    int siteposition = 1 + sp_wolf + GARRELIO.Length;
                                    int sitelen = slashpos - siteposition;
                                    try
                                    {
                                        // A repeated memory name throws on Add and is ignored, so
                                        // each name is listed once.
                                        _memorypreference.Add(memory, memory);
                                    }
                                    catch
                                    {
                                    }
                                    if (sitelen > 0)
                                    {
                                        site = fullname.Substring(siteposition, sitelen);
                                    }
                                    else
                                    {
                                        site = "";
                                    }
                                }
                                // The size is in bytes. 100 or less shows Empty, a negative size
                                // shows Logging, and anything else shows 1 + size / 1025 KB with
                                // integer division, so 2048 bytes gives 1 + 1 = 2 KB. DoSelect
                                // depends on the words Empty and Logging.
                                sizegoo = "Empty";
                                if (size > 100)
                                {
                                    sizegoo = ((1 + (size / 1025)).ToString() + " KB");
                                }
                                if (size < 0)
                                {
                                    sizegoo = "Logging";
                                }
                                // The device gives only a date, so every row gets noon of that
                                // day. A month or day out of range throws out of the whole
                                // Connect, as a non-numeric field does.
                                date = new DateTime(year, month, day, 12, 0, 0);
                                items[0] = date;
                                items[1] = barename;
                                items[2] = sizegoo;
                                items[3] = site;
                                items[4] = memory;
                                _remotefiles.Rows.Add(items);

                                // add site name to a list
                                try
                                {
                                    // The first memory seen for a site wins; the ContainsKey check
                                    // keeps later duplicates out.
                                    if (_remotesitenames.ContainsKey(site) == false)
                                    {
                                        _remotesitenames.Add(site, memory);
                                    }
                                }
                                catch
                                {
                                }
                            }
                        }
                    }
                    else
                    {
                        success = false;
                    }
                }

                // XM USB PROTOCOL
                if (_transferprotocol == TransferProtocol.XMUSB)
                {
                    // For XMUSB, every file under the LoggerData folder is gathered recursively,
                    // and finding any file at all counts as a successful connect.
                    List<System.IO.FileInfo> myfiles = new List<System.IO.FileInfo>();         
                    RecurseForFileInfo(ref myfiles,_xmfolder);
                    foreach (System.IO.FileInfo ffile in myfiles)
                    {
                        success = true;
                        // Only .lcz files, in any letter case, become rows. The .LJH sidecar files
                        // are read only for their dates.
                        if (ffile.Extension.ToUpper().CompareTo(".LCZ") == 0)
                        {
                            object[] items = new object[5];
                            // the folder below the logger folder is the memory
                            string memory = DirectoryRelated.SubtractPath(DirectoryRelated.GetPath(ffile.FullName),_xmfolder);

                            // keep name in loc format but remove the lcz extension
                            string barename = DirectoryRelated.GetLocationName(ffile.FullName);

                            // see if theres a hegit file
                            string hegitfilename = DirectoryRelated.RemoveExt(ffile.FullName) + ".LJH";
                            // The date comes from the createTime field of the sidecar .LJH JSON
                            // file with the same base name. A missing or unreadable sidecar leaves
                            // 1 January 1989, which OwnerDrawCell shows as N/A because it is
                            // before 1990.
                            DateTime filedatetime = new DateTime(1989, 1, 1);
                            if (System.IO.File.Exists(hegitfilename))
                            {
                                try
                                {
                                    filedatetime = DateTime.Parse(Newtonsoft.Json.Linq.JObject.Parse(FileRelated.ReadAllTextFromFile(hegitfilename))["createTime"].ToString());
                                }
                                catch
                                {
                                    filedatetime = new DateTime(1989, 1, 1);
                                }
                            }

                            string size = "Empty";
                            // Over 100 bytes shows 1 + length / 1024 KB, and over 1,000,000 bytes
                            // shows 1 + length / 1,024,000 MB, both with integer division. So
                            // 5,000 bytes gives 1 + 4 = 5 KB, and 2,500,000 bytes gives 1 + 2 = 3
                            // MB.
                            if (ffile.Length > 100)
                            {
                                size = ((1 + (ffile.Length / 1024)).ToString() + " KB");
                            }
                            if (ffile.Length > 1000000)
                            {
                                size = ((1 + (ffile.Length / 1024000)).ToString() + " MB");
                            }
                            
                            items[0] = filedatetime;
                            items[1] = barename;
                            items[2] = size;
                            // For XMUSB the Site column holds the file's folder relative to
                            // LoggerData and the Memory column holds XM, so DoSelect and the
                            // duplicate dialog treat that folder as the site.
                            items[3] = memory;
                            items[4] = "XM";
                            
                            _remotefiles.Rows.Add(items);

                            // add site name to a list
                            try
                            {
                                if (_remotesitenames.ContainsKey(memory) == false)
                                {
                                    _remotesitenames.Add(memory, "XM");
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                } // XM USB PROTOCOL

                // common code for all connection types
                if (success)       
                {
                    c1FlexGrid1.DataSource = _remotefiles;
                    c1FlexGrid1.Visible = true;
                    labelStatus.Text = "Connected.";
                    labelStatus.ForeColor = Color.Green;
                    // A status text saved by Reconnect replaces Connected. once and is then
                    // cleared, so later connects show Connected. again.
                    if (_savelabel.Length > 0)
                    {
                        labelStatus.Text = _savelabel;
                    }
                    _savelabel = "";
                    // The drop-down gets every memory name in hashtable order. Index 0 is picked
                    // unless a name contains cf card in any letter case; then the last such name
                    // is picked. Setting SelectedIndex raises SelectedIndexChanged, which copies
                    // the picked name into _memoryselected. With no names, setting SelectedIndex
                    // to 0 throws, the catch swallows it, and the drop-down and its label are
                    // hidden.
                    comboBoxMemoryList.Items.Clear();
                    try
                    {
                        int indextopick = 0;
                        System.Collections.IDictionaryEnumerator mem = _memorypreference.GetEnumerator();
                        while (mem.MoveNext())
                        {
                            string memname = mem.Key.ToString();
                            int index = comboBoxMemoryList.Items.Add(memname);
                            _memoryselected = memname;
                            if (memname.ToLower().Contains("cf card"))
                            {
                                indextopick = index;   // CF card is the pick
                            }
                        }
                        comboBoxMemoryList.SelectedIndex = indextopick;
                    }
                    catch
                    {
                    }
                    if (comboBoxMemoryList.Items.Count <= 0)
                    {
                        comboBoxMemoryList.Visible = false;
                        labelCreateIn.Visible = false;
                    }
                    EnableButtons();
                    // Clears the selection and sorts by the date column, newest first.
                    c1FlexGrid1.Select(-1, -1);
                    c1FlexGrid1.Sort(SortFlags.Descending,0);
                    _connected = true;
                }
                else
                {
                    // Failure leaves the buttons disabled and _connected false; the log entry
                    // carries empty text.
                    labelStatus.Text = "Failed to connect. Is your device attached and turned on?";
                    labelStatus.ForeColor = Color.Red;
                    string devconn = "";

                    _logger.Add(devconn, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected, "Transfer:Connect");
                }
            }
            catch (DllNotFoundException de)
            {
                // The bridge DLL could not be loaded, so the user is told to reinstall, and
                // nothing is listed.
                _logger.Add("Missing DLL RENTALIXTransfer", de, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected, "Transfer:Connect");
                labelStatus.Text = "The Transfer component is not installed on your system. Please Re-Install GarreLio PC.";
                labelStatus.ForeColor = Color.Red;
            }
            catch (System.Exception ex)
            {
                _logger.Add("Unable to retrieve data from device.",ex,com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected,"Transfer:Connect");
                labelStatus.Text = "Unable to retrieve data from device.";
                labelStatus.ForeColor = Color.Red;
            }
        }

        /// <summary>
        /// Works depth-first: every subfolder is searched before the folder's own files are added.
        /// An exception in one folder abandons the rest of that folder, but files already gathered,
        /// and folders handled in their own calls, are kept.
        /// </summary>
        protected static void RecurseForFileInfo(ref System.Collections.Generic.List<System.IO.FileInfo> files, string startpath)
        {
            try
            {
                foreach (string s in System.IO.Directory.GetDirectories(startpath))
                {
                    RecurseForFileInfo(ref files, s);
                }
                string[] ss = System.IO.Directory.GetFiles(startpath);
                foreach (string s in ss)
                {
                    System.IO.FileInfo file = new System.IO.FileInfo(s);
                    files.Add(file);
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Keeps the current status text so that Connect shows it instead of Connected. It is used
        /// after setting the destination, delete, clear and create, so the result message survives
        /// the reload.
        /// </summary>
        private void Reconnect()
        {
            _savelabel = labelStatus.Text;
            Connect();
        }

		/// <summary>
		/// Enables the controls of both panels whatever the mode, since the hidden panel's controls
		/// cannot be reached anyway. It is called when a Get, Delete or Create step ends and when
		/// Connect succeeds.
		/// </summary>
		private void EnableButtons()
		{
            c1FlexGrid1.Enabled = true;
            buttonOpen.Enabled = true;
            buttonTransfer.Enabled = true;
            buttonSetDest.Enabled = true;
            radioButtonOverwriteAuto.Enabled = true;
            radioButtonOverwriteSkip.Enabled = true;
            radioButtonOverwritePrompt.Enabled = true;
            this.buttonDelete.Enabled = true;
            this.c1FlexGridCreateSites.Enabled = true;
            this.buttonClean.Enabled = true;
            this.buttonUpload.Enabled = true;
            labelSelectCount.Enabled = true;
            buttonCopySiteStructure.Enabled = true;
		}

		/// <summary>
		/// Counterpart of EnableButtons. The constructor and each Start method call it, so no
		/// second operation can begin while a step is pending.
		/// </summary>
		private void DisableButtons()
		{
			labelSelectCount.Enabled = false;
			c1FlexGrid1.Enabled = false;
			buttonOpen.Enabled = false;
			buttonTransfer.Enabled = false;
			buttonSetDest.Enabled = false;
			radioButtonOverwriteAuto.Enabled = false;
			radioButtonOverwriteSkip.Enabled = false;
			radioButtonOverwritePrompt.Enabled = false;
			this.buttonDelete.Enabled = false;
			this.c1FlexGridCreateSites.Enabled = false;
			this.buttonClean.Enabled = false;
			this.buttonUpload.Enabled = false;
			buttonCopySiteStructure.Enabled = false;
		}

        /// <summary>
        /// Delete goes through DoSelect in Delete mode, which queues Empty and Logging rows too.
        /// The confirmation defaults to No and quotes the number of queued entries.
        /// </summary>
        private void buttonDelete_Click(object sender, System.EventArgs e)
        {
            _mode = TransferMode.Delete;
            if (DoSelect())
            {
                int count = _remotesearchpaths.Count;
                if (count <= 0)
                {
                    return;
                }
                DialogResult result = MessageBox.Show(this, "Are you sure you want to DELETE " + count.ToString() + " files from your PrineRex Datalogger?", "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
                if (DialogResult.Yes == result)
                {
                    StartDeleteFiles();
                }
            }
        }

		/// <summary>
		/// Checks the editor text when a cell edit ends. The Location column (1) also forbids / and
		/// the directory separator, while the Site column allows them, so a site can name nested
		/// folders such as A\B. Any forbidden character shows the list of characters and cancels
		/// the edit.
		/// </summary>
		private void c1FlexGridCreateSites_ValidateEdit(object sender, C1.Win.C1FlexGrid.ValidateEditEventArgs e)
		{
			string val = c1FlexGridCreateSites.Editor.Text;
			char[] badchar;
			string why = "";
			if(e.Col == 1)
			{
				badchar = new char[]{'|','!','&','*','.','?','<','>','/',System.IO.Path.DirectorySeparatorChar,':','"'};
				why = "Location name";
			}
			else
			{
				badchar = new char[]{'|','!','&','*','.','?','<','>',':','"'};
				why = "Site name";
			}
			if(-1 != val.LastIndexOfAny(badchar))
			{
				string chars = "";
				foreach(char ch in badchar)
				{
					chars += ch.ToString();
					chars += " ";
				}
				MessageBox.Show(why + " can not contain " + chars,"Error",MessageBoxButtons.OK,MessageBoxIcon.Exclamation);
				e.Cancel = true;
			}
		}

		/// <summary>
		/// Builds one remote .loc path per grid row that has a location name, starting after row 0,
		/// the header; a row with only a site is ignored. The site gets a trailing backslash if it
		/// lacks one. The Create step is scheduled only when at least one path was built, and an
		/// exception is logged and shown in the status line.
		/// </summary>
		private void buttonUpload_Click(object sender, System.EventArgs e)
		{
			int errcount = 0;
			try
			{
				int count = c1FlexGridCreateSites.Rows.Count;
				// device memory type
				string mem = "\\" + _memoryselected + "\\";
				_createlocations = new ArrayList();
				for(int i = 1; i < count;i++)
				{
					string site = (string)c1FlexGridCreateSites.Rows[i][0];
					string loc = (string)c1FlexGridCreateSites.Rows[i][1];
					if(site == null)site ="";
					if(loc == null)loc ="";
					site = site.Trim();
					loc = loc.Trim();
					if(loc.Length > 0)
					{
						string sitepath = "";
						if(site.Length > 0)
						{
							if(site.EndsWith("\\")==false)
							{
								site += "\\";
							}
							// E.g. memory "CF Card", site "North", location "L1" gives "\CF
							// Card\garrelio\North\L1.loc".
							sitepath = mem + "garrelio\\" + site + loc + ".loc";
						}
						else
						{
							sitepath = mem + "garrelio\\" + loc  +".loc";
						}
						_createlocations.Add(sitepath);
					}
				}
				if(_createlocations.Count > 0)
				{
					StartCreateFiles();
				}
			}
			catch(System.Exception ex)
			{
				_logger.Add("Error creating sites and locations",ex,com.PrineRex.Utilities.ErrorLogger.ErrorType.Unexpected,"CreateSites");
				errcount++;
			}
			if(errcount > 0)
			{
				labelStatus.Text = "Error creating sites and locations on device.";
				labelStatus.ForeColor = Color.Red;
			}
		}

        /// <summary>
        /// A blank item falls back to the default memory name. Any exception, such as no selected
        /// item, leaves the previous value in place.
        /// </summary>
        private void comboBoxMemoryList_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            try
            {
                _memoryselected = comboBoxMemoryList.SelectedItem.ToString();
                _memoryselected = _memoryselected.Trim();
                if (_memoryselected.Length == 0)
                {
                    _memoryselected = "my documents";
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// The XM drive cannot be cleared, so that case only shows a notice. Otherwise DoSelect
        /// runs in Clean mode, which skips Empty and Logging rows, and the confirmation defaults to
        /// No.
        /// </summary>
        private void buttonClean_Click(object sender, System.EventArgs e)
        {
            if (_transferprotocol == TransferProtocol.XMUSB)
            {
                MessageBox.Show(this, "Cleaning remote files on the AdvancedSenseXM meter is not supported in this version.", "Delete", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1);
            }
            else
            {
                _mode = TransferMode.Clean;
                if (DoSelect())
                {
                    int count = _remotesearchpaths.Count;
                    if (count <= 0)
                    {
                        return;
                    }
                    DialogResult result = MessageBox.Show(this, "Are you sure you want to CLEAR " + count.ToString() + " files? Clearing will delete the data but leave the file structure on the PrineRex Datalogger.", "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
                    if (DialogResult.Yes == result)
                    {
                        StartDeleteFiles();
                    }
                }
            }
        }

		/// <summary>
		/// Starting the editor on every cell entry lets the user type straight into the create
		/// grid.
		/// </summary>
		private void c1FlexGridCreateSites_EnterCell(object sender, System.EventArgs e)
		{
			c1FlexGridCreateSites.StartEditing();
		}

		private void labelStatus_DoubleClick(object sender, System.EventArgs e)
		{
			DoViewLog();
		}

		/// <summary>
		/// Process.Start with a file path hands the file to the shell, which opens the log with the
		/// program associated with its type. Any failure shows a short message.
		/// </summary>
		private void DoViewLog()
		{
            try
            {
                System.Diagnostics.Process.Start(_transferlogfile);
            }
            catch
            {
                MessageBox.Show("Unable to locate log file.");
            }
		}

		/// <summary>
		/// Counts the rows in the current selection, and any negative row index means nothing is
		/// selected; rows 3 to 7 give 5 files selected. The text is green for a non-empty selection
		/// and red otherwise, and the destination preview is refreshed afterwards.
		/// </summary>
		private void c1FlexGrid1_SelChange(object sender, System.EventArgs e)
		{
			// selection of the flexgrid containing all the stuff
			int count = Math.Abs(c1FlexGrid1.Selection.TopRow - c1FlexGrid1.Selection.BottomRow) + 1;
			if(c1FlexGrid1.Selection.TopRow < 0 || c1FlexGrid1.Selection.BottomRow < 0)
			{
				count = 0;
			}
			string text = ""+count.ToString() + " files selected.";
			if(count == 0)
			{
				text = "No files are selected.";
			}
			if(count == 1)
			{
				text = "1 file selected.";
			}
			labelSelectCount.Text = text;

			if(count > 0)
			{
				labelSelectCount.ForeColor = Color.Green;
			}
			else
			{
				labelSelectCount.ForeColor = Color.Red;
			}
            UpdateTheDestination();
		}

		private void duplicateSiteToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			DoDupSiteStruct();
		}

		/// <summary>
		/// Empties the create grid, then asks the duplicate dialog for an existing site and a new
		/// site name. It copies every location of the old site, matched trimmed and
		/// case-insensitively against the Site column, into the grid under the new name. Filling
		/// stops before row MAXUPLOADROWS, so at most 249 locations are copied. Before any Connect
		/// has run, _remotesitenames is null and the error message is shown.
		/// </summary>
		private void DoDupSiteStruct()
		{
			try
			{
                int count;
				count = c1FlexGridCreateSites.Rows.Count;
				for(int i = 1; i < count;i++)
				{
					this.c1FlexGridCreateSites.Rows[i][0] = "";
					this.c1FlexGridCreateSites.Rows[i][1] = "";
				}

                string[] names = new String[_remotesitenames.Keys.Count];
                _remotesitenames.Keys.CopyTo(names, 0);
                DuplicateSiteForm form = new DuplicateSiteForm(names);
                if (DialogResult.OK == form.ShowDialog())
                {
                    string site = form.OldSite.ToLower().Trim();
                    string newsite = form.NewSite;
                    int dest = 1;
                    for (int i = 0; i < _remotefiles.Rows.Count; i++)
                    {
                        string name = (string)_remotefiles.Rows[i][1];
                        string sitename = ((string)_remotefiles.Rows[i][3]).Trim().ToLower();
                        if (sitename.CompareTo(site) == 0)
                        {
                            this.c1FlexGridCreateSites[dest, 0] = newsite;
                            this.c1FlexGridCreateSites[dest, 1] = name;
                            dest++;
                            if (dest >= MAXUPLOADROWS)
                            {
                                break;
                            }
                        }
                    }
                }
			}
			catch
			{
				MessageBox.Show("Unable to duplicate site information. An unknown error has occured.","Error", MessageBoxButtons.OK,MessageBoxIcon.Stop);
			}
		}

		private void buttonCopySiteStructure_Click(object sender, System.EventArgs e)
		{
			DoDupSiteStruct();
		}

		/// <summary>
		/// Closing the upload box asks for confirmation only if some data row still has text. Yes
		/// closes the box; No and Cancel keep it open.
		/// </summary>
		private void buttonCloseUpload_Click(object sender, System.EventArgs e)
		{
			bool entries = false;
            try
            {
                int rowcount = c1FlexGridCreateSites.Rows.Count;
                for (int i = 1; i < rowcount; i++)
                {
                    if (c1FlexGridCreateSites.Rows[i][0].ToString().Length > 0 ||
                        c1FlexGridCreateSites.Rows[i][1].ToString().Length > 0)
                    {
                        entries = true;
                        break;
                    }
                }
            }
            catch
            {
            }
			if(entries)
			{
				if(DialogResult.Yes == MessageBox.Show("You have not uploaded the sites and locations you have created to your PrineRex Datalogger. Would you like to quit without uploading?","Files not Uploaded",MessageBoxButtons.YesNoCancel))
				{
					this.DialogResult = DialogResult.Cancel;
				}
			}
			else
			{
				this.DialogResult = DialogResult.Cancel;

			}
		}


		private bool TestConnect()
		{
			return _connected;
		}

		private string GetErrorText()
		{
			return _errormessage;
		}

		/// <summary>
		/// One-shot: the timer disables itself before setting DialogResult, which closes the modal
		/// dialog with OK.
		/// </summary>
		private void timerDoOpen_Tick(object sender, System.EventArgs e)
		{
			timerDoOpen.Enabled = false;
			this.DialogResult = DialogResult.OK;
		}

        /// <summary>
        /// A path already known keeps its position, and a new one goes to the front, so the list is
        /// newest first.
        /// </summary>
        private void AddToRecentTransfers(string f)
        {
            if (_recenttransfers_hash.Contains(f) == false)
            {
                _recenttransfers_hash.Add(f, f);
                _recenttransfers_list.Insert(0, f);
            }
        }

        /// <summary>
        /// Writes at most the first ten paths, joined by ?, a character that cannot occur in
        /// Windows file names. Two paths a and b give a?b, and an empty list writes an empty
        /// string.
        /// </summary>
        private void SaveRecentTransfers()
        {
            string fin = "";
            int count = _recenttransfers_list.Count;
            for (int i = 0; i < count && i < 10; i++)
            {
                if (fin.Length > 0)
                {
                    fin += "?";
                }
                fin += (string)_recenttransfers_list[i];
            }
            RegistryRelated.WriteRENTALIXRegistryItem("RecentTransfers", fin);
        }

        /// <summary>
        /// Rebuilds both collections from the RecentTransfers registry item. An empty value leaves
        /// them empty, and a repeated path is added once.
        /// </summary>
        private void LoadRecentTransfers()
        {
            _recenttransfers_list.Clear();
            _recenttransfers_hash.Clear();
            string s = (string)RegistryRelated.GetRENTALIXRegistryItem("RecentTransfers", "");
            if (s.Length > 0)
            {
                char[] seps = new char[] { '?' };
                string[] recs = s.Split(seps);
                foreach (string f in recs)
                {
                    AddToRecentTransfers(f);
                }
            }
        }
		/// <summary>
		/// The recent transfers dialog hands back one path, which replaces the open list. The
		/// dialog then closes with OK, so the caller opens just that file without any transfer.
		/// </summary>
		private void linkLabel1_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			RecentTransfers box = new RecentTransfers();
			if(DialogResult.OK == box.ShowDialog())
			{
                _selectedlocalfiles = new ArrayList();
                _selectedlocalfiles.Add(box.TheSelection);
                this.DialogResult = DialogResult.OK;
			}
		}

        /// <summary>
        /// Shows where the top selected row would go: root, site and name with the protocol's
        /// extension, without the datestamp. Doubled backslashes are collapsed, so root C:\Data
        /// with an empty site gives C:\Data\\L1.loc, shown as C:\Data\L1.loc. Any exception leaves
        /// the label unchanged.
        /// </summary>
        private void UpdateTheDestination()
        {
            try
            {
                CellRange selection = c1FlexGrid1.Selection;
                if (selection.TopRow < 0)
                {
                    return;
                }
                int rowcount = selection.BottomRow - selection.TopRow + 1;
                if (rowcount == 0)
                {
                    return;
                }
                string LocationName = (string)c1FlexGrid1.Rows[selection.TopRow][1];
                string Site = (string)c1FlexGrid1.Rows[selection.TopRow][3];
                string ext = ".loc";
                if (_transferprotocol == TransferProtocol.XMUSB)
                {
                    ext = ".lcz";
                }
                string showwww = "Transfer to : " + _destinationroot + "\\" + Site + "\\" + LocationName + ext;
                labelWhereItGoes.Text = showwww.Replace("\\\\", "\\");
            }
            catch
            {
            }
        }

        /// <summary>
        /// Not being connected takes precedence over the box type, so the no-connection help shows
        /// even in an upload box.
        /// </summary>
        private void buttonHelp_Click(object sender, System.EventArgs e)
        {
            string helpfile = "";
            if (_connected == false)
            {
                helpfile = "help_noconnect.rtf";
            }
            else if (_isuploadbox)
            {
                helpfile = "help_upload.rtf";
            }
            else
            {
                helpfile = "help_transfer.rtf";
            }

            if (helpfile.Length > 0)
            {
                Assistant box = new Assistant(helpfile);
                box.ShowDialog();
            }
            else
            {
                MessageBox.Show("Help file not available.");
            }
        }

		/// <summary>
		/// Imports site and location names from a CSV with no header into the create grid after a
		/// Yes confirmation, clearing the grid first. The first non-empty line sets the layout:
		/// numcommas counts its non-empty fields, and a count of exactly 1 makes every whole
		/// trimmed line a location with no site. Otherwise the last field is the location, and
		/// every earlier field is cleaned, trimmed and followed by a backslash to build the site.
		/// </summary>
		private void linkLabelImportCSV_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			try
			{
				if(DialogResult.Yes != MessageBox.Show("To import site and location names you must have a CSV text file with NO HEADERS. The RIGHT-MOST Column is the LOCATION NAME, all columns preceeding the column are concatanated into a SITE NAME.\n\nContinue with import?","IMPORT",MessageBoxButtons.YesNoCancel,MessageBoxIcon.Information,MessageBoxDefaultButton.Button3))
				{
					return;
				}
				string foldername = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
				OpenFileDialog dlg = new OpenFileDialog();
				dlg.Filter = "CSV File (*.csv)|*.csv|Text File (*.txt)|*.txt";
				dlg.FilterIndex = 0;
				dlg.InitialDirectory = foldername;
				if(dlg.ShowDialog() != DialogResult.OK)
				{
					return;
				}
				
				// clear out what's there...
				int rows = c1FlexGridCreateSites.Rows.Count;
				for(int i = 1; i < rows; i++)
				{
					this.c1FlexGridCreateSites.Rows[i][0] = "";
					this.c1FlexGridCreateSites.Rows[i][1] = "";
				}

				// get file
				string[] lines = FileRelated.ReadTextFile(dlg.FileName);
				// A null or empty result ends the import after the grid has already been cleared.
				if(lines == null || lines.Length == 0)
				{
					MessageBox.Show("There is no data to import.","Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
					return;
				}
				// parse the number of columns we were given
				int numcommas = 0;
                // Finds the first line with any text to count the columns; only completely empty
                // lines are passed over here.
                rows = 0;
                while (rows < lines.Length && lines[rows].Length == 0)
                {
                    rows++;
                }
                if (rows >= lines.Length)
                {
                    MessageBox.Show("There is no data to import.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    return;
                }
                string[] cols = lines[rows].Split(new char[] { ',' });
                if (cols == null || cols.Length == 0)
                {
                    MessageBox.Show("There is no data to import.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    return;
                }
                else
                {
                    numcommas = 0;
                    for (int i = 0; i < cols.Length; i++)
                    {
                        if (cols[i].Length > 0)
                        {
                            numcommas++;
                        }
                    }
                }
                // now do all the lines!
                int c1row = 1;
                string lastsitename = "";   // lazy users don't want to type these in...
                int errcount = 0;
                for (int i = 0; i < lines.Length; i++)
                {
                    bool hasdatainsite = false;
                    string sitename = "";
                    string locname = "";
                    string line = lines[i].Trim();
                    try
                    {
                        if (line.Length > 0)
                        {
                            sitename = "";
                            // null spec
                                if (numcommas == 1)
                                {
                                    // In the single-column layout the trimmed line is used as the
                                    // location as it stands, without the extension removal and
                                    // name cleaning applied to multi-column lines.
                                    locname = line;
                                }
                                else
                                {
                                    cols = line.Split(new char[] { ',' });
                                    int colcount = cols.Length;
                                    // make the site name
                                    for (int j = 0; j < colcount - 1; j++)
                                    {
                                        string sub = cols[j];
                                        // parse out the ? marks those are not allowed
                                        sub = StringRelated.MakeSafeName(sub).Trim();
                                        if (sub.Length > 0)
                                        {
                                            hasdatainsite = true;
                                        }
                                        // Every earlier field adds a folder level and a backslash,
                                        // even an empty field. When MakeSafeName leaves them
                                        // unchanged, North,Floor2,L1 gives site North\Floor2\ and
                                        // location L1.
                                        sitename = sitename + sub + "\\";
                                    }
                                    locname = cols[colcount - 1];
                                    // parse out the .hw3 extension used for Immediate hegit locations
                                    if (locname.Contains("."))
                                    {
                                        // RemoveExt drops the extension before the name is
                                        // cleaned.
                                        locname = DirectoryRelated.RemoveExt(locname);
                                    }
                                    locname = StringRelated.MakeSafeName(locname);
                                }
                                if (locname.Length > 0)
                                {
                                    // A line whose site fields are all blank reuses the previous
                                    // line's site, so ,,L2 after North,Floor2,L1 also goes under
                                    // North\Floor2\.
                                    if (hasdatainsite)
                                    {
                                        this.c1FlexGridCreateSites[c1row, 0] = sitename;
                                        lastsitename = sitename;
                                    }
                                    else
                                    {
                                        this.c1FlexGridCreateSites[c1row, 0] = lastsitename;
                                    }
                                    this.c1FlexGridCreateSites[c1row, 1] = locname;
                                    c1row++;
                                    // Stops once 249 data rows are filled, which leaves c1row at
                                    // MAXUPLOADROWS; the truncation warning below checks that same
                                    // value.
                                    if (c1row >= MAXUPLOADROWS)
                                    {
                                        break;
                                    }
                                }
                        }
                    }
                    catch (System.Exception ex2)
                    {
                        // A failing line is counted and skipped, and c1row is not advanced for it.
                        errcount++;
                    }
                }// for each line
                if (errcount > 0)
                {
                    MessageBox.Show("Errors were detected. Data rows with errors were skipped.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
                if (c1row >= MAXUPLOADROWS)
                {
                    MessageBox.Show("The maximum number of items was imported, the remaining data was truncated.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
			}
			catch
			{
				MessageBox.Show("Unable to import site/loc information. An unknown error has occured.","Error", MessageBoxButtons.OK,MessageBoxIcon.Stop);
			}
		}

		private void TransferForm_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
		
			}

        private void linkLabelHelp_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
        {
            Assistant box = new Assistant("help_upload.rtf");
            box.ShowDialog();
        }

        /// <summary>
        /// Any cell whose text parses as a date earlier than 1 January 1990 is drawn as N/A. This
        /// covers the 1989 fallback date that Connect gives XM files without a readable sidecar.
        /// The cell is then drawn normally with the possibly changed text.
        /// </summary>
        private void c1FlexGrid1_OwnerDrawCell(object sender, C1.Win.C1FlexGrid.OwnerDrawCellEventArgs e)
        {
            try
            {
                // show n/a for date time if it's invalid
                DateTime mydt;
                if (DateTime.TryParse(e.Text, out mydt))
                {
                    DateTime invaliddate = new DateTime(1990, 1, 1);
                    if (mydt < invaliddate)
                    {
                        e.Text = "N/A";
                    }
                }
            }
            catch
            {
            }
            e.DrawCell();
        }
	}
}
