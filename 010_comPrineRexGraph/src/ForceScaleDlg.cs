/*
 * Lets the user pick one of the axes passed in, shows that axis's current minimum and maximum, and
 * writes a new range back to it. Both constructors hand their axis array to Setup as object[], so
 * AxisTitle, GetRange and SetRange test each axis at run time for the wrapper type and otherwise
 * cast it to the WinForms chart axis. Combo box items and _axes share indexes, so the change
 * handler can look up the chosen axis and fill the text boxes from it. OK parses both values,
 * requires min < max, sets the range and refreshes the chart before closing.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace com.PrineRex.Graph
{
	/// <summary>
	/// Sets the minimum and maximum of one of the graph's axes. The axes come from the graph
	/// (ChartFX wrapper axes, or chart axes for the strip graph); the chosen range is applied on OK.
	/// </summary>
	public class ForceScaleDlg : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label labelAxis;
		private System.Windows.Forms.ComboBox comboBoxAxis;
		private System.Windows.Forms.Label labelMin;
		private System.Windows.Forms.TextBox textBoxMin;
		private System.Windows.Forms.Label labelMax;
		private System.Windows.Forms.TextBox textBoxMax;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;
		/// <summary>
		/// Holds wrapper axes, WinForms chart axes or nulls, in the same order as the combo box
		/// items.
		/// </summary>
		private object[] _axes;
		private SoftwareFX.ChartFX.Wrapper.Chart _chart;

		public ForceScaleDlg(SoftwareFX.ChartFX.Wrapper.Chart chart, SoftwareFX.ChartFX.Wrapper.Axis[] axes)
		{
			Setup(chart, axes);
		}

		public ForceScaleDlg(SoftwareFX.ChartFX.Wrapper.Chart chart, ChartFX.WinForms.Axis[] axes)
		{
			Setup(chart, axes);
		}

		private void Setup(SoftwareFX.ChartFX.Wrapper.Chart chart, object[] axes)
		{
			// Must run first so the combo box exists. Setting SelectedIndex to 0 below fires the
			// change handler, which loads the first axis's range into the text boxes.
			InitializeComponent();
			_chart = chart;
			_axes = axes;
			foreach (object axis in _axes)
			{
				// A null axis still gets an empty entry, so item i still matches _axes[i].
				comboBoxAxis.Items.Add(axis == null ? "" : AxisTitle(axis));
			}
			if (comboBoxAxis.Items.Count > 0)
				comboBoxAxis.SelectedIndex = 0;
		}

		private static string AxisTitle(object axis)
		{
			SoftwareFX.ChartFX.Wrapper.Axis wa = axis as SoftwareFX.ChartFX.Wrapper.Axis;
			string title = wa != null ? wa.Title.Text : ((ChartFX.WinForms.Axis)axis).Title.Text;
			// An empty title would give a blank, unreadable entry, so a placeholder is shown
			// instead.
			return title.Length > 0 ? title : "(untitled axis)";
		}

		private void GetRange(object axis, out double min, out double max)
		{
			SoftwareFX.ChartFX.Wrapper.Axis wa = axis as SoftwareFX.ChartFX.Wrapper.Axis;
			if (wa != null) { min = wa.Min; max = wa.Max; return; }
			ChartFX.WinForms.Axis ca = (ChartFX.WinForms.Axis)axis;
			min = ca.Min; max = ca.Max;
		}

		private void SetRange(object axis, double min, double max)
		{
			SoftwareFX.ChartFX.Wrapper.Axis wa = axis as SoftwareFX.ChartFX.Wrapper.Axis;
			if (wa != null) { wa.Min = min; wa.Max = max; return; }
			ChartFX.WinForms.Axis ca = (ChartFX.WinForms.Axis)axis;
			ca.Min = min; ca.Max = max;
		}

		private void comboBoxAxis_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			object axis = _axes[comboBoxAxis.SelectedIndex];
			if (axis == null)
				return;
			double min, max;
			GetRange(axis, out min, out max);
			textBoxMin.Text = min.ToString();
			textBoxMax.Text = max.ToString();
		}

		private void buttonOK_Click(object sender, System.EventArgs e)
		{
			double min, max;
			if (comboBoxAxis.SelectedIndex < 0 || _axes[comboBoxAxis.SelectedIndex] == null)
				return;
			// Equal values are refused as well. For example, a minimum of 5 with a maximum of 5
			// shows the warning, and the dialog stays open.
			if (!double.TryParse(textBoxMin.Text, out min) || !double.TryParse(textBoxMax.Text, out max) || min >= max)
			{
				MessageBox.Show("Please enter a minimum that is less than the maximum.", "Force Scale",
					MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			SetRange(_axes[comboBoxAxis.SelectedIndex], min, max);
			// Redraws the chart so the new range shows at once.
			_chart.Refresh();
			DialogResult = DialogResult.OK;
		}

		private void InitializeComponent()
		{
			this.labelAxis = new System.Windows.Forms.Label();
			this.comboBoxAxis = new System.Windows.Forms.ComboBox();
			this.labelMin = new System.Windows.Forms.Label();
			this.textBoxMin = new System.Windows.Forms.TextBox();
			this.labelMax = new System.Windows.Forms.Label();
			this.textBoxMax = new System.Windows.Forms.TextBox();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelAxis.Name = "labelAxis";
			this.labelAxis.Location = new System.Drawing.Point(12, 15);
			this.labelAxis.Size = new System.Drawing.Size(60, 20);
			this.labelAxis.Text = "Axis:";
			this.comboBoxAxis.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxAxis.Name = "comboBoxAxis";
			this.comboBoxAxis.Location = new System.Drawing.Point(80, 12);
			this.comboBoxAxis.Size = new System.Drawing.Size(200, 21);
			this.comboBoxAxis.SelectedIndexChanged += new System.EventHandler(this.comboBoxAxis_SelectedIndexChanged);
			this.labelMin.Name = "labelMin";
			this.labelMin.Location = new System.Drawing.Point(12, 48);
			this.labelMin.Size = new System.Drawing.Size(60, 20);
			this.labelMin.Text = "Minimum:";
			this.textBoxMin.Name = "textBoxMin";
			this.textBoxMin.Location = new System.Drawing.Point(80, 45);
			this.textBoxMin.Size = new System.Drawing.Size(120, 20);
			this.labelMax.Name = "labelMax";
			this.labelMax.Location = new System.Drawing.Point(12, 78);
			this.labelMax.Size = new System.Drawing.Size(60, 20);
			this.labelMax.Text = "Maximum:";
			this.textBoxMax.Name = "textBoxMax";
			this.textBoxMax.Location = new System.Drawing.Point(80, 75);
			this.textBoxMax.Size = new System.Drawing.Size(120, 20);
			this.buttonOK.Name = "buttonOK";
			this.buttonOK.Location = new System.Drawing.Point(124, 110);
			this.buttonOK.Size = new System.Drawing.Size(75, 25);
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Location = new System.Drawing.Point(205, 110);
			this.buttonCancel.Size = new System.Drawing.Size(75, 25);
			this.buttonCancel.Text = "Cancel";
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(294, 147);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.labelAxis, this.comboBoxAxis, this.labelMin, this.textBoxMin,
				this.labelMax, this.textBoxMax, this.buttonOK, this.buttonCancel});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ForceScaleDlg";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Force Scale";
			this.ResumeLayout(false);
		}
	}
}
