/*
 * A dialog builds or edits the single Report_Equipment element of a report. It records which
 * equipment models and sensors were used, whether photos and sensor specifications are included,
 * and free text about other equipment. Init fills two checked lists and pre-checks rows from
 * several sources: calibration text and an equipment list read from the report's data path, a
 * platform guessed from logger equipment strings, and the selections stored in an existing
 * element. Next turns the checked rows back into comma-terminated strings, writes them into the
 * element's storage, and then updates the report at a known position or appends. The report
 * constructor finds any existing equipment element, so reopening the wizard edits that element
 * instead of adding a second one.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Text;

namespace com.PrineRex.Reports
{
    public class ReportWiz_AddEquipment : System.Windows.Forms.Form, IEditableDialog
    {
        private System.Windows.Forms.Button buttonCancel;
        private System.Windows.Forms.Button buttonNext;
        private System.Windows.Forms.CheckBox checkBoxAddPhoto;
        private System.Windows.Forms.TextBox textBoxCustomEquip;
        private System.Windows.Forms.Label label1;
        private System.ComponentModel.Container components;

        private System.Windows.Forms.CheckedListBox checkedListBoxEquipment;

        private ReportFile _report;
        /// <summary>
        /// Next maps checked row indices back to ModelNumbers by position, so the list must keep
        /// the order it had when Init filled the box.
        /// </summary>
        private Equipment _equipment;
        private ElectroChemicalSensors _electrochem;

        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.GroupBox groupBox2;

        /// <summary>
        /// This is the existing element whose storage supplies the preselections; if it is null,
        /// Next creates a new one.
        /// </summary>
        private Report_Equipment _element;
        private System.Windows.Forms.CheckBox checkBoxIncludeSensors;
        private System.Windows.Forms.ColorDialog colorDialog1;
        private System.Windows.Forms.Button buttonAddEquip;
        private System.Windows.Forms.CheckedListBox checkedListBoxSensors;

        private int _inplaceedit = -1;

        public ReportWiz_AddEquipment(ReportFile report)
        {
            _report = report;
            
            InitializeComponent();

            com.PrineRex.Utilities.FormsRelated.StandardFormSettings(this);

            ArrayList arr = null;
            com.PrineRex.Utilities.Platform platform = com.PrineRex.Utilities.Platform.Custom;
            string s = "";

            // Any failure while reading calibration info or guessing the platform falls back to
            // empty calibration text, so the dialog still opens.
            try
            {
                if (report.DataPath.Length > 0)
                {
                    s = CalibrationInfo.GetInfo(report.DataPath, out arr);
                    platform = BestGuessAtEquipment(report.DataPath);
                }
            }
            catch { s = ""; }


            Report_Equipment ge = new Report_Equipment();
            // FindType is given the type of a throwaway instance, so that an existing equipment
            // element, if there is one, provides the stored selections.
            _element = _report.FindType(ge.GetType()) as Report_Equipment;
            Init(s, arr, platform);
        }

        public ReportWiz_AddEquipment(Report_Equipment element)
        {
            _element = element;

            InitializeComponent();

            com.PrineRex.Utilities.FormsRelated.StandardFormSettings(this);

            // This constructor has no report, so Init uses only the element's own storage, and
            // Next adds and updates nothing.
            Init("", null, com.PrineRex.Utilities.Platform.Custom);
        }

        public void Init(string calinfo, ArrayList eqlist, com.PrineRex.Utilities.Platform platform)
        {
            _equipment = new Equipment();
            _electrochem = new ElectroChemicalSensors();
            string platfs = "";

            // Underscores and hyphens are removed from the platform name, so ADS1000_BE becomes
            // ADS1000BE and can be compared with model numbers that also have their hyphens
            // removed.
            if (platform != com.PrineRex.Utilities.Platform.Custom)
            {
                string ps = platform.ToString();
                for (int i = 0; i < ps.Length; i++)
                {
                    char c = ps[i];
                    if ((c != '_') && (c != '-'))
                    {
                        platfs += c;
                    }
                }
            }

            checkedListBoxEquipment.Items.Clear();
            // The checkbox is turned off before the sensors are listed, so its change handler
            // clears none of the checks restored below.
            checkedListBoxSensors.Items.Clear();
            // Turned off before the sensors are listed, so its change handler clears none of the
            // checks restored below.
            checkBoxIncludeSensors.Checked = false;

            string[] list = _equipment.ModelNumbers;

            string selequip="";
            string selsense="";

            if (_element != null)
            {
                Report_Equipment_Storage s = ( Report_Equipment_Storage ) _element.Storage;
                selequip = s.selectedequip;
                selsense = s.selectedsensors;
            }



            if (list != null)
            {
                for (int i = 0; i < list.Length; i++)
                {
                    // item2 is the model number without hyphens, used to match the calibration
                    // text and the platform; item keeps its hyphens and is used to match the
                    // stored selection and the equipment list.
                    string item = list[i];
                    string item2 = "";
                    for (int j = 0; j < item.Length; j++)
                    {
                        char c = item[j];
                        if (c != '-')
                        {
                            item2 += c;
                        }
                    }

                    // Each later test can only turn a check on, never off, so a row is checked if
                    // any source matches.
                    CheckState cs = CheckState.Unchecked;
                    // This is a substring search, so a model number that appears inside a longer
                    // one in the text also counts as a match.
                    if (calinfo.LastIndexOf(item2) >= 0)
                    {
                        cs = CheckState.Checked;
                    }
                    if (selequip.LastIndexOf(item) >= 0)
                    {
                        cs = CheckState.Checked;
                    }
                    if (platform != com.PrineRex.Utilities.Platform.Custom)
                    {
                        // This is a case-insensitive substring test, so the ADS1000 platform
                        // checks every model whose hyphen-free number contains ADS1000, including
                        // the ADS1000BE models.
                        if (item2.ToLower().IndexOf(platfs.ToLowerInvariant()) >= 0)
                        {
                            cs = CheckState.Checked;
                        }
                    }
                    if (eqlist != null)
                    {
                        for (int j = 0; j < eqlist.Count; j++)
                        {
                            string el = eqlist[j].ToString().ToLower();
                            // Only a prefix match counts: the equipment-list entry must start with
                            // the model number, written either with or without hyphens.
                            if ((el.IndexOf(item.ToLower()) == 0) || ((el.IndexOf(item2.ToLower()) == 0)))
                            {
                                cs = CheckState.Checked;
                                break;
                            }
                        }
                    }

                    // Rows show the short description rather than the model number, which is why
                    // Next maps indices back to ModelNumbers instead of reading the row text.
                    string itemtext = _equipment.GetShortDescription(item);
                    checkedListBoxEquipment.Items.Add(itemtext, cs);
                }
            }
            list = _electrochem.List;
            if (list != null)
            {
                for (int i = 0; i < list.Length; i++)
                {
                    string item = list[i];
                    CheckState cs = CheckState.Unchecked;
                    if (calinfo.LastIndexOf(item) >= 0)
                    {
                        cs = CheckState.Checked;
                    }
                    if (selsense.LastIndexOf(item) >= 0)
                    {
                        cs = CheckState.Checked;
                    }
                    // The sensors box is Sorted, so its rows may not follow List order; for that
                    // reason Next reads the sensor row text rather than the indices.
                    checkedListBoxSensors.Items.Add(item, cs);
                }
            }

            // The include checkbox was already false, so setting it false again raises no change
            // event and the sensor checks restored above survive. Only a stored sensors flag
            // enables the list, through the assignment below.
            checkedListBoxSensors.Enabled = false;
            checkBoxIncludeSensors.Checked = false;

            if (_element != null)
            {
                Report_Equipment_Storage s = (Report_Equipment_Storage)_element.Storage;
                if (s != null)
                {
                    textBoxCustomEquip.Text = s.custom;
                    checkBoxAddPhoto.Checked = s.photos;
                    if (s.sensors)
                    {
                        checkedListBoxSensors.Enabled = true;
                        // This assignment raises CheckedChanged, whose handler enables the list;
                        // the sensor checks are left as they are.
                        checkBoxIncludeSensors.Checked = true;
                    }
                }
            }
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                    components.Dispose();
            }
            base.Dispose( disposing );
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.buttonCancel = new System.Windows.Forms.Button();
            this.buttonNext = new System.Windows.Forms.Button();
            this.checkBoxAddPhoto = new System.Windows.Forms.CheckBox();
            this.textBoxCustomEquip = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.checkedListBoxEquipment = new System.Windows.Forms.CheckedListBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.checkBoxIncludeSensors = new System.Windows.Forms.CheckBox();
            this.checkedListBoxSensors = new System.Windows.Forms.CheckedListBox();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.colorDialog1 = new System.Windows.Forms.ColorDialog();
            this.buttonAddEquip = new System.Windows.Forms.Button();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(653, 466);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(90, 56);
            this.buttonCancel.TabIndex = 6;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
            // 
            // buttonNext
            // 
            this.buttonNext.Location = new System.Drawing.Point(750, 466);
            this.buttonNext.Name = "buttonNext";
            this.buttonNext.Size = new System.Drawing.Size(90, 56);
            this.buttonNext.TabIndex = 7;
            this.buttonNext.Text = "Next >>";
            this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
            // 
            // checkBoxAddPhoto
            // 
            this.checkBoxAddPhoto.AutoSize = true;
            this.checkBoxAddPhoto.Location = new System.Drawing.Point(19, 174);
            this.checkBoxAddPhoto.Name = "checkBoxAddPhoto";
            this.checkBoxAddPhoto.Size = new System.Drawing.Size(269, 21);
            this.checkBoxAddPhoto.TabIndex = 1;
            this.checkBoxAddPhoto.Text = "Check to include Photos of Equipment";
            // 
            // textBoxCustomEquip
            // 
            this.textBoxCustomEquip.AcceptsReturn = true;
            this.textBoxCustomEquip.Location = new System.Drawing.Point(19, 18);
            this.textBoxCustomEquip.Multiline = true;
            this.textBoxCustomEquip.Name = "textBoxCustomEquip";
            this.textBoxCustomEquip.Size = new System.Drawing.Size(787, 84);
            this.textBoxCustomEquip.TabIndex = 5;
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(43, 52);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(456, 23);
            this.label1.TabIndex = 0;
            this.label1.Text = "Please confirm the equipment used to collect data in this report.";
            // 
            // checkedListBoxEquipment
            // 
            this.checkedListBoxEquipment.CheckOnClick = true;
            this.checkedListBoxEquipment.ColumnWidth = 370;
            this.checkedListBoxEquipment.Location = new System.Drawing.Point(34, 25);
            this.checkedListBoxEquipment.MultiColumn = true;
            this.checkedListBoxEquipment.Name = "checkedListBoxEquipment";
            this.checkedListBoxEquipment.Size = new System.Drawing.Size(787, 123);
            this.checkedListBoxEquipment.TabIndex = 3;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.checkBoxIncludeSensors);
            this.groupBox1.Controls.Add(this.checkedListBoxSensors);
            this.groupBox1.Controls.Add(this.checkBoxAddPhoto);
            this.groupBox1.Location = new System.Drawing.Point(14, 6);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(826, 333);
            this.groupBox1.TabIndex = 8;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Equipment";
            // 
            // checkBoxIncludeSensors
            // 
            this.checkBoxIncludeSensors.AutoSize = true;
            this.checkBoxIncludeSensors.Location = new System.Drawing.Point(19, 198);
            this.checkBoxIncludeSensors.Name = "checkBoxIncludeSensors";
            this.checkBoxIncludeSensors.Size = new System.Drawing.Size(219, 21);
            this.checkBoxIncludeSensors.TabIndex = 3;
            this.checkBoxIncludeSensors.Text = "Include Sensor Specifications:";
            this.checkBoxIncludeSensors.CheckedChanged += new System.EventHandler(this.checkBox1_CheckedChanged);
            // 
            // checkedListBoxSensors
            // 
            this.checkedListBoxSensors.CheckOnClick = true;
            this.checkedListBoxSensors.ColumnWidth = 160;
            this.checkedListBoxSensors.Location = new System.Drawing.Point(19, 220);
            this.checkedListBoxSensors.MultiColumn = true;
            this.checkedListBoxSensors.Name = "checkedListBoxSensors";
            this.checkedListBoxSensors.Size = new System.Drawing.Size(787, 89);
            this.checkedListBoxSensors.Sorted = true;
            this.checkedListBoxSensors.TabIndex = 2;
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.textBoxCustomEquip);
            this.groupBox2.Location = new System.Drawing.Point(14, 346);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(826, 113);
            this.groupBox2.TabIndex = 1;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Supplemental Equipment Descriptions:";
            // 
            // buttonAddEquip
            // 
            this.buttonAddEquip.Location = new System.Drawing.Point(14, 466);
            this.buttonAddEquip.Name = "buttonAddEquip";
            this.buttonAddEquip.Size = new System.Drawing.Size(186, 56);
            this.buttonAddEquip.TabIndex = 9;
            this.buttonAddEquip.Text = "Add/Edit Equipment ";
            this.buttonAddEquip.UseVisualStyleBackColor = true;
            this.buttonAddEquip.Click += new System.EventHandler(this.buttonAddEquip_Click);
            // 
            // ReportWiz_AddEquipment
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(864, 534);
            this.ControlBox = false;
            this.Controls.Add(this.buttonAddEquip);
            this.Controls.Add(this.checkedListBoxEquipment);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonNext);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.groupBox2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "ReportWiz_AddEquipment";
            this.Text = "Equipment Summary";
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion

        private void buttonNext_Click(object sender, EventArgs e)
        {
            string s = "";
            string[] list = _equipment.ModelNumbers;
            // Each checked model is followed by a comma, so two models give "M1,M2,"; if nothing
            // is checked, the string is empty. An index with no matching model is skipped by the
            // catch.
            foreach (int k in checkedListBoxEquipment.CheckedIndices)
            {
                try
                {
                    string model = list[k];
                    s += model;
                    s += ",";
                }
                catch { }
            }

            string s2 = "";
            foreach (int k in checkedListBoxSensors.CheckedIndices)
            {
                string item = (string) checkedListBoxSensors.Items[k];
                s2 += item;
                s2 += ",";
            }


            // When no position has been given, the report is searched for an existing equipment
            // element so that Next replaces it rather than adding a duplicate.
            if (_inplaceedit < 0 && _report != null)
            {
                Report_Equipment ge = new Report_Equipment();
                _inplaceedit = _report.FindTypePos(ge.GetType());
            }

            // With no element to edit, a fresh one is created and appended at the end, and any
            // position found above is discarded.
            if (_element == null)
            {
                _element = new Report_Equipment();
                _inplaceedit = -1;
            }

            Report_Equipment_Storage data = (Report_Equipment_Storage) _element.Storage;

            data.custom = textBoxCustomEquip.Text;
            data.photos = checkBoxAddPhoto.Checked;
            data.selectedequip = s;
            data.selectedsensors = s2;
            data.sensors = checkBoxIncludeSensors.Checked;

            // A new element is built around the updated storage, and that new element is what goes
            // into the report.
            Report_Equipment element = new Report_Equipment(data);
             
            if (_report != null)
            {
                if (_inplaceedit >= 0)
                {
                    _report.Update(element, _inplaceedit);
                }
                else
                {
                    _report.Add(element);
                }
            }

            DialogResult = DialogResult.Yes;
        }

        private void checkBox1_CheckedChanged(object sender, EventArgs e)
        {
            if (checkBoxIncludeSensors.Checked == true)
            {
                checkedListBoxSensors.Enabled = true;
            }
            else
            {
                // Turning the option off clears every sensor check, so selections hidden in the
                // disabled list are not saved.
                foreach (int k in checkedListBoxSensors.CheckedIndices)
                {
                    checkedListBoxSensors.SetItemChecked(k, false);
                }
                checkedListBoxSensors.Enabled = false;
            }
        }

        private void buttonCancel_Click(object sender, EventArgs e)
        {

        }

        private void buttonAddEquip_Click(object sender, EventArgs e)
        {
            EditEquipment dlg = new EditEquipment();
            dlg.ShowDialog();
        }

        public void SetInPlaceEdit(IReportData data, int replacepos)
        {
            _inplaceedit = replacepos;
            try
            {
                // Any element found by the constructor is replaced with one built from the given
                // storage. Init then runs without calibration data or a platform, so the checks
                // come only from the stored values.
                _element = new Report_Equipment(data as Report_Equipment_Storage);
                Init("", null, com.PrineRex.Utilities.Platform.Custom);
            }
            catch (Exception)
            {
            }
        }

        public void DoEdit()
        {
            ShowDialog();
        }

        private com.PrineRex.Utilities.Platform BestGuessAtEquipment(string reppath)
        {
            // Each log location of the report is tried in turn; the first one whose equipment text
            // maps to a platform decides, and Custom is returned if none does.
            System.Collections.Specialized.StringCollection logpaths = com.PrineRex.FileLocation.Site.LocationList(reppath);
            foreach (string lp in logpaths)
            {
                string truelogpath = com.PrineRex.FileLocation.Site.TruePath(lp);
                StringBuilder equipment = com.PrineRex.Utilities.LoggerInfo.ExtractEquipment(truelogpath);
                com.PrineRex.Utilities.Platform platform = com.PrineRex.Utilities.Platform.Custom;
                if (equipment != null)
                {
                    string es = equipment.ToString().ToLower();
                    // Later tests override earlier ones, so the most specific match wins.
                    // "advancedsensepro" also contains "advancedsense", so "AdvancedSensePro" ends
                    // as ADS1000_Pro. "lap" and "tablet" both give Laptop, and "wolfpack"
                    // overrides every other match.
                    if (es.Contains("lap"))
                    {
                        platform = com.PrineRex.Utilities.Platform.Laptop;
                    }
                    if (es.Contains("tablet"))
                    {
                        platform = com.PrineRex.Utilities.Platform.Laptop;
                    }
                    if (es.Contains("advancedsense"))
                    {
                        platform = com.PrineRex.Utilities.Platform.ADS1000;
                    }
                    if (es.Contains("advancedsensebe"))
                    {
                        platform = com.PrineRex.Utilities.Platform.ADS1000_BE;
                    }
                    if (es.Contains("advancedsensepro"))
                    {
                        platform = com.PrineRex.Utilities.Platform.ADS1000_Pro;
                    }
                    if (es.Contains("wolfpack"))
                    {
                        platform = com.PrineRex.Utilities.Platform.WolfPack;
                    }
                    if (platform != com.PrineRex.Utilities.Platform.Custom)
                    {
                        return platform;
                    }
                }
            }
            return com.PrineRex.Utilities.Platform.Custom;
        }
    }
}
