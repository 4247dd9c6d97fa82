/*
 * Shows a file's text read-only in a docked, scrollable text box, titled with the file name. Copy
 * puts the whole text on the clipboard; the other command methods do nothing.
 */
using System;
using System.IO;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// MDI viewer of an experiment or results file (.exp), shown as text.
	/// </summary>
	public class ExperimentNoteForm : System.Windows.Forms.Form, IWSPCForm
	{
		private ErrorLogger _logger;
		private TextBox textBox;
		private string _title = "";

		public ExperimentNoteForm(string path, ErrorLogger logger)
		{
			_logger = logger;
			this.textBox = new TextBox();
			this.textBox.Multiline = true;
			this.textBox.ReadOnly = true;
			this.textBox.ScrollBars = ScrollBars.Both;
			this.textBox.Dock = DockStyle.Fill;
			// If the read fails, the error is logged under the EXPNOTE tag, and the window still
			// opens with an empty box.
			try
			{
				this.textBox.Text = File.ReadAllText(path);
			}
			catch (Exception ex)
			{
				_logger.Add("Unable to read experiment " + path, ex, ErrorLogger.ErrorType.Error, "EXPNOTE");
			}
			this.ClientSize = new System.Drawing.Size(480, 360);
			this.Controls.Add(this.textBox);
			FormsRelated.StandardFormSettings(this);
			// Only the file name is shown, so "C:\data\run1.exp" gives "Experiment: run1.exp".
			DisplayTitle = "Experiment: " + Path.GetFileName(path);
		}

		public string DisplayTitle
		{
			get { return _title; }
			set
			{
				_title = value;
				this.Text = _title;
			}
		}

		#region IWSPCForm Members

		public ErrorLogger Logger
		{
			get { return _logger; }
		}

		public void DoPrint()
		{
		}

		public void DoCopy()
		{
			// The whole text is copied, not the selection, and true keeps it on the clipboard
			// after the program exits.
			Clipboard.SetDataObject(textBox.Text, true);
		}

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
		}

		#endregion
	}
}
