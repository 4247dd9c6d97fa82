/*
 * Holds one CO2 value in a text box, seeded from the registry setting OutdoorAirCO2 (400 when
 * unset), which can be replaced by the average of a chosen location file's CO2 column. OK accepts
 * only a non-negative number in the current culture, writes the text back to the registry and
 * closes, and the caller then reads OutdoorAirCO2.
 */
using System;
using System.Data;
using System.Globalization;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Analysis
{
	/// <summary>
	/// Asks for the outdoor-air CO2 level (ppm) for the ventilation alarm lines: typed in, or the
	/// mean of the CO2 column of an outdoor location file. The last value is kept as OutdoorAirCO2.
	/// </summary>
	public class OutdoorAir : System.Windows.Forms.Form
	{
		private TextBox textCO2;
		private string _filename;

		public OutdoorAir(string filename)
		{
			_filename = filename;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			textCO2.Text = RegistryRelated.GetRENTALIXRegistryItem("OutdoorAirCO2", "400").ToString();
		}

		public double OutdoorAirCO2
		{
			get
			{
				double d;
				// The result of TryParse is ignored, so text that does not parse gives 0. Only
				// after OK has validated the text is the value known to be good.
				double.TryParse(textCO2.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out d);
				return d;
			}
		}

		/// <summary>
		/// Fills in the mean of the first CO2 column ("carbon dioxide" or "co2" in its name) of a
		/// location file; false when the file has none.
		/// </summary>
		public bool ReadOutdoorFile(string path)
		{
			DataTable table = new com.PrineRex.Shared.Location.Location().SafeReadSingleDataTable(path);
			if (table == null)
				return false;
			// Lower-casing makes the match ignore case, so "CO2 (ppm)" is found through "co2".
			for (int i = 1; i < table.Columns.Count; i++)
			{
				string name = table.Columns[i].ColumnName.ToLower();
				if (!name.Contains("carbon dioxide") && !name.Contains("co2"))
					continue;
				double sum = 0;
				int n = 0;
				foreach (DataRow row in table.Rows)
				{
					// Only cells holding a double are counted, so DBNull cells drop out: 410,
					// empty, 430 averages to 420.
					if (row[i] is double)
					{
						sum += (double)row[i];
						n++;
					}
				}
				// Only the first matching column is tried; if it has no numbers, later CO2 columns
				// are not searched.
				if (n == 0)
					return false;
				// Math.Round rounds halves to even, so 420.5 gives 420. Formatting in the current
				// culture lets ok_Click parse the text back.
				textCO2.Text = Math.Round(sum / n, 0).ToString(CultureInfo.CurrentCulture);
				return true;
			}
			return false;
		}

		private void InitializeComponent()
		{
			Label l1 = new Label();
			Button file = new Button(), ok = new Button(), cancel = new Button();
			this.textCO2 = new TextBox();
			l1.Text = "Outdoor air CO2 (ppm):";
			l1.SetBounds(12, 14, 150, 20);
			this.textCO2.SetBounds(166, 12, 80, 20);
			file.Text = "From File...";
			file.SetBounds(12, 46, 100, 25);
			file.Click += new EventHandler(this.file_Click);
			ok.Text = "OK";
			ok.SetBounds(128, 82, 75, 25);
			ok.Click += new EventHandler(this.ok_Click);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.SetBounds(210, 82, 75, 25);
			this.AcceptButton = ok;
			this.CancelButton = cancel;
			this.ClientSize = new System.Drawing.Size(298, 118);
			this.Controls.AddRange(new Control[] { l1, textCO2, file, ok, cancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Outdoor Air";
		}

		private void file_Click(object sender, EventArgs e)
		{
			OpenFileDialog dlg = new OpenFileDialog();
			dlg.Filter = "Location Files (*.loc, *.lcz)|*.loc;*.lxx;*.lcz;*.ljh";
			dlg.Title = "Select Outdoor Air Location";
			if (_filename != null && _filename.Length > 0)
				dlg.InitialDirectory = DirectoryRelated.GetPath(_filename);
			// The file is read only after the dialog returns OK. A failed read leaves the current
			// text unchanged.
			if (dlg.ShowDialog() == DialogResult.OK && !ReadOutdoorFile(dlg.FileName))
				MessageBox.Show("Unable to find a CO2 ppm column in the selected file!", "Outdoor Air", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
		}

		private void ok_Click(object sender, EventArgs e)
		{
			double d;
			if (!double.TryParse(textCO2.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out d) || d < 0)
			{
				MessageBox.Show("Please enter the outdoor CO2 level in ppm.", "Outdoor Air", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				return;
			}
			// The text is stored as typed, not as the parsed number, and it seeds the box the next
			// time the dialog opens.
			RegistryRelated.WriteRENTALIXRegistryItem("OutdoorAirCO2", textCO2.Text);
			this.DialogResult = DialogResult.OK;
		}
	}
}
