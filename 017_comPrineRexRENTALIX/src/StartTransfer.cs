using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Starts a transfer. For an upload it checks the datalogger connection and answers Yes when
	/// one is connected (No otherwise). For a download it picks the method: OK with TransferMethod
	/// 1 (datalogger over USB), 2 (Classical line), 3 (GW3016), 4 (MIE), 5 (FM801), 6 (Particle
	/// Plus) or 7 (DirectSense XM).
	/// </summary>
	public class StartTransfer : System.Windows.Forms.Form
	{
		private static readonly string[] Methods = new string[]
		{
			"PrineRex Datalogger (USB)",
			"Classical Line Meters",
			"GW3016",
			"MIE",
			"FM801",
			"Particle Plus",
			"DirectSense XM"
		};

		private bool _upload;
		private ListBox listMethods;
		private Button buttonOK;
		private Button buttonCancel;

		public StartTransfer(bool upload)
		{
			_upload = upload;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
		}

		/// <summary>1 to 7, see the class summary; 0 when nothing is selected.</summary>
		public int TransferMethod
		{
			get { return listMethods.SelectedIndex + 1; }
		}

		private void InitializeComponent()
		{
			Label text = new Label();
			this.listMethods = new ListBox();
			this.buttonOK = new Button();
			this.buttonCancel = new Button();
			text.SetBounds(12, 12, 300, 36);
			this.listMethods.SetBounds(12, 52, 300, 110);
			this.listMethods.Items.AddRange(Methods);
			this.listMethods.SelectedIndex = 0;
			this.listMethods.DoubleClick += new EventHandler(this.buttonOK_Click);
			this.buttonOK.SetBounds(156, 172, 75, 25);
			this.buttonOK.Click += new EventHandler(this.buttonOK_Click);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = DialogResult.Cancel;
			this.buttonCancel.SetBounds(238, 172, 75, 25);
			if (_upload)
			{
				text.Text = "Connect your PrineRex Datalogger to the USB port, turn it on, then press Continue.";
				this.listMethods.Visible = false;
				this.buttonOK.Text = "Continue";
			}
			else
			{
				text.Text = "Select the meter to transfer from:";
				this.buttonOK.Text = "OK";
			}
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(326, 208);
			this.Controls.AddRange(new Control[] { text, listMethods, buttonOK, buttonCancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = _upload ? "Upload Sites and Locations" : "Transfer";
		}

		private void buttonOK_Click(object sender, EventArgs e)
		{
			if (_upload)
				this.DialogResult = RAPI2Wrapper.rentalix_rapi_IsConnected() ? DialogResult.Yes : DialogResult.No;
			else if (listMethods.SelectedIndex >= 0)
				this.DialogResult = DialogResult.OK;
		}
	}
}
