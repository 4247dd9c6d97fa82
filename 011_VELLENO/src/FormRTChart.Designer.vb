<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormRTChart
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormRTChart))
        Me.ButtonSettings = New System.Windows.Forms.Button()
        Me.ButtonSave = New System.Windows.Forms.Button()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.TimerGetData = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonLoad = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ButtonClear = New System.Windows.Forms.Button()
        Me.zg = New ZedGraph.ZedGraphControl()
        Me.ButtonViewAll = New System.Windows.Forms.Button()
        Me.PictureBoxHelp = New System.Windows.Forms.PictureBox()
        Me.PictureBoxStartStop = New System.Windows.Forms.PictureBox()
        Me.ButtonLogData = New System.Windows.Forms.Button()
        Me.SaveFileDialogLog = New System.Windows.Forms.SaveFileDialog()
        CType(Me.PictureBoxHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxStartStop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonSettings
        '
        Me.ButtonSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonSettings.Location = New System.Drawing.Point(965, 696)
        Me.ButtonSettings.Name = "ButtonSettings"
        Me.ButtonSettings.Size = New System.Drawing.Size(75, 42)
        Me.ButtonSettings.TabIndex = 1
        Me.ButtonSettings.Text = "Graph Settings"
        Me.ButtonSettings.UseVisualStyleBackColor = True
        '
        'ButtonSave
        '
        Me.ButtonSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonSave.Location = New System.Drawing.Point(753, 696)
        Me.ButtonSave.Name = "ButtonSave"
        Me.ButtonSave.Size = New System.Drawing.Size(75, 42)
        Me.ButtonSave.TabIndex = 5
        Me.ButtonSave.Text = "Save" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Data"
        Me.ButtonSave.UseVisualStyleBackColor = True
        '
        'ButtonClose
        '
        Me.ButtonClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonClose.Location = New System.Drawing.Point(1071, 696)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(75, 42)
        Me.ButtonClose.TabIndex = 2
        Me.ButtonClose.Text = "Close"
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'TimerGetData
        '
        Me.TimerGetData.Interval = 1000
        '
        'ButtonLoad
        '
        Me.ButtonLoad.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonLoad.Location = New System.Drawing.Point(859, 696)
        Me.ButtonLoad.Name = "ButtonLoad"
        Me.ButtonLoad.Size = New System.Drawing.Size(75, 42)
        Me.ButtonLoad.TabIndex = 0
        Me.ButtonLoad.Text = "Load" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Data"
        Me.ButtonLoad.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'ButtonClear
        '
        Me.ButtonClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonClear.Location = New System.Drawing.Point(647, 696)
        Me.ButtonClear.Name = "ButtonClear"
        Me.ButtonClear.Size = New System.Drawing.Size(75, 42)
        Me.ButtonClear.TabIndex = 4
        Me.ButtonClear.Text = "Clear" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Data"
        Me.ButtonClear.UseVisualStyleBackColor = True
        '
        'zg
        '
        Me.zg.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.zg.BackColor = System.Drawing.SystemColors.Window
        Me.zg.Location = New System.Drawing.Point(0, 0)
        Me.zg.Name = "zg"
        Me.zg.ScrollGrace = 0R
        Me.zg.ScrollMaxX = 0R
        Me.zg.ScrollMaxY = 0R
        Me.zg.ScrollMaxY2 = 0R
        Me.zg.ScrollMinX = 0R
        Me.zg.ScrollMinY = 0R
        Me.zg.ScrollMinY2 = 0R
        Me.zg.Size = New System.Drawing.Size(1244, 668)
        Me.zg.TabIndex = 6
        Me.zg.TabStop = False
        '
        'ButtonViewAll
        '
        Me.ButtonViewAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonViewAll.Location = New System.Drawing.Point(541, 696)
        Me.ButtonViewAll.Name = "ButtonViewAll"
        Me.ButtonViewAll.Size = New System.Drawing.Size(75, 42)
        Me.ButtonViewAll.TabIndex = 3
        Me.ButtonViewAll.Text = "View All" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Data"
        Me.ButtonViewAll.UseVisualStyleBackColor = True
        '
        'PictureBoxHelp
        '
        Me.PictureBoxHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBoxHelp.Image = Global.VELLENO.My.Resources.Resources.Question
        Me.PictureBoxHelp.Location = New System.Drawing.Point(1183, 700)
        Me.PictureBoxHelp.Name = "PictureBoxHelp"
        Me.PictureBoxHelp.Size = New System.Drawing.Size(32, 32)
        Me.PictureBoxHelp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBoxHelp.TabIndex = 7
        Me.PictureBoxHelp.TabStop = False
        '
        'PictureBoxStartStop
        '
        Me.PictureBoxStartStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PictureBoxStartStop.Image = CType(resources.GetObject("PictureBoxStartStop.Image"), System.Drawing.Image)
        Me.PictureBoxStartStop.Location = New System.Drawing.Point(32, 687)
        Me.PictureBoxStartStop.Name = "PictureBoxStartStop"
        Me.PictureBoxStartStop.Size = New System.Drawing.Size(62, 62)
        Me.PictureBoxStartStop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBoxStartStop.TabIndex = 3
        Me.PictureBoxStartStop.TabStop = False
        Me.PictureBoxStartStop.Tag = "Start"
        '
        'ButtonLogData
        '
        Me.ButtonLogData.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonLogData.Location = New System.Drawing.Point(439, 696)
        Me.ButtonLogData.Name = "ButtonLogData"
        Me.ButtonLogData.Size = New System.Drawing.Size(75, 42)
        Me.ButtonLogData.TabIndex = 8
        Me.ButtonLogData.Text = "Log Data"
        Me.ButtonLogData.UseVisualStyleBackColor = True
        '
        'FormRTChart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1244, 761)
        Me.Controls.Add(Me.ButtonLogData)
        Me.Controls.Add(Me.PictureBoxHelp)
        Me.Controls.Add(Me.ButtonViewAll)
        Me.Controls.Add(Me.zg)
        Me.Controls.Add(Me.ButtonClear)
        Me.Controls.Add(Me.PictureBoxStartStop)
        Me.Controls.Add(Me.ButtonClose)
        Me.Controls.Add(Me.ButtonLoad)
        Me.Controls.Add(Me.ButtonSave)
        Me.Controls.Add(Me.ButtonSettings)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(800, 400)
        Me.Name = "FormRTChart"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Real-Time Graph"
        CType(Me.PictureBoxHelp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxStartStop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonSettings As System.Windows.Forms.Button
    Friend WithEvents ButtonSave As System.Windows.Forms.Button
    Friend WithEvents ButtonClose As System.Windows.Forms.Button
    Friend WithEvents TimerGetData As System.Windows.Forms.Timer
    Friend WithEvents PictureBoxStartStop As System.Windows.Forms.PictureBox
    Friend WithEvents ButtonLoad As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ButtonClear As System.Windows.Forms.Button
    Friend WithEvents zg As ZedGraph.ZedGraphControl
    Friend WithEvents ButtonViewAll As System.Windows.Forms.Button
    Friend WithEvents PictureBoxHelp As System.Windows.Forms.PictureBox
    Friend WithEvents ButtonLogData As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialogLog As System.Windows.Forms.SaveFileDialog
End Class
