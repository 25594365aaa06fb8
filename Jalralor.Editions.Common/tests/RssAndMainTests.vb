Imports Jalralor.Editions.Common.RSS

Public Class RssAndMainTests

    <Fact>
    Public Sub Writer_WritesChannelAndItems()
        Dim feed As New Writer()
        ' The title's surrounding spaces are expected to be trimmed in the written channel.
        Dim prologue As New Writer.RSSPrologue With {.Title = " Mediaplus ", .Link = "http://localhost/", .Description = "News", .TimeToLive = 60}
        feed.Prologue = prologue
        ' The second argument is a key: the item can later be fetched by feed("r1"). CDATA is
        ' written as the encoded element of the RSS content module namespace.
        feed.AddItem(New Writer.RSSItem With {.Title = "Release", .Link = "http://localhost/r", .PubDate = New Date(2024, 1, 2), .CDATA = "<b>new</b>"}, "r1")
        ' DBNull.Value as PubDate means no date, so this item gets no pubDate element.
        feed.AddItem(New Writer.RSSItem With {.Title = "Second", .PubDate = DBNull.Value})

        Dim sw As New StringWriter()
        Dim xw As New Xml.XmlTextWriter(sw)
        feed.WriteRSSFeed(xw)
        ' Flush before reading the StringWriter so that output still buffered in the XmlTextWriter
        ' is included.
        xw.Flush()

        Dim rss = XDocument.Parse(sw.ToString())
        Dim channel = rss.Root.Element("channel")
        Assert.Equal("2.0", rss.Root.Attribute("version").Value)
        Assert.Equal("Mediaplus", channel.Element("title").Value)
        Assert.Equal("60", channel.Element("ttl").Value)
        Dim items = channel.Elements("item").ToList()
        Assert.Equal(2, items.Count)
        Assert.Equal("Release", items(0).Element("title").Value)
        Assert.Equal("<b>new</b>", items(0).Element(XName.Get("encoded", "http://purl.org/rss/1.0/modules/content/")).Value)
        Assert.Null(items(1).Element("pubDate"))
        Assert.Equal("Release", feed("r1").Title)
    End Sub

    <Fact>
    Public Sub Writer_WritesDatesInRfc822AndNoneForAnItemWithout()
        ' The time is marked UTC, so the expected GMT text below does not depend on the machine's
        ' time zone.
        Dim released As New Date(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc)
        Dim feed As New Writer()
        feed.Prologue = New Writer.RSSPrologue With {.Title = "Mediaplus", .PubDate = released}
        feed.AddItem(New Writer.RSSItem With {.Title = "Release", .PubDate = released})
        feed.AddItem(New Writer.RSSItem With {.Title = "Undated"})

        Dim sw As New StringWriter()
        Dim xw As New Xml.XmlTextWriter(sw)
        feed.WriteRSSFeed(xw)
        xw.Flush()

        Dim channel = XDocument.Parse(sw.ToString()).Root.Element("channel")
        Assert.Equal("Tue, 02 Jan 2024 10:00:00 GMT", channel.Element("pubDate").Value)
        Dim items = channel.Elements("item").ToList()
        Assert.Equal("Tue, 02 Jan 2024 10:00:00 GMT", items(0).Element("pubDate").Value)
        Assert.Null(items(1).Element("pubDate"))
    End Sub

    <Fact>
    Public Sub Main_ConstantsAndDateConversions()
        Dim common As New Main()
        ' The default indexer maps an enuConstantesList value to its text. JalralorNbMinPerDay has
        ' none and reads as an empty string.
        Assert.Equal("|", common(enuConstantesList.Plugin_Separator_Major))
        Assert.Equal("param.ini", common(enuConstantesList.AdminParam_FileName))
        Assert.Equal("", common(enuConstantesList.JalralorNbMinPerDay))

        Dim text As String = Nothing
        ' The result comes back through the ByRef text, with a point as decimal separator.
        ' Converting it back gives the same date and time.
        common.ConvertDateToJALRALORDbl(New Date(2000, 1, 1, 12, 0, 0), text)
        Assert.Equal("36526.5", text)
        Dim back As Date
        common.ConvertJALRALORDblToDate("36526.5", back)
        Assert.Equal(New Date(2000, 1, 1, 12, 0, 0), back)

        Dim folder As String = "C:\Data"
        ' CheckPathSyntax edits the ByRef folder in place, adding the trailing backslash a
        ' physical path needs.
        common.CheckPathSyntax(folder, enuTypePath.Physical)
        Assert.Equal("C:\Data\", folder)
    End Sub

End Class
