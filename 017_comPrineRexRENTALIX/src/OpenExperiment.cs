/*
 * Dialog that lists experiment files on a connected handheld device and copies or deletes the
 * selected ones. The constructor checks the connection. If it is up, it starts a one-shot timer so
 * the listing runs after the form appears; if not, it shows a help dialog. Connect queries fixed
 * device folders through the RAPI2 wrapper and fills the list, keeping each remote path in the
 * item's Tag. Delete and Open act on the selected Tags. After any successful delete, the same
 * timer is reused to reload the list. Copied local paths accumulate and are exposed through
 * Transferred.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using System.Drawing;
using System.Xml;
using System.IO;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;

namespace com.PrineRex.RENTALIX
{

	public class OpenExperiment : System.Windows.Forms.Form
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Label labelStatus;
		private System.Windows.Forms.ListView listViewExps;
		private System.Windows.Forms.Button buttonGet;
		private System.Windows.Forms.Timer timerConnect;
		private ArrayList _transferredfiles = new ArrayList();
		private System.Windows.Forms.LinkLabel linkLabelDelete;

		public OpenExperiment()
		{
			InitializeComponent();
			listViewExps.View=View.Details;
			listViewExps.Columns.Add("Experiment Name",250,HorizontalAlignment.Left);
			string message=null;
			if(OpenExperiment.CheckConnection(out message))
			{
				labelStatus.Text="Connecting...";
				labelStatus.ForeColor=System.Drawing.Color.Blue;
				Cursor=Cursors.WaitCursor;
				timerConnect.Enabled=true;				
			}
			else
			{
				labelStatus.Text = "Can not connect! Is Microsoft's Mobile Device Center installed on your system?";
				labelStatus.ForeColor=System.Drawing.Color.Red;
				com.PrineRex.RENTALIX.SyncHelp msg = new SyncHelp();
				msg.ShowDialog();	
			}
		}

		/// <summary>
		/// Disabling first makes each timer start trigger exactly one Connect.
		/// </summary>
		private void timerConnect_Tick(object sender, System.EventArgs e)
		{
			timerConnect.Enabled=false;
			Connect();
		}

		/// <summary>
		/// Returns false if the device is not connected or an unexpected exception occurs. It
		/// returns true once all folders have been tried, even if some of them failed.
		/// </summary>
		bool Connect()
		{
			try
			{
				listViewExps.Items.Clear();
				if(!RAPI2Wrapper.rentalix_rapi_IsConnected())
				{
					Cursor=Cursors.Default;
					MessageBox.Show("Unable to connect to device. Please make sure the device is powered on and connected to your PC.");
					return false;
				}
				// Every folder is queried, so experiments stored on any of these media appear
				// together in one list.
				string[] paths=new string[]
						{
							"\\SD Card\\GarreLio\\VentCal Tests",
							"\\SD Card\\GarreLio\\DuctCal Tests",
							"\\SD Card\\GarreLio\\HoodCal Tests",
							"\\CF Card\\GarreLio\\VentCal Tests",
							"\\CF Card\\GarreLio\\DuctCal Tests",
							"\\CF Card\\GarreLio\\HoodCal Tests",
							"\\My Documents\\GarreLio\\VentCal Tests",
							"\\My Documents\\GarreLio\\DuctCal Tests",
							"\\My Documents\\GarreLio\\HoodCal Tests"
						};
				string filter= " *.exp";
				string resulting="";
				int errors=0;
				foreach(string p in paths)
				{
					try
					{
						if(RAPI2Wrapper.rentalix_rapi_GetRemoteFileInfo(p,filter,ref resulting))
						{
							if(resulting!=null && resulting.Length>0)
							{
								// The wrapper returns a bare sequence of elements. Wrapping it in
								// a single root lets XmlDocument parse it, and each "file" child
								// then yields its name and path attributes.
								resulting="<collection>"+resulting + "</collection>";
								XmlDocument doc = new XmlDocument();
								doc.LoadXml(resulting);
								foreach(XmlNode n in doc.DocumentElement.ChildNodes)
								{							
									if(n.Name.CompareTo("file")==0)
									{
										string name = n.Attributes["name"].Value.ToString();
										string path=n.Attributes["path"].Value.ToString();
										ListViewItem item = new ListViewItem();							
										item.Text=name;
										item.Tag=path;
										listViewExps.Items.Add(item);
									}
								}
							}
						}
					}
					catch
					{
						// A failing folder is counted and skipped, so one unreadable location does
						// not stop the others. Any count above zero turns the status orange.
						errors++;
					}
				}
				if(errors>0)
				{
					labelStatus.ForeColor=Color.DarkOrange;
					labelStatus.Text = "List of experiments loaded with errors.";
				}
				else
				{
					labelStatus.ForeColor=Color.DarkGreen;
					labelStatus.Text = "List of experiments loaded.";
				}
				Cursor=Cursors.Default;
				return true;

			}
			catch
			{}
			Cursor=Cursors.Default;
			return false;
		}
		
		/// <summary>
		/// Returns true only when the wrapper reports a connection. A false result sets one
		/// message, and an exception from the wrapper sets a different one.
		/// </summary>
		public static bool CheckConnection(out string message)
		{
			message="";
			try
			{
				if(RAPI2Wrapper.rentalix_rapi_IsConnected())return true;
				else
				{
					message="AdvancedSense PRO/BE require Microsoft Mobile Device Center (Built in to Win 7/8/10/11) to transfer data from your PrineRex Datalogger. If you are having issues please contact Tech Support or visit support.loggervendor.example.\n\n";
					return false;
				}
			}
			catch(Exception)
			{
			}
			message="Unable to connect to your PrineRex Datalogger. Is the unit connected to the USB port and powered on?\n\n";
			return false;
		}
		
		private void linkLabelDelete_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{

			labelStatus.Text="";
			if(listViewExps.SelectedIndices.Count==0)
			{
				labelStatus.ForeColor=Color.DarkRed;
				labelStatus.Text ="Please make a selection.";
				return;
			}
			string message = "Are you sure you want to delete " + listViewExps.SelectedIndices.Count.ToString() + " file(s)?";
			// Cancel is the default button, so pressing Enter does not delete.
			if(DialogResult.Yes==MessageBox.Show(message,"Confirm Delete",MessageBoxButtons.YesNoCancel,MessageBoxIcon.Question,MessageBoxDefaultButton.Button3))
			{
				int numdeleted=0;
				foreach(int index in listViewExps.SelectedIndices)
				{
					string source = listViewExps.Items[index].Tag.ToString();
					string path = com.PrineRex.Utilities.DirectoryRelated.GetPath(source);
					string filename = com.PrineRex.Utilities.DirectoryRelated.RemovePath(source);
					com.PrineRex.Utilities.DirectoryRelated.RemoveExt(source);
					// The Tag path is split into folder and file name for the wipe call. Only
					// calls that return true are counted.
					if(RAPI2Wrapper.rentalix_rapi_WipeRemote(path,filename))numdeleted++;
				}
				if(numdeleted==0)
				{
					labelStatus.ForeColor=Color.DarkRed;
					labelStatus.Text ="No files deleted.";
				}
				else
				{
					labelStatus.ForeColor=Color.DarkGreen;
					labelStatus.Text =numdeleted.ToString() + " file(s) Deleted.";
					// The list is reloaded 2 s later by reusing the connect timer. Its interval
					// stays at 2000 for any later start.
					timerConnect.Interval=2000;
					timerConnect.Enabled=true;
					Cursor=Cursors.WaitCursor;

				}

			}
		}

		public string[] Transferred
		{
			get
			{
				return StringRelated.ArrayListToStringArray(_transferredfiles);
			}
		}


		private void buttonGet_Click(object sender, System.EventArgs e)
		{
			labelStatus.ForeColor=Color.DarkGreen;
			labelStatus.Text="";
			string d = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
			d+="\\GarreLio\\Experiments\\";
			string sensiblepath = (string)RegistryRelated.GetRENTALIXRegistryItem("ExperimentPath",d);
			// The target root comes from the registry and defaults to
			// Documents\GarreLio\Experiments\. It must end with a separator, because the
			// subfolder name is appended to it directly.
			System.IO.Directory.CreateDirectory(sensiblepath);
			if(listViewExps.SelectedIndices.Count==0)
			{
				labelStatus.ForeColor=Color.DarkRed;
				labelStatus.Text ="Please make a selection.";
				return;
			}
			foreach(int index in listViewExps.SelectedIndices)
			{
				string s ="";
				string source = listViewExps.Items[index].Tag.ToString();
				string parentpath=com.PrineRex.Utilities.DirectoryRelated.GetParentPath(source);
				parentpath = com.PrineRex.Utilities.DirectoryRelated.GetLastPath(parentpath);
				string file= com.PrineRex.Utilities.DirectoryRelated.RemovePath(source);
				// Local target = root + a folder name derived from the source's parent path + the
				// file name. That subfolder is created before the copy.
				s = sensiblepath+parentpath +"\\"+file;
				System.IO.Directory.CreateDirectory(sensiblepath+parentpath);
				if(RAPI2Wrapper.rentalix_rapi_GetSingle(source,s))	
				{
					_transferredfiles.Add(s);
				}
			}
			// The list persists across clicks, so an earlier successful copy also lets a later
			// click close the dialog with OK.
			if(_transferredfiles.Count>0)DialogResult=DialogResult.OK;
			else
			{
				labelStatus.ForeColor=Color.DarkRed;
				labelStatus.Text ="No files were transferred.";
			}
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if ( components != null )
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OpenExperiment));
			this.labelStatus = new System.Windows.Forms.Label();
			this.listViewExps = new System.Windows.Forms.ListView();
			this.buttonGet = new System.Windows.Forms.Button();
			this.timerConnect = new System.Windows.Forms.Timer(this.components);
			this.linkLabelDelete = new System.Windows.Forms.LinkLabel();
			this.SuspendLayout();
			// 
			// labelStatus
			// 
			this.labelStatus.Location = new System.Drawing.Point(12, 399);
			this.labelStatus.Name = "labelStatus";
			this.labelStatus.Size = new System.Drawing.Size(533, 51);
			this.labelStatus.TabIndex = 0;
			this.labelStatus.Text = "label1";
			// 
			// listViewExps
			// 
			this.listViewExps.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listViewExps.Location = new System.Drawing.Point(15, 55);
			this.listViewExps.Name = "listViewExps";
			this.listViewExps.Size = new System.Drawing.Size(523, 290);
			this.listViewExps.TabIndex = 1;
			this.listViewExps.UseCompatibleStateImageBehavior = false;
			// 
			// buttonGet
			// 
			this.buttonGet.Location = new System.Drawing.Point(463, 351);
			this.buttonGet.Name = "buttonGet";
			this.buttonGet.Size = new System.Drawing.Size(75, 36);
			this.buttonGet.TabIndex = 2;
			this.buttonGet.Text = "Open ";
			this.buttonGet.UseVisualStyleBackColor = true;
			this.buttonGet.Click += new System.EventHandler(this.buttonGet_Click);
			// 
			// timerConnect
			// 
			this.timerConnect.Interval = 300;
			this.timerConnect.Tick += new System.EventHandler(this.timerConnect_Tick);
			// 
			// linkLabelDelete
			// 
			this.linkLabelDelete.AutoSize = true;
			this.linkLabelDelete.Location = new System.Drawing.Point(12, 363);
			this.linkLabelDelete.Name = "linkLabelDelete";
			this.linkLabelDelete.Size = new System.Drawing.Size(93, 13);
			this.linkLabelDelete.TabIndex = 3;
			this.linkLabelDelete.TabStop = true;
			this.linkLabelDelete.Text = "Delete Experiment";
			this.linkLabelDelete.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelDelete_LinkClicked);
			// 
			// OpenExperiment
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(557, 459);
			this.Controls.Add(this.linkLabelDelete);
			this.Controls.Add(this.buttonGet);
			this.Controls.Add(this.listViewExps);
			this.Controls.Add(this.labelStatus);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "OpenExperiment";
			this.Text = "Open Experiment";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
	}
}
