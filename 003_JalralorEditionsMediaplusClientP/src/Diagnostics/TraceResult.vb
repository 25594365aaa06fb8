Imports System.Windows.Forms
Namespace Diagnostics
Friend Class TraceResult

    Public Sub New()

        ' Dieser Aufruf ist für den Designer notwendig.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub TraceResult_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Every close is cancelled, including Close() from TraceManager.Dispose, so the form only
        ' ever hides or is disposed.
        e.Cancel = True
    End Sub

    Private Sub TraceBrowser_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles TraceBrowser.DocumentCompleted
    End Sub

End Class
End Namespace
