Namespace Security.Encryption
    ''' <summary>
    ''' Friend, so these helpers can only be called from inside this assembly.
    ''' </summary>
    Friend Class Utils
        ''' <summary>
        ''' Two uppercase digits per byte, padded with a leading zero. For example, {10, 255} gives
        ''' "0AFF".
        ''' </summary>
        Private Const _HexFormat As String = "{0:X2}"
        ''' <summary>
        ''' Formats a byte array into a Hex string
        ''' </summary>
        ''' <param name="abytiData">Data to be formatted</param>
        ''' <returns>Hex string, or empty string if abytiData is null</returns>
        Friend Shared Function ToHex(ByVal abytiData() As Byte) As String
            Dim by As Byte
            Dim sb As New System.Text.StringBuilder()

            ' An empty array gives "", the same as Nothing. FromHex maps "" back to Nothing, not
            ' to an empty array.
            If (abytiData Is Nothing) OrElse (abytiData.Length = 0) Then
                Return ""
            End If

            For Each by In abytiData
                sb.Append(String.Format(_HexFormat, by))
            Next

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Decodes a Hex string into a byte array
        ''' </summary>
        ''' <param name="siData">String of Hex-encoded data</param>
        ''' <returns>Byte array, or null if siData is null or empty</returns>
        Friend Shared Function FromHex(ByVal siData As String) As Byte()
            Dim pabytReturn() As Byte
            Dim i As Integer
            Dim iLen As Integer

            If (siData Is Nothing) OrElse (siData.Length = 0) Then
                Return Nothing
            End If

            Dim x As Exception

            Try
                ' Convert.ToInt32 rounds halves to even. Six characters give 3 bytes. Five give
                ' 2.5, which becomes 2, so the last character is ignored. Seven give 3.5, which
                ' becomes 4, and the fourth Substring runs past the end.
                iLen = Convert.ToInt32(CDbl(siData.Length) / 2)
                ReDim pabytReturn(iLen - 1)

                For i = 0 To iLen - 1
                    pabytReturn(i) = Convert.ToByte(siData.Substring(i * 2, 2), 16)
                Next

                Return pabytReturn

            Catch x

                ' Any failure is rethrown as FormatException, including out-of-range substrings
                ' and non-hex digits. The message carries the whole input and the original
                ' exception text, but InnerException is not set.
                Throw New FormatException("The provided string does not appear to be Hex encoded:" & Environment.NewLine & siData & Environment.NewLine & x.ToString())

            End Try
        End Function

        ''' <summary>
        ''' Decodes a Base64-encoded string into a byte array
        ''' </summary>
        ''' <param name="siData">String of Base64-encoded data</param>
        ''' <returns>Byte array or null if siData is null or empty</returns>
        Friend Shared Function FromBase64(ByVal siData As String) As Byte()
            If (siData Is Nothing) OrElse (siData.Length = 0) Then
                Return Nothing
            End If

            ' Only FormatException is rewrapped here. Other exceptions pass through unchanged.
            Try
                Return Convert.FromBase64String(siData)

            Catch x As FormatException
                Throw New FormatException("The provided string does not appear to be Base64 encoded:" & Environment.NewLine & siData & Environment.NewLine & x.ToString())

            End Try
        End Function

        ''' <summary>
        ''' Formats a byte array as a Base64-encoded string
        ''' </summary>
        ''' <param name="abytiData">Data to be formatted</param>
        ''' <returns>Base64 string, or empty string if abytiData is Null</returns>
        Friend Shared Function ToBase64(ByVal abytiData() As Byte) As String
            ' Mirrors ToHex: both Nothing and an empty array give "".
            If (abytiData Is Nothing) OrElse (abytiData.Length = 0) Then
                Return ""
            End If

            Return Convert.ToBase64String(abytiData)
        End Function
    End Class
End Namespace
