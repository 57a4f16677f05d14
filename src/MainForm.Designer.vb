<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.uiStatusMessageLabel = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.uiDownloadButton = New System.Windows.Forms.Button()
        Me.uiCancelButton = New System.Windows.Forms.Button()
        Me.uiWebBrowser = New System.Windows.Forms.WebBrowser()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.uiCheckForUpdatesTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.uiDownloadZeroLabel = New System.Windows.Forms.Label()
        Me.uiDownloadMaximumLabel = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.uiStatusMessageLabel)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(521, 76)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Status"
        '
        'uiStatusMessageLabel
        '
        Me.uiStatusMessageLabel.Location = New System.Drawing.Point(13, 21)
        Me.uiStatusMessageLabel.Name = "uiStatusMessageLabel"
        Me.uiStatusMessageLabel.Size = New System.Drawing.Size(489, 41)
        Me.uiStatusMessageLabel.TabIndex = 8
        Me.uiStatusMessageLabel.Text = "STATUS INFO"
        Me.uiStatusMessageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.uiDownloadButton)
        Me.GroupBox2.Controls.Add(Me.uiCancelButton)
        Me.GroupBox2.Controls.Add(Me.uiWebBrowser)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 94)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(521, 355)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Update Information"
        '
        'uiDownloadButton
        '
        Me.uiDownloadButton.Enabled = False
        Me.uiDownloadButton.Location = New System.Drawing.Point(387, 317)
        Me.uiDownloadButton.Name = "uiDownloadButton"
        Me.uiDownloadButton.Size = New System.Drawing.Size(120, 23)
        Me.uiDownloadButton.TabIndex = 6
        Me.uiDownloadButton.Text = "Download Update"
        Me.uiDownloadButton.UseVisualStyleBackColor = True
        '
        'uiCancelButton
        '
        Me.uiCancelButton.Enabled = False
        Me.uiCancelButton.Location = New System.Drawing.Point(259, 317)
        Me.uiCancelButton.Name = "uiCancelButton"
        Me.uiCancelButton.Size = New System.Drawing.Size(120, 23)
        Me.uiCancelButton.TabIndex = 5
        Me.uiCancelButton.Text = "Close"
        Me.uiCancelButton.UseVisualStyleBackColor = True
        '
        'uiWebBrowser
        '
        Me.uiWebBrowser.Location = New System.Drawing.Point(16, 19)
        Me.uiWebBrowser.MinimumSize = New System.Drawing.Size(20, 20)
        Me.uiWebBrowser.Name = "uiWebBrowser"
        Me.uiWebBrowser.Size = New System.Drawing.Size(491, 292)
        Me.uiWebBrowser.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.uiDownloadMaximumLabel)
        Me.GroupBox3.Controls.Add(Me.uiDownloadZeroLabel)
        Me.GroupBox3.Controls.Add(Me.ProgressBar1)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 455)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(521, 62)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Download Progress"
        '
        'uiCheckForUpdatesTimer
        '
        Me.uiCheckForUpdatesTimer.Interval = 2000
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(16, 19)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(491, 23)
        Me.ProgressBar1.TabIndex = 2
        '
        'uiDownloadZeroLabel
        '
        Me.uiDownloadZeroLabel.AutoSize = True
        Me.uiDownloadZeroLabel.Location = New System.Drawing.Point(16, 43)
        Me.uiDownloadZeroLabel.Name = "uiDownloadZeroLabel"
        Me.uiDownloadZeroLabel.Size = New System.Drawing.Size(13, 13)
        Me.uiDownloadZeroLabel.TabIndex = 3
        Me.uiDownloadZeroLabel.Text = "0"
        Me.uiDownloadZeroLabel.Visible = False
        '
        'uiDownloadMaximumLabel
        '
        Me.uiDownloadMaximumLabel.Location = New System.Drawing.Point(447, 43)
        Me.uiDownloadMaximumLabel.Name = "uiDownloadMaximumLabel"
        Me.uiDownloadMaximumLabel.Size = New System.Drawing.Size(55, 13)
        Me.uiDownloadMaximumLabel.TabIndex = 4
        Me.uiDownloadMaximumLabel.Text = "0"
        Me.uiDownloadMaximumLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.uiDownloadMaximumLabel.Visible = False
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(545, 529)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update Checker"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents uiWebBrowser As System.Windows.Forms.WebBrowser
    Friend WithEvents uiStatusMessageLabel As System.Windows.Forms.Label
    Friend WithEvents uiDownloadButton As System.Windows.Forms.Button
    Friend WithEvents uiCancelButton As System.Windows.Forms.Button
    Friend WithEvents uiCheckForUpdatesTimer As System.Windows.Forms.Timer
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents uiDownloadMaximumLabel As System.Windows.Forms.Label
    Friend WithEvents uiDownloadZeroLabel As System.Windows.Forms.Label
End Class
