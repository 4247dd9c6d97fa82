/*
 * Runs a wizard dialog that edits company details and staff bios for a report and can add company
 * sections to it. The constructor maps the edit mode to two flags. It fills the text boxes from
 * the report's text substitutions and rebuilds the three checked lists from one shared bio
 * collection. On Next the form writes every field back as a substitution and saves. It stores the
 * checked positions of each list in the registry, and in add mode it appends cover, header, footer
 * and company text elements to the report. Add, edit and delete actions change the shared bio
 * collection and then call PopulateStaff, so all three lists always show the same bios in the same
 * order.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Xml.Serialization;

using com.PrineRex.DocumentInterface;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	public class ReportWiz_CompanyInfo : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Button buttonExpert;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.TabPage tabPageStaff;
		private System.Windows.Forms.Button buttonAddStaffBio;
		private System.Windows.Forms.Button buttonDeleteStaffBio;
		private System.Windows.Forms.Button buttonEditStaffBio;
		private System.Windows.Forms.Label label4;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		/// <summary>
		/// Holds the staff bios. Position i in the staff, author and investigator lists always
		/// refers to StaffBios[i], because PopulateStaff fills all three lists from this one
		/// collection in the same order.
		/// </summary>
		private CompanyInfo _companyinfo;
		private System.Windows.Forms.CheckedListBox checkedListBoxStaff;
		private System.Windows.Forms.TextBox textBoxCompanyName;
		private System.Windows.Forms.TextBox textBoxCompanyAddress;
		private System.Windows.Forms.TextBox textBoxCompanyPhone;
		private System.Windows.Forms.Label labelTopInstructions;
		private System.Windows.Forms.TabPage tabPageCompanyBackground;
		private System.Windows.Forms.TabPage tabPageMission;
		private System.Windows.Forms.TextBox textBoxCompanyBackground;
		private System.Windows.Forms.TextBox textBoxMissionStatement;
		private System.Windows.Forms.TextBox textBoxCompanyContact;
		private System.Windows.Forms.Label label8;
		private System.Windows.Forms.Label labelLogoPath;
		private System.Windows.Forms.Button buttonSetLogo;
		private System.Windows.Forms.TabPage tabPageInvestigator;
		private System.Windows.Forms.Label label9;
		private System.Windows.Forms.LinkLabel linkLabelAssist;
		private System.Windows.Forms.CheckedListBox checkedListBoxInvestigator;
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.TabPage tabPageAuthor;
		private System.Windows.Forms.CheckedListBox checkedListBoxAuthors;
		private System.Windows.Forms.Label label11;
		private System.Windows.Forms.TabPage tabPageCover;
		private System.Windows.Forms.TextBox textBoxReportTitle;
		private System.Windows.Forms.TextBox textBoxCoverPageText;
		private System.Windows.Forms.Label label12;
		private System.Windows.Forms.Label label13;
		private System.Windows.Forms.TabPage tabPageHeader;
		private System.Windows.Forms.Label label15;
		private System.Windows.Forms.TextBox textBoxHeaderText;
        private System.Windows.Forms.CheckBox checkBoxIncludeCover;
        private System.Windows.Forms.CheckBox checkBoxIncludeBackground;
        private System.Windows.Forms.CheckBox checkBoxIncludeMissionStatement;
        private System.Windows.Forms.CheckBox checkBoxIncludeHeader;
        private System.Windows.Forms.Button buttonEditAuthor;
        private System.Windows.Forms.Button buttonDeleteAuthor;
        private System.Windows.Forms.Button buttonAddAuthor;
        private System.Windows.Forms.Button buttonEditInvestigator;
        private System.Windows.Forms.Button buttonDeleteInvestigator;
        private System.Windows.Forms.Button buttonAddInvestigator;
        /// <summary>
        /// Report whose text substitutions are read in the constructor and written in
        /// buttonNext_Click. It is never null after construction.
        /// </summary>
        private ReportFile _report;
        /// <summary>
        /// When true, buttonNext_Click appends report elements and the "Include in Report" check
        /// boxes are visible. Only AddToReport sets it.
        /// </summary>
        private bool _addelements = false;
        private Button buttonMerge;
        private GroupBox groupBox1;
        private Label label6;
        private TabPage tabPageFooter;
        private CheckBox checkBoxAddPageNums;
        private CheckBox checkBoxIncludeFooter;
        private TextBox textBoxFooterText;
        private Label label14;

        /// <summary>
        /// Reads the registry flag with a default of 1. When it is 1, writes 0 and returns true, so
        /// the first call returns true and later calls return false until the stored value goes
        /// back to 1.
        /// </summary>
        public static bool FirstTimeRun()
        {
            int mtemp = 1;
            int n = 0;
            n = (int) RegistryRelated.GetRENTALIXRegistryItem("ARG:CompanyWizFirstTime", mtemp);

            if (n == 1)
            {
                mtemp = 0;
                RegistryRelated.WriteRENTALIXRegistryItem("ARG:CompanyWizFirstTime", mtemp);
                return true;
            }
            return false;
        }

        /// <summary>
        /// The constructor turns the mode into flags. AddToReport enables all tabs and adds
        /// elements, GenerateReport disables tabs whose tag is not used and adds nothing, and Setup
        /// does neither.
        /// </summary>
        public enum EditMode
        {
            AddToReport = 0,
            GenerateReport = 1,
            Setup = 2
        }

        /// <summary>
        /// Setup is the default here, but the constructor always replaces it with the caller's
        /// mode.
        /// </summary>
        private EditMode _editmode = EditMode.Setup;
        /// <summary>
        /// When true, the constructor disables each tab whose substitution tag is not found in the
        /// report.
        /// </summary>
        private bool _disabletabs = false;

        public ReportWiz_CompanyInfo(ReportFile report, EditMode editmode)
        {
            _editmode = editmode;

            if (_editmode == EditMode.AddToReport)
            {
                _disabletabs = false;
                _addelements = true;
            }
            if (_editmode == EditMode.GenerateReport)
            {
                _disabletabs = true;
                _addelements = false;
            }
            if (_editmode == EditMode.Setup)
            {
                _disabletabs = false;
                _addelements = false;
            }

            _report = report;
            // A null report is replaced by a new empty ReportFile, so the rest of the form can use
            // _report without null checks.
            if (_report == null)
            {
                ErrorLogger el = new ErrorLogger(false);
                _report = new ReportFile(el);
			}

			// Must run before any control is touched below, because the controls are created here.
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);

            // On the very first run, the assistant is shown modally before the form itself
            // appears.
            if (FirstTimeRun())
            {
                Assistant a = new Assistant("arg_companywiz");
                a.ShowDialog();
            }

            if (_addelements)
			{
				labelTopInstructions.Text = "To add Company related items to your report, select each TAB below and check 'Include in Report', then press NEXT. You may also edit the information about your company.";
			}
			else
			{
				labelTopInstructions.Text = "Please update YOUR company information. Use the TABS below to select and update staff and investigator bios and other company information.";
			}

            // Staff bios are stored as one serialised string under STAFFXML. This is the same
            // string buttonNext_Click produces from _companyinfo.XML().
            string temp = _report.TextSubstitutions.GetDefault("STAFFXML");
            _companyinfo = new CompanyInfo(temp);

            // Each text box is overwritten only when a default exists for its tag. Otherwise it
            // keeps the empty text set by the designer.
            temp = _report.TextSubstitutions.GetDefault("COMPANY");
            if (temp != null)
			{
				textBoxCompanyName.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("COMPANYADDRESS");
            if (temp != null)
			{
				textBoxCompanyAddress.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("COMPANYPHONE");
            if (temp != null)
			{
				textBoxCompanyPhone.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("COMPANYMISSION");
            if (temp != null)
			{
				textBoxMissionStatement.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("COMPANYBACKGROUND");
            if (temp != null)
			{
				textBoxCompanyBackground.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("COMPANYCONTACT");
            if (temp != null)
			{
				textBoxCompanyContact.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("REPORTTITLE");
            if (temp != null)
			{
				textBoxReportTitle.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("COVERPAGE");
            if (temp != null)
			{
				textBoxCoverPageText.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("HEADER");
            if (temp != null)
			{
				textBoxHeaderText.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("FOOTER");
            if (temp != null)
			{
				textBoxFooterText.Text = temp;
			}

            temp = _report.TextSubstitutions.GetDefault("COMPANYLOGOPATH");
            // A missing path becomes "", so File.Exists below returns false and the fallback path
            // is used.
            if (temp == null)
			{
                temp = "";
			}
            labelLogoPath.Text = temp;

            // Any path that does not point to an existing file is replaced by a fixed path under
            // the user's documents folder. The fallback itself is not checked for existence, so
            // the label may show a file that is not there.
            if (System.IO.File.Exists(temp) == false)
            {
                temp = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                temp += "\\PrineRex\\Advanced Report Generator\\Data\\logo.bmp";
                labelLogoPath.Text = temp;
            }

            // The include boxes start checked, so in add mode every optional section is added
            // unless the user unchecks it. The page-number box is not set here.
            checkBoxIncludeCover.Checked = true;
            checkBoxIncludeBackground.Checked = true;
            checkBoxIncludeMissionStatement.Checked = true;
            checkBoxIncludeFooter.Checked = true;
            checkBoxIncludeHeader.Checked = true;

            // Outside add mode nothing is added to the report, so the include boxes are hidden.
            // They still stay checked.
            if (_addelements == false)
            {
                checkBoxIncludeCover.Visible = false;
                checkBoxIncludeBackground.Visible = false;
                checkBoxIncludeMissionStatement.Visible = false;
                checkBoxIncludeFooter.Visible = false;
                checkBoxIncludeHeader.Visible = false;
            }

            // Rescans the report, then compares each substitution name in upper case against eight
            // fixed tags. For example, a list holding only "Header" and "author" leaves just the
            // Header and Author tabs enabled. The company name, address, phone and contact boxes
            // are not on tabs, so they stay editable.
            if (_disabletabs)
            {
                bool auth = false;
                bool back = false;
                bool cover = false;
                bool fot = false;
                bool head = false;
                bool invest = false;
                bool miss = false;
                bool staffbio = false;
                // Called first so that GetList reflects the tags currently used in the report.
                _report.ScanSubstitutions();
                foreach (string s in _report.TextSubstitutions.GetList())
                {
                    string x = s.ToUpper();

                    if (x.CompareTo("AUTHOR") == 0)
                    {
                        auth = true;
                    }
                    if (x.CompareTo("COMPANYBACKGROUND") == 0)
                    {
                        back = true;
                    }
                    if (x.CompareTo("COVERPAGE") == 0)
                    {
                        cover = true;
                    }
                    if (x.CompareTo("FOOTER") == 0)
                    {
                        fot = true;
                    }
                    if (x.CompareTo("HEADER") == 0)
                    {
                        head = true;
                    }
                    if (x.CompareTo("INVESTIGATOR") == 0)
                    {
                        invest = true;
                    }
                    if (x.CompareTo("COMPANYMISSION") == 0)
                    {
                        miss = true;
                    }
                    if (x.CompareTo("STAFFBIOS") == 0)
                    {
                        staffbio = true;
                    }
                }
                if (!auth)
                {
                    tabPageAuthor.Enabled = false;
                }
                if (!back)
                {
                    tabPageCompanyBackground.Enabled = false;
                }
                if (!cover)
                {
                    tabPageCover.Enabled = false;
                }
                if (!fot)
                {
                    tabPageFooter.Enabled = false;
                }
                if (!head)
                {
                    tabPageHeader.Enabled = false;
                }
                if (!invest)
                {
                    tabPageInvestigator.Enabled = false;
                }
                if (!miss)
                {
                    tabPageMission.Enabled = false;
                }
                if (!staffbio)
                {
                    tabPageStaff.Enabled = false;
                }
            }

            // Runs last because it needs _companyinfo, which is built above.
            PopulateStaff();
		}

		/// <summary>
		/// Clears and refills the three lists with one display line per bio, then re-checks items
		/// from the index lists stored in the registry. Check marks therefore come from the stored
		/// lists, not from what was checked before the call. Any exception is swallowed, which can
		/// leave the lists partly filled.
		/// </summary>
		private void PopulateStaff()
		{
			try
			{
				checkedListBoxStaff.Items.Clear();
                checkedListBoxInvestigator.Items.Clear();
                checkedListBoxAuthors.Items.Clear();

                foreach (string s in _companyinfo.StaffBios)
				{
					string x = s;

					try
					{
						// Display text is cut to 80 characters. The stored bio stays whole,
						// because edits and Next read StaffBios and not the list text.
						if (x.Length > 80)
						{
							x = s.Substring(0, 80);
						}
					}
					catch (Exception)
					{
                    }
                    
                    // Line breaks and tabs become spaces so each bio shows on one line. For
                    // example, "A\r\nB" is shown as "A  B".
                    x = x.Replace('\r', ' ');
                    x = x.Replace('\n', ' ');
                    x = x.Replace('\t', ' ');

                    checkedListBoxStaff.Items.Add(x);
                    checkedListBoxInvestigator.Items.Add(x);
                    checkedListBoxAuthors.Items.Add(x);
                }

                // These are the semicolon-separated index strings written by buttonNext_Click. For
                // example, checking items 0 and 2 stores "0;2;".
                string temp = (string) RegistryRelated.GetRENTALIXRegistryItem("ReportWiz_Staff", "");
                string temp1 = (string) RegistryRelated.GetRENTALIXRegistryItem("ReportWiz_Author", "");
                string temp2 = (string) RegistryRelated.GetRENTALIXRegistryItem("ReportWiz_Investigator", "");

                char[] cs = { ';' };

                // "0;2;" splits into "0", "2" and "". Parsing the empty last piece throws and is
                // skipped by the catch. An index beyond the list's item count also throws and is
                // skipped.
                string[] ss = temp.Split(cs);

                foreach (string sss in ss)
                {
                    try
                    {
                        int i = int.Parse(sss);
                        checkedListBoxStaff.SetItemCheckState(i, CheckState.Checked);
                    }
                    catch
                    {
                    }
                }

                ss = temp2.Split(cs);

                foreach (string sss in ss)
                {
                    try
                    {
                        int i = int.Parse(sss);
                        checkedListBoxInvestigator.SetItemCheckState(i, CheckState.Checked);
                    }
                    catch
                    {
                    }
                }

                ss = temp1.Split(cs);

                foreach (string sss in ss)
                {
                    try
                    {
                        int i = int.Parse(sss);
                        checkedListBoxAuthors.SetItemCheckState(i, CheckState.Checked);
                    }
                    catch
                    {
                    }
                }
            }
            catch (Exception)
			{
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

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.label1 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.textBoxCompanyName = new System.Windows.Forms.TextBox();
            this.textBoxCompanyAddress = new System.Windows.Forms.TextBox();
            this.textBoxCompanyPhone = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPageCover = new System.Windows.Forms.TabPage();
            this.label6 = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.checkBoxIncludeCover = new System.Windows.Forms.CheckBox();
            this.labelLogoPath = new System.Windows.Forms.Label();
            this.buttonSetLogo = new System.Windows.Forms.Button();
            this.label13 = new System.Windows.Forms.Label();
            this.textBoxReportTitle = new System.Windows.Forms.TextBox();
            this.label12 = new System.Windows.Forms.Label();
            this.textBoxCoverPageText = new System.Windows.Forms.TextBox();
            this.buttonMerge = new System.Windows.Forms.Button();
            this.tabPageStaff = new System.Windows.Forms.TabPage();
            this.label4 = new System.Windows.Forms.Label();
            this.buttonEditStaffBio = new System.Windows.Forms.Button();
            this.buttonDeleteStaffBio = new System.Windows.Forms.Button();
            this.buttonAddStaffBio = new System.Windows.Forms.Button();
            this.checkedListBoxStaff = new System.Windows.Forms.CheckedListBox();
            this.tabPageAuthor = new System.Windows.Forms.TabPage();
            this.buttonEditAuthor = new System.Windows.Forms.Button();
            this.buttonDeleteAuthor = new System.Windows.Forms.Button();
            this.buttonAddAuthor = new System.Windows.Forms.Button();
            this.label11 = new System.Windows.Forms.Label();
            this.checkedListBoxAuthors = new System.Windows.Forms.CheckedListBox();
            this.tabPageInvestigator = new System.Windows.Forms.TabPage();
            this.buttonEditInvestigator = new System.Windows.Forms.Button();
            this.buttonDeleteInvestigator = new System.Windows.Forms.Button();
            this.buttonAddInvestigator = new System.Windows.Forms.Button();
            this.checkedListBoxInvestigator = new System.Windows.Forms.CheckedListBox();
            this.label9 = new System.Windows.Forms.Label();
            this.tabPageMission = new System.Windows.Forms.TabPage();
            this.checkBoxIncludeMissionStatement = new System.Windows.Forms.CheckBox();
            this.textBoxMissionStatement = new System.Windows.Forms.TextBox();
            this.tabPageCompanyBackground = new System.Windows.Forms.TabPage();
            this.checkBoxIncludeBackground = new System.Windows.Forms.CheckBox();
            this.textBoxCompanyBackground = new System.Windows.Forms.TextBox();
            this.tabPageFooter = new System.Windows.Forms.TabPage();
            this.checkBoxAddPageNums = new System.Windows.Forms.CheckBox();
            this.checkBoxIncludeFooter = new System.Windows.Forms.CheckBox();
            this.textBoxFooterText = new System.Windows.Forms.TextBox();
            this.label14 = new System.Windows.Forms.Label();
            this.tabPageHeader = new System.Windows.Forms.TabPage();
            this.checkBoxIncludeHeader = new System.Windows.Forms.CheckBox();
            this.textBoxHeaderText = new System.Windows.Forms.TextBox();
            this.label15 = new System.Windows.Forms.Label();
            this.buttonExpert = new System.Windows.Forms.Button();
            this.buttonNext = new System.Windows.Forms.Button();
            this.labelTopInstructions = new System.Windows.Forms.Label();
            this.textBoxCompanyContact = new System.Windows.Forms.TextBox();
            this.label8 = new System.Windows.Forms.Label();
            this.linkLabelAssist = new System.Windows.Forms.LinkLabel();
            this.tabControl1.SuspendLayout();
            this.tabPageCover.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.tabPageStaff.SuspendLayout();
            this.tabPageAuthor.SuspendLayout();
            this.tabPageInvestigator.SuspendLayout();
            this.tabPageMission.SuspendLayout();
            this.tabPageCompanyBackground.SuspendLayout();
            this.tabPageFooter.SuspendLayout();
            this.tabPageHeader.SuspendLayout();
            this.SuspendLayout();
            //
            // label1
            //
            this.label1.Location = new System.Drawing.Point(19, 81);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(115, 18);
            this.label1.TabIndex = 2;
            this.label1.Text = "Company Name:";
            //
            // label3
            //
            this.label3.Location = new System.Drawing.Point(19, 108);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(106, 19);
            this.label3.TabIndex = 4;
            this.label3.Text = "Address:";
            //
            // textBoxCompanyName
            //
            this.textBoxCompanyName.Location = new System.Drawing.Point(154, 76);
            this.textBoxCompanyName.Name = "textBoxCompanyName";
            this.textBoxCompanyName.Size = new System.Drawing.Size(494, 22);
            this.textBoxCompanyName.TabIndex = 3;
            //
            // textBoxCompanyAddress
            //
            this.textBoxCompanyAddress.Location = new System.Drawing.Point(154, 105);
            this.textBoxCompanyAddress.Name = "textBoxCompanyAddress";
            this.textBoxCompanyAddress.Size = new System.Drawing.Size(494, 22);
            this.textBoxCompanyAddress.TabIndex = 5;
            //
            // textBoxCompanyPhone
            //
            this.textBoxCompanyPhone.Location = new System.Drawing.Point(154, 134);
            this.textBoxCompanyPhone.Name = "textBoxCompanyPhone";
            this.textBoxCompanyPhone.Size = new System.Drawing.Size(494, 22);
            this.textBoxCompanyPhone.TabIndex = 7;
            //
            // label2
            //
            this.label2.Location = new System.Drawing.Point(19, 136);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(106, 19);
            this.label2.TabIndex = 6;
            this.label2.Text = "Phone: ";
            //
            // tabControl1
            //
            this.tabControl1.Controls.Add(this.tabPageCover);
            this.tabControl1.Controls.Add(this.tabPageStaff);
            this.tabControl1.Controls.Add(this.tabPageAuthor);
            this.tabControl1.Controls.Add(this.tabPageInvestigator);
            this.tabControl1.Controls.Add(this.tabPageMission);
            this.tabControl1.Controls.Add(this.tabPageCompanyBackground);
            this.tabControl1.Controls.Add(this.tabPageFooter);
            this.tabControl1.Controls.Add(this.tabPageHeader);
            this.tabControl1.Location = new System.Drawing.Point(24, 230);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(629, 300);
            this.tabControl1.TabIndex = 8;
            //
            // tabPageCover
            //
            this.tabPageCover.Controls.Add(this.label6);
            this.tabPageCover.Controls.Add(this.groupBox1);
            this.tabPageCover.Controls.Add(this.buttonMerge);
            this.tabPageCover.Location = new System.Drawing.Point(4, 25);
            this.tabPageCover.Name = "tabPageCover";
            this.tabPageCover.Size = new System.Drawing.Size(621, 271);
            this.tabPageCover.TabIndex = 3;
            this.tabPageCover.Text = "Cover Page";
            //
            // label6
            //
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(140, 230);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(474, 17);
            this.label6.TabIndex = 10;
            this.label6.Text = "Select MERGE if you prefer to use your own document as the cover-page.";
            //
            // groupBox1
            //
            this.groupBox1.Controls.Add(this.checkBoxIncludeCover);
            this.groupBox1.Controls.Add(this.labelLogoPath);
            this.groupBox1.Controls.Add(this.buttonSetLogo);
            this.groupBox1.Controls.Add(this.label13);
            this.groupBox1.Controls.Add(this.textBoxReportTitle);
            this.groupBox1.Controls.Add(this.label12);
            this.groupBox1.Controls.Add(this.textBoxCoverPageText);
            this.groupBox1.Location = new System.Drawing.Point(11, 9);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(599, 199);
            this.groupBox1.TabIndex = 9;
            this.groupBox1.TabStop = false;
            //
            // checkBoxIncludeCover
            //
            this.checkBoxIncludeCover.AutoSize = true;
            this.checkBoxIncludeCover.Location = new System.Drawing.Point(11, 12);
            this.checkBoxIncludeCover.Name = "checkBoxIncludeCover";
            this.checkBoxIncludeCover.Size = new System.Drawing.Size(287, 21);
            this.checkBoxIncludeCover.TabIndex = 7;
            this.checkBoxIncludeCover.Text = "Include Generated Cover Page In Report";
            //
            // labelLogoPath
            //
            this.labelLogoPath.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.labelLogoPath.Location = new System.Drawing.Point(133, 145);
            this.labelLogoPath.Name = "labelLogoPath";
            this.labelLogoPath.Size = new System.Drawing.Size(451, 42);
            this.labelLogoPath.TabIndex = 0;
            //
            // buttonSetLogo
            //
            this.buttonSetLogo.Location = new System.Drawing.Point(8, 145);
            this.buttonSetLogo.Name = "buttonSetLogo";
            this.buttonSetLogo.Size = new System.Drawing.Size(111, 42);
            this.buttonSetLogo.TabIndex = 2;
            this.buttonSetLogo.Text = "Select Logo";
            this.buttonSetLogo.Click += new System.EventHandler(this.buttonSetLogo_Click);
            //
            // label13
            //
            this.label13.Location = new System.Drawing.Point(11, 80);
            this.label13.Name = "label13";
            this.label13.Size = new System.Drawing.Size(120, 26);
            this.label13.TabIndex = 6;
            this.label13.Text = "Cover Page Text:";
            //
            // textBoxReportTitle
            //
            this.textBoxReportTitle.Location = new System.Drawing.Point(133, 44);
            this.textBoxReportTitle.Name = "textBoxReportTitle";
            this.textBoxReportTitle.Size = new System.Drawing.Size(451, 22);
            this.textBoxReportTitle.TabIndex = 3;
            //
            // label12
            //
            this.label12.Location = new System.Drawing.Point(11, 48);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(120, 19);
            this.label12.TabIndex = 5;
            this.label12.Text = "Report Title:";
            //
            // textBoxCoverPageText
            //
            this.textBoxCoverPageText.AcceptsReturn = true;
            this.textBoxCoverPageText.Location = new System.Drawing.Point(133, 75);
            this.textBoxCoverPageText.Multiline = true;
            this.textBoxCoverPageText.Name = "textBoxCoverPageText";
            this.textBoxCoverPageText.Size = new System.Drawing.Size(451, 60);
            this.textBoxCoverPageText.TabIndex = 4;
            //
            // buttonMerge
            //
            this.buttonMerge.Location = new System.Drawing.Point(19, 224);
            this.buttonMerge.Name = "buttonMerge";
            this.buttonMerge.Size = new System.Drawing.Size(111, 35);
            this.buttonMerge.TabIndex = 8;
            this.buttonMerge.Text = "Merge";
            this.buttonMerge.UseVisualStyleBackColor = true;
            this.buttonMerge.Click += new System.EventHandler(this.button1_Click);
            //
            // tabPageStaff
            //
            this.tabPageStaff.Controls.Add(this.label4);
            this.tabPageStaff.Controls.Add(this.buttonEditStaffBio);
            this.tabPageStaff.Controls.Add(this.buttonDeleteStaffBio);
            this.tabPageStaff.Controls.Add(this.buttonAddStaffBio);
            this.tabPageStaff.Controls.Add(this.checkedListBoxStaff);
            this.tabPageStaff.Location = new System.Drawing.Point(4, 25);
            this.tabPageStaff.Name = "tabPageStaff";
            this.tabPageStaff.Size = new System.Drawing.Size(621, 271);
            this.tabPageStaff.TabIndex = 0;
            this.tabPageStaff.Text = "Staff";
            //
            // label4
            //
            this.label4.Location = new System.Drawing.Point(19, 18);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(394, 19);
            this.label4.TabIndex = 0;
            this.label4.Text = "Place a check mark next to the staff bios you wish to include.";
            //
            // buttonEditStaffBio
            //
            this.buttonEditStaffBio.Location = new System.Drawing.Point(514, 185);
            this.buttonEditStaffBio.Name = "buttonEditStaffBio";
            this.buttonEditStaffBio.Size = new System.Drawing.Size(90, 26);
            this.buttonEditStaffBio.TabIndex = 3;
            this.buttonEditStaffBio.Text = "Edit";
            this.buttonEditStaffBio.Click += new System.EventHandler(this.buttonEditStaffBio_Click);
            //
            // buttonDeleteStaffBio
            //
            this.buttonDeleteStaffBio.Location = new System.Drawing.Point(514, 222);
            this.buttonDeleteStaffBio.Name = "buttonDeleteStaffBio";
            this.buttonDeleteStaffBio.Size = new System.Drawing.Size(90, 26);
            this.buttonDeleteStaffBio.TabIndex = 4;
            this.buttonDeleteStaffBio.Text = "Delete";
            this.buttonDeleteStaffBio.Click += new System.EventHandler(this.buttonDeleteStaffBio_Click);
            //
            // buttonAddStaffBio
            //
            this.buttonAddStaffBio.Location = new System.Drawing.Point(514, 148);
            this.buttonAddStaffBio.Name = "buttonAddStaffBio";
            this.buttonAddStaffBio.Size = new System.Drawing.Size(90, 26);
            this.buttonAddStaffBio.TabIndex = 2;
            this.buttonAddStaffBio.Text = "Add";
            this.buttonAddStaffBio.Click += new System.EventHandler(this.buttonAddStaffBio_Click);
            //
            // checkedListBoxStaff
            //
            this.checkedListBoxStaff.Location = new System.Drawing.Point(19, 51);
            this.checkedListBoxStaff.Name = "checkedListBoxStaff";
            this.checkedListBoxStaff.Size = new System.Drawing.Size(480, 140);
            this.checkedListBoxStaff.TabIndex = 1;
            //
            // tabPageAuthor
            //
            this.tabPageAuthor.Controls.Add(this.buttonEditAuthor);
            this.tabPageAuthor.Controls.Add(this.buttonDeleteAuthor);
            this.tabPageAuthor.Controls.Add(this.buttonAddAuthor);
            this.tabPageAuthor.Controls.Add(this.label11);
            this.tabPageAuthor.Controls.Add(this.checkedListBoxAuthors);
            this.tabPageAuthor.Location = new System.Drawing.Point(4, 25);
            this.tabPageAuthor.Name = "tabPageAuthor";
            this.tabPageAuthor.Size = new System.Drawing.Size(621, 271);
            this.tabPageAuthor.TabIndex = 5;
            this.tabPageAuthor.Text = "Author";
            //
            // buttonEditAuthor
            //
            this.buttonEditAuthor.Location = new System.Drawing.Point(514, 185);
            this.buttonEditAuthor.Name = "buttonEditAuthor";
            this.buttonEditAuthor.Size = new System.Drawing.Size(90, 26);
            this.buttonEditAuthor.TabIndex = 6;
            this.buttonEditAuthor.Text = "Edit";
            this.buttonEditAuthor.Click += new System.EventHandler(this.buttonEditAuthor_Click);
            //
            // buttonDeleteAuthor
            //
            this.buttonDeleteAuthor.Location = new System.Drawing.Point(514, 222);
            this.buttonDeleteAuthor.Name = "buttonDeleteAuthor";
            this.buttonDeleteAuthor.Size = new System.Drawing.Size(90, 26);
            this.buttonDeleteAuthor.TabIndex = 7;
            this.buttonDeleteAuthor.Text = "Delete";
            this.buttonDeleteAuthor.Click += new System.EventHandler(this.buttonDeleteAuthor_Click);
            //
            // buttonAddAuthor
            //
            this.buttonAddAuthor.Location = new System.Drawing.Point(514, 148);
            this.buttonAddAuthor.Name = "buttonAddAuthor";
            this.buttonAddAuthor.Size = new System.Drawing.Size(90, 26);
            this.buttonAddAuthor.TabIndex = 5;
            this.buttonAddAuthor.Text = "Add";
            this.buttonAddAuthor.Click += new System.EventHandler(this.buttonAddAuthor_Click);
            //
            // label11
            //
            this.label11.Location = new System.Drawing.Point(19, 18);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(504, 19);
            this.label11.TabIndex = 1;
            this.label11.Text = "Select the authors of this report from the Staff:";
            this.label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // checkedListBoxAuthors
            //
            this.checkedListBoxAuthors.Location = new System.Drawing.Point(19, 51);
            this.checkedListBoxAuthors.Name = "checkedListBoxAuthors";
            this.checkedListBoxAuthors.Size = new System.Drawing.Size(480, 140);
            this.checkedListBoxAuthors.TabIndex = 0;
            //
            // tabPageInvestigator
            //
            this.tabPageInvestigator.Controls.Add(this.buttonEditInvestigator);
            this.tabPageInvestigator.Controls.Add(this.buttonDeleteInvestigator);
            this.tabPageInvestigator.Controls.Add(this.buttonAddInvestigator);
            this.tabPageInvestigator.Controls.Add(this.checkedListBoxInvestigator);
            this.tabPageInvestigator.Controls.Add(this.label9);
            this.tabPageInvestigator.Location = new System.Drawing.Point(4, 25);
            this.tabPageInvestigator.Name = "tabPageInvestigator";
            this.tabPageInvestigator.Size = new System.Drawing.Size(621, 271);
            this.tabPageInvestigator.TabIndex = 4;
            this.tabPageInvestigator.Text = "Investigator";
            //
            // buttonEditInvestigator
            //
            this.buttonEditInvestigator.Location = new System.Drawing.Point(514, 185);
            this.buttonEditInvestigator.Name = "buttonEditInvestigator";
            this.buttonEditInvestigator.Size = new System.Drawing.Size(90, 26);
            this.buttonEditInvestigator.TabIndex = 6;
            this.buttonEditInvestigator.Text = "Edit";
            this.buttonEditInvestigator.Click += new System.EventHandler(this.buttonEditInvestigator_Click);
            //
            // buttonDeleteInvestigator
            //
            this.buttonDeleteInvestigator.Location = new System.Drawing.Point(514, 222);
            this.buttonDeleteInvestigator.Name = "buttonDeleteInvestigator";
            this.buttonDeleteInvestigator.Size = new System.Drawing.Size(90, 26);
            this.buttonDeleteInvestigator.TabIndex = 7;
            this.buttonDeleteInvestigator.Text = "Delete";
            this.buttonDeleteInvestigator.Click += new System.EventHandler(this.buttonDeleteInvestigator_Click);
            //
            // buttonAddInvestigator
            //
            this.buttonAddInvestigator.Location = new System.Drawing.Point(514, 148);
            this.buttonAddInvestigator.Name = "buttonAddInvestigator";
            this.buttonAddInvestigator.Size = new System.Drawing.Size(90, 26);
            this.buttonAddInvestigator.TabIndex = 5;
            this.buttonAddInvestigator.Text = "Add";
            this.buttonAddInvestigator.Click += new System.EventHandler(this.buttonAddInvestigator_Click);
            //
            // checkedListBoxInvestigator
            //
            this.checkedListBoxInvestigator.Location = new System.Drawing.Point(19, 51);
            this.checkedListBoxInvestigator.Name = "checkedListBoxInvestigator";
            this.checkedListBoxInvestigator.Size = new System.Drawing.Size(480, 140);
            this.checkedListBoxInvestigator.TabIndex = 3;
            //
            // label9
            //
            this.label9.Location = new System.Drawing.Point(19, 18);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(274, 19);
            this.label9.TabIndex = 2;
            this.label9.Text = "Select Investigator(s) from the Staff: ";
            this.label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // tabPageMission
            //
            this.tabPageMission.Controls.Add(this.checkBoxIncludeMissionStatement);
            this.tabPageMission.Controls.Add(this.textBoxMissionStatement);
            this.tabPageMission.Location = new System.Drawing.Point(4, 25);
            this.tabPageMission.Name = "tabPageMission";
            this.tabPageMission.Size = new System.Drawing.Size(621, 271);
            this.tabPageMission.TabIndex = 2;
            this.tabPageMission.Text = "Mission Statement";
            //
            // checkBoxIncludeMissionStatement
            //
            this.checkBoxIncludeMissionStatement.Location = new System.Drawing.Point(19, 14);
            this.checkBoxIncludeMissionStatement.Name = "checkBoxIncludeMissionStatement";
            this.checkBoxIncludeMissionStatement.Size = new System.Drawing.Size(466, 28);
            this.checkBoxIncludeMissionStatement.TabIndex = 3;
            this.checkBoxIncludeMissionStatement.Text = "Include Company Mission Statement in Report";
            //
            // textBoxMissionStatement
            //
            this.textBoxMissionStatement.AcceptsReturn = true;
            this.textBoxMissionStatement.AcceptsTab = true;
            this.textBoxMissionStatement.Location = new System.Drawing.Point(19, 51);
            this.textBoxMissionStatement.Multiline = true;
            this.textBoxMissionStatement.Name = "textBoxMissionStatement";
            this.textBoxMissionStatement.Size = new System.Drawing.Size(586, 195);
            this.textBoxMissionStatement.TabIndex = 2;
            //
            // tabPageCompanyBackground
            //
            this.tabPageCompanyBackground.Controls.Add(this.checkBoxIncludeBackground);
            this.tabPageCompanyBackground.Controls.Add(this.textBoxCompanyBackground);
            this.tabPageCompanyBackground.Location = new System.Drawing.Point(4, 25);
            this.tabPageCompanyBackground.Name = "tabPageCompanyBackground";
            this.tabPageCompanyBackground.Size = new System.Drawing.Size(621, 271);
            this.tabPageCompanyBackground.TabIndex = 1;
            this.tabPageCompanyBackground.Text = "Background";
            //
            // checkBoxIncludeBackground
            //
            this.checkBoxIncludeBackground.Location = new System.Drawing.Point(19, 14);
            this.checkBoxIncludeBackground.Name = "checkBoxIncludeBackground";
            this.checkBoxIncludeBackground.Size = new System.Drawing.Size(279, 28);
            this.checkBoxIncludeBackground.TabIndex = 1;
            this.checkBoxIncludeBackground.Text = "Include Company Background in Report";
            //
            // textBoxCompanyBackground
            //
            this.textBoxCompanyBackground.AcceptsReturn = true;
            this.textBoxCompanyBackground.AcceptsTab = true;
            this.textBoxCompanyBackground.Location = new System.Drawing.Point(19, 51);
            this.textBoxCompanyBackground.Multiline = true;
            this.textBoxCompanyBackground.Name = "textBoxCompanyBackground";
            this.textBoxCompanyBackground.Size = new System.Drawing.Size(586, 195);
            this.textBoxCompanyBackground.TabIndex = 0;
            //
            // tabPageFooter
            //
            this.tabPageFooter.Controls.Add(this.checkBoxAddPageNums);
            this.tabPageFooter.Controls.Add(this.checkBoxIncludeFooter);
            this.tabPageFooter.Controls.Add(this.textBoxFooterText);
            this.tabPageFooter.Controls.Add(this.label14);
            this.tabPageFooter.Location = new System.Drawing.Point(4, 25);
            this.tabPageFooter.Name = "tabPageFooter";
            this.tabPageFooter.Size = new System.Drawing.Size(621, 271);
            this.tabPageFooter.TabIndex = 6;
            this.tabPageFooter.Text = "Footer";
            //
            // checkBoxAddPageNums
            //
            this.checkBoxAddPageNums.Location = new System.Drawing.Point(120, 85);
            this.checkBoxAddPageNums.Name = "checkBoxAddPageNums";
            this.checkBoxAddPageNums.Size = new System.Drawing.Size(403, 28);
            this.checkBoxAddPageNums.TabIndex = 3;
            this.checkBoxAddPageNums.Text = "Include Page Numbers";
            //
            // checkBoxIncludeFooter
            //
            this.checkBoxIncludeFooter.Location = new System.Drawing.Point(19, 18);
            this.checkBoxIncludeFooter.Name = "checkBoxIncludeFooter";
            this.checkBoxIncludeFooter.Size = new System.Drawing.Size(403, 28);
            this.checkBoxIncludeFooter.TabIndex = 2;
            this.checkBoxIncludeFooter.Text = "Include Footer in Report";
            //
            // textBoxFooterText
            //
            this.textBoxFooterText.Location = new System.Drawing.Point(115, 55);
            this.textBoxFooterText.Name = "textBoxFooterText";
            this.textBoxFooterText.Size = new System.Drawing.Size(480, 22);
            this.textBoxFooterText.TabIndex = 1;
            //
            // label14
            //
            this.label14.Location = new System.Drawing.Point(19, 55);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(87, 28);
            this.label14.TabIndex = 0;
            this.label14.Text = "Footer Text:";
            this.label14.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // tabPageHeader
            //
            this.tabPageHeader.Controls.Add(this.checkBoxIncludeHeader);
            this.tabPageHeader.Controls.Add(this.textBoxHeaderText);
            this.tabPageHeader.Controls.Add(this.label15);
            this.tabPageHeader.Location = new System.Drawing.Point(4, 25);
            this.tabPageHeader.Name = "tabPageHeader";
            this.tabPageHeader.Size = new System.Drawing.Size(621, 271);
            this.tabPageHeader.TabIndex = 7;
            this.tabPageHeader.Text = "Header";
            //
            // checkBoxIncludeHeader
            //
            this.checkBoxIncludeHeader.Location = new System.Drawing.Point(19, 18);
            this.checkBoxIncludeHeader.Name = "checkBoxIncludeHeader";
            this.checkBoxIncludeHeader.Size = new System.Drawing.Size(202, 28);
            this.checkBoxIncludeHeader.TabIndex = 2;
            this.checkBoxIncludeHeader.Text = "Include Header in Report";
            //
            // textBoxHeaderText
            //
            this.textBoxHeaderText.Location = new System.Drawing.Point(115, 55);
            this.textBoxHeaderText.Name = "textBoxHeaderText";
            this.textBoxHeaderText.Size = new System.Drawing.Size(480, 22);
            this.textBoxHeaderText.TabIndex = 1;
            //
            // label15
            //
            this.label15.Location = new System.Drawing.Point(19, 55);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(87, 28);
            this.label15.TabIndex = 0;
            this.label15.Text = "Header Text:";
            this.label15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // buttonExpert
            //
            this.buttonExpert.Location = new System.Drawing.Point(451, 543);
            this.buttonExpert.Name = "buttonExpert";
            this.buttonExpert.Size = new System.Drawing.Size(83, 60);
            this.buttonExpert.TabIndex = 1;
            this.buttonExpert.Text = "Cancel";
            this.buttonExpert.Click += new System.EventHandler(this.buttonExpert_Click);
            //
            // buttonNext
            //
            this.buttonNext.Location = new System.Drawing.Point(540, 543);
            this.buttonNext.Name = "buttonNext";
            this.buttonNext.Size = new System.Drawing.Size(113, 60);
            this.buttonNext.TabIndex = 0;
            this.buttonNext.Text = "Next >>";
            this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
            //
            // labelTopInstructions
            //
            this.labelTopInstructions.Location = new System.Drawing.Point(19, 9);
            this.labelTopInstructions.Name = "labelTopInstructions";
            this.labelTopInstructions.Size = new System.Drawing.Size(628, 59);
            this.labelTopInstructions.TabIndex = 9;
            this.labelTopInstructions.Text = "Please update YOUR company information.";
            //
            // textBoxCompanyContact
            //
            this.textBoxCompanyContact.AcceptsReturn = true;
            this.textBoxCompanyContact.AcceptsTab = true;
            this.textBoxCompanyContact.Location = new System.Drawing.Point(154, 163);
            this.textBoxCompanyContact.Multiline = true;
            this.textBoxCompanyContact.Name = "textBoxCompanyContact";
            this.textBoxCompanyContact.Size = new System.Drawing.Size(494, 47);
            this.textBoxCompanyContact.TabIndex = 11;
            //
            // label8
            //
            this.label8.Location = new System.Drawing.Point(19, 168);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(106, 19);
            this.label8.TabIndex = 10;
            this.label8.Text = "Contact Info: ";
            //
            // linkLabelAssist
            //
            this.linkLabelAssist.AutoSize = true;
            this.linkLabelAssist.Location = new System.Drawing.Point(24, 543);
            this.linkLabelAssist.Name = "linkLabelAssist";
            this.linkLabelAssist.Size = new System.Drawing.Size(119, 17);
            this.linkLabelAssist.TabIndex = 18;
            this.linkLabelAssist.TabStop = true;
            this.linkLabelAssist.Text = "Need some help?";
            this.linkLabelAssist.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAssist_LinkClicked);
            //
            // ReportWiz_CompanyInfo
            //
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(677, 630);
            this.ControlBox = false;
            this.Controls.Add(this.linkLabelAssist);
            this.Controls.Add(this.textBoxCompanyContact);
            this.Controls.Add(this.textBoxCompanyPhone);
            this.Controls.Add(this.textBoxCompanyAddress);
            this.Controls.Add(this.textBoxCompanyName);
            this.Controls.Add(this.label8);
            this.Controls.Add(this.labelTopInstructions);
            this.Controls.Add(this.buttonExpert);
            this.Controls.Add(this.buttonNext);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Location = new System.Drawing.Point(10, 10);
            this.Name = "ReportWiz_CompanyInfo";
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "Your Company Info";
            this.tabControl1.ResumeLayout(false);
            this.tabPageCover.ResumeLayout(false);
            this.tabPageCover.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.tabPageStaff.ResumeLayout(false);
            this.tabPageAuthor.ResumeLayout(false);
            this.tabPageInvestigator.ResumeLayout(false);
            this.tabPageMission.ResumeLayout(false);
            this.tabPageMission.PerformLayout();
            this.tabPageCompanyBackground.ResumeLayout(false);
            this.tabPageCompanyBackground.PerformLayout();
            this.tabPageFooter.ResumeLayout(false);
            this.tabPageFooter.PerformLayout();
            this.tabPageHeader.ResumeLayout(false);
            this.tabPageHeader.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
		#endregion

		/// <summary>
		/// Shared by the Add buttons on all three tabs. A new bio is appended to the shared
		/// collection, so it appears at the end of every list.
		/// </summary>
		private void DoAddBio()
		{
			string temp = "";
			EditText et = new EditText("Enter a bio for the member of staff", temp, null, false);
			if (et.ShowDialog() == DialogResult.OK)
			{
				_companyinfo.AddStaffBio(et.EditedText);
				PopulateStaff();
			}

		}

		/// <summary>
		/// Adding from the staff tab uses the same shared bio list as the author and investigator
		/// tabs.
		/// </summary>
		private void buttonAddStaffBio_Click(object sender, System.EventArgs e)
		{
			DoAddBio();
		}

		/// <summary>
		/// Because the lists are index-aligned, the selected position maps directly to StaffBios.
		/// </summary>
		private void buttonEditStaffBio_Click(object sender, System.EventArgs e)
		{
			int sel = checkedListBoxStaff.SelectedIndex;
			DoEditBio(sel);
		}

		/// <summary>
		/// sel is -1 when nothing is selected, and then nothing happens. The edited text replaces
		/// the bio at the same position in place. The lists are rebuilt even when the dialog is
		/// cancelled.
		/// </summary>
		private void DoEditBio(int sel)
		{
			if (sel >= 0)
			{
				string temp = _companyinfo.StaffBios[sel];
				EditText et = new EditText("Enter update the bio for the member of staff", temp, null, false);
				
				if (et.ShowDialog() == DialogResult.OK)
				{
					_companyinfo.StaffBios[sel] = et.EditedText;
				}
				PopulateStaff();
			}

		}

		private void buttonDeleteStaffBio_Click(object sender, System.EventArgs e)
		{
			int sel = checkedListBoxStaff.SelectedIndex;
			DoDeleteBio(sel);
		}

		/// <summary>
		/// Shows the first 20 characters of the bio in the prompt. No is the default button, so
		/// pressing Enter does not delete.
		/// </summary>
		private void DoDeleteBio(int sel)
		{
			if (sel >= 0)
			{
				string temp = _companyinfo.StaffBios[sel];
				if (temp.Length > 20)
				{
					temp = temp.Substring(0, 20);
				}

				if (DialogResult.Yes == MessageBox.Show("Are you sure you want to remove '" + temp + "' from the Staff list?", "Remove", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
				{
					// RemoveAt shifts every later bio down one position. PopulateStaff then
					// reapplies the stored registry indices to those new positions.
					_companyinfo.StaffBios.RemoveAt(sel);
					PopulateStaff();
				}
			}
		}

        /// <summary>
        /// The author and investigator buttons reuse the staff bio helpers, because all three lists
        /// show the same bios.
        /// </summary>
        private void buttonAddAuthor_Click(object sender, System.EventArgs e)
        {
            DoAddBio();
        }

        private void buttonEditAuthor_Click(object sender, System.EventArgs e)
        {
            int sel = checkedListBoxAuthors.SelectedIndex;
            DoEditBio(sel);
        }

        private void buttonDeleteAuthor_Click(object sender, System.EventArgs e)
        {
            int sel = checkedListBoxAuthors.SelectedIndex;
            DoDeleteBio(sel);
        }

        private void buttonEditInvestigator_Click(object sender, System.EventArgs e)
        {
            int sel = checkedListBoxInvestigator.SelectedIndex;
            DoEditBio(sel);
        }

        private void buttonDeleteInvestigator_Click(object sender, System.EventArgs e)
        {
            int sel = checkedListBoxInvestigator.SelectedIndex;
            DoDeleteBio(sel);
        }

        private void buttonAddInvestigator_Click(object sender, System.EventArgs e)
        {
            DoAddBio();
        }

        /// <summary>
        /// For each list, joins the checked bios with a blank line after each one and builds a "i;"
        /// index string. For example, checking bios 0 and 2 in the staff list gives x = "0;2;" and
        /// w = bio0 + "\n\n" + bio2 + "\n\n". In this method x holds the staff indices, y the
        /// author indices and z the investigator indices.
        /// </summary>
        private void buttonNext_Click(object sender, System.EventArgs e)
		{
			string x = "";
            string y = "";
            string z = "";
            string w = "";

            foreach (int i in checkedListBoxStaff.CheckedIndices)
			{
                w += _companyinfo.StaffBios[i];
                w += "\n\n";

                x += i.ToString();
				x += ";";
			}

            // The tag is written even when nothing is checked, so STAFFBIOS then holds an empty
            // string.
            _report.TextSubstitutions.AddOld("STAFFBIOS", w);

            string temp7 = "";

            foreach (int i in checkedListBoxInvestigator.CheckedIndices)
            {
                temp7 += _companyinfo.StaffBios[i];
                temp7 += "\n\n";

                z += i.ToString();
                z += ";";
            }

            _report.TextSubstitutions.AddOld("INVESTIGATOR", temp7);

            string temp9 = "";

            foreach (int i in checkedListBoxAuthors.CheckedIndices)
            {
                temp9 += _companyinfo.StaffBios[i];
                temp9 += "\n\n";

                y += i.ToString();
                y += ";";
            }

            _report.TextSubstitutions.AddOld("AUTHOR", temp9);
            _report.TextSubstitutions.AddOld("COMPANY", textBoxCompanyName.Text);
            _report.TextSubstitutions.AddOld("COMPANYADDRESS", textBoxCompanyAddress.Text);
            _report.TextSubstitutions.AddOld("COMPANYPHONE", textBoxCompanyPhone.Text);
            _report.TextSubstitutions.AddOld("COMPANYMISSION", textBoxMissionStatement.Text);
            _report.TextSubstitutions.AddOld("COMPANYBACKGROUND", textBoxCompanyBackground.Text);
            _report.TextSubstitutions.AddOld("COMPANYCONTACT", textBoxCompanyContact.Text);
            // DATETIME is stamped with the time Next is pressed, not the time the form opened.
            _report.TextSubstitutions.AddOld("DATETIME", StringRelated.FormatDateTime(DateTime.Now));
            _report.TextSubstitutions.AddOld("COMPANYLOGOPATH", labelLogoPath.Text);
            _report.TextSubstitutions.AddOld("COVERPAGE", textBoxCoverPageText.Text);
            _report.TextSubstitutions.AddOld("REPORTTITLE", textBoxReportTitle.Text);
            _report.TextSubstitutions.AddOld("HEADER", textBoxHeaderText.Text);
            _report.TextSubstitutions.AddOld("FOOTER", textBoxFooterText.Text);

            // The full bio list is serialised, including bios that are not checked. The
            // constructor reads it back on the next run.
            string temp1 = _companyinfo.XML();

            _report.TextSubstitutions.AddOld("STAFFXML", temp1);
            // Saves substitutions before the registry writes and before any elements are added. A
            // Cancel press skips all of this.
            _report.TextSubstitutions.Save();

            // These strings are what PopulateStaff reads to restore check marks on the next run.
            RegistryRelated.WriteRENTALIXRegistryItem("ReportWiz_Staff", x);
            RegistryRelated.WriteRENTALIXRegistryItem("ReportWiz_Author", y);
            RegistryRelated.WriteRENTALIXRegistryItem("ReportWiz_Investigator", z);

            // Elements are appended in this order: cover, header, footer, the "Company
            // Information" heading, contact details, background, mission, staff, investigator and
            // authors. The <<TAG>> texts are placeholders filled from the substitutions saved
            // above.
            if (_addelements)
            {
                if (checkBoxIncludeCover.Checked)
                {
                    _report.Add(new Report_Cover());
                }

                if (checkBoxIncludeHeader.Checked)
                {
                    _report.Add(new Report_Header());
                }

                if (checkBoxIncludeFooter.Checked)
                {
                    _report.Add(new Report_Footer(checkBoxAddPageNums.Checked));
                }

                // The heading and the contact block are always added in add mode. Only the
                // sections after them depend on check boxes or on checked lists.
                _report.Add(new Report_Text("", "Company Information", FontType.Heading1, FontType.Normal, Report_Text_Storage.LinkTypes.Company));
                _report.Add(new Report_Text("<<COMPANY>>\n<<COMPANYADDRESS>>\n<<COMPANYCONTACT>>", "Company Contact", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Company));

                if (checkBoxIncludeBackground.Checked)
                {
                    _report.Add(new Report_Text("<<COMPANYBACKGROUND>>", "Company Background", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Company));
                }
                if (checkBoxIncludeMissionStatement.Checked)
                {
                    _report.Add(new Report_Text("<<COMPANYMISSION>>", "Mission Statement", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Company));
                }
                // A non-empty index string means at least one bio was checked in that list. Empty
                // lists add no section.
                if (x.Length > 0)
                {
                    _report.Add(new Report_Text("<<STAFFBIOS>>", "Staff", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Company));
                }
                if (z.Length > 0)
                {
                    _report.Add(new Report_Text("<<INVESTIGATOR>>", "Investigator", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Company));
                }
                if (y.Length > 0)
                {
                    _report.Add(new Report_Text("<<AUTHOR>>", "Report Prepared By", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Company));
                }
			}
			// Setting DialogResult closes the modal form. Callers see Yes on success and Cancel
			// from buttonExpert_Click.
			DialogResult = DialogResult.Yes;

		}

		/// <summary>
		/// This button is labelled "Cancel" and closes the form without saving any substitutions or
		/// registry values.
		/// </summary>
		private void buttonExpert_Click(object sender, System.EventArgs e)
		{
			DialogResult = DialogResult.Cancel;
		}

		/// <summary>
		/// Only changes the label. The chosen path is written as COMPANYLOGOPATH when Next is
		/// pressed, and closing the dialog without OK keeps the previous path.
		/// </summary>
		private void buttonSetLogo_Click(object sender, System.EventArgs e)
		{
            string message = "For best results please select a JPG or BMP graphic file that is no larger than 2\" by 2\" (or 300 by 300 pixels).";

            MessageBox.Show(message, "Select Logo", MessageBoxButtons.OK, MessageBoxIcon.Information);

            string temp = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
			OpenFileDialog openFileDialog1 = new OpenFileDialog();
            openFileDialog1.Filter = "Image (*.bmp,*.jpg)|*.bmp;*.jpg";
			openFileDialog1.FilterIndex = 0;
			openFileDialog1.InitialDirectory = temp;

			if (openFileDialog1.ShowDialog() == DialogResult.OK)
			{
				labelLogoPath.Text = openFileDialog1.FileName;
			}
		}

		/// <summary>
		/// The help assistant is shown modelessly, so the wizard stays usable while it is open.
		/// </summary>
		private void linkLabelAssist_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Assistant assist = new Assistant("help_companyinfo");
			assist.Show();
		}

        /// <summary>
        /// This is the handler for the Merge button on the cover page tab. It opens the merge
        /// dialog modally.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            Merge merge = new Merge();
            merge.ShowDialog();
        }
    }
}
