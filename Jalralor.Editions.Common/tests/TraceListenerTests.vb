Imports Jalralor.Editions.Common.Diagnostics.TraceListeners

Public Class TraceListenerTests

    <Fact>
    Public Sub HtmlTraceListener_TraceCanBeReadBackAsHtml()
        Dim listener As New HtmlTraceListener()
        ' The listener is removed in Finally, so the shared Trace.Listeners collection does not
        ' keep it after the test, even if a write throws.
        Trace.Listeners.Add(listener)
        Try
            Trace.WriteLine("component started")
            Trace.TraceError("score <100>")
            Trace.Write("partial")
        Finally
            Trace.Listeners.Remove(listener)
        End Try

        Dim html As String = listener.TraceBrowser.GetHtml()
        Assert.Contains("component started", html)
        ' TraceError rows get the ErrorMessage class, and their text is HTML-escaped.
        Assert.Contains("<tr class=""ErrorMessage"">", html)
        Assert.Contains("score &lt;100&gt;", html)
        Assert.Contains("partial", html)
        listener.Dispose()
    End Sub

End Class
