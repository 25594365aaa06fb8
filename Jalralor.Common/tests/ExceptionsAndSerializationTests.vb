Imports Jalralor.Common.Exceptions
Imports Jalralor.Common.Runtime.Compression
Imports Jalralor.Common.Runtime.Serialization

Public Class ExceptionsAndSerializationTests

    ''' <summary>
    ''' Id starts at 5 so that a new Order has a known value to look for in Data.
    ''' </summary>
    Public Class Order
        Public Property Id As Integer = 5
        Public Property Lines As List(Of String)
    End Class

    <Fact>
    Public Sub WindowsApplicationException_RoundTripKeepsDataNumberAndSnapshot()
        Dim ex As New WindowsApplicationException("failed")
        ex.ErrorNumber = 2205541
        ' This copies Order's properties into Data under keys prefixed with "Order.", stored as
        ' strings; for example Id 5 becomes Data("Order.Id") = "5".
        ex.AddDataValues(New Order(), "Order")
        Dim text As String = Nothing
        ' This is the library's BinaryFormatter, which returns text through a ByRef argument. The
        ' round trip must keep ErrorNumber, Data and the Computer details captured when the
        ' exception was created.
        BinaryFormatter.Serialize(Of WindowsApplicationException)(ex, text)
        Dim back As WindowsApplicationException = Nothing
        BinaryFormatter.Deserialize(Of WindowsApplicationException)(back, text)
        Assert.Equal(2205541, back.ErrorNumber)
        Assert.Equal("5", back.Data("Order.Id"))
        Assert.Equal(Environment.MachineName, back.Computer.Name)
        Assert.Contains("Order.Id", back.ToString())
    End Sub

    <Fact>
    Public Sub BaseException_ReportsANullDataValue()
        Dim ex As New BaseException("failed")
        ex.Data.Add("outputFile", Nothing)
        ' A Nothing value is printed as nothing after "key : " and does not make ToString fail.
        Assert.Contains("outputFile : ", ex.ToString())
    End Sub

    <Fact>
    Public Sub XmlFormatterAndGZip_RoundTrips()
        Dim file As String = Path.Combine(Path.GetTempPath(), "order-" & Guid.NewGuid().ToString("N") & ".xml")
        Try
            ' The object is written to a file and then read back both through the file path and
            ' through the string path.
            XmlFormatter.Serialize(Of Order)(New Order With {.Id = 7, .Lines = New List(Of String) From {"a", "b"}}, file)
            Assert.Equal(7, XmlFormatter.Deserialize(Of Order)(file).Id)
            Assert.Equal(New String() {"a", "b"}, XmlFormatter.DeserializeString(Of Order)(IO.File.ReadAllText(file)).Lines.ToArray())
        Finally
            IO.File.Delete(file)
        End Try

        Dim packed As String = Nothing
        ' 3000 identical characters are packed into a string and must come back exactly.
        GZip.Compress(New String("z"c, 3000), packed)
        Dim unpacked As String = Nothing
        GZip.Decompress(packed, unpacked)
        Assert.Equal(New String("z"c, 3000), unpacked)
    End Sub

    <Fact>
    Public Sub BinaryFormatter_CorruptInput_ThrowsBaseException()
        Dim target As Order = Nothing
        ' Three bytes are not a valid serialized payload, and the failure surfaces as a
        ' BaseException.
        Assert.Throws(Of BaseException)(Sub() BinaryFormatter.Deserialize(Of Order)(target, Convert.ToBase64String(New Byte() {9, 9, 9})))
    End Sub

    <Fact>
    Public Sub BinaryFormatter_Deserialize_RefusesATypeNoMessageOfTheProgramCarries()
        Dim text As String = Nothing
        BinaryFormatter.Serialize(Of Text.StringBuilder)(New Text.StringBuilder("AU101"), text)
        Dim back As Text.StringBuilder = Nothing
        ' StringBuilder serializes without error, yet deserializing it is refused and the ByRef
        ' target keeps Nothing.
        Assert.Throws(Of BaseException)(Sub() BinaryFormatter.Deserialize(Of Text.StringBuilder)(back, text))
        Assert.Null(back)
    End Sub

End Class
