Namespace Downloader
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownloadBrower
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ButtonDownload = New System.Windows.Forms.Button()
        Me.WebBrowserEx1 = New Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Downloader.WebBrowserEx()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.ButtonDownload)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 395)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(624, 47)
        Me.Panel1.TabIndex = 0
        '
        'ButtonDownload
        '
        Me.ButtonDownload.Location = New System.Drawing.Point(307, 12)
        Me.ButtonDownload.Name = "ButtonDownload"
        Me.ButtonDownload.Size = New System.Drawing.Size(75, 23)
        Me.ButtonDownload.TabIndex = 0
        Me.ButtonDownload.Text = "Download"
        Me.ButtonDownload.UseVisualStyleBackColor = True
        '
        'WebBrowserEx1
        '
        Me.WebBrowserEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowserEx1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowserEx1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowserEx1.Name = "WebBrowserEx1"
        Me.WebBrowserEx1.Size = New System.Drawing.Size(624, 395)
        Me.WebBrowserEx1.TabIndex = 1
        '
        'DownloadBrower
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 442)
        Me.Controls.Add(Me.WebBrowserEx1)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "DownloadBrower"
        Me.Text = "DownloadBrower"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ButtonDownload As System.Windows.Forms.Button
    Friend WithEvents WebBrowserEx1 As Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Downloader.WebBrowserEx
End Class
End Namespace
