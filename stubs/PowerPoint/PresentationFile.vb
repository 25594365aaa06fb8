' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
' The stand-in's presentation file: a flat XML package (the layout of PowerPoint's "XML
' presentation" format) holding the parts the components read back. Placeholder; filled below.
Namespace Microsoft.Office.Interop.PowerPoint
    Friend NotInheritable Class PresentationFile
        Public Shared Sub Read(ByVal p As Presentation, ByVal fileName As String)
        End Sub
        Public Shared Sub Write(ByVal p As Presentation, ByVal fileName As String, ByVal xmlFormat As Boolean)
        End Sub
    End Class
End Namespace
