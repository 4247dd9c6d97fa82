/*
 * A dialog for choosing or typing a text-variable name. OK closes it only when the normalized name
 * is non-empty. Cancel closes it through CancelButton.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Picks a text variable (a substitution name) to insert into a text block, or names a new one.
	/// </summary>
	public class TextVariables : System.Windows.Forms.Form
	{
		/// <summary>
		/// The suggested names are shared by every instance and copied into the combo box at
		/// construction. The user may also type a name not in this list.
		/// </summary>
		private static readonly string[] _variables = {"COMPANY","COMPANYADDRESS","COMPANYPHONE","COMPANYCONTACT",
			"COMPANYMISSION","COMPANYBACKGROUND","STAFFBIOS","AUTHOR","INVESTIGATOR","CLIENTNAME","SITENAME",
			"SITEADDRESS","SITEINFO","REPORTTITLE","DATETIME"};

		private System.Windows.Forms.Label labelPrompt;
		private System.Windows.Forms.ComboBox comboBoxVariable;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;

		public TextVariables()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			comboBoxVariable.Items.AddRange(_variables);
		}

		/// <summary>
		/// Variable name in upper case, without the &lt;&lt; &gt;&gt; marks.
		/// </summary>
		public string Value
		{
			// The text is trimmed, then every '<' and '>' is removed and the result is
			// upper-cased. For example, " <<sitename>> " becomes "SITENAME". Inner spaces survive,
			// so "<<site name>>" becomes "SITE NAME".
			get { return comboBoxVariable.Text.Trim().Replace("<", "").Replace(">", "").ToUpper(); }
		}

		private void buttonOK_Click(object sender, EventArgs e)
		{
			// Checks the normalized name, so input made only of spaces or of angle brackets, such
			// as "<<>>", is rejected.
			if (Value.Length == 0)
			{
				MessageBox.Show("Please select or enter a variable name.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
				return;
			}
			DialogResult = System.Windows.Forms.DialogResult.OK;
		}

		private void InitializeComponent()
		{
			this.labelPrompt = new System.Windows.Forms.Label();
			this.comboBoxVariable = new System.Windows.Forms.ComboBox();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelPrompt.Location = new System.Drawing.Point(12, 10);
			this.labelPrompt.Size = new System.Drawing.Size(330, 45);
			this.labelPrompt.Text = "Select a text variable, or type the name of a new one. Its value is asked for when the report is generated.";
			this.comboBoxVariable.Location = new System.Drawing.Point(12, 60);
			this.comboBoxVariable.Size = new System.Drawing.Size(330, 24);
			this.buttonOK.Location = new System.Drawing.Point(152, 100);
			this.buttonOK.Size = new System.Drawing.Size(90, 28);
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			this.buttonCancel.Location = new System.Drawing.Point(252, 100);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(355, 140);
			this.Controls.Add(this.labelPrompt);
			this.Controls.Add(this.comboBoxVariable);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.buttonCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "TextVariables";
			this.Text = "Insert Text Variable";
			this.ResumeLayout(false);
		}
	}
}
