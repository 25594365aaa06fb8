Imports System.IO
Imports System.IO.Compression

Namespace Runtime.Compression
    ''' <summary>
    ''' GZip helper methods
    ''' </summary>
    Public Class GZip
#Region "Compression Fields"
        Private Const buffer_size As Integer = 10000
#End Region

#Region "Compression methods"
        ''' <summary>
        ''' Compress a System.IO.Stream
        ''' </summary>
        ''' <param name="inStream"></param>
        ''' <param name="outStream"></param>
        ''' <remarks></remarks>
        Public Overloads Shared Sub Compress(ByVal inStream As Stream, _
                                ByRef outStream As FileStream)
            Dim databytes As Byte()
            Dim compressedStream As GZipStream

            'Read bytes from inStream.
            ReDim databytes(CInt(inStream.Length - 1))
            inStream.Position = 0
            inStream.Read(databytes, 0, databytes.Length)
            inStream.Close()

            compressedStream = New GZipStream(CType(outStream, Stream), CompressionMode.Compress, True)

            compressedStream.Write(databytes, 0, databytes.Length)
            compressedStream.Close()

        End Sub

        Public Overloads Shared Sub Compress(ByVal inStream As Stream, _
                                ByRef outStream As MemoryStream)
            Dim databytes As Byte()
            Dim compressedStream As GZipStream

            'Read bytes from inStream.
            ReDim databytes(CInt(inStream.Length - 1))
            inStream.Position = 0
            inStream.Read(databytes, 0, databytes.Length)
            inStream.Close()
            If outStream Is Nothing Then
                outStream = New System.IO.MemoryStream()
            End If
            compressedStream = New GZipStream(CType(outStream, Stream), CompressionMode.Compress, True)

            compressedStream.Write(databytes, 0, databytes.Length)
            compressedStream.Close()

        End Sub

        Public Overloads Shared Sub Compress(ByVal inStream As String, ByRef base64SerializedObject As String)
            Dim miStream As MemoryStream = Nothing
            Dim inMemoryStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(inStream))

            Compress(CType(inMemoryStream, System.IO.Stream), miStream)

            'The base64 serialized string of the byte which represents the memory stream.
            Runtime.Serialization.BinaryFormatter.Serialize(Of MemoryStream)(miStream, base64SerializedObject)

            miStream.Close()
            miStream.Dispose()
            inMemoryStream.Close()
            inMemoryStream.Dispose()
        End Sub

        Public Overloads Shared Sub Compress(Of T)(ByVal input As T, ByRef serializedObject As Byte())
            Dim outMemoryStream As MemoryStream
            Dim inMemoryStream As MemoryStream
            ' Serializes the object of any type and returns the binary array.
            Runtime.Serialization.BinaryFormatter.Serialize(Of T)(input, serializedObject)
            inMemoryStream = New MemoryStream(serializedObject)
            outMemoryStream = New MemoryStream()

            'Compress the inMemoryStream.
            Compress(CType(inMemoryStream, System.IO.Stream), outMemoryStream)

            'Set the out serializedObject byte[] to the array of the compressed memory stream.
            serializedObject = outMemoryStream.ToArray()
            inMemoryStream.Close()
            inMemoryStream.Dispose()
            outMemoryStream.Close()
            outMemoryStream.Dispose()
        End Sub

#End Region

#Region "Decompression methods"
        ''' <summary>
        ''' Decompress a stream
        ''' </summary>
        ''' <param name="serializedObject"></param>
        ''' <param name="output"></param>
        ''' <remarks></remarks>
        Overloads Shared Sub Decompress(Of T)(ByVal serializedObject As Byte(), ByRef output As T)
            Dim inMemoryStream As MemoryStream
            Dim outMemoryStream As MemoryStream
            'The in memory stream of the serializedObject.
            inMemoryStream = New MemoryStream(serializedObject)
            'To create the out memory stream to send to the decompress methods.
            outMemoryStream = New MemoryStream()
            inMemoryStream.Position = 0
            Decompress(CType(inMemoryStream, System.IO.Stream), outMemoryStream)
            'Set the serializedObject to the decompressed bytes.
            serializedObject = outMemoryStream.ToArray()
            Runtime.Serialization.BinaryFormatter.Deserialize(Of T)(output, serializedObject)
        End Sub

        Overloads Shared Sub Decompress(ByVal base64SerializedObject As String, ByRef outStream As String)
            Dim inMemoryStream As MemoryStream = Nothing
            Dim outMemoryStream As MemoryStream = Nothing
            Dim sr As StreamReader

            'First retrieve the inMemoryStream of the base64SerializedObject.
            Runtime.Serialization.BinaryFormatter.Deserialize(Of MemoryStream)(inMemoryStream, base64SerializedObject)

            Decompress(CType(inMemoryStream, System.IO.Stream), outMemoryStream)

            'Get the string from the out Memort Stream.
            sr = New StreamReader(outMemoryStream)
            outStream = sr.ReadToEnd()

            sr.Close()
            sr.Dispose()

            inMemoryStream.Close()
            inMemoryStream.Dispose()

            outMemoryStream.Close()
            outMemoryStream.Dispose()
        End Sub

        Public Overloads Shared Sub Decompress(ByVal inStream As Stream, _
                                ByRef outStream As MemoryStream)
            Dim outDataBytes As Byte() = Nothing
            Dim compressedStream As GZipStream

            inStream.Position = 0
            compressedStream = New GZipStream(inStream, CompressionMode.Decompress)

            ReadAllBytesFromStream(compressedStream, outDataBytes)

            compressedStream.Close()

            outStream = New MemoryStream(outDataBytes)
        End Sub

        ''' <summary>
        ''' Read All Bytes From Stream
        ''' </summary>
        ''' <param name="stream"></param>
        ''' <param name="buffer"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function ReadAllBytesFromStream(ByVal stream As Stream, _
            ByRef buffer As Byte()) As Integer
            'Use this method is used to read all bytes from a stream.
            Dim offset As Integer = 0
            Dim totalCount As Integer = 0
            Dim bytesRead As Integer
            ReDim buffer(buffer_size)

            While True
                bytesRead = stream.Read(buffer, offset, buffer_size)
                If bytesRead = 0 Then
                    Exit While
                End If
                offset += bytesRead
                totalCount += bytesRead
                ReDim Preserve buffer(buffer.Length + buffer_size - 1)
            End While
            ReDim Preserve buffer(totalCount - 1)

            Return totalCount
        End Function
#End Region

    End Class
End Namespace
