Imports Jalralor.Editions.Common.Security.Encryption

Namespace Security.Cryptography
<Serializable()> Public Class SimpleEncryption
    Private pioJALRALORException As JALRALORException

    ''' <summary>Constructeur par défaut</summary>
    ''' <remarks></remarks>
    Public Sub New()
        pioJALRALORException = New JALRALORException()
    End Sub

    ''' <summary>Méthode d'encryption</summary>
    ''' <param name="soValue">Valeur qui sera encryptée. 
    ''' Attention : cette valeur prend la valeur de sortie</param>
    ''' <returns>Code de retour de la fonction</returns>
    ''' <remarks> exemple d'appel :
    '''<code>
    '''  Dim oSimpleEncryption as New SimpleEncryption
    '''  Dim sumMeChaine as String = "InputString"
    '''  oSimpleEncryption.Encrypt (sumMeChaine)
    ''' </code>
    ''' </remarks> 
    Public Function Encrypt(ByRef soValue As String) As enuFunctionReturnState
        Dim eRetour As enuFunctionReturnState
        Dim oSymmetric As New Symmetric
        Dim ioDataToEncrypt As Data
        Dim ioEncryptedString As Data = Nothing

        ' Creation et alimentation de la variable à encrypter
        Try
            ioDataToEncrypt = New Data
            ioDataToEncrypt.Text = soValue
        Catch oException As Exception
            pioJALRALORException.Exception = oException
            pioJALRALORException.JALRALORErrorNumber = enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__SimpleEncryption__Encrypt__ProvidedStringNotValidToEncrypt
            Return enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__SimpleEncryption__Encrypt__ProvidedStringNotValidToEncrypt
        End Try

        ' Cryptage !!!!
        eRetour = oSymmetric.Encrypt(ioDataToEncrypt, ioEncryptedString)
        If eRetour <> enuFunctionReturnState._General_Traitement_OK Then
            pioJALRALORException = oSymmetric.Exception
            Return eRetour
        End If

        ' La variable de sortie de la fonction est égale à la valeur base64 de la variable cryptée.
        soValue = ioEncryptedString.Base64
        Return enuFunctionReturnState._General_Traitement_OK
    End Function

    ''' <summary>Méthode de décryption</summary>
    ''' <param name="soValue">Valeur qui sera décryptée. 
    ''' Attention : cette valeur prend la valeur de sortie</param>
    ''' <returns>Code de retour de la fonction</returns>
    ''' <remarks> exemple d'appel :
    '''<code>
    '''  Dim oSimpleEncryption as New SimpleEncryption
    '''  Dim sumMeChaine as String = "InputString"
    '''  oSimpleEncryption.Decrypt (sumMeChaine)
    ''' </code>
    ''' </remarks>
    Public Function Decrypt(ByRef soValue As String) As enuFunctionReturnState

        ' Declarations.
        Dim eRetour As enuFunctionReturnState
        Dim ioDataEncrypted As Data
        Dim oSymmetric As New Symmetric
        Dim ioDecryptedData As Data = Nothing

        ' Creation et alimentation de la variable encryptée
        Try
            ioDataEncrypted = New Data
            ioDataEncrypted.Base64 = soValue
        Catch oException As Exception
            pioJALRALORException.Exception = oException
            pioJALRALORException.JALRALORErrorNumber = enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__SimpleEncryption__Decrypt__ProvidedStringNotBase64
            Return enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__SimpleEncryption__Decrypt__ProvidedStringNotBase64
        End Try

        ' Décryptage !!
        eRetour = oSymmetric.Decrypt(ioDataEncrypted, ioDecryptedData)
        If eRetour <> enuFunctionReturnState._General_Traitement_OK Then
            pioJALRALORException = oSymmetric.Exception
            Return eRetour
        End If

        ' La variable de sortie de la fonction est égale à la valeur texte de la variable décryptée.
        soValue = ioDecryptedData.ToString
        Return enuFunctionReturnState._General_Traitement_OK
    End Function

    '============================================================================
    '= Propriétés publiques de la classe
    '============================================================================
    Public ReadOnly Property Exception() As JALRALORException
        Get
            Return Me.pioJALRALORException
        End Get
    End Property

End Class
End Namespace
