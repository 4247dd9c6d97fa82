/*
 * Shows a modal progress form while a background thread builds a report document from the elements
 * of a ReportFile, then saves it in the chosen format and again as PDF. The constructor sizes the
 * progress bar, starts WorkerThread and enables a 250 ms timer. The worker reports through
 * SetStatus and SetProgress1, which marshal onto the UI thread, and signals its end through the
 * _reportcompleted flag; timerUpdate_Tick polls that flag and closes the form with OK. Cancel
 * aborts the thread and closes the document. GenerateOneSheet is a separate static path that
 * writes a one-page RTF without showing the form.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Threading;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Utilities;
using com.PrineRex.SerialComs;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Summary description for Generator.
	/// </summary>
	public class Generator : System.Windows.Forms.Form
	{
		private System.Windows.Forms.ProgressBar progressBar1;
		private System.Windows.Forms.Label labelInstruct;
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Source of the element list, the cover, header and footer elements, the page setup and
		/// the output file name used by WorkerThread.
		/// </summary>
		private ReportFile _report = null;
		Thread _thread = null;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Timer timerUpdate;
		/// <summary>
		/// Written by the worker thread and read by buttonCancel_Click to decide whether the thread
		/// still needs aborting.
		/// </summary>
		bool _threadrunning = false;
		private System.Windows.Forms.Label labelStatus;
		/// <summary>
		/// Created inside WorkerThread but also closed by buttonCancel_Click, so it is shared by
		/// both threads.
		/// </summary>
		private IARGDocument _argdocument = null;
		/// <summary>
		/// Holds the element being rendered, assigned just before its RenderTo call.
		/// </summary>
		IReportElement _currentelement = null;
		/// <summary>
		/// Set by the worker on every finishing path except a failed StartNewDocument; the timer
		/// closes the form with OK once it is true.
		/// </summary>
		bool _reportcompleted = false;
		ErrorLogger _logger = null;

		// for debugging
		bool _bypassthread = false;		// debug only

		/// <summary>
		/// Both are read from the registry in the constructor, with "" as the default, and passed
		/// to the serial-port check at the start of WorkerThread.
		/// </summary>
		private string _key;
		private string _serial;
		private LicenseType _licensemode = LicenseType.Free;

		public LicenseType LicenseMode
		{
			get {return _licensemode;}
		}

		public Generator(ReportFile report, ErrorLogger logger, LicenseType lic)
		{
			_logger = logger;
			_report = report;
			_key = (string)RegistryRelated.GetRENTALIXRegistryItem("LIC:Key", "");
			_serial = (string)RegistryRelated.GetRENTALIXRegistryItem("LIC:Serial", "");
			_licensemode = lic;

			InitializeComponent();
			FormsRelated.StandardFormSettings(this);

			labelInstruct.Text = "Generating Report";
			SetStatus("Starting Report...");
			progressBar1.Minimum = 0;
			// One progress step per element, so the bar reaches Maximum only when SetProgress1(-1)
			// is called after all elements have rendered.
			progressBar1.Maximum = _report.GetElements().Count;
			progressBar1.Value = 0;

			// In this mode the whole report is built synchronously inside the constructor, before
			// the form is shown, and the timer is never enabled.
			if (_bypassthread)
			{
				WorkerThread();
				return;
			}

			// launch the processing thread
			_thread = new Thread(new ThreadStart(WorkerThread));
			// The worker starts before the timer is enabled; a fast worker may already have set
			// _reportcompleted, and the first tick then closes the form.
			_thread.Start();
			this.Cursor = System.Windows.Forms.Cursors.WaitCursor;

			// enable a timer to close the form to allow the cursor to update
			timerUpdate.Enabled = true;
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
                System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Generator));
                this.progressBar1 = new System.Windows.Forms.ProgressBar();
                this.labelInstruct = new System.Windows.Forms.Label();

                this.buttonCancel = new System.Windows.Forms.Button();
                this.labelStatus = new System.Windows.Forms.Label();
                this.timerUpdate = new System.Windows.Forms.Timer(this.components);
                this.SuspendLayout();

                // progressBar1
                //
                this.progressBar1.Location = new System.Drawing.Point(10, 111);
                this.progressBar1.Name = "progressBar1";
                this.progressBar1.Size = new System.Drawing.Size(430, 26);
                this.progressBar1.TabIndex = 0;

                // labelInstruct
                //
                this.labelInstruct.Location = new System.Drawing.Point(19, 28);
                this.labelInstruct.Name = "labelInstruct";
                this.labelInstruct.Size = new System.Drawing.Size(421, 64);
                this.labelInstruct.TabIndex = 1;

                // buttonCancel
                //
                this.buttonCancel.Location = new System.Drawing.Point(155, 291);
                this.buttonCancel.Name = "buttonCancel";
                this.buttonCancel.Size = new System.Drawing.Size(146, 36);
                this.buttonCancel.TabIndex = 3;
                this.buttonCancel.Text = "Cancel";
                this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);

                // labelStatus
                //
                this.labelStatus.Location = new System.Drawing.Point(10, 155);
                this.labelStatus.Name = "labelStatus";
                this.labelStatus.Size = new System.Drawing.Size(430, 125);
                this.labelStatus.TabIndex = 4;

                // timerUpdate
                //
                this.timerUpdate.Interval = 250;
                this.timerUpdate.Tick += new System.EventHandler(this.timerUpdate_Tick);
                // Generator
                //
                this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
                this.ClientSize = new System.Drawing.Size(451, 336);
                this.ControlBox = false;
                this.Controls.Add(this.labelStatus);
                this.Controls.Add(this.buttonCancel);
                this.Controls.Add(this.labelInstruct);
                this.Controls.Add(this.progressBar1);
                this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
                this.MaximizeBox = false;
                this.MinimizeBox = false;
                this.Name = "Generator";
                this.Text = "Report";
                this.ResumeLayout(false);
		}
		#endregion

		private delegate void SetProgress1Callback(int v1);

		private void SetProgress1(int v1)
		{
			// The worker thread calls this, so the call is re-posted to the UI thread through
			// Invoke, which blocks until the control has been updated.
			if (this.progressBar1.InvokeRequired) 
			{
				SetProgress1Callback d = new SetProgress1Callback(SetProgress1);
				this.Invoke(d, new object[]{v1});
			} 
			else 
			{
                // A negative value means "done": with 3 elements the worker shows 0, 1 and 2, and
                // then -1 sets the value to Maximum, 3.
                if (v1 < 0)
                    v1 = this.progressBar1.Maximum;
				progressBar1.Value = v1;
			}
		}

		delegate void SetStatusCallback(string s);

		private void SetStatus(string s)
		{
			// Every status message is logged at Low level before it is marshalled to the label.
			_logger.Add("SET STATUS = " + s, ErrorLogger.ErrorType.Low, "Generator:SetStatus");

			if (this.labelStatus.InvokeRequired) 
			{
				SetStatusCallback d = new SetStatusCallback(SetStatus);
				this.Invoke(d, new object[]{s});
			} 
			else 
			{
				labelStatus.Text = s;
			}
		}

		//------------------------------------------------------

		public static bool GenerateOneSheet(string locpath, ErrorLogger logger, out string name)
		{
			// name is set to the target path before the old file is deleted, so on a false result
			// it may already hold that path.
			name = null;
			try
			{
				string path = DirectoryRelated.GetPath(locpath);
				string simple = DirectoryRelated.GetLocationName(locpath);
			
				// word
				string word = path + simple + " Quick Report.rtf";

				name = word;

				// delete the existing file first

				try
				{
					// A delete that throws, for example because the file is locked, shows a
					// message box and returns false without creating a document.
					FileInfo f = new FileInfo(word);
					if (f.Exists)
						f.Delete();
				}
				catch
				{
					MessageBox.Show("Unable to generate report! Do you have the report open in another window?", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return false;
				}

				// Same document lifecycle as WorkerThread: StartNewDocument, render, Complete,
				// Save, Close; null means no merge document.
				IARGDocument d = new OpenWordInterface();
				d.Logger = logger;

				d.StartNewDocument(null);

				Report_OnePage one = new Report_OnePage();
				one.Storage.DataPath = locpath;
				one.Storage.HeadLine = "";
				one.RenderTo(d);

				d.Complete();
				d.Save(word, OutputType.Rtf);
				d.Close();
				return true;
			}
			catch (Exception ){}
			// Any exception from building or saving the sheet is swallowed, and the caller only
			// sees false.
			return false;
		}
	

		//
		//
		//

		protected void WorkerThread()
		{
			// The whole body sits in one try, so any exception not handled below ends in the
			// "Report Failed" status with _reportcompleted set.
			try
			{
				_threadrunning = true;
				_documentcreated = false;		// we don't have one yet
				ArrayList elements = _report.GetElements();
				_argdocument = null;

				// The serial-port check and proc.Go() run before any document work; they
				// short-circuit in order, so a port that is not available skips the send.
				SerialPort sp = new SerialPort();
				// the USB serial port has to be connected to open it!

				Process proc = new Process();

				// if the license key is connected and the app validates the key, the result is TRUE
				// IF EITHER OF THE CHECKS OR THE STARTUP FAIL, SHUT DOWN IMMEDIATELY
				if (! sp.IsAvailable_COM(_serial) || 
					! sp.Send(_serial, _key) || 
					! proc.Go())
				{
					// shut down immediately
					_threadrunning = false;
					// Setting _reportcompleted lets the timer close the form with OK even though
					// no document exists; WasDocumentCreated stays false.
					_reportcompleted = true;
					SetStatus("An error has occurred.");
					_logger.Add("Unable to verify code.", ErrorLogger.ErrorType.High, "Generator");
					return;
				}


				// Create the ARG Document Object
				OutputType type = OutputType.Word;
				try
				{
					// Output stays Word unless the extension returned by GetExt, lowercased,
					// equals "rtf"; the same type is used for the first Save.
					string ext = DirectoryRelated.GetExt(_report.WordName).ToLower();
					if (ext.CompareTo("rtf") == 0)
						type = OutputType.Rtf;

					_argdocument = new OpenWordInterface();
					_argdocument.Logger = _logger;
				}
				catch (Exception e3)
				{
					_argdocument = null;
					_logger.Add("Unable to create interface", e3, ErrorLogger.ErrorType.High, "Generator");
				}

				// Reached when creating the interface threw; the bar is filled and the form is
				// allowed to close.
				if (_argdocument == null)
				{
					SetProgress1(-1);
					SetStatus("An error has occurred.");
					_threadrunning = false;
					_reportcompleted = true;
					_logger.Add("Unable to create interface", ErrorLogger.ErrorType.High, "Generator");
					return;
				}

				SetStatus("Opening Word");
				if (OutputType.Rtf == type)
				{
					SetStatus("Opening RTF Document");
				}

				_logger.Add("Report Name: " + _report.WordName, ErrorLogger.ErrorType.Low, "");


				// The registry default is "", and empty, missing or unreadable paths all become
				// null, which means "start a blank document".
				string mergename = (string)RegistryRelated.GetRENTALIXRegistryItem("Merge:FileName", "");
				if (mergename != null)
				{
					
					try
					{
						if (mergename.Length <= 0)
						{
							mergename = null;
						}
						else if (!File.Exists(mergename))
						{
							mergename = null;
						}
					}
					catch 
					{
						mergename = null;
					}
				}

				if (mergename == null)
				{
					_logger.Add("Merge: NULL", ErrorLogger.ErrorType.Low, "Generator");
				}
				else
				{
					_logger.Add("Merge: " + mergename, ErrorLogger.ErrorType.Low, "Generator");
				}

				// On this path _reportcompleted stays false, so the timer never closes the form;
				// it remains open showing the message until Cancel is pressed.
				if (false == _argdocument.StartNewDocument(mergename))
				{
					SetStatus("Unable to create document! Please close any open ARG reports.");
					_documentaborted = false;
					_documentcreated = false;
					_threadrunning = false;
					_reportcompleted = false;
					return;
				}
	

				SetStatus("Setting up report");

				// Setup the front page
				
				_logger.Add("Try Cover", ErrorLogger.ErrorType.Low, "Generator");
				Report_Cover rcover = new Report_Cover();
				// The new instance only provides the type; FindType returns the report's own
				// element of that type, or null when the report has none.
				rcover = (Report_Cover)_report.FindType(rcover.GetType());
				if (rcover != null)
				{
					Report_Cover_Storage st = (Report_Cover_Storage)rcover.Storage;
					_argdocument.CoverPage(st.logofilename, st.companyname, st.title, st.covertext);
					_logger.Add("Logopath=" + st.logofilename, ErrorLogger.ErrorType.Low, "Generator");
				}
			
				// Send any overall headers and footers
				string headertext = "";
				string footertext = "";
				bool showpagenums = false;

				Report_Header rphead = new Report_Header();
				rphead = (Report_Header)_report.FindType(rphead.GetType());
				if (rphead != null)
				{
					headertext = ((Report_Header_Storage)rphead.Storage).col1;
				}

				Report_Footer rpfoot = new Report_Footer();
				rpfoot = (Report_Footer)_report.FindType(rpfoot.GetType());
				if (rpfoot != null)
				{
					Report_Footer_Storage st = (Report_Footer_Storage)rpfoot.Storage;
					showpagenums = st.showpagenums;
					footertext = st.text;
				}

				// Header and footer are sent only when at least one text is non-empty;
				// showpagenums alone does not trigger the call.
				if (headertext.Length > 0 || footertext.Length > 0)
				{
					_argdocument.HeaderFooter(headertext, footertext, showpagenums);
				}

				// Send any Ovrall page settings

				System.Drawing.Printing.Margins m = _report.Setup.PageMargins;
				// Report margins and orientation are applied only to blank documents; a merge
				// document keeps its own layout.
				if (mergename == null)
				{
					// the margins are already set when document was merged
					_argdocument.Margins(m, _report.Setup.Landscape);
				}

	

				// The registry default is 1, so page breaks are on unless the value is stored as
				// exactly 0.
				int v = (int)RegistryRelated.GetRENTALIXRegistryItem("ARGAutoBreaks", 1);
				if (v == 0)
					_argdocument.AddPageBreaks = false;
				else
					_argdocument.AddPageBreaks = true;

				_logger.Add("Start element dump", ErrorLogger.ErrorType.Low, "Generator");
				// Create all the elements
				for(int x=0; x<elements.Count; x++)
				{
					IReportElement element = (IReportElement)elements[x];
					element.LicenseMode = _licensemode;

					// Progress is set to the element's index before it renders, so the bar shows
					// how many elements have finished.
					SetProgress1(x);
					_currentelement = element;
					SetStatus("Creating " + element.Name);
					element.RenderTo(_argdocument);
				}

				// Finalize the document processing

				SetStatus("Finalizing Document.");
				_argdocument.Complete();

				SetProgress1(-1);
				SetStatus("Complete. Saving document...");

				// The PDF copy goes beside the main output with only the extension changed, for
				// example a.doc becomes a.pdf.
				string pdfname = Path.ChangeExtension(_report.WordName, "pdf");

				_argdocument.Save(_report.WordName, type);
				_argdocument.Save(pdfname, OutputType.Pdf);

				// allow the ARG Document object to clean up

				_argdocument.Close();

				// All three flags are set only after both saves and Close have returned.
				_documentcreated = true;
				_threadrunning = false;
				_reportcompleted = true;
			}
			catch (Exception e)
			{
				// Any exception in the worker lands here; the form still closes with OK through
				// the timer, and WasDocumentCreated reports false.
				SetStatus("Report Failed");
				_logger.Add("Failure to create ARG Document: " + _report.WordName, e, ErrorLogger.ErrorType.High, "Generate:Worker");
				_documentcreated = false;
				_threadrunning = false;
				_reportcompleted = true;
			}
		}

		/// <summary>
		/// True only when WorkerThread ran to the end; callers read it after the dialog closes.
		/// </summary>
		bool _documentcreated = false;
		bool _documentaborted = false;

		public bool WasDocumentCreated {get {return _documentcreated;}}
		public bool WasDocumentAborted {get {return _documentaborted;}}

		private void buttonCancel_Click(object sender, System.EventArgs e)
		{
			try
			{
				this.Cursor = System.Windows.Forms.Cursors.Default;
				_documentaborted = true;
				// Abort is attempted only while the worker reports itself running, and any
				// exception it raises is swallowed by the catch below.
				if (_threadrunning && _thread != null)
					_thread.Abort();

				// Gives the worker a second to stop before the shared document is closed from this
				// thread.
				Thread.Sleep(1000);

				if (_argdocument != null)
					_argdocument.Close();
			}
			catch (Exception) {}

			// Set outside the try, so Cancel always closes the form even if aborting or closing
			// failed.
			DialogResult = System.Windows.Forms.DialogResult.Cancel;
		}

		private void timerUpdate_Tick(object sender, System.EventArgs e)
		{
			// Runs on the UI thread every 250 ms and turns the worker's flag into an OK result
			// that closes the modal form.
			if (_reportcompleted)
			{
				timerUpdate.Enabled = false;
				this.Cursor = System.Windows.Forms.Cursors.Default;
				DialogResult = System.Windows.Forms.DialogResult.OK;
			}
		}

		
	}
}
