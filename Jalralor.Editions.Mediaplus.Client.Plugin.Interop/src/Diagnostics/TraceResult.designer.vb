Namespace Diagnostics
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TraceResult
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TraceResult))
        Me.tlpTrace = New System.Windows.Forms.TableLayoutPanel()
        Me.TraceBrowser = New Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser(Me.components)
        Me.cmdShow = New System.Windows.Forms.Button()
        Me.cmdClipboard = New System.Windows.Forms.Button()
        Me.tlpTrace.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlpTrace
        '
        Me.tlpTrace.ColumnCount = 3
        Me.tlpTrace.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpTrace.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
        Me.tlpTrace.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
        Me.tlpTrace.Controls.Add(Me.TraceBrowser, 0, 0)
        Me.tlpTrace.Controls.Add(Me.cmdShow, 2, 1)
        Me.tlpTrace.Controls.Add(Me.cmdClipboard, 1, 1)
        Me.tlpTrace.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpTrace.Location = New System.Drawing.Point(0, 0)
        Me.tlpTrace.Name = "tlpTrace"
        Me.tlpTrace.RowCount = 2
        Me.tlpTrace.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpTrace.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 55.0!))
        Me.tlpTrace.Size = New System.Drawing.Size(1073, 789)
        Me.tlpTrace.TabIndex = 0
        '
        'TraceBrowser
        '
        Me.TraceBrowser.AllowNavigation = False
        Me.TraceBrowser.AllowWebBrowserDrop = False
        Me.TraceBrowser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TraceBrowser.BodyInnerHtml = ""
        Me.TraceBrowser.CallstackText = "Callstack"
        Me.tlpTrace.SetColumnSpan(Me.TraceBrowser, 3)
        Me.TraceBrowser.DateTimeFormat = "{00:HH:mm:ss.fff}"
        Me.TraceBrowser.DingbatText = "+"
        Me.TraceBrowser.EmptyDocument = resources.GetString("TraceBrowser.EmptyDocument")
        Me.TraceBrowser.IsWebBrowserContextMenuEnabled = False
        Me.TraceBrowser.LineNumberFormat = "{0:00000}"
        Me.TraceBrowser.Location = New System.Drawing.Point(3, 3)
        Me.TraceBrowser.MessageTypeFormat = "{0}"
        Me.TraceBrowser.MinimumSize = New System.Drawing.Size(20, 20)
        Me.TraceBrowser.Name = "TraceBrowser"
        Me.TraceBrowser.Size = New System.Drawing.Size(1067, 728)
        Me.TraceBrowser.SourceFormat = "{0}"
        Me.TraceBrowser.StackContentsFormat = "{0}"
        Me.TraceBrowser.TabIndex = 0
        Me.TraceBrowser.ThreadIdFormat = "{0}"
        Me.TraceBrowser.WebBrowserShortcutsEnabled = False
        '
        'cmdShow
        '
        Me.cmdShow.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.cmdShow.Location = New System.Drawing.Point(940, 744)
        Me.cmdShow.Name = "cmdShow"
        Me.cmdShow.Size = New System.Drawing.Size(130, 35)
        Me.cmdShow.TabIndex = 1
        Me.cmdShow.Text = "Show Log"
        Me.cmdShow.UseVisualStyleBackColor = True
        '
        'cmdClipboard
        '
        Me.cmdClipboard.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.cmdClipboard.Location = New System.Drawing.Point(800, 744)
        Me.cmdClipboard.Name = "cmdClipboard"
        Me.cmdClipboard.Size = New System.Drawing.Size(130, 35)
        Me.cmdClipboard.TabIndex = 2
        Me.cmdClipboard.Text = "Copy to clipboard"
        Me.cmdClipboard.UseVisualStyleBackColor = True
        '
        'TraceResult
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1073, 789)
        Me.Controls.Add(Me.tlpTrace)
        Me.Name = "TraceResult"
        Me.Text = "TraceResult"
        Me.tlpTrace.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlpTrace As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TraceBrowser As Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser
    Friend WithEvents cmdShow As System.Windows.Forms.Button
    Friend WithEvents cmdClipboard As System.Windows.Forms.Button
End Class
End Namespace
