/*
 * A wizard dialog lets the user pick one alarm standard from a drop-down and then adds a
 * Report_AutoAlarms element to a ReportFile, or replaces one in it. The list is filled from
 * AutoAxisStandards.GetStandards(), with each entry reduced to a bare name. SetInPlaceEdit matches
 * those same names, ignoring case, to preselect the standard of an existing element. Calling
 * SetInPlaceEdit before DoEdit makes Next replace the element at the given position instead of
 * appending. The Add/Edit Standard button opens the standard editor and rebuilds the list once it
 * closes.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using com.PrineRex.Utilities;
using com.PrineRex.Graph;

namespace com.PrineRex.Reports
{
    public class ReportWiz_AddAutoAlarms : System.Windows.Forms.Form, IEditableDialog
    {
        private ReportFile _report;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button buttonCancel;
        private System.Windows.Forms.Button buttonNext;
        private System.Windows.Forms.ComboBox comboBoxAlarmSet;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Label label2;

        /// <summary>
        /// A value of -1 means Next appends a new element; zero or more is the report position that
        /// Next replaces.
        /// </summary>
        private int _inplaceedit = -1;

        public ReportWiz_AddAutoAlarms(ReportFile reportfile)
        {
            _report = reportfile;
            
            InitializeComponent();

            AutoSize = false;

            FormsRelated.StandardFormSettings(this);

            label1.Text = "Select a standard below to automatically create alarm lines and zones on any automatically generated Bar and Trend graphs in your report. Make sure to add the standard at the TOP of the list, BEFORE any elements that display graphs.";
            label2.Text = "If you'd like to use different standards for different types of automatically generated graphs, include the appropriate Alarm Standard element before the element that displays a graph.";

            Init();
        }

        private void Init()
        {
            comboBoxAlarmSet.Items.Clear();

            // A null result from GetStandards gives an empty list rather than an exception. Each
            // entry goes through RemovePath and RemoveExt and then has every occurrence of
            // "alarms_" removed.
            foreach (string s in AutoAxisStandards.GetStandards() ?? new string[0])
            {
                string ss = s;
                ss = DirectoryRelated.RemovePath(ss);
                ss = DirectoryRelated.RemoveExt(ss);
                ss = ss.Replace("alarms_", "");
                comboBoxAlarmSet.Items.Add(ss);
            }
        }

        private void buttonNext_Click(object sender, EventArgs e)
        {
            string item = "";
            try
            {
                // SelectedIndex is -1 when nothing is chosen, so item stays empty and the error
                // box is shown instead of adding an element.
                int si = comboBoxAlarmSet.SelectedIndex;
                if (si >= 0)
                {
                    item = comboBoxAlarmSet.Items[si].ToString().Trim();
                }
                if (item.Length == 0)
                {
                    System.Windows.Forms.MessageBox.Show("Please select a standard.", "Auto Alarms", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
            }
            catch { }

            // The element stores only the trimmed display name, which is the same form
            // SetInPlaceEdit later compares against the list.
            Report_AutoAlarms element = new Report_AutoAlarms(item);

            if (_inplaceedit >= 0)
            {
                _report.Update(element, _inplaceedit);
            }
            else
            {
                _report.Add(element);
            }

            // Setting DialogResult closes the modal dialog opened by DoEdit; Cancel gets its
            // result from buttonCancel's own DialogResult.
            DialogResult = DialogResult.Yes;
        }

        public void SetInPlaceEdit(IReportData data, int replacepos)
        {
            // The position is stored before the lookup, so even if the data is not a
            // Report_AutoAlarms_Storage and the lookup throws, Next still replaces that position.
            _inplaceedit = replacepos;

            try
            {
                string standard;

                standard = (data as Report_AutoAlarms_Storage).standardname.ToLower();

                // The loop does not stop at the first match, so if two entries have the same name,
                // the last one ends up selected.
                for (int i = 0; i < comboBoxAlarmSet.Items.Count; i++)
                {
                    if (comboBoxAlarmSet.Items[i].ToString().ToLower().CompareTo(standard) == 0)
                    {
                        comboBoxAlarmSet.SelectedIndex = i;
                    }
                }
            }
            catch { }
        }

        public void DoEdit()
        {
            ShowDialog();
        }

        private void button1_Click(object sender, EventArgs e)
        {
            EditAlarm dlg = new EditAlarm(null);
            dlg.ShowDialog();
            // Init clears Items, so rebuilding the list after the editor shows new or renamed
            // standards but drops the current selection.
            Init();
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
            this.comboBoxAlarmSet = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.button1 = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(420, 265);
            this.buttonCancel.Margin = new System.Windows.Forms.Padding(4);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(100, 56);
            this.buttonCancel.TabIndex = 5;
            this.buttonCancel.Text = "Cancel";
            // 
            // buttonNext
            // 
            this.buttonNext.Location = new System.Drawing.Point(532, 265);
            this.buttonNext.Margin = new System.Windows.Forms.Padding(4);
            this.buttonNext.Name = "buttonNext";
            this.buttonNext.Size = new System.Drawing.Size(100, 56);
            this.buttonNext.TabIndex = 6;
            this.buttonNext.Text = "Next >>";
            this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
            // 
            // comboBoxAlarmSet
            // 
            this.comboBoxAlarmSet.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxAlarmSet.FormattingEnabled = true;
            this.comboBoxAlarmSet.Location = new System.Drawing.Point(20, 96);
            this.comboBoxAlarmSet.Margin = new System.Windows.Forms.Padding(4);
            this.comboBoxAlarmSet.Name = "comboBoxAlarmSet";
            this.comboBoxAlarmSet.Size = new System.Drawing.Size(580, 24);
            this.comboBoxAlarmSet.TabIndex = 7;
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(20, 21);
            this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(581, 54);
            this.label1.TabIndex = 8;
            // 
            // button1
            // 
            this.button1.Location = new System.Drawing.Point(20, 265);
            this.button1.Margin = new System.Windows.Forms.Padding(4);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(159, 56);
            this.button1.TabIndex = 9;
            this.button1.Text = "Add/Edit Standard";
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(20, 146);
            this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(608, 103);
            this.label2.TabIndex = 10;
            this.label2.Text = "label2";
            // 
            // ReportWiz_AddAutoAlarms
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(651, 334);
            this.ControlBox = false;
            this.Controls.Add(this.label2);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.comboBoxAlarmSet);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonNext);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.Name = "ReportWiz_AddAutoAlarms";
            this.Text = "Automatic Alarm Lines";
            this.ResumeLayout(false);

        }
        #endregion
    }
}
