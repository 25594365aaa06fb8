Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms

Namespace V1.Forms

    ''' <summary>
    ''' Message box manager built on MessageBox67. It uses its own "MessageBox" resources for
    ''' captions and system icons for the image.
    ''' </summary>
    Public Class MessageBoxManager67
        Inherits MessageBoxManagerBase

        ''' <summary>
        ''' One form instance is reused for every call, so settings from a previous call stay unless
        ''' overwritten here.
        ''' </summary>
        Private pioMessageBox As New MessageBox67
        ''' <summary>
        ''' Holds the button captions. It is created once in the constructor, and SetButtons reads
        ''' every caption from it by a Button_* key.
        ''' </summary>
        Private pioResources As ResourceManager

        ''' <summary>
        ''' A fixed resource base name, so a class derived from this one still reads the same
        ''' "MessageBox" resource set rather than one named after its own type.
        ''' </summary>
        Private Const _assemblyTypeName As String = "MessageBox"


        Public Sub New(ByVal resourceAssembly As Reflection.Assembly)
            MyBase.New(resourceAssembly)

            ' The base constructor gets the same assembly first, then this manager builds its own
            ' resource reader from the fixed name.
            pioResources = New ResourceManager(_assemblyTypeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' content must not be Nothing because its members are read directly.
        ''' </summary>
        Public Overloads Overrides Function ShowDialog(ByVal content As MessageBoxContent) As DialogResult
            ' Unpacks the content object into the four-argument overload, so both entry points
            ' share one path through tracing, icon, buttons and the reused form.
            Return ShowDialog(content.Message, content.Title, content.Buttons, content.Icon)
        End Function

        ''' <summary>
        ''' Returns the single reused MessageBox67 instance. Friend limits access to this assembly.
        ''' </summary>
        Friend Overrides ReadOnly Property Form() As System.Windows.Forms.Form
            Get
                Return pioMessageBox
            End Get
        End Property

        ''' <summary>
        ''' Fills the shared form in a fixed order (text, caption, icon, buttons) and then shows it
        ''' modally. Because the form is reused, each of these steps must overwrite whatever the
        ''' previous call left behind.
        ''' </summary>
        Public Overloads Overrides Function ShowDialog(ByVal message As String, ByVal title As String, ByVal buttons As Windows.Forms.MessageBoxButtons, ByVal icon As Windows.Forms.MessageBoxIcon) As Windows.Forms.DialogResult
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "title", title))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "message", message))

            ' Receives the DialogResult of the button the user clicked. If the user closes the box
            ' with its title-bar close button, WinForms returns Cancel instead, whatever buttons
            ' were shown.
            Dim ret As Windows.Forms.DialogResult

            With pioMessageBox
                ' This manager does not resize the form for long text.
                .txtMessage.Text = message
                .Text = title
                ' SetIcon and SetButtons both run on every call. Skipping either one would let the
                ' icon or buttons from the previous dialog show through.
                SetIcon(icon)
                SetButtons(buttons)
                ' Blocks until the form closes. The button's DialogResult becomes the return
                ' value.
                ret = .ShowDialog
            End With

            ' The result is traced before Unindent, so it appears inside this call's BEGIN and END
            ' block.
            Trace.TraceInformation(String.Format("Returned value : {0}", ret))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))

            Return ret
        End Function

#Region "Private"

        ''' <summary>
        ''' Here cmdButton1 holds the first choice in standard order (Abort, OK, Retry, Yes) and is
        ''' always visible. This is the reverse of MessageBoxManager's layout. Captions are read
        ''' from pioResources with Button_* keys.
        ''' </summary>
        Private Sub SetButtons(ByVal buttons As Windows.Forms.MessageBoxButtons)

            With pioMessageBox
                ' There is no Case Else, so an unmatched value changes nothing and the buttons
                ' stay as the previous call set them. For example, OK after YesNoCancel sets
                ' cmdButton1 to OK and hides cmdButton2 and cmdButton3, but those two keep their
                ' No and Cancel text and results.
                Select Case buttons

                    ' The only cases that use all three buttons are this one and YesNoCancel. Here
                    ' cmdButton1, cmdButton2 and cmdButton3 return Abort, Retry and Ignore.
                    Case MessageBoxButtons.AbortRetryIgnore
                        .cmdButton1.DialogResult = Windows.Forms.DialogResult.Abort
                        .cmdButton2.DialogResult = Windows.Forms.DialogResult.Retry
                        .cmdButton3.DialogResult = Windows.Forms.DialogResult.Ignore

                        .cmdButton1.Text = pioResources.GetStringValue("Button_Abort")
                        .cmdButton2.Text = pioResources.GetStringValue("Button_Retry")
                        .cmdButton3.Text = pioResources.GetStringValue("Button_Ignore")

                        .cmdButton1.Visible = True
                        .cmdButton2.Visible = True
                        .cmdButton3.Visible = True

                    ' Only cmdButton1 is given a result and a caption. The other two are just
                    ' hidden, so their old settings are never reached.
                    Case MessageBoxButtons.OK
                        .cmdButton1.DialogResult = Windows.Forms.DialogResult.OK

                        .cmdButton1.Text = pioResources.GetStringValue("Button_Ok")

                        .cmdButton1.Visible = True
                        .cmdButton2.Visible = False
                        .cmdButton3.Visible = False

                    Case MessageBoxButtons.OKCancel
                        .cmdButton1.DialogResult = Windows.Forms.DialogResult.OK
                        .cmdButton2.DialogResult = Windows.Forms.DialogResult.Cancel

                        .cmdButton1.Text = pioResources.GetStringValue("Button_Ok")
                        .cmdButton2.Text = pioResources.GetStringValue("Button_Cancel")

                        .cmdButton1.Visible = True
                        .cmdButton2.Visible = True
                        .cmdButton3.Visible = False

                    Case MessageBoxButtons.RetryCancel
                        .cmdButton1.DialogResult = Windows.Forms.DialogResult.Retry
                        .cmdButton2.DialogResult = Windows.Forms.DialogResult.Cancel

                        .cmdButton1.Text = pioResources.GetStringValue("Button_Retry")
                        .cmdButton2.Text = pioResources.GetStringValue("Button_Cancel")

                        .cmdButton1.Visible = True
                        .cmdButton2.Visible = True
                        .cmdButton3.Visible = False

                    Case MessageBoxButtons.YesNo
                        .cmdButton1.DialogResult = Windows.Forms.DialogResult.Yes
                        .cmdButton2.DialogResult = Windows.Forms.DialogResult.No

                        .cmdButton1.Text = pioResources.GetStringValue("Button_Yes")
                        .cmdButton2.Text = pioResources.GetStringValue("Button_No")

                        .cmdButton1.Visible = True
                        .cmdButton2.Visible = True
                        .cmdButton3.Visible = False

                    Case MessageBoxButtons.YesNoCancel
                        .cmdButton1.DialogResult = Windows.Forms.DialogResult.Yes
                        .cmdButton2.DialogResult = Windows.Forms.DialogResult.No
                        .cmdButton3.DialogResult = Windows.Forms.DialogResult.Cancel

                        .cmdButton1.Text = pioResources.GetStringValue("Button_Yes")
                        .cmdButton2.Text = pioResources.GetStringValue("Button_No")
                        .cmdButton3.Text = pioResources.GetStringValue("Button_Cancel")

                        .cmdButton1.Visible = True
                        .cmdButton2.Visible = True
                        .cmdButton3.Visible = True

                End Select
            End With
        End Sub

        ''' <summary>
        ''' Maps the requested icon to a system icon bitmap. For None the picture box is hidden
        ''' instead of being given an image.
        ''' </summary>
        Private Sub SetIcon(ByVal icon As Windows.Forms.MessageBoxIcon)
            ' The previous call's Bitmap is disposed before a new one is assigned. Each case below
            ' creates a fresh Bitmap, so without this every dialog would leave its old image
            ' waiting for the garbage collector.
            If pioMessageBox.imgIcon.Image IsNot Nothing Then
                pioMessageBox.imgIcon.Image.Dispose()
                pioMessageBox.imgIcon.Image = Nothing
            End If
            ' The picture box is made visible before the Select, so only None hides it. A call
            ' that follows a None call shows the icon again.
            pioMessageBox.imgIcon.Visible = True
            Select Case icon
                Case MessageBoxIcon.Error
                    ' ToBitmap builds a new Bitmap on every call, so each dialog gets its own
                    ' image.
                    pioMessageBox.imgIcon.Image = SystemIcons.Error.ToBitmap

                Case MessageBoxIcon.Warning
                    pioMessageBox.imgIcon.Image = SystemIcons.Exclamation.ToBitmap

                Case MessageBoxIcon.Information
                    pioMessageBox.imgIcon.Image = SystemIcons.Information.ToBitmap

                ' The image was already cleared above, so this case only hides the empty picture
                ' box.
                Case MessageBoxIcon.None
                    pioMessageBox.imgIcon.Visible = False

                Case MessageBoxIcon.Question
                    pioMessageBox.imgIcon.Image = SystemIcons.Question.ToBitmap

                Case MessageBoxIcon.Exclamation
                    pioMessageBox.imgIcon.Image = SystemIcons.Warning.ToBitmap
                Case MessageBoxIcon.Error
                    pioMessageBox.imgIcon.Image = SystemIcons.Error.ToBitmap
                Case MessageBoxIcon.Asterisk
                    pioMessageBox.imgIcon.Image = SystemIcons.Asterisk.ToBitmap
                Case MessageBoxIcon.Stop
                    pioMessageBox.imgIcon.Image = SystemIcons.Hand.ToBitmap

            End Select

        End Sub

#End Region

    End Class
End Namespace
