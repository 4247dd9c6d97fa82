/*
 * A dialog that collects a graph type, a data source and a set of parameter columns, then opens a
 * trend (XY), strip or bar graph window as a child of the MDI parent. Trend and strip graphs read
 * a single Location data file, while bar graphs build a table from a Site folder. Every change of
 * type or source reruns UpdateLabels, UpdateParameters, UpdateChecks and UpdatePrimary, which
 * rebuild the dependent controls from the shared fields _graphtype, _datatable, _datasourcelabel
 * and _primaryaxes. Create Graph validates the checked parameters against the type's limits before
 * building the chart.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using com.PrineRex.Utilities;
using com.PrineRex.Graph;
using com.PrineRex.FileLocation;
using com.PrineRex.Shared;
using com.PrineRex.Shared.Location;

namespace com.PrineRex.RENTALIX {

    /// <summary>
    /// Sets its own DialogResult to OK once a graph window has been shown; Cancel returns
    /// DialogResult.Cancel through the button's property.
    /// </summary>
    public class MakeGraph : Form {
        /// <summary>
        /// Table of the current source; parameter columns start at index 1 for XY and Strip and at
        /// index 2 for Bar. It stays null until a source is passed in or chosen.
        /// </summary>
        private DataTable _datatable;
        private Notes _notes;
        private Form _mdiparent;
        private ErrorLogger _errorlogger;

        /// <summary>
        /// Shown in labelPrimaryXName while a trend graph has a source but no highlighted
        /// parameter.
        /// </summary>
        private const string DEFAULT_PRIMARY = "Choose the PRIMARY axis to be scaled on the left-side of the graph by both CHECKING and HIGHLIGHTING the paramater. All other checked parameters will be scaled on the right-side of the graph.";

        private string _title = "";
        private string _datasourcelabel = "";

        private enum GraphTypes {Bar, Strip, XY};

        private GraphTypes _graphtype = GraphTypes.XY;
        /// <summary>
        /// Type in force before a radio change, so each radio handler can tell whether it is
        /// crossing between the Bar family and the XY/Strip family.
        /// </summary>
        private GraphTypes _oldgraphtype = GraphTypes.XY;
        /// <summary>
        /// Index into the checkedListPrimary items, not into table columns; -1 means no primary
        /// axis.
        /// </summary>
        private int _primaryaxes = -1;

        private System.ComponentModel.IContainer components;
        private RadioButton radioButtonXY;
        private RadioButton radioButtonStrip;
        private RadioButton radioButtonBar;
        private CheckedListBox checkedListPrimary;
        private CheckBox checkBox3D;
        private CheckBox checkBoxMarkers;
        private GroupBox groupBox1;
        private GroupBox groupBoxXYStripOptions;
        private Button buttonCreate;
        private Button buttonCancel;
        private GroupBox groupBox2;
        private Button buttonSelectData;
        private Label labelSelectedData;

        private GroupBox groupBox3;
        private Label labelPrimaryXName;
        private CheckBox checkBoxArea;
        private System.Windows.Forms.Button button1;

        /// <summary>
        /// A preselect of 1, 2 or 3 picks XY, Strip or Bar; any other value keeps the XY default.
        /// Setting Checked raises the radio handlers here, before the table and title are stored,
        /// so any clearing they do only touches default values.
        /// </summary>
        public MakeGraph(Form mdiparent, ErrorLogger errorlogger, DataTable table, string datasource, string title, Notes notes, int preselect) {
            InitializeComponent();

            FormsRelated.StandardFormSettings(this);

            if(preselect == 1) {
                radioButtonXY.Checked = true;
                _graphtype = GraphTypes.XY;
            }

            if(preselect == 2) {
                radioButtonStrip.Checked = true;
                _graphtype = GraphTypes.Strip;
            }

            if(preselect == 3) {
                radioButtonBar.Checked = true;
                _graphtype = GraphTypes.Bar;
            }

            _oldgraphtype = _graphtype;

            _mdiparent = mdiparent;
            _errorlogger = errorlogger;
            _datatable = table;
            _title = title;
            _notes = notes;

            // With an empty datasource the title stands in as the label, so a table passed in by
            // the caller still counts as a chosen source.
            if(datasource.Length == 0) {
                _datasourcelabel = title;
            } else {
                _datasourcelabel = StringRelated.SensibleLocationName(datasource);
            }

            if(_datasourcelabel.Length > 0) {
                this.buttonSelectData.Text = "Change Source";
            }

            UpdateLabels();

            if(_datatable != null) {
                UpdateParameters();
            }

            // Saved graph options are loaded before UpdateChecks runs, so a stored 3-D setting
            // disables and unchecks Markers.
            Configuration config = new Configuration(_errorlogger);
            this.checkBox3D.Checked = config.GRAPHOPTIONS.Three_Dimensional_Effect;
            this.checkBoxMarkers.Checked = config.GRAPHOPTIONS.Show_Markers;
            this.checkBoxArea.Checked = config.GRAPHOPTIONS.AreaChart;

            UpdateChecks();
            UpdatePrimary();

        }

        /// <summary>
        /// XY and Strip describe a Location data file, Bar describes a Site folder, matching the
        /// dialog buttonSelectData_Click opens for each type.
        /// </summary>
        private void UpdateLabels() {
            if(_graphtype == GraphTypes.XY || _graphtype == GraphTypes.Strip) {
                if(_datasourcelabel.Length > 0) {
                    labelSelectedData.Text = "Selected Location data file = \"" + _datasourcelabel + "\".";
                } else {
                    labelSelectedData.Text = "Select Location data file.";
                }

            } else {
                if(_datasourcelabel.Length > 0) {
                    labelSelectedData.Text = "Selected Site folder is \"" + _datasourcelabel + "\".";
                } else {
                    labelSelectedData.Text = "Select Site folder.";
                }
            }
        }

        /// <summary>
        /// Runs on any change of Checked, including when this button loses its check, because
        /// Checked is not tested. Coming from Bar, the Site-folder table cannot be reused, so the
        /// source is dropped; UpdatePrimary then overwrites the label with "Select a data source."
        /// because the source label is now empty.
        /// </summary>
        private void radioButtonXY_CheckedChanged(object sender, EventArgs e) {
            if(_oldgraphtype == GraphTypes.Bar) {
                _datatable = null;
                _title = "";
                _notes = null;
                _datasourcelabel = "";
                labelPrimaryXName.Text = DEFAULT_PRIMARY;
            }

            _graphtype = GraphTypes.XY;
            _oldgraphtype = _graphtype;

            UpdateLabels();
            UpdateParameters();
            UpdateChecks();
            UpdatePrimary();
        }

        /// <summary>
        /// Same pattern as the XY handler: a source chosen under Bar is discarded, while one from
        /// XY is kept because both types use a Location file.
        /// </summary>
        private void radioButtonStrip_CheckedChanged(object sender, EventArgs e) {
            if(_oldgraphtype == GraphTypes.Bar) {
                _title = "";
                _notes = null;
                _datasourcelabel = "";
                _datatable = null;
                labelPrimaryXName.Text = "";
            }

            _graphtype = GraphTypes.Strip;
            _oldgraphtype = _graphtype;


            UpdateLabels();
            UpdateParameters();
            UpdateChecks();
            UpdatePrimary();
        }

        /// <summary>
        /// Switching in from XY or Strip discards the Location-file source, since Bar needs a table
        /// built from a Site folder.
        /// </summary>
        private void radioButtonBar_CheckedChanged(object sender, EventArgs e) {
            if(_oldgraphtype == GraphTypes.XY || _oldgraphtype == GraphTypes.Strip) {
                _title = "";
                _notes = null;
                _datasourcelabel = "";
                _datatable = null;
                labelPrimaryXName.Text = "";
            }

            _graphtype = GraphTypes.Bar;
            _oldgraphtype = _graphtype;

            UpdateLabels();
            UpdateParameters();
            UpdateChecks();
            UpdatePrimary();
        }

        /// <summary>
        /// Any exception ends the handler without a message, keeping whatever fields were assigned
        /// before it.
        /// </summary>
        private void buttonSelectData_Click(object sender, EventArgs e) {

            try {
                buttonSelectData.Text = "Select";

                if(_graphtype == GraphTypes.XY || _graphtype == GraphTypes.Strip) {
                    // The start folder comes from the "LastPath" registry item, while the chosen
                    // file's folder is saved below under "Directory:LastSite", the item the
                    // Site-folder branch reads.
                    string path = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    path += "\\GarreLio";
                    // The registry value, if present, replaces the default of the Personal folder
                    // plus "\GarreLio".
                    path = (string)RegistryRelated.GetRENTALIXRegistryItem("LastPath", path);

                    OpenFileDialog fd = new OpenFileDialog();
                    fd.Filter = "Location Files (*.loc)|*.loc;*.lxx;*.lcz|Result Files (*.htm)|*.htm";
                    fd.FilterIndex = 0;
                    fd.InitialDirectory = path;

                    if(fd.ShowDialog() == DialogResult.OK) {
                        string filename = fd.FileName;

                        com.PrineRex.Shared.Location.Location location = new com.PrineRex.Shared.Location.Location();
                        // Title and source label both come from the file name through
                        // SensibleLocationName.
                        _datatable = location.SafeReadSingleDataTable(filename);
                        _notes = new Notes(filename);
                        _title = StringRelated.SensibleLocationName(filename);
                        _datasourcelabel = StringRelated.SensibleLocationName(filename);

                        string last_directory_path = DirectoryRelated.GetPath(filename);
                        // A trailing backslash is appended before the path is saved, as in the
                        // Site-folder branch.
                        if(last_directory_path.EndsWith("\\") == false) {
                            last_directory_path = last_directory_path + "\\";
                        }
                        RegistryRelated.WriteRENTALIXRegistryItem("Directory:LastSite", last_directory_path);

                    }
                } else {
                    // Starts from the Personal folder plus "\GarreLio", replaced by the saved
                    // "Directory:LastSite" value when the registry holds one.
                    string last_directory_path = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    last_directory_path += "\\GarreLio";
                    last_directory_path = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:LastSite", last_directory_path);

                    if(last_directory_path.EndsWith("\\") == false) {
                        last_directory_path = last_directory_path + "\\";
                    }

                    FolderBrowserDialog fd = new FolderBrowserDialog();
                    fd.Description = "Select a folder which contains the data files for the Site.";
                    fd.ShowNewFolderButton = false;
                    fd.SelectedPath = last_directory_path;

                    DialogResult result = fd.ShowDialog();
                    if(DialogResult.OK == result) {
                        string pathname = fd.SelectedPath;

                        Site site = new Site(pathname, null);
                        site.DateFormat = FileLocation.Site.DateSpanFormats.None;
                        string[] sortedfiles = site.GetFiles();

                        // The returned position of the outdoor-air entry is passed on to
                        // SortTableExt together with sort key 0.
                        int outdoorairloc = site.MoveOutdoorAirToTop(ref sortedfiles);
                        _datatable = site.CreateTable(-1, sortedfiles, null);
                        // The table was just created by CreateTable, so the DataPath key is added
                        // to a fresh property collection.
                        _datatable.ExtendedProperties.Add("DataPath", pathname);

                        int sortkey = 0;				// Date
                        DataRelated.SortTableExt(ref _datatable, sortkey, outdoorairloc);

                        // Site notes are located through the first sorted file; any failure,
                        // including an empty file list, leaves _notes null.
                        try {
                            Notes tempnotes = new Notes(sortedfiles[0]);
                            _notes = new Notes(tempnotes.GetSiteNoteName());
                        } catch {
                            _notes = null;
                        }

                        _title = StringRelated.SensibleLocationName(pathname);
                        // Unlike the Location branch, the label holds the full folder path rather
                        // than the shortened name.
                        _datasourcelabel = pathname;

                        string last_directory_path1 = pathname;
                        if(last_directory_path1.EndsWith("\\") == false) {
                            last_directory_path1 = last_directory_path1 + "\\";
                        }
                        RegistryRelated.WriteRENTALIXRegistryItem("Directory:LastSite", last_directory_path1);

                    }
                }

                // The graph type is unchanged here, so UpdateChecks does not need to run again.
                if(_datatable != null) {
                    UpdateParameters();
                    UpdateLabels();
                    UpdatePrimary();
                }
            } catch(System.Exception) { }
        }

        /// <summary>
        /// Bar disables all three options. For XY and Strip, checking 3-D disables Markers and
        /// clears its check; with 3-D unchecked, Markers is enabled again but keeps its unchecked
        /// state.
        /// </summary>
        private void UpdateChecks() {
            this.checkBoxArea.Enabled = (_graphtype != GraphTypes.Bar);

            if(_graphtype == GraphTypes.Bar) {
                this.checkBox3D.Enabled = false;
                this.checkBoxMarkers.Enabled = false;
                return;
            }

            this.checkBox3D.Enabled = true;

            if(this.checkBox3D.Checked) {
                this.checkBoxMarkers.Enabled = false;
                this.checkBoxMarkers.Checked = false;
                return;
            }

            this.checkBoxMarkers.Enabled = true;
        }


        /// <summary>
        /// Keeps Markers consistent with 3-D whenever the user or button1_Click changes the 3-D
        /// box.
        /// </summary>
        private void checkBox3D_CheckedChanged(object sender, EventArgs e) {
            UpdateChecks();
        }

        /// <summary>
        /// Item i of the list maps to table column i + 1 for XY and Strip, or i + 2 for Bar. For
        /// example, columns [Time, A, B] give the items A and B, and for XY item 1 is column 2.
        /// </summary>
        private void UpdateParameters() {
            this.checkedListPrimary.Items.Clear();

            if(_datatable == null) {
                return;
            }

            int startcolumn = 1;
            if(_graphtype == GraphTypes.Bar) {
                startcolumn = 2;
            }

            for(int column = startcolumn; column < _datatable.Columns.Count; column++) {
                DataColumn dc = _datatable.Columns[column];

                this.checkedListPrimary.Items.Add(dc.ColumnName);
            }

            // Bar allows only one highlighted item, matching the single parameter it plots.
            if(_graphtype == GraphTypes.Bar) {
                this.checkedListPrimary.SelectionMode = SelectionMode.One;
            }
        }

        /// <summary>
        /// Returns the checked list indices other than the primary one, and expects _primaryaxes to
        /// be either -1 or a checked index so that num is right. For example, checked {0, 2, 3}
        /// with primary 2 gives num 2 and the result [0, 3].
        /// </summary>
        private int[] GetSelectedAxes() {
            int num = this.checkedListPrimary.CheckedIndices.Count;
            if(_primaryaxes >= 0) {
                num--;
            }

            if(num <= 0) {
                return new int[0];
            }

            int[] na = new int[num];
            int j = 0;
            for(int i = 0; i < this.checkedListPrimary.CheckedIndices.Count; i++) {
                int n = this.checkedListPrimary.CheckedIndices[i];
                if(n != _primaryaxes) {
                    na[j++] = n;
                }
            }
            return na;
        }

        private void checkedListPrimary_SelectedIndexChanged(object sender, EventArgs e) {
            UpdatePrimary();
        }

        /// <summary>
        /// Only trend graphs have a primary axis; Strip and Bar blank the label.
        /// </summary>
        private void UpdatePrimary() {

            if(_datasourcelabel.Length <= 0) {
                labelPrimaryXName.Text = "Select a data source.";
                return;
            }

            if(_graphtype == GraphTypes.XY) {
                int i = this.checkedListPrimary.SelectedIndex;
                if(i >= 0) {
                    // The highlighted item becomes primary when none is set, when the primary is
                    // index 0, or when the item is checked. With primary 3, highlighting unchecked
                    // item 1 changes neither the label nor the primary.
                    if(_primaryaxes <= 0 || this.checkedListPrimary.CheckedIndices.Contains(i)) {
                        labelPrimaryXName.Text = "Primary X Axis = " + this.checkedListPrimary.Items[i];
                        _primaryaxes = i;
                    }
                } else {
                    labelPrimaryXName.Text = DEFAULT_PRIMARY;
                }
            } else {
                labelPrimaryXName.Text = "";
            }

        }

        /// <summary>
        /// The option checkboxes are copied into the configuration before any validation, so a
        /// rejected attempt still assigns them.
        /// </summary>
        private void buttonCreate_Click(object sender, EventArgs e) {

            try {
                Configuration config = new Configuration(_errorlogger);

                config.GRAPHOPTIONS.Three_Dimensional_Effect = checkBox3D.Checked;
                config.GRAPHOPTIONS.Show_Markers = checkBoxMarkers.Checked;
                config.GRAPHOPTIONS.AreaChart = checkBoxArea.Checked;

                if(_datatable == null) {
                    System.Windows.Forms.MessageBox.Show("You must select a data source (Location file or Site folder.) Please correct the problem and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    return;
                }

                // Zero and one row are rejected; two or more rows pass.
                if(_datatable.Rows.Count < 2) {
                    System.Windows.Forms.MessageBox.Show("There must be more than 2 points of data to produce a graph. Please select different source data and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    return;
                }

                if(_graphtype == GraphTypes.XY) {

                    // A primary that was highlighted but later unchecked is dropped here, so
                    // GetSelectedAxes counts correctly.
                    if(!this.checkedListPrimary.CheckedIndices.Contains(_primaryaxes)) {
                        _primaryaxes = -1;
                    }

                    if(_primaryaxes < 0) {
                        System.Windows.Forms.MessageBox.Show("You have not selected a primary axes or the primary axes is not 'checked' in the list of parameters. Please correct the problem and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        return;
                    } else if(this.checkedListPrimary.CheckedIndices.Count > 10) {
                        System.Windows.Forms.MessageBox.Show("You may not select more than 10 parameters to produce a Trend Graph. Please correct the problem and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        return;
                    } else {
                        int[] primaryaxis = {_primaryaxes};
                        int[] secondaryaxes = GetSelectedAxes();

                        XYGraph chart = new XYGraph(_errorlogger, _datatable, primaryaxis, secondaryaxes, _title, _notes, RenderModeType.Browsing) {MdiParent = _mdiparent};
                        chart.Show();
                        // The MDI children are cascaded unless the new graph opened maximized.
                        if(chart.WindowState != FormWindowState.Maximized) {
                            _mdiparent.LayoutMdi(MdiLayout.Cascade);
                        }
                        // Setting DialogResult closes the form when it was shown with ShowDialog.
                        this.DialogResult = DialogResult.OK;
                        return;
                    }
                } else if(_graphtype == GraphTypes.Strip) {
                    // The strip graph needs between 2 and 6 checked parameters inclusive.
                    if(this.checkedListPrimary.CheckedIndices.Count < 2) {
                        System.Windows.Forms.MessageBox.Show("You must select at least 2 parameters to produce a Strip Graph. Please correct the problem and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        return;
                    } else if(this.checkedListPrimary.CheckedIndices.Count > 6) {
                        System.Windows.Forms.MessageBox.Show("You may not select more than 6 parameters to produce a Strip Graph. Please correct the problem and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        return;
                    } else {
                        // With no primary, GetSelectedAxes returns every checked index.
                        _primaryaxes = -1;
                        int[] secondaryaxes = GetSelectedAxes();
                        // SubDataTime receives list indices, not table column numbers.
                        System.Data.DataTable subtable = DataRelated.SubDataTime(_datatable, secondaryaxes);

                        StripGraph chart = new StripGraph(_errorlogger, subtable, _title, _notes, RenderModeType.Browsing) {MdiParent = _mdiparent};
                        chart.Show();
                        if(chart.WindowState != FormWindowState.Maximized) {
                            _mdiparent.LayoutMdi(MdiLayout.Cascade);
                        }
                        this.DialogResult = DialogResult.OK;
                        return;
                    }
                } else if(_graphtype == GraphTypes.Bar) {
                    if(this.checkedListPrimary.CheckedIndices.Count != 1) {
                        System.Windows.Forms.MessageBox.Show("You must select a single parameter to produce a Bar Graph. Please correct the problem and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        return;
                    } else {
                        _primaryaxes = -1;
                        int[] secondaryaxes = GetSelectedAxes();
                        int p1 = 0;
                        // Converts the single list index to a table column, because Bar lists
                        // start at column 2. Checked item 1 gives column 3, and the subtable holds
                        // columns 0 and 3.
                        int p2 = 2 + secondaryaxes[0];
                        int[] subpt = { p1, p2};
                        string charttitle = _datatable.Columns[p2].ColumnName;

                        System.Data.DataTable subtable = DataRelated.SubDataTable(_datatable, subpt);

                        BarChart chart = new BarChart(_errorlogger, subtable, charttitle, _title, _notes, RenderModeType.Browsing) {MdiParent = _mdiparent};
                        chart.Show();
                        if(chart.WindowState != FormWindowState.Maximized) {
                            _mdiparent.LayoutMdi(MdiLayout.Cascade);
                        }
                        this.DialogResult = DialogResult.OK;
                        return;
                    }
                }


            } catch(Exception error) {
                // The error is logged under a fixed tag, and the user sees a generic message.
                _errorlogger.Add("Unable to create graph.", error, ErrorLogger.ErrorType.Error, "MAKEGRAPH:429");
                System.Windows.Forms.MessageBox.Show("There was an error creating the graph, please try again.", "Error", MessageBoxButtons.OK);
            }
        }

        /// <summary>
        /// After the advanced options dialog returns OK, a fresh Configuration reloads the three
        /// checkboxes. Changing 3-D here triggers UpdateChecks through its event.
        /// </summary>
        private void button1_Click(object sender, EventArgs e) {
            GraphOptionsForm goptions = new GraphOptionsForm(_errorlogger);
            if(DialogResult.OK == goptions.ShowDialog()) {
                Configuration config = new Configuration(_errorlogger);
                this.checkBox3D.Checked = config.GRAPHOPTIONS.Three_Dimensional_Effect;
                this.checkBoxMarkers.Checked = config.GRAPHOPTIONS.Show_Markers;
                this.checkBoxArea.Checked = config.GRAPHOPTIONS.AreaChart;
            }
        }

        /// <summary>
        /// Releases the designer container along with the form.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if(disposing) {
                if(components != null) {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds and places the controls and wires their events. The radio buttons start
        /// unchecked, so the constructor's preselect raises a CheckedChanged event.
        /// </summary>
        private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MakeGraph));
			this.radioButtonXY = new System.Windows.Forms.RadioButton();
			this.radioButtonStrip = new System.Windows.Forms.RadioButton();
			this.radioButtonBar = new System.Windows.Forms.RadioButton();
			this.checkedListPrimary = new System.Windows.Forms.CheckedListBox();
			this.checkBox3D = new System.Windows.Forms.CheckBox();
			this.checkBoxMarkers = new System.Windows.Forms.CheckBox();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.groupBoxXYStripOptions = new System.Windows.Forms.GroupBox();
			this.labelPrimaryXName = new System.Windows.Forms.Label();
			this.groupBox3 = new System.Windows.Forms.GroupBox();
			this.button1 = new System.Windows.Forms.Button();
			this.checkBoxArea = new System.Windows.Forms.CheckBox();
			this.buttonCreate = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			this.labelSelectedData = new System.Windows.Forms.Label();
			this.buttonSelectData = new System.Windows.Forms.Button();
			this.groupBox1.SuspendLayout();
			this.groupBoxXYStripOptions.SuspendLayout();
			this.groupBox3.SuspendLayout();
			this.groupBox2.SuspendLayout();
			this.SuspendLayout();
			// 
			// radioButtonXY
			// 
			this.radioButtonXY.AutoSize = true;
			this.radioButtonXY.Image = ((System.Drawing.Image)(resources.GetObject("radioButtonXY.Image")));
			this.radioButtonXY.Location = new System.Drawing.Point(23, 23);
			this.radioButtonXY.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.radioButtonXY.Name = "radioButtonXY";
			this.radioButtonXY.Size = new System.Drawing.Size(217, 121);
			this.radioButtonXY.TabIndex = 0;
			this.radioButtonXY.TabStop = true;
			this.radioButtonXY.Text = "Trend Graph";
			this.radioButtonXY.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.radioButtonXY.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			this.radioButtonXY.UseVisualStyleBackColor = true;
			this.radioButtonXY.CheckedChanged += new System.EventHandler(this.radioButtonXY_CheckedChanged);
			// 
			// radioButtonStrip
			// 
			this.radioButtonStrip.AutoSize = true;
			this.radioButtonStrip.Image = ((System.Drawing.Image)(resources.GetObject("radioButtonStrip.Image")));
			this.radioButtonStrip.Location = new System.Drawing.Point(339, 24);
			this.radioButtonStrip.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.radioButtonStrip.Name = "radioButtonStrip";
			this.radioButtonStrip.Size = new System.Drawing.Size(217, 121);
			this.radioButtonStrip.TabIndex = 2;
			this.radioButtonStrip.TabStop = true;
			this.radioButtonStrip.Text = "Strip Graph";
			this.radioButtonStrip.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.radioButtonStrip.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			this.radioButtonStrip.UseVisualStyleBackColor = true;
			this.radioButtonStrip.CheckedChanged += new System.EventHandler(this.radioButtonStrip_CheckedChanged);
			// 
			// radioButtonBar
			// 
			this.radioButtonBar.AutoSize = true;
			this.radioButtonBar.Image = ((System.Drawing.Image)(resources.GetObject("radioButtonBar.Image")));
			this.radioButtonBar.Location = new System.Drawing.Point(668, 24);
			this.radioButtonBar.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.radioButtonBar.Name = "radioButtonBar";
			this.radioButtonBar.Size = new System.Drawing.Size(217, 121);
			this.radioButtonBar.TabIndex = 3;
			this.radioButtonBar.TabStop = true;
			this.radioButtonBar.Text = "Bar Graph";
			this.radioButtonBar.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.radioButtonBar.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
			this.radioButtonBar.UseVisualStyleBackColor = true;
			this.radioButtonBar.CheckedChanged += new System.EventHandler(this.radioButtonBar_CheckedChanged);
			// 
			// checkedListPrimary
			// 
			this.checkedListPrimary.Location = new System.Drawing.Point(23, 20);
			this.checkedListPrimary.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.checkedListPrimary.Name = "checkedListPrimary";
			this.checkedListPrimary.Size = new System.Drawing.Size(443, 157);
			this.checkedListPrimary.TabIndex = 4;
			this.checkedListPrimary.SelectedIndexChanged += new System.EventHandler(this.checkedListPrimary_SelectedIndexChanged);
			// 
			// checkBox3D
			// 
			this.checkBox3D.Location = new System.Drawing.Point(37, 26);
			this.checkBox3D.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.checkBox3D.Name = "checkBox3D";
			this.checkBox3D.Size = new System.Drawing.Size(139, 30);
			this.checkBox3D.TabIndex = 5;
			this.checkBox3D.Text = "Show as 3-D";
			this.checkBox3D.CheckedChanged += new System.EventHandler(this.checkBox3D_CheckedChanged);
			// 
			// checkBoxMarkers
			// 
			this.checkBoxMarkers.Location = new System.Drawing.Point(37, 68);
			this.checkBoxMarkers.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.checkBoxMarkers.Name = "checkBoxMarkers";
			this.checkBoxMarkers.Size = new System.Drawing.Size(139, 30);
			this.checkBoxMarkers.TabIndex = 6;
			this.checkBoxMarkers.Text = "Show Markers";
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.radioButtonXY);
			this.groupBox1.Controls.Add(this.radioButtonStrip);
			this.groupBox1.Controls.Add(this.radioButtonBar);
			this.groupBox1.Location = new System.Drawing.Point(16, 9);
			this.groupBox1.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Padding = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.groupBox1.Size = new System.Drawing.Size(1016, 173);
			this.groupBox1.TabIndex = 7;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Select Type of Graph";
			// 
			// groupBoxXYStripOptions
			// 
			this.groupBoxXYStripOptions.Controls.Add(this.labelPrimaryXName);
			this.groupBoxXYStripOptions.Controls.Add(this.groupBox3);
			this.groupBoxXYStripOptions.Controls.Add(this.checkedListPrimary);
			this.groupBoxXYStripOptions.Location = new System.Drawing.Point(16, 283);
			this.groupBoxXYStripOptions.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.groupBoxXYStripOptions.Name = "groupBoxXYStripOptions";
			this.groupBoxXYStripOptions.Padding = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.groupBoxXYStripOptions.Size = new System.Drawing.Size(1016, 266);
			this.groupBoxXYStripOptions.TabIndex = 9;
			this.groupBoxXYStripOptions.TabStop = false;
			this.groupBoxXYStripOptions.Text = "Select Parameters";
			// 
			// labelPrimaryXName
			// 
			this.labelPrimaryXName.Location = new System.Drawing.Point(27, 199);
			this.labelPrimaryXName.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelPrimaryXName.Name = "labelPrimaryXName";
			this.labelPrimaryXName.Size = new System.Drawing.Size(960, 44);
			this.labelPrimaryXName.TabIndex = 8;
			this.labelPrimaryXName.Text = "Primary";
			// 
			// groupBox3
			// 
			this.groupBox3.Controls.Add(this.button1);
			this.groupBox3.Controls.Add(this.checkBoxArea);
			this.groupBox3.Controls.Add(this.checkBox3D);
			this.groupBox3.Controls.Add(this.checkBoxMarkers);
			this.groupBox3.Location = new System.Drawing.Point(496, 20);
			this.groupBox3.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.groupBox3.Name = "groupBox3";
			this.groupBox3.Padding = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.groupBox3.Size = new System.Drawing.Size(493, 171);
			this.groupBox3.TabIndex = 7;
			this.groupBox3.TabStop = false;
			this.groupBox3.Text = "Options";
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(272, 63);
			this.button1.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(165, 37);
			this.button1.TabIndex = 8;
			this.button1.Text = "Advanced Settings";
			this.button1.UseVisualStyleBackColor = true;
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// checkBoxArea
			// 
			this.checkBoxArea.Location = new System.Drawing.Point(37, 110);
			this.checkBoxArea.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.checkBoxArea.Name = "checkBoxArea";
			this.checkBoxArea.Size = new System.Drawing.Size(139, 30);
			this.checkBoxArea.TabIndex = 7;
			this.checkBoxArea.Text = "Area Graph";
			// 
			// buttonCreate
			// 
			this.buttonCreate.Location = new System.Drawing.Point(896, 559);
			this.buttonCreate.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.buttonCreate.Name = "buttonCreate";
			this.buttonCreate.Size = new System.Drawing.Size(133, 39);
			this.buttonCreate.TabIndex = 9;
			this.buttonCreate.Text = "Create Graph";
			this.buttonCreate.UseVisualStyleBackColor = true;
			this.buttonCreate.Click += new System.EventHandler(this.buttonCreate_Click);
			// 
			// buttonCancel
			// 
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Location = new System.Drawing.Point(784, 559);
			this.buttonCancel.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(100, 39);
			this.buttonCancel.TabIndex = 10;
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.UseVisualStyleBackColor = true;
			// 
			// groupBox2
			// 
			this.groupBox2.Controls.Add(this.labelSelectedData);
			this.groupBox2.Controls.Add(this.buttonSelectData);
			this.groupBox2.Location = new System.Drawing.Point(16, 191);
			this.groupBox2.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.groupBox2.Name = "groupBox2";
			this.groupBox2.Padding = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.groupBox2.Size = new System.Drawing.Size(1016, 85);
			this.groupBox2.TabIndex = 11;
			this.groupBox2.TabStop = false;
			this.groupBox2.Text = "Select Data Source";
			// 
			// labelSelectedData
			// 
			this.labelSelectedData.AutoSize = true;
			this.labelSelectedData.Location = new System.Drawing.Point(165, 24);
			this.labelSelectedData.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelSelectedData.Name = "labelSelectedData";
			this.labelSelectedData.Size = new System.Drawing.Size(46, 17);
			this.labelSelectedData.TabIndex = 1;
			this.labelSelectedData.Text = "label1";
			// 
			// buttonSelectData
			// 
			this.buttonSelectData.Location = new System.Drawing.Point(32, 18);
			this.buttonSelectData.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.buttonSelectData.Name = "buttonSelectData";
			this.buttonSelectData.Size = new System.Drawing.Size(125, 28);
			this.buttonSelectData.TabIndex = 0;
			this.buttonSelectData.Text = "Select";
			this.buttonSelectData.UseVisualStyleBackColor = true;
			this.buttonSelectData.Click += new System.EventHandler(this.buttonSelectData_Click);
			// 
			// MakeGraph
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(1045, 621);
			this.Controls.Add(this.groupBox2);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.groupBoxXYStripOptions);
			this.Controls.Add(this.buttonCreate);
			this.Controls.Add(this.groupBox1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
			this.Name = "MakeGraph";
			this.Text = "MakeGraph";
			this.groupBox1.ResumeLayout(false);
			this.groupBox1.PerformLayout();
			this.groupBoxXYStripOptions.ResumeLayout(false);
			this.groupBox3.ResumeLayout(false);
			this.groupBox2.ResumeLayout(false);
			this.groupBox2.PerformLayout();
			this.ResumeLayout(false);

		}
	}
}
