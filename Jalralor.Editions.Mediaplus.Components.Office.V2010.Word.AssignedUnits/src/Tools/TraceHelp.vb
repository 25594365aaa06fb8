Namespace Tools
	''' <projet> Components.Office.Word.2010.AssignedUnits.Tools </projet>
	''' <summary>This class provides helper functions for tracing.</summary>
	Public Class TraceHelp

		''' <summary>This function ends the Trace (Indent and print end)</summary>	
		''' <param name="sNomClass">CALLER CLASS NAME</param>
		''' <param name="sNomFunction">CALLER FUNCTION NAME</param>
		Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
			' Unindent comes before writing, so the end line sits at the same level as its
			' matching DEBUT line. Every DebutTrace needs exactly one FinTrace, because the indent
			' level is shared by all Trace output.
			System.Diagnostics.Trace.Unindent()
			System.Diagnostics.Trace.WriteLine("FIN function " + sNomClass + "." + sNomFunction)
		End Sub

		''' <summary>This function ends the Trace with an info (Trace the info, Indent and print end)</summary>	
		''' <param name="sNomClass">CALLER CLASS NAME</param>
		''' <param name="sNomFunction">CALLER FUNCTION NAME</param>
        ''' <param name="sInfo">INFO TO TRACE</param>
        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
            ' The return info is written before unindenting, so it appears inside the method's
            ' block.
            System.Diagnostics.Trace.TraceInformation("Retour: " + sInfo)
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " + sNomClass + "." + sNomFunction)
        End Sub

		''' <summary>This function starts the Trace (Print start and Indent)</summary>	
		''' <param name="sNomClass">CALLER CLASS NAME</param>
		''' <param name="sNomFunction">CALLER FUNCTION NAME</param>
		Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
			' The line is written before indenting, so DEBUT sits at the caller's level and the
			' method's own output is nested under it.
			System.Diagnostics.Trace.WriteLine("DEBUT function " + sNomClass + "." + sNomFunction)
			System.Diagnostics.Trace.Indent()
		End Sub

	End Class
End Namespace
