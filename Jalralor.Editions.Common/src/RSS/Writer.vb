Namespace RSS
    ''' <summary>
    ''' Collects one channel header and an ordered set of items in memory, then writes them as an
    ''' RSS 2.0 document through an XmlTextWriter the caller supplies; nothing is written until
    ''' WriteRSSFeed is called.
    ''' </summary>
    Public Class Writer
#Region "RSS Item & Image Structures"
        ''' <summary>
        ''' Used both for the channel logo and for each item's picture; in both places the image
        ''' element is written only when URL is set, and Title and Link are optional children.
        ''' </summary>
        Public Structure RSSImage
            Public URL As String
            Public Title As String
            Public Link As String
        End Structure
        ''' <summary>
        ''' Items are stored boxed in the collection, so reading one back through Item returns a
        ''' copy; changing that copy leaves the stored item as it was.
        ''' </summary>
        Public Structure RSSItem
            Public Guid As String       '// global unique identifier
            Public Title As String      '// title
            Public Link As String       '// absolute link to content
            Public Creator As String    '// author email address
            Public Description As String '// content itself
            Public Image As RSSImage    '// Picture that can be displayed of the item
            ''' <summary>
            ''' May hold a Date, a value CDate can convert, Nothing or DBNull.Value; the last two
            ''' leave out the item's pubDate element.
            ''' </summary>
            Public PubDate As Object    '// Date Time of publishing
            Public Language As String   '// language, for format see VBScript "formatdatetime"
            Public CDATA As String      '// as CData Values like HTML should be displayed
        End Structure
#End Region

        ''' <summary>
        ''' Enthält die Anfangsdaten (Titel, Link, Beschreibung etc. (also die Voraussetzung für RSS-Daten)
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure RSSPrologue
            Public CDATA As String           ' // can hold special HTML
            Public Title As String           ' // Title of your site
            Public Link As String            ' // Link to be displayed for more info
            Public Category As String        ' // Some descriptions for Search Engines
            Public Description As String     ' // Your description
            Public Image As RSSImage                ' // Here is a logo shown with your prolog title and description
            Public Copyright As String           ' // Of this RSS Feed
            Public ManagingEditor As String      ' // E-mail Address
            ''' <summary>
            ''' Only Nothing leaves out the channel pubDate; any other value must convert through
            ''' CDate.
            ''' </summary>
            Public PubDate As Object             ' // RSS date of creation or last update
            ''' <summary>
            ''' Zero or a negative value leaves out the ttl element, and zero is the structure's
            ''' default.
            ''' </summary>
            Public TimeToLive As Long            ' // Live time of this feed in minutes on cache
            Public Language As String            ' // See VBScript FormatDateTime
        End Structure
        ''' <summary>
        ''' Starts as the default structure, with every string Nothing and TimeToLive 0, so a feed
        ''' written without setting Prologue has an empty channel header followed by the item
        ''' elements.
        ''' </summary>
        Friend pioPrologue As RSSPrologue
        ''' <summary>
        ''' A 1-based Microsoft.VisualBasic.Collection that keeps insertion order, which is the
        ''' order the items appear in the feed.
        ''' </summary>
        Private picolItems As New Collection
        ''' <summary>
        ''' Daten von Header und RSS Kanal
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Prologue() As RSSPrologue
            Get
                Prologue = pioPrologue
            End Get
            Set(ByVal Value As RSSPrologue)
                pioPrologue = Value
            End Set
        End Property
        ''' <summary>
        ''' Index: 1 based index
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default ReadOnly Property Item(ByVal index As Long) As RSSItem
            Get
                ' The default item, with every field Nothing, is returned when the index is past
                ' the end; with 3 items stored, index 4 gives this value.
                Item = CType(Nothing, RSSItem)

                If index <= picolItems.Count Then
                    If picolItems(index) IsNot Nothing Then
                        Item = CType(picolItems(index), RSSItem)
                    End If
                End If
            End Get
        End Property
        ''' <summary>
        ''' Gibt ein Item anhand seines Schlüssels zurück
        ''' </summary>
        ''' <param name="key"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default ReadOnly Property Item(ByVal key As String) As RSSItem
            Get
                Item = CType(Nothing, RSSItem)

                ' Because AddItem turns every Nothing string into an empty string, a returned
                ' Title of Nothing means the key was not found.
                If picolItems.Contains(key) Then
                    Item = CType(picolItems.Item(key), RSSItem)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the live internal collection, so anything added through it skips AddItem's
        ''' normalization; such entries must be RSSItem values with every string field set, because
        ''' WriteRSSFeed trims them without checking.
        ''' </summary>
        Public ReadOnly Property Items() As Collection
            Get
                Return picolItems
            End Get
        End Property

        Public Sub AddItem(ByVal oiRSSItem As RSSItem)
            ' An empty key stores the item without a key, so it can be reached only by index.
            AddItem(oiRSSItem, "")
        End Sub

        ''' <summary>
        ''' oiRSSItem is a ByVal copy of the structure, so the replacements below do not change the
        ''' caller's variable.
        ''' </summary>
        Public Sub AddItem(ByVal oiRSSItem As RSSItem, ByVal siKey As String)
            ' Each Nothing string becomes an empty string so WriteRSSFeed can call Trim on item
            ' fields directly; PubDate is left as it is because WriteRSSFeed tests it for Nothing
            ' and DBNull itself.
            If oiRSSItem.Guid Is Nothing Then
                oiRSSItem.Guid = ""
            End If
            If oiRSSItem.CDATA Is Nothing Then
                oiRSSItem.CDATA = ""
            End If
            If oiRSSItem.Creator Is Nothing Then
                oiRSSItem.Creator = ""
            End If
            If oiRSSItem.Description Is Nothing Then
                oiRSSItem.Description = ""
            End If
            If oiRSSItem.Image.URL Is Nothing Then
                oiRSSItem.Image.URL = ""
            End If
            If oiRSSItem.Image.Title Is Nothing Then
                oiRSSItem.Image.Title = ""
            End If
            If oiRSSItem.Image.Link Is Nothing Then
                oiRSSItem.Image.Link = ""
            End If
            If oiRSSItem.Language Is Nothing Then
                oiRSSItem.Language = ""
            End If
            If oiRSSItem.Link Is Nothing Then
                oiRSSItem.Link = ""
            End If
            If oiRSSItem.Title Is Nothing Then
                oiRSSItem.Title = ""
            End If

            ' A whitespace-only key counts as no key, and siKey itself must not be Nothing. A key
            ' that is already in the collection makes Collection.Add throw, and the item is not
            ' added.
            If siKey.Trim().Length > 0 Then
                picolItems.Add(oiRSSItem, siKey)
            Else
                picolItems.Add(oiRSSItem)
            End If
        End Sub

        ''' <summary>
        ''' Writes a complete document, including the XML declaration, so the writer must not have
        ''' written anything yet; the writer is not flushed or closed here, which is left to the
        ''' caller.
        ''' </summary>
        Public Sub WriteRSSFeed(ByRef ooXmlWriter As System.Xml.XmlTextWriter)
            ' Typed as RSSItem, so the loop unboxes each collection entry, and any entry of
            ' another type raises an InvalidCastException.
            Dim oiRSSItem As RSSItem
            '// Careful line order is important, check with RSS spec for hints

            With ooXmlWriter
                .WriteStartDocument()
                .WriteStartElement("rss")
                .WriteAttributeString("version", "2.0")
                ' Declares the content and dc prefixes that the content:encoded, dc:language and
                ' dc:creator elements below depend on.
                .WriteAttributeString("xmlns:content", Nothing, "http://purl.org/rss/1.0/modules/content/")
                .WriteAttributeString("xmlns:dc", Nothing, "http://purl.org/dc/elements/1.1/")
                .WriteStartElement("channel")

                '// header blok
                If pioPrologue.Title IsNot Nothing Then
                    ' Channel fields are tested only for Nothing, so an empty or whitespace string
                    ' still writes an empty element, unlike item fields, which are skipped when
                    ' blank after trimming.
                    .WriteElementString("title", pioPrologue.Title.Trim())
                End If
                If pioPrologue.Link IsNot Nothing Then
                    .WriteElementString("link", pioPrologue.Link.Trim())
                End If
                If pioPrologue.Description IsNot Nothing Then
                    .WriteElementString("description", pioPrologue.Description.Trim())
                End If
                If pioPrologue.ManagingEditor IsNot Nothing Then
                    .WriteElementString("managingEditor", pioPrologue.ManagingEditor.Trim())
                End If
                If pioPrologue.Copyright IsNot Nothing Then
                    .WriteElementString("copyright", pioPrologue.Copyright.Trim())
                End If
                If pioPrologue.Category IsNot Nothing Then
                    .WriteElementString("category", pioPrologue.Category.Trim())
                End If
                If pioPrologue.PubDate IsNot Nothing Then
                    ' Converted to UTC and formatted with the "r" (RFC 1123) pattern; a local time
                    ' of 14:30 at UTC+2 is written as 12:30 GMT.
                    .WriteElementString("pubDate", CDate(pioPrologue.PubDate).ToUniversalTime().ToString("r"))
                End If
                If pioPrologue.TimeToLive > 0 Then
                    .WriteElementString("ttl", pioPrologue.TimeToLive.ToString)
                End If
                If pioPrologue.Language IsNot Nothing Then
                    .WriteElementString("language", pioPrologue.Language.Trim())
                End If
                ' The channel image is written only when URL is set, and its title and link
                ' children are each written only when they are set.
                If pioPrologue.Image.URL IsNot Nothing Then
                    .WriteStartElement("image")
                    .WriteElementString("url", pioPrologue.Image.URL.Trim())
                    If pioPrologue.Image.Title IsNot Nothing Then
                        .WriteElementString("title", pioPrologue.Image.Title.Trim())
                    End If
                    If pioPrologue.Image.Link IsNot Nothing Then
                        .WriteElementString("link", pioPrologue.Image.Link.Trim())
                    End If
                    .WriteEndElement()
                End If
                If pioPrologue.CDATA IsNot Nothing Then
                    ' The channel CDATA text is written untrimmed; XmlTextWriter.WriteCData
                    ' rejects text that contains "]]>".
                    .WriteStartElement("content:encoded")
                    .WriteCData(pioPrologue.CDATA)
                    .WriteEndElement()
                End If

                '// for each item
                For Each oiRSSItem In picolItems
                    .WriteStartElement("item")

                    ' Each item field is written trimmed and only when it is not blank after
                    ' trimming.
                    If oiRSSItem.Guid.Trim().Length > 0 Then
                        .WriteElementString("guid", oiRSSItem.Guid.Trim())
                    End If
                    If oiRSSItem.Title.Trim().Length > 0 Then
                        .WriteElementString("title", oiRSSItem.Title.Trim())
                    End If
                    If oiRSSItem.Link.Trim().Length > 0 Then
                        .WriteElementString("link", oiRSSItem.Link.Trim())
                    End If
                    If oiRSSItem.Description.Trim().Length > 0 Then
                        .WriteElementString("description", oiRSSItem.Description.Trim())
                    End If
                    ' The DBNull test lets a value taken straight from a data row stand for no
                    ' date.
                    If oiRSSItem.PubDate IsNot Nothing AndAlso oiRSSItem.PubDate IsNot DBNull.Value Then
                        .WriteElementString("pubDate", CDate(oiRSSItem.PubDate).ToUniversalTime().ToString("r"))
                    End If
                    If oiRSSItem.Language.Trim().Length > 0 Then
                        ' Item language goes under the dc namespace, while the channel uses the
                        ' plain RSS language element.
                        .WriteElementString("dc:language", oiRSSItem.Language.Trim())
                    End If
                    If oiRSSItem.Creator.Trim().Length > 0 Then
                        .WriteElementString("dc:creator", oiRSSItem.Creator.Trim())
                    End If
                    If oiRSSItem.Image.URL.Trim().Length > 0 Then
                        .WriteStartElement("image")
                        .WriteElementString("url", oiRSSItem.Image.URL.Trim())
                        If oiRSSItem.Image.Title.Trim().Length > 0 Then
                            .WriteElementString("title", oiRSSItem.Image.Title.Trim())
                        End If
                        If oiRSSItem.Image.Link.Trim().Length > 0 Then
                            .WriteElementString("link", oiRSSItem.Image.Link.Trim())
                        End If
                        .WriteEndElement()
                    End If
                    ' Blankness is tested on the trimmed text, but the CDATA is written exactly as
                    ' given.
                    If oiRSSItem.CDATA.Trim().Length > 0 Then
                        .WriteStartElement("content:encoded")
                        .WriteCData(oiRSSItem.CDATA)
                        .WriteEndElement()
                    End If

                    .WriteEndElement()
                Next

                ' Closes channel and then rss, in that order, before WriteEndDocument ends the
                ' document.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndDocument()
            End With
        End Sub
    End Class
End Namespace
