/*
 * Binds a grid straight to the Events table, so edits, added rows and deleted rows go into that
 * table at once. Row events set a dirty flag. On closing, the pending edit is committed and
 * Events.Save runs only if the flag is set. Of the command methods, only copy does anything.
 */
using System;
using System.Data;
using System.Windows.Forms;
using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// MDI viewer and editor of a location's event markers (date/time and label); changes are
	/// saved to the events file when the window closes.
	/// </summary>
	public class EventsForm : System.Windows.Forms.Form, IWSPCForm
	{
		private ErrorLogger _logger;
		private Events _events;
		private DataGridView grid;
		private string _title = "";
		private bool _changed;

		public EventsForm(ErrorLogger logger, Events events)
		{
			_logger = logger;
			_events = events;
			this.grid = new DataGridView();
			this.grid.Dock = DockStyle.Fill;
			this.grid.AllowUserToAddRows = true;
			this.grid.AllowUserToDeleteRows = true;
			this.grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
			this.grid.DataSource = _events.Table;
			this.ClientSize = new System.Drawing.Size(480, 300);
			this.Controls.Add(this.grid);
			// The flag is never cleared, because saving happens only once, at close.
			_events.Table.RowChanged += delegate { _changed = true; };
			_events.Table.RowDeleted += delegate { _changed = true; };
			this.Closing += new System.ComponentModel.CancelEventHandler(this.EventsForm_Closing);
			FormsRelated.StandardFormSettings(this);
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

		private void EventsForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// EndEdit commits a cell that is still being edited, so its value reaches the table
			// and raises RowChanged before the flag is tested.
			grid.EndEdit();
			if (_changed && !_events.Save())
				MessageBox.Show("Unable to save the events.", "Events", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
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
			System.Text.StringBuilder sb = new System.Text.StringBuilder();
			foreach (DataRow row in _events.Table.Rows)
			{
				// Deleted rows stay in Rows until changes are accepted, and reading their values
				// throws, so they are skipped.
				if (row.RowState == DataRowState.Deleted)
					continue;
				// Only the first two columns are copied, one tab-separated line per row, such as
				// time, tab, "Door open", CRLF.
				sb.Append(row[0]).Append('\t').Append(row[1]).Append("\r\n");
			}
			Clipboard.SetDataObject(sb.ToString(), true);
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
