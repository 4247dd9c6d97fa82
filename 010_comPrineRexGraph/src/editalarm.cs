/*
 * Dialog for editing named sets of preset alarms, each grid row holding a parameter, optional min
 * and max, a value type, a color name and a description. InitComboBox lists the sets, LoadStandard
 * reads the selected one into the grid, and SaveStandard writes it back through AutoAxisStandards.
 * The _shortstandardname and _currentstandardname fields hold the selected set's name and file
 * path and steer all three. Grid edits and line deletions raise _isdirty, and CheckChanges offers
 * to save before switching sets or closing.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

namespace com.PrineRex.Graph 
{
	public class EditAlarm : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button buttonCancel;
		private C1.Win.C1FlexGrid.C1FlexGrid c1FlexGridAlarms;
		private System.Windows.Forms.GroupBox groupBoxPresetAlarms;
		private System.Windows.Forms.ComboBox comboBoxAlarmSet;
		private System.Windows.Forms.LinkLabel linkLabelHelp;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
		private System.Windows.Forms.ToolStripMenuItem deleteStandardToolStripMenuItem;
		private System.Windows.Forms.Button buttonDelete;
		private System.Windows.Forms.Button buttonSave;
		/// <summary>
		/// Set by grid edits and row deletion, cleared by LoadStandard and a successful
		/// SaveStandard; CheckChanges prompts only while it is true.
		/// </summary>
		private bool _isdirty=false;
		/// <summary>
		/// Reported through the Color property; starts from the registry value and then follows the
		/// color name of the selected row.
		/// </summary>
		private System.Drawing.Color _color = System.Drawing.Color.Gray;
		/// <summary>
		/// File path of the current set, built from the short name by AutoAxisStandards.CreatePath.
		/// </summary>
		private string _currentstandardname = "";
		/// <summary>
		/// Name shown in the combo box; a value starting with '&lt;' marks the custom entry, for
		/// which SaveStandard first asks for a new name.
		/// </summary>
		private string _shortstandardname = "";
		public EditAlarm(ArrayList extraaxes) 
		{
			// The registry stores the color as an ARGB integer, with gray's ARGB as the fallback.
			int gray = (int)com.PrineRex.Utilities.RegistryRelated.GetRENTALIXRegistryItem("AlarmColor",System.Drawing.Color.Gray.ToArgb());
			_color = System.Drawing.Color.FromArgb(gray);

			InitializeComponent();

			com.PrineRex.Utilities.FormsRelated.StandardFormSettings(this);

			// Filling the combo box sets SelectedIndex, which raises SelectedIndexChanged and
			// loads that set into the grid before the column setup below runs.
			AutoAxisStandards.CreateDefaultStandards();
			string defaultstandard = AutoAxisStandards.GetDefaultStandard(false);
			InitComboBox(defaultstandard);

			string[] names = AutoAxisStandards.GetAlphabetizedParameters(extraaxes);
			// Parameter names are joined into the grid's '|' combo-list format; e.g.
			// {"CO2","Temp"} gives "CO2|Temp|" before the trailing bar is removed.
			string list = "";
			foreach (string s in names)
			{
				list += s;
				list += "|";
			}
			// Strips the trailing bar only when something was appended, so an empty name list
			// leaves an empty combo list.
			if (list.Length > 1)
				list = list.Remove(list.Length-1,1);

			// Six columns, none fixed: parameter, min, max, value type, color, description; column
			// 5 gets no combo list and stays free text.
			c1FlexGridAlarms.Cols.Count = 6;
			c1FlexGridAlarms.Cols.Fixed = 0;
			c1FlexGridAlarms.Cols[0].ComboList = list;
			string xlist = "";
			// The color column offers the keys of the alarm color table, joined the same way.
			System.Collections.IDictionaryEnumerator xenum = AutoAxisStandards.GetAlarmColors().GetEnumerator();
			while (xenum.MoveNext())
			{
				xlist += xenum.Key.ToString();
				xlist += "|";
			}
			if (xlist.Length > 1)
				xlist = xlist.Remove(xlist.Length-1,1);

			string vlist = "Measured|Above Outdoor Air|% Outdoor Air";
			c1FlexGridAlarms.Cols[4].ComboList = xlist;
			c1FlexGridAlarms.Cols[3].ComboList = vlist;
			c1FlexGridAlarms.Cols[0].Width = 150;
			c1FlexGridAlarms.Cols[1].Width = 60;
			c1FlexGridAlarms.Cols[2].Width = 60;
			c1FlexGridAlarms.Cols[3].Width = 90;
			c1FlexGridAlarms.Cols[4].Width = 60;
			c1FlexGridAlarms.Cols[0].DataType = typeof(String);
			c1FlexGridAlarms.Cols[1].DataType = typeof(double);
			c1FlexGridAlarms.Cols[2].DataType = typeof(double);
			c1FlexGridAlarms.Cols[3].DataType = typeof(String);
			c1FlexGridAlarms.Cols[4].DataType = typeof(String);
			c1FlexGridAlarms.Cols[5].DataType = typeof(String);
			// The grid itself neither adds nor deletes rows; SetEdit and LoadStandard set the row
			// count, and buttonDelete_Click removes lines.
			c1FlexGridAlarms.AllowAddNew = false;
			c1FlexGridAlarms.AllowDelete = false;
			c1FlexGridAlarms.ExtendLastCol = true;
			
			SetEdit();
			
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(EditAlarm));
			this.buttonCancel = new System.Windows.Forms.Button();
			this.c1FlexGridAlarms = new C1.Win.C1FlexGrid.C1FlexGrid();
			this.groupBoxPresetAlarms = new System.Windows.Forms.GroupBox();
			this.comboBoxAlarmSet = new System.Windows.Forms.ComboBox();
			this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.deleteStandardToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.buttonSave = new System.Windows.Forms.Button();
			this.linkLabelHelp = new System.Windows.Forms.LinkLabel();
			this.buttonDelete = new System.Windows.Forms.Button();
			((System.ComponentModel.ISupportInitialize)(this.c1FlexGridAlarms)).BeginInit();
			this.groupBoxPresetAlarms.SuspendLayout();
			this.contextMenuStrip1.SuspendLayout();
			this.SuspendLayout();
			// 
			// buttonCancel
			// 
			this.buttonCancel.Location = new System.Drawing.Point(852, 306);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(101, 26);
			this.buttonCancel.TabIndex = 6;
			this.buttonCancel.Text = "Close";
			this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
			// 
			// c1FlexGridAlarms
			// 
			this.c1FlexGridAlarms.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
			this.c1FlexGridAlarms.AllowEditing = false;
			this.c1FlexGridAlarms.ColumnInfo = "6,0,0,0,0,85,Columns:";
			this.c1FlexGridAlarms.ExtendLastCol = true;
			this.c1FlexGridAlarms.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
			this.c1FlexGridAlarms.Location = new System.Drawing.Point(14, 63);
			this.c1FlexGridAlarms.Name = "c1FlexGridAlarms";
			this.c1FlexGridAlarms.Rows.DefaultSize = 17;
			this.c1FlexGridAlarms.Rows.Fixed = 0;
			this.c1FlexGridAlarms.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
			this.c1FlexGridAlarms.Size = new System.Drawing.Size(791, 244);
			this.c1FlexGridAlarms.Styles = new C1.Win.C1FlexGrid.CellStyleCollection(resources.GetString("c1FlexGridAlarms.Styles"));
			this.c1FlexGridAlarms.TabIndex = 4;
			this.c1FlexGridAlarms.AfterSelChange += new C1.Win.C1FlexGrid.RangeEventHandler(this.c1FlexGridAlarms_AfterSelChange);
			this.c1FlexGridAlarms.AfterEdit += new C1.Win.C1FlexGrid.RowColEventHandler(this.c1FlexGridAlarms_AfterEdit);
			// 
			// groupBoxPresetAlarms
			// 
			this.groupBoxPresetAlarms.Controls.Add(this.c1FlexGridAlarms);
			this.groupBoxPresetAlarms.Controls.Add(this.comboBoxAlarmSet);
			this.groupBoxPresetAlarms.Location = new System.Drawing.Point(14, 14);
			this.groupBoxPresetAlarms.Name = "groupBoxPresetAlarms";
			this.groupBoxPresetAlarms.Size = new System.Drawing.Size(822, 325);
			this.groupBoxPresetAlarms.TabIndex = 3;
			this.groupBoxPresetAlarms.TabStop = false;
			this.groupBoxPresetAlarms.Text = "Preset Alarms";
			// 
			// comboBoxAlarmSet
			// 
			this.comboBoxAlarmSet.ContextMenuStrip = this.contextMenuStrip1;
			this.comboBoxAlarmSet.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxAlarmSet.FormattingEnabled = true;
			this.comboBoxAlarmSet.Location = new System.Drawing.Point(14, 22);
			this.comboBoxAlarmSet.Name = "comboBoxAlarmSet";
			this.comboBoxAlarmSet.Size = new System.Drawing.Size(791, 24);
			this.comboBoxAlarmSet.TabIndex = 2;
			this.comboBoxAlarmSet.SelectedIndexChanged += new System.EventHandler(this.comboBoxAlarmSet_SelectedIndexChanged);
			// 
			// contextMenuStrip1
			// 
			this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.deleteStandardToolStripMenuItem});
			this.contextMenuStrip1.Name = "contextMenuStrip1";
			this.contextMenuStrip1.Size = new System.Drawing.Size(148, 28);
			// 
			// deleteStandardToolStripMenuItem
			// 
			this.deleteStandardToolStripMenuItem.Name = "deleteStandardToolStripMenuItem";
			this.deleteStandardToolStripMenuItem.Size = new System.Drawing.Size(147, 24);
			this.deleteStandardToolStripMenuItem.Text = "Delete Set";
			this.deleteStandardToolStripMenuItem.Click += new System.EventHandler(this.deleteStandardToolStripMenuItem_Click);
			// 
			// buttonSave
			// 
			this.buttonSave.BackColor = System.Drawing.SystemColors.Control;
			this.buttonSave.Location = new System.Drawing.Point(852, 270);
			this.buttonSave.Name = "buttonSave";
			this.buttonSave.Size = new System.Drawing.Size(101, 26);
			this.buttonSave.TabIndex = 7;
			this.buttonSave.Text = "Save";
			this.buttonSave.UseVisualStyleBackColor = false;
			this.buttonSave.Click += new System.EventHandler(this.buttonSave_Click);
			// 
			// linkLabelHelp
			// 
			this.linkLabelHelp.Location = new System.Drawing.Point(851, 29);
			this.linkLabelHelp.Name = "linkLabelHelp";
			this.linkLabelHelp.Size = new System.Drawing.Size(97, 54);
			this.linkLabelHelp.TabIndex = 8;
			this.linkLabelHelp.TabStop = true;
			this.linkLabelHelp.Text = "Need help setting up Presets?";
			this.linkLabelHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelHelp_LinkClicked);
			// 
			// buttonDelete
			// 
			this.buttonDelete.Location = new System.Drawing.Point(852, 161);
			this.buttonDelete.Name = "buttonDelete";
			this.buttonDelete.Size = new System.Drawing.Size(101, 27);
			this.buttonDelete.TabIndex = 9;
			this.buttonDelete.Text = "Delete Line";
			this.buttonDelete.UseVisualStyleBackColor = true;
			this.buttonDelete.Click += new System.EventHandler(this.buttonDelete_Click);
			// 
			// EditAlarm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(968, 354);
			this.ControlBox = false;
			this.Controls.Add(this.buttonDelete);
			this.Controls.Add(this.linkLabelHelp);
			this.Controls.Add(this.buttonSave);
			this.Controls.Add(this.groupBoxPresetAlarms);
			this.Controls.Add(this.buttonCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "EditAlarm";
			this.Text = "Edit Alarms";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.AddAlarm_FormClosing);
			((System.ComponentModel.ISupportInitialize)(this.c1FlexGridAlarms)).EndInit();
			this.groupBoxPresetAlarms.ResumeLayout(false);
			this.contextMenuStrip1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		private void buttonOK_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.OK;
		}

		public Color Color
		{
			get
			{
				return this._color;			
			}
		}
		
		private void buttonCancel_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.Cancel;
		}

		/// <summary>
		/// Row 0 is the fixed caption row, so set entry i goes to grid row i+1. A limit stored as
		/// double.MinValue means unset and leaves its cell empty, matching what SaveStandard writes
		/// for blank limits.
		/// </summary>
		private void LoadStandard()
		{
			// Shrinking to one row first drops the cells left from the previously shown set.
			this.c1FlexGridAlarms.Rows.Count = 1;
			this.c1FlexGridAlarms.Rows.Fixed = 1;

			AutoAxisStandards standard = new AutoAxisStandards(_currentstandardname);
			_isdirty = false;
			int count = standard.Names.Length;
			this.c1FlexGridAlarms.Rows.Count = count+1;
			for (int i=0;i<count;i++)
			{
				c1FlexGridAlarms.Rows[i+1][0] = standard.Names[i];
				c1FlexGridAlarms.Rows[i+1][3] = standard.ValueTypes[i];
				c1FlexGridAlarms.Rows[i+1][4] = standard.Colors[i];
				c1FlexGridAlarms.Rows[i+1][5] = standard.Descriptions[i];

				double min = standard.Minimums[i];
				if (min != double.MinValue)
				{
					c1FlexGridAlarms.Rows[i+1][1] = min;
				}
				
				double max = standard.Maximums[i];
				if (max != double.MinValue)
				{
					c1FlexGridAlarms.Rows[i+1][2] = max;
				}
			}
			
		}

		/// <summary>
		/// The custom entry gets its own prompt because saving it asks for a name. After a save the
		/// combo box is rebuilt with the saved name selected, which raises SelectedIndexChanged
		/// again.
		/// </summary>
		private void CheckChanges()
		{
			if (_isdirty)
			{
				if (this._shortstandardname.StartsWith("<"))
				{
					if (DialogResult.Yes == MessageBox.Show("Would you like to save this un-named Alarm Set?","Save",MessageBoxButtons.YesNo,MessageBoxIcon.Question,MessageBoxDefaultButton.Button1))
					{
						SaveStandard();
						InitComboBox(this._shortstandardname);
					}
				}
				else if (DialogResult.Yes == MessageBox.Show("Would you like to save changes to '"+this._shortstandardname+"'?","Save",MessageBoxButtons.YesNo,MessageBoxIcon.Question,MessageBoxDefaultButton.Button1))
				{
					SaveStandard();
					InitComboBox(this._shortstandardname);
				}
			}
		}

		/// <summary>
		/// Builds a set from every grid row below the caption row and writes it with both the short
		/// name and the path. Rows with an empty parameter are skipped, so blank rows add nothing.
		/// On the custom entry it stops if no name is given. A failure is shown in a message box
		/// and leaves _isdirty set.
		/// </summary>
		private void SaveStandard()
		{
			if (this._shortstandardname.StartsWith("<"))
			{
				if (!GetNewStandardName())
					return;
			}
			try
			{
				AutoAxisStandards standard = new AutoAxisStandards();
				for (int i=1;i<this.c1FlexGridAlarms.Rows.Count;i++)
				{
					string name = "";
					string min = "";
					string max = "";
					string description = "";
					string color = "";
					string type = "";

					if (c1FlexGridAlarms.Rows[i][0] != null)
						name = c1FlexGridAlarms.Rows[i][0].ToString();
					if (c1FlexGridAlarms.Rows[i][1] != null)
						min = c1FlexGridAlarms.Rows[i][1].ToString();
					if (c1FlexGridAlarms.Rows[i][2] != null)
						max = c1FlexGridAlarms.Rows[i][2].ToString();
					if (c1FlexGridAlarms.Rows[i][3] != null)
						type = c1FlexGridAlarms.Rows[i][3].ToString();
					if (c1FlexGridAlarms.Rows[i][4] != null)
						color = c1FlexGridAlarms.Rows[i][4].ToString();
					if (c1FlexGridAlarms.Rows[i][5] != null)
						description = c1FlexGridAlarms.Rows[i][5].ToString();

					// Empty or non-numeric limits become double.MinValue, the unset marker
					// LoadStandard checks; e.g. a blank Min saves as unset, while "12.5" saves as
					// 12.5.
					double minvalue;
					if (!double.TryParse(min,out minvalue))
						minvalue = double.MinValue;

					double maxvalue;
					if (!double.TryParse(max,out maxvalue))
						maxvalue = double.MinValue;

					name = name.Trim();
					min = min.Trim();
					max = max.Trim();
					description = description.Trim();
					color = color.Trim();
					type = type.Trim();
					if (name.Length > 0)
					{
						// Each entry is stored with the alias looked up for its parameter name.
						string alias = AutoAxisStandards.LookupAlias(name);
						standard.Add(name, alias, description, color, minvalue, maxvalue, type);
					}
				}

				standard.Save(_shortstandardname,_currentstandardname);
				_isdirty = false;
			}
			catch (Exception ex)
			{
				MessageBox.Show("The alarm set could not be saved.\n"+ex.Message,"Save",MessageBoxButtons.OK,MessageBoxIcon.Error);
			}
		}

		/// <summary>
		/// CheckChanges may save and rebuild the combo box, which changes its items and selection.
		/// The chosen entry is therefore found again by its text, and if its position moved it is
		/// reselected, so the nested SelectedIndexChanged call does the loading instead.
		/// </summary>
		private void comboBoxAlarmSet_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			int index = comboBoxAlarmSet.SelectedIndex;
			if (index >= 0)
			{	
				string target = (string)this.comboBoxAlarmSet.Items[index];
				CheckChanges();
				int newindex = this.comboBoxAlarmSet.Items.IndexOf(target);
				if (newindex != this.comboBoxAlarmSet.SelectedIndex)
				{
					if (newindex >= 0)
						this.comboBoxAlarmSet.SelectedIndex = newindex;
					return;
				}
				
				this._shortstandardname = (string)this.comboBoxAlarmSet.Items[index];
				this._currentstandardname = AutoAxisStandards.CreatePath(this._shortstandardname);

				if (!this._shortstandardname.StartsWith("<"))
				{
					LoadStandard();
					SetEdit();
				}
				else
				{
					// The custom entry starts from an empty grid: going to zero rows clears old
					// cells before blank rows and one fixed caption row are added.
					this.c1FlexGridAlarms.Rows.Count = 0;
					this.c1FlexGridAlarms.Rows.Fixed = 1;
					this.c1FlexGridAlarms.Rows.Count = 50;
					this.c1FlexGridAlarms.Rows.Fixed = 1;
					SetEdit();
				}
			}
		}

		/// <summary>
		/// On OK, points both name fields at the entered name. An existing file is deleted only
		/// after a Yes answer. No, Cancel, a cancelled input dialog or any file error returns false
		/// and leaves the fields unchanged.
		/// </summary>
		private bool GetNewStandardName()
		{
			com.PrineRex.Utilities.TextInput input = new com.PrineRex.Utilities.TextInput("Save New Set","Enter the name for the new set","",true);
			if (DialogResult.OK == input.ShowDialog())
			{
				string name = input.Value;

				string shortname = name;

				name = AutoAxisStandards.CreatePath(shortname);

				try
				{
					if (File.Exists(name))
					{
						if (DialogResult.Yes == MessageBox.Show("That set already exists. Would you like to overwrite it?","Set Exists",MessageBoxButtons.YesNoCancel,MessageBoxIcon.Question,MessageBoxDefaultButton.Button2))
						{
							File.Delete(name);
						}
						else
						{
							return false;
						}
					}


					_shortstandardname = shortname;
					_currentstandardname = name;
					return true;
				}
				catch
				{
					return false;
				}
			}		
			return false;
		}

		/// <summary>
		/// Looks up the current row's color name in the alarm color table; a lookup that fails
		/// gives red. Row 0 and an empty selection are ignored.
		/// </summary>
		private void c1FlexGridAlarms_AfterSelChange(object sender, C1.Win.C1FlexGrid.RangeEventArgs e)
		{
		
			try
			{
				int row = this.c1FlexGridAlarms.Selection.r1;
				if (row <= 0)
					return;
				string min = "";
				string max = "";
				string type = "";
				string color = "";
				string description= "";
				


				if (c1FlexGridAlarms.Rows[row][1] != null)
					min = c1FlexGridAlarms.Rows[row][1].ToString();
				if (c1FlexGridAlarms.Rows[row][2] != null)
					max = c1FlexGridAlarms.Rows[row][2].ToString();
				if (c1FlexGridAlarms.Rows[row][3] != null)
					type = c1FlexGridAlarms.Rows[row][3].ToString();
				if (c1FlexGridAlarms.Rows[row][4] != null)
					color = c1FlexGridAlarms.Rows[row][4].ToString();
				if (c1FlexGridAlarms.Rows[row][5] != null)
					description = c1FlexGridAlarms.Rows[row][5].ToString();

				try
				{
					Color c = (Color)AutoAxisStandards.GetAlarmColors()[color];
					this._color = c;
				}
				catch
				{
					this._color = Color.Red;
				}
			}
			catch
			{
			}
		}

		private void c1FlexGridAlarms_AfterEdit(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			this._isdirty = true;		
		}

		private void buttonSave_Click(object sender, System.EventArgs e)
		{
			SaveStandard();
		}

		/// <summary>
		/// Switches the grid to cell editing and resets it to 50 rows under one fixed caption row,
		/// then sets the six column captions.
		/// </summary>
		private void SetEdit()
		{
			this.c1FlexGridAlarms.AllowEditing = true;
			this.buttonSave.Visible = true;
			this.c1FlexGridAlarms.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell;
			this.c1FlexGridAlarms.Rows.Count = 50;
			this.c1FlexGridAlarms.Rows.Fixed = 1;
			this.c1FlexGridAlarms.Cols[0].Caption = "Parameter";
			this.c1FlexGridAlarms.Cols[1].Caption = "Min";
			this.c1FlexGridAlarms.Cols[2].Caption = "Max";
			this.c1FlexGridAlarms.Cols[3].Caption = "Value";
			this.c1FlexGridAlarms.Cols[4].Caption = "Color";
			this.c1FlexGridAlarms.Cols[5].Caption = "Description";

		}

		/// <summary>
		/// Each set file is shown without its folder, its extension and the "alarms_" prefix, and
		/// the custom entry is added last. The name matching preselect, ignoring case, is selected,
		/// otherwise the first entry; e.g. preselect "office" selects a file named alarms_Office.
		/// </summary>
		private void InitComboBox(string preselect)
		{
			this.comboBoxAlarmSet.Items.Clear();
			int pos = -1;
			string[] names = AutoAxisStandards.GetStandards();
			if (names != null)
			{
				foreach (string s in names)
				{
					string name = s;
					name = com.PrineRex.Utilities.DirectoryRelated.RemovePath(name);
					name = com.PrineRex.Utilities.DirectoryRelated.RemoveExt(name);
					name = name.Replace("alarms_","");
					int index = this.comboBoxAlarmSet.Items.Add(name);
					if (preselect.Length > 0)
					{
						if (preselect.ToLower().CompareTo(name.ToLower())==0)
							pos = index;
					}
				}
			}
			this.comboBoxAlarmSet.Items.Add("<Add Custom Alarm Set>");
			if (pos >= 0)
			{
				this.comboBoxAlarmSet.SelectedIndex = pos;
			}
			else
			{
				this.comboBoxAlarmSet.SelectedIndex = 0;
			}
		}

		/// <summary>
		/// Offers to save pending edits before the form goes away, then writes the selected set
		/// name to the registry under DefaultAlarmStandard.
		/// </summary>
		private void AddAlarm_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			this.CheckChanges();
			if (this._shortstandardname.Length>0)
			{
				com.PrineRex.Utilities.RegistryRelated.WriteRENTALIXRegistryItem("DefaultAlarmStandard",this._shortstandardname);
			}
		}

		private void linkLabelHelp_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			com.PrineRex.Utilities.Assistant assistant = new Utilities.Assistant("help_editalarms");
			assistant.Show();
		}

		/// <summary>
		/// Deletes the set's file after confirmation and removes its entry. A failed delete keeps
		/// the entry. Selecting index 0 afterwards loads the first entry.
		/// </summary>
		private void deleteStandardToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			int index = this.comboBoxAlarmSet.SelectedIndex;
			if (index >= 0)
			{	
				string text = (string)this.comboBoxAlarmSet.Items[index];
				string file = AutoAxisStandards.CreatePath(this._shortstandardname);
				if (DialogResult.Yes ==  MessageBox.Show("Are you sure you want to delete '"+text+"'?","Delete Set",MessageBoxButtons.YesNo,MessageBoxIcon.Question))
				{
					try
					{
						File.Delete(file);
						this.comboBoxAlarmSet.Items.RemoveAt(index);
					}
					catch
					{
					}
					this.comboBoxAlarmSet.SelectedIndex = 0;
					this.comboBoxAlarmSet.Refresh();
					
				}
			}		
		}

		private void buttonDelete_Click(object sender, System.EventArgs e)
		{
			// The selection counts inclusively from top to bottom; e.g. rows 3 to 5 give 3. A
			// negative top or bottom means no selection, and nothing is removed.
			int count = Math.Abs(c1FlexGridAlarms.Selection.TopRow - c1FlexGridAlarms.Selection.BottomRow)+1;
			if (c1FlexGridAlarms.Selection.TopRow<0 || c1FlexGridAlarms.Selection.BottomRow <0)
				count = 0;

			if (count>0)
			{
				int index = c1FlexGridAlarms.Selection.TopRow;
				c1FlexGridAlarms.Rows.RemoveRange(index,count);
				_isdirty = true;
			}
		}
	}
}
