/*
 * Runs a Windows Forms window that finds a meter on a serial port, downloads its file directory as
 * JSON, lists its location entries and copies the chosen files to a local destination folder.
 * Button clicks start one-shot timers whose handlers run the blocking serial work on the UI
 * thread, and AddResult pumps messages so progress lines still appear. The static serial methods
 * build 9-byte request frames (SOH, command, five argument bytes, XOR checksum, EOT) and read
 * fixed 266-byte replies through GetExpectedBytes, and GetTheFile then requests numbered blocks
 * until the file is complete. The open port, destination folder, temp folder and last downloaded
 * file live in static fields these methods share, and the port name and destination folder persist
 * in the registry.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO.Ports;
using System.IO;
using com.PrineRex.Utilities;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;

namespace AdvancedSenseTransferPC
{
	/// <summary>
	/// Summary description for Form1.
	/// </summary>
	public class Form1 : System.Windows.Forms.Form
	{
		/// <summary>
		/// Registry key that holds the last working port name and the destination folder. The
		/// constructor creates it when it is missing.
		/// </summary>
		public const string _KEY = @"SOFTWARE\AdvancedSenseTransfer";
		public const string _SELPORT = @"SELPORT";
		public const string _SELECTEDFOLDER = @"FOLDER";

		public const string _VERSION = "2020.11";


		/// <summary>
		/// Request frames start with SOH and end with EOT. Replies read by GetExpectedBytes must
		/// start with STX and end with ETX.
		/// </summary>
		public const int PROTOCOL_SOH = 0x01;
		public const int PROTOCOL_EOT = 0x04;
		public const int PROTOCOL_STX = 0x02;
		public const int PROTOCOL_ETX = 0x03;


		/// <summary>
		/// Command bytes go second in a request frame. A ping reply is recognised when its second
		/// byte echoes PROTOCOL_CMD_PING.
		/// </summary>
		public const int PROTOCOL_CMD_DIRECTORY = 0xD0;
		public const int PROTOCOL_CMD_GETFILE = 0xE0;

		public const int PROTOCOL_CMD_PING = 0x99;
		public const int PROTOCOL_CMD_SHUTDOWN = 0x69;


		/// <summary>
		/// Each block reply carries up to 254 data bytes inside 12 framing bytes: ten header bytes
		/// before the data and two after it, the last of which is ETX. Every block reply is
		/// therefore 266 bytes.
		/// </summary>
		public const int PROTOCOL_BLOCKSIZE = 0xfe;
		/// <summary>
		/// Size of every frame array. This caps numexpected in GetExpectedBytes at 512.
		/// </summary>
		public const int PROTOCOL_BUFFERSIZE = 512;


		public const int FILEBLOCKSIZE_FRAME = 12;


		public static string[] _availableports = null;
		/// <summary>
		/// Set by COM_FINDPORT and left open here until Close or Open Last File.
		/// </summary>
		public static SerialPort _transferport = null;

		/// <summary>
		/// Set in the constructor from the registry or a default, and changed by the Set
		/// Destination link. COMM_GETAFILE writes downloaded files beneath it.
		/// </summary>
		public static string _destinationfolder = null;

		/// <summary>
		/// Destination path of the last main file fetched by the Get Files timer; Open Last File
		/// launches it.
		/// </summary>
		public static string _lastfileopened = null;

		/// <summary>
		/// Per-user folder, ending in a backslash, where each file is received first. The
		/// constructor must set it before COMM_GETAFILE builds names from it.
		/// </summary>
		public static string _APPFOLDER = "";


        private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.Button btnConnect;
		private System.Windows.Forms.Button btnGetFiles;
		private System.Windows.Forms.Button btnClose;
		private System.Windows.Forms.Timer timerCONNECT;
		private System.Windows.Forms.Timer timerGETFILE;
		private System.Windows.Forms.LinkLabel lnkSetDestination;
		private System.Windows.Forms.ListBox lstResults;

		#region FORM INTERFACE STUFF

		protected enum UpdateType
		{
			Clear,
			Replace,
			Append
		}
		
		/// <summary>
		/// Clear leaves the new line as the only line, Append adds it at the end, and Replace
		/// overwrites the last line, which turns a "Getting" line into "Got". The list then scrolls
		/// to the end and its colour resets to green, so a caller that wants another colour must
		/// set it afterwards. DoEvents lets the line paint before the serial work that follows
		/// blocks the UI thread.
		/// </summary>
		protected void AddResult(string res, UpdateType uptype)
		{
			if ( uptype == UpdateType.Clear )
			{
				lstResults.Items.Clear();
				lstResults.Items.Add(res);
			}
			if ( uptype == UpdateType.Append )
			{
				lstResults.Items.Add(res);
			}
			if ( uptype == UpdateType.Replace )
			{
				if ( lstResults.Items.Count > 0 )
				{
					lstResults.Items.RemoveAt(lstResults.Items.Count-1);
				}
				lstResults.Items.Add(res);
			}
			lstResults.TopIndex = lstResults.Items.Count-1;
			lstResults.ForeColor = System.Drawing.Color.DarkGreen;
			System.Windows.Forms.Application.DoEvents();	// Refresh
		}

		#endregion

		private System.Windows.Forms.Button btnOpenLast;
		/// <summary>
		/// Holds the sort column and order. InitList sets it to the date column, descending, and
		/// column clicks change it.
		/// </summary>
		private ListViewColumnSorter lvwColumnSorter = new ListViewColumnSorter();

		/// <summary>
		/// Reads one directory entry: path, num (the device file number), size as a hex string, and
		/// filetime. The size may carry a 0x or x prefix, so "0x1A2B" and "1A2B" both parse to
		/// 6699. ext receives the path's extension. Any missing field or bad value is swallowed and
		/// gives null, with ext left empty.
		/// </summary>
		private FileData GetFileData(JObject file, out string ext)
		{
			ext = "";
			try
			{
				string path = (string)file["path"];
				int num = (int)file["num"];
				string sizestr = (string)file["size"];


				// The HexNumber style does not accept a prefix, so it is removed first.
				if ( sizestr.StartsWith("0x") || sizestr.StartsWith("0X") )
				{
					sizestr = sizestr.Substring(2);
				}
				if ( sizestr.StartsWith("x") || sizestr.StartsWith("X") )
				{
					sizestr = sizestr.Substring(1);
				}

				long size = long.Parse(sizestr, System.Globalization.NumberStyles.HexNumber);
				DateTime ft = (DateTime)file["filetime"];

				string shortname = StringRelated.SensibleLocationName(path);

				ext = DirectoryRelated.GetExt(path);

				return new FileData()
				{
					index = num,
					path = path,
					shortname = shortname,
					size = size,
					subfiles = null,
					filetime = ft
				};
			}
			catch
			{
			}
			return null;
		}
		/// <summary>
		/// Only entries with the LOC extension and a non-zero size become rows. Every other
		/// non-empty entry whose lowercased path contains the LOC path without its extension is
		/// attached as a sub-file, so fetching a row also fetches those files. For example,
		/// "A\Site\Loc1.loc" collects "a\site\loc1\data.clx". Any failure while parsing ends in the
		/// red error message.
		/// </summary>
		private void InitList(string data)
		{
			listView1.Columns.Add("File", 380);
			listView1.Columns.Add("Date", 150);
			listView1.Columns.Add("Size (KB)", 75);

			try
			{
				JObject o1 = JObject.Parse(data);
				foreach (JToken p in o1["files"])
				{
					JObject file = (JObject)p;

					string ext;
					FileData fd = GetFileData(file, out ext);

					if ( ext.ToUpper().CompareTo("LOC") == 0 )
					{ // This a location folder, need to find all of its subfiles (CLX, LSX, CAL, etc.)
						// Lowercased so the containment test below ignores case on both sides.
						string filepath = DirectoryRelated.RemoveExt(fd.path).ToLower();

						ArrayList subfiles = new ArrayList();
						// The whole directory is scanned again for each location entry.
						foreach (JToken r in o1["files"])
						{
							JObject subfile = (JObject)r;

							string subext;
							FileData subfd = GetFileData(subfile, out subext);

							if ( subfd.path.ToLower().Contains(filepath) && subext.ToUpper().CompareTo("LOC") != 0 && subfd.size > 0 )
							{
								subfiles.Add(subfd);
							}
						}

						FileData[] subfilesarray = new FileData[subfiles.Count];
						for ( int i = 0; i < subfiles.Count; i++ )
						{
							subfilesarray[i] = (FileData)subfiles[i];
						}
						fd.subfiles = subfilesarray;

						// Integer division: 1500 bytes shows as 1KB, and anything under 1024 bytes
						// shows as 0KB.
						long kb = fd.size / 1024;
						string size = kb.ToString()+"KB";
						string ft = fd.filetime.ToShortDateString()+" "+fd.filetime.ToShortTimeString();


						string sensiblepath = StringRelated.SensibleSiteAndLocationName(fd.path);


						if ( fd.size > 0 )
						{
							ListViewItem li = new ListViewItem(new string[]{ sensiblepath, ft, size });

							// The row keeps its FileData so the transfer timer can find the device
							// file numbers.
							li.Tag = fd;

							listView1.Items.Add(li);
						}
					}

				}

				// Sorts by the Date column, newest first.
				lvwColumnSorter.SortColumn = 1;
				lvwColumnSorter.Order = SortOrder.Descending;
				listView1.ListViewItemSorter = lvwColumnSorter;
				listView1.Sort();

				SetError(null);

				AddResult("Ready. Select file(s) to transfer.", UpdateType.Clear);
			}
			catch (Exception)
			{				
				SetError("Unable to unpack data from PrineRex Datalogger.");
			}
		}

		/// <summary>
		/// Null clears the list to one blank green line; a message replaces the list in red. The
		/// colour is set after AddResult because AddResult resets it to green.
		/// </summary>
		private void SetError(string e)
		{
			if ( e != null )
			{
				AddResult(e, UpdateType.Clear);
				lstResults.ForeColor = System.Drawing.Color.DarkRed;
			}
			else
			{
				AddResult("", UpdateType.Clear);
				lstResults.ForeColor = System.Drawing.Color.DarkGreen;
			}
		}
		/// <summary>
		/// Leaves Get Files and Open Last File disabled until a row is selected or a download
		/// succeeds. It then loads the destination folder setting, or creates it.
		/// </summary>
		public Form1()
		{
			InitializeComponent();


			lstResults.SelectionMode = SelectionMode.None;

			btnGetFiles.Enabled = false;

			btnOpenLast.Enabled = false;


			// Check the registry, if blank, we need to set destination folder automatically, otherwise set it from registry.
			if ( !com.PrineRex.Utilities.RegistryRelated.TestForKey(_KEY) )
			{
				com.PrineRex.Utilities.RegistryRelated.CreateKey(_KEY);
			}


			string dest = (string)com.PrineRex.Utilities.RegistryRelated.GetRegistryItem(_KEY, _SELECTEDFOLDER, "");
			if ( dest == null || dest.Length == 0 )
			{
				// First-run default is a folder under the user's documents. It is saved to the
				// registry so later runs reuse it.
				string installfolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal)+ @"\GarreLio";
				DirectoryRelated.CreateDirectory(installfolder);

				com.PrineRex.Utilities.RegistryRelated.WriteRegistryItem(_KEY, _SELECTEDFOLDER, installfolder);
				_destinationfolder = installfolder;
			}
			else
			{
				_destinationfolder = dest;
			}

			// The temp folder is created and handed to DestroyAll on every start.
			_APPFOLDER = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+@"\AdvancedSenseTransfer\";
			DirectoryRelated.CreateDirectory(_APPFOLDER);
			FileRelated.DestroyAll(_APPFOLDER, false);
















			AddResult("Ready to connect. Version "+_VERSION, UpdateType.Clear);
			AddResult("", UpdateType.Append);
			AddResult("Make sure Transfer App is running on your PrineRex meter.", UpdateType.Append);
			AddResult("To start app on meter: ", UpdateType.Append);
			AddResult("Select FILE/EXIT on GarreLio software and then press gray DATA TRANSFER button.", UpdateType.Append);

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

		#region WINDOWS FORM DESIGNER GENERATED CODE
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
			this.listView1 = new System.Windows.Forms.ListView();
			this.btnConnect = new System.Windows.Forms.Button();
			this.btnGetFiles = new System.Windows.Forms.Button();
			this.btnClose = new System.Windows.Forms.Button();
			this.timerCONNECT = new System.Windows.Forms.Timer(this.components);
			this.timerGETFILE = new System.Windows.Forms.Timer(this.components);
			this.lnkSetDestination = new System.Windows.Forms.LinkLabel();
			this.lstResults = new System.Windows.Forms.ListBox();
			this.btnOpenLast = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// listView1
			// 
			this.listView1.FullRowSelect = true;
			this.listView1.Location = new System.Drawing.Point(12, 12);
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(649, 377);
			this.listView1.Sorting = System.Windows.Forms.SortOrder.Ascending;
			this.listView1.TabIndex = 1;
			this.listView1.UseCompatibleStateImageBehavior = false;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(listView1_ColumnClick);
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.listView1_SelectedIndexChanged);
			// 
			// btnConnect
			// 
			this.btnConnect.Location = new System.Drawing.Point(681, 12);
			this.btnConnect.Name = "btnConnect";
			this.btnConnect.Size = new System.Drawing.Size(167, 54);
			this.btnConnect.TabIndex = 3;
			this.btnConnect.Text = "Connect";
			this.btnConnect.UseVisualStyleBackColor = true;
			this.btnConnect.Click += new System.EventHandler(this.btnConnect_Click);
			// 
			// btnGetFiles
			// 
			this.btnGetFiles.Location = new System.Drawing.Point(681, 87);
			this.btnGetFiles.Name = "btnGetFiles";
			this.btnGetFiles.Size = new System.Drawing.Size(167, 54);
			this.btnGetFiles.TabIndex = 4;
			this.btnGetFiles.Text = "Get Files";
			this.btnGetFiles.UseVisualStyleBackColor = true;
			this.btnGetFiles.Click += new System.EventHandler(this.btnGetFiles_Click);
			// 
			// btnClose
			// 
			this.btnClose.Location = new System.Drawing.Point(681, 335);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new System.Drawing.Size(167, 54);
			this.btnClose.TabIndex = 5;
			this.btnClose.Text = "Close";
			this.btnClose.UseVisualStyleBackColor = true;
			this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
			// 
			// timerCONNECT
			// 
			this.timerCONNECT.Tick += new System.EventHandler(this.timerCONNECT_Tick);
			// 
			// timerGETFILE
			// 
			this.timerGETFILE.Tick += new System.EventHandler(this.timerGETFILE_Tick);
			// 
			// lnkSetDestination
			// 
			this.lnkSetDestination.AutoSize = true;
			this.lnkSetDestination.Location = new System.Drawing.Point(701, 160);
			this.lnkSetDestination.Name = "lnkSetDestination";
			this.lnkSetDestination.Size = new System.Drawing.Size(130, 17);
			this.lnkSetDestination.TabIndex = 6;
			this.lnkSetDestination.TabStop = true;
			this.lnkSetDestination.Text = "Set Destination File";
			this.lnkSetDestination.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkSetDestination_LinkClicked);
			// 
			// lstResults
			// 
			this.lstResults.FormattingEnabled = true;
			this.lstResults.ItemHeight = 16;
			this.lstResults.Location = new System.Drawing.Point(12, 411);
			this.lstResults.Name = "lstResults";
			this.lstResults.Size = new System.Drawing.Size(836, 132);
			this.lstResults.TabIndex = 7;
			// 
			// btnOpenLast
			// 
			this.btnOpenLast.Location = new System.Drawing.Point(681, 222);
			this.btnOpenLast.Name = "btnOpenLast";
			this.btnOpenLast.Size = new System.Drawing.Size(167, 54);
			this.btnOpenLast.TabIndex = 8;
			this.btnOpenLast.Text = "Open Last File";
			this.btnOpenLast.UseVisualStyleBackColor = true;
			this.btnOpenLast.Click += new System.EventHandler(this.btnOpenLast_Click);
			// 
			// Form1
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(860, 566);
			this.ControlBox = false;
			this.Controls.Add(this.btnOpenLast);
			this.Controls.Add(this.lstResults);
			this.Controls.Add(this.lnkSetDestination);
			this.Controls.Add(this.btnClose);
			this.Controls.Add(this.btnGetFiles);
			this.Controls.Add(this.btnConnect);
			this.Controls.Add(this.listView1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "Form1";
			this.Text = "Transfer";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form1_FormClosing);
			this.Load += new System.EventHandler(this.Form1_Load);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		/// <summary>
		/// Clicking the current sort column flips the order; clicking another column sorts by it
		/// ascending.
		/// </summary>
		private void listView1_ColumnClick(object sender, System.Windows.Forms.ColumnClickEventArgs e)
		{
			if ( e.Column == lvwColumnSorter.SortColumn )
			{	// Same column clicked again, flip the order
				if ( lvwColumnSorter.Order == SortOrder.Ascending )
				{
					lvwColumnSorter.Order = SortOrder.Descending;
				}
				else
				{
					lvwColumnSorter.Order = SortOrder.Ascending;
				}
			}
			else
			{
				lvwColumnSorter.SortColumn = e.Column;
				lvwColumnSorter.Order = SortOrder.Ascending;
			}
			listView1.Sort();
		}

		/// <summary>
		/// The click only starts the one-shot timer. This handler returns, "Connecting..." gets
		/// drawn, and only then does the blocking port search run in the tick.
		/// </summary>
		private void btnConnect_Click(object sender, System.EventArgs e)
		{
			AddResult("Connecting...", UpdateType.Clear);
			timerCONNECT.Enabled = true;

			btnConnect.Enabled = false;
		}



		/// <summary>
		/// On success the port name is saved, so COM_FINDPORT tries that port first next time.
		/// </summary>
		private void DoConnect()
		{
			if ( COM_FINDPORT() )
			{
				string data = COMM_GETFILELIST(_transferport);
				if ( data != null )
				{
					InitList(data);
					btnConnect.Enabled = false;
					AddResult("Ready. Select file(s) to transfer.", UpdateType.Clear);
					com.PrineRex.Utilities.RegistryRelated.WriteRegistryItem(_KEY, _SELPORT, _transferport.PortName);
				}
				else
				{
					SetError("Unable to connect.");
				}
			}
			else
			{
				SetError("Unable to connect.");
			}
		}

		/// <summary>
		/// Opens the port at 115200 baud, 8 data bits, no parity, one stop bit and no handshake,
		/// with 500 ms read and write timeouts. Any failure to open, such as a port already in use,
		/// gives null.
		/// </summary>
		public static SerialPort COMM_OPENPORT(string portname)
		{
			try
			{
				SerialPort port = new SerialPort();

				port.BaudRate = 115200;
				port.DataBits = 8;
				port.StopBits = StopBits.One;
				port.Parity = Parity.None;
				port.PortName = portname;
				port.Handshake = Handshake.None;
				port.WriteTimeout = 500;
				port.ReadTimeout = 500;

				port.Open();

				return port;
			}
			catch (Exception)
			{
			}
			return null;
		}

		/// <summary>
		/// Succeeds only if a 3-byte STX…ETX reply arrives whose middle byte echoes the ping
		/// command.
		/// </summary>
		public static bool COMM_PING(SerialPort port)
		{
			try
			{
				byte[] buffer = new byte[PROTOCOL_BUFFERSIZE];
				int index = 0;

				buffer[index++] = PROTOCOL_SOH;
				buffer[index++] = PROTOCOL_CMD_PING;

				buffer[index++] = 0;
				buffer[index++] = 0;
				buffer[index++] = 0;
				buffer[index++] = 0;
				buffer[index++] = 0;

				// The checksum is SOH XORed with bytes 1 to 6. For a ping the argument bytes are
				// zero, so 0x01 ^ 0x99 gives 0x98.
				byte chsum = PROTOCOL_SOH;
				for ( int i = 1; i < index; i++ )
				{
					chsum ^= buffer[i];
				}

				buffer[index++] = chsum;
				buffer[index++] = PROTOCOL_EOT;


				for ( int i = 0; i < index; i++ )
				{
					port.Write(buffer, i, 1);
				}

				// Gives the device time to answer before polling begins.
				System.Threading.Thread.Sleep(50);

				byte[] response;
				if ( GetExpectedBytes(port, 3, out response) )
				{
					if ( response[1] == PROTOCOL_CMD_PING )
					{
						return true;
					}
				}
			}
			catch (Exception)
			{
			}
			return false;
		}

		/// <summary>
		/// No reply is read, so true means only that all nine bytes were written. A null or closed
		/// port gives false.
		/// </summary>
		public static bool COMM_SHUTDOWN(SerialPort port)
		{
			if ( port == null ) return false;
			if ( port.IsOpen == false ) return false;

			try
			{
				var buffer = new byte[PROTOCOL_BUFFERSIZE];
				int index = 0;

				buffer[index++] = PROTOCOL_SOH;
				buffer[index++] = PROTOCOL_CMD_SHUTDOWN;

				buffer[index++] = 0;
				buffer[index++] = 0;
				buffer[index++] = 0;
				buffer[index++] = 0;
				buffer[index++] = 0;

				byte chsum = PROTOCOL_SOH;
				for ( int i = 1; i < index; i++ )
				{
					chsum ^= buffer[i];
				}

				buffer[index++] = chsum;
				buffer[index++] = PROTOCOL_EOT;


				for ( int i = 0; i < index; i++ )
				{
					port.Write(buffer, i, 1);
				}

				return true;
			}
			catch (Exception)
			{
			}
			return false;
		}

		/// <summary>
		/// Polls until numexpected bytes arrive. The idle counter resets on each byte, and each
		/// empty poll sleeps 3 ms, so the read gives up after 200 consecutive empty polls. It
		/// returns true only when exactly numexpected bytes came, the first is STX and the last is
		/// ETX. buffer is always a fresh zeroed 512-byte array.
		/// </summary>
		public static bool GetExpectedBytes(SerialPort port, int numexpected, out byte[] buffer)
		{
			int got = 0;
			int timeout = 0;
			buffer = new byte[PROTOCOL_BUFFERSIZE];
			for ( int i = 0; i < PROTOCOL_BUFFERSIZE; i++ )
			{
				buffer[i] = 0;
			}
			do
			{
				if ( port.BytesToRead > 0 )
				{
					buffer[got++] = (byte)port.ReadByte();
					timeout = 0;
				}
				else
				{
					System.Threading.Thread.Sleep(3);
				}

				if ( got >= numexpected ) break;
			}
			while ( ++timeout < 200 );

			if ( got == numexpected )
			{	// check start and end char expectations
				if( buffer[0] == PROTOCOL_STX && buffer[numexpected-1] == PROTOCOL_ETX )
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// Sends the directory command and reads its first 266-byte reply. GetTheFile then pulls
		/// the remaining blocks into files.json in the per-user folder, and that file's text is
		/// returned. A null port, a bad first reply, a failed transfer or any exception gives null.
		/// </summary>
		public static string COMM_GETFILELIST(SerialPort port)
		{
			if ( port == null ) return null;
			try
			{
				byte[] buffer = new byte[PROTOCOL_BUFFERSIZE];

				{
					int index = 0;

					buffer[index++] = PROTOCOL_SOH;
					buffer[index++] = PROTOCOL_CMD_DIRECTORY;

					buffer[index++] = 0;
					buffer[index++] = 0;
					buffer[index++] = 0;
					buffer[index++] = 0;
					buffer[index++] = 0;

					// With zero arguments the checksum is 0x01 ^ 0xD0 = 0xD1.
					byte chsum = PROTOCOL_SOH;
					for ( int i = 1; i < index; i++ )
					{
						chsum ^= buffer[i];
					}

					buffer[index++] = chsum;
					buffer[index++] = PROTOCOL_EOT;
					
					port.Write(buffer, 0, index);

					System.Threading.Thread.Sleep(100);
				}

				// The first reply already holds the file header and block 0; it becomes
				// GetTheFile's starting buffer.
				if ( GetExpectedBytes(port, PROTOCOL_BLOCKSIZE+FILEBLOCKSIZE_FRAME, out buffer) )
				{
					string fs = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
					fs += @"\AdvancedSenseTransfer\";
					if ( !Directory.Exists(fs) )
					{
						Directory.CreateDirectory(fs);
					}
					string tmpfile = fs+"files.json";
					if ( GetTheFile(port, PROTOCOL_CMD_DIRECTORY, tmpfile, buffer) )
					{
						return FileRelated.ReadTextFromFile(tmpfile);
					}
				}
			}
			catch
			{
			}
			return null;
		}

		/// <summary>
		/// The request carries the file number as two bytes. The first reply goes to GetTheFile,
		/// which writes into the temp folder under the bare file name. The temp file is then copied
		/// to the destination, and .clx, .cal and .lsx copies are marked read-only. On success the
		/// out parameter holds the destination path; otherwise it stays null and false is returned.
		/// </summary>
		public static bool COMM_GETAFILE(SerialPort port, int filenum, string filename, out string destinationfileandpath)
		{
			destinationfileandpath = null;

			if ( port == null ) return false;
			try
			{
				byte[] buffer = new byte[PROTOCOL_BUFFERSIZE];
				{
					int index = 0;

					buffer[index++] = PROTOCOL_SOH;
					buffer[index++] = PROTOCOL_CMD_GETFILE;

					buffer[index++] = EEPROMhelper.ATMEL_HI((short)filenum);
					buffer[index++] = EEPROMhelper.ATMEL_LOW((short)filenum);

					buffer[index++] = 0;
					buffer[index++] = 0;
					buffer[index++] = 0;

					byte chsum = PROTOCOL_SOH;
					for ( int i = 1; i < index; i++ )
					{
						chsum ^= buffer[i];
					}

					buffer[index++] = chsum;
					buffer[index++] = PROTOCOL_EOT;
					
					port.Write(buffer, 0, index);

					System.Threading.Thread.Sleep(100);
				}

				if ( GetExpectedBytes(port, PROTOCOL_BLOCKSIZE+FILEBLOCKSIZE_FRAME, out buffer) )
				{
					string string_tempfilename = _APPFOLDER+DirectoryRelated.RemovePath(filename);
					// Both the temp name and the final name come from the device-supplied path.
					// Each must resolve strictly inside its folder before anything is written.
					if ( !IsInsideFolder(_APPFOLDER, string_tempfilename) )
					{
						return false;
					}
					string string_subpath = null;
					// The +9 below is the length of the matched marker including its backslash,
					// so the prefix ends with the separator. A match at index 0 is ignored.
					int garreliopos = filename.ToLower().IndexOf("garrelio\\");
					if ( garreliopos > 0 )
					{
						string_subpath = filename.Substring(0, garreliopos+9);
					}

					if ( GetTheFile(port, PROTOCOL_CMD_GETFILE, string_tempfilename, buffer) )
					{
						string string_destinationfile = "";
						// With the marker, the full path and the prefix up to and including the
						// marker go to RemoveRootPath, and the result is appended to the
						// destination folder. For "X\Marker\Site\a.clx" that prefix is
						// "X\Marker\". Without the marker, only the bare file name goes into the
						// destination folder.
						if ( string_subpath != null && string_subpath.Length > 0 )
						{
							string string_rootless = StringRelated.RemoveRootPath(filename, string_subpath);
							string string_destinationbase = _destinationfolder;
							if ( !string_destinationbase.EndsWith(@"\") ) string_destinationbase += @"\";
							string_destinationfile = string_destinationbase + string_rootless;
						}
						else
						{
							string string_destinationbase = _destinationfolder;
							if ( !string_destinationbase.EndsWith(@"\") ) string_destinationbase += @"\";
							string_destinationbase += DirectoryRelated.RemovePath(filename);
							string_destinationfile = string_destinationbase;
						}

						if ( !IsInsideFolder(_destinationfolder, string_destinationfile) )
						{
							return false;
						}

						// Creates any folders the destination path needs.
						DirectoryRelated.CreateDirectory(
							DirectoryRelated.GetPath(string_destinationfile));

						var destinationinfo = new FileInfo(string_destinationfile);
						// An earlier download may have left a read-only copy. Its attributes are
						// cleared before deleting, and the old file must be gone because CopyTo
						// here does not overwrite.
						if ( destinationinfo.Exists )
						{
							destinationinfo.Attributes = FileAttributes.Normal;
							destinationinfo.Delete();
						}

						var tempfileinfo = new FileInfo(string_tempfilename);
						// copy temp file to the new file location
						tempfileinfo.CopyTo(string_destinationfile);

						// make the recieved file have to write protect attribute
						if ( tempfileinfo.Extension.ToLower().CompareTo(".clx") == 0  ||
							 tempfileinfo.Extension.ToLower().CompareTo(".cal") == 0  ||
							 tempfileinfo.Extension.ToLower().CompareTo(".lsx") == 0 )
						{
							destinationinfo.Refresh();	// Mono keeps the "not there" it read before the copy
							destinationinfo.Attributes = FileAttributes.ReadOnly;
						}

						destinationfileandpath = string_destinationfile;

						return true;
					}
				}
			}
			catch (Exception)
			{
			}
			return false;
		}

		/// <summary>
		/// Resolves both paths and tests, ignoring case, that path lies strictly below folder.
		/// COMM_GETAFILE uses it for both the temp and destination names.
		/// </summary>
		private static bool IsInsideFolder(string folder, string path)
		{
			string root = folder ?? "";
			if ( !root.EndsWith(@"\") ) root += @"\";
			string rootfull = Path.GetFullPath(root);
			if ( !rootfull.EndsWith(Path.DirectorySeparatorChar.ToString()) ) rootfull += Path.DirectorySeparatorChar;
			string pathfull = Path.GetFullPath(path);
			// Both sides are fully resolved and the root always ends in a separator. This means
			// C:\Data2\x does not count as inside C:\Data, and the folder itself is rejected
			// because the path must be strictly longer.
			return pathfull.StartsWith(rootfull, StringComparison.OrdinalIgnoreCase) && pathfull.Length > rootfull.Length;
		}

		/// <summary>
		/// The first reply, already in buffer, gives the file number (bytes 1–2), size (3–5), a
		/// time stamp (6–8), the data count (9) and data from byte 10. Blocks 1, 2, … are then
		/// requested with the same command until maxblocks is reached. Returns false after too many
		/// bad replies or on any exception.
		/// </summary>
		public static bool GetTheFile(SerialPort port, byte command, string filename, byte[] buffer)
		{
			try
			{
				// Create transfer file
				{
					// CreateNew throws when the file exists, so any old file is deleted first.
					FileInfo fi = new FileInfo(filename);
					if ( fi.Exists )
					{
						fi.Delete();
					}
				}
				FileStream fs = new FileStream(filename, FileMode.CreateNew);
				BinaryWriter bw = new BinaryWriter(fs);


				int filenum = EEPROMhelper.ATMEL_INT(buffer[1],buffer[2]);
				long filesize = EEPROMhelper.ATMEL_LONG(0,buffer[3],buffer[4],buffer[5]);
				long filetime = EEPROMhelper.ATMEL_LONG(0,buffer[6],buffer[7],buffer[8]);
				int bytesinthisblock = EEPROMhelper.ATMEL_INT(0,buffer[9]);

				// Counts block 0 too. A 600-byte file gives 600/254 + 1 = 3, so blocks 1 and 2
				// follow block 0 (254 + 254 + 92 bytes).
				long maxblocks = (filesize / PROTOCOL_BLOCKSIZE)+1;

				for ( int i = 0; i < bytesinthisblock; i++ )
				{
					bw.Write(buffer[10+i]);
				}

				long currentblock = 1;
				bool todo = true;
				int numerrors = 0;
				while ( todo )
				{
					// Send this block request frame
					byte[] blockbuffer = new byte[PROTOCOL_BUFFERSIZE];
					{
						int index = 0;

						blockbuffer[index++] = PROTOCOL_SOH;
						blockbuffer[index++] = command;

						blockbuffer[index++] = EEPROMhelper.ATMEL_HI((short)filenum);
						blockbuffer[index++] = EEPROMhelper.ATMEL_LOW((short)filenum);

						// The block number fills the last three argument bytes.
						blockbuffer[index++] = EEPROMhelper.ATMEL_32NEXTHIGHEST((int)currentblock);
						blockbuffer[index++] = EEPROMhelper.ATMEL_32SECONDLOWEST((int)currentblock);
						blockbuffer[index++] = EEPROMhelper.ATMEL_32LOWEST((int)currentblock);

						byte chsum = PROTOCOL_SOH;
						for ( int i = 1; i < index; i++ )
						{
							chsum ^= blockbuffer[i];
						}

						blockbuffer[index++] = chsum;
						blockbuffer[index++] = PROTOCOL_EOT;
						
						port.Write(blockbuffer, 0, index);
					}

					int numexpect = PROTOCOL_BLOCKSIZE+FILEBLOCKSIZE_FRAME;

					// In block replies, bytes 6–8 hold the block number rather than a time stamp.
					if ( GetExpectedBytes(port, numexpect, out buffer) )
					{
						int resfile = EEPROMhelper.ATMEL_INT(buffer[1],buffer[2]);
						long ressize = EEPROMhelper.ATMEL_LONG(0,buffer[3],buffer[4],buffer[5]);
						long resblock = EEPROMhelper.ATMEL_LONG(0,buffer[6],buffer[7],buffer[8]);
						int resbytesinthisblock = EEPROMhelper.ATMEL_INT(0,buffer[9]);

						// A reply counts only when file number, size and block number all match;
						// otherwise the same block is requested again.
						if ( resfile == filenum && ressize == filesize && resblock == currentblock )
						{
							for ( int i = 0; i < resbytesinthisblock; i++ )
							{
								bw.Write(buffer[10+i]);
							}

							numerrors = 0;
							currentblock++;
						}
						else
						{
							numerrors++;
						}
					}
					else
					{
						numerrors++;
					}
					

					// currentblock advances only on a good block, so reaching maxblocks means
					// every block arrived.
					if ( currentblock >= maxblocks )
					{
						todo = false;
					}

					// A good block resets the count, so errors are consecutive; 51 in a row end
					// the loop.
					if ( numerrors > 50 )
					{
						todo = false;
					}

					System.Threading.Thread.Sleep(1);

					// Pumps messages every fifth block so the window keeps responding during long
					// transfers.
					if ( (currentblock%5) == 0 )
					{
						System.Windows.Forms.Application.DoEvents();
					}
				}

				bw.Flush();
				bw.Close();
				fs.Close();

				// A loop ended by errors has 51 here and returns false. One ended at maxblocks has
				// none, or at most one when the file fits in block 0.
				if ( numerrors > 25 )
				{ // Halt this transfer, transfer failed
					return false;
				}

				return true;
			}
			catch
			{
			}
			return false;
		}

		/// <summary>
		/// The port saved in the registry is tried first with up to ten pings. Then each port on
		/// the machine is tried in turn, with ten pings 10 ms apart. The first port that answers
		/// stays open in _transferport; ports that don't answer are closed. If the saved port
		/// failed at first, the scan tries it again.
		/// </summary>
		public static bool COM_FINDPORT()
		{
			try
			{
				int numcheckpings = 10;

				// Try the last one that was selected first...
				string selport = (string)com.PrineRex.Utilities.RegistryRelated.GetRegistryItem(_KEY, _SELPORT, "");
				if ( selport != null && selport.Length > 0 )
				{
					SerialPort port = COMM_OPENPORT(selport);
					if ( port != null )
					{
						for ( int j = 0; j < numcheckpings; j++ )
						{
							if ( COMM_PING(port) )
							{
								_transferport = port;
								return true;
							}
						}
						port.Close();
					}
				}

				_availableports = SerialPort.GetPortNames();
				for ( int i = 0; i < _availableports.Length; i++ )
				{
					SerialPort port = COMM_OPENPORT(_availableports[i]);
					if ( port != null )
					{
						for ( int j = 0; j < numcheckpings; j++ )
						{
							if ( COMM_PING(port) )
							{
								_transferport = port;
								return true;
							}
							System.Threading.Thread.Sleep(10);
						}
						port.Close();
					}
				}
			}
			catch
			{
			}
			return false;
		}

		private void Form1_Load(object sender, System.EventArgs e)
		{
			
		}

		/// <summary>
		/// Starts the one-shot transfer timer and disables Get Files, Open Last File and the
		/// destination link during the transfer. The tick re-enables Get Files and the link.
		/// </summary>
		private void btnGetFiles_Click(object sender, System.EventArgs e)
		{
			AddResult("Getting files....", UpdateType.Clear);
			timerGETFILE.Enabled = true;

			btnGetFiles.Enabled = false;
			btnOpenLast.Enabled = false;
			lnkSetDestination.Enabled = false;
		}

		/// <summary>
		/// Closes the port when the form closes, ignoring errors. Unlike Close, this sends no
		/// shutdown frame.
		/// </summary>
		private void Form1_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			if ( _transferport != null )
			{	// Shut down serial port
				try
				{
					if ( _transferport.IsOpen )
					{
						_transferport.Close();
					}
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// The shutdown frame goes first because it needs the open port. The port is then closed
		/// and cleared, and the application exits.
		/// </summary>
		private void btnClose_Click(object sender, System.EventArgs e)
		{
			COMM_SHUTDOWN(_transferport);

			if ( _transferport != null )
			{	// Shut down serial port
				try
				{
					if ( _transferport.IsOpen )
					{
						_transferport.Close();
					}
					_transferport = null;
				}
				catch
				{
				}
			}


			System.Windows.Forms.Application.Exit();
		}



		private void timerCONNECT_Tick(object sender, System.EventArgs e)
		{
			// Disabled first so each click runs the tick once.
			timerCONNECT.Enabled = false;
			DoConnect();
		}

		private void timerGETFILE_Tick(object sender, System.EventArgs e)
		{
			timerGETFILE.Enabled = false;
			bool todo = true;
			string destfileandpath = "";
			for ( int j = 0; j < listView1.SelectedIndices.Count; j++ )
			{
				int selindex = listView1.SelectedIndices[j];

				FileData fd = (FileData)listView1.Items[selindex].Tag;
				if ( fd != null )
				{
					if ( todo )
					{
						string name = DirectoryRelated.RemovePath(fd.path);
						AddResult("Getting '"+name+"'", UpdateType.Append);
						todo = COMM_GETAFILE(_transferport, fd.index, fd.path, out destfileandpath);
						if ( todo ) AddResult("Got '"+name+"'", UpdateType.Replace);
						_lastfileopened = destfileandpath;
					}

					// InitList fills subfiles for every listed row.
					foreach (FileData sfd in fd.subfiles)
					{
						if ( todo )
						{
							string name = DirectoryRelated.RemovePath(sfd.path);
							AddResult("Getting '"+name+"'", UpdateType.Append);
							todo = COMM_GETAFILE(_transferport, sfd.index, sfd.path, out destfileandpath);
							if ( todo ) AddResult("Got '"+name+"'", UpdateType.Replace);
						}
					}
				}
			}

			if ( todo )
			{
				AddResult("File(s) successfully downloaded.", UpdateType.Append);
				lstResults.ForeColor = System.Drawing.Color.Blue;
				if ( _lastfileopened != null )
				{
					FileInfo fi = new FileInfo(_lastfileopened);
					if ( fi.Exists )
					{
						btnOpenLast.Enabled = true;
					}
				}
			}
			else
			{
				SetError("Unable to retrive files.");
			}

			lnkSetDestination.Enabled = true;
			btnGetFiles.Enabled = true;
		}

		/// <summary>
		/// The picker starts at the saved folder. A chosen folder is saved to the registry and used
		/// for later downloads.
		/// </summary>
		private void lnkSetDestination_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			string dest = (string)RegistryRelated.GetRegistryItem(_KEY, _SELECTEDFOLDER, "");

			var fbd = new FolderBrowserDialog();
			fbd.SelectedPath = dest;
			fbd.Description = "Select the folder on your computer where data files will be transferred to:";

			if ( fbd.ShowDialog(this) == DialogResult.OK )
			{
				string folder = fbd.SelectedPath;

				RegistryRelated.WriteRegistryItem(_KEY, _SELECTEDFOLDER, folder);
				_destinationfolder = folder;
			}
		}

		/// <summary>
		/// Get Files is enabled only while at least one row is selected.
		/// </summary>
		private void listView1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			if ( listView1.SelectedIndices.Count > 0 )
			{
				btnGetFiles.Enabled = true;
			}
			else
			{
				btnGetFiles.Enabled = false;
			}
		}

		/// <summary>
		/// Tells the meter to shut down, closes the port, opens the last file with its associated
		/// program (RENTALIX where there is none), then exits.
		/// </summary>
		private void btnOpenLast_Click(object sender, System.EventArgs e)
		{
			// The shutdown frame must go out before the port is closed below.
			COMM_SHUTDOWN(_transferport);

			if ( _transferport != null )
			{	// Shut down serial port
				try
				{
					if ( _transferport.IsOpen )
					{
						_transferport.Close();
					}
					_transferport = null;
				}
				catch
				{
				}
			}

			if ( _lastfileopened != null )
			{
				try
				{
					System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo{FileName = _lastfileopened});
				}
				catch (Win32Exception)
				{	// No program is associated with the file here (as under Mono): RENTALIX beside this program opens it
					System.Diagnostics.Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RENTALIX.exe"), "\"" + _lastfileopened.Replace('\\', Path.DirectorySeparatorChar) + "\"");
				}
			}

			System.Windows.Forms.Application.Exit();
		}



	}

	#region FILEDATA CLASS


	/// <summary>
	/// One directory entry. index is the device file number sent in GETFILE requests. subfiles
	/// stays null except on listed location rows, where InitList fills it.
	/// </summary>
	internal class FileData
	{
		public int index;
		public long size;
		public string shortname;
		public string path;
		public DateTime filetime;
		public FileData[] subfiles;
		public FileData()
		{
			index = 0;
			size = 0;
			shortname = "";
			path = "";
			subfiles = null;
		}
	}

	#endregion
}
