Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Runtime.Compression
Imports Jalralor.Editions.Common.Runtime.Serialization

Public Class SerializationTests

    ''' <summary>
    ''' Public class with a parameterless constructor and public read/write properties, which
    ''' XmlSerializer needs in order to write it and rebuild it.
    ''' </summary>
    Public Class Settings
        Public Property Name As String
        Public Property Count As Integer
        Public Property Items As List(Of String)
    End Class

    Private Shared Function Sample() As Settings
        Return New Settings With {.Name = "Excel", .Count = 67, .Items = New List(Of String) From {"AU101", "AU102"}}
    End Function

    <Fact>
    Public Sub XmlFormatter_FileAndStringRoundTrips()
        ' Unique file name under the temp folder. The Finally deletes it even when an assertion
        ' fails.
        Dim file As String = Path.Combine(Path.GetTempPath(), "xmlformatter-" & Guid.NewGuid().ToString("N") & ".xml")
        Try
            XmlFormatter.Serialize(Of Settings)(Sample(), file)
            Dim fromFile As Settings = XmlFormatter.Deserialize(Of Settings)(file)
            Assert.Equal("Excel", fromFile.Name)
            Assert.Equal(New String() {"AU101", "AU102"}, fromFile.Items.ToArray())

            ' The string form must read the same XML text that the file form wrote.
            Dim fromString As Settings = XmlFormatter.DeserializeString(Of Settings)(IO.File.ReadAllText(file))
            Assert.Equal(67, fromString.Count)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub XmlFormatter_MissingFileOrBadXml_ThrowsBaseExceptionWithInput()
        ' A missing file and malformed XML both surface as BaseException, carrying the offending
        ' input in Data under inputFile or xmlString. 2000417 is the missing-file number.
        Dim missing = Assert.Throws(Of BaseException)(Function() XmlFormatter.Deserialize(Of Settings)("/nonexistent/settings.xml"))
        Assert.Equal(2000417, missing.ErrorNumber)
        Assert.Equal("/nonexistent/settings.xml", missing.Data("inputFile"))
        Dim bad = Assert.Throws(Of BaseException)(Function() XmlFormatter.DeserializeString(Of Settings)("<Settings><Name>"))
        Assert.Equal("<Settings><Name>", bad.Data("xmlString"))
    End Sub

    <Fact>
    Public Sub XmlFormatter_DeserializeString_ReadsTheXmlOfAStringWriter()
        Dim sw As New StringWriter()
        ' XML written through a StringWriter declares UTF-16 encoding, and DeserializeString must
        ' still read it from the string.
        Call New Xml.Serialization.XmlSerializer(GetType(Settings)).Serialize(sw, Sample())
        Assert.Equal("Excel", XmlFormatter.DeserializeString(Of Settings)(sw.ToString()).Name)
    End Sub

    <Fact>
    Public Sub BinaryFormatter_ByteArrayRoundTrip()
        Dim bytes As Byte() = Nothing
        Dim list As New List(Of String) From {"a", "b"}
        ' This overload writes to a byte array instead of a string.
        BinaryFormatter.Serialize(Of List(Of String))(list, bytes)
        Dim back As List(Of String) = Nothing
        BinaryFormatter.Deserialize(Of List(Of String))(back, bytes)
        Assert.Equal(list, back)
    End Sub

    <Fact>
    Public Sub BinaryFormatter_Deserialize_RefusesATypeNoMessageOfTheProgramCarries()
        Dim text As String = Nothing
        ' Serializing a StringBuilder succeeds, but deserializing it is refused with BaseException
        ' and back stays Nothing. Only types carried by the program's messages are accepted.
        BinaryFormatter.Serialize(Of Text.StringBuilder)(New Text.StringBuilder("AU101"), text)
        Dim back As Text.StringBuilder = Nothing
        Assert.Throws(Of BaseException)(Sub() BinaryFormatter.Deserialize(Of Text.StringBuilder)(back, text))
        Assert.Null(back)
    End Sub

    <Fact>
    Public Sub GZip_StringAndObjectRoundTrips()
        ' 5000 identical characters compress well, and the accented character checks that
        ' non-ASCII text survives the string form.
        Dim text As String = New String("x"c, 5000) & " é fin"
        Dim packed As String = Nothing
        GZip.Compress(text, packed)
        Dim unpacked As String = Nothing
        GZip.Decompress(packed, unpacked)
        Assert.Equal(text, unpacked)

        Dim bytes As Byte() = Nothing
        ' The generic overload packs a whole object into bytes, and the long string inside the
        ' list must come back intact.
        GZip.Compress(Of List(Of String))(New List(Of String) From {"AU101", text}, bytes)
        Dim back As List(Of String) = Nothing
        GZip.Decompress(Of List(Of String))(bytes, back)
        Assert.Equal(text, back(1))
    End Sub

End Class
