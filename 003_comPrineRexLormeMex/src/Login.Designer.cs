namespace com.PrineRex.LormeMex
{
    partial class Login
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Login));
            this.label1 = new System.Windows.Forms.Label();
            this.txtUser = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.btnLogin = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.cbKeepLoggedIn = new System.Windows.Forms.CheckBox();
            this.linkLabelAdvert = new System.Windows.Forms.LinkLabel();
            this.label3 = new System.Windows.Forms.Label();
            this.comboBoxRegions = new System.Windows.Forms.ComboBox();
            this.label4 = new System.Windows.Forms.Label();
            this.linkLabelQ = new System.Windows.Forms.LinkLabel();
            this.timerAdj = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(56, 37);
            this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(79, 17);
            this.label1.TabIndex = 0;
            this.label1.Text = "User Name";
            // 
            // txtUser
            // 
            this.txtUser.Location = new System.Drawing.Point(180, 33);
            this.txtUser.Margin = new System.Windows.Forms.Padding(4);
            this.txtUser.Name = "txtUser";
            this.txtUser.Size = new System.Drawing.Size(376, 22);
            this.txtUser.TabIndex = 1;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(56, 73);
            this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(69, 17);
            this.label2.TabIndex = 2;
            this.label2.Text = "Password";
            // 
            // txtPassword
            // 
            this.txtPassword.Location = new System.Drawing.Point(180, 69);
            this.txtPassword.Margin = new System.Windows.Forms.Padding(4);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(376, 22);
            this.txtPassword.TabIndex = 3;
            this.txtPassword.UseSystemPasswordChar = true;
            // 
            // btnLogin
            // 
            this.btnLogin.Location = new System.Drawing.Point(583, 38);
            this.btnLogin.Margin = new System.Windows.Forms.Padding(4);
            this.btnLogin.Name = "btnLogin";
            this.btnLogin.Size = new System.Drawing.Size(100, 50);
            this.btnLogin.TabIndex = 4;
            this.btnLogin.Text = "Login";
            this.btnLogin.UseVisualStyleBackColor = true;
            this.btnLogin.Click += new System.EventHandler(this.btnLogin_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(583, 96);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(100, 30);
            this.btnCancel.Text = "Cancel";
            this.btnCancel.Click += new System.EventHandler(this.Cancel_Click);
            // 
            // cbKeepLoggedIn
            // 
            this.cbKeepLoggedIn.AutoSize = true;
            this.cbKeepLoggedIn.Location = new System.Drawing.Point(180, 106);
            this.cbKeepLoggedIn.Margin = new System.Windows.Forms.Padding(4);
            this.cbKeepLoggedIn.Name = "cbKeepLoggedIn";
            this.cbKeepLoggedIn.Size = new System.Drawing.Size(148, 21);
            this.cbKeepLoggedIn.TabIndex = 6;
            this.cbKeepLoggedIn.Text = "Keep me logged in";
            this.cbKeepLoggedIn.UseVisualStyleBackColor = true;
            // 
            // linkLabelAdvert
            // 
            this.linkLabelAdvert.AutoSize = true;
            this.linkLabelAdvert.Location = new System.Drawing.Point(56, 289);
            this.linkLabelAdvert.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.linkLabelAdvert.Name = "linkLabelAdvert";
            this.linkLabelAdvert.Size = new System.Drawing.Size(300, 17);
            this.linkLabelAdvert.TabIndex = 7;
            this.linkLabelAdvert.TabStop = true;
            this.linkLabelAdvert.Text = "Click HERE to learn more about PrineRexLive ";
            this.linkLabelAdvert.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAdvert_LinkClicked);
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(60, 207);
            this.label3.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(600, 55);
            this.label3.TabIndex = 8;
            this.label3.Text = "PrineRexLive allows remote access to Wi-Fi Enabled PrineRex Data Loggers via the Internet. It is subscription-based and requires a log-in to access remote files.";
            // 
            // comboBoxRegions
            // 
            this.comboBoxRegions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxRegions.FormattingEnabled = true;
            this.comboBoxRegions.Location = new System.Drawing.Point(180, 151);
            this.comboBoxRegions.Name = "comboBoxRegions";
            this.comboBoxRegions.Size = new System.Drawing.Size(376, 24);
            this.comboBoxRegions.TabIndex = 9;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(56, 154);
            this.label4.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(57, 17);
            this.label4.TabIndex = 10;
            this.label4.Text = "Region:";
            // 
            // linkLabelQ
            // 
            this.linkLabelQ.AutoSize = true;
            this.linkLabelQ.Location = new System.Drawing.Point(580, 154);
            this.linkLabelQ.Name = "linkLabelQ";
            this.linkLabelQ.Size = new System.Drawing.Size(16, 17);
            this.linkLabelQ.TabIndex = 11;
            this.linkLabelQ.TabStop = true;
            this.linkLabelQ.Text = "?";
            this.linkLabelQ.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelQ_LinkClicked);
            // 
            // timerAdj
            // 
            this.timerAdj.Interval = 300;
            this.timerAdj.Tick += new System.EventHandler(this.timerAdj_Tick);
            // 
            // Login
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(753, 332);
            this.Controls.Add(this.linkLabelQ);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.comboBoxRegions);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.linkLabelAdvert);
            this.Controls.Add(this.cbKeepLoggedIn);
            this.Controls.Add(this.btnLogin);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.txtPassword);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.txtUser);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.CancelButton = this.btnCancel;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Login";
            this.Text = "PrineRexLive Login";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox txtUser;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtPassword;
        private System.Windows.Forms.Button btnLogin;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.CheckBox cbKeepLoggedIn;
        private System.Windows.Forms.LinkLabel linkLabelAdvert;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.ComboBox comboBoxRegions;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.LinkLabel linkLabelQ;
        private System.Windows.Forms.Timer timerAdj;
    }
}
