Namespace Tools
''' <summary>
''' Every DebutTrace must be matched by exactly one FinTrace. Otherwise later trace lines stay
''' indented too far or not far enough.
''' </summary>
Public Class TraceHelp

#Region "Méthodes Public Shared"

    ''' <summary>
    ''' Ecriture dans la trace de fin de fonction
    ''' </summary>
    ''' <param name="sNomClass"></param>
    ''' <param name="sNomFunction"></param>
    ''' <remarks></remarks>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
    End Sub
    ''' <summary>
    ''' The return info is written before Unindent, so it comes ahead of the FIN line.
    ''' </summary>
    Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
        Trace.TraceInformation("Retour: " & sInfo)
        Trace.Unindent()
        Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
    End Sub

    ''' <summary>
    ''' Ecriture dans la trace de début de fonction
    ''' </summary>
    ''' <param name="sNomClass"></param>
    ''' <param name="sNomFunction"></param>
    ''' <remarks></remarks>
    Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
        Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
        Trace.Indent()
    End Sub

#End Region
End Class
End Namespace
