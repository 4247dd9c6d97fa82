/*
 * Shows a caption and a block of text in a resizable window. The read-only monospace box grows
 * with the window, and Close or Escape shuts it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Shows a block of text (for example range statistics) in a read-only window the user can
	/// copy from.
	/// </summary>
	public class TextDisplay : System.Windows.Forms.Form
	{
		private System.Windows.Forms.TextBox textBoxText;
		private System.Windows.Forms.Button buttonClose;

		public TextDisplay(string caption, string text)
		{
			InitializeComponent();
			this.Text = caption;
			textBoxText.Text = text;
			// Puts the caret at the start with nothing selected.
			textBoxText.Select(0, 0);
		}

		private void buttonClose_Click(object sender, System.EventArgs e)
		{
			Close();
		}

		private void InitializeComponent()
		{
			this.textBoxText = new System.Windows.Forms.TextBox();
			this.buttonClose = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.textBoxText.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
				| System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.textBoxText.Location = new System.Drawing.Point(12, 12);
			this.textBoxText.Multiline = true;
			this.textBoxText.ReadOnly = true;
			this.textBoxText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.textBoxText.Size = new System.Drawing.Size(420, 260);
			this.textBoxText.Font = new System.Drawing.Font(FontFamily.GenericMonospace, 9f);
			this.buttonClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.buttonClose.Location = new System.Drawing.Point(357, 282);
			this.buttonClose.Size = new System.Drawing.Size(75, 25);
			this.buttonClose.Text = "Close";
			this.buttonClose.Click += new System.EventHandler(this.buttonClose_Click);
			this.CancelButton = this.buttonClose;
			this.ClientSize = new System.Drawing.Size(444, 319);
			this.Controls.AddRange(new System.Windows.Forms.Control[] { this.textBoxText, this.buttonClose });
			this.Name = "TextDisplay";
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
