namespace com.PrineRex.RENTALIX
{
    using com.PrineRex.Utilities;
    using System;
    using System.ComponentModel;
    using System.Data;
    using System.Drawing;
    using System.Windows.Forms;

    public class CompositeFiles : Form
    {
        private Button buttonSelect1;
        private Label label1;
        private Button buttonOK;
        private Button buttonCancel;
        private IContainer components;
        private ComboBox comboBoxParameter;
        private Label label3;
        private Label labelStatus;
        private Timer timerProcess;
        private ListBox listBox1;
        private Button buttonClear;
        private Label label2;
        private TextBox textBoxIntSecs;
        private Label label4;
        private Panel panelAdd;
        private Panel panelResults;
        private Label labelResults1;
        private Label labelResults2;
        private Button buttonDisplay;
        private ErrorLogger _logger;
        private DateTime _mindate = DateTime.MaxValue;
        private DateTime _maxdate = DateTime.MinValue;
        private DateTime _day = DateTime.MaxValue;
        private System.Collections.ArrayList _filelist = new System.Collections.ArrayList();
        private string _paramname = "";
        private DataTable _compositetable;
        private TimeSpan _intervalspan;

        public CompositeFiles(ErrorLogger logger)
        {
            this._logger = logger;
            this.InitializeComponent();
            FormsRelated.StandardFormSettings(this);
            this.panelAdd.Visible = true;
            this.panelResults.Visible = false;
            this.buttonDisplay.Visible = false;

            int intsecs = (int)RegistryRelated.GetRENTALIXRegistryItem("Composite:AvgInt", 30);
            this.textBoxIntSecs.Text = intsecs.ToString();
            this.labelStatus.Text = "Creates a new set of data for a parameter by averaging values within a time slice (defined by Interval Size for Averaging) for each file. The date is ignored and averaging is performed based on time of day only. The resultant table and graph will only show the time period that both files have in common.";
        }
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.buttonSelect1 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.comboBoxParameter = new System.Windows.Forms.ComboBox();
            this.label3 = new System.Windows.Forms.Label();
            this.labelStatus = new System.Windows.Forms.Label();
            this.timerProcess = new System.Windows.Forms.Timer(this.components);
            this.listBox1 = new System.Windows.Forms.ListBox();
            this.buttonClear = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.textBoxIntSecs = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.panelAdd = new System.Windows.Forms.Panel();
            this.panelResults = new System.Windows.Forms.Panel();
            this.labelResults1 = new System.Windows.Forms.Label();
            this.labelResults2 = new System.Windows.Forms.Label();
            this.buttonDisplay = new System.Windows.Forms.Button();
            this.panelAdd.SuspendLayout();
            this.panelResults.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonSelect1
            // 
            this.buttonSelect1.Location = new System.Drawing.Point(7, 3);
            this.buttonSelect1.Name = "buttonSelect1";
            this.buttonSelect1.Size = new System.Drawing.Size(93, 27);
            this.buttonSelect1.TabIndex = 1;
            this.buttonSelect1.Text = "Add File";
            this.buttonSelect1.Click += new System.EventHandler(this.buttonSelect1_Click);
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(10, 16);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(446, 19);
            this.label1.TabIndex = 3;
            this.label1.Text = "Select Files to Compare:";
            // 
            // buttonOK
            // 
            this.buttonOK.Location = new System.Drawing.Point(672, 317);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(88, 54);
            this.buttonOK.TabIndex = 4;
            this.buttonOK.Text = "OK";
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.Location = new System.Drawing.Point(578, 317);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(87, 54);
            this.buttonCancel.TabIndex = 5;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
            // 
            // comboBoxParameter
            // 
            this.comboBoxParameter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxParameter.FormattingEnabled = true;
            this.comboBoxParameter.Location = new System.Drawing.Point(227, 49);
            this.comboBoxParameter.Name = "comboBoxParameter";
            this.comboBoxParameter.Size = new System.Drawing.Size(200, 24);
            this.comboBoxParameter.TabIndex = 18;
            this.comboBoxParameter.SelectedIndexChanged += new System.EventHandler(this.comboBoxParameter_SelectedIndexChanged);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(8, 52);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(195, 17);
            this.label3.TabIndex = 19;
            this.label3.Text = "Select parameter to compare:";
            // 
            // labelStatus
            // 
            this.labelStatus.Location = new System.Drawing.Point(26, 283);
            this.labelStatus.Name = "labelStatus";
            this.labelStatus.Size = new System.Drawing.Size(545, 61);
            this.labelStatus.TabIndex = 20;
            this.labelStatus.Text = "Ready.";
            // 
            // timerProcess
            // 
            this.timerProcess.Interval = 200;
            this.timerProcess.Tick += new System.EventHandler(this.timerProcess_Tick);
            // 
            // listBox1
            // 
            this.listBox1.FormattingEnabled = true;
            this.listBox1.ItemHeight = 16;
            this.listBox1.Location = new System.Drawing.Point(14, 38);
            this.listBox1.Name = "listBox1";
            this.listBox1.Size = new System.Drawing.Size(746, 68);
            this.listBox1.TabIndex = 21;
            // 
            // buttonClear
            // 
            this.buttonClear.Location = new System.Drawing.Point(107, 3);
            this.buttonClear.Name = "buttonClear";
            this.buttonClear.Size = new System.Drawing.Size(92, 27);
            this.buttonClear.TabIndex = 22;
            this.buttonClear.Text = "Clear";
            this.buttonClear.Click += new System.EventHandler(this.buttonClear_Click);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(8, 85);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(158, 17);
            this.label2.TabIndex = 24;
            this.label2.Text = "Alignment Window Size:";
            // 
            // textBoxIntSecs
            // 
            this.textBoxIntSecs.Location = new System.Drawing.Point(191, 81);
            this.textBoxIntSecs.MaxLength = 2;
            this.textBoxIntSecs.Name = "textBoxIntSecs";
            this.textBoxIntSecs.Size = new System.Drawing.Size(48, 22);
            this.textBoxIntSecs.TabIndex = 25;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(246, 85);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(61, 17);
            this.label4.TabIndex = 26;
            this.label4.Text = "seconds";
            // 
            // panelAdd
            // 
            this.panelAdd.Controls.Add(this.buttonClear);
            this.panelAdd.Controls.Add(this.label4);
            this.panelAdd.Controls.Add(this.buttonSelect1);
            this.panelAdd.Controls.Add(this.textBoxIntSecs);
            this.panelAdd.Controls.Add(this.comboBoxParameter);
            this.panelAdd.Controls.Add(this.label2);
            this.panelAdd.Controls.Add(this.label3);
            this.panelAdd.Location = new System.Drawing.Point(12, 152);
            this.panelAdd.Name = "panelAdd";
            this.panelAdd.Size = new System.Drawing.Size(452, 118);
            this.panelAdd.TabIndex = 27;
            // 
            // panelResults
            // 
            this.panelResults.Controls.Add(this.labelResults1);
            this.panelResults.Controls.Add(this.labelResults2);
            this.panelResults.Location = new System.Drawing.Point(14, 155);
            this.panelResults.Name = "panelResults";
            this.panelResults.Size = new System.Drawing.Size(746, 115);
            this.panelResults.TabIndex = 28;
            // 
            // labelResults1
            // 
            this.labelResults1.AutoSize = true;
            this.labelResults1.Location = new System.Drawing.Point(12, 67);
            this.labelResults1.Name = "labelResults1";
            this.labelResults1.Size = new System.Drawing.Size(55, 17);
            this.labelResults1.TabIndex = 0;
            this.labelResults1.Text = "Results";
            // 
            // labelResults2
            // 
            this.labelResults2.AutoSize = true;
            this.labelResults2.Location = new System.Drawing.Point(12, 33);
            this.labelResults2.Name = "labelResults2";
            this.labelResults2.Size = new System.Drawing.Size(55, 17);
            this.labelResults2.TabIndex = 1;
            this.labelResults2.Text = "Results";
            // 
            // buttonDisplay
            // 
            this.buttonDisplay.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.buttonDisplay.Location = new System.Drawing.Point(672, 317);
            this.buttonDisplay.Name = "buttonDisplay";
            this.buttonDisplay.Size = new System.Drawing.Size(88, 54);
            this.buttonDisplay.TabIndex = 28;
            this.buttonDisplay.Text = "Show";
            // 
            // CompositeFiles
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(786, 408);
            this.ControlBox = false;
            this.Controls.Add(this.listBox1);
            this.Controls.Add(this.labelStatus);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.buttonDisplay);
            this.Controls.Add(this.panelAdd);
            this.Controls.Add(this.panelResults);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CompositeFiles";
            this.Text = "Compare Files";
            this.panelAdd.ResumeLayout(false);
            this.panelAdd.PerformLayout();
            this.panelResults.ResumeLayout(false);
            this.panelResults.PerformLayout();
            this.ResumeLayout(false);

        }

        private void AddFile()
        {
            String d = System.Environment.GetFolderPath(
                          System.Environment.SpecialFolder.Personal);
            d += @"\GarreLio";

            String lastdir =
                (string)RegistryRelated.GetRENTALIXRegistryItem("LastPath", d);

            OpenFileDialog openFileDialog1 = new OpenFileDialog();

            openFileDialog1.Filter = "Location Files (*.loc)|*.loc;*.lcz";
            openFileDialog1.FilterIndex = 0;
            openFileDialog1.InitialDirectory = lastdir;
            openFileDialog1.Multiselect = true;
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                for (int t = 0; t < openFileDialog1.FileNames.Length; t++)
                {
                    String f1 = openFileDialog1.FileNames[t];
                    var loco = new com.PrineRex.Shared.Location.Location()
                    {
                        DebugMode = (int)RegistryRelated.GetRENTALIXRegistryItem("DEBUGMODE", 0) > 0
                    };
                    DataTable tt = loco.SafeReadSingleDataTable(f1);
                    DateTime t1, t2;
                    TimeSpan span;

                    DataRelated.TableDateAndSpan(tt, out t1, out t2, out span);

                    int last = f1.LastIndexOfAny(new char[] { '\\', '/' });
                    string path1 = f1.Substring(0, last);

                    string name1 = StringRelated.SensibleLocationName(f1);

                    string start1 = " (";
                    start1 += StringRelated.FormatDateTime(t1);
                    start1 += " to ";
                    start1 += StringRelated.FormatDateTime(t2);
                    start1 += ")";

                    TimeSpan mergespan;
                    mergespan = t2 - t1;

                    if (mergespan.TotalDays >= 1.0)
                    {
                        MessageBox.Show("Files for comparsion can not span multiple days.", "Multiple Day Detected",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return;
                    }

                    this._filelist.Add(f1);

                    string spans = "Duration: " + span.ToString();
                    listBox1.Items.Add(name1 + " " + start1 +
                        " " + spans +
                        " Rows:" + tt.Rows.Count.ToString());

                    RegistryRelated.WriteRENTALIXRegistryItem("LastPath", path1);
                    if (this._filelist.Count == 1)
                    {
                        for (int ss = 1; ss < tt.Columns.Count; ss++)
                        {
                            string columnname = tt.Columns[ss].ColumnName;
                            this.comboBoxParameter.Items.Add(columnname);
                        }
                    }
                    else
                    {
                        for (int i = this.comboBoxParameter.Items.Count - 1; i >= 0; i--)
                        {
                            if (tt.Columns.Contains((string)this.comboBoxParameter.Items[i]) == false)
                            {
                                this.comboBoxParameter.Items.RemoveAt(i);
                            }
                        }
                    }
                }
            }
        }

        private void buttonCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }

        public DataTable CompositeTable
        {
            get { return this._compositetable; }
        }
        public string Title
        {
            get { return "Comparison"; }
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            if (this._filelist.Count < 2)
            {
                MessageBox.Show("You must select at least 2 files to merge.", "Composite Files",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }

            if (this.comboBoxParameter.Items.Count == 0)
            {
                MessageBox.Show("The two files do not share any parameter / unit combinations in common, comparision is not possible.", "Error",
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            if (this._paramname.Length <= 0)
            {
                MessageBox.Show("Please select a parameter to compare from the list.", "Error",
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            int x = 0;

            if (!Int32.TryParse(this.textBoxIntSecs.Text, out x))
            {
                MessageBox.Show("Please enter a valid interval time.", "Error",
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            this._intervalspan = new TimeSpan(0, 0, x);
            RegistryRelated.WriteRENTALIXRegistryItem("Composite:AvgInt", x);

            this.panelAdd.Visible = false;
            this.listBox1.Enabled = false;
            this.buttonOK.Enabled = false;
            this.buttonSelect1.Enabled = false;
            this.labelStatus.Text = "Processing files.... This may take several minutes depending on the size and number of files.";
            this.Cursor = Cursors.WaitCursor;
            this.timerProcess.Enabled = true;

        }

        private void buttonSelect1_Click(object sender, EventArgs e)
        {
            AddFile();
        }

        private void comboBoxParameter_SelectedIndexChanged(object sender, EventArgs e)
        {
            int si = this.comboBoxParameter.SelectedIndex;
            if (si >= 0)
            {
                this._paramname = (string)this.comboBoxParameter.Items[si];
            }
        }

        private void timerProcess_Tick(object sender, EventArgs e)
        {
            try
            {
                this.timerProcess.Enabled = false;
                string msg = "";
                FileLocation.Composite cc = new FileLocation.Composite(this._logger);
                string[] files = new string[this._filelist.Count];
                for (int t = 0; t < this._filelist.Count; t++)
                {
                    files[t] = (string)this._filelist[t];
                }
                double mergeInt = (this._intervalspan.TotalSeconds * 2);

                this._compositetable = cc.MergeFiles_V2(files, this._paramname, "Comparison",
                    this._intervalspan, mergeInt, out msg);

                if (this._compositetable == null)
                {
                    MessageBox.Show("Can not compare files: " + msg, "Error",
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                    this.panelAdd.Visible = true;
                    this.buttonOK.Enabled = true;
                    this.buttonSelect1.Enabled = true;
                    this.labelStatus.Text = "Please select another set of files.";
                    this.listBox1.Enabled = true;
                    this.Cursor = Cursors.Default;
                    return;
                }

                this.labelResults1.Text = cc.ResultsStats;
                this.labelResults2.Text = "Time period in common with all files: " + cc.ResultsTimeInfo;
                this.buttonDisplay.Visible = true;
                this.labelStatus.Text = "Complete. Click the SHOW button to display results.";
                this.buttonOK.Visible = false;
                this.panelAdd.Visible = false;
                this.panelResults.Visible = true;
                this.Cursor = Cursors.Default;
                this.buttonDisplay.Select();
                if (cc.DumpRows >= (cc.AddRows * 2))
                {
                    MessageBox.Show("A large amount of rows were skipped." 
                        +" This is because GarreLio PC can not find values within your interval." 
                        +" Try increasing the Alignment Window Size for better results.", "Error",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception)
            {
                this.DialogResult = DialogResult.Cancel;
            }
        }

        private void buttonClear_Click(object sender, EventArgs e)
        {
            this._filelist.Clear();
            this.comboBoxParameter.Items.Clear();
            this.listBox1.Items.Clear();
        }
    }
}
