/*
 * Plots one column of a DataTable against another as a scatter chart in its own window. The
 * constructor copies every row's x and y cells into a wrapper chart built around the designer-made
 * chart7, titles the axes from the column names, and reads two registry items to decide whether
 * each toolbar is shown. Menu handlers print, copy, export a bitmap, edit the title, restore the
 * scale and toggle the toolbars. The Closing handler writes the toolbar states back to the same
 * registry items, so the next graph opens with them. Errors while building the graph are logged
 * and shown in a message box rather than thrown.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Data;

using SoftwareFX.ChartFX.Wrapper;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;


namespace com.PrineRex.Graph
{
    /// <summary>
    /// Summary description for NoTimeXYGraph.
    /// </summary>
    public class NoTimeXYGraph : System.Windows.Forms.Form , IWSPCForm
    {
        /// <summary>
        /// Wrapper around chart7, created in the constructor only after InitializeComponent has
        /// made chart7; every menu handler reads and writes the chart through it.
        /// </summary>
        private SoftwareFX.ChartFX.Wrapper.Chart chart1;
        private System.Windows.Forms.MainMenu mainMenuGraph;
        private System.Windows.Forms.MenuItem menuItemFile;
        private System.Windows.Forms.MenuItem menuItemFilePrint;
        private System.Windows.Forms.MenuItem menuItemEdit;
		private System.Windows.Forms.MenuItem menuItemEditCopy;
		private System.Windows.Forms.MenuItem menuItemFileClose;
		private System.Windows.Forms.MenuItem menuItemAdvOptions;
        private System.Windows.Forms.MenuItem menuItem3;
		private System.Windows.Forms.MenuItem menuItemFilePrintPreview;
		private System.Windows.Forms.MenuItem menuItemFilePrintSetup;
        private System.Windows.Forms.MenuItem menuItem1;
		private MenuItem menuItemToolbars;
		private MenuItem menuItemToolbarsAnnotations;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
        private com.PrineRex.Utilities.ErrorLogger _errorlogger;
        private com.PrineRex.Utilities.Configuration _configuration;
        private System.Windows.Forms.MenuItem menuItemFileSaveAs;
        private int _constantlinecount;
        private System.Windows.Forms.MenuItem menuItemGraph;
        private System.Windows.Forms.MenuItem menuItemRestoreScale;
        private System.Windows.Forms.MenuItem menuItemGraphEditTitle;
        private ChartFX.WinForms.Chart chart7;
        private int _striplinecount;

		#region chartmenufunctions
		private void EnableMenus()
		{
		}

		#endregion


        /// <summary>
        /// Annotation extension added to chart1 in the constructor; whether its toolbar is visible
        /// is saved to the registry when the form closes.
        /// </summary>
        private ChartFX.WinForms.Annotation.Annotations _chartannotations = new ChartFX.WinForms.Annotation.Annotations();

                                    
		/// <summary>
		/// xax and yax are read one column to the right in the table, so xax 0 and yax 2 read
		/// columns 1 and 3. Each of those cells must unbox to double, otherwise the cast throws and
		/// the catch below handles it.
		/// </summary>
		public NoTimeXYGraph(com.PrineRex.Utilities.ErrorLogger logger, 
			                 DataTable table, 
                             int xax, 
                             int yax,
							 string title,
							 Notes notes,
                             RenderModeType op)
		{
			//
			// Required for Windows Form Designer support
			//
			try
			{
				_configuration = new Configuration(logger);
                _errorlogger = logger;
                int k = 0;
                int shapes = 0;
                short markersize = 0;
                // Nine marker shapes, but only one series is drawn, so only _shapes[0] is ever
                // used.
                MarkerShape[] _shapes = new MarkerShape[9];
                for (int i = 0; i < 9; ++i)
                {
                    _shapes[i] = MarkerShape.None;
                }
                markersize = 3;
                _shapes[0] = MarkerShape.Square;
                _shapes[1] = MarkerShape.Diamond;
                _shapes[2] = MarkerShape.UpPyramid;
                _shapes[3] = MarkerShape.Cube;
                _shapes[4] = MarkerShape.Dodecahedron;
                _shapes[5] = MarkerShape.Disk;
                _shapes[6] = MarkerShape.Sphere;
                _shapes[7] = MarkerShape.TruncatedCone;
                _shapes[8] = MarkerShape.Disk;
                shapes = 9;
                // One chart point per table row; with zero rows both data sets are opened with no
                // points.
                int _numpts = table.Rows.Count; 
				
				InitializeComponent();
                // Must come after InitializeComponent, because chart7 is only created there.
                chart1 = new SoftwareFX.ChartFX.Wrapper.Chart(chart7, true);

				FormsRelated.StandardFormSettings(this);
				this.Text = "Scatter Graph: " + title;

				((TitleDockable)chart1.Titles[0]).Text = title;
                
                // Annotations
                chart1.Extensions.Add(_chartannotations);
                _chartannotations.EnableUI = true;


				chart1.Gallery = SoftwareFX.ChartFX.Wrapper.Gallery.Scatter;
				chart1.Palette = GraphPalettes.PaletteName;
				// Both value sets are opened for one series of _numpts points and are filled only
				// between these OpenData calls and the CloseData calls below.
				chart1.OpenData(SoftwareFX.ChartFX.Wrapper.COD.Values, 1, _numpts);
				chart1.OpenData(SoftwareFX.ChartFX.Wrapper.COD.XValues, 1, _numpts);

				for (int i=0; i < _numpts; ++i)
				{
                    // Series 0, point i takes its X from the xax+1 column and its Y from the yax+1
                    // column of row i.
                    chart1.XValue[0,i] = (double)table.Rows[i][xax+1];
                    chart1.Value[0, i] = (double)table.Rows[i][yax + 1];

				}

				chart1.CloseData(SoftwareFX.ChartFX.Wrapper.COD.XValues);
				chart1.CloseData(SoftwareFX.ChartFX.Wrapper.COD.Values);

                Axis xaxis = chart1.AxisX;
                xaxis.Title.Text = table.Columns[xax+1].ColumnName;
                xaxis.Gridlines = true;
                xaxis.Staggered = false;


               
                SeriesAttributes sa1 = chart1.Series[0];
                sa1.YAxis = YAxis.PrimaryY;
                sa1.Visible = true;
                xaxis.ForceZero = false;
                sa1.MarkerSize = markersize;
                // With k at 0 the single series gets Square; k then becomes 1, so the wrap to 0 is
                // not reached.
                sa1.MarkerShape = _shapes[k++];
                if (k > shapes)
                    k = 0;
                               
            
  
                            
                Axis yaxis = chart1.AxisY;
                yaxis.ForceZero = false;
                yaxis.Visible = true;
                // Recomputes the Y scale from the loaded values; ForceZero false above lets the
                // range start away from zero.
                yaxis.AdjustScale();
                yaxis.Gridlines = true;
                yaxis.Position = AxisPosition.Near;
                yaxis.Title.Text = table.Columns[yax+1].ColumnName;
 
               
                // A stored value of 0 hides the chart toolbar and any other value shows it; the
                // Closing handler writes back 0 or 1.
                int m = (int)RegistryRelated.GetRENTALIXRegistryItem("AdvancedToolBar", 1);
                if (m == 0)
                    chart1.ToolBar = false;
                else
                    chart1.ToolBar = true;
                chart1.ContextMenus = false;
                // The menu check is set from the toolbar state here, so that later toggles of both
                // keep them in step.
                menuItemAdvOptions.Checked = chart1.ToolBar;

                int n = (int)RegistryRelated.GetRENTALIXRegistryItem("CommentsToolBar", 1);
                if (n == 0)
                    _chartannotations.ToolBar.Visible = false;
                else
                    _chartannotations.ToolBar.Visible = true;

                // Same pattern as the chart toolbar: the check mark starts equal to the annotation
                // toolbar's visibility.
                menuItemToolbarsAnnotations.Checked = _chartannotations.ToolBar.Visible;
                chart1.SerLegBox = false;

                chart1.Chart3D = _configuration.GRAPHOPTIONS.Three_Dimensional_Effect;

                // Each RemoveAt works on the toolbar as the previous call left it, so the indices
                // depend on this order.
                chart1.ToolBarObj.RemoveAt(0, 1);
                chart1.ToolBarObj.RemoveAt(3, 1);
                chart1.ToolBarObj.RemoveAt(11,1);
                chart1.ToolBarObj.RemoveAt(12,1);
                // Zoom is left on so the user can zoom; Restore Scale toggles this same property.
                chart1.Zoom = true;

                EnableMenus();

			}
			catch(Exception ex)
			{
                // Logged as Minor; the form object still exists, with whatever setup was done
                // before the failure.
                _errorlogger.Add("Error building graph", ex, ErrorLogger.ErrorType.Minor, "XY:Construct");
				MessageBox.Show("Unable to display graph!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}

		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only managed components are released when disposing is true; the base class is
			// called in both cases.
			if( disposing )
			{
				if (components != null) 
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NoTimeXYGraph));
            this.mainMenuGraph = new System.Windows.Forms.MainMenu(this.components);
            this.menuItemFile = new System.Windows.Forms.MenuItem();
            this.menuItemFileSaveAs = new System.Windows.Forms.MenuItem();
            this.menuItemFilePrint = new System.Windows.Forms.MenuItem();
            this.menuItemFilePrintPreview = new System.Windows.Forms.MenuItem();
            this.menuItemFilePrintSetup = new System.Windows.Forms.MenuItem();
            this.menuItem3 = new System.Windows.Forms.MenuItem();
            this.menuItemFileClose = new System.Windows.Forms.MenuItem();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.menuItemEdit = new System.Windows.Forms.MenuItem();
            this.menuItemEditCopy = new System.Windows.Forms.MenuItem();
            this.menuItemGraph = new System.Windows.Forms.MenuItem();
            this.menuItemGraphEditTitle = new System.Windows.Forms.MenuItem();
            this.menuItemRestoreScale = new System.Windows.Forms.MenuItem();
            this.menuItemToolbars = new System.Windows.Forms.MenuItem();
            this.menuItemAdvOptions = new System.Windows.Forms.MenuItem();
            this.menuItemToolbarsAnnotations = new System.Windows.Forms.MenuItem();
            this.chart7 = new ChartFX.WinForms.Chart();
            ((System.ComponentModel.ISupportInitialize)(this.chart7)).BeginInit();
            this.SuspendLayout();
            // 
            // mainMenuGraph
            // 
            this.mainMenuGraph.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemFile,
            this.menuItemEdit,
            this.menuItemGraph,
            this.menuItemToolbars});
            // 
            // menuItemFile
            // 
            this.menuItemFile.Index = 0;
            this.menuItemFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemFileSaveAs,
            this.menuItemFilePrint,
            this.menuItemFilePrintPreview,
            this.menuItemFilePrintSetup,
            this.menuItem3,
            this.menuItemFileClose,
            this.menuItem1});
            this.menuItemFile.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuItemFile.Text = "&File";
            // 
            // menuItemFileSaveAs
            // 
            this.menuItemFileSaveAs.Index = 0;
            this.menuItemFileSaveAs.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuItemFileSaveAs.Text = "Save as...";
            this.menuItemFileSaveAs.Click += new System.EventHandler(this.menuItemFileSaveAs_Click);
            // 
            // menuItemFilePrint
            // 
            this.menuItemFilePrint.Index = 1;
            this.menuItemFilePrint.MergeOrder = 2;
            this.menuItemFilePrint.Text = "&Print...";
            this.menuItemFilePrint.Click += new System.EventHandler(this.menuItemFilePrint_Click);
            // 
            // menuItemFilePrintPreview
            // 
            this.menuItemFilePrintPreview.Index = 2;
            this.menuItemFilePrintPreview.MergeOrder = 2;
            this.menuItemFilePrintPreview.Text = "Print P&review...";
            this.menuItemFilePrintPreview.Click += new System.EventHandler(this.menuItemFilePrintPreview_Click);
            // 
            // menuItemFilePrintSetup
            // 
            this.menuItemFilePrintSetup.Index = 3;
            this.menuItemFilePrintSetup.MergeOrder = 2;
            this.menuItemFilePrintSetup.Text = "Print &Setup...";
            this.menuItemFilePrintSetup.Click += new System.EventHandler(this.menuItemFilePrintSetup_Click);
            // 
            // menuItem3
            // 
            this.menuItem3.Index = 4;
            this.menuItem3.MergeOrder = 2;
            this.menuItem3.Text = "-";
            // 
            // menuItemFileClose
            // 
            this.menuItemFileClose.Index = 5;
            this.menuItemFileClose.MergeOrder = 3;
            this.menuItemFileClose.Text = "&Close";
            this.menuItemFileClose.Click += new System.EventHandler(this.menuItemFileClose_Click);
            // 
            // menuItem1
            // 
            this.menuItem1.Index = 6;
            this.menuItem1.MergeOrder = 4;
            this.menuItem1.Text = "-";
            // 
            // menuItemEdit
            // 
            this.menuItemEdit.Index = 1;
            this.menuItemEdit.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemEditCopy});
            this.menuItemEdit.MergeOrder = 1;
            this.menuItemEdit.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
            this.menuItemEdit.Text = "&Edit";
            // 
            // menuItemEditCopy
            // 
            this.menuItemEditCopy.Index = 0;
            this.menuItemEditCopy.Text = "&Copy to Clipboard";
            this.menuItemEditCopy.Click += new System.EventHandler(this.menuItemEditCopy_Click);
            // 
            // menuItemGraph
            // 
            this.menuItemGraph.Index = 2;
            this.menuItemGraph.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemGraphEditTitle,
            this.menuItemRestoreScale});
            this.menuItemGraph.MergeOrder = 3;
            this.menuItemGraph.Text = "&Graph";
            // 
            // menuItemGraphEditTitle
            // 
            this.menuItemGraphEditTitle.Index = 0;
            this.menuItemGraphEditTitle.Text = "&Edit Title...";
            this.menuItemGraphEditTitle.Click += new System.EventHandler(this.menuItemGraphEditTitle_Click);
            // 
            // menuItemRestoreScale
            // 
            this.menuItemRestoreScale.Index = 1;
            this.menuItemRestoreScale.Text = "&Restore Scale";
            this.menuItemRestoreScale.Click += new System.EventHandler(this.menuItemRestoreScale_Click);
            // 
            // menuItemToolbars
            // 
            this.menuItemToolbars.Index = 3;
            this.menuItemToolbars.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemAdvOptions,
            this.menuItemToolbarsAnnotations});
            this.menuItemToolbars.MergeOrder = 4;
            this.menuItemToolbars.Text = "&Toolbars";
            // 
            // menuItemAdvOptions
            // 
            this.menuItemAdvOptions.Index = 0;
            this.menuItemAdvOptions.Text = "&Advanced Options";
            this.menuItemAdvOptions.Click += new System.EventHandler(this.menuItemAdvOptions_Click);
            // 
            // menuItemToolbarsAnnotations
            // 
            this.menuItemToolbarsAnnotations.Index = 1;
            this.menuItemToolbarsAnnotations.Text = "&Comments";
            this.menuItemToolbarsAnnotations.Click += new System.EventHandler(this.menuItemToolbarsAnnotations_Click);
            // 
            // chart7
            // 
            this.chart7.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chart7.Location = new System.Drawing.Point(0, 0);
            this.chart7.Name = "chart7";
            this.chart7.Size = new System.Drawing.Size(536, 477);
            this.chart7.TabIndex = 0;
            // 
            // NoTimeXYGraph
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(536, 477);
            this.Controls.Add(this.chart7);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Menu = this.mainMenuGraph;
            this.Name = "NoTimeXYGraph";
            this.Text = "SingleNoTimeXYGraph";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.NoTimeXYGraph_Closing);
            ((System.ComponentModel.ISupportInitialize)(this.chart7)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion



		#region menus

		private void menuItemFileClose_Click(object sender, System.EventArgs e)
		{
			Close();
		}

		private void menuItemFilePrint_Click(object sender, System.EventArgs e)
		{
			DoPrint();
		}

		private void menuItemEditCopy_Click(object sender, System.EventArgs e)
		{
			DoCopy();
		}

		private void menuItemAdvOptions_Click(object sender, System.EventArgs e)
		{
			// Toolbar and check mark are each inverted separately, so they only agree because the
			// constructor set them equal.
			chart1.ToolBar = !chart1.ToolBar;
			menuItemAdvOptions.Checked = !menuItemAdvOptions.Checked;
 
		}


        private void menuItemFilePrintSetup_Click(object sender, System.EventArgs e)
        {
			// Passed by ref together with the logger; print errors are left to chartUtils.
			chartUtils.PrintSetup(ref chart1, _errorlogger);
        }

        private void menuItemFilePrintPreview_Click(object sender, System.EventArgs e)
        {
			// The true argument asks for a preview; DoPrint passes false for a direct print.
			chartUtils.Print(ref chart1, true, _errorlogger);
        }

		private void menuItemToolbarsAnnotations_Click(object sender, EventArgs e)
		{
			// Visibility and check mark are inverted together, the same way as the Advanced
			// Options toggle.
			_chartannotations.ToolBar.Visible = ! _chartannotations.ToolBar.Visible;
			menuItemToolbarsAnnotations.Checked = ! menuItemToolbarsAnnotations.Checked;
		}

		#endregion

		/// <summary>
		/// Saves both toolbar states as 0 or 1 to the items the constructor reads at startup.
		/// </summary>
		private void NoTimeXYGraph_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
            int m = 0;
            if (chart1.ToolBar)
              m = 1;
            RegistryRelated.WriteRENTALIXRegistryItem("AdvancedToolBar", m);


            int n = 0;
            if (_chartannotations.ToolBar.Visible)
                n = 1;
            RegistryRelated.WriteRENTALIXRegistryItem("CommentsToolBar", n);

        }

        /// <summary>
        /// Exposes the logger given to the constructor.
        /// </summary>
        public com.PrineRex.Utilities.ErrorLogger Logger
        {
            get { return _errorlogger; }
        }

        public void DoPrint()
        {
			chartUtils.Print(ref chart1, false, _errorlogger);
        }

        /// <summary>
        /// Copies the chart to the clipboard through chartUtils.
        /// </summary>
        public void DoCopy()
        {
			chartUtils.CopyClipBoard(ref chart1);
        }

 
        private void menuItemFileSaveAs_Click(object sender, System.EventArgs e)
        {
			try
			{
				string filename = "";
				// Only bitmap files are offered; if the dialog is cancelled nothing is exported.
				System.Windows.Forms.SaveFileDialog ldres = new System.Windows.Forms.SaveFileDialog();
				ldres.Filter = "Bitmap (*.bmp)|*.bmp";
				ldres.RestoreDirectory = true;
				if (ldres.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					filename = ldres.FileName;

					chart1.Export(SoftwareFX.ChartFX.Wrapper.FileFormat.BMP, filename);
				}
			}
			catch(Exception ex)
			{
				// Export failures are only logged; no message is shown to the user.
				_errorlogger.Add("Unable to Save To Image", ex, ErrorLogger.ErrorType.Minor, "XY:SaveImage");               
			}

        }

        private void menuItemRestoreScale_Click(object sender, System.EventArgs e)
        {
			// Turning Zoom off and back on returns the chart to its unzoomed scale and leaves zoom
			// available afterwards.
			if (chart1.Zoom)
				chart1.Zoom = false;
            chart1.Zoom =true;
        }

        private void menuItemGraphEditTitle_Click(object sender, System.EventArgs e)
        {
            // Title 0 is the one the constructor filled with the graph title.
            SoftwareFX.ChartFX.Wrapper.Title titleobj = ((SoftwareFX.ChartFX.Wrapper.TitleDockable)chart1.Titles[0]);

            EditTitle chartgraphedit = new EditTitle(titleobj.Text);
            // The title changes only when the dialog returns OK.
            if (DialogResult.OK == chartgraphedit.ShowDialog())
                titleobj.Text = chartgraphedit.Title;
        }
        /// <summary>
        /// These members have empty bodies, so calling them through IWSPCForm does nothing on this
        /// form.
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
        }
    }
}
