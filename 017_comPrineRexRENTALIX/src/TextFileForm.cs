/*
 * Shows lines of text in a docked multiline text box, loaded from a string array, from a
 * StringBuilder split on CRLF, or from a file on disk. Save and Save As both go through DoSave,
 * which writes the text box's current lines to the form's file or to a path picked in a dialog.
 * Closing offers the same save when the text was edited and the form is not read-only. Print and
 * preview build a new C1 document from the current lines with the display title as page header,
 * and Copy puts _data on the clipboard.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Windows.Forms;
using System.Runtime.CompilerServices;
using com.PrineRex.Utilities;
using System.Text;

using C1.C1Preview;
using C1.Win.C1Preview;

namespace com.PrineRex.RENTALIX
{
	public class TextFileForm : System.Windows.Forms.Form, IWSPCForm
	{
		private System.Windows.Forms.MainMenu mainMenu1;
		private System.Windows.Forms.MenuItem menuFile;
		private System.Windows.Forms.MenuItem menuItemFileSave;
		private System.Windows.Forms.MenuItem menuCopy;
		private System.Windows.Forms.MenuItem menuItemEditCopy;
		private System.Windows.Forms.MenuItem menuItemFileClose;
		private System.Windows.Forms.TextBox textBox;
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Snapshot of the lines, set by a constructor and refreshed from the text box only by
		/// DoSave and GetPrintDoc.
		/// </summary>
		private string[] _data;
		private string _title="";
		private System.Windows.Forms.MenuItem menuItemSep;
		private System.Windows.Forms.MenuItem menuItemFilePrint;
		/// <summary>
		/// Null when the text came from memory, so Save then opens a save dialog.
		/// </summary>
		private string _filename;
		private System.Windows.Forms.MenuItem menuItemFileSaveAs;
		private System.Windows.Forms.MenuItem menuItemPrintPreview;
		private C1.C1Preview.C1PrintDocument c1PrintDocument1;
		private bool _readonly;
		private ErrorLogger _logger;

		/// <summary>
		/// The title is also the print page header; the constructors set the caption to "Text"
		/// without touching _title.
		/// </summary>
		public string DisplayTitle
		{
			get {return _title;}
			set 
			{
				_title = value;
				this.Text = _title;
			}
		}

		/// <summary>
		/// Keeps the Save menu item and the text box in step with the flag.
		/// </summary>
		public bool ReadOnly
		{
			get {return _readonly;}
			set
			{
				_readonly = value;
				this.menuItemFileSave.Enabled = !value;
				this.textBox.ReadOnly = value;
			}
		}

		public TextFileForm(ErrorLogger logger, String[] data)
		{
			_logger = logger;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			_filename = null;

			_data = data;
			textBox.Lines = _data;
			this.Text = "Text";
			textBox.Select(0,0);
		}

		public TextFileForm(ErrorLogger logger, ref System.Text.StringBuilder data)
		{
			_logger = logger;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			_filename = null;
			_readonly = true;

			string d = data.ToString();
			string[] sep = {"\r\n"};
			// StringSplitOptions.None keeps empty pieces, so "a\r\nb\r\n" yields {"a", "b", ""}.
			string[] lines = d.Split(sep, StringSplitOptions.None);

			_data = lines;
			textBox.Lines = lines;
			this.Text = "Text";
			textBox.Select(0,0);
		}

		public TextFileForm(ErrorLogger logger, string filename)
		{
			_logger = logger;
			InitializeComponent();

			FormsRelated.StandardFormSettings(this);
			_filename = filename;
			_data = FileRelated.ReadTextFile(filename);
			
			// Only the ReadOnly attribute bit is tested; any other file stays editable because
			// _readonly defaults to false.
			if ((System.IO.File.GetAttributes(filename) & System.IO.FileAttributes.ReadOnly)
				== System.IO.FileAttributes.ReadOnly)
			{
				_readonly = true;
			}

			textBox.Lines = _data;

			this.Text = "Text";
			textBox.Select(0,0);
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

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TextFileForm));
			this.textBox = new System.Windows.Forms.TextBox();
			this.mainMenu1 = new System.Windows.Forms.MainMenu(this.components);
			this.menuFile = new System.Windows.Forms.MenuItem();
			this.menuItemFileSave = new System.Windows.Forms.MenuItem();
			this.menuItemFileSaveAs = new System.Windows.Forms.MenuItem();
			this.menuItemFilePrint = new System.Windows.Forms.MenuItem();
			this.menuItemPrintPreview = new System.Windows.Forms.MenuItem();
			this.menuItemFileClose = new System.Windows.Forms.MenuItem();
			this.menuItemSep = new System.Windows.Forms.MenuItem();
			this.menuCopy = new System.Windows.Forms.MenuItem();
			this.menuItemEditCopy = new System.Windows.Forms.MenuItem();
			this.c1PrintDocument1 = new C1.C1Preview.C1PrintDocument();
			((System.ComponentModel.ISupportInitialize)(this.c1PrintDocument1)).BeginInit();
			this.SuspendLayout();
			//
			// textBox
			//
			this.textBox.AcceptsReturn = true;
			this.textBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBox.Location = new System.Drawing.Point(0, 0);
			this.textBox.Multiline = true;
			this.textBox.Name = "textBox";
			this.textBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.textBox.Size = new System.Drawing.Size(512, 325);
			this.textBox.TabIndex = 0;
			this.textBox.Text = "textBox";
			this.textBox.Enter += new System.EventHandler(this.textBox_Enter);
			//
			// mainMenu1
			//
			this.mainMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					  this.menuFile,
																					  this.menuCopy});
			//
			// menuFile
			//
			this.menuFile.Index = 0;
			this.menuFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					 this.menuItemFileSave,
																					 this.menuItemFileSaveAs,
																					 this.menuItemFilePrint,
																					 this.menuItemPrintPreview,
																					 this.menuItemFileClose,
																					 this.menuItemSep});
			this.menuFile.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
			this.menuFile.Text = "&File";
			//
			// menuItemFileSave
			//
			this.menuItemFileSave.Index = 0;
			this.menuItemFileSave.MergeOrder = 1;
			this.menuItemFileSave.Text = "&Save";
			this.menuItemFileSave.Click += new System.EventHandler(this.menuItemFileSave_Click);
			//
			// menuItemFileSaveAs
			//
			this.menuItemFileSaveAs.Index = 1;
			this.menuItemFileSaveAs.MergeOrder = 1;
			this.menuItemFileSaveAs.Text = "Save &As...";
			this.menuItemFileSaveAs.Click += new System.EventHandler(this.menuItemFileSaveAs_Click);
			//
			// menuItemFilePrint
			//
			this.menuItemFilePrint.Index = 2;
			this.menuItemFilePrint.MergeOrder = 2;
			this.menuItemFilePrint.Text = "&Print";
			this.menuItemFilePrint.Click += new System.EventHandler(this.menuItemFilePrint_Click);
			//
			// menuItemPrintPreview
			//
			this.menuItemPrintPreview.Index = 3;
			this.menuItemPrintPreview.MergeOrder = 3;
			this.menuItemPrintPreview.Text = "Print Preview...";
			this.menuItemPrintPreview.Click += new System.EventHandler(this.menuItemPrintPreview_Click);
			//
			// menuItemFileClose
			//
			this.menuItemFileClose.Index = 4;
			this.menuItemFileClose.MergeOrder = 3;
			this.menuItemFileClose.Text = "&Close";
			this.menuItemFileClose.Click += new System.EventHandler(this.menuItemFileClose_Click);
			//
			// menuItemSep
			//
			this.menuItemSep.Index = 5;
			this.menuItemSep.MergeOrder = 4;
			this.menuItemSep.Text = "-";
			//
			// menuCopy
			//
			this.menuCopy.Index = 1;
			this.menuCopy.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					 this.menuItemEditCopy});
			this.menuCopy.MergeOrder = 1;
			this.menuCopy.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
			this.menuCopy.Text = "&Edit";
			//
			// menuItemEditCopy
			//
			this.menuItemEditCopy.Index = 0;
			this.menuItemEditCopy.Text = "&Copy";
			this.menuItemEditCopy.Click += new System.EventHandler(this.menuItemEditCopy_Click);
			//
			// c1PrintDocument1
			//
			this.c1PrintDocument1.PageLayouts.Default.PageSettings = new C1.C1Preview.C1PageSettings(false, System.Drawing.Printing.PaperKind.Letter, false, "1in", "1in", "1in", "1in", System.Drawing.Printing.PaperSourceKind.AutomaticFeed, 7, null, System.Drawing.Printing.PrinterResolutionKind.Custom, 600, 600);
			//
			// TextFileForm
			//
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(512, 325);
			this.Controls.Add(this.textBox);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Menu = this.mainMenu1;
			this.Name = "TextFileForm";
			this.Text = "TextFileForm";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.TextFileForm_Closing);
			((System.ComponentModel.ISupportInitialize)(this.c1PrintDocument1)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		private void menuItemFileClose_Click(object sender, System.EventArgs e)
		{
			this.Close();
		}

		/// <summary>
		/// A null filename prompts for a path; cancelling the dialog leaves it null, and nothing is
		/// written.
		/// </summary>
		private void DoSave(string filename)
		{
			_data = textBox.Lines;

			if (filename == null)
			{
				SaveFileDialog dlg = new SaveFileDialog();
				dlg.Filter = "Text files (*.txt)|*.txt";
				dlg.RestoreDirectory = true;
				if (dlg.ShowDialog() == DialogResult.OK)
				{
					filename = dlg.FileName;
				}
			}
			if (filename == null) return;
			if (filename.Length < 1) return;
			// The write does not append, and a false result is reported to the user in a message
			// box.
			if (!FileRelated.WriteTextFile(filename, _data, false))
			{
				System.Windows.Forms.MessageBox.Show("Error saving file!", "Error", MessageBoxButtons.OK,
					MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1);
			}
		}

		private void menuItemFileSave_Click(object sender, System.EventArgs e)
		{
			// Save is skipped when read-only, but Save As has no such check, so the text can still
			// be written to another path.
			if (!_readonly)
				DoSave(_filename);
		}

		private void menuItemFileSaveAs_Click(object sender, System.EventArgs e)
		{
			DoSave(null);
		}

		private void TextFileForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// The prompt cannot cancel closing, so the form still closes if the dialog is
			// cancelled or the write fails.
			if (textBox.Modified && !_readonly)
			{
				if (System.Windows.Forms.MessageBox.Show("Text has changed, "
					+ "would you like to save the changes?", "Text Changed", MessageBoxButtons.YesNo,
					MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
					== DialogResult.Yes)
				{
					DoSave(_filename);
				}
			}
		}

		/// <summary>
		/// Builds a new document on each call. The header area is 0.5 inch high and holds the
		/// centered title, and it is assigned before StartDoc. Each line is then rendered as its
		/// own block between StartDoc and EndDoc.
		/// </summary>
		private C1PrintDocument GetPrintDoc()
		{
			C1PrintDocument printDoc = new C1PrintDocument();
			printDoc.DefaultUnit = C1.C1Preview.UnitTypeEnum.Inch;

			RenderText render = new RenderText(_title,
				new Font(FontFamily.GenericSansSerif, 12),
				C1.C1Preview.AlignHorzEnum.Center);
			render.Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Top;

			RenderArea area = new RenderArea();
			area.Height = "0.5in";
			area.Children.Add(render);
			printDoc.PageLayout.PageHeader = area;

			printDoc.StartDoc();
			
			Font f = new Font(FontFamily.GenericSansSerif, 12F, FontStyle.Regular);
			// Reading the text box here means printouts include edits that have not been saved.
			_data = textBox.Lines;
			foreach (string line in _data)
			{
				printDoc.RenderBlockText(line, f);
			}
			
			printDoc.EndDoc();
			
			return printDoc;
		}

		private void menuItemFilePrint_Click(object sender, System.EventArgs e)
		{
			DoPrint();
		}

		private void menuItemEditCopy_Click(object sender, System.EventArgs e)
		{
			DoCopy();
		}

		private void textBox_Enter(object sender, System.EventArgs e)
		{
			// The constructors set _readonly directly rather than through the property, so the
			// flag reaches the menu and text box only when the text box gains focus.
			this.ReadOnly = _readonly;
		}

		private void menuItemPrintPreview_Click(object sender, System.EventArgs e)
		{
			DoPrintPreview();
		}

		#region IWSPCForm Members

		public ErrorLogger Logger
		{
			get
			{
				return _logger;
			}
		}

		public void DoPrint()
		{
			C1.C1Preview.C1PrintDocument doc = GetPrintDoc();
			doc.PrintDialog();
		}

		public void DoPrintPreview()
		{
			C1PrintPreviewDialog dlg = new C1PrintPreviewDialog();
			dlg.Document = GetPrintDoc();
			dlg.ShowDialog();
		}

		public void DoCopy()
		{
			string buf = "";
			// Every line, including the last, is followed by CRLF.
			foreach (string line in _data)
			{
				buf = buf + line;
				buf = buf + "\r\n";
			}

			Clipboard.SetDataObject(buf, true);
		}

		/// <summary>
		/// This form does nothing for the export, photo and stats commands or for Execute.
		/// </summary>
		public void DoExport()
		{
		}

		public void DoAttachPhoto()
		{
		}

		public void DoAutoStats()
		{
		}

		public void Execute(string cmd)
		{
			// do nothing
		}

		#endregion
	}
}
