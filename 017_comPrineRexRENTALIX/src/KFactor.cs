/*
 * Lists every column except the first, then reads a factor, a new name and a number of decimals. A
 * valid OK builds a MultiEquation from the factor, which the caller applies together with the
 * other properties.
 */
using System;
using System.Data;
using System.Globalization;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Asks for a column and a K-factor; Equation multiplies the column's values by it
	/// (Mathematics.ApplyEquation writes them to a new table).
	/// </summary>
	public class KFactor : System.Windows.Forms.Form
	{
		private ComboBox comboColumn;
		private TextBox textFactor;
		private TextBox textName;
		private NumericUpDown numericDecimals;
		private Button buttonOK;
		private Button buttonCancel;
		private com.PrineRex.Analysis.MultiEquation _equation;

		public KFactor(DataTable table)
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			// Column 0 is left out, so combo item i-1 is column i. This is why SelectedColumn adds
			// 1: the first item is column 1.
			for (int i = 1; i < table.Columns.Count; i++)
				comboColumn.Items.Add(table.Columns[i].ColumnName);
			if (comboColumn.Items.Count > 0)
				comboColumn.SelectedIndex = 0;
		}

		/// <summary>Null until OK is pressed with a valid factor.</summary>
		public com.PrineRex.Analysis.MultiEquation Equation
		{
			get { return _equation; }
		}

		/// <summary>The table column (1 and up) the factor applies to.</summary>
		public int SelectedColumn
		{
			get { return comboColumn.SelectedIndex + 1; }
		}

		public string NewName
		{
			get { return textName.Text.Trim(); }
		}

		public int Decimals
		{
			get { return (int)numericDecimals.Value; }
		}

		private void InitializeComponent()
		{
			Label l1 = new Label(), l2 = new Label(), l3 = new Label(), l4 = new Label();
			this.comboColumn = new ComboBox();
			this.textFactor = new TextBox();
			this.textName = new TextBox();
			this.numericDecimals = new NumericUpDown();
			this.buttonOK = new Button();
			this.buttonCancel = new Button();
			l1.Text = "Column:"; l1.SetBounds(12, 14, 100, 20);
			l2.Text = "K-Factor:"; l2.SetBounds(12, 44, 100, 20);
			l3.Text = "New name:"; l3.SetBounds(12, 74, 100, 20);
			l4.Text = "Decimals:"; l4.SetBounds(12, 104, 100, 20);
			this.comboColumn.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboColumn.SetBounds(116, 12, 200, 21);
			this.textFactor.Text = "1";
			this.textFactor.SetBounds(116, 42, 100, 20);
			this.textName.SetBounds(116, 72, 200, 20);
			this.numericDecimals.Minimum = 0;
			this.numericDecimals.Maximum = 10;
			this.numericDecimals.Value = 2;
			this.numericDecimals.SetBounds(116, 102, 60, 20);
			this.buttonOK.Text = "OK";
			this.buttonOK.SetBounds(160, 138, 75, 25);
			this.buttonOK.Click += new EventHandler(this.buttonOK_Click);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = DialogResult.Cancel;
			this.buttonCancel.SetBounds(242, 138, 75, 25);
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(330, 174);
			this.Controls.AddRange(new Control[] { l1, l2, l3, l4, comboColumn, textFactor, textName, numericDecimals, buttonOK, buttonCancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "K-Factor";
		}

		private void buttonOK_Click(object sender, EventArgs e)
		{
			double k;
			// Parsing uses the current culture, so "1,5" is accepted where the comma is the
			// decimal mark. NumberStyles.Float also allows exponents such as "2e3", while empty
			// text fails.
			if (comboColumn.SelectedIndex < 0 || !double.TryParse(textFactor.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out k))
			{
				MessageBox.Show("Please select a column and enter a number for the K-factor.", "K-Factor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				return;
			}
			// This is the only place the equation is set, so Cancel leaves Equation null. The
			// factor is the middle constructor argument and the other two are zero.
			_equation = new com.PrineRex.Analysis.MultiEquation(0, k, 0);
			this.DialogResult = DialogResult.OK;
		}
	}
}
