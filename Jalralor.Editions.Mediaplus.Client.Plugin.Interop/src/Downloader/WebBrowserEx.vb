Imports System.Net
Imports System.Windows.Forms

Namespace Downloader

    ''' <summary>
    ''' Browser of the download window that also reports a failed navigation: the address is
    ''' asked for first, and a refused answer raises NavigateError with its status (the HTTP
    ''' status, else the error's HRESULT) instead of being shown as a page.
    ''' </summary>
    Public Class WebBrowserEx
        Inherits WebBrowser

        Public Event NavigateError(ByVal sender As Object, ByVal e As WebBrowserNavigateErrorEventArgs)

        Public Shadows Sub Navigate(ByVal urlString As String)
            Dim liStatusCode As Integer = 0

            Try
                Dim loRequest As WebRequest = WebRequest.Create(urlString)
                loRequest.Method = If(TypeOf loRequest Is HttpWebRequest, "HEAD", loRequest.Method)
                loRequest.GetResponse().Close()
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                liStatusCode = CInt(CType(ex.Response, HttpWebResponse).StatusCode)
            Catch ex As Exception
                liStatusCode = ex.HResult
            End Try

            If liStatusCode <> 0 Then
                OnNavigateError(New WebBrowserNavigateErrorEventArgs(urlString, liStatusCode))
                Return
            End If

            MyBase.Navigate(urlString)
        End Sub

        Protected Overridable Sub OnNavigateError(ByVal e As WebBrowserNavigateErrorEventArgs)
            RaiseEvent NavigateError(Me, e)
        End Sub

    End Class

    ''' <summary>The address that failed and its status code.</summary>
    Public Class WebBrowserNavigateErrorEventArgs
        Inherits EventArgs

        Private ReadOnly msUrl As String
        Private ReadOnly miStatusCode As Integer

        Public Sub New(ByVal url As String, ByVal statusCode As Integer)
            msUrl = url
            miStatusCode = statusCode
        End Sub

        Public ReadOnly Property Url() As String
            Get
                Return msUrl
            End Get
        End Property

        Public ReadOnly Property StatusCode() As Integer
            Get
                Return miStatusCode
            End Get
        End Property

    End Class

End Namespace
