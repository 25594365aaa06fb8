Namespace V1.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.labelTitle = New System.Windows.Forms.Label()
        Me.WebQuery = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.QueryBrowser()
        Me.WebResponse = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.QueryBrowser()
        Me.labelNbQuestion = New System.Windows.Forms.Label()
        Me.labelCorrect = New System.Windows.Forms.Label()
        Me.labelRef = New System.Windows.Forms.Label()
        Me.progressTime = New System.Windows.Forms.ProgressBar()
        Me.btnLecon = New System.Windows.Forms.Button()
        Me.btnExercice = New System.Windows.Forms.Button()
        Me.btnValidate = New System.Windows.Forms.Button()
        Me.btnRestart = New System.Windows.Forms.Button()
        Me.btnSuivant = New System.Windows.Forms.Button()
        Me.btnRestartResponse = New System.Windows.Forms.Button()
        Me.btnSolution = New System.Windows.Forms.Button()
        Me.BtnQuitter = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'labelTitle
        '
        Me.labelTitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(67, Byte), Integer), CType(CType(74, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.labelTitle.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelTitle.ForeColor = System.Drawing.Color.White
        Me.labelTitle.Location = New System.Drawing.Point(0, 0)
        Me.labelTitle.Name = "labelTitle"
        Me.labelTitle.Size = New System.Drawing.Size(334, 24)
        Me.labelTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'WebQuery
        '
        Me.WebQuery.AllowNavigation = False
        Me.WebQuery.AllowWebBrowserDrop = False
        Me.WebQuery.Location = New System.Drawing.Point(9, 27)
        Me.WebQuery.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebQuery.Name = "WebQuery"
        Me.WebQuery.Size = New System.Drawing.Size(316, 150)
        '
        'WebResponse
        '
        Me.WebResponse.AllowNavigation = False
        Me.WebResponse.AllowWebBrowserDrop = False
        Me.WebResponse.Location = New System.Drawing.Point(9, 250)
        Me.WebResponse.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebResponse.Name = "WebResponse"
        Me.WebResponse.Size = New System.Drawing.Size(316, 108)
        '
        'labelNbQuestion
        '
        Me.labelNbQuestion.AutoSize = True
        Me.labelNbQuestion.Location = New System.Drawing.Point(9, 184)
        Me.labelNbQuestion.Name = "labelNbQuestion"
        '
        'labelCorrect
        '
        Me.labelCorrect.AutoSize = True
        Me.labelCorrect.Location = New System.Drawing.Point(120, 184)
        Me.labelCorrect.Name = "labelCorrect"
        '
        'labelRef
        '
        Me.labelRef.AutoSize = True
        Me.labelRef.Location = New System.Drawing.Point(9, 230)
        Me.labelRef.Name = "labelRef"
        '
        'progressTime
        '
        Me.progressTime.Location = New System.Drawing.Point(245, 184)
        Me.progressTime.Name = "progressTime"
        Me.progressTime.Size = New System.Drawing.Size(80, 12)
        '
        'btnLecon
        '
        Me.btnLecon.Location = New System.Drawing.Point(9, 202)
        Me.btnLecon.Name = "btnLecon"
        Me.btnLecon.Size = New System.Drawing.Size(75, 24)
        '
        'btnExercice
        '
        Me.btnExercice.Location = New System.Drawing.Point(90, 202)
        Me.btnExercice.Name = "btnExercice"
        Me.btnExercice.Size = New System.Drawing.Size(75, 24)
        '
        'btnValidate
        '
        Me.btnValidate.Location = New System.Drawing.Point(9, 202)
        Me.btnValidate.Name = "btnValidate"
        Me.btnValidate.Size = New System.Drawing.Size(75, 24)
        '
        'btnRestart
        '
        Me.btnRestart.Location = New System.Drawing.Point(90, 202)
        Me.btnRestart.Name = "btnRestart"
        Me.btnRestart.Size = New System.Drawing.Size(75, 24)
        '
        'btnSuivant
        '
        Me.btnSuivant.Location = New System.Drawing.Point(9, 364)
        Me.btnSuivant.Name = "btnSuivant"
        Me.btnSuivant.Size = New System.Drawing.Size(75, 24)
        '
        'btnRestartResponse
        '
        Me.btnRestartResponse.Location = New System.Drawing.Point(90, 364)
        Me.btnRestartResponse.Name = "btnRestartResponse"
        Me.btnRestartResponse.Size = New System.Drawing.Size(75, 24)
        '
        'btnSolution
        '
        Me.btnSolution.Location = New System.Drawing.Point(171, 364)
        Me.btnSolution.Name = "btnSolution"
        Me.btnSolution.Size = New System.Drawing.Size(75, 24)
        '
        'BtnQuitter
        '
        Me.BtnQuitter.Location = New System.Drawing.Point(250, 202)
        Me.BtnQuitter.Name = "BtnQuitter"
        Me.BtnQuitter.Size = New System.Drawing.Size(75, 24)
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(334, 396)
        Me.Controls.Add(Me.labelTitle)
        Me.Controls.Add(Me.WebQuery)
        Me.Controls.Add(Me.WebResponse)
        Me.Controls.Add(Me.labelNbQuestion)
        Me.Controls.Add(Me.labelCorrect)
        Me.Controls.Add(Me.labelRef)
        Me.Controls.Add(Me.progressTime)
        Me.Controls.Add(Me.btnLecon)
        Me.Controls.Add(Me.btnExercice)
        Me.Controls.Add(Me.btnValidate)
        Me.Controls.Add(Me.btnRestart)
        Me.Controls.Add(Me.btnSuivant)
        Me.Controls.Add(Me.btnRestartResponse)
        Me.Controls.Add(Me.btnSolution)
        Me.Controls.Add(Me.BtnQuitter)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "MainForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "MEDIAplus"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents labelTitle As System.Windows.Forms.Label
    Friend WithEvents WebQuery As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.QueryBrowser
    Friend WithEvents WebResponse As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls.QueryBrowser
    Friend WithEvents labelNbQuestion As System.Windows.Forms.Label
    Friend WithEvents labelCorrect As System.Windows.Forms.Label
    Friend WithEvents labelRef As System.Windows.Forms.Label
    Friend WithEvents progressTime As System.Windows.Forms.ProgressBar
    Friend WithEvents btnLecon As System.Windows.Forms.Button
    Friend WithEvents btnExercice As System.Windows.Forms.Button
    Friend WithEvents btnValidate As System.Windows.Forms.Button
    Friend WithEvents btnRestart As System.Windows.Forms.Button
    Friend WithEvents btnSuivant As System.Windows.Forms.Button
    Friend WithEvents btnRestartResponse As System.Windows.Forms.Button
    Friend WithEvents btnSolution As System.Windows.Forms.Button
    Friend WithEvents BtnQuitter As System.Windows.Forms.Button
End Class
End Namespace
