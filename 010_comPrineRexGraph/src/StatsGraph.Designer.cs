namespace com.PrineRex.Graph {
    partial class StatsGraph {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(StatsGraph));
            ChartFX.WinForms.SeriesAttributes seriesAttributes1 = new ChartFX.WinForms.SeriesAttributes();
            ChartFX.WinForms.SeriesAttributes seriesAttributes2 = new ChartFX.WinForms.SeriesAttributes();
            ChartFX.WinForms.SeriesAttributes seriesAttributes3 = new ChartFX.WinForms.SeriesAttributes();
            ChartFX.WinForms.SeriesAttributes seriesAttributes4 = new ChartFX.WinForms.SeriesAttributes();
            ChartFX.WinForms.TitleDockable title1 = new ChartFX.WinForms.TitleDockable();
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
            this.menuItemGraphSaveNote = new System.Windows.Forms.MenuItem();
            this.menuItemToolbars = new System.Windows.Forms.MenuItem();
            this.menuItemAdvOptions = new System.Windows.Forms.MenuItem();
            this.menuItemToolbarsAnnotations = new System.Windows.Forms.MenuItem();
            this.chart2 = new ChartFX.WinForms.Chart();
            ((System.ComponentModel.ISupportInitialize)(this.chart2)).BeginInit();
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
            this.menuItemGraphSaveNote});
            this.menuItemGraph.MergeOrder = 3;
            this.menuItemGraph.Text = "&Graph";
            // 
            // menuItemGraphEditTitle
            // 
            this.menuItemGraphEditTitle.Index = 0;
            this.menuItemGraphEditTitle.Text = "&Edit Title...";
            this.menuItemGraphEditTitle.Click += new System.EventHandler(this.menuItemGraphEditTitle_Click);
            // 
            // menuItemGraphSaveNote
            // 
            this.menuItemGraphSaveNote.Index = 1;
            this.menuItemGraphSaveNote.Text = "&Save to Graph File";
            this.menuItemGraphSaveNote.Click += new System.EventHandler(this.menuItemGraphSaveNote_Click);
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
            // chart2
            // 
            this.chart2.AxisX.Title.Text = "Date";
            this.chart2.AxisY.LabelsFormat.Format = ChartFX.WinForms.AxisFormat.Number;
            this.chart2.AxisY.Title.Text = "Param Name";
            this.chart2.DataGrid.Visible = true;
            this.chart2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chart2.Location = new System.Drawing.Point(0, 0);
            this.chart2.Margin = new System.Windows.Forms.Padding(4);
            this.chart2.Name = "chart2";
            this.chart2.RandomData.Series = 4;
            seriesAttributes1.FillMode = ChartFX.WinForms.FillMode.Line;
            seriesAttributes1.Line.Style = System.Drawing.Drawing2D.DashStyle.Dash;
            seriesAttributes1.MarkerShape = ChartFX.WinForms.MarkerShape.Diamond;
            seriesAttributes1.Text = "Min";
            seriesAttributes2.Line.Style = System.Drawing.Drawing2D.DashStyle.Dash;
            seriesAttributes2.MarkerShape = ChartFX.WinForms.MarkerShape.Triangle;
            seriesAttributes2.Text = "Max";
            seriesAttributes3.AlternateColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(123)))), ((int)(((byte)(180)))));
            seriesAttributes3.Color = System.Drawing.Color.FromArgb(((int)(((byte)(180)))), ((int)(((byte)(163)))), ((int)(((byte)(240)))));
            seriesAttributes3.Text = "Avg";
            seriesAttributes4.Text = "Median";
            this.chart2.Series.AddRange(new ChartFX.WinForms.SeriesAttributes[] {
            seriesAttributes1,
            seriesAttributes2,
            seriesAttributes3,
            seriesAttributes4});
            this.chart2.Size = new System.Drawing.Size(809, 546);
            this.chart2.TabIndex = 0;
            title1.Text = "Stats";
            this.chart2.Titles.AddRange(new ChartFX.WinForms.TitleDockable[] {
            title1});
            this.chart2.PostPaint += new ChartFX.WinForms.CustomPaintEventHandler(this.chart2_PostPaint);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.StatsGraph_Closing);
            // 
            // StatsGraph
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(809, 546);
            this.Controls.Add(this.chart2);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4);
            this.Menu = this.mainMenuGraph;
            this.Name = "StatsGraph";
            this.Text = "StatsGraph";
            ((System.ComponentModel.ISupportInitialize)(this.chart2)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private ChartFX.WinForms.Chart chart1;
        private System.Windows.Forms.MainMenu mainMenuGraph;
        private System.Windows.Forms.MenuItem menuItemFile;
        private System.Windows.Forms.MenuItem menuItemFileSaveAs;
        private System.Windows.Forms.MenuItem menuItemFilePrint;
        private System.Windows.Forms.MenuItem menuItemFilePrintPreview;
        private System.Windows.Forms.MenuItem menuItemFilePrintSetup;
        private System.Windows.Forms.MenuItem menuItem3;
        private System.Windows.Forms.MenuItem menuItemFileClose;
        private System.Windows.Forms.MenuItem menuItem1;
        private System.Windows.Forms.MenuItem menuItemEdit;
        private System.Windows.Forms.MenuItem menuItemEditCopy;
        private System.Windows.Forms.MenuItem menuItemGraph;
        private System.Windows.Forms.MenuItem menuItemGraphEditTitle;
        private System.Windows.Forms.MenuItem menuItemGraphSaveNote;
        private System.Windows.Forms.MenuItem menuItemToolbars;
        private System.Windows.Forms.MenuItem menuItemAdvOptions;
        private System.Windows.Forms.MenuItem menuItemToolbarsAnnotations;
        private ChartFX.WinForms.Chart chart2;
    }
}
