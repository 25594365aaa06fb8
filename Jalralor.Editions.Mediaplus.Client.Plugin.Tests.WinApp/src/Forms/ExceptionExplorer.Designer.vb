Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExceptionExplorer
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
        Me.tvwException = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'tvwException
        '
        Me.tvwException.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwException.ItemHeight = 20
        Me.tvwException.LabelEdit = True
        Me.tvwException.Location = New System.Drawing.Point(0, 0)
        Me.tvwException.Name = "tvwException"
        Me.tvwException.ShowNodeToolTips = True
        Me.tvwException.Size = New System.Drawing.Size(694, 623)
        Me.tvwException.TabIndex = 0
        '
        'ExceptionExplorer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(694, 623)
        Me.Controls.Add(Me.tvwException)
        Me.MaximizeBox = False
        Me.Name = "ExceptionExplorer"
        Me.Text = "Exception"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tvwException As System.Windows.Forms.TreeView
End Class
End Namespace
