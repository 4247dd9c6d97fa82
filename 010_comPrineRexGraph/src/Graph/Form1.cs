/*
 * Hosts a single ChartFX chart with the "Nature.Adventure" palette, set up in InitializeComponent;
 * the form does nothing beyond creating the chart and disposing its components.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Graph
{
    public class Form1 : Form
    {
        private System.ComponentModel.IContainer components = null;

        public Form1()
        {
            InitializeComponent();
        }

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
            this.chart1 = new ChartFX.WinForms.Chart();
            ((System.ComponentModel.ISupportInitialize)(this.chart1)).BeginInit();
            this.SuspendLayout();
            // 
            // chart1
            // 
            this.chart1.Location = new System.Drawing.Point(256, 101);
            this.chart1.Name = "chart1";
            this.chart1.Palette = "Nature.Adventure";
            this.chart1.Size = new System.Drawing.Size(375, 250);
            this.chart1.TabIndex = 0;
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(379, 322);
            this.Controls.Add(this.chart1);
            this.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.Name = "Form1";
            this.Text = "Form1";
            ((System.ComponentModel.ISupportInitialize)(this.chart1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        private ChartFX.WinForms.Chart chart1;
    }
}
