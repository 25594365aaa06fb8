Namespace V1.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WaitDialog67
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
        Me.components = New System.ComponentModel.Container
        Me.LabelTitle = New System.Windows.Forms.Label
        Me.ProgressBarLoad = New System.Windows.Forms.ProgressBar
        Me.LabelProgressInfo = New System.Windows.Forms.Label
        Me.TimerProgress = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'LabelTitle
        '
        Me.LabelTitle.AutoSize = True
        Me.LabelTitle.BackColor = System.Drawing.Color.Transparent
        Me.LabelTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTitle.ForeColor = System.Drawing.Color.White
        Me.LabelTitle.Location = New System.Drawing.Point(32, 2)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Size = New System.Drawing.Size(95, 17)
        Me.LabelTitle.TabIndex = 1
        Me.LabelTitle.Text = "Chargement"
        '
        'ProgressBarLoad
        '
        Me.ProgressBarLoad.Location = New System.Drawing.Point(6, 58)
        Me.ProgressBarLoad.MarqueeAnimationSpeed = 50
        Me.ProgressBarLoad.Name = "ProgressBarLoad"
        Me.ProgressBarLoad.Size = New System.Drawing.Size(180, 17)
        Me.ProgressBarLoad.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBarLoad.TabIndex = 2
        '
        'LabelProgressInfo
        '
        Me.LabelProgressInfo.AutoSize = True
        Me.LabelProgressInfo.BackColor = System.Drawing.Color.White
        Me.LabelProgressInfo.Location = New System.Drawing.Point(6, 32)
        Me.LabelProgressInfo.Name = "LabelProgressInfo"
        Me.LabelProgressInfo.Size = New System.Drawing.Size(92, 13)
        Me.LabelProgressInfo.TabIndex = 3
        Me.LabelProgressInfo.Text = "LabelProgressInfo"
        '
        'TimerProgress
        '
        Me.TimerProgress.Interval = 200
        '
        'WaitDialog67
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.V1.bg_small
        Me.ClientSize = New System.Drawing.Size(334, 80)
        Me.Controls.Add(Me.LabelProgressInfo)
        Me.Controls.Add(Me.ProgressBarLoad)
        Me.Controls.Add(Me.LabelTitle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "WaitDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WaitDialog"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelTitle As System.Windows.Forms.Label
    Friend WithEvents ProgressBarLoad As System.Windows.Forms.ProgressBar
    Friend WithEvents LabelProgressInfo As System.Windows.Forms.Label
    Friend WithEvents TimerProgress As System.Windows.Forms.Timer
End Class
End Namespace
