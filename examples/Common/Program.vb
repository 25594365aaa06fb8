' Example for the README: what Jalralor.Editions.Common and Jalralor.Common do,
' on input made here. Run: xvfb-run -a mono examples/Common/bin/Debug/CommonExample.exe
Imports System.IO
Imports Ed = Jalralor.Editions.Common
Imports Jc = Jalralor.Common
Imports Jalralor.Common.Extensions

Module Program

    Sub Main()
        ' Jalralor.Editions.Common: an exception with its Data and number, serialized to a string and back.
        Dim ex As New Ed.Exceptions.WindowsApplicationException("demo failure")
        ' The number and the Data entry are set before serializing, so the round trip below can
        ' show that both survive.
        ex.ErrorNumber = 2017720
        ' The value is read back below under the key "component".
        ex.AddDataValues("Office2010\Excel", "component")
        Dim text As String = Nothing
        ' Serialize and Deserialize fill their second argument, which is why both text and back
        ' start as Nothing.
        Ed.Runtime.Serialization.BinaryFormatter.Serialize(ex, text)
        Dim back As Ed.Exceptions.WindowsApplicationException = Nothing
        Ed.Runtime.Serialization.BinaryFormatter.Deserialize(back, text)
        ' Each printed field comes from the deserialized copy, not from ex.
        Console.WriteLine("Jalralor.Editions.Common exception: {0} #{1} component={2} machine={3}", back.Message, back.ErrorNumber, back.Data("component"), back.Computer.Name)

        ' Jalralor.Editions.Common: GZip and encryption round trips.
        Dim packed As String = Nothing, unpacked As String = Nothing
        ' A thousand identical characters compress to a short string. The printed line names that
        ' string's length in base64 characters and expects 1000 after decompressing.
        Ed.Runtime.Compression.GZip.Compress(New String("a"c, 1000), packed)
        Ed.Runtime.Compression.GZip.Decompress(packed, unpacked)
        Console.WriteLine("Jalralor.Editions.Common gzip: 1000 chars -> {0} base64 chars -> {1} chars", packed.Length, unpacked.Length)
        Dim secret As String = "Password=s3cret"
        Dim crypto As New Ed.Security.Cryptography.SimpleEncryption()
        ' Encrypt replaces the string in place, so secret prints as cipher text here. The same
        ' instance's Decrypt then turns it back.
        crypto.Encrypt(secret)
        Console.Write("Jalralor.Editions.Common encrypted: {0} ", secret)
        crypto.Decrypt(secret)
        Console.WriteLine("-> {0}", secret)

        ' Jalralor.Editions.Common: RSS feed.
        Dim feed As New Ed.RSS.Writer()
        feed.Prologue = New Ed.RSS.Writer.RSSPrologue With {.Title = "Mediaplus", .Link = "http://localhost/"}
        ' The item has no publication date: its PubDate is DBNull.
        feed.AddItem(New Ed.RSS.Writer.RSSItem With {.Title = "New exercises", .PubDate = DBNull.Value})
        Dim sw As New StringWriter()
        ' The feed is written through an XmlTextWriter over a StringWriter, so the whole XML ends
        ' up in sw.
        feed.WriteRSSFeed(New Xml.XmlTextWriter(sw))
        Console.WriteLine("Jalralor.Editions.Common rss: " & sw.ToString())

        ' Jalralor.Editions.Common: HTML trace listener, read back as HTML.
        Dim listener As New Ed.Diagnostics.TraceListeners.HtmlTraceListener()
        ' The listener is registered only around one warning and removed right after it, so its
        ' HTML holds just that trace.
        Trace.Listeners.Add(listener)
        Trace.TraceWarning("traced warning")
        Trace.Listeners.Remove(listener)
        Console.WriteLine("Jalralor.Editions.Common trace has the warning: {0}", listener.TraceBrowser.GetHtml().Contains("traced warning"))

        ' Jalralor.Editions.Common: INI/Langue (kernel32 INI calls, answered by the native stand-in in stubs/native).
        Dim folder As String = Path.Combine(Path.GetTempPath(), "langue-example")
        Directory.CreateDirectory(folder)
        ' The section and both keys are written here so that the Langue constructor below, given
        ' language 1, can read them back.
        File.WriteAllText(Path.Combine(folder, "langue.ini"), "[Langue_1]" & vbCrLf & "System_Globalization_CultureInfo_Code=fr-FR" & vbCrLf & "Titre=Bonjour" & vbCrLf)
        Dim langue As New Ed.Langue(folder, "langue.ini", 1)
        Console.WriteLine("Jalralor.Editions.Common langue: {0} {1}", langue.GlobalizationCultureInfoCode, langue.GetLNGValue("Titre"))

        ' Jalralor.Common: connection-string providers from a configuration file.
        Dim config As String = Path.Combine(folder, "providers.config")
        ' The provider targets localhost on port 1 with a two-second connect timeout, so the
        ' failed connection further down comes back fast.
        File.WriteAllText(config, "<configuration><configSections><section name=""Jalralor.Common.SqlClient.ConnectionString.Providers"" type=""Jalralor.Common.SqlClient.ConnectionString.ProviderBase.SqlConnectionStringProviderConfiguration, Jalralor.Common"" /></configSections>" &
            "<Jalralor.Common.SqlClient.ConnectionString.Providers default=""direct""><providers><add name=""direct"" type=""Jalralor.Common.SqlClient.ConnectionString.Providers.DirectProvider, Jalralor.Common"" connectionString=""Data Source=localhost,1;Initial Catalog=Mediaplus;User ID=mplus;Password=s3cret;Connect Timeout=2"" /></providers></Jalralor.Common.SqlClient.ConnectionString.Providers></configuration>")
        ' The configuration file has to be set before the manager is created, so that the manager
        ' picks the "direct" default provider from it.
        Jc.SqlClient.ConnectionString.ProviderBase.SqlConnectionStringProviderManager.SetConfigurationFile(config)
        Using manager As New Jc.SqlClient.SqlConnectionManager()
            Console.WriteLine("Jalralor.Common connection string: " & manager.GetConnectionString())
            ' No SQL Server here: the connection fails as the library reports it.
            Try
                manager.GetConnection()
            Catch sqlEx As Jc.Exceptions.SqlException
                ' The library wraps the connection failure: the number is its own, and the cause
                ' is in InnerException.
                Console.WriteLine("Jalralor.Common connection: error #{0}: {1}", sqlEx.ErrorNumber, sqlEx.InnerException.Message)
            End Try
        End Using

        ' Jalralor.Common: enum StringValue extension, as the stored-procedure parameters use it.
        Dim orderBy As New Jc.SqlClient.Parameters.OrderByClauseList(Of Jc.SqlClient.Enums.enuComparer)
        ' Each Add pairs a comparer with a sort direction. GetParametersValue prints the list in
        ' the form the stored procedures receive.
        orderBy.Add(Jc.SqlClient.Enums.enuComparer.HigherThan, Jc.SqlClient.Enums.enuOrder.Descending)
        Console.WriteLine("Jalralor.Common string values: {0} / order by {1}", Jc.SqlClient.Enums.enuComparer.LowerOrEquals.GetStringValue(), orderBy.GetParametersValue())
    End Sub

End Module
