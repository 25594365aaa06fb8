Namespace V1.Forms.Controls

Partial Class FlatForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents TitleBarLabel1 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.TitleBarLabel
    Friend WithEvents PanelTitle As System.Windows.Forms.Panel

    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le concepteur.
        InitializeComponent()

    End Sub

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FlatForm))
        Me.PanelTitle = New System.Windows.Forms.Panel()
        Me.TitleBarLabel1 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.TitleBarLabel()
        Me.PanelTitle.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelTitle
        '
        Me.PanelTitle.Controls.Add(Me.TitleBarLabel1)
        Me.PanelTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTitle.Location = New System.Drawing.Point(0, 0)
        Me.PanelTitle.Name = "PanelTitle"
        Me.PanelTitle.Size = New System.Drawing.Size(515, 33)
        Me.PanelTitle.TabIndex = 0
        '
        'TitleBarLabel1
        '
        Me.TitleBarLabel1.AutoSize = True
        Me.TitleBarLabel1.BackColor = System.Drawing.Color.Transparent
        Me.TitleBarLabel1.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleBarLabel1.ForeColor = System.Drawing.Color.White
        Me.TitleBarLabel1.Location = New System.Drawing.Point(12, 8)
        Me.TitleBarLabel1.Name = "TitleBarLabel1"
        Me.TitleBarLabel1.Size = New System.Drawing.Size(85, 16)
        Me.TitleBarLabel1.TabIndex = 0
        Me.TitleBarLabel1.Text = "MEDIAplus"
        '
        'FlatForm
        '
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(67, Byte), Integer), CType(CType(74, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(515, 130)
        Me.Controls.Add(Me.PanelTitle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FlatForm"
        Me.PanelTitle.ResumeLayout(False)
        Me.PanelTitle.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class

End Namespace
