/*
 * Lets a user browse sensor tip categories and their parameters held in a SensorTips store, and
 * add, edit or delete tips and categories. Choosing a category fills the parameter list through
 * PopulateParameters, which records the category in _category. Choosing a parameter records it in
 * _selectedparam. Button handlers check these two fields with CheckForCategory and
 * CheckForParameter before calling the store, and most changes end by reloading the lists through
 * Populate or PopulateParameters. Edit loads the stored tip, shows it in a RichEditText dialog and
 * writes back the edited RTF.
 */
using System;
using System.Drawing;
using System.Data;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	public class EditSensorTips : System.Windows.Forms.Form
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		private System.Windows.Forms.ListBox listBoxCategories;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ListBox listBoxParameters;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.LinkLabel linkLabelAssist;

		/// <summary>
		/// One store instance is shared by every handler for the life of the form.
		/// </summary>
		private SensorTips _tips = new SensorTips();
		/// <summary>
		/// Set only by PopulateParameters when a category row is selected. Populate does not reset
		/// it, so it keeps the last selected name after the category list is reloaded.
		/// </summary>
		private string _category = "";
		/// <summary>
		/// Set by the parameter list handler and cleared to "" by Populate and PopulateParameters,
		/// so Edit and Delete need a fresh pick after each reload.
		/// </summary>
		private string _selectedparam = "";
		private System.Windows.Forms.GroupBox groupBoxParameters;
		private System.Windows.Forms.Button buttonDelete;
		private System.Windows.Forms.Button buttonAdd;
		private System.Windows.Forms.Button buttonEdit;
		private System.Windows.Forms.GroupBox groupBoxCategories;
		private System.Windows.Forms.Button buttonDeleteCategory;
		private System.Windows.Forms.Button buttonNewCategory;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Label labelInstructions;




		public EditSensorTips()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			FormsRelated.StandardFormSettings(this);
			// Runs after InitializeComponent because it fills the list boxes that
			// InitializeComponent creates.
			Populate();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(EditSensorTips));
			this.listBoxCategories = new System.Windows.Forms.ListBox();
			this.label1 = new System.Windows.Forms.Label();
			this.listBoxParameters = new System.Windows.Forms.ListBox();
			this.label2 = new System.Windows.Forms.Label();
			this.linkLabelAssist = new System.Windows.Forms.LinkLabel();
			this.groupBoxParameters = new System.Windows.Forms.GroupBox();
			this.buttonDelete = new System.Windows.Forms.Button();
			this.buttonAdd = new System.Windows.Forms.Button();
			this.buttonEdit = new System.Windows.Forms.Button();
			this.groupBoxCategories = new System.Windows.Forms.GroupBox();
			this.buttonDeleteCategory = new System.Windows.Forms.Button();
			this.buttonNewCategory = new System.Windows.Forms.Button();
			this.buttonNext = new System.Windows.Forms.Button();
			this.labelInstructions = new System.Windows.Forms.Label();
			this.groupBoxParameters.SuspendLayout();
			this.groupBoxCategories.SuspendLayout();
			this.SuspendLayout();
			// 
			// listBoxCategories
			// 
			this.listBoxCategories.FormattingEnabled = true;
			this.listBoxCategories.ItemHeight = 16;
			this.listBoxCategories.Location = new System.Drawing.Point(28, 44);
			this.listBoxCategories.Margin = new System.Windows.Forms.Padding(4);
			this.listBoxCategories.Name = "listBoxCategories";
			this.listBoxCategories.Size = new System.Drawing.Size(851, 148);
			this.listBoxCategories.TabIndex = 0;
			this.listBoxCategories.SelectedIndexChanged += new System.EventHandler(this.listBoxCategories_SelectedIndexChanged);
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(24, 11);
			this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(149, 17);
			this.label1.TabIndex = 1;
			this.label1.Text = "Sensor Tip Categories";
			// 
			// listBoxParameters
			// 
			this.listBoxParameters.FormattingEnabled = true;
			this.listBoxParameters.ItemHeight = 16;
			this.listBoxParameters.Location = new System.Drawing.Point(28, 251);
			this.listBoxParameters.Margin = new System.Windows.Forms.Padding(4);
			this.listBoxParameters.MultiColumn = true;
			this.listBoxParameters.Name = "listBoxParameters";
			this.listBoxParameters.Size = new System.Drawing.Size(851, 132);
			this.listBoxParameters.Sorted = true;
			this.listBoxParameters.TabIndex = 2;
			this.listBoxParameters.SelectedIndexChanged += new System.EventHandler(this.listBoxParameters_SelectedIndexChanged);
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(24, 218);
			this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(81, 17);
			this.label2.TabIndex = 3;
			this.label2.Text = "Parameters";
			// 
			// linkLabelAssist
			// 
			this.linkLabelAssist.Location = new System.Drawing.Point(712, 5);
			this.linkLabelAssist.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.linkLabelAssist.Name = "linkLabelAssist";
			this.linkLabelAssist.Size = new System.Drawing.Size(168, 28);
			this.linkLabelAssist.TabIndex = 9;
			this.linkLabelAssist.TabStop = true;
			this.linkLabelAssist.Text = "Need some help?";
			this.linkLabelAssist.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.linkLabelAssist.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAssist_LinkClicked);
			// 
			// groupBoxParameters
			// 
			this.groupBoxParameters.Controls.Add(this.buttonDelete);
			this.groupBoxParameters.Controls.Add(this.buttonAdd);
			this.groupBoxParameters.Controls.Add(this.buttonEdit);
			this.groupBoxParameters.Location = new System.Drawing.Point(383, 450);
			this.groupBoxParameters.Margin = new System.Windows.Forms.Padding(4);
			this.groupBoxParameters.Name = "groupBoxParameters";
			this.groupBoxParameters.Padding = new System.Windows.Forms.Padding(4);
			this.groupBoxParameters.Size = new System.Drawing.Size(304, 69);
			this.groupBoxParameters.TabIndex = 14;
			this.groupBoxParameters.TabStop = false;
			this.groupBoxParameters.Text = "Parameters";
			// 
			// buttonDelete
			// 
			this.buttonDelete.Location = new System.Drawing.Point(202, 23);
			this.buttonDelete.Margin = new System.Windows.Forms.Padding(4);
			this.buttonDelete.Name = "buttonDelete";
			this.buttonDelete.Size = new System.Drawing.Size(89, 32);
			this.buttonDelete.TabIndex = 7;
			this.buttonDelete.Text = "Delete";
			this.buttonDelete.Click += new System.EventHandler(this.buttonDelete_Click);
			// 
			// buttonAdd
			// 
			this.buttonAdd.Location = new System.Drawing.Point(20, 23);
			this.buttonAdd.Margin = new System.Windows.Forms.Padding(4);
			this.buttonAdd.Name = "buttonAdd";
			this.buttonAdd.Size = new System.Drawing.Size(69, 32);
			this.buttonAdd.TabIndex = 5;
			this.buttonAdd.Text = "Add";
			this.buttonAdd.Click += new System.EventHandler(this.buttonAdd_Click);
			// 
			// buttonEdit
			// 
			this.buttonEdit.Location = new System.Drawing.Point(99, 23);
			this.buttonEdit.Margin = new System.Windows.Forms.Padding(4);
			this.buttonEdit.Name = "buttonEdit";
			this.buttonEdit.Size = new System.Drawing.Size(86, 32);
			this.buttonEdit.TabIndex = 6;
			this.buttonEdit.Text = "Edit";
			this.buttonEdit.Click += new System.EventHandler(this.buttonEdit_Click);
			// 
			// groupBoxCategories
			// 
			this.groupBoxCategories.Controls.Add(this.buttonDeleteCategory);
			this.groupBoxCategories.Controls.Add(this.buttonNewCategory);
			this.groupBoxCategories.Location = new System.Drawing.Point(28, 450);
			this.groupBoxCategories.Margin = new System.Windows.Forms.Padding(4);
			this.groupBoxCategories.Name = "groupBoxCategories";
			this.groupBoxCategories.Padding = new System.Windows.Forms.Padding(4);
			this.groupBoxCategories.Size = new System.Drawing.Size(307, 69);
			this.groupBoxCategories.TabIndex = 15;
			this.groupBoxCategories.TabStop = false;
			this.groupBoxCategories.Text = "Sensor Tip Categories";
			// 
			// buttonDeleteCategory
			// 
			this.buttonDeleteCategory.Location = new System.Drawing.Point(156, 23);
			this.buttonDeleteCategory.Margin = new System.Windows.Forms.Padding(4);
			this.buttonDeleteCategory.Name = "buttonDeleteCategory";
			this.buttonDeleteCategory.Size = new System.Drawing.Size(106, 32);
			this.buttonDeleteCategory.TabIndex = 10;
			this.buttonDeleteCategory.Text = "Delete";
			this.buttonDeleteCategory.Click += new System.EventHandler(this.buttonDeleteCategory_Click);
			// 
			// buttonNewCategory
			// 
			this.buttonNewCategory.Location = new System.Drawing.Point(12, 23);
			this.buttonNewCategory.Margin = new System.Windows.Forms.Padding(4);
			this.buttonNewCategory.Name = "buttonNewCategory";
			this.buttonNewCategory.Size = new System.Drawing.Size(136, 32);
			this.buttonNewCategory.TabIndex = 9;
			this.buttonNewCategory.Text = "New Category";
			this.buttonNewCategory.Click += new System.EventHandler(this.buttonNewCategory_Click);
			// 
			// buttonNext
			// 
			this.buttonNext.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.buttonNext.Location = new System.Drawing.Point(780, 464);
			this.buttonNext.Margin = new System.Windows.Forms.Padding(4);
			this.buttonNext.Name = "buttonNext";
			this.buttonNext.Size = new System.Drawing.Size(100, 51);
			this.buttonNext.TabIndex = 12;
			this.buttonNext.Text = "Close";
			// 
			// labelInstructions
			// 
			this.labelInstructions.Location = new System.Drawing.Point(24, 399);
			this.labelInstructions.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelInstructions.Name = "labelInstructions";
			this.labelInstructions.Size = new System.Drawing.Size(856, 32);
			this.labelInstructions.TabIndex = 16;
			this.labelInstructions.Text = resources.GetString("labelInstructions.Text");
			// 
			// EditSensorTips
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(908, 529);
			this.ControlBox = false;
			this.Controls.Add(this.labelInstructions);
			this.Controls.Add(this.groupBoxParameters);
			this.Controls.Add(this.groupBoxCategories);
			this.Controls.Add(this.buttonNext);
			this.Controls.Add(this.linkLabelAssist);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.listBoxParameters);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.listBoxCategories);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Margin = new System.Windows.Forms.Padding(4);
			this.Name = "EditSensorTips";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.Text = "Sensor Tips";
			this.groupBoxParameters.ResumeLayout(false);
			this.groupBoxCategories.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion

		private void Populate()
		{
			string [] categories = _tips.GetCategories();

			_selectedparam = "";

			// If GetCategories returns null, the category list is left empty and the early return
			// skips clearing the parameter list.
			listBoxCategories.Items.Clear();
			if (categories == null) return;
			foreach (string cat in categories)
			{
				listBoxCategories.Items.Add(cat);
			}
			listBoxParameters.Items.Clear();
		}

		private void buttonNewCategory_Click(object sender, System.EventArgs e)
		{
			TextInput results = new TextInput("New Category", "Enter a new Sensor Tip Category.", "", true);
			if (DialogResult.OK == results.ShowDialog())
			{
				string newcategory = results.Value;
				// Empty input is ignored and the lists are not reloaded.
				if (newcategory.Length > 0)
				{
					if (!_tips.AddCategory(newcategory))
					{
						MessageBox.Show("Unable to add Category. Category may exist or illegal characters may have been used in name.","Error",MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					// Reloads whether or not AddCategory succeeded.
					Populate();
				}
			}

		}

		private void PopulateParameters()
		{
			listBoxParameters.Items.Clear();
			_selectedparam = "";

			//get the selected item
			int index = listBoxCategories.SelectedIndex;
			// With no category row selected, the parameter list stays empty and _category keeps
			// its earlier value.
			if (index < 0) return;

			string cat = listBoxCategories.Items[index].ToString();

			_category = cat;

			string [] parameters = _tips.GetParametersForCategory(cat);
			if (parameters == null) return;
			foreach (string param in parameters)
			{
				listBoxParameters.Items.Add(param);
			}

		}

		private void listBoxCategories_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			PopulateParameters();

		}

		private void Edit(string category, string parameter)
		{
			try
			{
				string tip = _tips.GetSensorTip(category, parameter);
	
				if (tip == null) tip = "";
				// The prompt shows _category rather than the category argument; every caller here
				// passes _category, so the two match.
				RichEditText editor = new RichEditText("Enter the text for \"" + _category + " " + parameter + "\".", tip, null, false);
				if (DialogResult.OK == editor.ShowDialog())
				{
					if (!_tips.WriteTip(category, parameter, editor.EditedRTF))
					{
						MessageBox.Show("Unable to edit sensor tip.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					// Reloading clears the parameter list and _selectedparam, so the user must
					// pick again before the next edit.
					Populate();
				}
			}
			catch
			{
				// Any exception from reading the tip, showing the dialog or writing it back
				// produces this same message.
				MessageBox.Show("Unable to edit sensor tip.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}

		}

		private bool CheckForCategory()
		{
			bool ok = true;
			if (_category == null)  ok = false;

			if (_category.Length <= 0) ok = false;

			if (!ok)
			{
				// The message is shown here so callers only need to return on false.
				MessageBox.Show("Please select a Category from the top list.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			return ok;

		}

		private bool CheckForParameter()
		{
			bool ok = true;
			if (_selectedparam == null) ok = false;
			if (_selectedparam.Length <= 0) ok = false;
			if (!ok)
			{
				MessageBox.Show("Please select a Measurement Parameter from the bottom list.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			return ok;
		}

		private void buttonAdd_Click(object sender, System.EventArgs e)
		{
			if (!CheckForCategory()) return;

			//let user select a parameter from list of known parameters or type in a new one

			string [] parameters = _tips.GetAllKnownParameters();
			// If the store returns null, the button does nothing.
			if (parameters != null)
			{
				// The list is one longer than the known parameters, and the extra last slot holds
				// the custom entry; with 3 known parameters, index 3 is "<<CUSTOM>>".
				string [] list = new string [parameters.Length + 1];
				parameters.CopyTo(list, 0);
				list[list.Length-1] = "<<CUSTOM>>";
				SelectList dlg = new SelectList("Select Parameter", "Please select a Measurement Parameter from the list or select <<CUSTOM>> to create a new parameter.", list);
				if (DialogResult.OK == dlg.ShowDialog())
				{
					string strparam = dlg.Selection;
					// Any selection beginning with "<<" is treated as the custom choice.
					if (strparam.StartsWith("<<"))
					{
						//user wants to create his own
						TextInput ti = new TextInput("New Parameter","Please enter the name of the new Measurement Parameter.","",true);
						if (DialogResult.OK == ti.ShowDialog())
						{
							strparam = ti.Value;
						}
						else strparam = null;
					}
					// A cancelled prompt gives null and an empty name gives "", and neither one
					// opens the editor.
					if ((strparam != null) && (strparam.Length > 0))
					{
						Edit(_category, strparam);
					}

				}

			} 
			
		}

		private void buttonEdit_Click(object sender, System.EventArgs e)
		{
			if (!CheckForCategory()) return;

			if (!CheckForParameter()) return;

			Edit(_category, _selectedparam);
		}

		private void listBoxParameters_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			int index = listBoxParameters.SelectedIndex;
			// A selection index of -1 (nothing selected) leaves _selectedparam unchanged.
			if (index >= 0)
			{
				_selectedparam =listBoxParameters.Items[index].ToString();
			}
		}

		private void buttonDelete_Click(object sender, System.EventArgs e)
		{
			if (!CheckForCategory()) return;

			if (!CheckForParameter()) return;

			string msg = "Are you sure you want to delete \"" + _category +" " + _selectedparam +"\"?";

			if (DialogResult.Yes == MessageBox.Show(msg,"Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
			{
				_tips.DeleteTip(_category, _selectedparam);

				// Reloads the parameters of the same category row and clears _selectedparam. The
				// result of DeleteTip is not checked.
				PopulateParameters();
			}

		}

		private void buttonDeleteCategory_Click(object sender, System.EventArgs e)
		{
			if (!CheckForCategory()) return;

			string msg = "Are you sure you want to delete the Category \"" + _category +"\"?\nWARNING: This will remove all tips contained within this category!";

			if (DialogResult.Yes == MessageBox.Show(msg,"Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
			{
				// A second confirmation, because the store removes every tip in the category.
				if (DialogResult.Yes == MessageBox.Show("Really sure? This can not be undone!","Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
				{
					_tips.DeleteCategory(_category);
				}				
			}
			// Runs even when the user declines, which clears the parameter list and
			// _selectedparam.
			Populate();

		}

		private void linkLabelAssist_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Utilities.Assistant help = new Utilities.Assistant("help_sensortips");
			// Opened modeless with Show, so the user can keep working in this form.
			help.Show();
		}

	}
}
