Partial Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Members "
    Private components As System.ComponentModel.IContainer
    Private CancelButton As System.Windows.Forms.Button
    Private LogProperties As System.Windows.Forms.GroupBox
    Private HWValue As System.Windows.Forms.Label
    Private HWLabel As System.Windows.Forms.Label
    Private FWValue As System.Windows.Forms.Label
    Private FWLabel As System.Windows.Forms.Label
    Private LogValue As System.Windows.Forms.TextBox
    Private ReadLogButton As System.Windows.Forms.Button
    Private SaveLogButton As System.Windows.Forms.Button
    Private SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Private Log As System.Windows.Forms.GroupBox
    Private SetDateTimeButton As System.Windows.Forms.Button
    Private EraseLogButton As System.Windows.Forms.Button
    Private BarDownloadProgress As System.Windows.Forms.ProgressBar
    Private SnValue As System.Windows.Forms.Label
    Private SnLabel As System.Windows.Forms.Label
    Private FWVersionLabel As System.Windows.Forms.Label
    Private HWTypeLabel As System.Windows.Forms.Label
    Private OpenButton As System.Windows.Forms.Button
#End Region

#Region " Windows Form "
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private Sub InitializeComponent()
        Me.OpenButton = New System.Windows.Forms.Button
        Me.LogProperties = New System.Windows.Forms.GroupBox
        Me.SnValue = New System.Windows.Forms.Label
        Me.SnLabel = New System.Windows.Forms.Label
        Me.HWValue = New System.Windows.Forms.Label
        Me.HWLabel = New System.Windows.Forms.Label
        Me.FWValue = New System.Windows.Forms.Label
        Me.FWLabel = New System.Windows.Forms.Label
        Me.BarDownloadProgress = New System.Windows.Forms.ProgressBar
        Me.EraseLogButton = New System.Windows.Forms.Button
        Me.SaveLogButton = New System.Windows.Forms.Button
        Me.LogValue = New System.Windows.Forms.TextBox
        Me.ReadLogButton = New System.Windows.Forms.Button
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.Log = New System.Windows.Forms.GroupBox
        Me.SetDateTimeButton = New System.Windows.Forms.Button
        Me.FWVersionLabel = New System.Windows.Forms.Label
        Me.HWTypeLabel = New System.Windows.Forms.Label
        Me.CancelButton = New System.Windows.Forms.Button
        Me.LogProperties.SuspendLayout()
        Me.Log.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenButton
        '
        Me.OpenButton.Location = New System.Drawing.Point(6, 19)
        Me.OpenButton.Name = "OpenButton"
        Me.OpenButton.Size = New System.Drawing.Size(75, 23)
        Me.OpenButton.TabIndex = 1
        Me.OpenButton.Text = "Open"
        Me.OpenButton.UseVisualStyleBackColor = True
        AddHandler Me.OpenButton.Click, AddressOf Me.OpenButton_Click
        '
        'LogProperties
        '
        Me.LogProperties.Controls.Add(Me.SnValue)
        Me.LogProperties.Controls.Add(Me.SnLabel)
        Me.LogProperties.Controls.Add(Me.HWValue)
        Me.LogProperties.Controls.Add(Me.HWLabel)
        Me.LogProperties.Controls.Add(Me.FWValue)
        Me.LogProperties.Controls.Add(Me.FWLabel)
        Me.LogProperties.Controls.Add(Me.OpenButton)
        Me.LogProperties.Location = New System.Drawing.Point(12, 12)
        Me.LogProperties.Name = "LogProperties"
        Me.LogProperties.Size = New System.Drawing.Size(556, 53)
        Me.LogProperties.TabIndex = 2
        Me.LogProperties.TabStop = False
        Me.LogProperties.Text = "Log Properties"
        '
        'SnValue
        '
        Me.SnValue.AutoSize = True
        Me.SnValue.Location = New System.Drawing.Point(441, 24)
        Me.SnValue.Name = "SnValue"
        Me.SnValue.Size = New System.Drawing.Size(25, 13)
        Me.SnValue.TabIndex = 7
        Me.SnValue.Text = "sn_v"
        '
        'SnLabel
        '
        Me.SnLabel.AutoSize = True
        Me.SnLabel.Location = New System.Drawing.Point(373, 24)
        Me.SnLabel.Name = "SnLabel"
        Me.SnLabel.Size = New System.Drawing.Size(58, 13)
        Me.SnLabel.TabIndex = 6
        Me.SnLabel.Text = "Serial No.:"
        '
        'HWValue
        '
        Me.HWValue.AutoSize = True
        Me.HWValue.Location = New System.Drawing.Point(311, 24)
        Me.HWValue.Name = "HWValue"
        Me.HWValue.Size = New System.Drawing.Size(28, 13)
        Me.HWValue.TabIndex = 5
        Me.HWValue.Text = "fw_2"
        '
        'HWLabel
        '
        Me.HWLabel.AutoSize = True
        Me.HWLabel.Location = New System.Drawing.Point(243, 24)
        Me.HWLabel.Name = "HWLabel"
        Me.HWLabel.Size = New System.Drawing.Size(64, 13)
        Me.HWLabel.TabIndex = 4
        Me.HWLabel.Text = "HW:"
        '
        'FWValue
        '
        Me.FWValue.AutoSize = True
        Me.FWValue.Location = New System.Drawing.Point(169, 24)
        Me.FWValue.Name = "FWValue"
        Me.FWValue.Size = New System.Drawing.Size(28, 13)
        Me.FWValue.TabIndex = 3
        Me.FWValue.Text = "FW:"
        '
        'FWLabel
        '
        Me.FWLabel.AutoSize = True
        Me.FWLabel.Location = New System.Drawing.Point(101, 24)
        Me.FWLabel.Name = "FWLabel"
        Me.FWLabel.Size = New System.Drawing.Size(62, 13)
        Me.FWLabel.TabIndex = 2
        Me.FWLabel.Text = "FW:"
        '
        'BarDownloadProgress
        '
        Me.BarDownloadProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BarDownloadProgress.Location = New System.Drawing.Point(6, 326)
        Me.BarDownloadProgress.Name = "BarDownloadProgress"
        Me.BarDownloadProgress.Size = New System.Drawing.Size(543, 10)
        Me.BarDownloadProgress.Step = 1
        Me.BarDownloadProgress.TabIndex = 4
        '
        'EraseLogButton
        '
        Me.EraseLogButton.Location = New System.Drawing.Point(223, 24)
        Me.EraseLogButton.Name = "EraseLogButton"
        Me.EraseLogButton.Size = New System.Drawing.Size(101, 23)
        Me.EraseLogButton.TabIndex = 3
        Me.EraseLogButton.Text = "Erase Log"
        Me.EraseLogButton.UseVisualStyleBackColor = True
        AddHandler Me.EraseLogButton.Click, AddressOf Me.EraseLogButton_Click
        '
        'SaveLogButton
        '
        Me.SaveLogButton.Enabled = False
        Me.SaveLogButton.Location = New System.Drawing.Point(115, 24)
        Me.SaveLogButton.Name = "SaveLogButton"
        Me.SaveLogButton.Size = New System.Drawing.Size(101, 23)
        Me.SaveLogButton.TabIndex = 2
        Me.SaveLogButton.Text = "Save As"
        Me.SaveLogButton.UseVisualStyleBackColor = True
        AddHandler Me.SaveLogButton.Click, AddressOf Me.SaveLogButton_Click
        '
        'LogValue
        '
        Me.LogValue.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LogValue.Location = New System.Drawing.Point(8, 53)
        Me.LogValue.Multiline = True
        Me.LogValue.Name = "LogValue"
        Me.LogValue.ReadOnly = True
        Me.LogValue.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.LogValue.Size = New System.Drawing.Size(541, 267)
        Me.LogValue.TabIndex = 1
        '
        'ReadLogButton
        '
        Me.ReadLogButton.Location = New System.Drawing.Point(8, 24)
        Me.ReadLogButton.Name = "ReadLogButton"
        Me.ReadLogButton.Size = New System.Drawing.Size(101, 23)
        Me.ReadLogButton.TabIndex = 0
        Me.ReadLogButton.Text = "Read Log"
        AddHandler Me.ReadLogButton.Click, AddressOf Me.ReadLogButton_Click
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.DefaultExt = "txt"
        Me.SaveFileDialog1.Filter = "TXT Files |*.txt"
        Me.SaveFileDialog1.Title = "Saving File"
        '
        'Log
        '
        Me.Log.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Log.Controls.Add(Me.LogValue)
        Me.Log.Controls.Add(Me.SetDateTimeButton)
        Me.Log.Controls.Add(Me.BarDownloadProgress)
        Me.Log.Controls.Add(Me.EraseLogButton)
        Me.Log.Controls.Add(Me.ReadLogButton)
        Me.Log.Controls.Add(Me.SaveLogButton)
        Me.Log.Enabled = False
        Me.Log.Location = New System.Drawing.Point(12, 71)
        Me.Log.Name = "Log"
        Me.Log.Size = New System.Drawing.Size(556, 342)
        Me.Log.TabIndex = 5
        Me.Log.TabStop = False
        Me.Log.Text = "Log"
        '
        'SetDateTimeButton
        '
        Me.SetDateTimeButton.Location = New System.Drawing.Point(444, 19)
        Me.SetDateTimeButton.Name = "SetDateTimeButton"
        Me.SetDateTimeButton.Size = New System.Drawing.Size(101, 23)
        Me.SetDateTimeButton.TabIndex = 3
        Me.SetDateTimeButton.Text = "Set Date && Time"
        AddHandler Me.SetDateTimeButton.Click, AddressOf Me.SetDateTimeButton_Click
        '
        'FWVersionLabel
        '
        Me.FWVersionLabel.AutoSize = True
        Me.FWVersionLabel.Location = New System.Drawing.Point(28, 68)
        Me.FWVersionLabel.Name = "FWVersionLabel"
        Me.FWVersionLabel.Size = New System.Drawing.Size(72, 13)
        Me.FWVersionLabel.TabIndex = 1
        Me.FWVersionLabel.Text = "FW Version:"
        '
        'HWTypeLabel
        '
        Me.HWTypeLabel.AutoSize = True
        Me.HWTypeLabel.Location = New System.Drawing.Point(106, 68)
        Me.HWTypeLabel.Name = "HWTypeLabel"
        Me.HWTypeLabel.Size = New System.Drawing.Size(53, 13)
        Me.HWTypeLabel.TabIndex = 2
        Me.HWTypeLabel.Text = "HW Type"
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(20, 19)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 0
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(580, 425)
        Me.Controls.Add(Me.Log)
        Me.Controls.Add(Me.LogProperties)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Cooler Monitoring Unit Event Log"
        AddHandler Me.FormClosing, AddressOf Me.MainForm_FormClosing
        Me.LogProperties.ResumeLayout(False)
        Me.LogProperties.PerformLayout()
        Me.Log.ResumeLayout(False)
        Me.Log.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
