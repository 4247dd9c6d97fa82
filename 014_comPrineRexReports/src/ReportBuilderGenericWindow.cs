/*
 * Shows one question of a guided report wizard as a modal dialog, built from an XML question node,
 * and records the user's answer in a shared NameValueCollection under the node's "variable" name.
 * The constructor reads the node's attributes and dispatches on the name of its first child to one
 * InitQuestionPanel_ method. Each of those methods fills parallel lists of stored values and skip
 * counts, aligned with the on-screen items. Radio clicks store their answer at once through
 * ProcessClick. List-style answers are joined and stored when Next is pressed. Next, Back and
 * Cancel close the dialog by setting DialogResult to Yes, No or Cancel.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// The caller reads the outcome from DialogResult, Question and SkipSteps, and reads the answer
	/// itself from the collection it passed in.
	/// </summary>
	public class ReportBuilderGenericWindow : System.Windows.Forms.Form
	{
		private System.Windows.Forms.RichTextBox richTextBox;
		private System.Windows.Forms.Panel panelBottomPanel;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonBack;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Panel panelRTF;
		private System.Windows.Forms.CheckedListBox checkedListBox1;
		private System.Windows.Forms.Label labelInstructions;
		private System.Windows.Forms.CheckBox checkBoxPrompted;
		private System.Windows.Forms.Button buttonAddEdit;
		private System.Windows.Forms.Button buttonPreview;
		private System.Windows.Forms.Label labelDisabled;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// The question type is chosen from the first child element's name: radios, list,
		/// sensortip, text, equipment or category; None means no such element matched.
		/// </summary>
		public enum QuestionType {None,Radios,List,SensorTips,Text,Equipment,Categories};
		public QuestionType Question{get{ return _questiontype;}}

		private enum ModeType {Full,All};
		private ModeType _mode=ModeType.All;
		/// <summary>
		/// Holds the caller's collection object, so every Add and Remove here changes the caller's
		/// data directly.
		/// </summary>
		private NameValueCollection _values = null;
		private string _variablename = "";
		private ReportBuilderGenericWindow.QuestionType _questiontype = QuestionType.None;
		/// <summary>
		/// Entry i is the value stored for list item or radio button i, so it must stay in step
		/// with checkedListBox1.Items and the order in which radios were created.
		/// </summary>
		private ArrayList _datavalues = new System.Collections.ArrayList();
		/// <summary>
		/// Runs parallel to _datavalues; only radio answers set a nonzero count, and every other
		/// type adds 0.
		/// </summary>
		private ArrayList _skipvalues = new System.Collections.ArrayList();
		/// <summary>
		/// Holds ten click handlers, rb_Click0 to rb_Click9, taken in order by the radio buttons. A
		/// radios node with more than ten children indexes past the list and throws inside the
		/// constructor's dispatch block.
		/// </summary>
		private ArrayList _handlers = new System.Collections.ArrayList();
		private ArrayList _radiobuttons = new System.Collections.ArrayList();
		private string _category="";
		private LicenseType _licensemode;
		private bool _disabled=false;

		/// <summary>
		/// Any exception outside the inner try blocks is swallowed, so a malformed node still
		/// produces a form, only partly set up.
		/// </summary>
		public ReportBuilderGenericWindow(XmlNode questionnode,ref NameValueCollection values,LicenseType lic)
		{
			_licensemode=lic;

			//
			// Required for Windows Form Designer support
			//
			this.InitializeComponent();
			FormsRelated.StandardFormSettings(this);

			this.StartPosition = FormStartPosition.CenterScreen;
			_values = values;
			checkedListBox1.Visible = false;
			buttonAddEdit.Visible = false;
			buttonPreview.Visible = false;
			checkBoxPrompted.Visible = false;
			//set up events...

			_handlers.Add(new System.EventHandler(this.rb_Click0));
			_handlers.Add(new System.EventHandler(this.rb_Click1));
			_handlers.Add(new System.EventHandler(this.rb_Click2));
			_handlers.Add(new System.EventHandler(this.rb_Click3));
			_handlers.Add(new System.EventHandler(this.rb_Click4));
			_handlers.Add(new System.EventHandler(this.rb_Click5));
			_handlers.Add(new System.EventHandler(this.rb_Click6));
			_handlers.Add(new System.EventHandler(this.rb_Click7));
			_handlers.Add(new System.EventHandler(this.rb_Click8));
			_handlers.Add(new System.EventHandler(this.rb_Click9));

			// The "title" attribute must exist; without it the outer catch skips all remaining
			// setup.
			try
			{
				//initialize the form...
				String title = questionnode.Attributes["title"].Value;
				this.Text = "ARG: "+title;
				String filename = null;
				try
				{
					filename = questionnode.Attributes["rtf"].Value;
				}
				catch{}
				// With no "rtf" attribute, the bottom panel takes over the rich-text panel's
				// position and size, so the question controls move to the top.
				if(filename!=null)
					this.richTextBox.LoadFile( ReportQuestionaire.QuestionairePath+filename);
				else
				{
					this.richTextBox.Visible = false;
					this.panelRTF.Visible = false;
					this.panelBottomPanel.Location = this.panelRTF.Location;
					this.panelBottomPanel.Size = this.panelRTF.Size;
				}

				// Any earlier answer to this variable is removed. NameValueCollection.Add joins a
				// value onto an existing key with a comma, so the answer stored later must start
				// from an empty slot.
				try
				{
					_variablename = questionnode.Attributes["variable"].Value;
					if(_variablename.Length>0)
					{
						_values.Remove(_variablename);
					}
				}
				catch{}

				//set All/Full mode
				_mode = ModeType.All;
				// The "mode" attribute is compared case-insensitively. Only "FULL" selects Full
				// mode; a missing attribute keeps All.
				try
				{
					if(questionnode.Attributes["mode"].Value.ToUpper().CompareTo("FULL")==0)
						_mode = ModeType.Full;
				}
				catch{}

				this.panelBottomPanel.Enabled = true;
				_disabled = false;
				if(_mode == ModeType.All)
				{
					this.labelDisabled.Visible = false;
				}
				labelDisabled.Visible = false;

				// If the chosen init method throws, for example because a required attribute is
				// missing, the prompt label is hidden and the question type may stay None.
				try
				{
					//ARE WE Radios type?
					if(questionnode.FirstChild.Name.ToLower().CompareTo("radios")==0)
						this.InitQuestionPanel_RADIO(questionnode.FirstChild);

					//ARE WE such and such as List
					if(questionnode.FirstChild.Name.ToLower().CompareTo("list")==0)
						this.InitQuestionPanel_LIST(questionnode.FirstChild);

					//ARE WE such and such as SensorTips
					if(questionnode.FirstChild.Name.ToLower().CompareTo("sensortip")==0)
						this.InitQuestionPanel_SENSORTIPS(questionnode.FirstChild);

					//ARE WE such and such as Equipment
					if(questionnode.FirstChild.Name.ToLower().CompareTo("equipment")==0)
						this.InitQuestionPanel_EQUIPMENT(questionnode.FirstChild);

					//ARE WE such and such as Text
					if(questionnode.FirstChild.Name.ToLower().CompareTo("text")==0)
						this.InitQuestionPanel_TEXT(questionnode.FirstChild);

					//ARE WE such and such as Category
					if(questionnode.FirstChild.Name.ToLower().CompareTo("category")==0)
						this.InitQuestionPanel_CATEGORY(questionnode.FirstChild);
				}
				catch
				{
					this.labelInstructions.Visible = false;
				}

				//modify visual elements as needed...
				if(_questiontype == QuestionType.None)
				{
					this.panelRTF.Size = new System.Drawing.Size(861,500);
					this.panelBottomPanel.Visible = false;
				}

				if(_questiontype == QuestionType.SensorTips)
				{
					buttonPreview.Text = "Preview";
				}

			}
			catch(System.Exception)
			{
			}
		}

		/// <summary>
		/// Each child must have "text" (shown) and "value" (stored) attributes; a missing one
		/// throws to the constructor's catch.
		/// </summary>
		private void InitQuestionPanel_LIST(XmlNode node)
		{
			_questiontype = QuestionType.List;
			this.labelInstructions.Text = node.Attributes["prompt"].Value;

			foreach(System.Xml.XmlNode child in node.ChildNodes)
			{
				string s1 = child.Attributes["text"].Value;
				string s2 = child.Attributes["value"].Value;

				this.checkedListBox1.Items.Add(s1);
				this._datavalues.Add(s2);
				this._skipvalues.Add(0);
			}
			this.checkedListBox1.Visible = true;
		}

		/// <summary>
		/// Radio buttons are placed in a single row, starting at (8,25) inside the bottom panel.
		/// </summary>
		private void InitQuestionPanel_RADIO(XmlNode node)
		{
			_questiontype = QuestionType.Radios;
			this.labelInstructions.Text = node.Attributes["prompt"].Value;

			Point p = new Point(8,25);
			int count=0;
			foreach(System.Xml.XmlNode child in node.ChildNodes)
			{
				string s1 = child.Attributes["text"].Value;
				string s2 = child.Attributes["value"].Value;
				int skips = 0;
				try
				{
					// A missing or non-numeric "skip" attribute leaves the skip count at 0.
					skips = int.Parse(child.Attributes["skip"].Value);
				}
				catch{}
				System.Windows.Forms.RadioButton rb = new System.Windows.Forms.RadioButton();
				rb.Text = s1;
				rb.Location = p;
				rb.Name = "rb_"+s2;
				rb.AutoSize = true;
				System.EventHandler e = (EventHandler)_handlers[count++];
				rb.Click += e;
				this._radiobuttons.Add(rb);
				this.panelBottomPanel.Controls.Add(rb);
				this._datavalues.Add(s2);
				this._skipvalues.Add(skips);

				// The next button starts 10 pixels per character of the caption plus 15 further
				// right. For example, "Yes" moves the next one 45 pixels.
				p.Offset( (10*s1.Length+15) , 0 );
			}
		}

		private void InitQuestionPanel_SENSORTIPS(XmlNode node)
		{
			_questiontype = QuestionType.SensorTips;
			this.labelInstructions.Text = node.Attributes["prompt"].Value;
			this.checkedListBox1.Visible = true;
			this.buttonAddEdit.Visible = false;
			this.buttonPreview.Visible = true;
			// The list is narrowed by the Preview button's width plus 5, so it does not overlap
			// the side buttons.
			this.checkedListBox1.Width = this.checkedListBox1.Width-buttonPreview.Width-5;

			this.checkedListBox1.Items.Clear();
			SensorTips tips = new SensorTips();
			string[] categories = tips.GetCategories();
			if(categories!=null)
			{
				// Each phrase x, in this order, is searched for in categories after slot x,
				// case-insensitively. The first match is swapped into slot x. For example,
				// ["A","Typical Sources","Why Measure"] becomes ["Why Measure","Typical
				// Sources","A"], because "why measure" matches at slot 2 and no other phrase finds
				// a match past its own slot.
				string[] important = {"why measure","health effects","typical background","typical sources"};
				for(int x=0;x<important.Length;x++)
				{
					//do a search in the rest.
					for(int y=x+1;y<categories.Length;y++)
					{
						if(categories[y].ToLower().LastIndexOf(important[x])>=0)
						{
							string tmp = categories[x];
							categories[x] = categories[y];
							categories[y] = tmp;
							break;
						}
					}
				}


				foreach(string s in categories)
				{
					bool addit = true;
					// Any category containing "sensor specifications" is left out of the list and
					// of _datavalues, so both stay aligned.
					if(s.ToLower().LastIndexOf("sensor specifications")>=0)
						addit = false;
					if(addit)
					{
						checkedListBox1.Items.Add(s);
						_datavalues.Add(s);
						_skipvalues.Add(0);
					}
				}
			}
		}

		private void InitQuestionPanel_EQUIPMENT(XmlNode node)
		{
			_questiontype = QuestionType.Equipment;
			this.labelInstructions.Text = node.Attributes["prompt"].Value;
			this.checkedListBox1.Visible = true;
			this.buttonAddEdit.Visible = true;
			this.buttonPreview.Visible = true;
			this.checkedListBox1.Width = this.checkedListBox1.Width-buttonPreview.Width-5;

			this.checkedListBox1.Items.Clear();
			Equipment e = new Equipment();
			string[] list = e.ModelNumbers;
			if(list!=null)
			{
				foreach(String s in list)
				{
					this.checkedListBox1.Items.Add(s);
					this._datavalues.Add(s);
					_skipvalues.Add(0);
				}
			}
		}

		private void InitQuestionPanel_CATEGORY(XmlNode node)
		{
			_questiontype = QuestionType.Categories;
			this.labelInstructions.Text = node.Attributes["prompt"].Value;
			this.checkedListBox1.Visible = true;
			this.buttonAddEdit.Visible = true;
			this.buttonPreview.Visible = false;
			// Add/Edit is moved into Preview's slot because Preview is hidden for this type.
			this.buttonAddEdit.Location = this.buttonPreview.Location;
			this.checkedListBox1.Width = this.checkedListBox1.Width-buttonPreview.Width-5;

			this.checkedListBox1.Items.Clear();
			string[] list = TextManager.GetCategories(false);
			if(list!=null)
			{
				string[] ignores = {"Conclusions and Recommendations",
									 "Disclaimers",
									 "Survey Strategy",
									 "General Site Information"};
				foreach(String s in list)
				{
					bool cont=false;
					// Matching is case-insensitive and on the whole name, so only these exact
					// category names are excluded.
					for(int x=0;x<ignores.Length;x++)
						if(s.ToLower().CompareTo(ignores[x].ToLower())==0)
							cont=true;
					if(!cont)
					{
						this.checkedListBox1.Items.Add(s);
						this._datavalues.Add(s);
						_skipvalues.Add(0);
					}
				}
			}
		}

		private void InitQuestionPanel_TEXT(XmlNode node)
		{
			_questiontype = QuestionType.Text;
			this.labelInstructions.Text = node.Attributes["prompt"].Value;
			// The "category" attribute is a search fragment, not necessarily a full category name.
			string s = node.Attributes["category"].Value;
			this.checkBoxPrompted.Text = node.Attributes["promptedinstructs"].Value;
			this.checkedListBox1.Visible = true;
			this.checkBoxPrompted.Visible = true;
			this.buttonAddEdit.Visible = true;
			this.buttonPreview.Visible = true;
			this.checkedListBox1.Width = this.checkedListBox1.Width-buttonPreview.Width-5;
			// The list is made 18 pixels shorter, leaving room for the checkbox below it.
			this.checkedListBox1.Size = new Size(this.checkedListBox1.Size.Width,this.checkedListBox1.Height-18);


			//get the available categories that match
			string realcategory="";
			string[] cats = TextManager.GetCategories(false);
			// When several categories contain the fragment, the last one wins. For example,
			// fragment "intro" with ["Intro","Site Intro"] picks "Site Intro". With no match, the
			// list stays empty and _category stays "".
			for(int c=0;c<cats.Length;c++)
			{
				if(cats[c].ToLower().IndexOf(s.ToLower())>=0)
					realcategory = cats[c];
			}

			if(realcategory.Length>0)
			{
				this._category = realcategory;
				// Titles are shown and the files' full paths are stored, so both calls must return the
				// same items in the same order.
				string[] titles = TextManager.GetTextInCategory(realcategory,false);
				string[] shortfilenames = TextManager.GetTextInCategory(realcategory,true);
				for(int x=0;x<titles.Length;x++)
				{
					this.checkedListBox1.Items.Add(titles[x]);
					this._datavalues.Add(shortfilenames[x]);
					_skipvalues.Add(0);
				}
			}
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

		/// <summary>
		/// Each handler passes its fixed position to ProcessClick, which is how a radio button maps
		/// to its entry in _datavalues and _skipvalues.
		/// </summary>
		private void rb_Click0(object sender, System.EventArgs e)
		{
			this.ProcessClick(0);
		}
		private void rb_Click1(object sender, System.EventArgs e)
		{
			this.ProcessClick(1);
		}
		private void rb_Click2(object sender, System.EventArgs e)
		{
			this.ProcessClick(2);
		}
		private void rb_Click3(object sender, System.EventArgs e)
		{
			this.ProcessClick(3);
		}
		private void rb_Click4(object sender, System.EventArgs e)
		{
			this.ProcessClick(4);
		}
		private void rb_Click5(object sender, System.EventArgs e)
		{
			this.ProcessClick(5);
		}
		private void rb_Click6(object sender, System.EventArgs e)
		{
			this.ProcessClick(6);
		}
		private void rb_Click7(object sender, System.EventArgs e)
		{
			this.ProcessClick(7);
		}
		private void rb_Click8(object sender, System.EventArgs e)
		{
			this.ProcessClick(8);
		}
		private void rb_Click9(object sender, System.EventArgs e)
		{
			this.ProcessClick(9);
		}

		private int _selectedskip = 0;
		/// <summary>
		/// The skip count of the most recently clicked radio button; it stays 0 for other question
		/// types or if no radio was clicked.
		/// </summary>
		public int SkipSteps
		{
			get{ return _selectedskip;}
		}

		/// <summary>
		/// Remove-then-Add keeps a single value under the variable however many times the user
		/// changes the choice. An out-of-range index or failure is swallowed and leaves the
		/// previous value in place.
		/// </summary>
		private void ProcessClick(int i)
		{
			try
			{
				_values.Remove(_variablename);
				string val = (string)this._datavalues[i];
				_values.Add(_variablename,val);
				this._selectedskip = (int)this._skipvalues[i];
			}
			catch(Exception)
			{
			}
		}



		/// <summary>
		/// For Radios, the answer was already stored by ProcessClick, so this method only checks
		/// that some radio is checked. When _disabled is set, it stores an empty value instead.
		/// </summary>
		private void buttonNext_Click(object sender, System.EventArgs e)
		{
			string val="";

			if(_questiontype==QuestionType.Radios)
			{
				//better check if a radio was selected...
				bool selected=false;
				for(int x=0;x<this._radiobuttons.Count;x++)
					if(((RadioButton)this._radiobuttons[x]).Checked)
						selected=true;
				if(_disabled)
					_values.Add(_variablename,val);
				else
				if(!selected)
				{
					MessageBox.Show("Please make a selection below.","Nothing Selected",MessageBoxButtons.OK,MessageBoxIcon.Warning);
					return;
				}
			}

			if(_questiontype==QuestionType.Text)
			{
				if(this.checkBoxPrompted.Checked)
				{	//prompted version, user does selection later in the report...
					// A leading "?" followed by the category marks the answer for selection later,
					// instead of a list of files.
					val = "?"+this._category;
				}
				else
				{	//process the normal selections
					// Checked entries are joined with "|" in list order. For example, checking
					// items 0 and 2 with stored values "a" and "c" gives "a|c"; checking nothing
					// stores "".
					foreach(int i in this.checkedListBox1.CheckedIndices)
					{
						if(val.Length>0)
							val+="|";
						string s2 = (string)this._datavalues[i];
						val+=s2;
					}
				}
				_values.Add(this._variablename,val);
			}

			if(_questiontype==QuestionType.List || 
				_questiontype==QuestionType.Equipment || 
				_questiontype==QuestionType.Categories || 
				_questiontype==QuestionType.SensorTips)
			{
				foreach(int i in this.checkedListBox1.CheckedIndices)
				{
					if(val.Length>0)
						val+="|";
					string s2 = (string)this._datavalues[i];
					val+=s2;
				}
				_values.Add(this._variablename,val);
			}

			// Setting DialogResult closes the modal dialog, and Yes tells the caller to move
			// forward.
			this.DialogResult = DialogResult.Yes; //always true since this is not the last question.
		}

		private void buttonBack_Click(object sender, System.EventArgs e)
		{
			// Clearing the answer means that going back does not leave a value from this question
			// in the collection.
			_values.Remove(this._variablename);
			this.DialogResult = DialogResult.No; //always false since this is not the last question.
		}

		/// <summary>
		/// While the prompted option is checked, the list is disabled, because Next then ignores
		/// the checked items.
		/// </summary>
		private void checkBoxPrompted_CheckedChanged(object sender, System.EventArgs e)
		{
			if(this.checkBoxPrompted.Checked)
				this.checkedListBox1.Enabled = false;
			else
				this.checkedListBox1.Enabled = true;
		}

		/// <summary>
		/// Preview works on the highlighted item (SelectedIndex), not on the checked items.
		/// </summary>
		private void buttonPreview_Click(object sender, System.EventArgs e)
		{
			int sel = this.checkedListBox1.SelectedIndex;
			if(sel>=0)
			{
				if(_questiontype==QuestionType.Text)
				{	//show the rtf dialog...
					string title = (string)this.checkedListBox1.Items[sel];
					// The text is looked up by category and displayed title. If the edit dialog
					// returns OK, the edited RTF is written back under the same title.
					string filename = TextManager.GetTextData(this._category,title);

					RichEditText rte = new RichEditText(title,filename,null,false);
					if(DialogResult.OK==rte.ShowDialog())
					{	//edit the file...
						TextManager.CreateTextFile(this._category,title,rte.EditedRTF);
					}
				}

				if(_questiontype==QuestionType.Equipment)
				{	//show the rtf dialog...
					Equipment eqp = new Equipment();
					string title = (string)this.checkedListBox1.Items[sel];
					string desc = eqp.GetDescription(title);
					RichEditText rte = new RichEditText(title,desc,null,false);
					if(DialogResult.OK==rte.ShowDialog())
					{	//edit the file...
						eqp.SetDescription(title,rte.EditedRTF);
					}
				}

				if(this._questiontype==QuestionType.SensorTips)
				{
					string title = (string)this.checkedListBox1.Items[sel];
					SensorTips st = new SensorTips();
					string tip = st.GetSensorTip(title,4);
					// The example parameter name is appended to the title shown in the dialog, and
					// the tip itself opens read-only, so nothing is saved.
					title += "Carbon Dioxide";
					MessageBox.Show("NOTE: Carbon Dioxide is used as an example, in your report, the measured parameters will be substituted.","Information",MessageBoxButtons.OK,MessageBoxIcon.Information);
					RichEditText rte = new RichEditText(title,tip,null,false);
					rte.ReadOnly = true;
					rte.ShowDialog();
				}
			}
			else
				MessageBox.Show("Please select an item to preview/edit.","Select Item",MessageBoxButtons.OK,MessageBoxIcon.Warning);
		}

		/// <summary>
		/// Each branch appends the new item to the list, _datavalues and _skipvalues together, so
		/// indexes stay aligned for Next and Preview.
		/// </summary>
		private void buttonAddEdit_Click(object sender, System.EventArgs e)
		{
			if(_questiontype==QuestionType.Text)
			{	//add/edit mode
				Assistant va = new Assistant("arg_addtext",1);
				va.ShowDialog();
				RichEditText rte = new RichEditText("Enter the text for the new item below:","","Enter a name for this text item:",true);

				if(rte.ShowDialog()!=DialogResult.OK)
					return;
				TextManager.CreateTextFile(this._category,rte.EditedName,rte.EditedRTF);
				int addedIndex = this.checkedListBox1.Items.Add(rte.EditedName);
				this.checkedListBox1.SelectedIndex=addedIndex;
				// The stored value is the new file's path, matching the full paths stored for the
				// existing items.
				this._datavalues.Add(TextManager.GetPath(this._category,rte.EditedName));
				this._skipvalues.Add(0);
			}

			if(_questiontype==QuestionType.Categories)
			{
				Assistant va = new Assistant("arg_addcategorytext",2);
				va.ShowDialog();
				TextInput ti = new TextInput("Category","Please enter a name for the new Text Category","",true);
				// Cancelling the name dialog, or entering an empty name, adds nothing.
				if(DialogResult.Cancel==ti.ShowDialog())
					return;
				string newcategory = ti.Value;
				if(newcategory.Length<=0)
					return;

				if(!TextManager.CreateCategory(newcategory))
				{
					MessageBox.Show("Unable to create new category!","Error",MessageBoxButtons.OK,MessageBoxIcon.Warning);
					return;
				}
				DialogResult dr = MessageBox.Show("Would you like to add a Text Blocks for '"+newcategory+"' now?","Add Text",MessageBoxButtons.YesNo,MessageBoxIcon.Question);
				RichEditText rte;
				// Text blocks are added until the user answers No. Cancelling a block dialog
				// returns before the new category is added to the list, although the category
				// itself has already been created.
				while(dr==DialogResult.Yes)
				{
					rte = new RichEditText("Enter the text for the new '"+newcategory+"' item below:","","Enter a title for the new item:",true);
					if(rte.ShowDialog()!=DialogResult.OK)
						return;
					TextManager.CreateTextFile(newcategory,rte.EditedName,rte.EditedRTF);
					dr = MessageBox.Show("Would you like to add any additional Text Blocks for '"+newcategory+"'?","Add Text",MessageBoxButtons.YesNo,MessageBoxIcon.Question);
				}

				int addedIndex = this.checkedListBox1.Items.Add(newcategory);
				this.checkedListBox1.SelectedIndex=addedIndex;
				this._datavalues.Add(newcategory);
				this._skipvalues.Add(0);
			}

			if(_questiontype==QuestionType.Equipment)
			{	//let them add equipment to the database...
				// An empty name from NewEquipment means nothing was added, and the list is left
				// unchanged.
				string name = Equipment.NewEquipment();
				if(name.Length>0)
				{
					int addedIndex = this.checkedListBox1.Items.Add(name);
					this.checkedListBox1.SelectedIndex=addedIndex;
					this._datavalues.Add(name);
					this._skipvalues.Add(0);
				}
			}
		}

		/// <summary>
		/// The default button is No, so pressing Enter does not leave the wizard. Only a Yes answer
		/// sets Cancel and closes the dialog.
		/// </summary>
		private void buttonCancel_Click(object sender, System.EventArgs e)
		{
			//let them know with a prompt
			if(DialogResult.Yes==MessageBox.Show("Are you sure you want to exit the Guided Template Wizard?","Cancel",MessageBoxButtons.YesNo,MessageBoxIcon.Question,MessageBoxDefaultButton.Button2))
			{
				//exit out...
				this.DialogResult = DialogResult.Cancel;
			}
			return;
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.richTextBox = new System.Windows.Forms.RichTextBox();
			this.panelBottomPanel = new System.Windows.Forms.Panel();
			this.buttonAddEdit = new System.Windows.Forms.Button();
			this.buttonPreview = new System.Windows.Forms.Button();
			this.checkBoxPrompted = new System.Windows.Forms.CheckBox();
			this.labelInstructions = new System.Windows.Forms.Label();
			this.checkedListBox1 = new System.Windows.Forms.CheckedListBox();
			this.buttonNext = new System.Windows.Forms.Button();
			this.buttonBack = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.panelRTF = new System.Windows.Forms.Panel();
			this.labelDisabled = new System.Windows.Forms.Label();
			this.panelBottomPanel.SuspendLayout();
			this.panelRTF.SuspendLayout();
			this.SuspendLayout();
			// 
			// richTextBox
			// 
			this.richTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.richTextBox.Location = new System.Drawing.Point(0, 0);
			this.richTextBox.Margin = new System.Windows.Forms.Padding(4);
			this.richTextBox.Name = "richTextBox";
			this.richTextBox.ReadOnly = true;
			this.richTextBox.Size = new System.Drawing.Size(1076, 450);
			this.richTextBox.TabIndex = 0;
			this.richTextBox.Text = "";
			// 
			// panelBottomPanel
			// 
			this.panelBottomPanel.Controls.Add(this.buttonAddEdit);
			this.panelBottomPanel.Controls.Add(this.buttonPreview);
			this.panelBottomPanel.Controls.Add(this.checkBoxPrompted);
			this.panelBottomPanel.Controls.Add(this.labelInstructions);
			this.panelBottomPanel.Controls.Add(this.checkedListBox1);
			this.panelBottomPanel.Location = new System.Drawing.Point(16, 470);
			this.panelBottomPanel.Margin = new System.Windows.Forms.Padding(4);
			this.panelBottomPanel.Name = "panelBottomPanel";
			this.panelBottomPanel.Size = new System.Drawing.Size(1076, 176);
			this.panelBottomPanel.TabIndex = 1;
			// 
			// buttonAddEdit
			// 
			this.buttonAddEdit.Location = new System.Drawing.Point(958, 68);
			this.buttonAddEdit.Margin = new System.Windows.Forms.Padding(4);
			this.buttonAddEdit.Name = "buttonAddEdit";
			this.buttonAddEdit.Size = new System.Drawing.Size(109, 29);
			this.buttonAddEdit.TabIndex = 4;
			this.buttonAddEdit.Text = "Add";
			this.buttonAddEdit.UseVisualStyleBackColor = true;
			this.buttonAddEdit.Click += new System.EventHandler(this.buttonAddEdit_Click);
			// 
			// buttonPreview
			// 
			this.buttonPreview.Location = new System.Drawing.Point(958, 31);
			this.buttonPreview.Margin = new System.Windows.Forms.Padding(4);
			this.buttonPreview.Name = "buttonPreview";
			this.buttonPreview.Size = new System.Drawing.Size(109, 29);
			this.buttonPreview.TabIndex = 3;
			this.buttonPreview.Text = "Preview/Edit";
			this.buttonPreview.UseVisualStyleBackColor = true;
			this.buttonPreview.Click += new System.EventHandler(this.buttonPreview_Click);
			// 
			// checkBoxPrompted
			// 
			this.checkBoxPrompted.AutoSize = true;
			this.checkBoxPrompted.Location = new System.Drawing.Point(12, 142);
			this.checkBoxPrompted.Margin = new System.Windows.Forms.Padding(4);
			this.checkBoxPrompted.Name = "checkBoxPrompted";
			this.checkBoxPrompted.Size = new System.Drawing.Size(151, 21);
			this.checkBoxPrompted.TabIndex = 2;
			this.checkBoxPrompted.Text = "checkBoxPrompted";
			this.checkBoxPrompted.UseVisualStyleBackColor = true;
			this.checkBoxPrompted.CheckedChanged += new System.EventHandler(this.checkBoxPrompted_CheckedChanged);
			// 
			// labelInstructions
			// 
			this.labelInstructions.AutoSize = true;
			this.labelInstructions.Location = new System.Drawing.Point(9, 9);
			this.labelInstructions.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelInstructions.Name = "labelInstructions";
			this.labelInstructions.Size = new System.Drawing.Size(91, 17);
			this.labelInstructions.TabIndex = 1;
			this.labelInstructions.Text = "labelInstructs";
			// 
			// checkedListBox1
			// 
			this.checkedListBox1.FormattingEnabled = true;
			this.checkedListBox1.Location = new System.Drawing.Point(4, 31);
			this.checkedListBox1.Margin = new System.Windows.Forms.Padding(4);
			this.checkedListBox1.Name = "checkedListBox1";
			this.checkedListBox1.Size = new System.Drawing.Size(1062, 123);
			this.checkedListBox1.TabIndex = 0;
			// 
			// buttonNext
			// 
			this.buttonNext.Location = new System.Drawing.Point(963, 664);
			this.buttonNext.Margin = new System.Windows.Forms.Padding(4);
			this.buttonNext.Name = "buttonNext";
			this.buttonNext.Size = new System.Drawing.Size(120, 58);
			this.buttonNext.TabIndex = 2;
			this.buttonNext.Text = "NEXT >>";
			this.buttonNext.UseVisualStyleBackColor = true;
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			// 
			// buttonBack
			// 
			this.buttonBack.Location = new System.Drawing.Point(831, 664);
			this.buttonBack.Margin = new System.Windows.Forms.Padding(4);
			this.buttonBack.Name = "buttonBack";
			this.buttonBack.Size = new System.Drawing.Size(120, 58);
			this.buttonBack.TabIndex = 3;
			this.buttonBack.Text = "<< BACK";
			this.buttonBack.UseVisualStyleBackColor = true;
			this.buttonBack.Click += new System.EventHandler(this.buttonBack_Click);
			// 
			// buttonCancel
			// 
			this.buttonCancel.Location = new System.Drawing.Point(16, 664);
			this.buttonCancel.Margin = new System.Windows.Forms.Padding(4);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(94, 58);
			this.buttonCancel.TabIndex = 4;
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.UseVisualStyleBackColor = true;
			this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
			// 
			// panelRTF
			// 
			this.panelRTF.Controls.Add(this.richTextBox);
			this.panelRTF.Location = new System.Drawing.Point(16, 12);
			this.panelRTF.Margin = new System.Windows.Forms.Padding(4);
			this.panelRTF.Name = "panelRTF";
			this.panelRTF.Size = new System.Drawing.Size(1076, 450);
			this.panelRTF.TabIndex = 5;
			// 
			// labelDisabled
			// 
			this.labelDisabled.AutoSize = true;
			this.labelDisabled.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.labelDisabled.ForeColor = System.Drawing.Color.DarkRed;
			this.labelDisabled.Location = new System.Drawing.Point(134, 669);
			this.labelDisabled.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelDisabled.Name = "labelDisabled";
			this.labelDisabled.Size = new System.Drawing.Size(567, 20);
			this.labelDisabled.TabIndex = 6;
			this.labelDisabled.Text = "This feature is disabled; you must have ARG Full Feature Version.";
			// 
			// ReportBuilderGenericWindow
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(120F, 120F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.ClientSize = new System.Drawing.Size(1105, 735);
			this.ControlBox = false;
			this.Controls.Add(this.labelDisabled);
			this.Controls.Add(this.panelBottomPanel);
			this.Controls.Add(this.panelRTF);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.buttonBack);
			this.Controls.Add(this.buttonNext);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Margin = new System.Windows.Forms.Padding(4);
			this.Name = "ReportBuilderGenericWindow";
			this.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultBounds;
			this.Text = "Report Builder";
			this.panelBottomPanel.ResumeLayout(false);
			this.panelBottomPanel.PerformLayout();
			this.panelRTF.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
