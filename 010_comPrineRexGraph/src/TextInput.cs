/*
 * Collects one line of text. The constructor fills the caption, prompt and starting value, and the
 * caller shows the form modally, then reads Value after OK. Cancel and Escape return Cancel. Enter
 * goes through buttonOK_Click, which sets OK only when the required check passes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Asks the user for one line of text. When required is set, OK is refused while the entry is
	/// blank. IsPassword hides the typed characters.
	/// </summary>
	public class TextInput : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label labelPrompt;
		private System.Windows.Forms.TextBox textBoxValue;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;
		private bool _required;

		public TextInput(string caption, string prompt, string value, bool required)
		{
			InitializeComponent();
			this.Text = caption;
			labelPrompt.Text = prompt;
			textBoxValue.Text = value;
			_required = required;
		}

		public string Value
		{
			get { return textBoxValue.Text; }
		}

		public bool IsPassword
		{
			get { return textBoxValue.UseSystemPasswordChar; }
			set { textBoxValue.UseSystemPasswordChar = value; }
		}

		private void buttonOK_Click(object sender, System.EventArgs e)
		{
			// Whitespace counts as blank: with required set, "   " is refused. " a " is accepted,
			// and Value returns it untrimmed.
			if (_required && textBoxValue.Text.Trim().Length == 0)
			{
				MessageBox.Show("Please enter a value.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			DialogResult = DialogResult.OK;
		}

		private void InitializeComponent()
		{
			this.labelPrompt = new System.Windows.Forms.Label();
			this.textBoxValue = new System.Windows.Forms.TextBox();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelPrompt.Location = new System.Drawing.Point(12, 9);
			this.labelPrompt.Size = new System.Drawing.Size(370, 60);
			this.textBoxValue.Location = new System.Drawing.Point(12, 75);
			this.textBoxValue.Size = new System.Drawing.Size(370, 20);
			this.buttonOK.Location = new System.Drawing.Point(226, 108);
			this.buttonOK.Size = new System.Drawing.Size(75, 25);
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Location = new System.Drawing.Point(307, 108);
			this.buttonCancel.Size = new System.Drawing.Size(75, 25);
			this.buttonCancel.Text = "Cancel";
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(394, 145);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.labelPrompt, this.textBoxValue, this.buttonOK, this.buttonCancel});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "TextInput";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
