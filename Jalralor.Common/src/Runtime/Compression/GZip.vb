Imports Jalralor.Common.Runtime.Serialization

Imports System
Imports System.IO
Imports System.IO.Compression

Namespace Runtime.Compression

	Public Class GZip

        Private Const buffer_size As Integer = 10000


		Public Shared Sub Compress(ByVal inStream As Stream, ByRef outStream As FileStream)

			'Read the bytes from the incoming stream 
			Dim b(CInt(inStream.Length - 1)) As Byte
			inStream.Position = 0
			inStream.Read(b, 0, b.Length)
			inStream.Close()
			'Write the incoming bytes compressed into the output stream 
			Dim s As New GZipStream(outStream, CompressionMode.Compress, True)
			s.Write(b, 0, b.Length)
			s.Close()

		End Sub

		Public Shared Sub Compress(ByVal inStream As Stream, ByRef outStream As MemoryStream)

			'Read the bytes from the incoming stream 
			Dim b(CInt(inStream.Length - 1)) As Byte
			inStream.Position = 0
			inStream.Read(b, 0, b.Length)
			inStream.Close()

			'If destination stream is nothing then create a new one
			If outStream Is Nothing Then
				outStream = New MemoryStream()
			End If

			'Write the incoming bytes compressed into the output stream 
			Dim s As New GZipStream(outStream, CompressionMode.Compress, True)
			s.Write(b, 0, b.Length)
			s.Close()
		End Sub

        Public Shared Sub Compress(ByVal inStream As String, _
                ByRef base64SerializedObject As String)

            Dim oBuffer As MemoryStream = Nothing
            Dim oinStream As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(inStream))
            Compress(oinStream, oBuffer)

            BinaryFormatter.Serialize(Of MemoryStream)(oBuffer, base64SerializedObject)


            oBuffer.Close()
            oBuffer.Dispose()
            oinStream.Close()
            oinStream.Dispose()

        End Sub

		Public Shared Sub Compress(Of T)(ByVal input As T, ByRef serializedObject As Byte())

			Dim stream As MemoryStream

            BinaryFormatter.Serialize(Of T)(input, serializedObject)

            stream = New MemoryStream(serializedObject)
			Dim streamRet As New MemoryStream
            Compress(stream, streamRet)
			serializedObject = streamRet.ToArray()
			stream.Close()
			stream.Dispose()

			streamRet.Close()
			streamRet.Dispose()

        End Sub

		Public Shared Sub Decompress(Of T)(ByVal serializedObject As Byte(), _
										   ByRef output As T)

			Dim stream As New MemoryStream(serializedObject)
			Dim streamRet As New MemoryStream
			stream.Position = 0
			Decompress(stream, streamRet)
			serializedObject = streamRet.ToArray
			BinaryFormatter.Deserialize(Of T)(output, serializedObject)

		End Sub

		Public Shared Sub Decompress(ByVal base64SerializedObject As String, _
									 ByRef outStream As String)

			' Déserialisation de la chaine sérialisée  
			Dim stream As MemoryStream = Nothing

			BinaryFormatter.Deserialize(stream, base64SerializedObject)

			Dim streamRet As MemoryStream = Nothing
			Decompress(stream, streamRet)
			'
			' Read the uncompressed stream 
			'
            Dim objReader As New StreamReader(streamRet)
			outStream = objReader.ReadToEnd()

            objReader.Close()
            objReader.Dispose()

            stream.Close()
            stream.Dispose()

            streamRet.Close()
            streamRet.Dispose()

		End Sub

		Public Shared Sub Decompress(ByVal inStream As Stream, _
									 ByRef outStream As MemoryStream)

			' 
			' Read the incoming stream 
			'
			Dim outDataBytes As Byte() = Nothing
			inStream.Position = 0

			Dim zipstream As New GZipStream(inStream, CompressionMode.Decompress)

			ReadAllBytesFromStream(zipstream, outDataBytes)

			zipstream.Close()
			outStream = New MemoryStream(outDataBytes)
		End Sub

		'''  <summary> 
		'''  Attempt to read entire contents of stream </summary> 
		'''  <param name="stream">  stream to read </param> 
		'''  <param name="buffer">
		'''  buffer into which to read stream contents </param> 
		'''  <returns>  count of bytes successfully read </returns> 
        Private Shared Function ReadAllBytesFromStream(ByVal stream As Stream, _
                ByRef buffer As Byte()) As Int32


            Dim bytesRead As Integer = 0
            Dim totalBytesRead As Integer = 0

            ReDim buffer(buffer_size)


            Do

                bytesRead = stream.Read(buffer, totalBytesRead, buffer_size)

                If bytesRead = 0 Then
                    Exit Do
                End If


                totalBytesRead += bytesRead

                ReDim Preserve buffer(buffer.Length + buffer_size - 1)

            Loop

            ReDim Preserve buffer(totalBytesRead - 1)

            Return totalBytesRead


		End Function


	End Class

End Namespace
