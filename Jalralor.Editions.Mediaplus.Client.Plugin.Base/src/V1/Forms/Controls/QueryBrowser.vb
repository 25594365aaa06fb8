Namespace V1.Forms.Controls

    ''' <summary>
    ''' Browser pane of the main forms that shows a piece of HTML: the exercise's question or the
    ''' answer's comment.
    ''' </summary>
    Public Class QueryBrowser
        Inherits WebBrowser

        Public Sub New()
            MyBase.New()
            Me.ScriptErrorsSuppressed = True
            Me.IsWebBrowserContextMenuEnabled = False
        End Sub

        Public Sub SetDocumentText(ByVal html As String)
            Me.DocumentText = html
        End Sub

    End Class

End Namespace
