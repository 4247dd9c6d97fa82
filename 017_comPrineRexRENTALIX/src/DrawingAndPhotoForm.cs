using System;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// MDI viewer for a drawing note, a photo or a saved graph image. fit scales the picture to the
	/// window (otherwise it shows at full size with scroll bars); photo marks a photo note, whose
	/// file is read into memory so it stays free to rename or delete while shown.
	/// </summary>
	public class DrawingAndPhotoForm : System.Windows.Forms.Form, IWSPCForm
	{
		private ErrorLogger _logger;
		private PictureBox pictureBox;
		private Image _image;
		private string _title = "";

		public DrawingAndPhotoForm(ErrorLogger logger, Image image, bool fit, bool photo)
		{
			_logger = logger;
			_image = image;
			Setup(fit);
		}

		public DrawingAndPhotoForm(ErrorLogger logger, string path, bool fit, bool photo)
		{
			_logger = logger;
			try
			{
				_image = Image.FromStream(new MemoryStream(File.ReadAllBytes(path)));
			}
			catch (Exception ex)
			{
				_logger.Add("Unable to load image " + path, ex, ErrorLogger.ErrorType.Error, "DRAWPHOTO");
			}
			Setup(fit);
		}

		private void Setup(bool fit)
		{
			this.pictureBox = new PictureBox();
			this.pictureBox.Image = _image;
			if (fit)
			{
				this.pictureBox.Dock = DockStyle.Fill;
				this.pictureBox.SizeMode = PictureBoxSizeMode.Zoom;
			}
			else
			{
				this.pictureBox.SizeMode = PictureBoxSizeMode.AutoSize;
				this.AutoScroll = true;
			}
			this.ClientSize = new Size(480, 360);
			this.Controls.Add(this.pictureBox);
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

		#region IWSPCForm Members

		public ErrorLogger Logger
		{
			get { return _logger; }
		}

		public void DoPrint()
		{
			if (_image == null)
				return;
			PrintDocument doc = new PrintDocument();
			doc.PrintPage += delegate(object s, PrintPageEventArgs e)
			{
				Rectangle m = e.MarginBounds;
				float scale = Math.Min((float)m.Width / _image.Width, (float)m.Height / _image.Height);
				e.Graphics.DrawImage(_image, m.X, m.Y, _image.Width * scale, _image.Height * scale);
			};
			PrintDialog dlg = new PrintDialog();
			dlg.Document = doc;
			if (dlg.ShowDialog() == DialogResult.OK)
				doc.Print();
		}

		public void DoCopy()
		{
			if (_image != null)
				Clipboard.SetImage(_image);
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
