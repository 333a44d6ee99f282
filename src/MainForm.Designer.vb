<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.SelectVersionButton = New System.Windows.Forms.Button()
        Me.SelectedVersionLabel = New System.Windows.Forms.Label()
        Me.LaunchButton = New System.Windows.Forms.Button()
        Me.ProgressLabel = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SelectVersionButton
        '
        Me.SelectVersionButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SelectVersionButton.BackColor = System.Drawing.Color.Transparent
        Me.SelectVersionButton.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SelectVersionButton.FlatAppearance.BorderSize = 0
        Me.SelectVersionButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.SelectVersionButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.SelectVersionButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SelectVersionButton.ForeColor = System.Drawing.Color.Transparent
        Me.SelectVersionButton.Location = New System.Drawing.Point(35, 23)
        Me.SelectVersionButton.Name = "SelectVersionButton"
        Me.SelectVersionButton.Size = New System.Drawing.Size(303, 58)
        Me.SelectVersionButton.TabIndex = 0
        Me.SelectVersionButton.UseVisualStyleBackColor = False
        '
        'SelectedVersionLabel
        '
        Me.SelectedVersionLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SelectedVersionLabel.AutoSize = True
        Me.SelectedVersionLabel.BackColor = System.Drawing.Color.Transparent
        Me.SelectedVersionLabel.Font = New System.Drawing.Font("Bahnschrift", 14.25!)
        Me.SelectedVersionLabel.ForeColor = System.Drawing.Color.White
        Me.SelectedVersionLabel.Location = New System.Drawing.Point(4, 217)
        Me.SelectedVersionLabel.Name = "SelectedVersionLabel"
        Me.SelectedVersionLabel.Size = New System.Drawing.Size(205, 23)
        Me.SelectedVersionLabel.TabIndex = 1
        Me.SelectedVersionLabel.Text = "Selected version: None"
        '
        'LaunchButton
        '
        Me.LaunchButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LaunchButton.BackColor = System.Drawing.Color.Transparent
        Me.LaunchButton.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.LaunchButton.FlatAppearance.BorderSize = 0
        Me.LaunchButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.LaunchButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.LaunchButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.LaunchButton.ForeColor = System.Drawing.Color.Transparent
        Me.LaunchButton.Location = New System.Drawing.Point(31, 96)
        Me.LaunchButton.Name = "LaunchButton"
        Me.LaunchButton.Size = New System.Drawing.Size(307, 56)
        Me.LaunchButton.TabIndex = 2
        Me.LaunchButton.UseVisualStyleBackColor = False
        '
        'ProgressLabel
        '
        Me.ProgressLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ProgressLabel.AutoSize = True
        Me.ProgressLabel.BackColor = System.Drawing.Color.Transparent
        Me.ProgressLabel.Font = New System.Drawing.Font("Bahnschrift", 14.25!)
        Me.ProgressLabel.ForeColor = System.Drawing.Color.White
        Me.ProgressLabel.Location = New System.Drawing.Point(4, 195)
        Me.ProgressLabel.Name = "ProgressLabel"
        Me.ProgressLabel.Size = New System.Drawing.Size(209, 23)
        Me.ProgressLabel.TabIndex = 3
        Me.ProgressLabel.Text = "Download Progress: 0%"
        Me.ProgressLabel.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.BackgroundImage = Global.FenvoVia.My.Resources.Resources.valvatro2satur
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox1.Location = New System.Drawing.Point(309, 185)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(50, 50)
        Me.PictureBox1.TabIndex = 4
        Me.PictureBox1.TabStop = False
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BackgroundImage = Global.FenvoVia.My.Resources.Resources.back_up
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(372, 249)
        Me.Controls.Add(Me.ProgressLabel)
        Me.Controls.Add(Me.LaunchButton)
        Me.Controls.Add(Me.SelectedVersionLabel)
        Me.Controls.Add(Me.SelectVersionButton)
        Me.Controls.Add(Me.PictureBox1)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(388, 288)
        Me.MinimumSize = New System.Drawing.Size(388, 288)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FenvoVia"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SelectVersionButton As Button
    Friend WithEvents SelectedVersionLabel As Label
    Friend WithEvents LaunchButton As Button
    Friend WithEvents ProgressLabel As Label
    Friend WithEvents PictureBox1 As PictureBox
End Class
