Namespace V1.Forms

    ''' <summary>
    ''' Window that plays a lesson or solution video page, or the help page, in a browser; its Quit
    ''' button brings the main form back.
    ''' </summary>
    Public Class HtmlPlayer67

        Public Sub Navigate(ByVal path As String)
            Me.webBrowser.Navigate(path)
        End Sub

    End Class

End Namespace
