' Shows a modal message box by filling in one reusable custom MessageBox form rather than calling
' the system dialog. The constructor records the form's designer heights. Each ShowDialog call,
' whether given a MessageBoxContent or four separate values, does the same steps in order: it sets
' the text and title, lets SetButtons map the requested MessageBoxButtons onto three fixed
' buttons, resizes the form to fit the measured message, then blocks in the form's ShowDialog
' until a button carrying a DialogResult closes it. The same form instance serves every call, so
' each call has to overwrite any state an earlier call could have left behind.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms

Namespace V1.Forms

    Public Class MessageBoxManager
        Inherits MessageBoxManagerBase

        ''' <summary>
        ''' One form instance lives as long as the manager, so captions, button visibility and
        ''' heights carry over from one call to the next unless they are overwritten.
        ''' </summary>
        Private pioMessageBox As New MessageBox
        Private pioResources As ResourceManager
        Private pioDefaultPanelHeight As Integer
        Private pioDefaultFormHeight As Integer

        Private Const _assemblyTypeName As String = "MessageBox"


        Public Sub New(ByVal resourceAssembly As Reflection.Assembly)
            MyBase.New(resourceAssembly)

            ' Built for the "MessageBox" base name in the assembly the caller passes in.
            pioResources = New ResourceManager(_assemblyTypeName, resourceAssembly)
            ' These heights are captured before any resize, so a short message can restore the
            ' designer heights after a long one has stretched the form.
            pioDefaultPanelHeight = pioMessageBox.PanelMessage.Height
            pioDefaultFormHeight = pioMessageBox.Height
        End Sub

        ''' <summary>
        ''' Unpacks the content object into the four-argument overload; content must not be Nothing,
        ''' because its members are read directly.
        ''' </summary>
        Public Overloads Overrides Function ShowDialog(ByVal content As MessageBoxContent) As DialogResult
            Return ShowDialog(content.Message, content.Title, content.Buttons, content.Icon)
        End Function

        ''' <summary>
        ''' Hands the reused form to code in the same assembly, which therefore sees whatever text
        ''' and size the last call applied.
        ''' </summary>
        Friend Overrides ReadOnly Property Form() As System.Windows.Forms.Form
            Get
                Return pioMessageBox
            End Get
        End Property

        Public Overloads Overrides Function ShowDialog(ByVal message As String, ByVal title As String, ByVal buttons As Windows.Forms.MessageBoxButtons, ByVal icon As Windows.Forms.MessageBoxIcon) As Windows.Forms.DialogResult
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "title", title))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "message", message))

            Dim ret As Windows.Forms.DialogResult
            Dim messageSize As Size

            With pioMessageBox
                .LabelMessage.Text = message
                .Text = title
                SetIcon(icon)
                ' Buttons must be set up before ShowDialog, because each button's DialogResult is
                ' what ends the modal loop and becomes the return value.
                SetButtons(buttons)

                'If text is too high, resize message box
                messageSize = TextRenderer.MeasureText(message, pioMessageBox.LabelMessage.Font, pioMessageBox.LabelMessage.Size, TextFormatFlags.WordBreak)
                ' The message is measured with word wrap inside the label's current size, so only
                ' the height grows. For a measured height of 100 px the panel becomes 122 and the
                ' form becomes 169 + 40 = 209. At 60 px or less, both go back to their captured
                ' defaults.
                If messageSize.Height > 60 Then
                    pioMessageBox.PanelMessage.Height = messageSize.Height + 22
                    pioMessageBox.Height = 169 + (messageSize.Height - 60)
                Else
                    pioMessageBox.PanelMessage.Height = pioDefaultPanelHeight
                    pioMessageBox.Height = pioDefaultFormHeight
                End If

                ' Blocks until the user clicks a button that carries a DialogResult or closes the
                ' form; the result is logged and returned unchanged.
                ret = .ShowDialog
            End With

            Trace.TraceInformation(String.Format("Returned value : {0}", ret))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))

            Return ret
        End Function

