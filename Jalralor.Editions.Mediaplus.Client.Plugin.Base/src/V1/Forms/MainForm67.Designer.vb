Namespace V1.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm67
  Inherits System.Windows.Forms.Form

  'Form remplace la méthode Dispose pour nettoyer la liste des composants.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
        Me.pioToolTip.Dispose()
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
    Me.cmdQuit = New System.Windows.Forms.Button()
    Me.cmdHelp = New System.Windows.Forms.Button()
    Me.cmdNext = New System.Windows.Forms.Button()
    Me.cmdStartAgain = New System.Windows.Forms.Button()
    Me.cmdLesson = New System.Windows.Forms.Button()
    Me.lblTitle = New System.Windows.Forms.Label()
    Me.lblCorrectAUCount = New System.Windows.Forms.Label()
    Me.lblTotalAUCount = New System.Windows.Forms.Label()
    Me.cmdSolution = New System.Windows.Forms.Button()
    Me.WebResponse = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.QueryBrowser()
    Me.WebQuery = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.QueryBrowser()
    Me.usrTimeBar = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.ProgressBar()
    Me.lblReference = New System.Windows.Forms.Label()
    Me.cmdTest = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'cmdQuit
    '
    Me.cmdQuit.BackgroundImage = My.Resources.V1.quit_enabled
    Me.cmdQuit.FlatAppearance.BorderSize = 0
    Me.cmdQuit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.cmdQuit.Location = New System.Drawing.Point(265, 215)
    Me.cmdQuit.Name = "cmdQuit"
    Me.cmdQuit.Size = New System.Drawing.Size(27, 28)
    Me.cmdQuit.TabIndex = 0
    Me.cmdQuit.TabStop = False
    Me.cmdQuit.UseVisualStyleBackColor = True
    '
    'cmdHelp
    '
    Me.cmdHelp.BackgroundImage = My.Resources.V1.help_enabled
    Me.cmdHelp.FlatAppearance.BorderSize = 0
    Me.cmdHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.cmdHelp.Location = New System.Drawing.Point(298, 215)
    Me.cmdHelp.Name = "cmdHelp"
    Me.cmdHelp.Size = New System.Drawing.Size(27, 28)
    Me.cmdHelp.TabIndex = 2
    Me.cmdHelp.TabStop = False
    Me.cmdHelp.UseVisualStyleBackColor = True
    '
    'cmdNext
    '
    Me.cmdNext.BackgroundImage = My.Resources.V1.next_enabled
    Me.cmdNext.FlatAppearance.BorderSize = 0
    Me.cmdNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.cmdNext.Location = New System.Drawing.Point(132, 200)
    Me.cmdNext.Name = "cmdNext"
    Me.cmdNext.Size = New System.Drawing.Size(30, 26)
    Me.cmdNext.TabIndex = 3
    Me.cmdNext.TabStop = False
    Me.cmdNext.UseVisualStyleBackColor = True
    '
    'cmdStartAgain
    '
    Me.cmdStartAgain.BackgroundImage = My.Resources.V1.startagain_enabled
    Me.cmdStartAgain.FlatAppearance.BorderSize = 0
    Me.cmdStartAgain.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.cmdStartAgain.Location = New System.Drawing.Point(96, 200)
    Me.cmdStartAgain.Name = "cmdStartAgain"
    Me.cmdStartAgain.Size = New System.Drawing.Size(30, 26)
    Me.cmdStartAgain.TabIndex = 5
    Me.cmdStartAgain.TabStop = False
    Me.cmdStartAgain.UseVisualStyleBackColor = True
    '
    'cmdLesson
    '
    Me.cmdLesson.BackgroundImage = My.Resources.V1.lesson_enabled
    Me.cmdLesson.FlatAppearance.BorderSize = 0
    Me.cmdLesson.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.cmdLesson.Location = New System.Drawing.Point(60, 200)
    Me.cmdLesson.Name = "cmdLesson"
    Me.cmdLesson.Size = New System.Drawing.Size(30, 26)
    Me.cmdLesson.TabIndex = 6
    Me.cmdLesson.TabStop = False
    Me.cmdLesson.UseVisualStyleBackColor = True
    '
    'lblTitle
    '
    Me.lblTitle.AutoSize = True
    Me.lblTitle.BackColor = System.Drawing.Color.Transparent
    Me.lblTitle.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblTitle.ForeColor = System.Drawing.Color.White
    Me.lblTitle.Location = New System.Drawing.Point(36, 4)
    Me.lblTitle.Name = "lblTitle"
    Me.lblTitle.Size = New System.Drawing.Size(151, 15)
    Me.lblTitle.TabIndex = 7
    Me.lblTitle.Text = "Ouverture d'un document"
    '
    'lblCorrectAUCount
    '
    Me.lblCorrectAUCount.AutoSize = True
    Me.lblCorrectAUCount.BackColor = System.Drawing.Color.Transparent
    Me.lblCorrectAUCount.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblCorrectAUCount.Location = New System.Drawing.Point(208, 198)
    Me.lblCorrectAUCount.Name = "lblCorrectAUCount"
    Me.lblCorrectAUCount.Size = New System.Drawing.Size(112, 11)
    Me.lblCorrectAUCount.TabIndex = 8
    Me.lblCorrectAUCount.Text = "2 réponse(s) correcte(s)"
    '
    'lblTotalAUCount
    '
    Me.lblTotalAUCount.AutoSize = True
    Me.lblTotalAUCount.BackColor = System.Drawing.Color.Transparent
    Me.lblTotalAUCount.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblTotalAUCount.Location = New System.Drawing.Point(10, 205)
    Me.lblTotalAUCount.Name = "lblTotalAUCount"
    Me.lblTotalAUCount.Size = New System.Drawing.Size(38, 15)
    Me.lblTotalAUCount.TabIndex = 9
    Me.lblTotalAUCount.Text = "25/25"
    '
    'cmdSolution
    '
    Me.cmdSolution.BackgroundImage = My.Resources.V1.solution_enabled
    Me.cmdSolution.FlatAppearance.BorderSize = 0
    Me.cmdSolution.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.cmdSolution.Location = New System.Drawing.Point(60, 200)
    Me.cmdSolution.Name = "cmdSolution"
    Me.cmdSolution.Size = New System.Drawing.Size(30, 26)
    Me.cmdSolution.TabIndex = 10
    Me.cmdSolution.TabStop = False
    Me.cmdSolution.UseVisualStyleBackColor = True
    '
    'WebResponse
    '
    Me.WebResponse.AllowNavigation = False
    Me.WebResponse.AllowWebBrowserDrop = False
    Me.WebResponse.Location = New System.Drawing.Point(60, 246)
    Me.WebResponse.Margin = New System.Windows.Forms.Padding(0)
    Me.WebResponse.MinimumSize = New System.Drawing.Size(20, 20)
    Me.WebResponse.Name = "WebResponse"
    Me.WebResponse.Size = New System.Drawing.Size(265, 112)
    Me.WebResponse.TabIndex = 4
    '
    'WebQuery
    '
    Me.WebQuery.AllowNavigation = False
    Me.WebQuery.AllowWebBrowserDrop = False
    Me.WebQuery.Location = New System.Drawing.Point(9, 27)
    Me.WebQuery.Margin = New System.Windows.Forms.Padding(0)
    Me.WebQuery.MinimumSize = New System.Drawing.Size(20, 20)
    Me.WebQuery.Name = "WebQuery"
    Me.WebQuery.Size = New System.Drawing.Size(316, 170)
    Me.WebQuery.TabIndex = 1
    '
    'usrTimeBar
    '
    Me.usrTimeBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
    Me.usrTimeBar.Location = New System.Drawing.Point(174, 200)
    Me.usrTimeBar.Margin = New System.Windows.Forms.Padding(0)
    Me.usrTimeBar.MaximumSize = New System.Drawing.Size(16, 28)
    Me.usrTimeBar.Name = "usrTimeBar"
    Me.usrTimeBar.Size = New System.Drawing.Size(16, 28)
    Me.usrTimeBar.TabIndex = 11
    '
    'lblReference
    '
    Me.lblReference.AutoSize = True
    Me.lblReference.BackColor = System.Drawing.Color.Transparent
    Me.lblReference.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblReference.ForeColor = System.Drawing.Color.White
    Me.lblReference.Location = New System.Drawing.Point(10, 232)
    Me.lblReference.Name = "lblReference"
    Me.lblReference.Size = New System.Drawing.Size(48, 13)
    Me.lblReference.TabIndex = 12
    Me.lblReference.Text = "4141101"
    '
    'cmdTest
    '
    Me.cmdTest.BackgroundImage = My.Resources.V1.test_enabled
    Me.cmdTest.FlatAppearance.BorderSize = 0
    Me.cmdTest.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.cmdTest.Location = New System.Drawing.Point(132, 200)
    Me.cmdTest.Name = "cmdTest"
    Me.cmdTest.Size = New System.Drawing.Size(30, 26)
    Me.cmdTest.TabIndex = 13
    Me.cmdTest.TabStop = False
    Me.cmdTest.UseVisualStyleBackColor = True
    '
    'MainForm67
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackgroundImage = My.Resources.V1.bg_full
    Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
    Me.ClientSize = New System.Drawing.Size(334, 367)
    Me.Controls.Add(Me.cmdTest)
    Me.Controls.Add(Me.lblReference)
    Me.Controls.Add(Me.usrTimeBar)
    Me.Controls.Add(Me.cmdSolution)
    Me.Controls.Add(Me.lblTotalAUCount)
    Me.Controls.Add(Me.lblCorrectAUCount)
    Me.Controls.Add(Me.lblTitle)
    Me.Controls.Add(Me.cmdLesson)
    Me.Controls.Add(Me.cmdStartAgain)
    Me.Controls.Add(Me.WebResponse)
    Me.Controls.Add(Me.cmdNext)
    Me.Controls.Add(Me.cmdHelp)
    Me.Controls.Add(Me.WebQuery)
    Me.Controls.Add(Me.cmdQuit)
    Me.DoubleBuffered = True
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.Name = "MainForm67"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "ToolBar"
    Me.TopMost = True
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents cmdQuit As System.Windows.Forms.Button
  Public WithEvents WebQuery As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.QueryBrowser
  Friend WithEvents cmdHelp As System.Windows.Forms.Button
  Friend WithEvents cmdNext As System.Windows.Forms.Button
  Public WithEvents WebResponse As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.QueryBrowser
  Friend WithEvents cmdStartAgain As System.Windows.Forms.Button
  Friend WithEvents cmdLesson As System.Windows.Forms.Button
  Friend WithEvents lblTitle As System.Windows.Forms.Label
  Friend WithEvents lblCorrectAUCount As System.Windows.Forms.Label
  Friend WithEvents lblTotalAUCount As System.Windows.Forms.Label
  Friend WithEvents cmdSolution As System.Windows.Forms.Button
  Friend WithEvents usrTimeBar As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.ProgressBar
  Friend WithEvents lblReference As System.Windows.Forms.Label
  Friend WithEvents cmdTest As System.Windows.Forms.Button
End Class
End Namespace
