/*
 * Shows one wizard step where the user fills in values for the text variables found in a report.
 * The constructor scans the report and fills a two-column grid with one row per variable name and
 * value, leaving out a fixed set of known tokens. If any row is shown, editing starts in the first
 * value cell. Otherwise a timer sets the dialog result to Yes without user input. Next writes
 * every grid row back through AddOld, saves and returns Yes; the Cancel button returns Cancel.
 */
namespace com.PrineRex.Reports {
    #region Using
    using com.PrineRex.Utilities;
    using System.Windows.Forms;
    #endregion

    public class ReportWiz_TextSubstitutions : System.Windows.Forms.Form {
        #region Class Data Members
        private System.Windows.Forms.Button buttonExpert;
        private System.Windows.Forms.Button buttonNext;
        private C1.Win.C1FlexGrid.C1FlexGrid _grid;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label labelInstructions;
        private System.Windows.Forms.Timer timerClose;
        private ReportFile _report;
        #endregion

        #region Construtors
        public ReportWiz_TextSubstitutions(ReportFile report) {
            _report = report;
            _report.ScanSubstitutions();

            InitializeComponent();
            FormsRelated.StandardFormSettings(this);
            // Names in this list get no grid row, so Next never passes them to AddOld.
            string[] knownTokens = {"STAFFBIOS","AUTHOR","INVESTIGATOR","COMPANY","COMPANYADDRESS","COMPANYPHONE",
            "COMPANYMISSION","COMPANYBACKGROUND","COMPANYCONTACT","COMPANYLOGOPATH","CLIENTNAME","SITENAME",
            "SITEADDRESS","SITEINFO","REPORTTITLE","COVERPAGE","DATETIME","FOOTER","HEADER", "STAFFXML"};

            string[] list = _report.TextSubstitutions.GetList();
            // dataList[i] is read with the same index as list[i], so the two arrays are used as
            // parallel name and value lists.
            string[] dataList = _report.TextSubstitutions.GetDataList();
            // Next free grid row; row 0 is the header, so j ends as 1 plus the number of shown
            // variables. For example, list {AUTHOR, FOO} gives one row and j = 2.
            int j = 1;

            // Add header row.
            this._grid.Rows.Add();
            _grid.Cols[0][0] = "Variable Name";
            _grid.Cols[1][0] = "Value";
            // Makes the header row fixed so it is not edited, and the save loop in
            // buttonNext_Click starts after it at row 1.
            _grid.Rows.Fixed = 1;

            for (int i = 0; i < list.Length; i++) {
                string s = list[i];

                // Do not display known tokens
                bool show = true;
                for ( int k = 0; k < knownTokens.Length && show; k++ ) {
                    if ( s.CompareTo(knownTokens[k]) == 0 ) show = false;
                }

                if (show) {
                    _grid.Rows.Add();
                    _grid.Cols[0][j] = list[i];
                    _grid.Cols[1][j] = dataList[i];
                    j++;
                }
            }
            _grid.Cols[1].TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter;
            // j > 1 means at least one variable row was added.
            if (j > 1) {
                string text = "The following variable text blocks were found in your report. ";
                text += "The gray column on the left shows the name of the variable used in the report template. ";
                text += "Enter the value of the variable by clicking in the right hand column, use TAB to move to the next variable.";

                labelInstructions.Text = text;
                _grid.Cols[0].Width = 150;

                // Select First Editable Cell.
                _grid.Select(1, 1);
                // Hooked after the first selection so each cell entered later opens its editor at
                // once; with Tab set to move down, Tab walks the value column.
                _grid.EnterCell += new System.EventHandler(this._grid_EnterCell);
            }
            else {
                labelInstructions.Text = "There are no text substitutions in your report. Press NEXT";
                // Moves past this step when there is nothing to enter.
                timerClose.Enabled = true;
            }
        }
        #endregion

