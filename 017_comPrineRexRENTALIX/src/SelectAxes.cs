/*
 * Fills two list boxes with the names of every table column after the first and preselects them.
 * The dialog closes with OK only when each list has a selection. The chosen positions are read
 * back as arrays of list indices.
 */
using System;
using System.Data;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Picks the columns to plot from a table. Axis numbers count the value columns only, so axis 0
	/// is table column 1.
	/// </summary>
	public class SelectAxes : System.Windows.Forms.Form
	{
		public enum AxesMode
		{
			NoTimeXY
		}

		private ListBox listPrimary;
		private ListBox listSecondary;
		private Label labelPrimary;
		private Label labelSecondary;
		private Button buttonOK;
		private Button buttonCancel;
		private AxesMode _mode;

		public SelectAxes(DataTable table, AxesMode mode, int preselect)
		{
			_mode = mode;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			// Starting at 1 leaves out column 0. A table with one column or none leaves both lists
			// empty, so OK always shows the warning.
			for (int i = 1; i < table.Columns.Count; i++)
			{
				listPrimary.Items.Add(table.Columns[i].ColumnName);
				listSecondary.Items.Add(table.Columns[i].ColumnName);
			}
			if (listPrimary.Items.Count > 0)
				listPrimary.SelectedIndex = 0;
			// If preselect is out of range, the second value column is used, or nothing when there
			// is only one. In that case OK warns.
			if (preselect >= 0 && preselect < listSecondary.Items.Count)
				listSecondary.SelectedIndex = preselect;
			else if (listSecondary.Items.Count > 1)
				listSecondary.SelectedIndex = 1;
		}

		public int[] PrimaryAxes
		{
			get { return Selected(listPrimary); }
		}

		public int[] SecondaryAxes
		{
			get { return Selected(listSecondary); }
		}

		/// <summary>
		/// The lists keep the default single selection, so each array has at most one index. It is
		/// empty when nothing is selected.
		/// </summary>
		private static int[] Selected(ListBox list)
		{
			int[] res = new int[list.SelectedIndices.Count];
			list.SelectedIndices.CopyTo(res, 0);
			return res;
		}

		private void InitializeComponent()
		{
			this.labelPrimary = new Label();
			this.labelSecondary = new Label();
			this.listPrimary = new ListBox();
			this.listSecondary = new ListBox();
			this.buttonOK = new Button();
			this.buttonCancel = new Button();
			this.labelPrimary.Text = "X Axis:";
			this.labelPrimary.SetBounds(12, 8, 180, 18);
			this.labelSecondary.Text = "Y Axis:";
			this.labelSecondary.SetBounds(204, 8, 180, 18);
			this.listPrimary.SetBounds(12, 28, 180, 160);
			this.listSecondary.SetBounds(204, 28, 180, 160);
			this.buttonOK.Text = "OK";
			this.buttonOK.SetBounds(228, 200, 75, 25);
			this.buttonOK.Click += new EventHandler(this.buttonOK_Click);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = DialogResult.Cancel;
			this.buttonCancel.SetBounds(310, 200, 75, 25);
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(396, 236);
			this.Controls.AddRange(new Control[] { labelPrimary, labelSecondary, listPrimary, listSecondary, buttonOK, buttonCancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Select Axes";
		}

		private void buttonOK_Click(object sender, EventArgs e)
		{
			if (listPrimary.SelectedIndex < 0 || listSecondary.SelectedIndex < 0)
			{
				MessageBox.Show("Please select a column for each axis.", "Select Axes", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				return;
			}
			this.DialogResult = DialogResult.OK;
		}
	}
}
