' Builds a borderless window that the user can drag and cannot close through the normal close
' commands. Close requests are gated by a flag: the Close overloads set the flag, and the
' FormClosing handler cancels user closes while it is False. WndProc reports every non-client hit
' test as the caption, so dragging the form's own surface moves the window, and it drops
' double-clicks so the window is not maximized. Dragging the title label moves the form by hand
' through three mouse handlers that share two fields. The buttons swap between pressed and normal
' images on mouse down and up.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls
Imports System.ComponentModel

Namespace V1.Forms
Public Class MainForm67

#Region " Events "

  ''' <summary>
  ''' Win32 message and hit-test codes that WndProc compares against and returns.
  ''' </summary>
  Private Const WM_NCHITTEST As Integer = &H84
  Private Const HTCAPTION As Integer = &H2
  Private Const WM_LBUTTONDBLCLK As Integer = &H203
  Private Const WM_NCLBUTTONDBLCLK As Integer = &HA3

  ''' <summary>
  ''' Drag state for lblTitle, written on mouse down and read on each mouse move until mouse up
  ''' clears the flag.
  ''' </summary>
  Private _titleLabelMouseDown As Boolean
  Private _titleLabelMouseDownLocation As Point


#End Region


#Region " Window Closing behavior Management"

  Private pioToolTip As New ToolTip()
  ''' <summary>
  ''' While False, the FormClosing handler cancels any close whose reason is UserClosing.
  ''' </summary>
  Private pibClosing As Boolean = False

  ''' <summary>
  ''' The parameterless Close always forces the window to shut.
  ''' </summary>
  Public Overloads Sub Close()
    Me.Close(True)
  End Sub

  ''' <summary>
  ''' Form.Close reports CloseReason.UserClosing, so Close(False) is cancelled just like the
  ''' window's close button or Alt+F4.
  ''' </summary>
  Public Overloads Sub Close(ByVal forceClosing As Boolean)
    pibClosing = forceClosing
    MyBase.Close()
  End Sub

  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    ' Other reasons, such as WindowsShutDown or ApplicationExitCall, are never cancelled here.
    If e.CloseReason = CloseReason.UserClosing And Not pibClosing Then
      e.Cancel = True
    End If
  End Sub

  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
  End Sub

  ''' <summary>
  ''' Gives code in the same assembly one shared ToolTip for this window's controls.
  ''' </summary>
  Friend ReadOnly Property ToolTip() As ToolTip
    Get
      Return pioToolTip
    End Get
  End Property

#End Region


#Region " Action des boutons "


  ''' <summary>
  ''' Each MouseDown shows the button's pressed image, and the matching MouseUp restores its normal
  ''' image.
  ''' </summary>
  Private Sub cmdQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdQuit.MouseDown
    Me.cmdQuit.BackgroundImage = My.Resources.V1.quit_over
  End Sub

  Private Sub cmdQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdQuit.MouseUp
    Me.cmdQuit.BackgroundImage = My.Resources.V1.quit_enabled
  End Sub

  <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
  Protected Overloads Overrides Sub WndProc(ByRef m As Message)
    Select Case m.Msg
      ' Answering HTCAPTION lets Windows treat a press on the form's own surface as a caption
      ' drag. Child controls get their own hit tests, which is why lblTitle has its own drag
      ' handlers.
      Case WM_NCHITTEST
        m.Result = New IntPtr(HTCAPTION)
        Return
      Case WM_LBUTTONDBLCLK, WM_NCLBUTTONDBLCLK
        'on casse le double click pour ne pas maximiser la fenetre sur double clic sur le caption
        Return
    End Select
    ' Messages not handled above fall through to the base handler.
    If m.Msg <> WM_NCHITTEST Then
      MyBase.WndProc(m)
    End If
  End Sub

  Private Sub cmdHelp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseDown
    Me.cmdHelp.BackgroundImage = My.Resources.V1.help_over
  End Sub

  Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
    Me.cmdHelp.BackgroundImage = My.Resources.V1.help_enabled
  End Sub

  Private Sub cmdNext_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdNext.MouseDown
    Me.cmdNext.BackgroundImage = My.Resources.V1.next_over
  End Sub

  Private Sub cmdNext_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdNext.MouseUp
    Me.cmdNext.BackgroundImage = My.Resources.V1.next_enabled
  End Sub

  Private Sub cmdStartAgain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdStartAgain.MouseDown
    Me.cmdStartAgain.BackgroundImage = My.Resources.V1.startagain_over
  End Sub

  Private Sub cmdStartAgain_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdStartAgain.MouseUp
    Me.cmdStartAgain.BackgroundImage = My.Resources.V1.startagain_enabled
  End Sub

  Private Sub cmdLesson_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdLesson.MouseDown
    Me.cmdLesson.BackgroundImage = My.Resources.V1.lesson_over
  End Sub

  Private Sub cmdLesson_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdLesson.MouseUp
    Me.cmdLesson.BackgroundImage = My.Resources.V1.lesson_enabled
  End Sub

  Private Sub cmdSolution_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdSolution.MouseDown
    Me.cmdSolution.BackgroundImage = My.Resources.V1.solution_over
  End Sub

  Private Sub cmdSolution_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdSolution.MouseUp
    Me.cmdSolution.BackgroundImage = My.Resources.V1.solution_enabled
  End Sub

  Private Sub cmdTest_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdTest.MouseDown
    Me.cmdTest.BackgroundImage = My.Resources.V1.test_over
  End Sub

  Private Sub cmdTest_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdTest.MouseUp
    Me.cmdTest.BackgroundImage = My.Resources.V1.test_enabled
  End Sub

#End Region

  ''' <summary>
  ''' e.Location is relative to the label, so it marks where the cursor grips the label.
  ''' </summary>
  Private Sub lblTitle_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseDown
    _titleLabelMouseDown = True
    _titleLabelMouseDownLocation = e.Location
  End Sub

  Private Sub lblTitle_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseMove
    If _titleLabelMouseDown Then
      Me.SuspendLayout()
      ' The label moves with the form, so each offset is measured against the original grip point.
      ' For example, a grip at (10,5) and a move event at (14,7) shift the form 4 pixels right and
      ' 2 down.
      Me.Left = Me.Left + (e.X - _titleLabelMouseDownLocation.X)
      Me.Top = Me.Top + (e.Y - _titleLabelMouseDownLocation.Y)
      Me.ResumeLayout()
    End If
  End Sub

  Private Sub lblTitle_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseUp
    ' Without this reset, later mouse moves over the label would keep moving the window.
    _titleLabelMouseDown = False
  End Sub

End Class
End Namespace
