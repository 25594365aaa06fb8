Namespace V1.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WaitDialog
    Inherits Controls.FlatForm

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

    Friend WithEvents PanelBottom As System.Windows.Forms.Panel
    Friend WithEvents PanelMessage As System.Windows.Forms.Panel
    Friend WithEvents LabelMessage As System.Windows.Forms.Label
    Friend WithEvents LabelProgress As System.Windows.Forms.Label
    Private WithEvents progressBlock As Telerik.WinControls.UI.RadProgressBar
    Friend WithEvents progressWaiting As Telerik.WinControls.UI.RadWaitingBar
    Friend WithEvents TimerProgress As System.Windows.Forms.Timer
End Class
End Namespace