        #region Dispose
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing ) {
            if( disposing ) {
                if(components != null) {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }
        #endregion

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ReportWiz_TextSubstitutions));
            this.buttonExpert = new System.Windows.Forms.Button();
            this.buttonNext = new System.Windows.Forms.Button();
            this._grid = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.labelInstructions = new System.Windows.Forms.Label();
            this.timerClose = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this._grid)).BeginInit();
            this.SuspendLayout();
            // 
            // buttonExpert
            // 
            this.buttonExpert.Location = new System.Drawing.Point(433, 355);
            this.buttonExpert.Name = "buttonExpert";
            this.buttonExpert.Size = new System.Drawing.Size(82, 50);
            this.buttonExpert.TabIndex = 4;
            this.buttonExpert.Text = "Cancel";
            this.buttonExpert.Click += new System.EventHandler(this.buttonExpert_Click);
            // 
            // buttonNext
            // 
            this.buttonNext.Location = new System.Drawing.Point(534, 355);
            this.buttonNext.Name = "buttonNext";
            this.buttonNext.Size = new System.Drawing.Size(119, 50);
            this.buttonNext.TabIndex = 3;
            this.buttonNext.Text = "Next >>";
            this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
            // 
            // _grid
            // 
            this._grid.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this._grid.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
            this._grid.ColumnInfo = "2,1,0,0,0,85,Columns:";
            this._grid.ExtendLastCol = true;
            this._grid.KeyActionTab = C1.Win.C1FlexGrid.KeyActionEnum.MoveDown;
            this._grid.Location = new System.Drawing.Point(14, 74);
            this._grid.Name = "_grid";
            this._grid.Rows.Count = 0;
            this._grid.Rows.DefaultSize = 17;
            this._grid.Rows.Fixed = 0;
            this._grid.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell;
            this._grid.ShowSortPosition = C1.Win.C1FlexGrid.ShowSortPositionEnum.None;
            this._grid.Size = new System.Drawing.Size(639, 268);
            this._grid.StyleInfo = resources.GetString("_grid.StyleInfo");
            this._grid.TabIndex = 5;
            // 
            // labelInstructions
            // 
            this.labelInstructions.Location = new System.Drawing.Point(14, 14);
            this.labelInstructions.Name = "labelInstructions";
            this.labelInstructions.Size = new System.Drawing.Size(648, 55);
            this.labelInstructions.TabIndex = 6;
            this.labelInstructions.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // timerClose
            // 
            this.timerClose.Tick += new System.EventHandler(this.timerClose_Tick);
            // 
            // ReportWiz_TextSubstitutions
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(673, 424);
            this.ControlBox = false;
            this.Controls.Add(this.labelInstructions);
            this.Controls.Add(this._grid);
            this.Controls.Add(this.buttonExpert);
            this.Controls.Add(this.buttonNext);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "ReportWiz_TextSubstitutions";
            this.Text = "Text Substitutions";
            ((System.ComponentModel.ISupportInitialize)(this._grid)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        private void buttonNext_Click(object sender, System.EventArgs e) {
            // Row 0 is the header, so only variable rows are written back, each as a name and
            // value pair.
            for (int i = 1; i < _grid.Rows.Count; i++) {
                string a = _grid.Cols[0][i].ToString();
                string b = _grid.Cols[1][i].ToString();

                _report.TextSubstitutions.AddOld(a,b);
            }
            _grid.AutoSizeCols();
            _report.TextSubstitutions.Save();
            this.DialogResult = DialogResult.Yes;
        }

        private void buttonExpert_Click(object sender, System.EventArgs e) {
            // This button is labelled Cancel, so it sets the Cancel result.
            this.DialogResult = DialogResult.Cancel;
        }

        private void timerClose_Tick(object sender, System.EventArgs e) {
            // Stops the timer first so it sets the result only once.
            timerClose.Enabled = false;
            this.DialogResult = DialogResult.Yes;
        }

        private void _grid_EnterCell(object sender, System.EventArgs e) {
            _grid.StartEditing();
        }
    }
}
