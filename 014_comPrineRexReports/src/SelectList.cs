/*
 * A dialog that shows a prompt and a list and returns the chosen entry. OK and a double-click on
 * the list close it with DialogResult.OK, but only when something is selected. Cancel closes it
 * through CancelButton. The caller reads Selection after the dialog closes.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Picks one entry of a list.
	/// </summary>
	public class SelectList : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label labelPrompt;
		private System.Windows.Forms.ListBox listBoxItems;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;

		public SelectList(string title, string prompt, string[] items)
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			this.Text = title;
			labelPrompt.Text = prompt;
			// A null array leaves the list empty, so OK can then only show the reminder.
			if (items != null)
			{
				listBoxItems.Items.AddRange(items);
			}
		}

		/// <summary>
		/// The entry chosen, or "" when none is.
		/// </summary>
		public string Selection
		{
			get { return listBoxItems.SelectedItem == null ? "" : listBoxItems.SelectedItem.ToString(); }
		}

		private void buttonOK_Click(object sender, EventArgs e)
		{
			// Returning without setting DialogResult keeps a modal dialog open, so the user stays
			// on the list.
			if (listBoxItems.SelectedIndex < 0)
			{
				MessageBox.Show("Please select an item from the list.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
				return;
			}
			DialogResult = System.Windows.Forms.DialogResult.OK;
		}

		private void InitializeComponent()
		{
			this.labelPrompt = new System.Windows.Forms.Label();
			this.listBoxItems = new System.Windows.Forms.ListBox();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelPrompt.Location = new System.Drawing.Point(12, 10);
			this.labelPrompt.Size = new System.Drawing.Size(360, 45);
			this.listBoxItems.Location = new System.Drawing.Point(12, 60);
			this.listBoxItems.Size = new System.Drawing.Size(360, 220);
			this.listBoxItems.DoubleClick += new System.EventHandler(this.buttonOK_Click);
			this.buttonOK.Location = new System.Drawing.Point(182, 290);
			this.buttonOK.Size = new System.Drawing.Size(90, 28);
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			this.buttonCancel.Location = new System.Drawing.Point(282, 290);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(385, 330);
			this.Controls.Add(this.labelPrompt);
			this.Controls.Add(this.listBoxItems);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.buttonCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "SelectList";
			this.ResumeLayout(false);
		}
	}
}
