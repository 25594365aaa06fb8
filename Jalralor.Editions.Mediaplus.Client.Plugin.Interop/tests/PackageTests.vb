''' <summary>
''' Checks package lookups through a Manager created in its own domain based at the program folder.
''' Version and XPath values come from the folder's config.xml, a folder without one gives "0.0.0"
''' and "", and a folder reaching outside the program folder is refused.
''' </summary>
Public Class PackageTests

    <Fact>
    Public Sub VersionAndXPathAreReadFromThePackageConfig()
        AppFolder.WriteConfig("PackageTest", "<Root><Properties><Name>Office Test</Name><Version>2.5.1</Version></Properties></Root>")

        Using app As New AppFolder
            Assert.Equal("2.5.1", app.Manager.GetPackageVersion("PackageTest"))
            Assert.Equal("Office Test", app.Manager.ReadPackageXml("PackageTest", "/Root/Properties/Name"))

            ' A folder without config.xml
            Assert.Equal("0.0.0", app.Manager.GetPackageVersion("NoPackage"))
            Assert.Equal("", app.Manager.ReadPackageXml("NoPackage", "/Root/Properties/Name"))
        End Using
    End Sub

    <Fact>
    Public Sub AFolderOutsideTheProgramFolderIsRefused()
        Using app As New AppFolder
            ' "..\Outside" resolves beside the program folder, so the path check throws an
            ' ArgumentException, wrapped with error number 2000000 and recorded in
            ' SerializedException, while ReadPackageXml swallows it and returns "".
            Dim ex = Assert.Throws(Of WindowsApplicationException)(Function() app.Manager.GetPackageVersion(".." & Path.DirectorySeparatorChar & "Outside"))

            Assert.Equal(2000000, ex.ErrorNumber)
            Assert.IsType(Of ArgumentException)(ex.InnerException)
            Assert.NotEqual("", app.Manager.SerializedException)
            Assert.Equal("", app.Manager.ReadPackageXml(".." & Path.DirectorySeparatorChar & "Outside", "/Root/Properties/Name"))
        End Using
    End Sub

End Class
