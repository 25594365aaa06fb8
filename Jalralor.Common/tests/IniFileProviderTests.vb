Imports Jalralor.Common.Exceptions
Imports Jalralor.Common.SqlClient.ConnectionString.ProviderBase

' IniFileProvider reads through kernel32's GetPrivateProfileString, answered under Mono by the
' native stand-in in stubs/native.
<Collection("ConnectionStringProviders")>
Public Class IniFileProviderTests

    <Fact>
    Public Sub IniFileProvider_BuildsTheConnectionStringFromASection()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "bdd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' There are four sections: one with the full set of keys, one with a ready-made connection
        ' string, one without a server and one without a database.
        IO.File.WriteAllText(Path.Combine(folder, "bdd.ini"),
            "[Mediaplus]" & vbCrLf & "SQLServer=db01" & vbCrLf & "SQLPort=1433" & vbCrLf & "SQLDbName=MP" & vbCrLf &
            "SQLUserName=mplus" & vbCrLf & "SQLUserPassword=s3cret" & vbCrLf & "SQLCommandTimeOut=90" & vbCrLf &
            "[Direct]" & vbCrLf & "SQLCnxString=Data Source=db02;Initial Catalog=Other" & vbCrLf &
            "[NoServer]" & vbCrLf & "SQLDbName=MP" & vbCrLf &
            "[NoDatabase]" & vbCrLf & "SQLServer=db01" & vbCrLf)
        Dim config As String = Path.Combine(folder, "app.config")
        ' This configuration makes the ini provider the default and points it at the folder and
        ' file name.
        IO.File.WriteAllText(config, SqlClientTests.ProvidersConfig("ini",
            "<add name=""ini"" type=""Jalralor.Common.SqlClient.ConnectionString.Providers.IniFileProvider, Jalralor.Common"" filePath=""" & folder & """ fileName=""bdd.ini"" />"))
        Try
            ' The provider manager is shared static state. The xUnit collection this class shares
            ' with SqlClientTests keeps those tests from running in parallel.
            SqlConnectionStringProviderManager.SetConfigurationFile(config)
            Dim ini = SqlConnectionStringProviderManager.Current
            ' Server and port are joined as "db01,1433", SQLDbName becomes Initial Catalog and the
            ' password is masked.
            Assert.Equal("Data Source=db01,1433;Initial Catalog=MP;User ID=mplus;Password=********", ini.GetConnectionString("Mediaplus", True))
            ' The 90 comes from the SQLCommandTimeOut key of the section queried just before.
            Assert.Equal(90, ini.CommandTimeout)
            ' SQLCnxString is returned unchanged.
            Assert.Equal("Data Source=db02;Initial Catalog=Other", ini.GetConnectionString("Direct"))

            ' The specific code sits on the inner exception: 2205539 when the server is missing,
            ' 2205540 when the database is missing. An unknown section also gives 2205539.
            Dim noServer = Assert.Throws(Of BaseException)(Function() ini.GetConnectionString("NoServer"))
            Assert.Equal(2205539, CType(noServer.InnerException, BaseException).ErrorNumber)
            Dim noDatabase = Assert.Throws(Of BaseException)(Function() ini.GetConnectionString("NoDatabase"))
            Assert.Equal(2205540, CType(noDatabase.InnerException, BaseException).ErrorNumber)
            Dim absent = Assert.Throws(Of BaseException)(Function() ini.GetConnectionString("Absent"))
            Assert.Equal(2205539, CType(absent.InnerException, BaseException).ErrorNumber)

            IO.File.Delete(Path.Combine(folder, "bdd.ini"))
            ' Once the ini file is deleted, loading the same configuration fails, so the provider
            ' needs the file when the configuration is loaded.
            Assert.ThrowsAny(Of Exception)(Sub() SqlConnectionStringProviderManager.SetConfigurationFile(config))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
