namespace com.PrineRex.RENTALIX
{
    using com.PrineRex.Utilities;
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    public class DownSampleForm : Form
    {
        private Button buttonOK;
        private Button buttonCancel;
        private CheckBox checkBox1;
        private TextBox textBoxSample;
        private Label label2;
        private Label label3;
        private System.ComponentModel.Container components;

        private int _sample;
        private bool _average;

        public DownSampleForm()
        {
            InitializeComponent();

            FormsRelated.StandardFormSettings(this);

            try
            {
                Microsoft.Win32.Registry.CurrentUser.GetValue(@"PrineRex\GarreLio_PC\LastSample");
            }
            catch
            {
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }


        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.textBoxSample = new System.Windows.Forms.TextBox();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.checkBox1 = new System.Windows.Forms.CheckBox();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // textBoxSample
            // 
            this.textBoxSample.Location = new System.Drawing.Point(300, 25);
            this.textBoxSample.Name = "textBoxSample";
            this.textBoxSample.Size = new System.Drawing.Size(48, 22);
            this.textBoxSample.TabIndex = 1;
            // 
            // buttonOK
            // 
            this.buttonOK.Location = new System.Drawing.Point(560, 163);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(90, 49);
            this.buttonOK.TabIndex = 2;
            this.buttonOK.Text = "OK";
            this.buttonOK.Click += new System.EventHandler(buttonOK_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.Location = new System.Drawing.Point(464, 163);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(90, 49);
            this.buttonCancel.TabIndex = 3;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.Click += new System.EventHandler(buttonCancel_Click);
            // 
            // checkBox1
            // 
            this.checkBox1.Location = new System.Drawing.Point(19, 65);
            this.checkBox1.Name = "checkBox1";
            this.checkBox1.Size = new System.Drawing.Size(269, 27);
            this.checkBox1.TabIndex = 4;
            this.checkBox1.Text = "Average the reduced data values.";
            // 
            // label2
            // 
            this.label2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.label2.Location = new System.Drawing.Point(354, 28);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(190, 18);
            this.label2.TabIndex = 5;
            this.label2.Text = "(between 2 and 10)";
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(19, 28);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(269, 18);
            this.label3.TabIndex = 6;
            this.label3.Text = "Reduce data down to 1 sample out of: ";
            // 
            // DownSampleForm
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(684, 230);
            this.ControlBox = false;
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.checkBox1);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.textBoxSample);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Name = "DownSampleForm";
            this.Text = "Data Point Reduction";

            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        public bool Average
        {
            get { return this._average; }
        }

        public int Sample
        {
            get { return this._sample; }
        }
        private void buttonOK_Click(object sender, EventArgs e)
        {
            string s = this.textBoxSample.Text;
            try
            {
                this._average = this.checkBox1.Checked;
                this._sample = int.Parse(s);
                if ((this._sample <= 1) || (this._sample > 10))
                {
                    MessageBox.Show(this, "Please enter number between 2 and 10.", "Error", 
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                Microsoft.Win32.Registry.CurrentUser.SetValue(@"PrineRex\GarreLio_PC\LastSample", this._sample);
                this.DialogResult = DialogResult.OK;
            }
            catch
            {
                MessageBox.Show(this, "Please enter a valid number.", "Error", 
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        private void buttonCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }
    }
}
