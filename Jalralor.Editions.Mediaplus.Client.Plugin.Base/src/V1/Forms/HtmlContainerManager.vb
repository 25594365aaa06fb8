Namespace V1.Forms

    ''' <summary>
    ''' A window holding a browser, in which a component shows an HTML exercise (an animated unit)
    ''' instead of the Office application, and reads the learner's answer back from the page.
    ''' </summary>
    Public Class HtmlContainerManager
        Implements IDisposable

        Private pioForm As Form
        Private pioWebBrowser As WebBrowser
        Private disposedValue As Boolean = False

        Public Sub New()
            pioWebBrowser = New WebBrowser With {.Dock = DockStyle.Fill, .ScriptErrorsSuppressed = True}
            pioForm = New Form With {.StartPosition = FormStartPosition.CenterScreen, .Size = New Drawing.Size(1024, 768), .ShowInTaskbar = True}
            pioForm.Controls.Add(pioWebBrowser)
        End Sub

        Public ReadOnly Property Form() As Form
            Get
                Return pioForm
            End Get
        End Property

        Public Sub SetCaption(ByVal caption As String)
            pioForm.Text = caption
        End Sub

        ''' <summary>
        ''' Loads the exercise page (a local path or an URL).
        ''' </summary>
        Public Sub SetContentPath(ByVal path As String)
            pioWebBrowser.Navigate(path)
        End Sub

        ''' <summary>
        ''' Calls a method of the page's element (for example GetVariable on the "flash" object) and
        ''' returns its answer; Nothing while no page holds that element.
        ''' </summary>
        Public Function InvokeMember(ByVal elementId As String, ByVal methodName As String, ByVal ParamArray args As Object()) As Object
            If pioWebBrowser.Document Is Nothing Then Return Nothing
            Dim element As HtmlElement = pioWebBrowser.Document.GetElementById(elementId)
            If element Is Nothing Then Return Nothing
            Return element.InvokeMember(methodName, args)
        End Function

        Public Sub Show()
            pioForm.Show()
        End Sub

        Public Sub Hide()
            pioForm.Hide()
        End Sub

        Public Sub Close()
            pioForm.Close()
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue AndAlso disposing Then
                pioWebBrowser.Dispose()
                pioForm.Dispose()
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
