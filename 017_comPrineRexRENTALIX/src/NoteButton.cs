/*
 * Shows one note as a clickable picture button and reports clicks to listeners. Assigning NoteTag
 * picks an icon from the embedded image list by note type, and the Paint handler draws that icon
 * with pure green made transparent. A left-button drag hands the note to other applications as a
 * file. Stats notes are first written to a text file under the roaming application-data temp
 * folder. Single and double clicks both raise NoteButtonClicked and briefly nudge the control as
 * visual feedback.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;
using System.ComponentModel;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;
using System.IO;

namespace com.PrineRex.RENTALIX
{

	public class NoteButton : UserControl
	{
		Image _image;
		bool _sitenote;
		private System.Windows.Forms.Timer timerFeedback;
		private Point savepoint;
		bool _infeedback = false;
		int _feedlevel = 3;
		private System.Windows.Forms.ImageList imageListNotes;
		private System.ComponentModel.IContainer components;
		bool enabled = true;
		NoteTagData _ntd;
		int buttonid = -1;

		public NoteButton()
		{
			InitializeComponent();
			this.AutoScaleMode = AutoScaleMode.Font;
			this.DoubleClick+=new EventHandler(NoteButton_DoubleClick);
			this.Click+=new EventHandler(user_Click);
			this.MouseMove+=new MouseEventHandler(NoteButton_MouseMove);
		}

		/// <summary>
		/// Runs on every move while the left button is held, so each drag rewrites the stats file
		/// before dragging it. DoDragDrop blocks until the drop finishes.
		/// </summary>
		private void NoteButton_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if(e.Button==MouseButtons.Left)
			{
				if(_ntd==null)return;					
				if(_ntd.NotePath==null)return;	
				// For stats notes, Data must be a string array of lines. Any failure (wrong type,
				// file error) is swallowed and no drag starts.
				if(_ntd.Type==Notes.NoteType.UserNote_STATS)
				{
					object o = _ntd.Data;
					if(o!=null)
					{
						try
						{
							string[] statlines = (string[])o;
							string f = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
							f += "\\temp\\";
							System.IO.Directory.CreateDirectory(f);
							if(_ntd.NotePath!=null && _ntd.NotePath.Length>0)
							{
								// The file name is built from the note path plus " stats.txt", so
								// stats from different notes do not overwrite each other.
								f += StringRelated.SensibleLocationName(_ntd.NotePath);
								f += ' ';
							}
							f += "stats.txt";
							FileRelated.WriteTextFile(f,statlines,false);
							string[] drop = {f};
							this.DoDragDrop(new DataObject(DataFormats.FileDrop,drop),DragDropEffects.Copy);
						}
						catch
						{
						}
					}
				}
				// An empty NotePath allows no file drag. Stats notes are not in the list below, so
				// after their own drag nothing further happens.
				if(_ntd.NotePath.Length==0)return;
				string[] res={_ntd.NotePath};
				if(_ntd.Type==Notes.NoteType.UserNote_TEXT ||
					_ntd.Type==Notes.NoteType.UserNote_SOUND ||
					_ntd.Type==Notes.NoteType.UserNote_PHOTO ||
					_ntd.Type==Notes.NoteType.SiteNote_video ||
					_ntd.Type==Notes.NoteType.UserNote_NEWS ||
					_ntd.Type==Notes.NoteType.SiteNote_ExportToExcell ||
					_ntd.Type==Notes.NoteType.UserNote_GRAPH ||
					_ntd.Type==Notes.NoteType.UserNote_LINK ||
					_ntd.Type==Notes.NoteType.UserNote_Event ||
					_ntd.Type==Notes.NoteType.UserNote_DRAW)
				{
					this.DoDragDrop(new DataObject(DataFormats.FileDrop,res),DragDropEffects.Copy);				
				}
			}
		}

		public event NoteButtonClickedHandler NoteButtonClicked;
		
		
		/// <summary>
		/// Setting this hides the button as well as disabling it. The separate flag lets the click
		/// handlers ignore input.
		/// </summary>
		public new bool Enabled 
		{ 
			set
			{
				base.Enabled = value;
				Visible = value;
				this.enabled=value;
			}
		}

		public Image Picture
		{
			get
			{
				return _image;
			}
			set
			{
				_image=value;
			}
		}

		public bool SiteNote 
		{
			set
			{
				_sitenote = value;
			}
		}

		public int ButtonID
		{
			set
			{
				this.buttonid=value;
			}
		}
		/// <summary>
		/// The value must be non-null because its Type is read at once. Types not listed keep
		/// whatever picture was already set. Form data and budget notes share image 6.
		/// </summary>
		public NoteTagData NoteTag
		{
			set
			{
				_ntd=value;
				switch(_ntd.Type)
				{
					default:
						break;
					case Notes.NoteType.UserNote_TEXT:
						this.Picture=imageListNotes.Images[0];
 						break;
					case Notes.NoteType.UserNote_DRAW:
						this.Picture=imageListNotes.Images[1];
						break;
					case Notes.NoteType.UserNote_NEWS:
						this.Picture=imageListNotes.Images[2];
						break;
					case Notes.NoteType.UserNote_PHOTO:
						this.Picture=imageListNotes.Images[3];
						break;
					case Notes.NoteType.UserNote_SOUND:
						this.Picture=imageListNotes.Images[4];
						break;
					case Notes.NoteType.UserNote_STATS:
						this.Picture=imageListNotes.Images[5];
						break;
					case Notes.NoteType.UserNote_FormData:
						this.Picture=imageListNotes.Images[6];
						break;
					case Notes.NoteType.UserNote_Budget:
						this.Picture=imageListNotes.Images[6];
						break;
					case Notes.NoteType.UserNote_Event:
						this.Picture=imageListNotes.Images[7];
						break;
					case Notes.NoteType.UserNote_Phase:
						this.Picture=imageListNotes.Images[8];
						break;
					case Notes.NoteType.UserNote_GRAPH:
						this.Picture=imageListNotes.Images[9];
						break;
					case Notes.NoteType.UserNote_LINK:
						this.Picture=imageListNotes.Images[10];
						break;
					case Notes.NoteType.SiteNote_video:
						this.Picture=imageListNotes.Images[16];
						break;
					case Notes.NoteType.SiteNote_Reading:
						this.Picture=imageListNotes.Images[17];
						break;
					case Notes.NoteType.SiteNote_ExportToExcell:
						this.Picture=imageListNotes.Images[18];
						break;

				}
			}

		}

		/// <summary>
		/// Listeners get the button id and note data, with isdoubleclick false here and true from
		/// the double-click handler.
		/// </summary>
		void user_Click(object sender, System.EventArgs e)
		{
			if(!this.enabled) return;
			StartFeedback();
			if(NoteButtonClicked!=null)
			{
				NoteButtonClicked(this,new NoteButtonArgs(buttonid,_ntd,false));
			}
		}

		void NoteButton_DoubleClick(object sender, System.EventArgs e)
		{
			if(!this.enabled) return;
			StartFeedback();
			if(NoteButtonClicked!=null)
			{
				NoteButtonClicked(this,new NoteButtonArgs(buttonid,_ntd,true));
			}
		}

		/// <summary>
		/// Fires once per feedback because the timer is disabled first. It restores the saved
		/// position and re-arms StartFeedback.
		/// </summary>
		private void timerFeedback_Tick(object sender, System.EventArgs e)
		{
			timerFeedback.Enabled=false;
			Location = savepoint;
			this._infeedback=false;
		}

		/// <summary>
		/// Shifts the control up and left by the feedback level for 150 ms. With the default of 3,
		/// a button at (10,20) moves to (7,17) and then back. The _infeedback guard stops a second
		/// click in that window from overwriting savepoint with the shifted position.
		/// </summary>
		void StartFeedback()
		{
			if(this._infeedback)return;
			this._infeedback=true;
			Point p = Location;
			savepoint=p;
			p.Offset(-_feedlevel,-_feedlevel);
			Location=p;
			timerFeedback.Interval=150;
			timerFeedback.Enabled=true;
		}

		public int FeedbackLevel
		{
			set
			{
				_feedlevel=value;
			}
		}

		private void NoteButton_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			if(_image!=null)
			{
				Size size = _image.Size;
				ImageAttributes imageAttributes = new ImageAttributes();
				Color color = Color.FromArgb(0, 255, 0);
				// Setting the colour key low and high to the same value makes only exact pure
				// green pixels transparent.
				imageAttributes.SetColorKey(color, color);
				Rectangle destRect = new Rectangle(0, 0, size.Width, size.Height);
				e.Graphics.DrawImage(_image, destRect, 0, 0, size.Width, size.Height, GraphicsUnit.Pixel, imageAttributes);
				
			}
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

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NoteButton));
			this.timerFeedback = new System.Windows.Forms.Timer(this.components);
			this.imageListNotes = new System.Windows.Forms.ImageList(this.components);
			this.SuspendLayout();
			// 
			// timerFeedback
			// 
			this.timerFeedback.Tick += new System.EventHandler(this.timerFeedback_Tick);
			// 
			// imageListNotes
			// 
			this.imageListNotes.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListNotes.ImageStream")));
			this.imageListNotes.TransparentColor = System.Drawing.Color.Transparent;
			this.imageListNotes.Images.SetKeyName(0, "TEXTNOTE.BMP");
			this.imageListNotes.Images.SetKeyName(1, "BMPNOTE.BMP");
			this.imageListNotes.Images.SetKeyName(2, "NEWS.BMP");
			this.imageListNotes.Images.SetKeyName(3, "photonote.bmp");
			this.imageListNotes.Images.SetKeyName(4, "soundnote.bmp");
			this.imageListNotes.Images.SetKeyName(5, "statsnote.bmp");
			this.imageListNotes.Images.SetKeyName(6, "Calinfo.bmp");
			this.imageListNotes.Images.SetKeyName(7, "custnote1.bmp");
			this.imageListNotes.Images.SetKeyName(8, "eventnote.bmp");
			this.imageListNotes.Images.SetKeyName(9, "graphnote.bmp");
			this.imageListNotes.Images.SetKeyName(10, "htmlnote.bmp");
			this.imageListNotes.Images.SetKeyName(11, "site_photo.bmp");
			this.imageListNotes.Images.SetKeyName(12, "site_fieldform.BMP");
			this.imageListNotes.Images.SetKeyName(13, "site_draw.BMP");
			this.imageListNotes.Images.SetKeyName(14, "site_text.BMP");
			this.imageListNotes.Images.SetKeyName(15, "site_audio.bmp");
			this.imageListNotes.Images.SetKeyName(16, "video.bmp");
			this.imageListNotes.Images.SetKeyName(17, "expnote.bmp");
			this.imageListNotes.Images.SetKeyName(18, "dataform.BMP");
			// 
			// NoteButton
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.Name = "NoteButton";
			this.Size = new System.Drawing.Size(84, 66);
			this.Paint += new System.Windows.Forms.PaintEventHandler(this.NoteButton_Paint);
			this.ResumeLayout(false);

		}
	}

	/// <summary>
	/// Payload for NoteButtonClicked: the id set through ButtonID, the note data, and whether it
	/// was a double click.
	/// </summary>
	public class NoteButtonArgs:EventArgs
	{
		public int buttonID;
		public NoteTagData ntd;
		public bool isdoubleclick;
		public NoteButtonArgs(int ID, NoteTagData n, bool isdbl)
		{
			this.buttonID=ID;
			this.ntd=n;
			this.isdoubleclick=isdbl;
		}
	}
}
