Partial Class ProgressWaitForm
    Inherits DevExpress.XtraWaitForm.WaitForm

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private progressPanel1 As DevExpress.XtraWaitForm.ProgressPanel
    Private tableLayoutPanel1 As TableLayoutPanel
    Private Sub InitializeComponent()
        progressPanel1 = New DevExpress.XtraWaitForm.ProgressPanel()
        tableLayoutPanel1 = New TableLayoutPanel()
        tableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' progressPanel1
        ' 
        progressPanel1.Appearance.BackColor = System.Drawing.Color.Transparent
        progressPanel1.Appearance.Options.UseBackColor = True
        progressPanel1.AppearanceCaption.Font = New System.Drawing.Font(StringTable.GetString(1600734848), 12.0F)
        progressPanel1.AppearanceCaption.Options.UseFont = True
        progressPanel1.AppearanceDescription.Font = New System.Drawing.Font(StringTable.GetString(1600734848), 8.25F)
        progressPanel1.AppearanceDescription.Options.UseFont = True
        progressPanel1.AppearanceDescription.Options.UseTextOptions = True
        progressPanel1.AppearanceDescription.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
        progressPanel1.AutoHeight = True
        progressPanel1.BarAnimationElementThickness = 2
        progressPanel1.Dock = DockStyle.Fill
        progressPanel1.ImageHorzOffset = 20
        progressPanel1.Location = New System.Drawing.Point(0, 16)
        progressPanel1.Margin = New Padding(0, 3, 0, 3)
        progressPanel1.Name = StringTable.GetString(1600734875)
        progressPanel1.Size = New System.Drawing.Size(290, 35)
        progressPanel1.TabIndex = 0
        progressPanel1.Text = StringTable.GetString(1600734875)
        ' 
        ' tableLayoutPanel1
        ' 
        tableLayoutPanel1.AutoSize = True
        tableLayoutPanel1.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        tableLayoutPanel1.ColumnCount = 1
        tableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        tableLayoutPanel1.Controls.Add(progressPanel1, 0, 0)
        tableLayoutPanel1.Dock = DockStyle.Fill
        tableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        tableLayoutPanel1.Name = StringTable.GetString(1600734896)
        tableLayoutPanel1.Padding = New Padding(0, 13, 0, 13)
        tableLayoutPanel1.RowCount = 1
        tableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        tableLayoutPanel1.Size = New System.Drawing.Size(290, 67)
        tableLayoutPanel1.TabIndex = 1
        ' 
        ' ProgressWaitForm
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(6.0F, 12.0F)
        AutoScaleMode = AutoScaleMode.Font
        AutoSize = True
        AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        ClientSize = New System.Drawing.Size(290, 67)
        Controls.Add(tableLayoutPanel1)
        DoubleBuffered = True
        Name = StringTable.GetString(1600735048)
        StartPosition = FormStartPosition.Manual
        Text = StringTable.GetString(1600735067)
        tableLayoutPanel1.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
