''' <summary>IsTrustedSite against ZoneMap keys written in Mono's registry (current user hive).</summary>
Public Class TrustedSiteTests

    ''' <summary>
    ''' Relative key under the current-user hive; the tests add domain and range entries beneath it.
    ''' </summary>
    Private Const ZONEMAP As String = "Software\Microsoft\Windows\CurrentVersion\Internet Settings\ZoneMap\"

    <Fact>
    Public Sub HostsAndAddressesAreTrustedByTheirZoneMapKeys()
        Using domain = Registry.CurrentUser.CreateSubKey(ZONEMAP & "Domains\jalralor-test.example\www"),
              wildcard = Registry.CurrentUser.CreateSubKey(ZONEMAP & "Domains\jalralor-all.example"),
              restricted = Registry.CurrentUser.CreateSubKey(ZONEMAP & "Domains\jalralor-restricted.example"),
              range = Registry.CurrentUser.CreateSubKey(ZONEMAP & "Ranges\JalralorTest")
            ' Zone 2 is Trusted Sites and zone 4 is Restricted Sites, so only 2 makes
            ' IsTrustedSite true.
            domain.SetValue("http", 2, RegistryValueKind.DWord)
            wildcard.SetValue("*", 2, RegistryValueKind.DWord)
            restricted.SetValue("*", 4, RegistryValueKind.DWord)
            ' A Ranges key matches by IP address through its ":Range" value. Here only https is
            ' mapped, so http on the same address is not trusted.
            range.SetValue(":Range", "10.20.30.40")
            range.SetValue("https", 2, RegistryValueKind.DWord)
        End Using

        Try
            Using manager As New Manager
                Assert.True(manager.IsTrustedSite("http://www.jalralor-test.example/setup.exe"))
                ' Only the "http" value exists on this host key, so https is not trusted.
                Assert.False(manager.IsTrustedSite("https://www.jalralor-test.example/"))
                Assert.False(manager.IsTrustedSite("http://other.jalralor-test.example/"))
                Assert.True(manager.IsTrustedSite("ftp://any.jalralor-all.example/"))
                Assert.False(manager.IsTrustedSite("http://www.jalralor-restricted.example/"))
                Assert.True(manager.IsTrustedSite("https://10.20.30.40/"))
                Assert.False(manager.IsTrustedSite("http://10.20.30.40/"))

                ' An unparsable URL fails inside the check and surfaces as a
                ' WindowsApplicationException with its error number, after the failure is recorded
                ' in SerializedException.
                Dim ex = Assert.Throws(Of WindowsApplicationException)(Function() manager.IsTrustedSite("not an url"))
                Assert.Equal(2000006, ex.ErrorNumber)
                Assert.NotEqual("", manager.SerializedException)
            End Using
        Finally
            ' Deleting each parent key also removes nested keys such as "www". False ignores keys
            ' that are missing, so cleanup still runs if creation stopped part-way.
            For Each lsKey In {"Domains\jalralor-test.example", "Domains\jalralor-all.example", "Domains\jalralor-restricted.example", "Ranges\JalralorTest"}
                Registry.CurrentUser.DeleteSubKeyTree(ZONEMAP & lsKey, False)
            Next
        End Try
    End Sub

End Class
