' Plugs into .NET protected configuration. Encrypt takes a section node's outer XML, hands it to
' SimpleEncryption and wraps the result in an EncryptedData element. Decrypt reads that element's
' inner text back through SimpleEncryption and parses it as XML.
Imports System.Configuration
Namespace Security.Providers

    Public Class DataProtectionConfigurationProvider
        Inherits ProtectedConfigurationProvider

        Public Overrides Function Decrypt(ByVal encryptedNode As System.Xml.XmlNode) As System.Xml.XmlNode
            Dim oDataProtect = New Jalralor.Editions.Common.Security.Cryptography.SimpleEncryption()
            Dim strDecrypted As String = encryptedNode.InnerText
            ' LoadXml below parses this same variable, so after this call it must hold one
            ' well-formed XML element, or LoadXml throws.
            oDataProtect.Decrypt(strDecrypted)
            Dim lDecryptedXmlDoc = New System.Xml.XmlDocument()
            lDecryptedXmlDoc.PreserveWhitespace = True
            lDecryptedXmlDoc.LoadXml(strDecrypted)
            Return lDecryptedXmlDoc.DocumentElement
        End Function

        Public Overrides Function Encrypt(ByVal node As System.Xml.XmlNode) As System.Xml.XmlNode
            Dim odataProtect = New Jalralor.Editions.Common.Security.Cryptography.SimpleEncryption
            Dim strEncrypted As String = node.OuterXml
            odataProtect.Encrypt(strEncrypted)
            Dim lEncryptedXmlDoc = New System.Xml.XmlDocument()
            lEncryptedXmlDoc.PreserveWhitespace = True
            ' The string is spliced into markup without escaping, so any '<' or '&' in it makes
            ' LoadXml fail; Decrypt later reads it back through InnerText.
            lEncryptedXmlDoc.LoadXml("<EncryptedData>" + strEncrypted + "</EncryptedData>")
            Return lEncryptedXmlDoc.DocumentElement
        End Function

    End Class
End Namespace
