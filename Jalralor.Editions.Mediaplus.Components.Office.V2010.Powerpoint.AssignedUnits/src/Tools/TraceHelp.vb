' Writes begin and end lines naming a class and method to Trace, indenting everything in between;
' each DebutTrace needs exactly one matching FinTrace call, or all later output stays indented.
Namespace Tools

    Public Class TraceHelp

        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
            Trace.Unindent()
            Trace.WriteLine("FIN function " + sNomClass + "." + sNomFunction)
        End Sub


        ''' <summary>
        ''' Logs sInfo, such as a method's returned value, at the inner indentation before
        ''' unindenting.
        ''' </summary>
        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
            Trace.TraceInformation("Retour: " + sInfo)
            Trace.Unindent()
            Trace.WriteLine("FIN function " + sNomClass + "." + sNomFunction)
        End Sub

        Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
            Trace.WriteLine("DEBUT function " + sNomClass + "." + sNomFunction)
            Trace.Indent()
        End Sub

    End Class
End Namespace
