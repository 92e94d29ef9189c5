<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.SentryListBox = New System.Windows.Forms.ListBox
        Me.SearchButton = New System.Windows.Forms.Button
        Me.ProgramButton = New System.Windows.Forms.Button
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.ProgressBar2 = New System.Windows.Forms.ProgressBar
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.ProgressUpdateTimer = New System.Timers.Timer
        Me.CancelProgrammingButton = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.FileNameBox = New System.Windows.Forms.TextBox
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.FileOpenBtn = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        CType(Me.ProgressUpdateTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SentryListBox
        '
        Me.SentryListBox.FormattingEnabled = True
        Me.SentryListBox.Location = New System.Drawing.Point(12, 78)
        Me.SentryListBox.Name = "SentryListBox"
        Me.SentryListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.SentryListBox.Size = New System.Drawing.Size(96, 121)
        Me.SentryListBox.TabIndex = 0
        '
        'SearchButton
        '
        Me.SearchButton.Location = New System.Drawing.Point(12, 49)
        Me.SearchButton.Name = "SearchButton"
        Me.SearchButton.Size = New System.Drawing.Size(96, 23)
        Me.SearchButton.TabIndex = 1
        Me.SearchButton.Text = "Find Sentries"
        Me.SearchButton.UseVisualStyleBackColor = True
        '
        'ProgramButton
        '
        Me.ProgramButton.Location = New System.Drawing.Point(114, 49)
        Me.ProgramButton.Name = "ProgramButton"
        Me.ProgramButton.Size = New System.Drawing.Size(121, 23)
        Me.ProgramButton.TabIndex = 2
        Me.ProgramButton.Text = "Program selected"
        Me.ProgramButton.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(5, 41)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(174, 23)
        Me.ProgressBar1.TabIndex = 3
        '
        'ProgressBar2
        '
        Me.ProgressBar2.Location = New System.Drawing.Point(5, 92)
        Me.ProgressBar2.Name = "ProgressBar2"
        Me.ProgressBar2.Size = New System.Drawing.Size(171, 23)
        Me.ProgressBar2.TabIndex = 5
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.ProgressBar2)
        Me.GroupBox1.Controls.Add(Me.ProgressBar1)
        Me.GroupBox1.Location = New System.Drawing.Point(114, 78)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(185, 121)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Progress"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 76)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Overall"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(22, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "     "
        '
        'ProgressUpdateTimer
        '
        Me.ProgressUpdateTimer.Interval = 1000
        Me.ProgressUpdateTimer.SynchronizingObject = Me
        '
        'CancelProgrammingButton
        '
        Me.CancelProgrammingButton.Enabled = False
        Me.CancelProgrammingButton.Location = New System.Drawing.Point(241, 49)
        Me.CancelProgrammingButton.Name = "CancelProgrammingButton"
        Me.CancelProgrammingButton.Size = New System.Drawing.Size(58, 23)
        Me.CancelProgrammingButton.TabIndex = 8
        Me.CancelProgrammingButton.Text = "Cancel"
        Me.CancelProgrammingButton.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(78, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Application file:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'FileNameBox
        '
        Me.FileNameBox.BackColor = System.Drawing.SystemColors.Window
        Me.FileNameBox.Location = New System.Drawing.Point(12, 23)
        Me.FileNameBox.Name = "FileNameBox"
        Me.FileNameBox.ReadOnly = True
        Me.FileNameBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FileNameBox.Size = New System.Drawing.Size(255, 20)
        Me.FileNameBox.TabIndex = 10
        Me.FileNameBox.WordWrap = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'FileOpenBtn
        '
        Me.FileOpenBtn.Location = New System.Drawing.Point(273, 23)
        Me.FileOpenBtn.Name = "FileOpenBtn"
        Me.FileOpenBtn.Size = New System.Drawing.Size(26, 20)
        Me.FileOpenBtn.TabIndex = 12
        Me.FileOpenBtn.Text = "..."
        Me.FileOpenBtn.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(308, 214)
        Me.Controls.Add(Me.FileOpenBtn)
        Me.Controls.Add(Me.FileNameBox)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.CancelProgrammingButton)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ProgramButton)
        Me.Controls.Add(Me.SearchButton)
        Me.Controls.Add(Me.SentryListBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "Form1"
        Me.Text = "Sentry Application Programmer"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.ProgressUpdateTimer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SentryListBox As System.Windows.Forms.ListBox
    Friend WithEvents SearchButton As System.Windows.Forms.Button
    Friend WithEvents ProgramButton As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBar2 As System.Windows.Forms.ProgressBar
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ProgressUpdateTimer As System.Timers.Timer
    Friend WithEvents CancelProgrammingButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents FileNameBox As System.Windows.Forms.TextBox
    Friend WithEvents FileOpenBtn As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog


End Class
