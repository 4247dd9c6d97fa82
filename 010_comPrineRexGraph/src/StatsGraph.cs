/*
 * Shows a date-based chart of the Min, Max, Avg and Median columns of a DataTable, with menu
 * actions to print, copy, save a bitmap, edit the title, toggle toolbars and save a graph note.
 * The constructor binds the table to chart2 through named field maps, chooses a bar or step
 * gallery and sets toolbar visibility from registry values. After the first paint, AutoScaleAxes
 * may widen the Y axis using ranges from an XML defaults file matched against the Y axis title. On
 * closing, CheckDirty offers to save if the title was edited or annotations exist; only saving a
 * graph note clears the dirty flag.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Data;
using System.Windows.Forms;
using System.Xml;

using ChartFX.WinForms;
using ChartFX.WinForms.Annotation;

using com.PrineRex.Utilities;
using com.PrineRex.Analysis;
using com.PrineRex.FileLocation;


namespace com.PrineRex.Graph {
    public partial class StatsGraph : Form, IWSPCForm {
        Configuration _configuration = null;
        DataTable _table = null;
        /// <summary>
        /// Annotation extension attached to chart2 in the constructor; if its list has any entries
        /// at close, the graph counts as modified.
        /// </summary>
        Annotations _chartannotations = new Annotations();
        /// <summary>
        /// When null, graph notes can't be saved: SaveGraphNote returns at once and CheckDirty
        /// offers a bitmap file instead.
        /// </summary>
        Notes _notes = null;
        ErrorLogger _errorlogger = null;
        /// <summary>
        /// Set after the first PostPaint so the XML-based axis scaling runs only once per form.
        /// </summary>
        bool _autoscaledaxes = false;
        /// <summary>
        /// Set by a confirmed title edit, and by CheckDirty when annotations exist; cleared only
        /// after a graph note is written.
        /// </summary>
        bool _dirty = false;

        /// <summary>
        /// Any exception during setup is logged, not thrown, so the form can still open with only
        /// part of its settings applied.
        /// </summary>
        public StatsGraph(ErrorLogger logger, DataTable table, string charttype, string paramname, string title, Notes notes, RenderModeType rendermode) {
            try {
                _table = table;
                _configuration = new Configuration(logger);
                _notes = notes;
                _errorlogger = logger;

                InitializeComponent();
                Text = title;
                this.Name = title; //FormCollection needs a unique identifier and Name really is better.

                chart2.AxisY.Title.Text = paramname;
                chart2.AxisX.DataFormat.Format = AxisFormat.Date;
                chart2.AxisX.LabelsFormat.Format = AxisFormat.Date;
                chart2.AxisX.AutoScale = true;
                chart2.AxisY.ForceZero = false;

                chart2.Titles[0].Text = title;

                // Columns are bound by name, so the table must have Date, Min, Max, Avg and Median
                // columns; Date supplies the X values and the other four fill the four series in
                // the order the designer named them.
                chart2.DataSourceSettings.Fields.Add(new FieldMap("Date", FieldUsage.XValue));
                chart2.DataSourceSettings.Fields.Add(new FieldMap("Min", FieldUsage.Value));
                chart2.DataSourceSettings.Fields.Add(new FieldMap("Max", FieldUsage.Value));
                chart2.DataSourceSettings.Fields.Add(new FieldMap("Avg", FieldUsage.Value));
                chart2.DataSourceSettings.Fields.Add(new FieldMap("Median", FieldUsage.Value));

                chart2.DataSource = table;

                // Runs after the data source is set so the X scale is computed from the bound
                // dates.
                chart2.AxisX.AdjustScale();

                chart2.Extensions.Add(_chartannotations);

                // Case-insensitive substring test: "StackedBar" or "BAR" gives a bar chart, while
                // any other text, such as "line", gives a step chart.
                if (charttype.ToLower().Contains("bar")) {
                    chart2.Gallery = Gallery.Bar;
                } else {
                    chart2.Gallery = Gallery.Step;
                }

                // The registry value defaults to 1 when absent; the toolbar is shown only when it
                // is nonzero and the render mode is Normal.
                int showtoolbar = (int)Utilities.RegistryRelated.GetRENTALIXRegistryItem("AdvancedToolBar", 1);
                chart2.ToolBar.Visible = (showtoolbar != 0 && rendermode == RenderModeType.Normal);
                chart2.ContextMenus = false;
                // The check mark follows the registry value alone, not the render mode.
                menuItemAdvOptions.Checked = (showtoolbar != 0);

                int showcommenttoolbar = (int)Utilities.RegistryRelated.GetRENTALIXRegistryItem("CommentsToolBar", 1);
                _chartannotations.ToolBar.Visible = (showcommenttoolbar != 0 && rendermode == RenderModeType.Normal);
                menuItemToolbarsAnnotations.Checked = (showcommenttoolbar != 0);
            }
            catch (Exception ex) {
                _errorlogger.Add("Error building graph", ex, ErrorLogger.ErrorType.Low, "Stats:Construct");
            }
        }

        public ErrorLogger Logger { get { return _errorlogger; } }

        public void DoPrint() {
            // False asks chartUtils.Print for a direct print; the preview menu item passes true.
            chartUtils.Print(ref chart2, false, _errorlogger);
        }

        public void DoCopy() {
            chartUtils.CopyClipBoard(ref chart2);
        }

        public void DoExport() {

        }

        public void DoAttachPhoto() {

        }

        #region Chart Code

        /// <summary>
        /// PostPaint fires after every paint; waiting for it lets the chart compute its own Y range
        /// from the data before AutoScaleAxes compares against it.
        /// </summary>
        private void chart2_PostPaint(object sender, ChartFX.WinForms.CustomPaintEventArgs e) {
            if (_autoscaledaxes == false) {
                AutoScaleAxes();
                _autoscaledaxes = true;
            }
        }

        /// <summary>
        /// Change the axis minimums or maximums based on SPC standards
        /// </summary>
        public void AutoScaleAxes() {
            // Any missing file, missing element or unparsable number is logged and stops
            // processing of the remaining nodes.
            try {
                string file = AutoAxisStandards.RootPath;
                file += "axisdefaults.xml";
                XmlDocument doc = new XmlDocument();
                doc.Load(file);
                // Each child of the root must have ALIAS, MIN and MAX elements; ALIAS is a
                // semicolon-separated list of names.
                foreach (XmlNode node in doc.DocumentElement) {
                    string alias = node["ALIAS"].InnerText.ToLower();
                    double min = double.Parse(node["MIN"].InnerText);
                    double max = double.Parse(node["MAX"].InnerText);

                    string[] alias_list = alias.Split(new char[] { ';' });

                    //First look for the XML MIN/MAX
                    foreach (string a in alias_list) {
                        // Matches when the Y title contains the alias anywhere, ignoring case; an
                        // empty alias, such as one left by a trailing semicolon, matches every
                        // title.
                        if (chart2.AxisY.Title.Text.ToLower().IndexOf(a.ToLower()) >= 0) {
                            double oldmin = chart2.AxisY.Min;
                            double oldmax = chart2.AxisY.Max;
                            chart2.AxisY.Max = max;
                            chart2.AxisY.Min = min;
                            // The XML range only widens the axis: with data bounds 2..12 and XML
                            // 0..10 the result is 0..12. Several matching aliases or nodes apply
                            // in turn, each treating the already adjusted range as the old one.
                            if (oldmin < min) { chart2.AxisY.Min = oldmin; }
                            if (oldmax > max) { chart2.AxisY.Max = oldmax; }
                        }
                    }
                }
            }
            catch (Exception ex) {
                _errorlogger.Add("Error during Auto-Scale Axes", ex, ErrorLogger.ErrorType.Low, "XY:AutoScale");
            }
        }
        #endregion

        #region Menu-Item Code
        /// <summary>
        /// Toggles the pop-up toolbar
        /// </summary>
        private void menuItemAdvOptions_Click(object sender, EventArgs e) {
            // Visibility and check mark are each flipped on their own, not set from each other.
            chart2.ToolBar.Visible = !chart2.ToolBar.Visible;
            menuItemAdvOptions.Checked = !menuItemAdvOptions.Checked;
        }
        /// <summary>
        /// Toggles the annotation toolbar (comment)
        /// </summary>
        private void menuItemToolbarsAnnotations_Click(object sender, EventArgs e) {
            _chartannotations.ToolBar.Visible = !_chartannotations.ToolBar.Visible;
            menuItemToolbarsAnnotations.Checked = !menuItemToolbarsAnnotations.Checked;
        }
        /// <summary>
        /// Edit The Graph Title
        /// </summary>
        private void menuItemGraphEditTitle_Click(object sender, EventArgs e) {
            ChartFX.WinForms.Title t = chart2.Titles[0];
            EditTitle dlgtitle = new EditTitle(t.Text);
            // The title and dirty flag change only when the dialog returns OK; cancelling leaves
            // both untouched.
            if (DialogResult.OK == dlgtitle.ShowDialog()) {
                t.Text = dlgtitle.Title;
                _dirty = true;
            }
        }
        /// <summary>
        /// Saves the Picture Note
        /// </summary>
        private void menuItemGraphSaveNote_Click(object sender, EventArgs e) {
            try {
                // Exceptions from the note export propagate here and are logged instead of
                // reaching the menu.
                SaveGraphNote();
            }
            catch (Exception ex) {
                _errorlogger.Add("Unable to Save Graph Note", ex, ErrorLogger.ErrorType.Low, "STAT:SaveNote");
            }
        }
        /// <summary>
        /// Copy Graph to Clipboard
        /// </summary>
        private void menuItemEditCopy_Click(object sender, EventArgs e) {
            DoCopy();
        }
        /// <summary>
        /// Save the graph to a file
        /// </summary>
        private void menuItemFileSaveAs_Click(object sender, EventArgs e) {
            SaveAsBitmap();
        }
        /// <summary>
        /// Print the Graph
        /// </summary>
        private void menuItemFilePrint_Click(object sender, EventArgs e) {
            // this.Logger returns the same logger used by DoPrint.
            chartUtils.Print(ref chart2, false, this.Logger);
        }
        /// <summary>
        /// Print Preview
        /// </summary>
        private void menuItemFilePrintPreview_Click(object sender, EventArgs e) {
            chartUtils.Print(ref chart2, true, this.Logger);
        }
        /// <summary>
        /// Print Setup
        /// </summary>
        private void menuItemFilePrintSetup_Click(object sender, EventArgs e) {
            chartUtils.PrintSetup(ref chart2, this.Logger);
        }
        /// <summary>
        /// Close the Graph
        /// </summary>
        private void menuItemFileClose_Click(object sender, EventArgs e) {
            this.Close();
        }
        #endregion

        private void StatsGraph_Closing(object sender, System.ComponentModel.CancelEventArgs e) {
            // The close is never cancelled here; after any save prompt the form still closes.
            CheckDirty();
        }

        /// <summary>
        /// Check for the graph getting closed and the graph being dirty (changed)
        /// </summary>
        private void CheckDirty() {
            try {
                // Any exception while reading the annotation list is swallowed, and the graph is
                // then judged by _dirty alone.
                if (_chartannotations.List.Count > 0) {
                    _dirty = true;
                }
            }
            catch { }

            //Only save graphs of things have changed
            if (_dirty == true) {
                // With a notes object the user is offered a graph note; without one, a bitmap
                // file.
                if (_notes != null) {
                    if (System.Windows.Forms.MessageBox.Show("You have modified the graph, would you like to save it as a Graph Note?", "Save to Graph Note", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) == DialogResult.Yes) {
                        try {
                            SaveGraphNote();
                        }
                        catch (Exception ex) {
                            _errorlogger.Add("Unable to Save Graph Note", ex, ErrorLogger.ErrorType.Low, "STAT:SaveNote");
                        }
                    }
                }
                else {
                    if (System.Windows.Forms.MessageBox.Show("You have modified the graph, would you like to save it to a bitmap file?", "Save Graph as Bitmap", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) == DialogResult.Yes) {
                        SaveAsBitmap();
                    }
                }
            }
        }
        /// <summary>
        /// Save the graph to a file
        /// </summary>
        private void SaveAsBitmap() {
            // Cancelling the dialog writes nothing; a successful export does not clear _dirty, so
            // a later close still asks again.
            try {
                string file = "";
                SaveFileDialog dlg = new SaveFileDialog();
                dlg.Filter = "Bitmap (*.bmp)|*.bmp";
                dlg.RestoreDirectory = true;
                if (dlg.ShowDialog() == DialogResult.OK) {
                    file = dlg.FileName;
                    chart2.Export(ChartFX.WinForms.FileFormat.Bmp, file);
                }
            }
            catch (Exception ex) {
                _errorlogger.Add("Unable to Save To Image", ex, ErrorLogger.ErrorType.Low, "STAT:SaveImage");
            }
        }

        /// <summary>
        /// Saves the graph
        /// </summary>
        private void SaveGraphNote() {
            if (_notes == null) {
                return;
            }
            if (_notes.HasType(Notes.NoteType.Graph)) {
                // Cancel is the default button. Yes removes existing graph notes before writing,
                // No keeps them and adds another, Cancel saves nothing.
                DialogResult dlg = System.Windows.Forms.MessageBox.Show("A Graph Note already exists, would you like to overwrite it? Select NO to append.", "", System.Windows.Forms.MessageBoxButtons.YesNoCancel, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button3);
                if (dlg == DialogResult.Yes) {
                    // If removal fails the user is told, but the new note is still written after
                    // the old ones.
                    if (!_notes.RemoveAllGraphNotes()) {
                        System.Windows.Forms.MessageBox.Show("There was an error removing the previous graph notes. Please use Note Manager to remove the unwanted Graph Notes.", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
                    }
                }
                if (dlg == DialogResult.Cancel) { return; }
            }
            // Errors from path lookup or export are not caught here; both callers log them.
            string file = _notes.NextGraphNote();
            chart2.Export(ChartFX.WinForms.FileFormat.Bmp, file);
            // Cleared only after a successful export, so a failed save leaves the close prompt in
            // place.
            _dirty = false;
        }

        #region IWSPCForm Members


        public void DoAutoStats() {

        }

        public void Execute(string cmd) {

        }

        #endregion
    }
}
