Imports Jalralor.Editions.Common.Runtime.Compression

''' <summary>InitDiagnostics: the trace of a component start comes back from GetTrace and, compressed, from GetSerializedTrace.</summary>
Public Class DiagnosticsTests

    ''' <summary>
    ''' The component folder is a relative path under the program folder. Its config names this test
    ''' assembly as the application assembly, and the assembly is copied there so Start can load it.
    ''' </summary>
    <Fact>
    Public Sub TheTraceOfAStartComesBackAsHtml()
        Dim lsFolder As String = Path.Combine("DiagTest", "Component")
        AppFolder.WriteConfig(lsFolder, "<Root><Assemblies><Assembly Type=""Application"" Name=""Tests.Interop.dll"" /></Assemblies></Root>")
        File.Copy(GetType(DiagnosticsTests).Assembly.Location, Path.Combine(AppFolder.Path, lsFolder, "Tests.Interop.dll"), True)

        Using manager As New Manager
            ' Before InitDiagnostics there is no trace manager, so GetTrace returns an empty
            ' string rather than an empty page.
            Assert.Equal("", manager.GetTrace())

            manager.InitDiagnostics(1) ' EnableTrace
            manager.Start(lsFolder, "ARGS")

            Dim lsHtml As String = manager.GetTrace()
            Assert.Contains("<html>", lsHtml)
            Assert.Contains("BEGIN System Information", lsHtml)
            Assert.Contains("Parameter infos : asked by ARGS", lsHtml)

            Dim lsUnzipped As String = ""
            ' GetSerializedTrace compresses the same HTML, so decompressing it must give back
            ' GetTrace's text exactly.
            GZip.Decompress(manager.GetSerializedTrace(), lsUnzipped)
            Assert.Equal(lsHtml, lsUnzipped)
        End Using
    End Sub

End Class
