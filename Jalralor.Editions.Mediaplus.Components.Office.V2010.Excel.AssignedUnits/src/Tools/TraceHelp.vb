' Writes paired begin and end markers to System.Diagnostics.Trace and indents the output between
' them, so nested calls appear nested. Each DebutTrace must be matched by exactly one FinTrace, or
' all later output stays shifted.
Namespace Tools
    Public Class TraceHelp
        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " + sNomClass + "." + sNomFunction)
        End Sub

        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
            ' The return info is logged before unindenting, so it appears at the inner call's
            ' indentation.
            System.Diagnostics.Trace.TraceInformation("Retour: " + sInfo)
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " + sNomClass + "." + sNomFunction)
        End Sub


        Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
            System.Diagnostics.Trace.WriteLine("DEBUT function " + sNomClass + "." + sNomFunction)
            System.Diagnostics.Trace.Indent()
        End Sub
    End Class
End Namespace
