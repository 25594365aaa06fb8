Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtAuList = New System.Windows.Forms.TextBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtSerializedArgs = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.cboPackageFolder = New System.Windows.Forms.ComboBox
        Me.cboComponentFolder = New System.Windows.Forms.ComboBox
        Me.cmdStart = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.txtAuListMES = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtAuListComp = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(30, 83)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(535, 258)
        Me.TabControl1.TabIndex = 4
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.txtAuListComp)
        Me.TabPage1.Controls.Add(Me.txtAuListMES)
        Me.TabPage1.Controls.Add(Me.txtAuList)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(527, 232)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Manuel"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(6, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(486, 47)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Entrez les noms des points (ex: 103;108;109-113;120) séparés par des "";"" pour de" & _
            "s questions isolées ou séparées par un ""-"" pour des questions continues"
        '
        'txtAuList
        '
        Me.txtAuList.Location = New System.Drawing.Point(44, 89)
        Me.txtAuList.Name = "txtAuList"
        Me.txtAuList.Size = New System.Drawing.Size(448, 20)
        Me.txtAuList.TabIndex = 2
        Me.txtAuList.Text = "103-119"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.txtSerializedArgs)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(527, 232)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Automatique"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(3, 17)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(79, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "SerializedArgs :"
        '
        'txtSerializedArgs
        '
        Me.txtSerializedArgs.Location = New System.Drawing.Point(6, 33)
        Me.txtSerializedArgs.Multiline = True
        Me.txtSerializedArgs.Name = "txtSerializedArgs"
        Me.txtSerializedArgs.Size = New System.Drawing.Size(505, 188)
        Me.txtSerializedArgs.TabIndex = 0
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(17, 42)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(127, 13)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Sélection du composant :"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(27, 15)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(117, 13)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Sélection du package :"
        '
        'cboPackageFolder
        '
        Me.cboPackageFolder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPackageFolder.FormattingEnabled = True
        Me.cboPackageFolder.Items.AddRange(New Object() {"Excel 2007", "Word 2007"})
        Me.cboPackageFolder.Location = New System.Drawing.Point(156, 12)
        Me.cboPackageFolder.Name = "cboPackageFolder"
        Me.cboPackageFolder.Size = New System.Drawing.Size(274, 21)
        Me.cboPackageFolder.TabIndex = 1
        '
        'cboComponentFolder
        '
        Me.cboComponentFolder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboComponentFolder.FormattingEnabled = True
        Me.cboComponentFolder.Items.AddRange(New Object() {"Excel 2007", "Word 2007"})
        Me.cboComponentFolder.Location = New System.Drawing.Point(156, 39)
        Me.cboComponentFolder.Name = "cboComponentFolder"
        Me.cboComponentFolder.Size = New System.Drawing.Size(274, 21)
        Me.cboComponentFolder.TabIndex = 3
        '
        'cmdStart
        '
        Me.cmdStart.Location = New System.Drawing.Point(438, 347)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(123, 32)
        Me.cmdStart.TabIndex = 25
        Me.cmdStart.Text = "Start"
        Me.cmdStart.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(30, 347)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(123, 32)
        Me.Button1.TabIndex = 26
        Me.Button1.Text = "Résultats"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'txtAuListMES
        '
        Me.txtAuListMES.Location = New System.Drawing.Point(44, 137)
        Me.txtAuListMES.Name = "txtAuListMES"
        Me.txtAuListMES.Size = New System.Drawing.Size(448, 20)
        Me.txtAuListMES.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(44, 70)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Point intéractif"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(44, 120)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(128, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Mise en situation (001, ...)"
        '
        'txtAuListComp
        '
        Me.txtAuListComp.Location = New System.Drawing.Point(44, 190)
        Me.txtAuListComp.Name = "txtAuListComp"
        Me.txtAuListComp.Size = New System.Drawing.Size(448, 20)
        Me.txtAuListComp.TabIndex = 6
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(44, 173)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(172, 13)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "Animation complémentaire (001, ...)"
        '
        'Main
        '
        Me.AcceptButton = Me.cmdStart
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(599, 387)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cboPackageFolder)
        Me.Controls.Add(Me.cboComponentFolder)
        Me.Controls.Add(Me.TabControl1)
        Me.MaximizeBox = False
        Me.Name = "Main"
        Me.Text = "JALRALOR Client Tester"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtAuList As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents txtSerializedArgs As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cboPackageFolder As System.Windows.Forms.ComboBox
    Friend WithEvents cboComponentFolder As System.Windows.Forms.ComboBox
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents txtAuListMES As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtAuListComp As System.Windows.Forms.TextBox

End Class
End Namespace
