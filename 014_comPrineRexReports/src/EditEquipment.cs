/*
 * Lists the equipment models and acts on the selected one. The user can add a model, edit its RTF
 * description, set its photo or delete it. Each action creates a new Equipment object rather than
 * keeping one. After New or Delete, LoadList rebuilds the list, which drops the selection and
 * clears the photo. MakeButton creates the buttons inside InitializeComponent and stacks them in
 * one column. Double-clicking a model opens the same text editor as Edit Text.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Editor of the equipment library: model descriptions (RTF) and photos.
	/// </summary>
	public class EditEquipment : System.Windows.Forms.Form
	{
		private System.Windows.Forms.ListBox listBoxModels;
		private System.Windows.Forms.PictureBox pictureBoxPhoto;
		private System.Windows.Forms.Button buttonNew;
		private System.Windows.Forms.Button buttonEdit;
		private System.Windows.Forms.Button buttonPhoto;
		private System.Windows.Forms.Button buttonDelete;
		private System.Windows.Forms.Button buttonClose;

		public EditEquipment()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			LoadList();
		}

		/// <summary>
		/// A null from ModelNumbers leaves the list empty. The photo is cleared because rebuilding
		/// the list removes the selection.
		/// </summary>
		private void LoadList()
		{
			listBoxModels.Items.Clear();
			string[] models = new Equipment().ModelNumbers;
			if (models != null)
			{
				listBoxModels.Items.AddRange(models);
			}
			pictureBoxPhoto.Image = null;
		}

		private string Selected
		{
			get { return listBoxModels.SelectedItem == null ? null : listBoxModels.SelectedItem.ToString(); }
		}

		private void listBoxModels_SelectedIndexChanged(object sender, EventArgs e)
		{
			pictureBoxPhoto.Image = Selected == null ? null : new Equipment().GetPhoto(Selected);
		}

		private void buttonNew_Click(object sender, EventArgs e)
		{
			// NewEquipment returns a string, and an empty one leaves the list as it is.
			if (Equipment.NewEquipment().Length > 0)
			{
				LoadList();
			}
		}

		private void buttonEdit_Click(object sender, EventArgs e)
		{
			string model = Selected;
			if (model == null)
			{
				return;
			}
			Equipment eq = new Equipment();
			// Opens the rich text editor on the stored description. The text is written back only
			// when the editor returns OK.
			RichEditText ret = new RichEditText("Edit the equipment text", eq.GetDescription(model), null, false);
			if (ret.ShowDialog() == DialogResult.OK)
			{
				eq.SetDescription(model, ret.EditedRTF);
			}
		}

		private void buttonPhoto_Click(object sender, EventArgs e)
		{
			string model = Selected;
			if (model == null)
			{
				return;
			}
			OpenFileDialog dialog = new OpenFileDialog();
			dialog.Filter = "Image (*.jpg;*.bmp)|*.jpg;*.bmp";
			dialog.Title = "Select Image";
			if (dialog.ShowDialog() == DialogResult.OK)
			{
				new Equipment().CopyPhoto(model, dialog.FileName);
				// Called directly with nulls to show the new photo for the model that is still
				// selected. The handler ignores its arguments.
				listBoxModels_SelectedIndexChanged(null, null);
			}
		}

		private void buttonDelete_Click(object sender, EventArgs e)
		{
			string model = Selected;
			if (model != null && DialogResult.Yes == MessageBox.Show("Delete the equipment \"" + model + "\"?", "Delete Equipment", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
			{
				new Equipment().Delete(model);
				LoadList();
			}
		}

		/// <summary>
		/// Adds the button to the form itself at x 250. Callers step y by 34, which is the 28
		/// height plus a gap of 6. A null handler, as for Close, attaches nothing.
		/// </summary>
		private System.Windows.Forms.Button MakeButton(string text, int y, EventHandler click)
		{
			System.Windows.Forms.Button b = new System.Windows.Forms.Button();
			b.Location = new System.Drawing.Point(250, y);
			b.Size = new System.Drawing.Size(110, 28);
			b.Text = text;
			b.Click += click;
			this.Controls.Add(b);
			return b;
		}

		private void InitializeComponent()
		{
			this.listBoxModels = new System.Windows.Forms.ListBox();
			this.pictureBoxPhoto = new System.Windows.Forms.PictureBox();
			this.SuspendLayout();
			this.listBoxModels.Location = new System.Drawing.Point(12, 12);
			this.listBoxModels.Size = new System.Drawing.Size(225, 300);
			this.listBoxModels.SelectedIndexChanged += new System.EventHandler(this.listBoxModels_SelectedIndexChanged);
			this.listBoxModels.DoubleClick += new System.EventHandler(this.buttonEdit_Click);
			this.pictureBoxPhoto.Location = new System.Drawing.Point(250, 190);
			this.pictureBoxPhoto.Size = new System.Drawing.Size(150, 120);
			this.pictureBoxPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
			this.Controls.Add(this.listBoxModels);
			this.Controls.Add(this.pictureBoxPhoto);
			this.buttonNew = MakeButton("New...", 12, this.buttonNew_Click);
			this.buttonEdit = MakeButton("Edit Text...", 46, this.buttonEdit_Click);
			this.buttonPhoto = MakeButton("Set Photo...", 80, this.buttonPhoto_Click);
			this.buttonDelete = MakeButton("Delete", 114, this.buttonDelete_Click);
			this.buttonClose = MakeButton("Close", 148, null);
			this.buttonClose.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.CancelButton = this.buttonClose;
			this.ClientSize = new System.Drawing.Size(415, 325);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "EditEquipment";
			this.Text = "Edit Equipment";
			this.ResumeLayout(false);
		}
	}
}
