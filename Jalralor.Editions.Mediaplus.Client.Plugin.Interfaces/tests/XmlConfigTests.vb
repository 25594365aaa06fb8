Imports Jalralor.Editions.Common.Runtime.Serialization
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig

Public Class XmlConfigTests

    ''' <summary>
    ''' The example file is expected beside the test assembly, so it must be copied to the output
    ''' folder.
    ''' </summary>
    Private Shared ReadOnly ExampleFile As String =
        Path.Combine(Path.GetDirectoryName(GetType(XmlConfigTests).Assembly.Location), "config.example.xml")

    <Fact>
    Public Sub ComponentConfig_ReadsEveryMember()
        ' Reads a component-level config.xml that fills every member of Root.
        Dim root = XmlFormatter.Deserialize(Of Root)(ExampleFile)

        Assert.Equal("Excel 2010", root.Properties.Name)
        Assert.Equal("1.0.0", root.Properties.Version)
        Assert.Equal({"Jalralor.Editions.Mediaplus.Client.Plugin.Base.dll"}, root.GetAssembliesName(Assembly.EnuType.Global).ToArray())
        Assert.Equal("Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.dll", root.GetAssembliesName(Assembly.EnuType.Application)(0))
        Assert.Equal("Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Resources.dll", root.GetAssembliesName(Assembly.EnuType.Ressources)(0))
        ' When no assembly of a type is listed, the result is an empty list, not Nothing.
        Assert.Empty(root.GetAssembliesName(Assembly.EnuType.DependsLocal))
        Assert.Equal("Sources", root.GetFolderRelativePath(Folder.EnuType.Sources))
        Assert.Equal("false", root.GetCustomOptionValue("UIAccess"))
        ' An unknown key returns an empty string rather than failing.
        Assert.Equal("", root.GetCustomOptionValue("NoSuchKey"))

        Assert.False(root.InitContext.Enable)
        Assert.Equal("JALRALOR.Editions.Mediaplus.Client.Plugin.Context.dll", root.InitContext.DllName)
        Assert.Equal("JALRALOR.Editions.Mediaplus.Client.Plugin.Context.Outlook2010Context", root.InitContext.ClassType)
        Assert.Equal(3, root.InitContext.Parameters.Count)
        ' Parameters keep the file's order, so index 1 is the second CustomOption.
        Assert.Equal("SrvExchange", root.InitContext.Parameters(1).Key)
        Assert.Equal("localhost", root.InitContext.Parameters(1).Value)
        Assert.True(root.InitContext.WaitDialog.ShowDialog)
        Assert.Equal("Outlook", root.InitContext.WaitDialog.Title)
        Assert.Equal("Preparing the Outlook profile", root.InitContext.WaitDialog.Description)
        Assert.Equal("AU4x", root.Debug.AuClassPrefix)
    End Sub

    ' A package-level config.xml holds only Properties: the rest reads as empty.
    <Fact>
    Public Sub PackageConfig_OnlyProperties()
        ' XmlSerializer runs the property initializers and then leaves absent elements alone. The
        ' lists and Debug therefore stay empty defaults, while InitContext, which has no
        ' initializer, stays Nothing.
        Dim root = XmlFormatter.DeserializeString(Of Root)(
            "<?xml version=""1.0""?><Root><Properties><Name>Office 2010</Name><Version>2.1.0</Version></Properties></Root>")

        Assert.Equal("2.1.0", root.Properties.Version)
        Assert.Empty(root.GetAssembliesName(Assembly.EnuType.Global))
        Assert.Equal("", root.GetFolderRelativePath(Folder.EnuType.Sources))
        Assert.Equal("", root.GetCustomOptionValue("UIAccess"))
        Assert.Null(root.InitContext)
        Assert.Equal("", root.Debug.AuClassPrefix)
    End Sub

End Class
