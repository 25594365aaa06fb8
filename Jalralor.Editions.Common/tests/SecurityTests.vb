Imports Jalralor.Editions.Common.Security.Cryptography
Imports Jalralor.Editions.Common.Security.Encryption
Imports Jalralor.Editions.Common.Security.Providers

Public Class SecurityTests

    <Fact>
    Public Sub SimpleEncryption_RoundTrip()
        ' Encrypt and Decrypt rewrite the ByRef string in place. They report the outcome as an
        ' enuFunctionReturnState value rather than by throwing.
        Dim crypto As New SimpleEncryption()
        Dim value As String = "Data Source=srv;Password=secret"
        Assert.Equal(enuFunctionReturnState._General_Traitement_OK, crypto.Encrypt(value))
        Assert.NotEqual("Data Source=srv;Password=secret", value)
        Assert.Equal(enuFunctionReturnState._General_Traitement_OK, crypto.Decrypt(value))
        Assert.Equal("Data Source=srv;Password=secret", value)
    End Sub

    <Fact>
    Public Sub SimpleEncryption_CorruptString_ReturnsErrorStates()
        Dim crypto As New SimpleEncryption()
        ' There are two distinct failure states. Text that is not base64 is refused before
        ' decryption. Valid base64 that is no ciphertext fails inside the symmetric decryption,
        ' whose exception is kept on crypto.Exception.
        Dim notBase64 As String = "not base64 !"
        Assert.Equal(enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__SimpleEncryption__Decrypt__ProvidedStringNotBase64, crypto.Decrypt(notBase64))
        Dim notCipher As String = Convert.ToBase64String(New Byte() {1, 2, 3, 4, 5})
        Assert.Equal(enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__Encryption__Symmetric__Decrypt__Error, crypto.Decrypt(notCipher))
        Assert.NotNull(crypto.Exception.Exception)
    End Sub

    <Fact>
    Public Sub Symmetric_WrongPassPhrase_DoesNotGiveThePlainText()
        Dim cipher As Data = Nothing
        ' The cipher Data exposes the same bytes as Base64 and as Hex, so decryption may start
        ' from either form.
        Assert.Equal(enuFunctionReturnState._General_Traitement_OK, New Symmetric("first phrase").Encrypt(New Data With {.Text = "Quiz answer 42"}, cipher))
        Dim plain As Data = Nothing
        Assert.Equal(enuFunctionReturnState._General_Traitement_OK, New Symmetric("first phrase").Decrypt(New Data With {.Base64 = cipher.Base64}, plain))
        Assert.Equal("Quiz answer 42", plain.Text)

        Dim wrong As Data = Nothing
        ' A wrong pass phrase may either report an error state or produce other text, so the
        ' assertion accepts both outcomes.
        Dim state = New Symmetric("other phrase").Decrypt(New Data With {.Hex = cipher.Hex}, wrong)
        Assert.True(state <> enuFunctionReturnState._General_Traitement_OK OrElse wrong.Text <> "Quiz answer 42")
    End Sub

    <Fact>
    Public Sub Symmetric_DecryptGivesBackTheBytesAndNoMore()
        ' Bytes 0 and 255 check that arbitrary binary data survives. The equality checks that
        ' decryption returns exactly these four bytes.
        Dim bytes As Byte() = {7, 0, 255, 42}
        Dim cipher As Data = Nothing
        Assert.Equal(enuFunctionReturnState._General_Traitement_OK, New Symmetric("first phrase").Encrypt(New Data(bytes), cipher))
        Dim plain As Data = Nothing
        Assert.Equal(enuFunctionReturnState._General_Traitement_OK, New Symmetric("first phrase").Decrypt(cipher, plain))
        Assert.Equal(bytes, plain.Bytes)
    End Sub

    <Fact>
    Public Sub DataProtectionConfigurationProvider_EncryptsAndDecryptsASection()
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml("<connectionStrings><add name=""Main"" connectionString=""Data Source=srv;Password=secret"" /></connectionStrings>")
        Dim provider As New DataProtectionConfigurationProvider()
        ' Encrypt returns an EncryptedData node in which the password text no longer appears.
        ' Decrypt must rebuild the section's XML exactly.
        Dim encrypted As Xml.XmlNode = provider.Encrypt(doc.DocumentElement)
        Assert.Equal("EncryptedData", encrypted.Name)
        Assert.DoesNotContain("secret", encrypted.OuterXml)
        Dim decrypted As Xml.XmlNode = provider.Decrypt(encrypted)
        Assert.Equal(doc.DocumentElement.OuterXml, decrypted.OuterXml)
    End Sub

End Class
