/*
 * Runs the Windows Forms designer where a report template, held in a ReportFile, is built as an
 * ordered list of elements and then turned into a document. The list box mirrors ReportFile.Names:
 * add, delete and move actions change the ReportFile first and then rebuild or refresh the list,
 * and selecting an entry shows its headline and description in panelGeneral. A headline typed into
 * the text box stays there until UpdateEdit writes it back through GeneralToReport, keyed by
 * _lastselectedindex, so selection changes, moves and deletes call UpdateEdit first. Generation
 * goes through a one-shot timer into DoGenerate, which gathers the output name, data source,
 * company, client and text choices in a chain of dialogs before a Generator dialog builds the
 * document and the form closes. _modified records unsaved changes, and CheckSave offers to save
 * before the template is replaced or the form closes.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

using com.PrineRex.Utilities;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Graph;

namespace com.PrineRex.Reports

{
	public class ReportDesigner : System.Windows.Forms.Form
	{
		/// <summary>
		/// Set by every add, move, delete and in-place edit, and cleared on new, open, save and
		/// generation; CheckSave prompts only while it is true.
		/// </summary>
		private bool _modified;
		/// <summary>
		/// Passed unchanged to DataSourceSelector in DoWizard.
		/// </summary>
		private string _openlocation;
		/// <summary>
		/// Passed to the location wizard and the Generator.
		/// </summary>
		private LicenseType _licensemode;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.MainMenu mainMenu1;
		private System.Windows.Forms.MenuItem menuFile;
		private System.Windows.Forms.MenuItem menuItemFileOpen;
		private System.Windows.Forms.ListBox listBoxReportItems;
		private System.Windows.Forms.Button buttonDel;
		private System.Windows.Forms.ImageList imageList;
		private System.Windows.Forms.Button buttonUp;

		private System.Windows.Forms.MenuItem menuReport;
		private System.Windows.Forms.MenuItem menuItemReportGenerate;

		private System.Windows.Forms.Button buttonDown;
		private System.Windows.Forms.MenuItem menuItemFileExit;
		private System.Windows.Forms.MenuItem menuItem1;
		private System.Windows.Forms.MenuItem menuAdd;
		private System.Windows.Forms.MenuItem menuItemFilePageSetup;
		private System.Windows.Forms.MenuItem menuItemAddText;
		private System.Windows.Forms.MenuItem menuItemAddLocation;
		private System.Windows.Forms.MenuItem menuItemAddSite;
		private System.Windows.Forms.MenuItem menuItemFileNew;
		private System.Windows.Forms.MenuItem menuItemFileSaveTemplate;
		private System.Windows.Forms.ImageList imageListToolBars;
		private com.PrineRex.Utilities.ErrorLogger _logger;
		private System.Windows.Forms.TextBox generalHeadline;
		private System.Windows.Forms.Panel panelGeneral;
		private System.Windows.Forms.MenuItem menuItemAddEquip;
		private System.Windows.Forms.MenuItem menuItem2;
		private System.Windows.Forms.MenuItem menuItemHelpAbout;
		private System.Windows.Forms.Timer timerStartGeneration;
		private System.Windows.Forms.MenuItem menuItemAddPageBreak;
		private System.Windows.Forms.MenuItem menuItemAddParam;
		private System.Windows.Forms.MenuItem menuItemAddCalInfo;
		private System.Windows.Forms.MenuItem menuItemAddOutdoorAir;
		private System.Windows.Forms.MenuItem menuItem3;
		private System.Windows.Forms.LinkLabel linkLabelAssist;
		private System.Windows.Forms.ImageList imageListMainMenuToolBar;
		private System.Windows.Forms.ToolBar toolBarMainMenu;
		private System.Windows.Forms.ToolBarButton toolBarButtonNew;
		private System.Windows.Forms.ToolBarButton toolBarButtonOpen;
		private System.Windows.Forms.ToolBarButton toolBarButtonSep1;
		private System.Windows.Forms.ToolBarButton toolBarButtonGenerateReport;
		private System.Windows.Forms.MenuItem menuItem4;
		private System.Windows.Forms.MenuItem menuItemHelpAdd;
		private System.Windows.Forms.LinkLabel linkLabelAssistAddElements;
		private System.Windows.Forms.Label labelHeadline;
		private com.PrineRex.Reports.ReportFile _reportfile;
		private System.Windows.Forms.MenuItem _menuItemDelete = new MenuItem();
		private System.Windows.Forms.MenuItem _menuItemMoveUp = new MenuItem();
		private System.Windows.Forms.MenuItem _menuItemMoveDown = new MenuItem();
		private System.Windows.Forms.ContextMenu _contextmenu = new ContextMenu();
		private System.Windows.Forms.MenuItem menuAddCompanyInfo;
		private System.Windows.Forms.MenuItem menuAddSiteInfo;
		private System.Windows.Forms.MenuItem menuItemSupport;

		/// <summary>
		/// Blank hides the detail panel entirely; General shows the headline box and description
		/// for the selected element.
		/// </summary>
		private enum Panels
		{
			General,
			Blank
		}

		/// <summary>
		/// The last four names are aliases that share the values of the first four, so a check such
		/// as startmode == StartMode.New also matches InputExpert and InputUser.
		/// </summary>
		public enum StartMode
		{ 
			Modify,
			Generate,
			New,OpenGenerate,
			// names the main program starts the designer with
			InputExpert = New, InputUser = New, Template = Modify, Existing = OpenGenerate
		}


		/// <summary>
		/// Used only as the fallback value when DoOpen reads the template directory from the
		/// registry.
		/// </summary>
		private string _defaultreportpath = "";
		/// <summary>
		/// Index of the element whose headline is showing in the text box, or -1 when no pending
		/// edit exists; UpdateEdit writes back only when this is 0 or more.
		/// </summary>
		private int _lastselectedindex = -1;
		/// <summary>
		/// Guards DoGenerate against being entered again while its dialogs are open.
		/// </summary>
		private bool _ingenerator = false;
		/// <summary>
		/// Set while moves change SelectedIndex in code, so the selection handler does not commit
		/// or reload edits in the middle of a move.
		/// </summary>
		private bool _suspendupdate = false;
		private System.Windows.Forms.MenuItem menuItemSettingsAdvanced;
		private System.Windows.Forms.Button buttonEditGeneralItem;
		private System.Windows.Forms.MenuItem menuItemAddAutoAlarms;
		private System.Windows.Forms.Timer timerCloseARG;
		private System.Windows.Forms.MenuItem menuItemSettingsSetupReport;
		private System.Windows.Forms.RichTextBox richTextGeneral;
		private MenuItem menuItemGuidedTemplateWizard;
		private MenuItem menuItemADDLeed;
		private MenuItem menuItemWELLBldg;
		private MenuItem menuItemOnePageSummary;


		public ReportDesigner(com.PrineRex.Utilities.ErrorLogger logger,string openlocation,LicenseType lic, StartMode startmode,string startfile)
		{
			// DoNew, called below, swaps in another ReportFile, so the template loaded later in
			// this constructor goes into that later instance.
			_reportfile = new ReportFile(logger);
			_reportfile.QuickReportMode = false;
			_logger = logger;
			_openlocation = openlocation;
			_licensemode = lic;

			//defauls report path
			_defaultreportpath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
			// Directory creation errors are swallowed; the path is still used as a default even if
			// it could not be created.
			_defaultreportpath += @"\PrineRex\Advanced Report Generator\Data\";
			try
			{
				System.IO.Directory.CreateDirectory(_defaultreportpath);
			}
			catch{}

			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);

			//set up listbox context menu
			//set navigation menu
			_menuItemDelete.Text  = "Delete";
			_menuItemMoveUp.Text = "Move Up";
			_menuItemMoveDown.Text = "Move Down";

			_contextmenu.MenuItems.Add(_menuItemDelete);
			_contextmenu.MenuItems.Add(_menuItemMoveUp);
			_contextmenu.MenuItems.Add(_menuItemMoveDown);
			listBoxReportItems.ContextMenu = _contextmenu;

			_menuItemDelete.Click += new System.EventHandler(menuItemDelete_Click);
			_menuItemMoveUp.Click += new System.EventHandler(menuItemMoveUp_Click);
			_menuItemMoveDown.Click += new System.EventHandler(menuItemMoveDown_Click);

			//size panels
			Point pos = new Point(listBoxReportItems.Width+50,listBoxReportItems.Location.Y);
			Size size = new Size(this.ClientSize.Width-listBoxReportItems.Width-75,listBoxReportItems.Size.Height);
			buttonEditGeneralItem.Location = new Point(size.Width-buttonEditGeneralItem.Width-10,size.Height-buttonEditGeneralItem.Height-10);

			panelGeneral.Location = pos;
			panelGeneral.Size = size;

			EnableFeatures();
			ClearEdits();
			// _modified is still false here, so the CheckSave inside DoNew does not prompt.
			DoNew();
			menuAddSiteInfo.Visible = false;

			string titlestr = "";
			if (startmode == StartMode.Generate)
				titlestr = "Select a Report Template and press NEXT.";

			if (startmode == StartMode.Modify)
				titlestr = "Select the Report Template you wish to modify and press NEXT.";

			//try to load silently a template with the exact astartfile name
			if (startmode == StartMode.OpenGenerate)
			{
				if (!this._reportfile.Load(startfile))
				{
					// The form cannot close itself while still being constructed, so closing waits
					// for the 200 ms timer, whose tick sets DialogResult and ends the modal
					// dialog.
					this.timerCloseARG.Enabled = true;
				}
			}
				//otherwise load new/existing from a list
			else if (startmode != StartMode.New && startmode != StartMode.OpenGenerate)
			{
				ReportWiz_OpenTemplate ws = new ReportWiz_OpenTemplate(_reportfile,titlestr,_logger);
				if (DialogResult.Yes != ws.ShowDialog())
				{
					this.timerCloseARG.Enabled = true;
					return;
				}
			}

			this.Text = "ARG Report Designer: "+_reportfile.Description;

			UpdateReportList();
			ActivatePanel(Panels.Blank);
			_lastselectedindex = -1;
			listBoxReportItems.SelectedIndex = -1;
			// Generation is started last so the list and title already reflect the loaded
			// template; StartGenerator itself only arms a timer.
			if (startmode == StartMode.Generate||startmode == StartMode.OpenGenerate)
			{
				StartGenerator();
			}
		}

		/// <summary>
		/// Replaces the short designer captions of the Add menu items with longer descriptions; the
		/// WELL and one-page summary items keep their designer captions.
		/// </summary>
		private void EnableFeatures()
		{
			string s1 = "Add primary/general Site Information and notes about the building and/or client surveyed";
			string s2 = "Add/Edit detailed information about your own company";
			string s3 = "Add Text Blocks for repeated, editable inclusion in all reports";
			string s12 = "Add a table of Outdoor Air Data";
			string s7 = "Add Detailed Measurement/Parameter Info, select sensor tips to print";
			string s8 = "Add Location Detail; data, notes and graphs";
			string s9 = "Add Site Summary; location data tabulated by site and sub-site";
			string s10 = "Add Equipment List; descriptions and photos of the instruments utilized for the survey";
			string s11 = "Add Calibration Data; the factory and user cal info for each PrineRex sensor";
			string s13 = "Add a Page Break";
			string s14 = "Add a set of alarm standards to be automatically added to generated graphs";
			string s15 = "Add a LEED EQc4 Summary to all reports.";

			menuAddSiteInfo.Text = s1;
			menuAddCompanyInfo.Text = s2;
			menuItemAddText.Text = s3;
			menuItemAddOutdoorAir.Text = s12;
			menuItemAddParam.Text = s7;
			menuItemAddLocation.Text = s8;
			menuItemAddSite.Text = s9;
			menuItemAddEquip.Text = s10;
			menuItemAddCalInfo.Text = s11;
			menuItemAddPageBreak.Text = s13;
			menuItemAddAutoAlarms.Text = s14;
			menuItemADDLeed.Text = s15;			
		}
		
		/// <summary>
		/// Text recognised by RTFConverter as RTF is loaded with its formatting; anything else is
		/// shown as plain text.
		/// </summary>
		private void SetGeneralInfo(string text)
		{
			richTextGeneral.Clear();
			if (RTFConverter.IsRTF(text))
			{
				richTextGeneral.Rtf = text;
				return;
			}
			
			richTextGeneral.Text = text;
		}

		/// <summary>
		/// Passes null data, so PopulateGeneral leaves the headline box and description as they
		/// are.
		/// </summary>
		private void ClearEdits()
		{
			PopulateGeneral(null,"");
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ReportDesigner));
			this.listBoxReportItems = new System.Windows.Forms.ListBox();
			this.mainMenu1 = new System.Windows.Forms.MainMenu(this.components);
			this.menuFile = new System.Windows.Forms.MenuItem();
			this.menuItemFileNew = new System.Windows.Forms.MenuItem();
			this.menuItemGuidedTemplateWizard = new System.Windows.Forms.MenuItem();
			this.menuItemFileOpen = new System.Windows.Forms.MenuItem();
			this.menuItemFileSaveTemplate = new System.Windows.Forms.MenuItem();
			this.menuItem1 = new System.Windows.Forms.MenuItem();
			this.menuItemFileExit = new System.Windows.Forms.MenuItem();
			this.menuAdd = new System.Windows.Forms.MenuItem();
			this.menuAddCompanyInfo = new System.Windows.Forms.MenuItem();
			this.menuAddSiteInfo = new System.Windows.Forms.MenuItem();
			this.menuItemAddText = new System.Windows.Forms.MenuItem();
			this.menuItemAddOutdoorAir = new System.Windows.Forms.MenuItem();
			this.menuItemAddParam = new System.Windows.Forms.MenuItem();
			this.menuItemAddLocation = new System.Windows.Forms.MenuItem();
			this.menuItemAddSite = new System.Windows.Forms.MenuItem();
			this.menuItemAddEquip = new System.Windows.Forms.MenuItem();
			this.menuItemAddCalInfo = new System.Windows.Forms.MenuItem();
			this.menuItemAddAutoAlarms = new System.Windows.Forms.MenuItem();
			this.menuItemADDLeed = new System.Windows.Forms.MenuItem();
			this.menuItemWELLBldg = new MenuItem();
			this.menuItemAddPageBreak = new System.Windows.Forms.MenuItem();
			this.menuItem4 = new System.Windows.Forms.MenuItem();
			this.menuItemHelpAdd = new System.Windows.Forms.MenuItem();
			this.menuItem3 = new System.Windows.Forms.MenuItem();
			this.menuItemSettingsSetupReport = new System.Windows.Forms.MenuItem();
			this.menuItemFilePageSetup = new System.Windows.Forms.MenuItem();
			this.menuItemSettingsAdvanced = new System.Windows.Forms.MenuItem();
			this.menuReport = new System.Windows.Forms.MenuItem();
			this.menuItemReportGenerate = new System.Windows.Forms.MenuItem();
			this.menuItem2 = new System.Windows.Forms.MenuItem();
			this.menuItemHelpAbout = new System.Windows.Forms.MenuItem();
			this.menuItemSupport = new System.Windows.Forms.MenuItem();
			this.buttonDel = new System.Windows.Forms.Button();
			this.buttonDown = new System.Windows.Forms.Button();
			this.imageList = new System.Windows.Forms.ImageList(this.components);
			this.buttonUp = new System.Windows.Forms.Button();
			this.imageListToolBars = new System.Windows.Forms.ImageList(this.components);
			this.generalHeadline = new System.Windows.Forms.TextBox();
			this.labelHeadline = new System.Windows.Forms.Label();
			this.panelGeneral = new System.Windows.Forms.Panel();
			this.richTextGeneral = new System.Windows.Forms.RichTextBox();
			this.buttonEditGeneralItem = new System.Windows.Forms.Button();
			this.timerStartGeneration = new System.Windows.Forms.Timer(this.components);
			this.linkLabelAssist = new System.Windows.Forms.LinkLabel();
			this.imageListMainMenuToolBar = new System.Windows.Forms.ImageList(this.components);
			this.toolBarMainMenu = new System.Windows.Forms.ToolBar();
			this.toolBarButtonNew = new System.Windows.Forms.ToolBarButton();
			this.toolBarButtonOpen = new System.Windows.Forms.ToolBarButton();
			this.toolBarButtonSep1 = new System.Windows.Forms.ToolBarButton();
			this.toolBarButtonGenerateReport = new System.Windows.Forms.ToolBarButton();
			this.linkLabelAssistAddElements = new System.Windows.Forms.LinkLabel();
			this.timerCloseARG = new System.Windows.Forms.Timer(this.components);
			this.menuItemOnePageSummary = new MenuItem();
			this.panelGeneral.SuspendLayout();
			this.SuspendLayout();
			// 
			// listBoxReportItems
			// 
			this.listBoxReportItems.ItemHeight = 16;
			this.listBoxReportItems.Location = new System.Drawing.Point(12, 58);
			this.listBoxReportItems.Name = "listBoxReportItems";
			this.listBoxReportItems.Size = new System.Drawing.Size(329, 372);
			this.listBoxReportItems.TabIndex = 1;
			this.listBoxReportItems.SelectedIndexChanged += new System.EventHandler(this.listBoxReportItems_SelectedIndexChanged);
			// 
			// mainMenu1
			// 
			this.mainMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					  this.menuFile,
																					  this.menuAdd,
																					  this.menuItem3,
																					  this.menuReport,
																					  this.menuItem2});
			// 
			// menuFile
			// 
			this.menuFile.Index = 0;
			this.menuFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					 this.menuItemFileNew,
																					 this.menuItemGuidedTemplateWizard,
																					 this.menuItemFileOpen,
																					 this.menuItemFileSaveTemplate,
																					 this.menuItem1,
																					 this.menuItemFileExit});
			this.menuFile.Text = "&File";
			// 
			// menuItemFileNew
			// 
			this.menuItemFileNew.Index = 0;
			this.menuItemFileNew.Text = "&New";
			this.menuItemFileNew.Click += new System.EventHandler(this.menuItemFileNew_Click);
			// 
			// menuItemGuidedTemplateWizard
			// 
			this.menuItemGuidedTemplateWizard.Index = 1;
			this.menuItemGuidedTemplateWizard.Text = "Guided Template Wizard...";
			this.menuItemGuidedTemplateWizard.Click += new System.EventHandler(this.menuItemGuidedTemplateWizard_Click);
			// 
			// menuItemFileOpen
			// 
			this.menuItemFileOpen.Index = 2;
			this.menuItemFileOpen.Text = "&Open Template...";
			this.menuItemFileOpen.Click += new System.EventHandler(this.menuItemFileOpen_Click);
			// 
			// menuItemFileSaveTemplate
			// 
			this.menuItemFileSaveTemplate.Index = 3;
			this.menuItemFileSaveTemplate.Text = "Save As Te&mplate...";
			this.menuItemFileSaveTemplate.Click += new System.EventHandler(this.menuItemFileSaveTemplate_Click);
			// 
			// menuItem1
			// 
			this.menuItem1.Index = 4;
			this.menuItem1.Text = "-";
			// 
			// menuItemFileExit
			// 
			this.menuItemFileExit.Index = 5;
			this.menuItemFileExit.Text = "E&xit";
			this.menuItemFileExit.Click += new System.EventHandler(this.menuItemFileExit_Click);
			// 
			// menuAdd
			// 
			this.menuAdd.Index = 1;
			this.menuAdd.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					this.menuAddCompanyInfo,
																					this.menuAddSiteInfo,
																					this.menuItemAddText,
																					this.menuItemAddOutdoorAir,
																					this.menuItemAddParam,
																					this.menuItemAddLocation,
																					this.menuItemAddSite,
																					this.menuItemAddEquip,
																					this.menuItemAddCalInfo,
																					this.menuItemAddAutoAlarms,
																					this.menuItemADDLeed,
																					this.menuItemWELLBldg,
																					this.menuItemOnePageSummary,
																					this.menuItemAddPageBreak,
																					this.menuItem4,
																					this.menuItemHelpAdd});
			this.menuAdd.Text = "&Add";
			// 
			// menuAddCompanyInfo
			// 
			this.menuAddCompanyInfo.Index = 0;
			this.menuAddCompanyInfo.Text = "";
			this.menuAddCompanyInfo.Click += new System.EventHandler(this.menuAddCompanyInfo_Click);
			// 
			// menuAddSiteInfo
			// 
			this.menuAddSiteInfo.Index = 1;
			this.menuAddSiteInfo.Text = "";
			this.menuAddSiteInfo.Click += new System.EventHandler(this.menuAddSiteInfo_Click);
			// 
			// menuItemAddText
			// 
			this.menuItemAddText.Index = 2;
			this.menuItemAddText.Text = "";
			this.menuItemAddText.Click += new System.EventHandler(this.menuItemAddText_Click);
			// 
			// menuItemAddOutdoorAir
			// 
			this.menuItemAddOutdoorAir.Index = 3;
			this.menuItemAddOutdoorAir.Text = "";
			this.menuItemAddOutdoorAir.Click += new System.EventHandler(this.menuItemAddOutdoorAir_Click);
			// 
			// menuItemAddParam
			// 
			this.menuItemAddParam.Index = 4;
			this.menuItemAddParam.Text = "";
			this.menuItemAddParam.Click += new System.EventHandler(this.menuItemAddParam_Click);
			// 
			// menuItemAddLocation
			// 
			this.menuItemAddLocation.Index = 5;
			this.menuItemAddLocation.Text = "";
			this.menuItemAddLocation.Click += new System.EventHandler(this.menuItemAddLocation_Click);
			// 
			// menuItemAddSite
			// 
			this.menuItemAddSite.Index = 6;
			this.menuItemAddSite.Text = "";
			this.menuItemAddSite.Click += new System.EventHandler(this.menuItemAddSite_Click);
			// 
			// menuItemAddEquip
			// 
			this.menuItemAddEquip.Index = 7;
			this.menuItemAddEquip.Text = "";
			this.menuItemAddEquip.Click += new System.EventHandler(this.menuItemAddEquip_Click);
			// 
			// menuItemAddCalInfo
			// 
			this.menuItemAddCalInfo.Index = 8;
			this.menuItemAddCalInfo.Text = "";
			this.menuItemAddCalInfo.Click += new System.EventHandler(this.menuItemAddCalInfo_Click);
			// 
			// menuItemAddAutoAlarms
			// 
			this.menuItemAddAutoAlarms.Index = 9;
			this.menuItemAddAutoAlarms.Text = "AutoAlarms";
			this.menuItemAddAutoAlarms.Click += new System.EventHandler(this.menuItemAddAutoAlarms_Click);
			// 
			// menuItemADDLeed
			// 
			this.menuItemADDLeed.Index = 10;
			this.menuItemADDLeed.Text = "Add LEED EQc4";
			this.menuItemADDLeed.Click += new System.EventHandler(this.menuItemADDLeed_Click);
			// 
			// menuItemWELLBldg
			// 
			this.menuItemWELLBldg.Index = 11;
			this.menuItemWELLBldg.Text = "Add WELL Building Standard";
			this.menuItemWELLBldg.Click += new System.EventHandler(this.menuItemWELLBldg_Click);
			// 
			// menuItemAddPageBreak
			// 
			this.menuItemAddPageBreak.Index = 13;
			this.menuItemAddPageBreak.Text = "";
			this.menuItemAddPageBreak.Click += new System.EventHandler(this.menuItemAddPageBreak_Click);
			// 
			// menuItem4
			// 
			this.menuItem4.Index = 14;
			this.menuItem4.Text = "-";
			// 
			// menuItemHelpAdd
			// 
			this.menuItemHelpAdd.Index = 15;
			this.menuItemHelpAdd.Text = "Need Descriptions of Report Elements?";
			this.menuItemHelpAdd.Click += new System.EventHandler(this.menuItemHelpAdd_Click);
			// 
			// menuItem3
			// 
			this.menuItem3.Index = 2;
			this.menuItem3.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					  this.menuItemSettingsSetupReport,
																					  this.menuItemFilePageSetup,
																					  this.menuItemSettingsAdvanced});
			this.menuItem3.Text = "&Settings";
			// 
			// menuItemSettingsSetupReport
			// 
			this.menuItemSettingsSetupReport.Index = 0;
			this.menuItemSettingsSetupReport.Text = "Setup Report Elements (Text, Tips, Equipment, Alarms, Company)...";
			this.menuItemSettingsSetupReport.Click += new System.EventHandler(this.menuItemSettingsSetupReport_Click);
			// 
			// menuItemFilePageSetup
			// 
			this.menuItemFilePageSetup.Index = 1;
			this.menuItemFilePageSetup.Text = "&Page Setup...";
			this.menuItemFilePageSetup.Click += new System.EventHandler(this.menuItemFilePageSetup_Click);
			// 
			// menuItemSettingsAdvanced
			// 
			this.menuItemSettingsAdvanced.Index = 2;
			this.menuItemSettingsAdvanced.Text = "Advanced Options....";
			this.menuItemSettingsAdvanced.Click += new System.EventHandler(this.menuItemSettingsAdvanced_Click);
			// 
			// menuReport
			// 
			this.menuReport.Index = 3;
			this.menuReport.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					   this.menuItemReportGenerate});
			this.menuReport.Text = "&Report";
			// 
			// menuItemReportGenerate
			// 
			this.menuItemReportGenerate.Index = 0;
			this.menuItemReportGenerate.Text = "Generate...";
			this.menuItemReportGenerate.Click += new System.EventHandler(this.menuItemReportGenerate_Click);
			// 
			// menuItem2
			// 
			this.menuItem2.Index = 4;
			this.menuItem2.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					  this.menuItemHelpAbout,
																					  this.menuItemSupport});
			this.menuItem2.Text = "&Help";
			// 
			// menuItemHelpAbout
			// 
			this.menuItemHelpAbout.Index = 0;
			this.menuItemHelpAbout.Text = "&About...";
			this.menuItemHelpAbout.Click += new System.EventHandler(this.menuItemHelpAbout_Click);
			// 
			// menuItemSupport
			// 
			this.menuItemSupport.Index = 1;
			this.menuItemSupport.Text = "Request Tech Support....";
			this.menuItemSupport.Click += new System.EventHandler(this.menuItemSupport_Click);
			// 
			// buttonDel
			// 
			this.buttonDel.Location = new System.Drawing.Point(12, 447);
			this.buttonDel.Name = "buttonDel";
			this.buttonDel.Size = new System.Drawing.Size(76, 37);
			this.buttonDel.TabIndex = 3;
			this.buttonDel.Text = "Delete";
			this.buttonDel.Click += new System.EventHandler(this.buttonDel_Click);
			// 
			// buttonDown
			// 
			this.buttonDown.ImageIndex = 0;
			this.buttonDown.ImageList = this.imageList;
			this.buttonDown.Location = new System.Drawing.Point(115, 447);
			this.buttonDown.Name = "buttonDown";
			this.buttonDown.Size = new System.Drawing.Size(48, 37);
			this.buttonDown.TabIndex = 4;
			this.buttonDown.Click += new System.EventHandler(this.buttonDown_Click);
			// 
			// imageList
			// 
			this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
			this.imageList.TransparentColor = System.Drawing.Color.Lime;
			this.imageList.Images.SetKeyName(0, "");
			this.imageList.Images.SetKeyName(1, "");
			// 
			// buttonUp
			// 
			this.buttonUp.ImageIndex = 1;
			this.buttonUp.ImageList = this.imageList;
			this.buttonUp.Location = new System.Drawing.Point(173, 447);
			this.buttonUp.Name = "buttonUp";
			this.buttonUp.Size = new System.Drawing.Size(48, 37);
			this.buttonUp.TabIndex = 5;
			this.buttonUp.Click += new System.EventHandler(this.buttonUp_Click);
			// 
			// imageListToolBars
			// 
			this.imageListToolBars.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListToolBars.ImageStream")));
			this.imageListToolBars.TransparentColor = System.Drawing.Color.Transparent;
			this.imageListToolBars.Images.SetKeyName(0, "");
			this.imageListToolBars.Images.SetKeyName(1, "");
			this.imageListToolBars.Images.SetKeyName(2, "");
			this.imageListToolBars.Images.SetKeyName(3, "");
			this.imageListToolBars.Images.SetKeyName(4, "");
			this.imageListToolBars.Images.SetKeyName(5, "");
			this.imageListToolBars.Images.SetKeyName(6, "");
			this.imageListToolBars.Images.SetKeyName(7, "");
			this.imageListToolBars.Images.SetKeyName(8, "");
			this.imageListToolBars.Images.SetKeyName(9, "");
			this.imageListToolBars.Images.SetKeyName(10, "");
			this.imageListToolBars.Images.SetKeyName(11, "ico_alarm.ico");
			this.imageListToolBars.Images.SetKeyName(12, "LEED-PNG.png");
			this.imageListToolBars.Images.SetKeyName(13, "WELL-PNG1.png");
			// 
			// generalHeadline
			// 
			this.generalHeadline.Location = new System.Drawing.Point(144, 14);
			this.generalHeadline.Name = "generalHeadline";
			this.generalHeadline.Size = new System.Drawing.Size(438, 22);
			this.generalHeadline.TabIndex = 1;
			this.generalHeadline.Text = "HeadLine";
			// 
			// labelHeadline
			// 
			this.labelHeadline.Location = new System.Drawing.Point(5, 14);
			this.labelHeadline.Name = "labelHeadline";
			this.labelHeadline.Size = new System.Drawing.Size(134, 26);
			this.labelHeadline.TabIndex = 0;
			this.labelHeadline.Text = "Head line (optional): ";
			this.labelHeadline.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// panelGeneral
			// 
			this.panelGeneral.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.panelGeneral.Controls.Add(this.richTextGeneral);
			this.panelGeneral.Controls.Add(this.buttonEditGeneralItem);
			this.panelGeneral.Controls.Add(this.generalHeadline);
			this.panelGeneral.Controls.Add(this.labelHeadline);
			this.panelGeneral.Location = new System.Drawing.Point(355, 65);
			this.panelGeneral.Name = "panelGeneral";
			this.panelGeneral.Size = new System.Drawing.Size(754, 372);
			this.panelGeneral.TabIndex = 16;
			// 
			// richTextGeneral
			// 
			this.richTextGeneral.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.richTextGeneral.Location = new System.Drawing.Point(8, 58);
			this.richTextGeneral.Name = "richTextGeneral";
			this.richTextGeneral.ReadOnly = true;
			this.richTextGeneral.Size = new System.Drawing.Size(739, 270);
			this.richTextGeneral.TabIndex = 6;
			this.richTextGeneral.Text = "";
			// 
			// buttonEditGeneralItem
			// 
			this.buttonEditGeneralItem.Location = new System.Drawing.Point(657, 334);
			this.buttonEditGeneralItem.Name = "buttonEditGeneralItem";
			this.buttonEditGeneralItem.Size = new System.Drawing.Size(90, 26);
			this.buttonEditGeneralItem.TabIndex = 5;
			this.buttonEditGeneralItem.Text = "Edit";
			this.buttonEditGeneralItem.UseVisualStyleBackColor = true;
			this.buttonEditGeneralItem.Click += new System.EventHandler(this.buttonEditGeneralItem_Click);
			// 
			// timerStartGeneration
			// 
			this.timerStartGeneration.Tick += new System.EventHandler(this.timerStartGeneration_Tick);
			// 
			// linkLabelAssist
			// 
			this.linkLabelAssist.AutoSize = true;
			this.linkLabelAssist.Location = new System.Drawing.Point(840, 457);
			this.linkLabelAssist.Name = "linkLabelAssist";
			this.linkLabelAssist.Size = new System.Drawing.Size(119, 17);
			this.linkLabelAssist.TabIndex = 17;
			this.linkLabelAssist.TabStop = true;
			this.linkLabelAssist.Text = "Need some help?";
			this.linkLabelAssist.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAssist_LinkClicked);
			// 
			// imageListMainMenuToolBar
			// 
			this.imageListMainMenuToolBar.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListMainMenuToolBar.ImageStream")));
			this.imageListMainMenuToolBar.TransparentColor = System.Drawing.Color.Lime;
			this.imageListMainMenuToolBar.Images.SetKeyName(0, "");
			this.imageListMainMenuToolBar.Images.SetKeyName(1, "");
			this.imageListMainMenuToolBar.Images.SetKeyName(2, "");
			// 
			// toolBarMainMenu
			// 
			this.toolBarMainMenu.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[] {
																							  this.toolBarButtonNew,
																							  this.toolBarButtonOpen,
																							  this.toolBarButtonSep1,
																							  this.toolBarButtonGenerateReport});
			this.toolBarMainMenu.ButtonSize = new System.Drawing.Size(24, 24);
			this.toolBarMainMenu.DropDownArrows = true;
			this.toolBarMainMenu.ImageList = this.imageListMainMenuToolBar;
			this.toolBarMainMenu.Location = new System.Drawing.Point(0, 0);
			this.toolBarMainMenu.Name = "toolBarMainMenu";
			this.toolBarMainMenu.ShowToolTips = true;
			this.toolBarMainMenu.Size = new System.Drawing.Size(1298, 36);
			this.toolBarMainMenu.TabIndex = 18;
			this.toolBarMainMenu.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.toolBarMainMenu_ButtonClick);
			// 
			// toolBarButtonNew
			// 
			this.toolBarButtonNew.ImageIndex = 0;
			this.toolBarButtonNew.Name = "toolBarButtonNew";
			this.toolBarButtonNew.ToolTipText = "Create a new Template from scratch";
			// 
			// toolBarButtonOpen
			// 
			this.toolBarButtonOpen.ImageIndex = 1;
			this.toolBarButtonOpen.Name = "toolBarButtonOpen";
			this.toolBarButtonOpen.ToolTipText = "Open an existing Template";
			// 
			// toolBarButtonSep1
			// 
			this.toolBarButtonSep1.Name = "toolBarButtonSep1";
			this.toolBarButtonSep1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;
			// 
			// toolBarButtonGenerateReport
			// 
			this.toolBarButtonGenerateReport.ImageIndex = 2;
			this.toolBarButtonGenerateReport.Name = "toolBarButtonGenerateReport";
			this.toolBarButtonGenerateReport.ToolTipText = "Generate the Report";
			// 
			// linkLabelAssistAddElements
			// 
			this.linkLabelAssistAddElements.AutoSize = true;
			this.linkLabelAssistAddElements.Location = new System.Drawing.Point(352, 457);
			this.linkLabelAssistAddElements.Name = "linkLabelAssistAddElements";
			this.linkLabelAssistAddElements.Size = new System.Drawing.Size(249, 17);
			this.linkLabelAssistAddElements.TabIndex = 19;
			this.linkLabelAssistAddElements.TabStop = true;
			this.linkLabelAssistAddElements.Text = "Need descriptions of report elements?";
			this.linkLabelAssistAddElements.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAssistAddElements_LinkClicked);
			// 
			// timerCloseARG
			// 
			this.timerCloseARG.Interval = 200;
			this.timerCloseARG.Tick += new System.EventHandler(this.timerCloseARG_Tick);
			this.menuItemOnePageSummary.Index = 12;
			this.menuItemOnePageSummary.Text = "Add One Page Summary";
			this.menuItemOnePageSummary.Click += new System.EventHandler(this.menuItemOnePageSummary_Click);
			// 
			// ReportDesigner
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(1298, 514);
			this.Controls.Add(this.linkLabelAssistAddElements);
			this.Controls.Add(this.toolBarMainMenu);
			this.Controls.Add(this.linkLabelAssist);
			this.Controls.Add(this.buttonUp);
			this.Controls.Add(this.buttonDown);
			this.Controls.Add(this.buttonDel);
			this.Controls.Add(this.listBoxReportItems);
			this.Controls.Add(this.panelGeneral);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.Menu = this.mainMenu1;
			this.MinimizeBox = false;
			this.Name = "ReportDesigner";
			this.Text = "Report Designer";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.ReportDesigner_Closing);
			this.panelGeneral.ResumeLayout(false);
			this.panelGeneral.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion

		/// <summary>
		/// Copies the headline text box into the element's storage and hands the element back to
		/// the ReportFile at the same index; the description pane is read-only, so the headline is
		/// the only field written here.
		/// </summary>
		private void  GeneralToReport(int update)
		{
			IReportElement element = _reportfile.GetElement(update);
			element.Storage.HeadLine = generalHeadline.Text;
			_reportfile.Update(element, update);
		}

		/// <summary>
		/// Null data leaves the controls untouched.
		/// </summary>
		private void PopulateGeneral(IReportData data,string desc)
		{
			if (data != null)
			{
				generalHeadline.Text = data.HeadLine;
				SetGeneralInfo(desc);
			}
		}

		private void menuItemAddText_Click(object sender, System.EventArgs e)
		{
			DoAddText();
		}

		private void menuItemAddSite_Click(object sender, System.EventArgs e)
		{
			DoAddSite();
		}

		/// <summary>
		/// The ReportFile is changed by the wizard itself; this method only refreshes the list and
		/// selects the new last entry when the wizard answers Yes.
		/// </summary>
		private void DoAddSite()
		{
			ReportWiz_AddSiteSummary site = new ReportWiz_AddSiteSummary(_reportfile);
			if(site.ShowDialog()== DialogResult.Yes)
			{
				UpdateReportList();
				SelectEndOfList();
				_modified=true;
			}
		}

		private void menuItemAddLocation_Click(object sender, System.EventArgs e)
		{
			DoAddLocation();
		}

		private void menuItemAddAutoAlarms_Click(object sender, System.EventArgs e)
		{
			DoAddAlarm();
		}


		private void menuItemFileNew_Click(object sender, System.EventArgs e)
		{
			DoNew();
		}

		/// <summary>
		/// Offers to save the current template before discarding it for a fresh ReportFile.
		/// </summary>
		private void DoNew()
		{
			CheckSave();

			_reportfile = new ReportFile(_logger);
			ActivatePanel(Panels.Blank);
			UpdateReportList();
			_modified=false;
		}

		private void menuItemFileOpen_Click(object sender, System.EventArgs e)
		{
			DoOpen();
		}

		/// <summary>
		/// The open wizard loads the chosen template into _reportfile; on Yes the list is rebuilt
		/// and the first entry selected so its details show at once.
		/// </summary>
		private void DoOpen()
		{
			CheckSave();

			// rpath is read from the registry with _defaultreportpath as fallback.
			string rpath = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:Templates",_defaultreportpath);
			ReportWiz_OpenTemplate ws = new ReportWiz_OpenTemplate(_reportfile,"Select the report template to open",_logger);
			if(ws.ShowDialog()== DialogResult.Yes)
			{
				_modified = false;
				ActivatePanel(Panels.Blank);
				UpdateReportList();
				this.Text = "Report Designer: "+_reportfile.Description;
				_lastselectedindex = -1;
				listBoxReportItems.SelectedIndex=0;
			}
		}
		


		/// <summary>
		/// Prompts only while _modified is true, and saves only on Yes; choosing No leaves
		/// _modified unchanged.
		/// </summary>
		private void CheckSave()
		{
			if (_modified && DialogResult.Yes==MessageBox.Show("Would you like to save the current template?","Save Modifications",
				MessageBoxButtons.YesNo,MessageBoxIcon.Question))
			{
				DoFileSaveTemplate();
			}
		}
		
		private void menuItemFileSaveTemplate_Click(object sender, System.EventArgs e)
		{
			DoFileSaveTemplate();
		}


		/// <summary>
		/// The file name is derived from the description entered in the naming dialog by
		/// ReportFile.MakeGoodTemplateName, so renaming the template also changes the file it is
		/// saved to.
		/// </summary>
		protected void DoFileSaveTemplate()
		{
			NameTemplate name = new NameTemplate(_reportfile.Description);
			if(DialogResult.OK==name.ShowDialog())
			{
				_reportfile.Description = name.Description;
				string filename = ReportFile.MakeGoodTemplateName(_reportfile.Description);
				_reportfile.Save(filename);
				_modified=false;
			}
		}

		private void DoAddLocation()
		{
			// Commits the pending headline before the wizard changes the ReportFile.
			UpdateEdit();
			ReportWiz_AddLocation wiz = new ReportWiz_AddLocation(_reportfile,_licensemode);
			if(wiz.ShowDialog()== DialogResult.Yes)
			{
				UpdateReportList();
				SelectEndOfList();
				_modified=true;
			}
		}

		/// <summary>
		/// Rebuilds the list from scratch, which clears the selection; used after adds, deletes and
		/// loads where the item count can change.
		/// </summary>
		private void UpdateReportList()
		{
			listBoxReportItems.Items.Clear();
			listBoxReportItems.Items.AddRange(this._reportfile.Names);
		}

		/// <summary>
		/// Rewrites entry text in place without clearing, so the selection and item count stay put;
		/// only indices present in both the list and Names are updated, since a headline change can
		/// alter an element's displayed name.
		/// </summary>
		private void RefreshReportList()
		{
			string[] names = this._reportfile.Names;
			for(int i=0; i < listBoxReportItems.Items.Count ; i++)
			{
				if(i < names.Length)
					this.listBoxReportItems.Items[i] = names[i];
			}

			this.listBoxReportItems.Refresh();
		}


		private void menuItemReportGenerate_Click(object sender, System.EventArgs e)
		{
			StartGenerator();
		}

		/// <summary>
		/// Order matters: the pending headline is committed, the output name chosen, merge settings
		/// checked and the data wizard run before the ReportFile is prepared and handed to the
		/// Generator; each cancel path clears _ingenerator before returning.
		/// </summary>
		private void DoGenerate()
		{
			if (this._ingenerator)
				return;

			this._ingenerator = true;

			this.UpdateEdit();

			// Cleared before generation, so the CheckSave run when the form closes at the end does
			// not prompt.
			this._modified=false;

			ReportWiz_SaveReport sr =new ReportWiz_SaveReport(_reportfile.Description,_reportfile.QuickReportMode);
			if (DialogResult.Cancel == sr.ShowDialog())
			{
				this._ingenerator = false;
				return;
			}
			_reportfile.WordName = sr.WordName;

			this.WarnIfMerge();

			if (this.DoWizard() == DialogResult.Cancel)
			{
				this._ingenerator = false;
				return;
			}

			// The default auto axis standard is cleared while the Generator runs and restored
			// afterwards from the saved value.
			string oldstd = AutoAxisStandards.GetDefaultStandard(false);
			AutoAxisStandards.SetDefaultStandard("");

			// Substitutions and sites are filled in only after DoWizard, because the wizard
			// dialogs collect the values they use.
			this._reportfile.ReplaceSubstitutions();
			this._reportfile.FillSites();
			this.Cursor = Cursors.Default;
			Generator gen = new Generator(_reportfile,_logger,this._licensemode);

			gen.ShowDialog();

			AutoAxisStandards.SetDefaultStandard(oldstd);
	
			// A document that was neither created nor aborted by the user counts as an error.
			if (gen.WasDocumentCreated)
			{
				ReportComplete rc = new ReportComplete(this._reportfile.WordName);
				rc.ShowDialog();
			}
			else if (!gen.WasDocumentAborted)
			{
				MessageBox.Show("An error occurred while creating your document.","Error",MessageBoxButtons.OK,MessageBoxIcon.Warning);
			}
			this._ingenerator = false;
			// Closes the designer after every generation that got past the wizard, whatever its
			// outcome.
			this.Close();
		}

		/// <summary>
		/// Checks the merge file saved in the registry against the chosen output file. For example,
		/// output report.rtf with merge file base.doc has differing extensions and EraseHF is true,
		/// so an error is shown and the merge setting cleared; output report.doc with a .rtf merge
		/// file shows nothing here. Any exception is swallowed.
		/// </summary>
		private void WarnIfMerge()
		{
			try
			{
				bool EraseHF = true; //only OLE will not be erased

				string saveext = DirectoryRelated.GetExt(_reportfile.WordName).ToLower();
				if (saveext.CompareTo("doc") == 0)
					EraseHF=false;

				//show a warning if merging while appending but there are headers footers in the tempoplate
				string mergename = (string)RegistryRelated.GetRENTALIXRegistryItem("Merge:FileName","");

				string ext = DirectoryRelated.GetExt(mergename).ToLower();

				if (mergename.Length > 0)
				{
					//the user must merge to the same type of file
					if (saveext.CompareTo(ext) != 0)
					{
						if (EraseHF)
						{
							MessageBox.Show("ERROR! You have selected to merge your RTF report with an existing Word Document. Please select a RTF document as the Merge Source. The merge setting will be ignored.","Error",MessageBoxButtons.OK,MessageBoxIcon.Stop);
							string cmp = "";
							RegistryRelated.WriteRENTALIXRegistryItem("Merge:FileName",cmp);
						}
					}

					// The header and footer warning is shown whenever a merge file name was read,
					// and the template holds a header or a footer.
					bool yes = false;

					Report_Footer foot = new Report_Footer();
					// A throwaway instance supplies the type that FindType searches the template
					// for; null means the template has no element of that type.
					foot = (Report_Footer)_reportfile.FindType(foot.GetType());
					if (foot != null)
						yes = true;
			
					Report_Header head = new Report_Header();
					head = (Report_Header)_reportfile.FindType(head.GetType());
					if (head != null)
						yes = true;
				
					if (yes)
					{
						MessageBox.Show("You have selected to merge your report into an existing document. Any headers and footers defined in your document will be overwritten by headers and footers defined in you ARG template. Remove headers/footers from your template to avoid this warning in the future.","Warning",MessageBoxButtons.OK,MessageBoxIcon.Warning);
					}
				}
			}
			catch{}
		}

		/// <summary>
		/// The new index is read before UpdateEdit, then the previous element's headline is
		/// committed and names refreshed before the new element is displayed.
		/// </summary>
		private void listBoxReportItems_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			if (_suspendupdate)
				return;

			int newindex = listBoxReportItems.SelectedIndex;
			if (UpdateEdit())
				RefreshReportList();
	
			IReportElement element = this._reportfile.GetElement(newindex);
			if (element != null )
			{
				PopulateGeneral(element.Storage,element.Description);
				generalHeadline.Enabled=true;
				generalHeadline.Visible=true;
				labelHeadline.Visible = true;
				// Page breaks, headers, footers and covers have their headline box hidden and
				// disabled.
				if (element.ElementCode == ReportElements.PageBreak || element.ElementCode == ReportElements.Footer ||
					element.ElementCode == ReportElements.Header || element.ElementCode == ReportElements.Cover)
				{
					generalHeadline.Enabled=false;
					generalHeadline.Visible=false;
					labelHeadline.Visible = false;
				}
				// ActivatePanel hides the Edit button and removes the description border, so the
				// element-specific settings below must come after it.
				this.ActivatePanel(Panels.General);
				if ( element.ElementCode == ReportElements.MeasurementParameter ||
					element.ElementCode == ReportElements.Locations ||element.ElementCode == ReportElements.AutoAlarmData||
					element.ElementCode == ReportElements.Equipment || element.ElementCode == ReportElements.SiteTable)
				{
					this.buttonEditGeneralItem.Visible = true;
				}
				// Text blocks linked to company information get no Edit button; recurring and
				// static blocks also get a bordered description pane.
				if (element.ElementCode == ReportElements.Text)
				{
					Report_Text_Storage data = (Report_Text_Storage)element.Storage;
					if (data.linktype != Report_Text_Storage.LinkTypes.Company)
					{
						this.buttonEditGeneralItem.Visible = true;
					}
					if (data.linktype == Report_Text_Storage.LinkTypes.Recurring || data.linktype == Report_Text_Storage.LinkTypes.Static)
						this.richTextGeneral.BorderStyle = BorderStyle.FixedSingle;
				}
				// Recorded only when an element was found, so the next selection change knows
				// which element to write the headline back to.
				_lastselectedindex = newindex;
			}
		}

		/// <summary>
		/// Returns true when a pending headline was written back, and resets _lastselectedindex so
		/// the same edit is not written twice.
		/// </summary>
		private bool UpdateEdit()
		{
			if (_lastselectedindex >= 0 &&  _reportfile.GetElement(_lastselectedindex)!= null)
			{
				GeneralToReport(_lastselectedindex);
				_lastselectedindex = -1;
				return true;
			}
			return false;
		}


		private void buttonUp_Click(object sender, System.EventArgs e)
		{
			DoNavUp();
		}

		/// <summary>
		/// The pending headline is committed before the move so it reaches the element it was typed
		/// for. Moving index 3 up swaps it with index 2 and selects index 2, with the selection
		/// handler suppressed meanwhile.
		/// </summary>
		private void DoNavUp()
		{
			int update = listBoxReportItems.SelectedIndex;
			if(update > 0)
			{
				this.UpdateEdit();
				_reportfile.MoveItemUp(update);
				_suspendupdate=true;
				RefreshReportList();
				ClearEdits();
				listBoxReportItems.SelectedIndex = update-1;
				_suspendupdate=false;
				_modified = true;
			}
		}

		private void buttonDel_Click(object sender, System.EventArgs e)
		{
			DoNavDelete();
		}

		/// <summary>
		/// Any pending headline is committed before the delete; the list is then rebuilt and the
		/// detail panel hidden because nothing remains selected.
		/// </summary>
		private void DoNavDelete()
		{
			int update = listBoxReportItems.SelectedIndex;
			if(update >= 0)
			{
				this.UpdateEdit();
				_reportfile.Delete(update);
				UpdateReportList();
				ClearEdits();
				ActivatePanel(Panels.Blank);
				_modified = true;
			}
		}

		private void buttonDown_Click(object sender, System.EventArgs e)
		{
			DoNavDown();
		}

		/// <summary>
		/// The last entry cannot move down: with 5 items, index 4 fails the check against Count-1.
		/// </summary>
		private void DoNavDown()
		{
			int update = listBoxReportItems.SelectedIndex;
			if(update >= 0 && update < listBoxReportItems.Items.Count-1)
			{
				this.UpdateEdit();
				_reportfile.MoveItemDown(update);

				_suspendupdate=true;
				RefreshReportList();
				ClearEdits();
				listBoxReportItems.SelectedIndex = update+1;
				_suspendupdate=false;
				_modified = true;
			}
		}

	

		private void menuItemFileExit_Click(object sender, System.EventArgs e)
		{
			CheckSave();

			// Setting DialogResult ends the modal form, which also raises the Closing handler and
			// its CheckSave.
			this.DialogResult = DialogResult.Cancel;
		}		

		/// <summary>
		/// The template's margins and orientation are copied into a PrintDocument's settings so the
		/// dialog opens with the current values; they are written back only on OK.
		/// </summary>
		private void menuItemFilePageSetup_Click(object sender, System.EventArgs e)
		{
            PageSetupDialog pd = new PageSetupDialog();
			System.Drawing.Printing.PrintDocument pdoc = new System.Drawing.Printing.PrintDocument();
			pdoc.DefaultPageSettings.Margins = this._reportfile.Setup.PageMargins;
			pdoc.DefaultPageSettings.Landscape = this._reportfile.Setup.Landscape;
			pd.PageSettings = pdoc.DefaultPageSettings;
			if (DialogResult.OK == pd.ShowDialog())
			{
				this._reportfile.Setup.PageMargins = pd.PageSettings.Margins;
				this._reportfile.Setup.Landscape = pd.PageSettings.Landscape;
			}
		}

		/// <summary>
		/// Both the panel and the Edit button are hidden first, so Blank leaves nothing shown and
		/// General shows only the panel until the caller turns the button on.
		/// </summary>
		private void ActivatePanel(Panels panel)
		{
			this.panelGeneral.Visible=false;
			this.buttonEditGeneralItem.Visible =false;
			if (panel == Panels.General)
			{
				this.panelGeneral.Visible = true;
				this.richTextGeneral.BorderStyle = BorderStyle.None;
			}
		}

		/// <summary>
		/// Maps image indices of the element toolbar images to the matching add actions; indices 1
		/// and 2 trigger nothing.
		/// </summary>
		private void toolBar_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
			int ImageIndex = e.Button.ImageIndex;
			if (ImageIndex == 0)//comany
				DoAddCompanyInfo();
			if (ImageIndex == 3)//OutdoorAir
				DoAddOutdoorAir();
			if (ImageIndex == 4)//Param
				DoAddParam();
			if (ImageIndex == 5)//Locatoin
				this.DoAddLocation();
			if (ImageIndex == 6)//site
				this.DoAddSite();
			if (ImageIndex == 7)//equipment	
				this.DoAddEquipment();
			if (ImageIndex == 8)//cal
				this.DoAddCalInfo();
			if (ImageIndex == 9)//text
				this.DoAddText();
			if (ImageIndex == 10)//Pagebreak
				this.DoAddPageBreak();
			if (ImageIndex == 11)//Alarms
				this.DoAddAlarm();
			if (ImageIndex == 12) //LEED
				this.DoAddLEED();
			if (ImageIndex == 13) //WELL
				this.DoAddWELL();
					
		}

		private void menuItemAddEquip_Click(object sender, System.EventArgs e)
		{
			DoAddEquipment();
		}

		protected void DoAddEquipment()
		{
			ReportWiz_AddEquipment eq = new ReportWiz_AddEquipment(_reportfile);
			if (DialogResult.Yes == eq.ShowDialog())
			{
				UpdateReportList();
				SelectEndOfList();		
				_modified=true;
			}
		}

		protected void DoAddLEED()
		{
			// Fixed elements like this one are added straight to the template without a wizard.
			IReportElement led =new Report_LEED();
			this._reportfile.Add(led);
			_modified = true;
			UpdateReportList();
			SelectEndOfList();	
			_modified=true;
		}

		private void menuItemADDLeed_Click(object sender, EventArgs e)
		{
			DoAddLEED();
		}


		/// <summary>
		/// The type selector decides whether the new block is prompted or recurring; any other
		/// choice falls back to recurring.
		/// </summary>
		private void DoAddText()
		{
			string path = TextManager.RootPath;
			TextTypeSelector typeselect = new TextTypeSelector();
			DialogResult result = typeselect.ShowDialog();
			if (DialogResult.OK != result)
				return;
			
			ReportWiz_StndText.EditMode textmode = ReportWiz_StndText.EditMode.InsertRecurring;
			if (typeselect.TextMode == TextTypeSelector.TextModeType.Prompted)
				textmode = ReportWiz_StndText.EditMode.InsertPrompted;
			if (typeselect.TextMode == TextTypeSelector.TextModeType.Recurring)
				textmode = ReportWiz_StndText.EditMode.InsertRecurring;
			ReportWiz_StndText se = new ReportWiz_StndText(textmode,_reportfile);
			if (DialogResult.Yes==se.ShowDialog())
			{
				UpdateReportList();
				SelectEndOfList();
				_modified=true;
			}		

		}

		private void menuItemHelpAbout_Click(object sender, System.EventArgs e)
		{
			About about = new About();
			about.ShowDialog();
		}

		/// <summary>
		/// Refuses an empty template, offers to save, then defers DoGenerate to a one-shot timer so
		/// the current handler or the constructor returns before the generation dialogs open.
		/// </summary>
		private void StartGenerator()
		{
			if (_reportfile.GetElementCount() <= 0 )
			{
				MessageBox.Show("You must include at least one report element to generate report.","Error",MessageBoxButtons.OK,MessageBoxIcon.Stop);
				return;
			}

			this.CheckSave();
			this.timerStartGeneration.Enabled = true;
		}

		private void timerStartGeneration_Tick(object sender, System.EventArgs e)
		{
			// Disabled first so the tick fires only once per StartGenerator call.
			this.timerStartGeneration.Enabled = false;
			this.DoGenerate();

		}

		private void menuItemAddPageBreak_Click(object sender, System.EventArgs e)
		{
			this.DoAddPageBreak();
		}

		private void DoAddPageBreak()
		{
			IReportElement page = new Report_PageBreak();
			this._reportfile.Add(page);
			this._modified = true;
			this.UpdateReportList();
			this.SelectEndOfList();		
			this._modified=true;
		}
		


		/// <summary>
		/// Hides the designer and runs the input dialogs in a fixed order; a cancel at any step
		/// returns Cancel at once. Quick report mode skips the company, substitution and equipment
		/// dialogs and fills prompted text with a placeholder.
		/// </summary>
		private DialogResult DoWizard()
		{
			this.Visible = false;

			
			//pre-populate text
			foreach(Report_Text tel in _reportfile.GetTextElements())
			{
				// Text elements are preloaded before the dialogs that follow read or overwrite
				// their text.
				tel.Preload();
			}

			//data source selection
			DataSourceSelector se = new DataSourceSelector(this._reportfile,this._openlocation);
			if (DialogResult.Cancel == se.ShowDialog())
			{
				return DialogResult.Cancel;
			}


			if (!this._reportfile.QuickReportMode)
			{
				//company info maybe
				ReportWiz_CompanyInfo co = new ReportWiz_CompanyInfo(this._reportfile,ReportWiz_CompanyInfo.EditMode.GenerateReport);
				if (DialogResult.Cancel == co.ShowDialog())
				{
					return DialogResult.Cancel;
				}
			}


			//get client
			ReportWiz_ClientInfo cl = new ReportWiz_ClientInfo(_reportfile);
			if (DialogResult.Cancel == cl.ShowDialog())
			{
				return DialogResult.Cancel;
			}





			//select stored text
			foreach(Report_Text tel in _reportfile.GetTextElements())
			{
				Report_Text_Storage data = (Report_Text_Storage)tel.Storage;
				// Only prompted text blocks ask for content here; the user picks a category entry
				// for each, in template order.
				if (data.linktype == Report_Text_Storage.LinkTypes.Prompted)
				{
					//test being quick reporter
					if(this._reportfile.QuickReportMode)
					{
						tel.Headline = data.HeadLine;
						tel.TextData = "***** This section is a Quick Mode Placeholder. You can define text blocks in ARG which can be dynamically substituted when the report is generated. These elements are called PROMPTED TEXT BLOCKS. You are seeing this message because you selected Quick Mode when generating the report. ******";
					}
					else
					{
						ReportWiz_SelectTextCategory text = new ReportWiz_SelectTextCategory(data.data);
						text.ShowDialog();
						tel.TextData = text.SelectedText;
						tel.Headline = text.Headline;
					}
				}
			}

			//text substitutions
			if (!this._reportfile.QuickReportMode)
			{
				ReportWiz_TextSubstitutions substi = new ReportWiz_TextSubstitutions(this._reportfile);
				if (DialogResult.Cancel == substi.ShowDialog())
				{
					return DialogResult.Cancel;
				}
			}

			//check for equipment, no table information
			if (!this._reportfile.QuickReportMode)
			{
				// The equipment dialog is shown only when the template contains an equipment
				// element.
				Report_Equipment equip = new Report_Equipment();
				equip = (Report_Equipment)this._reportfile.FindType(equip.GetType());
				if (equip != null )
				{ 
					ReportWiz_AddEquipment eq = new ReportWiz_AddEquipment(this._reportfile);

					if (DialogResult.Cancel == eq.ShowDialog())
					{
						return DialogResult.Cancel;
					}
				}
			}


			return DialogResult.Yes;
		}

	
		private void menuItemAddParam_Click(object sender, System.EventArgs e)
		{
			DoAddParam();
		}

		private void DoAddParam()
		{
			ReportWiz_AddMeasurementParam wp = new ReportWiz_AddMeasurementParam(_reportfile);
			if (DialogResult.Yes == wp.ShowDialog())
			{
				UpdateReportList();
				SelectEndOfList();		
				_modified=true;
			}
		}
		

		private void menuItemAddCalInfo_Click(object sender, System.EventArgs e)
		{
			DoAddCalInfo();
		}

		private void DoAddCalInfo()
		{
			// Calibration and outdoor air tables are added without a wizard and selected at the
			// end of the list.
			IReportElement element = new Report_Calibration();
			this._reportfile.Add(element);
			UpdateReportList();
			SelectEndOfList();		
			_modified=true;
		}

		private void menuItemAddOutdoorAir_Click(object sender, System.EventArgs e)
		{
			DoAddOutdoorAir();
		}

		private void DoAddOutdoorAir()
		{
			IReportElement element = new Report_OutdoorAirTable();
			this._reportfile.Add(element);
			UpdateReportList();
			SelectEndOfList();		
			_modified=true;
		}

		private void menuAddCompanyInfo_Click(object sender, System.EventArgs e)
		{
			DoAddCompanyInfo();
		}

		/// <summary>
		/// The company wizard in AddToReport mode adds the element itself; the list is refreshed
		/// only on Yes.
		/// </summary>
		private void DoAddCompanyInfo()
		{
			ReportWiz_CompanyInfo wz = new ReportWiz_CompanyInfo(this._reportfile,ReportWiz_CompanyInfo.EditMode.AddToReport);
			if (DialogResult.Yes == wz.ShowDialog())
			{
				UpdateReportList();
				SelectEndOfList();		
				_modified=true;
			}
		}


		private void DoAddAlarm()
		{
			ReportWiz_AddAutoAlarms wz = new ReportWiz_AddAutoAlarms(this._reportfile);
			if (DialogResult.Yes == wz.ShowDialog())
			{
				UpdateReportList();
				SelectEndOfList();		
				_modified=true;
			}
		}

		private void menuAddSiteInfo_Click(object sender, System.EventArgs e)
		{
		}

		private void linkLabelAssist_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			DoAssistant();
		}

		private void DoAssistant()
		{
			// Opens the designer help topic as a non-modal window, with a link onward to the tags
			// topic.
			Assistant ass = new Assistant("help_designer","Next: Using variable text tags","help_tags");
			ass.Show();
		}

		private void menuItemAddImage_Click(object sender, System.EventArgs e)
		{
			DoAddImage();
		}

		/// <summary>
		/// The chosen image path is stored in a new image element with an empty first argument and
		/// normal font.
		/// </summary>
		private void DoAddImage()
		{
			OpenFileDialog ops = new OpenFileDialog();
			ops.Filter = "Image (*.bmp,*.jpg)|*.bmp;*.jpg";
			ops.FilterIndex = 0;
			ops.Title = "Select Image";

			if (DialogResult.OK == ops.ShowDialog())
			{
				Report_Image element = new Report_Image("",ops.FileName,FontType.Normal);
				this._reportfile.Add(element);
				UpdateReportList();
				SelectEndOfList();		
				_modified=true;
			}
		}

		/// <summary>
		/// Image indices 0 to 2 match the New, Open and Generate buttons; index 3 opens the
		/// assistant.
		/// </summary>
		private void toolBarMainMenu_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
			int ImageIndex = e.Button.ImageIndex;
			if (ImageIndex == 0)//new
				DoNew();
			
			if (ImageIndex == 1)//Open
				DoOpen();

			if (ImageIndex == 2)//Generate
				this.StartGenerator();

			if (ImageIndex == 3)//help
				this.DoAssistant();
		}

		private void menuItemHelpAdd_Click(object sender, System.EventArgs e)
		{
			DoElementAssist();
		}

		private void DoElementAssist()
		{
			Assistant ass = new Assistant("help_elements");
			ass.Show();
		}

		private void linkLabelAssistAddElements_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			DoElementAssist();
		}

		/// <summary>
		/// Builds a mailto link carrying the registered serial number ("unknown" when none is
		/// stored) and opens it with the default mail handler; any failure shows the support
		/// address instead.
		/// </summary>
		private void menuItemSupport_Click(object sender, System.EventArgs e)
		{
			try
			{
				string serialID = (string)RegistryRelated.GetRENTALIXRegistryItem("LIC:Serial","unknown");
				System.Diagnostics.Process.Start("mailto:support@vendor.example?subject=ARG Support Request from Serial number "+serialID+"." +
					"&body=Send this email to receive tech support. Please include a contact name and telephone number where you can be reached.");
			}
			catch
			{
				MessageBox.Show("Unable to send a message, please email 'support@vendor.example'","Support Request",MessageBoxButtons.OK,MessageBoxIcon.Warning);
			}
		}

		/// <summary>
		/// Selecting the last entry fires the selection handler, which shows the element just
		/// added.
		/// </summary>
		private void SelectEndOfList()
		{
			int count = listBoxReportItems.Items.Count;
			listBoxReportItems.SetSelected(count-1,true);
		}

		private void menuItemDelete_Click(object sender, System.EventArgs e)
		{
			DoNavDelete();
		}

		private void menuItemMoveUp_Click(object sender, System.EventArgs e)
		{
			DoNavUp();
		}

		private void menuItemMoveDown_Click(object sender, System.EventArgs e)
		{
			DoNavDown();
		}

		/// <summary>
		/// Setting DialogResult on the running modal form closes it; see the constructor for why
		/// this waits for a timer.
		/// </summary>
		private void timerCloseARG_Tick(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.Cancel;

		}

		/// <summary>
		/// Every close path passes through here, so unsaved changes are offered for saving once
		/// more.
		/// </summary>
		private void ReportDesigner_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			CheckSave();
		}

		/// <summary>
		/// Picks the wizard matching the selected element's code and runs it in place on that
		/// element's storage and index; company-linked text and other codes get no editor.
		/// Exceptions are swallowed.
		/// </summary>
		private void buttonEditGeneralItem_Click(object sender, System.EventArgs e)
		{
			try
			{
				int update = listBoxReportItems.SelectedIndex;
				if(update >= 0)
				{
					IReportElement circle = _reportfile.GetElement(update);
					if (circle != null)
					{
						IEditableDialog edit = null;
						if (circle.ElementCode ==  ReportElements.MeasurementParameter)
							edit = new ReportWiz_AddMeasurementParam(_reportfile);

						if (circle.ElementCode ==  ReportElements.Locations)
							edit = new ReportWiz_AddLocation(_reportfile,_licensemode);

						if (circle.ElementCode ==  ReportElements.SiteTable)
							edit = new ReportWiz_AddSiteSummary(_reportfile);

						if (circle.ElementCode ==  ReportElements.AutoAlarmData)
							edit = new ReportWiz_AddAutoAlarms(_reportfile);

						if (circle.ElementCode ==  ReportElements.Equipment)
							edit = new ReportWiz_AddEquipment(_reportfile);

						if (circle.ElementCode ==  ReportElements.Text)
						{
							Report_Text_Storage data = (Report_Text_Storage)circle.Storage;
							// Static and recurring text use the recurring editor, prompted text
							// the prompted one.
							if (data.linktype == Report_Text_Storage.LinkTypes.Static)
								edit = new ReportWiz_StndText(ReportWiz_StndText.EditMode.InsertRecurring,_reportfile);
							//pick one, not that it really matters
							if (data.linktype == Report_Text_Storage.LinkTypes.Prompted)
								edit = new ReportWiz_StndText(ReportWiz_StndText.EditMode.InsertPrompted,_reportfile);
							if (data.linktype == Report_Text_Storage.LinkTypes.Recurring)
								edit = new ReportWiz_StndText(ReportWiz_StndText.EditMode.InsertRecurring,_reportfile);
						}

						if (edit != null)
						{
							edit.SetInPlaceEdit(circle.Storage,update);
							edit.DoEdit();

							// Cleared so the stale headline still in the text box is not written
							// over the wizard's changes on the next selection change.
							this._lastselectedindex = -1;
							this.RefreshReportList();
							this._modified = true;
						}
					}
				}
			}catch{}
		}

		private void menuItemSettingsSetupReport_Click(object sender, System.EventArgs e)
		{
			SetupReport rep = new SetupReport();
			rep.ShowDialog();
		}

		private void menuItemSettingsAdvanced_Click(object sender, System.EventArgs e)
		{
			ReportAdvancedOptions opt = new ReportAdvancedOptions(new ErrorLogger(false));
			opt.ShowDialog();
		}

		/// <summary>
		/// Runs the questionnaire from its fixed file and, when it yields a template, loads that
		/// template into the current ReportFile and rebuilds the list.
		/// </summary>
		private void menuItemGuidedTemplateWizard_Click(object sender, System.EventArgs e)
		{
			String qpath = ReportQuestionaire.QuestionairePath + "questionaire.xml";
			ReportQuestionaire raire = new ReportQuestionaire(this._logger, this._licensemode);
			if (raire.RunQuestionaire(qpath))
			{
				String path = raire.ReportTemplateName;
				if (_reportfile.Load(path))
					UpdateReportList();
			}
		}

		private void menuItemAddStandardText_Click(object sender, EventArgs e)
		{
		
		}


		/// <summary>
		/// Adds the WELL element directly, like the LEED and page break actions.
		/// </summary>
		protected void DoAddWELL()
		{
			IReportElement led =new Report_WELL();
			this._reportfile.Add(led);
			_modified = true;
			UpdateReportList();
			SelectEndOfList();	
			_modified=true;
		}

		
		/// <summary>
		/// Adds the one-page summary element directly and selects it at the end of the list.
		/// </summary>
		protected void DoAddOnePage()
		{
			IReportElement led =new Report_OnePage();
			this._reportfile.Add(led);
			_modified = true;
			UpdateReportList();
			SelectEndOfList();	
			_modified=true;
		}

		private void menuItemWELLBldg_Click(object sender, EventArgs e)
		{
			DoAddWELL();
		}

		private void menuItemOnePageSummary_Click(object sender, EventArgs e)
		{
			DoAddOnePage();
		}

	}
}
