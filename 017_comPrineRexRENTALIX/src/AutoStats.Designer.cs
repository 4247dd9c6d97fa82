namespace com.PrineRex.RENTALIX
{
    partial class AutoStats
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.comboBoxStart = new System.Windows.Forms.ComboBox();
            this.comboBoxDuration = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.buttonGO = new System.Windows.Forms.Button();
            this.labelInstructions = new System.Windows.Forms.Label();
            this.labelTimeTranslation = new System.Windows.Forms.Label();
            this.comboBoxGraphs = new System.Windows.Forms.ComboBox();
            this.label3 = new System.Windows.Forms.Label();
            this.buttonSelect = new System.Windows.Forms.Button();
            this.labelSelected = new System.Windows.Forms.Label();
            this.radioButtonLastWeek = new System.Windows.Forms.RadioButton();
            this.radioButtonLast2Weeks = new System.Windows.Forms.RadioButton();
            this.label4 = new System.Windows.Forms.Label();
            this.radioButton3Weeks = new System.Windows.Forms.RadioButton();
            this.SuspendLayout();
            // 
            // comboBoxStart
            // 
            this.comboBoxStart.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxStart.FormattingEnabled = true;
            this.comboBoxStart.Location = new System.Drawing.Point(144, 186);
            this.comboBoxStart.Margin = new System.Windows.Forms.Padding(4);
            this.comboBoxStart.Name = "comboBoxStart";
            this.comboBoxStart.Size = new System.Drawing.Size(160, 24);
            this.comboBoxStart.TabIndex = 0;
            this.comboBoxStart.SelectedIndexChanged += new System.EventHandler(this.comboBoxStart_SelectedIndexChanged);
            // 
            // comboBoxDuration
            // 
            this.comboBoxDuration.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxDuration.FormattingEnabled = true;
            this.comboBoxDuration.Location = new System.Drawing.Point(405, 186);
            this.comboBoxDuration.Margin = new System.Windows.Forms.Padding(4);
            this.comboBoxDuration.Name = "comboBoxDuration";
            this.comboBoxDuration.Size = new System.Drawing.Size(160, 24);
            this.comboBoxDuration.TabIndex = 1;
            this.comboBoxDuration.SelectedIndexChanged += new System.EventHandler(this.comboBoxDuration_SelectedIndexChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(17, 187);
            this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(89, 17);
            this.label1.TabIndex = 2;
            this.label1.Text = "Time Range:";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(319, 187);
            this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(64, 17);
            this.label2.TabIndex = 3;
            this.label2.Text = "duration:";
            // 
            // buttonGO
            // 
            this.buttonGO.Location = new System.Drawing.Point(465, 312);
            this.buttonGO.Margin = new System.Windows.Forms.Padding(4);
            this.buttonGO.Name = "buttonGO";
            this.buttonGO.Size = new System.Drawing.Size(100, 60);
            this.buttonGO.TabIndex = 4;
            this.buttonGO.Text = "GO";
            this.buttonGO.UseVisualStyleBackColor = true;
            this.buttonGO.Click += new System.EventHandler(this.buttonGO_Click);
            // 
            // labelInstructions
            // 
            this.labelInstructions.Location = new System.Drawing.Point(17, 70);
            this.labelInstructions.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelInstructions.Name = "labelInstructions";
            this.labelInstructions.Size = new System.Drawing.Size(508, 101);
            this.labelInstructions.TabIndex = 5;
            this.labelInstructions.Text = "In Code";
            // 
            // labelTimeTranslation
            // 
            this.labelTimeTranslation.AutoSize = true;
            this.labelTimeTranslation.Location = new System.Drawing.Point(21, 227);
            this.labelTimeTranslation.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelTimeTranslation.Name = "labelTimeTranslation";
            this.labelTimeTranslation.Size = new System.Drawing.Size(42, 17);
            this.labelTimeTranslation.TabIndex = 6;
            this.labelTimeTranslation.Text = "Local";
            // 
            // comboBoxGraphs
            // 
            this.comboBoxGraphs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxGraphs.FormattingEnabled = true;
            this.comboBoxGraphs.Location = new System.Drawing.Point(189, 330);
            this.comboBoxGraphs.Margin = new System.Windows.Forms.Padding(4);
            this.comboBoxGraphs.Name = "comboBoxGraphs";
            this.comboBoxGraphs.Size = new System.Drawing.Size(223, 24);
            this.comboBoxGraphs.TabIndex = 7;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(21, 334);
            this.label3.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(152, 17);
            this.label3.TabIndex = 8;
            this.label3.Text = "Auto Generate Graphs";
            // 
            // buttonSelect
            // 
            this.buttonSelect.Location = new System.Drawing.Point(21, 12);
            this.buttonSelect.Margin = new System.Windows.Forms.Padding(4);
            this.buttonSelect.Name = "buttonSelect";
            this.buttonSelect.Size = new System.Drawing.Size(100, 43);
            this.buttonSelect.TabIndex = 9;
            this.buttonSelect.Text = "Select";
            this.buttonSelect.UseVisualStyleBackColor = true;
            this.buttonSelect.Click += new System.EventHandler(this.buttonSelect_Click);
            // 
            // labelSelected
            // 
            this.labelSelected.AutoSize = true;
            this.labelSelected.Location = new System.Drawing.Point(133, 23);
            this.labelSelected.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelSelected.Name = "labelSelected";
            this.labelSelected.Size = new System.Drawing.Size(89, 17);
            this.labelSelected.TabIndex = 10;
            this.labelSelected.Text = "Select File....";
            // 
            // radioButtonLastWeek
            // 
            this.radioButtonLastWeek.AutoSize = true;
            this.radioButtonLastWeek.Location = new System.Drawing.Point(144, 266);
            this.radioButtonLastWeek.Name = "radioButtonLastWeek";
            this.radioButtonLastWeek.Size = new System.Drawing.Size(96, 21);
            this.radioButtonLastWeek.TabIndex = 12;
            this.radioButtonLastWeek.TabStop = true;
            this.radioButtonLastWeek.Text = "Last Week";
            this.radioButtonLastWeek.UseVisualStyleBackColor = true;
            // 
            // radioButtonLast2Weeks
            // 
            this.radioButtonLast2Weeks.AutoSize = true;
            this.radioButtonLast2Weeks.Location = new System.Drawing.Point(258, 266);
            this.radioButtonLast2Weeks.Name = "radioButtonLast2Weeks";
            this.radioButtonLast2Weeks.Size = new System.Drawing.Size(115, 21);
            this.radioButtonLast2Weeks.TabIndex = 13;
            this.radioButtonLast2Weeks.TabStop = true;
            this.radioButtonLast2Weeks.Text = "Last 2 Weeks";
            this.radioButtonLast2Weeks.UseVisualStyleBackColor = true;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(21, 268);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(57, 17);
            this.label4.TabIndex = 14;
            this.label4.Text = "Limit to:";
            // 
            // radioButton3Weeks
            // 
            this.radioButton3Weeks.AutoSize = true;
            this.radioButton3Weeks.Location = new System.Drawing.Point(405, 266);
            this.radioButton3Weeks.Name = "radioButton3Weeks";
            this.radioButton3Weeks.Size = new System.Drawing.Size(115, 21);
            this.radioButton3Weeks.TabIndex = 15;
            this.radioButton3Weeks.TabStop = true;
            this.radioButton3Weeks.Text = "Last 3 Weeks";
            this.radioButton3Weeks.UseVisualStyleBackColor = true;
            // 
            // AutoStats
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(588, 431);
            this.Controls.Add(this.radioButton3Weeks);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.radioButtonLast2Weeks);
            this.Controls.Add(this.radioButtonLastWeek);
            this.Controls.Add(this.labelSelected);
            this.Controls.Add(this.buttonSelect);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.comboBoxGraphs);
            this.Controls.Add(this.labelTimeTranslation);
            this.Controls.Add(this.labelInstructions);
            this.Controls.Add(this.buttonGO);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.comboBoxDuration);
            this.Controls.Add(this.comboBoxStart);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AutoStats";
            this.Text = "Comparative Stats";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.ComboBox comboBoxStart;
        private System.Windows.Forms.ComboBox comboBoxDuration;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button buttonGO;
        private System.Windows.Forms.Label labelInstructions;
        private System.Windows.Forms.Label labelTimeTranslation;
        private System.Windows.Forms.ComboBox comboBoxGraphs;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Button buttonSelect;
        private System.Windows.Forms.Label labelSelected;
        private System.Windows.Forms.RadioButton radioButtonLastWeek;
        private System.Windows.Forms.RadioButton radioButtonLast2Weeks;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.RadioButton radioButton3Weeks;
    }
}