#Region "Private"

        ''' <summary>
        ''' Maps each MessageBoxButtons value onto three fixed buttons. Button1 is visible in every
        ''' handled case and takes the last choice of the set (Ignore, OK, Cancel or No), Button2
        ''' takes the middle one, and Button3 appears only for the three-choice sets. Captions are
        ''' looked up by "Msg_" keys. There is no Case Else, so an unhandled value leaves the
        ''' buttons exactly as the previous call set them.
        ''' </summary>
        Private Sub SetButtons(ByVal buttons As Windows.Forms.MessageBoxButtons)

            With pioMessageBox
                Select Case buttons

                    Case MessageBoxButtons.AbortRetryIgnore
                        .Button3.DialogResult = Windows.Forms.DialogResult.Abort
                        .Button2.DialogResult = Windows.Forms.DialogResult.Retry
                        .Button1.DialogResult = Windows.Forms.DialogResult.Ignore

                        .Button3.Text = ResourceManager.GetPluginStringValue("Msg_Abort")
                        .Button2.Text = ResourceManager.GetPluginStringValue("Msg_Retry")
                        .Button1.Text = ResourceManager.GetPluginStringValue("Msg_Ignore")

                        .Button1.Visible = True
                        .Button2.Visible = True
                        .Button3.Visible = True

                    Case MessageBoxButtons.OK
                        .Button1.DialogResult = Windows.Forms.DialogResult.OK

                        .Button1.Text = ResourceManager.GetPluginStringValue("Msg_Ok")

                        .Button1.Visible = True
                        ' Hidden buttons keep the text and DialogResult from earlier calls; only
                        ' their visibility takes them out of the dialog.
                        .Button2.Visible = False
                        .Button3.Visible = False

                    Case MessageBoxButtons.OKCancel
                        .Button2.DialogResult = Windows.Forms.DialogResult.OK
                        .Button1.DialogResult = Windows.Forms.DialogResult.Cancel

                        .Button2.Text = ResourceManager.GetPluginStringValue("Msg_Ok")
                        .Button1.Text = ResourceManager.GetPluginStringValue("Msg_Cancel")

                        .Button1.Visible = True
                        .Button2.Visible = True
                        .Button3.Visible = False

                    Case MessageBoxButtons.RetryCancel
                        .Button2.DialogResult = Windows.Forms.DialogResult.Retry
                        .Button1.DialogResult = Windows.Forms.DialogResult.Cancel

                        .Button2.Text = ResourceManager.GetPluginStringValue("Msg_Retry")
                        .Button1.Text = ResourceManager.GetPluginStringValue("Msg_Cancel")

                        .Button1.Visible = True
                        .Button2.Visible = True
                        .Button3.Visible = False

                    Case MessageBoxButtons.YesNo
                        .Button2.DialogResult = Windows.Forms.DialogResult.Yes
                        .Button1.DialogResult = Windows.Forms.DialogResult.No

                        .Button2.Text = ResourceManager.GetPluginStringValue("Msg_Yes")
                        .Button1.Text = ResourceManager.GetPluginStringValue("Msg_No")

                        .Button1.Visible = True
                        .Button2.Visible = True
                        .Button3.Visible = False

                    Case MessageBoxButtons.YesNoCancel
                        .Button3.DialogResult = Windows.Forms.DialogResult.Yes
                        .Button2.DialogResult = Windows.Forms.DialogResult.No
                        .Button1.DialogResult = Windows.Forms.DialogResult.Cancel

                        .Button3.Text = ResourceManager.GetPluginStringValue("Msg_Yes")
                        .Button2.Text = ResourceManager.GetPluginStringValue("Msg_No")
                        .Button1.Text = ResourceManager.GetPluginStringValue("Msg_Cancel")

                        .Button1.Visible = True
                        .Button2.Visible = True
                        .Button3.Visible = True

                End Select
            End With
        End Sub

        Private Sub SetIcon(ByVal icon As Windows.Forms.MessageBoxIcon)
        End Sub

#End Region

    End Class
End Namespace
