/*
 * Dialog that collects one alarm for a chart, either hand-entered or chosen from a list of preset
 * alarm standards. A hand-entered alarm is a line at one value or a zone between two values, and
 * it has a label and a color. The radio handlers set _isline, and that flag decides how OK
 * validates the input and what Add draws. After the dialog closes with OK, AddType tells which
 * button closed it. For AddToGraph, Add writes the alarm into the chart; for AddPreset, PresetPath
 * gives the chosen file. The color and the chosen preset name are saved in the registry for the
 * next time the dialog opens.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ChartFX.WinForms.Annotation;


namespace com.PrineRex.Graph
{
    public class AddAlarm : System.Windows.Forms.Form
    {
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.TextBox textBoxText;
        private System.Windows.Forms.TextBox textBoxValue;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.ColorDialog colorDialog;
        private System.Windows.Forms.Button buttonColor;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.GroupBox groupBoxAddAlarmsToGraph;
        private System.Windows.Forms.Button buttonCancel;

        /// <summary>
        /// Records which button closed the dialog with OK. It starts as AddToGraph, and
        /// buttonAddPreset_Click switches it to AddPreset.
        /// </summary>
        public enum AxisAddType
        {
            AddPreset = 0x00,
            AddToGraph = 0x01
        }
        public AxisAddType AddType { get { return _addtype; } }
        private AxisAddType _addtype = AxisAddType.AddToGraph;

        private GroupBox groupBoxPresetAlarms;
        private Label labelValue;
        private RadioButton radioButtonAlarmLine;
        private RadioButton radioButtonAlarmArea;
        private Label labelto;        
        private TextBox textBoxAlarmHi;
        private ComboBox comboBoxAlarmSet;
        private Label label1;
        private LinkLabel linkLabelHelp;
        
        /// <summary>
        /// True while the Alarm Line radio is checked. It decides whether OK checks the upper value
        /// and whether Add draws a line or a zone.
        /// </summary>
        bool _isline = true;
        private Button buttonAddPreset;
        Color _color = Color.Gray;
        /// <summary>
        /// _shortstandardname holds the preset's short name as shown in the combo box, and
        /// _currentstandardname holds the path built from it. Both stay empty until the combo box
        /// gets a selection.
        /// </summary>
        string _currentstandardname = "";
        string _shortstandardname="";

        public AddAlarm()
        {
            // The last alarm color is stored in the registry as an ARGB int, with gray as the
            // default. It is read before InitializeComponent, but it can only be applied to the
            // color button afterwards, once the button exists.
            int argb = (int)Utilities.RegistryRelated.GetRENTALIXRegistryItem("AlarmColor", Color.Gray.ToArgb());
            _color = Color.FromArgb(argb);

            InitializeComponent();
            Utilities.FormsRelated.StandardFormSettings(this);
          
            buttonColor.BackColor = _color;
            buttonColor.ForeColor = System.Drawing.Color.White;
            // The dialog starts in line mode, so the upper-value box and its "to" label stay
            // hidden until the zone radio is picked.
            radioButtonAlarmLine.Checked = true;
            labelValue.Text = "Value";
            textBoxAlarmHi.Visible = false;
            labelto.Visible = false;
            string defaultstandard = AutoAxisStandards.GetDefaultStandard(false);
            // Selecting the default preset here raises SelectedIndexChanged, because the designer
            // already wired that handler. That sets both preset names before the dialog is shown.
            InitComboBox(defaultstandard);
        }

        string Label
        {
            get
            {
                return textBoxText.Text;
            }
        }

        double Value
        {
            get
            {
                // Empty or unparseable text gives 0 because the parse exception is swallowed; for
                // example, "abc" returns 0.
                double t = 0;
                try
                {
                    t = double.Parse(textBoxValue.Text);
                }
                catch
                {

                }
                return t;
            }
        }

        /// <summary>
        /// Reads the same box as Value, which in zone mode holds one end of the range.
        /// </summary>
        double LoValue
        {
            get
            {
                double t = 0;
                try
                {
                    t = double.Parse(textBoxValue.Text);
                }
                catch
                {

                }
                return t;
            }
        }

        /// <summary>
        /// Reads the second box, which is shown only in zone mode, and falls back to 0 the same
        /// way.
        /// </summary>
        double HiValue
        {
            get
            {
                double t = 0;
                try
                {
                    t = double.Parse(textBoxAlarmHi.Text);
                }
                catch
                {

                }
                return t;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.labelValue = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.buttonOK = new System.Windows.Forms.Button();
            this.textBoxText = new System.Windows.Forms.TextBox();
            this.textBoxValue = new System.Windows.Forms.TextBox();
            this.colorDialog = new System.Windows.Forms.ColorDialog();
            this.buttonColor = new System.Windows.Forms.Button();
            this.label5 = new System.Windows.Forms.Label();
            this.groupBoxAddAlarmsToGraph = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.textBoxAlarmHi = new System.Windows.Forms.TextBox();
            this.labelto = new System.Windows.Forms.Label();
            this.radioButtonAlarmArea = new System.Windows.Forms.RadioButton();
            this.radioButtonAlarmLine = new System.Windows.Forms.RadioButton();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.groupBoxPresetAlarms = new System.Windows.Forms.GroupBox();
            this.buttonAddPreset = new System.Windows.Forms.Button();
            this.comboBoxAlarmSet = new System.Windows.Forms.ComboBox();
            this.linkLabelHelp = new System.Windows.Forms.LinkLabel();
            this.groupBoxAddAlarmsToGraph.SuspendLayout();
            this.groupBoxPresetAlarms.SuspendLayout();
            this.SuspendLayout();
            // 
            // labelValue
            // 
            this.labelValue.Location = new System.Drawing.Point(10, 82);
            this.labelValue.Name = "labelValue";
            this.labelValue.Size = new System.Drawing.Size(56, 16);
            this.labelValue.TabIndex = 2;
            this.labelValue.Text = "Value:";
            this.labelValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(10, 50);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(56, 16);
            this.label4.TabIndex = 1;
            this.label4.Text = "Text: ";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // buttonOK
            // 
            this.buttonOK.Location = new System.Drawing.Point(474, 77);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(131, 24);
            this.buttonOK.TabIndex = 5;
            this.buttonOK.Text = "Add Alarm to Graph";
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // textBoxText
            // 
            this.textBoxText.Location = new System.Drawing.Point(72, 49);
            this.textBoxText.Name = "textBoxText";
            this.textBoxText.Size = new System.Drawing.Size(533, 20);
            this.textBoxText.TabIndex = 2;
            // 
            // textBoxValue
            // 
            this.textBoxValue.Location = new System.Drawing.Point(72, 80);
            this.textBoxValue.Name = "textBoxValue";
            this.textBoxValue.Size = new System.Drawing.Size(80, 20);
            this.textBoxValue.TabIndex = 5;
            // 
            // buttonColor
            // 
            this.buttonColor.Location = new System.Drawing.Point(551, 19);
            this.buttonColor.Name = "buttonColor";
            this.buttonColor.Size = new System.Drawing.Size(54, 23);
            this.buttonColor.TabIndex = 0;
            this.buttonColor.Click += new System.EventHandler(this.buttonColor_Click);
            // 
            // label5
            // 
            this.label5.Location = new System.Drawing.Point(448, 22);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(94, 16);
            this.label5.TabIndex = 8;
            this.label5.Text = "Alarm Line Color: ";
            this.label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // groupBoxAddAlarmsToGraph
            // 
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.label1);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.buttonOK);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.textBoxAlarmHi);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.labelto);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.radioButtonAlarmArea);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.textBoxText);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.label4);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.radioButtonAlarmLine);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.buttonColor);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.label5);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.labelValue);
            this.groupBoxAddAlarmsToGraph.Controls.Add(this.textBoxValue);
            this.groupBoxAddAlarmsToGraph.Location = new System.Drawing.Point(12, 12);
            this.groupBoxAddAlarmsToGraph.Name = "groupBoxAddAlarmsToGraph";
            this.groupBoxAddAlarmsToGraph.Size = new System.Drawing.Size(620, 114);
            this.groupBoxAddAlarmsToGraph.TabIndex = 0;
            this.groupBoxAddAlarmsToGraph.TabStop = false;
            this.groupBoxAddAlarmsToGraph.Text = "Enter Alarm Information";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(295, 80);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(0, 13);
            this.label1.TabIndex = 10;
            // 
            // textBoxAlarmHi
            // 
            this.textBoxAlarmHi.Location = new System.Drawing.Point(192, 80);
            this.textBoxAlarmHi.Name = "textBoxAlarmHi";
            this.textBoxAlarmHi.Size = new System.Drawing.Size(80, 20);
            this.textBoxAlarmHi.TabIndex = 7;
            // 
            // labelto
            // 
            this.labelto.Location = new System.Drawing.Point(160, 82);
            this.labelto.Name = "labelto";
            this.labelto.Size = new System.Drawing.Size(23, 16);
            this.labelto.TabIndex = 6;
            this.labelto.Text = "to ";
            this.labelto.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // radioButtonAlarmArea
            // 
            this.radioButtonAlarmArea.AutoSize = true;
            this.radioButtonAlarmArea.Location = new System.Drawing.Point(128, 22);
            this.radioButtonAlarmArea.Name = "radioButtonAlarmArea";
            this.radioButtonAlarmArea.Size = new System.Drawing.Size(79, 17);
            this.radioButtonAlarmArea.TabIndex = 1;
            this.radioButtonAlarmArea.Text = "Alarm Zone";
            this.radioButtonAlarmArea.CheckedChanged += new System.EventHandler(this.radioButtonAlarmArea_CheckedChanged);
            // 
            // radioButtonAlarmLine
            // 
            this.radioButtonAlarmLine.AutoSize = true;
            this.radioButtonAlarmLine.Location = new System.Drawing.Point(12, 22);
            this.radioButtonAlarmLine.Name = "radioButtonAlarmLine";
            this.radioButtonAlarmLine.Size = new System.Drawing.Size(74, 17);
            this.radioButtonAlarmLine.TabIndex = 0;
            this.radioButtonAlarmLine.Text = "Alarm Line";
            this.radioButtonAlarmLine.CheckedChanged += new System.EventHandler(this.radioButtonAlarmLine_CheckedChanged);
            // 
            // buttonCancel
            // 
            this.buttonCancel.Location = new System.Drawing.Point(648, 177);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(85, 24);
            this.buttonCancel.TabIndex = 6;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
            // 
            // groupBoxPresetAlarms
            // 
            this.groupBoxPresetAlarms.Controls.Add(this.buttonAddPreset);
            this.groupBoxPresetAlarms.Controls.Add(this.comboBoxAlarmSet);
            this.groupBoxPresetAlarms.Location = new System.Drawing.Point(12, 144);
            this.groupBoxPresetAlarms.Name = "groupBoxPresetAlarms";
            this.groupBoxPresetAlarms.Size = new System.Drawing.Size(620, 57);
            this.groupBoxPresetAlarms.TabIndex = 3;
            this.groupBoxPresetAlarms.TabStop = false;
            this.groupBoxPresetAlarms.Text = "Or Use a Preset Alarm";
            // 
            // buttonAddPreset
            // 
            this.buttonAddPreset.Location = new System.Drawing.Point(474, 16);
            this.buttonAddPreset.Name = "buttonAddPreset";
            this.buttonAddPreset.Size = new System.Drawing.Size(131, 24);
            this.buttonAddPreset.TabIndex = 6;
            this.buttonAddPreset.Text = "Add Preset to Graph";
            this.buttonAddPreset.Click += new System.EventHandler(this.buttonAddPreset_Click);
            // 
            // comboBoxAlarmSet
            // 
            this.comboBoxAlarmSet.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxAlarmSet.FormattingEnabled = true;
            this.comboBoxAlarmSet.Location = new System.Drawing.Point(12, 19);
            this.comboBoxAlarmSet.Name = "comboBoxAlarmSet";
            this.comboBoxAlarmSet.Size = new System.Drawing.Size(449, 21);
            this.comboBoxAlarmSet.TabIndex = 2;
            this.comboBoxAlarmSet.SelectedIndexChanged += new System.EventHandler(this.comboBoxAlarmSet_SelectedIndexChanged);
            // 
            // linkLabelHelp
            // 
            this.linkLabelHelp.Location = new System.Drawing.Point(645, 28);
            this.linkLabelHelp.Name = "linkLabelHelp";
            this.linkLabelHelp.Size = new System.Drawing.Size(72, 22);
            this.linkLabelHelp.TabIndex = 8;
            this.linkLabelHelp.TabStop = true;
            this.linkLabelHelp.Text = "Need help?";
            this.linkLabelHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelHelp_LinkClicked);
            // 
            // AddAlarm
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(771, 246);
            this.ControlBox = false;
            this.Controls.Add(this.groupBoxAddAlarmsToGraph);
            this.Controls.Add(this.groupBoxPresetAlarms);
            this.Controls.Add(this.linkLabelHelp);
            this.Controls.Add(this.buttonCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "AddAlarm";
            this.Text = "Add Alarm";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.AddAlarm_FormClosing);
            this.groupBoxAddAlarmsToGraph.ResumeLayout(false);
            this.groupBoxAddAlarmsToGraph.PerformLayout();
            this.groupBoxPresetAlarms.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion



        private void buttonOK_Click(object sender, System.EventArgs e)
        {
            if (textBoxValue.Text.Length <= 0)
            {
                MessageBox.Show("Please enter a value for the alarm.", "Add Alarms", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            double hi;
            // In zone mode the upper text must parse as a double. The parsed number itself is
            // discarded; HiValue reads the text again later.
            if (!_isline && !double.TryParse(textBoxAlarmHi.Text, out hi))
            {
                MessageBox.Show("Please enter a valid upper value for the alarm zone.", "Add Alarms", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            // The color is saved only when a hand-entered alarm is accepted, so the next dialog
            // opens with it.
            Utilities.RegistryRelated.WriteRENTALIXRegistryItem("AlarmColor", _color.ToArgb());
            _addtype = AxisAddType.AddToGraph;
            DialogResult = DialogResult.OK;
        }

        public Color Color
        {
            get
            {
                return _color;
            }
        }

        private void buttonColor_Click(object sender, System.EventArgs e)
        {
            // If the color dialog is cancelled, both _color and the button swatch stay unchanged.
            if (colorDialog.ShowDialog(this) == DialogResult.OK)
            {
                _color = colorDialog.Color;
                buttonColor.BackColor = _color;
            }
        }

        private void buttonCancel_Click(object sender, System.EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
        }

        private void radioButtonAlarmLine_CheckedChanged(object sender, System.EventArgs e)
        {
            labelValue.Text = "Value";
            textBoxAlarmHi.Visible = false;
            labelto.Visible = false;
            _isline = true;
        }

        private void radioButtonAlarmArea_CheckedChanged(object sender, System.EventArgs e)
        {
            // Zone mode relabels the first box and shows the upper box, so the user enters "from"
            // and "to" values.
            labelValue.Text = "Range";
            textBoxAlarmHi.Visible = true;
            labelto.Visible = true;
            _isline = false;
        }

        /// <summary>
        /// Fills the next free slot of chart.ConstantLines or chart.Stripes. The ref counters serve
        /// as indices and are advanced, so repeated calls fill successive slots. A line uses one
        /// constant line; a zone uses one stripe and one constant line.
        /// </summary>
        public void Add(ref SoftwareFX.ChartFX.Wrapper.Chart chart, ref int constantlinecount, ref int striplinecount)
        {
            if (_isline)
            {
                SoftwareFX.ChartFX.Wrapper.ConstantLine cl = chart.ConstantLines[constantlinecount++];
                cl.Value = Value; cl.Color = Color; cl.Axis = SoftwareFX.ChartFX.Wrapper.AxisItem.Primary;
                cl.Text = Label;
                cl.Width = 2;
            }
            else
            {
                SoftwareFX.ChartFX.Wrapper.Stripe s = chart.Stripes[striplinecount++];
                s.From = LoValue; s.To = HiValue;
                s.Color = Color;
                s.Axis = SoftwareFX.ChartFX.Wrapper.AxisItem.Primary;

                // Places the zone label halfway between the two ends whatever their order. For
                // example, with lo 30 and hi 10: min 10, width 20, midvalue 20.
                double midvalue = Math.Min(LoValue, HiValue);
                double width = Math.Abs(Math.Max(LoValue, HiValue) - Math.Min(LoValue, HiValue));
                midvalue += width * 0.5;

                SoftwareFX.ChartFX.Wrapper.ConstantLine cl = chart.ConstantLines[constantlinecount++];
                cl.Value = midvalue; cl.Color = Color; cl.Axis = SoftwareFX.ChartFX.Wrapper.AxisItem.Primary;
                cl.Text = Label;
                // A zero-width constant line with the WithText flag carries the zone's label at
                // midvalue.
                cl.Width = 0;
                cl.Flags = SoftwareFX.ChartFX.Wrapper.ConstantFlag.WithText;
            }
        }

        private void comboBoxAlarmSet_SelectedIndexChanged(object sender, EventArgs e)
        {
          int which=  comboBoxAlarmSet.SelectedIndex;

          // SelectedIndex is -1 when nothing is selected, and in that case the previous names are
          // kept.
          if (which >= 0)
          {
              _shortstandardname = (string)comboBoxAlarmSet.Items[which];
              _currentstandardname = AutoAxisStandards.CreatePath(_shortstandardname);
          }
        }


        public string PresetPath
        {
            get
            {
                return _currentstandardname;
            }
        }

        /// <summary>
        /// Lists each standard under a short name with the path, the extension and every "alarms_"
        /// removed. The preselect name is matched without regard to case; an empty preselect or no
        /// match leaves nothing selected. If GetStandards returns null, the list stays empty.
        /// </summary>
        private void InitComboBox(string preselect)
        {
            comboBoxAlarmSet.Items.Clear();
            int selectindex = -1;
            string[] alarmstandards = AutoAxisStandards.GetStandards();
                if (alarmstandards!=null)
                {
                    foreach (string st in alarmstandards)
                    {
                        string shortname = st;
                        shortname = Utilities.DirectoryRelated.RemovePath(shortname);
                        shortname = Utilities.DirectoryRelated.RemoveExt(shortname);
                        shortname = shortname.Replace("alarms_", "");

                       
                       int id= comboBoxAlarmSet.Items.Add(shortname);

                       if ((preselect.Length > 0) && preselect.ToLower().CompareTo(shortname.ToLower()) == 0)
                       {
                           selectindex =id;
                       }
                    }
                }
            
                if (selectindex >= 0)
                {
                    comboBoxAlarmSet.SelectedIndex = selectindex;
                }
        }

        /// <summary>
        /// Runs on every close, whether OK or Cancel. It saves the preset name if one was ever
        /// selected, including one preselected at startup.
        /// </summary>
        private void AddAlarm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (_shortstandardname.Length >0)
            {
                Utilities.RegistryRelated.WriteRENTALIXRegistryItem("DefaultAlarmStandard", _shortstandardname);
            }
        }

        private void linkLabelHelp_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Opens the help window without blocking, so the dialog stays usable.
            Utilities.Assistant formTask = new Utilities.Assistant("help_addalarm");
            formTask.Show();
        }

        private void buttonAddPreset_Click(object sender, EventArgs e)
        {
            // A preset must be selected; after OK, PresetPath gives the path built from that
            // selection.
            if (_currentstandardname.Length < 0 || (comboBoxAlarmSet.SelectedIndex<0))
            {
                MessageBox.Show("Please select a preset.", "Add Alarms", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            _addtype = AxisAddType.AddPreset;
            DialogResult = DialogResult.OK;
        }



    }
}
