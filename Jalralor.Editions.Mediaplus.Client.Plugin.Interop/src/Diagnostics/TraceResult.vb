Imports System.Windows.Forms
Namespace Diagnostics
Friend Class TraceResult

    Public Sub New()

        ' Dieser Aufruf ist für den Designer notwendig.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub TraceResult_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' A user close, including Close() from TraceManager.Dispose, is cancelled and the form is
        ' hidden instead; other closes such as application exit or shutdown proceed.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Private Sub TraceBrowser_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles TraceBrowser.DocumentCompleted
    End Sub

End Class
End Namespace
