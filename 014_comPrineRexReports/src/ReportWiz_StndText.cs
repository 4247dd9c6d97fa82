/*
 * A dialog for managing and picking pre-written text blocks for reports. Each category is a
 * subfolder of the TextManager root path, and each block is a file inside it. The edit mode passed
 * to the constructor sets the caption, instructions, enabled controls and help topic, and decides
 * whether Next merely closes the form or builds Report_Text blocks for the attached ReportFile.
 * Picking a category sets _category and loads its blocks into the lower list. GetSelection then
 * turns the current picks into the parallel path and heading lists that Next, Edit and Delete
 * read. If SetInPlaceEdit is called before DoEdit, the chosen block replaces the one at a given
 * report position instead of being appended.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

using com.PrineRex.Utilities;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	public class ReportWiz_StndText : System.Windows.Forms.Form, IEditableDialog
	{
		#region attributes
		/// <summary>
		/// The two Edit modes only maintain the text library, and Next closes with Yes without
		/// touching the report. InsertRecurring inserts the selected blocks. InsertPrompted inserts
		/// the whole category so a block can be chosen later.
		/// </summary>
		public enum EditMode
		{
			EditRecurring,
			EditPrompted,
			InsertRecurring,
			InsertPrompted
		}
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Label labelCategories;
		private System.Windows.Forms.ListBox listBoxCategories;
		private System.Windows.Forms.ListBox listBoxText;
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Button buttonAdd;
		private System.Windows.Forms.Button buttonEdit;
		private System.Windows.Forms.Button buttonDelete;
		private System.Windows.Forms.Button buttonNewCategory;
		private ReportFile _report;
		private EditMode _editmode;
		/// <summary>
		/// Category folder paths are formed by appending the category name to this value, so it
		/// should keep its trailing separator.
		/// </summary>
		private string _startpath = "";
		/// <summary>
		/// Empty means no category has been picked, which GetSelection, Add and Delete Category
		/// check for. Only a category selection change sets it; Populate clears both lists but
		/// leaves this value as it was.
		/// </summary>
		private string _category = "";
		/// <summary>
		/// These two lists run in parallel: entry i in each describes the same picked block (file
		/// path and heading). GetSelection rebuilds both on every call, so they hold only the
		/// latest selection.
		/// </summary>
		private ArrayList _bodyfilelist = new ArrayList();
		private ArrayList _headinglist = new ArrayList();
		private System.Windows.Forms.GroupBox groupBoxText;
		private System.Windows.Forms.GroupBox groupBoxCategories;
		private System.Windows.Forms.Button buttonDeleteCategory;
		private System.Windows.Forms.Label labelTextItems;
		private System.Windows.Forms.Label labelInstructions;
		private System.Windows.Forms.GroupBox groupBoxExtraHelp;
		private System.Windows.Forms.LinkLabel linkLabelMoreHelp;
		private System.Windows.Forms.RichTextBox richTextBoxHelp;
		/// <summary>
		/// SetInPlaceEdit sets this. It also makes Next demand a single selection, and it is the
		/// position handed to ReportFile.Update.
		/// </summary>
		private int _inplaceedit = -1; //if > -1, the user has selected an inline edit option
		#endregion

		#region ctor & dispose
		public ReportWiz_StndText(EditMode editmode)
		{
			Init(editmode, null);
		}
		public ReportWiz_StndText(EditMode editmode, ReportFile report)
		{
			Init(editmode, report);
		}
		
		/// <summary>
		/// Order matters here. The mode and root path must be stored before InitializeComponent and
		/// Populate fill the lists, and ShowExtraHelp reads _editmode at the end to pick its topic.
		/// Each if-block changes only what that mode needs, leaving the designer defaults (list
		/// enabled, Cancel visible, "Next &gt;&gt;") otherwise.
		/// </summary>
		private void Init(EditMode editmode, ReportFile report)
		{
			this._editmode = editmode;
			this._report = report;
			this._startpath = TextManager.RootPath;
			//Required for Windows Form Designer support
			InitializeComponent();
			com.PrineRex.Utilities.FormsRelated.StandardFormSettings(this);
			Populate();
			// With no category selected, _category stays "" and the text list stays empty until
			// the user clicks a category.
			listBoxCategories.SelectedIndex = -1;

			if (_editmode == EditMode.EditPrompted)
			{
				this.Text = "Edit Prompted Text Categories";
				labelInstructions.Text = "You may create, edit or delete text blocks or categories. "
					+"Choose a Category from the top list and a Text block from the bottom list and then use the appropriate ADD, EDIT and DELETE buttons.";
				listBoxText.Enabled = true;
				buttonEdit.Enabled = true;
				buttonDelete.Enabled = true;
				buttonCancel.Visible = false;
				buttonNext.Text = "Close";
			}
			if (_editmode == EditMode.InsertPrompted)
			{
				this.Text = "Select Prompted Text";
				labelInstructions.Text = "Select a Category from the list and press NEXT. When the report is generated, you will be prompted to select the specific Text Block from this Category to include in the report." +
				  " You may also add new categories or delete categories.";
				listBoxText.Enabled = false;
				buttonEdit.Enabled = false;
				buttonDelete.Enabled = false;
			}
			if (_editmode == EditMode.EditRecurring)
			{
				this.Text = "Edit Recurring Text";
				labelInstructions.Text = "You may create, edit or delete text blocks or categories. "
					+"Choose a Category from the top list and a Text block from the bottom list and then use the appropriate ADD, EDIT and DELETE buttons.";
				buttonCancel.Visible = false;
				buttonNext.Text = "Close";
			}
			if (_editmode == EditMode.InsertRecurring)
			{
				this.Text = "Insert Recurring Text";
				labelInstructions.Text = "To insert a pre-defined Text Block in your report, select a Category from the top list and then a Text Block from the bottom list and press NEXT. "
					+"You may also create new categories and text blocks. Check 'Use Category as Headline' and select BLANK to include a place holder for a Category in your report.";
			}
			int x = (int)RegistryRelated.GetRENTALIXRegistryItem("TextExtraHelp", 1);
			ShowExtraHelp();
		}
		/// <summary>
		/// Lists the folder names under the root path after StringRelated sorts them and
		/// repositions the "Conclusions" entry. Any exception, such as a missing root folder, is
		/// swallowed and leaves both lists empty. Because the text list is cleared too, blocks
		/// reappear only when a category is chosen again.
		/// </summary>
		protected void Populate()
		{
			listBoxCategories.Items.Clear();
			listBoxText.Items.Clear();
			try
			{
				string[] dirlist = Directory.GetDirectories(_startpath,"*.*");
				StringRelated.SortList(ref dirlist);
				StringRelated.RepositionListItem(ref dirlist, "Conclusions", -1);
				foreach (string item in dirlist)
				{
					listBoxCategories.Items.Add(DirectoryRelated.RemovePath(item));
				}
			}
			catch
			{}
		}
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
		#endregion
		#region InitializeMyComponent
		private void InitializeComponent()
		{
			this.buttonNext = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.listBoxCategories = new System.Windows.Forms.ListBox();
			this.labelCategories = new System.Windows.Forms.Label();
			this.listBoxText = new System.Windows.Forms.ListBox();
			this.buttonAdd = new System.Windows.Forms.Button();
			this.buttonEdit = new System.Windows.Forms.Button();
			this.buttonDelete = new System.Windows.Forms.Button();
			this.buttonNewCategory = new System.Windows.Forms.Button();
			this.groupBoxText = new System.Windows.Forms.GroupBox();
			this.groupBoxCategories = new System.Windows.Forms.GroupBox();
			this.buttonDeleteCategory = new System.Windows.Forms.Button();
			this.labelTextItems = new System.Windows.Forms.Label();
			this.labelInstructions = new System.Windows.Forms.Label();
			this.groupBoxExtraHelp = new System.Windows.Forms.GroupBox();
			this.richTextBoxHelp = new System.Windows.Forms.RichTextBox();
			this.linkLabelMoreHelp = new System.Windows.Forms.LinkLabel();
			this.groupBoxText.SuspendLayout();
			this.groupBoxCategories.SuspendLayout();
			this.groupBoxExtraHelp.SuspendLayout();
			this.SuspendLayout();
			// 
			// buttonNext
			// 
			this.buttonNext.Location = new System.Drawing.Point(702, 419);
			this.buttonNext.Name = "buttonNext";
			this.buttonNext.Size = new System.Drawing.Size(103, 58);
			this.buttonNext.TabIndex = 0;
			this.buttonNext.Text = "Next >>";
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			// 
			// buttonCancel
			// 
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Location = new System.Drawing.Point(606, 419);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(90, 58);
			this.buttonCancel.TabIndex = 1;
			this.buttonCancel.Text = "Cancel";
			// 
			// listBoxCategories
			// 
			this.listBoxCategories.ItemHeight = 16;
			this.listBoxCategories.Location = new System.Drawing.Point(14, 46);
			this.listBoxCategories.Name = "listBoxCategories";
			this.listBoxCategories.Size = new System.Drawing.Size(797, 84);
			this.listBoxCategories.TabIndex = 2;
			this.listBoxCategories.SelectedIndexChanged += new System.EventHandler(this.listBoxCategories_SelectedIndexChanged);
			// 
			// labelCategories
			// 
			this.labelCategories.Location = new System.Drawing.Point(14, 16);
			this.labelCategories.Name = "labelCategories";
			this.labelCategories.Size = new System.Drawing.Size(560, 21);
			this.labelCategories.TabIndex = 3;
			this.labelCategories.Text = "Categories";
			this.labelCategories.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// listBoxText
			// 
			this.listBoxText.ItemHeight = 16;
			this.listBoxText.Location = new System.Drawing.Point(14, 195);
			this.listBoxText.Name = "listBoxText";
			this.listBoxText.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple;
			this.listBoxText.Size = new System.Drawing.Size(797, 84);
			this.listBoxText.TabIndex = 4;
			// 
			// buttonAdd
			// 
			this.buttonAdd.Location = new System.Drawing.Point(18, 22);
			this.buttonAdd.Name = "buttonAdd";
			this.buttonAdd.Size = new System.Drawing.Size(68, 58);
			this.buttonAdd.TabIndex = 5;
			this.buttonAdd.Text = "Add";
			this.buttonAdd.Click += new System.EventHandler(this.buttonAdd_Click);
			// 
			// buttonEdit
			// 
			this.buttonEdit.Location = new System.Drawing.Point(95, 22);
			this.buttonEdit.Name = "buttonEdit";
			this.buttonEdit.Size = new System.Drawing.Size(66, 58);
			this.buttonEdit.TabIndex = 6;
			this.buttonEdit.Text = "Edit";
			this.buttonEdit.Click += new System.EventHandler(this.buttonEdit_Click);
			// 
			// buttonDelete
			// 
			this.buttonDelete.Location = new System.Drawing.Point(168, 22);
			this.buttonDelete.Name = "buttonDelete";
			this.buttonDelete.Size = new System.Drawing.Size(94, 58);
			this.buttonDelete.TabIndex = 7;
			this.buttonDelete.Text = "Delete";
			this.buttonDelete.Click += new System.EventHandler(this.buttonDelete_Click);
			// 
			// buttonNewCategory
			// 
			this.buttonNewCategory.Location = new System.Drawing.Point(11, 22);
			this.buttonNewCategory.Name = "buttonNewCategory";
			this.buttonNewCategory.Size = new System.Drawing.Size(135, 58);
			this.buttonNewCategory.TabIndex = 9;
			this.buttonNewCategory.Text = "New Category";
			this.buttonNewCategory.Click += new System.EventHandler(this.buttonNewCategory_Click);
			// 
			// groupBoxText
			// 
			this.groupBoxText.Controls.Add(this.buttonDelete);
			this.groupBoxText.Controls.Add(this.buttonAdd);
			this.groupBoxText.Controls.Add(this.buttonEdit);
			this.groupBoxText.Location = new System.Drawing.Point(18, 397);
			this.groupBoxText.Name = "groupBoxText";
			this.groupBoxText.Size = new System.Drawing.Size(272, 93);
			this.groupBoxText.TabIndex = 10;
			this.groupBoxText.TabStop = false;
			this.groupBoxText.Text = "Text Blocks";
			// 
			// groupBoxCategories
			// 
			this.groupBoxCategories.Controls.Add(this.buttonDeleteCategory);
			this.groupBoxCategories.Controls.Add(this.buttonNewCategory);
			this.groupBoxCategories.Location = new System.Drawing.Point(296, 397);
			this.groupBoxCategories.Name = "groupBoxCategories";
			this.groupBoxCategories.Size = new System.Drawing.Size(268, 93);
			this.groupBoxCategories.TabIndex = 11;
			this.groupBoxCategories.TabStop = false;
			this.groupBoxCategories.Text = "Categories";
			// 
			// buttonDeleteCategory
			// 
			this.buttonDeleteCategory.Location = new System.Drawing.Point(152, 22);
			this.buttonDeleteCategory.Name = "buttonDeleteCategory";
			this.buttonDeleteCategory.Size = new System.Drawing.Size(105, 58);
			this.buttonDeleteCategory.TabIndex = 10;
			this.buttonDeleteCategory.Text = "Delete";
			this.buttonDeleteCategory.Click += new System.EventHandler(this.buttonDeleteCategory_Click);
			// 
			// labelTextItems
			// 
			this.labelTextItems.Location = new System.Drawing.Point(14, 170);
			this.labelTextItems.Name = "labelTextItems";
			this.labelTextItems.Size = new System.Drawing.Size(795, 18);
			this.labelTextItems.TabIndex = 12;
			this.labelTextItems.Text = "Text Blocks";
			this.labelTextItems.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// labelInstructions
			// 
			this.labelInstructions.Location = new System.Drawing.Point(16, 315);
			this.labelInstructions.Name = "labelInstructions";
			this.labelInstructions.Size = new System.Drawing.Size(793, 73);
			this.labelInstructions.TabIndex = 13;
			// 
			// groupBoxExtraHelp
			// 
			this.groupBoxExtraHelp.Controls.Add(this.richTextBoxHelp);
			this.groupBoxExtraHelp.Controls.Add(this.linkLabelMoreHelp);
			this.groupBoxExtraHelp.Location = new System.Drawing.Point(817, 1);
			this.groupBoxExtraHelp.Name = "groupBoxExtraHelp";
			this.groupBoxExtraHelp.Size = new System.Drawing.Size(217, 476);
			this.groupBoxExtraHelp.TabIndex = 16;
			this.groupBoxExtraHelp.TabStop = false;
			// 
			// richTextBoxHelp
			// 
			this.richTextBoxHelp.BackColor = System.Drawing.SystemColors.Control;
			this.richTextBoxHelp.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.richTextBoxHelp.Location = new System.Drawing.Point(7, 10);
			this.richTextBoxHelp.Name = "richTextBoxHelp";
			this.richTextBoxHelp.ReadOnly = true;
			this.richTextBoxHelp.Size = new System.Drawing.Size(205, 416);
			this.richTextBoxHelp.TabIndex = 10;
			this.richTextBoxHelp.Text = "";
			// 
			// linkLabelMoreHelp
			// 
			this.linkLabelMoreHelp.Location = new System.Drawing.Point(24, 427);
			this.linkLabelMoreHelp.Name = "linkLabelMoreHelp";
			this.linkLabelMoreHelp.Size = new System.Drawing.Size(186, 26);
			this.linkLabelMoreHelp.TabIndex = 9;
			this.linkLabelMoreHelp.TabStop = true;
			this.linkLabelMoreHelp.Text = "Need more help?";
			this.linkLabelMoreHelp.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.linkLabelMoreHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelMoreHelp_LinkClicked);
			// 
			// ReportWiz_StndText
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(1050, 514);
			this.ControlBox = false;
			this.Controls.Add(this.groupBoxExtraHelp);
			this.Controls.Add(this.labelInstructions);
			this.Controls.Add(this.labelTextItems);
			this.Controls.Add(this.groupBoxCategories);
			this.Controls.Add(this.groupBoxText);
			this.Controls.Add(this.labelCategories);
			this.Controls.Add(this.listBoxCategories);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.buttonNext);
			this.Controls.Add(this.listBoxText);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "ReportWiz_StndText";
			this.Text = "Pre-defined Text";
			this.groupBoxText.ResumeLayout(false);
			this.groupBoxCategories.ResumeLayout(false);
			this.groupBoxExtraHelp.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
		#region DB calls and internal logic

		/// <summary>
		/// Returns "" on success or a message to show the user, and fills
		/// _bodyfilelist/_headinglist as a side effect. InsertPrompted ignores the lower list: it
		/// records the category folder path with a trailing backslash and uses the category name as
		/// heading. Otherwise every selected block is recorded. For example, two picked blocks give
		/// two entries when singlerowonly is false, but the "only one item" message when it is
		/// true.
		/// </summary>
		private string GetSelection( bool singlerowonly)
		{
			_bodyfilelist.Clear();
			_headinglist.Clear();
			if(_category.Length == 0)
			{
				return "Please select a category from the top list.";
			}
			if(_editmode == EditMode.InsertPrompted)
			{
				string fullpath = _startpath+_category+"\\";
				_bodyfilelist.Add(fullpath);
				_headinglist.Add(_category);
				return "";
			}
			if( singlerowonly && listBoxText.SelectedIndices.Count > 1)
			{
				return "Please select only one item from the bottom list.";
			}
			if(listBoxText.SelectedIndices.Count > 0)
			{
				foreach(int i in listBoxText.SelectedIndices)
				{
					string fullpath = TextManager.GetPath(_category, listBoxText.Items[i].ToString());
					_bodyfilelist.Add(fullpath);
					_headinglist.Add(listBoxText.Items[i].ToString());
				}
				return "";
			}
			return "Please select an item in the bottom list.";
		}
		#endregion
		#region EventHandlers
		/// <summary>
		/// In the insert modes this requires a valid selection, builds one Report_Text per recorded
		/// entry and closes with Yes. A Prompted block takes only entry 0; a Recurring block is
		/// built for each entry. Exceptions while building or adding are swallowed, and the dialog
		/// still closes with Yes. A selection error shows a warning and keeps the dialog open.
		/// </summary>
		private void buttonNext_Click(object sender, System.EventArgs e)
		{
			if (_editmode == EditMode.EditPrompted || _editmode == EditMode.EditRecurring)
			{
				this.DialogResult = DialogResult.Yes;
					return;
			}
				
			string mess = GetSelection(_inplaceedit >= 0);
			if(mess.Length ==0)
			{
				try
				{
					if(	_editmode == EditMode.EditPrompted ||
						_editmode == EditMode.InsertPrompted)
					{
						string fullpath = (string)_bodyfilelist[0];
						string headingdata = (string)_headinglist[0];
						Report_Text block = new Report_Text(fullpath, headingdata, 
							FontType.Paragraph, Report_Text_Storage.LinkTypes.Prompted);
                        if (_report != null)
                        {
                            // In-place editing replaces the report item at the stored position
                            // instead of appending. GetSelection(true) has already limited the
                            // pick to one block.
                            if (_inplaceedit >= 0)
                                _report.Update(block, _inplaceedit);
                            else
                                _report.Add(block);
                        }
					}
					else
					{
						for(int i=0;i<_bodyfilelist.Count;++i)
						{
							string fullpath = (string)_bodyfilelist[i];
							string headingdata = (string)_headinglist[i];
							Report_Text block = new Report_Text(fullpath, headingdata, 
								FontType.Paragraph, Report_Text_Storage.LinkTypes.Recurring);
							if(_report != null)
                            {
                                if(_inplaceedit >= 0)
                                    _report.Update(block, _inplaceedit);
                                else
								    _report.Add(block);
                            }
						}
					}
				}
				catch{}
				this.DialogResult = DialogResult.Yes;
			}
			else
			{
				System.Windows.Forms.MessageBox.Show(mess, "Error", 
					System.Windows.Forms.MessageBoxButtons.OK,
					System.Windows.Forms.MessageBoxIcon.Warning);
			}
		}

        /// <summary>
        /// A negative index, as after a clear, leaves _category and the text list as they were.
        /// Otherwise the category's blocks replace the lower list.
        /// </summary>
        private void listBoxCategories_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            int index = listBoxCategories.SelectedIndex;
            if (index >= 0)
            {
                string cat = (string)listBoxCategories.Items[index];
                string[] textlist = TextManager.GetTextInCategory(cat, false);
                listBoxText.Items.Clear();
                _category = cat;
                foreach (string item in textlist)
                {
                    listBoxText.Items.Add(item);
                }
            }
        }
        /// <summary>
        /// The EditText dialog supplies both the new block's name and its body. The file is created
        /// in the current category, then Populate refreshes the lists, which empties the text list.
        /// </summary>
        private void buttonAdd_Click(object sender, System.EventArgs e)
		{
			if(_category.Length == 0)
			{
				System.Windows.Forms.MessageBox.Show("Please select a category from the top list.", "Error", 
					System.Windows.Forms.MessageBoxButtons.OK, 
					System.Windows.Forms.MessageBoxIcon.Warning);
				return;
			}
			string text="";
			EditText editbox = new EditText("Enter text below:", text,"Name:",true);
			if (DialogResult.OK == editbox.ShowDialog())
			{
				text = editbox.EditedText;
                    
                    TextManager.CreateTextFile(_category, editbox.EditedName, text);
                    Populate();
			}
		}

		/// <summary>
		/// Only one block may be selected. Its stored content is loaded as RTF into the rich editor
		/// and written back to the same path only when the user presses OK.
		/// </summary>
		private void buttonEdit_Click(object sender, System.EventArgs e)
		{
			string mess = GetSelection(true);
			if(mess.Length ==0)
			{
				string fullpath = (string)_bodyfilelist[0];
                    string text = TextManager.GetTextData(fullpath);
				RichEditText editbox = new RichEditText("Edit text below:", text, null, true);
				if (DialogResult.OK == editbox.ShowDialog())
				{
					text = editbox.EditedRTF;
                        TextManager.WriteTextFile(fullpath, text);
				}
			}
            else
            {
                System.Windows.Forms.MessageBox.Show(mess, "Error", 
                    System.Windows.Forms.MessageBoxButtons.OK,
                    System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }
		/// <summary>
		/// The file is removed only when the user answers Yes to both prompts. Populate runs
		/// whenever the selection was valid, whatever the answers.
		/// </summary>
		private void buttonDelete_Click(object sender, System.EventArgs e)
		{
			string mess = GetSelection(true);
			if(mess.Length ==0)
			{
				string fullpath = (string)_bodyfilelist[0];
				if( DialogResult.Yes == System.Windows.Forms.MessageBox.Show(
					"Are you sure you want to delete \""+ DirectoryRelated.RemovePath(fullpath) +"\"?", 
					"Delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question))
				{
					if( DialogResult.Yes == System.Windows.Forms.MessageBox.Show(
						"WARNING: If this text block is referenced by any existing templates, you will need to modify the template. "+
						"Are you sure you want to continue?", 
						"Delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question))
				        TextManager.RemoveFile(fullpath);
                }
                    Populate();
			}
            else
            {
                System.Windows.Forms.MessageBox.Show(mess, "Error", 
                    System.Windows.Forms.MessageBoxButtons.OK,
                    System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }

		/// <summary>
		/// An empty name is ignored. If the folder cannot be created, the error is shown and the
		/// list is not refreshed; otherwise Populate reloads the category list.
		/// </summary>
		private void buttonNewCategory_Click(object sender, System.EventArgs e)
		{
			TextInput ti = new TextInput("New Category","Enter a new catagory name","",true);
			if (DialogResult.OK == ti.ShowDialog())
			{
				string name = ti.Value;
				if(name.Length > 0)
				{
					string path = _startpath;
					if(!path.EndsWith("\\"))
						path += "\\";
					path += name;
					try
					{
						Directory.CreateDirectory(path);
					}
					catch(Exception ex)
					{
						System.Windows.Forms.MessageBox.Show("The category could not be created: " + ex.Message, "Error", 
							System.Windows.Forms.MessageBoxButtons.OK,
							System.Windows.Forms.MessageBoxIcon.Warning);
						return;
					}
					Populate();
				}
			}
		}

		/// <summary>
		/// The category folder and everything in it are deleted recursively after two Yes answers.
		/// Delete failures are swallowed, and Populate then shows what actually remains.
		/// </summary>
		private void buttonDeleteCategory_Click(object sender, System.EventArgs e)
		{
			if(_category.Length >0)
			{
				if( DialogResult.Yes == System.Windows.Forms.MessageBox.Show(
					"Are you sure you want to delete \""+ _category +"\" and all Text Blocks within \"" + _category+"\" ?", 
					"Delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question))
				{
					if( DialogResult.Yes == System.Windows.Forms.MessageBox.Show(
						"WARNING: If any existing templates reference this text category, you will need to modify the template. "+
						"Are you sure you want to continue?", 
						"Delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question))

					{
						string path = _startpath+_category;
						try
						{
							Directory.Delete(path, true);
						}
						catch
						{}
						Populate();
					}
				}
			}
			else
			{
				System.Windows.Forms.MessageBox.Show("You must select a category from the list to delete.", "Error", 
					System.Windows.Forms.MessageBoxButtons.OK,
					System.Windows.Forms.MessageBoxIcon.Warning);
			}
		}
		#endregion
		/// <summary>
		/// Adds a Static block with an empty file path whose heading is the current category name,
		/// then closes with Yes.
		/// </summary>
		private void buttonBlank_Click(object sender, System.EventArgs e)
		{
			string category = _category;
			Report_Text block = new Report_Text("", category, 
				FontType.Paragraph, FontType.Normal, Report_Text_Storage.LinkTypes.Static);
			if(_report != null)
				_report.Add(block);
			this.DialogResult = DialogResult.Yes;
		}
		#region User Interface Related

		/// <summary>
		/// Opened non-modally, so the user can keep working in this dialog while the help is shown.
		/// </summary>
		private void linkLabelMoreHelp_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Assistant dlg = new Assistant("help_predeftext", "Next: Using variable text tags", "help_tags");
			dlg.Show();
		}
		/// <summary>
		/// Picks the help topic that matches the edit mode. A null result from HelpManager leaves
		/// the help box as it is.
		/// </summary>
		void ShowExtraHelp()
		{
			string text = "";
			if (_editmode == EditMode.EditPrompted)
				text = HelpManager.GetHelpRTF("edit_prompted_text");
			if (_editmode == EditMode.InsertPrompted)
				text = HelpManager.GetHelpRTF("insert_prompted_text");
			if (_editmode == EditMode.EditRecurring)
				text = HelpManager.GetHelpRTF("edit_recurring_text");
			if (_editmode == EditMode.InsertRecurring)
				text = HelpManager.GetHelpRTF("insert_recurring_text");

			if(text != null)
				richTextBoxHelp.Rtf = text;
		}
		#endregion
		#region IEditableDialog implementation

		/// <summary>
		/// Call this before DoEdit so that Next replaces the item at replacepos instead of adding a
		/// new one.
		/// </summary>
		public void SetInPlaceEdit(IReportData data, int replacepos)
		{
			//data is prefilled in this gui - we don't need to bother w/it here
			_inplaceedit = replacepos;
		}
		/// <summary>
		/// Shows the form modally and discards its DialogResult; any changes show up in the
		/// ReportFile passed at construction.
		/// </summary>
		public void DoEdit()
		{
			this.ShowDialog();
		}
		#endregion
	}
}
