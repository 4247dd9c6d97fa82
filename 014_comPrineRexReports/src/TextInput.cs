using System;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Asks for one line of text. With required set, OK needs a non-blank entry.
	/// </summary>
	public class TextInput : System.Windows.Forms.Form
	{
		private bool _required;
		private System.Windows.Forms.Label labelPrompt;
		private System.Windows.Forms.TextBox textBoxValue;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;

		public TextInput(string title, string prompt, string start, bool required)
		{
			_required = required;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			this.Text = title;
			labelPrompt.Text = prompt;
			textBoxValue.Text = start;
		}

		public string Value
		{
			get { return textBoxValue.Text; }
		}

		public bool IsPassword
		{
			set { textBoxValue.UseSystemPasswordChar = value; }
		}

		private void buttonOK_Click(object sender, EventArgs e)
		{
			if (_required && textBoxValue.Text.Trim().Length == 0)
			{
				MessageBox.Show("Please enter a value.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
				return;
			}
			DialogResult = System.Windows.Forms.DialogResult.OK;
		}

		private void InitializeComponent()
		{
			this.labelPrompt = new System.Windows.Forms.Label();
			this.textBoxValue = new System.Windows.Forms.TextBox();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelPrompt.Location = new System.Drawing.Point(12, 10);
			this.labelPrompt.Size = new System.Drawing.Size(380, 60);
			this.textBoxValue.Location = new System.Drawing.Point(12, 75);
			this.textBoxValue.Size = new System.Drawing.Size(380, 24);
			this.buttonOK.Location = new System.Drawing.Point(202, 110);
			this.buttonOK.Size = new System.Drawing.Size(90, 28);
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			this.buttonCancel.Location = new System.Drawing.Point(302, 110);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(405, 150);
			this.Controls.Add(this.labelPrompt);
			this.Controls.Add(this.textBoxValue);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.buttonCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "TextInput";
			this.ResumeLayout(false);
		}
	}
}
