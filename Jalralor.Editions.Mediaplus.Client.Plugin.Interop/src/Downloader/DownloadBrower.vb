' Wraps the WebBrowserEx1 control: ExecuteUrl navigates to the last URL set, and the control's
' navigation errors are re-raised as NavigateError.
Namespace Downloader
Public Class DownloadBrower

    Dim sUrl As String

    Public Event NavigateError(ByVal Url As String, ByVal ErrorCode As Integer)

    Public Sub ExecuteUrl()
        WebBrowserEx1.Navigate(sUrl)
    End Sub

    Public Property URL() As String
        Get
            Return sUrl
        End Get
        Set(ByVal value As String)
            sUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Subscribers receive only the failed URL and the status code from the control's event
    ''' arguments.
    ''' </summary>
    Private Sub WebBrowserEx1_NavigateError(ByVal sender As Object, ByVal e As WebBrowserNavigateErrorEventArgs) Handles WebBrowserEx1.NavigateError
        RaiseEvent NavigateError(e.Url, e.StatusCode)
    End Sub
End Class
End Namespace
