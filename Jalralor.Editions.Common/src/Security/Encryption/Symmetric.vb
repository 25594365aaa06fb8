Imports System.Security.Cryptography
Imports System.IO

Namespace Security.Encryption
  ''' <summary>
  ''' Encrypts and decrypts Data objects with Rijndael in CBC mode. The key is derived from the pass
  ''' phrase and salt, and the IV comes from InitVector. Failures are not thrown: each method
  ''' returns an error code and stores the cause in Exception.
  ''' </summary>
  Public Class Symmetric

    '============================================================================
    '= DECLARATIONS
    '============================================================================
    Private Const _InitVector As String = "IV_PLACEHOLDER16"
    Private Const _SaltValue As String = "SALT_PLACEHOLDER"
    Private Const _PassPhrase As String = "PASSPHRASE_PLACEHOLDER"
    ''' <summary>
    ''' Key size in bits. Divided by 8, it asks the derivation for 32 bytes, so the Rijndael key is
    ''' 256 bits.
    ''' </summary>
    Private Const _KeySize As Integer = 256
    ''' <summary>
    ''' Encrypt and Decrypt must run with the same iteration count, pass phrase, salt and IV. If any
    ''' of them differs, the derived key or IV differs and the ciphertext no longer decrypts.
    ''' </summary>
    Private Const _PasswordIteration As Integer = 2
    Private Const _HashAlgorithm As String = "SHA1"

    Private pioInitVector As Data
    Private pioPassPhrase As Data
    Private pioSaltValue As Data
    Private pioJALRALORException As JALRALORException

    '============================================================================
    '= Constructeurs
    '============================================================================
    Public Sub New()
      ' Every instance built this way uses the same built-in pass phrase, so any two of them can
      ' read each other's output.
      Me.New(_PassPhrase)
    End Sub

    ''' <summary>
    ''' The constants and the given pass phrase are wrapped in Data objects through Text. Later
    ''' calls read their Bytes, or ToString for the pass phrase.
    ''' </summary>
    Public Sub New(ByVal siPassPhrase As String)
      MyBase.New()
      pioJALRALORException = New JALRALORException
      pioInitVector = New Data
      pioInitVector.Text = _InitVector
      pioSaltValue = New Data
      pioSaltValue.Text = _SaltValue
      pioPassPhrase = New Data
      pioPassPhrase.Text = siPassPhrase
    End Sub

    '============================================================================
    '= PROPRIETES
    '============================================================================
    Public ReadOnly Property Exception() As JALRALORException
      Get
        Exception = pioJALRALORException
      End Get
    End Property

    ''' <summary>
    ''' The key is derived again on each Encrypt or Decrypt call, so a new pass phrase takes effect
    ''' on the next call.
    ''' </summary>
    Public Property PassPhrase() As Data
      Get
        PassPhrase = pioPassPhrase
      End Get
      Set(ByVal Value As Data)
        pioPassPhrase = Value
      End Set
    End Property

    Public Property SaltValue() As Data
      Get
        SaltValue = pioSaltValue
      End Get
      Set(ByVal Value As Data)
        pioSaltValue = Value
      End Set
    End Property

    ''' <summary>
    ''' These bytes are passed directly as the IV. RijndaelManaged defaults to a 128-bit block, so
    ''' the IV must be 16 bytes, or CreateEncryptor throws and the call returns its error code.
    ''' </summary>
    Public Property InitVector() As Data
      Get
        InitVector = pioInitVector
      End Get
      Set(ByVal Value As Data)
        pioInitVector = Value
      End Set
    End Property

    '============================================================================
    '= METHODES
    '============================================================================
    Public Function Encrypt(ByVal oiPlainText As Data, ByRef ooCipherText As Data) As enuFunctionReturnState
      Dim oDeriveBytesPass As Rfc2898DeriveBytes
      Dim yaDeriveBytesPass() As Byte
      Dim oRijndael As RijndaelManaged
      Dim oEncryptor As ICryptoTransform
      Dim oMemoryStream As MemoryStream
      Dim oCryptoStream As CryptoStream

      Try
        ooCipherText = New Data()

        ' Deriving is deterministic: the same pass phrase, salt and count always give the same 32
        ' key bytes.
        oDeriveBytesPass = New Rfc2898DeriveBytes(pioPassPhrase.ToString, pioSaltValue.Bytes, _PasswordIteration)
        yaDeriveBytesPass = oDeriveBytesPass.GetBytes(_KeySize \ 8)

        oRijndael = New RijndaelManaged
        ' Padding keeps its default PKCS7, so output length rounds up to the next multiple of 16.
        ' For example, 5 plaintext bytes give 16, and 16 give 32.
        oRijndael.Mode = CipherMode.CBC
        oEncryptor = oRijndael.CreateEncryptor(yaDeriveBytesPass, pioInitVector.Bytes)

        oMemoryStream = New MemoryStream
        oCryptoStream = New CryptoStream(oMemoryStream, oEncryptor, CryptoStreamMode.Write)
        oCryptoStream.Write(oiPlainText.Bytes, 0, oiPlainText.Bytes.Length)
        ' Writes the last padded block. Without this call, the final partial block would be
        ' missing from the stream.
        oCryptoStream.FlushFinalBlock()

        ooCipherText.Bytes = oMemoryStream.ToArray()

        oMemoryStream.Close()
        oCryptoStream.Close()

      Catch ex As Exception
        ' ooCipherText is left as the empty Data created above, so callers must check the return
        ' code before using it.
        pioJALRALORException = New JALRALORException(ex)
        pioJALRALORException.JALRALORErrorNumber = enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__Encryption__Symmetric__Encrypt__Error
        Return enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__Encryption__Symmetric__Encrypt__Error
      End Try

      Return enuFunctionReturnState._General_Traitement_OK
    End Function

    Public Function Decrypt(ByVal oiCipherText As Data, ByRef ooPlainText As Data) As enuFunctionReturnState
      Dim oDeriveBytesPass As Rfc2898DeriveBytes
      Dim yaDeriveBytesPass() As Byte
      Dim oiCount As Integer
      Dim oCryptoStream As CryptoStream
      Dim oDecryptor As ICryptoTransform
      Dim oMemoryStream As MemoryStream
      Dim oRijndael As RijndaelManaged

      Try

        ooPlainText = New Data()
        oDeriveBytesPass = New Rfc2898DeriveBytes(pioPassPhrase.ToString, pioSaltValue.Bytes, _PasswordIteration)
        yaDeriveBytesPass = oDeriveBytesPass.GetBytes(_KeySize \ 8)

        oRijndael = New RijndaelManaged
        oRijndael.Mode = CipherMode.CBC
        oDecryptor = oRijndael.CreateDecryptor(yaDeriveBytesPass, pioInitVector.Bytes)

        oMemoryStream = New MemoryStream(oiCipherText.Bytes)
        oCryptoStream = New CryptoStream(oMemoryStream, oDecryptor, CryptoStreamMode.Read)

        ' VB sizes arrays by upper bound, so a 32-byte ciphertext gives a 33-element buffer.
        ' Plaintext with its padding removed is never longer than the ciphertext, so it fits.
        Dim yaPlainText(oiCipherText.Bytes.Length) As Byte
        Dim iRead As Integer
        oiCount = 0
        ' CryptoStream may return fewer bytes than asked for, so reading continues until Read
        ' returns 0.
        Do
            iRead = oCryptoStream.Read(yaPlainText, oiCount, yaPlainText.Length - oiCount)
            oiCount += iRead
        Loop While iRead > 0
        ' Trims the buffer to the bytes actually read. For example, 20 bytes of plaintext from 32
        ' of ciphertext give indices 0 to 19, and oiCount 0 gives an empty array.
        ReDim Preserve yaPlainText(oiCount - 1)
        ooPlainText.Bytes = yaPlainText

        oMemoryStream.Close()
        oCryptoStream.Close()

      Catch ex As Exception
        ' A mismatched key, salt or IV can raise an exception during Read. It is reported here
        ' with the Decrypt error code.
        pioJALRALORException = New JALRALORException(ex)
        pioJALRALORException.JALRALORErrorNumber = enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__Encryption__Symmetric__Decrypt__Error
        Return enuFunctionReturnState.JALRALOR_Editions_Common_Cryptography__Encryption__Symmetric__Decrypt__Error
      End Try

      Return enuFunctionReturnState._General_Traitement_OK
    End Function
  End Class
End Namespace
