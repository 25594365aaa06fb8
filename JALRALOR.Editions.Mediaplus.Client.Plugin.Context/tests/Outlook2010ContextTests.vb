Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig
Imports JALRALOR.Editions.Mediaplus.Client.Plugin.Context

''' <summary>
''' The Outlook 2010 context: it is needed while the registry has no default mail profile, and it
''' writes the user's profile from the package's model, then starts Outlook to import it.
''' </summary>
Public Class Outlook2010ContextTests

    Private Const Profiles As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"

    <Fact>
    Public Sub ItIsNeededOnlyWithoutADefaultProfile()
        Dim context As New Outlook2010Context
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(Profiles)
            key.DeleteValue("DefaultProfile", False)
            Assert.True(context.MustInitialize(New List(Of CustomOption)))
            key.SetValue("DefaultProfile", "Outlook")
        End Using
        Assert.False(context.MustInitialize(New List(Of CustomOption)))
    End Sub

    <Fact>
    Public Sub ThePackageModelBecomesTheUsersProfile()
        Dim profile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Editions JALRALOR", Environment.UserName & ".prf")
        File.Delete(profile)
        ' Outlook is running, as it is once the import has started it (here /bin/true stands for its path).
        Dim outlook As New Microsoft.Office.Interop.Outlook.Application()
        Try
            Dim parameters As New List(Of CustomOption) From {
                New CustomOption With {.Key = "MailAdress", .Value = "@example.invalid"},
                New CustomOption With {.Key = "srvexchange", .Value = "mail.example.invalid"},
                New CustomOption With {.Key = "OutlookPath", .Value = "/bin/true"}}
            Call New Outlook2010Context().InitializeContext(parameters)

            Dim text As String = File.ReadAllText(profile)
            Assert.Contains("MailboxName=" & Environment.UserName & "@example.invalid", text)
            Assert.Contains("HomeServer=mail.example.invalid", text)
            Assert.DoesNotContain("%", text)
        Finally
            outlook.Quit()
        End Try
    End Sub

End Class
