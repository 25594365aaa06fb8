' Lets a form be moved by dragging its title panel with the left mouse button, and copies the form
' caption into the title label. MouseDown records the cursor's offset from the form's top-left
' corner. MouseMove repositions the form so that this offset stays constant. MouseUp, or a move
' without the left button held, ends the drag. The three handlers share the MouseDrag flag and
' both offset fields.
Imports System.Windows.Forms
Imports System.Drawing.SystemIcons
Imports System.Drawing

Imports System.Security.Permissions

Namespace V1.Forms.Controls
Public Class FlatForm

#Region "Proprietes"

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
            ' Keeps the title label in step with the form caption whenever Text is assigned.
            TitleBarLabel1.Text = Value
        End Set
    End Property

#End Region

#Region "Attributes"

    ''' <summary>
    ''' True only while a left-button press on the title panel is being tracked; MouseMove moves the
    ''' form only when it is set.
    ''' </summary>
    Private MouseDrag As Boolean
    ''' <summary>
    ''' Cursor offset from the form's left edge in screen pixels at press time. For example, cursor
    ''' X 500 with form Left 420 gives 80.
    ''' </summary>
    Private InitialCursorX As Integer
    Private InitialCursorY As Integer

#End Region


#Region "Methods"

    Private Sub PanelTitle_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PanelTitle.MouseDown
        ' If the left mouse button was used
        If e.Button = MouseButtons.Left Then
            ' Set the MouseDrag flag to true
            MouseDrag = True
            ' Record the cursor location
            InitialCursorX = Cursor.Position.X - Me.Left
            InitialCursorY = Cursor.Position.Y - Me.Top
        End If
        ' Forwards the event so the form's own mouse-down handling also runs. Note that e holds
        ' coordinates relative to PanelTitle.
        MyBase.OnMouseDown(e)
    End Sub

    Private Sub PanelTitle_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PanelTitle.MouseMove
        ' Ends the drag once the left button is no longer held, which covers a release that raised
        ' no MouseUp here.
        If MouseDrag AndAlso e.Button <> MouseButtons.Left Then
            MouseDrag = False
        End If
        If MouseDrag Then
            ' Screen position minus the stored offset keeps the grab point under the cursor. For
            ' example, cursor X 650 with offset 80 sets Left to 570.
            Me.Left = Cursor.Position.X - InitialCursorX
            Me.Top = Cursor.Position.Y - InitialCursorY
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Private Sub PanelTitle_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PanelTitle.MouseUp
        ' Any button release ends the drag, not only a left-button release.
        MouseDrag = False
        MyBase.OnMouseUp(e)
    End Sub


#End Region


End Class

End Namespace
