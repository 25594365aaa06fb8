Imports System.Text
Imports System.Text.Encoding

Namespace Security.Encryption
    ''' <summary>
    ''' Provides a convenient way to store byte data that may have string, Hex, or Base64 representations
    ''' </summary>
    ''' <example><code>
    ''' Dim d As New Data()
    ''' d.Bytes = SomeMethodThatReturnsBytes()
    ''' 
    ''' WriteMessage( d.Hex, d.Base64, d.Text )
    '''
    ''' Dim dd As new Data( System.Text.ASCIIEncoding.ASCII.GetBytes( "Hello World" ))
    ''' 
    ''' WriteMessage( dd.Hex, dd.Base64, dd.Text )
    ''' </code></example>
    Public Class Data
        ''' <summary>
        ''' Stays Nothing until assigned. The Hex and Base64 setters also store Nothing, not an
        ''' empty array, when given an empty string.
        ''' </summary>
        Private piabytData() As Byte
        ''' <summary>
        ''' Used only by Text. Hex, Base64 and Bytes read and write the raw bytes without any
        ''' encoding.
        ''' </summary>
        Private pioEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")

        Private pioJALRALORException As New JALRALORException
        ''' <summary>
        ''' Default ctor, which initializes Bytes to null
        ''' </summary>
        Public Sub New()
            ' NOP
        End Sub
        ''' <summary>
        ''' Ctor that takes an array of bytes
        ''' </summary>
        ''' <param name="abytiValue">An array of bytes to be represented by the current instance of Data</param>
        Public Sub New(ByVal abytiValue() As Byte)
            ' The caller's array is kept by reference, not copied, so later changes to it show
            ' through this instance.
            Me.Bytes = abytiValue
        End Sub


        ''' <summary>
        ''' Retourne la propriété Exception de l'objet
        ''' </summary>
        Public ReadOnly Property Exception() As JALRALORException
            Get
                ' Returns the same instance on every call for the life of this Data object.
                Return pioJALRALORException
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the value of Bytes expressed as a string in the current Encoding
        ''' </summary>
        ''' <value>a String which can be encoded into Bytes</value>
        ''' <returns>An empty string if Bytes is null, else a String decoded from Bytes</returns>
        Public Property Text() As String
            Get
                ' A null array reads as "". An empty array also reads as "", through GetString.
                If (piabytData Is Nothing) Then
                    Return ""
                End If

                ' The first zero byte ends the text and anything after it is dropped. For example,
                ' {65, 66, 0, 67} reads as "AB", so Text only round-trips data with no embedded
                ' zeros.
                Dim i As Integer = Array.IndexOf(piabytData, CType(0, Byte))

                If (i >= 0) Then
                    ' Inside this class, Encoding resolves to the instance property, not
                    ' System.Text.Encoding, so this honours any encoding set on the instance.
                    Return Encoding.GetString(piabytData, 0, i)
                End If

                Return Encoding.GetString(piabytData)

            End Get
            Set(ByVal value As String)
                ' A null value makes GetBytes throw ArgumentNullException. No terminating zero is
                ' appended.
                piabytData = Encoding.GetBytes(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the value of Bytes expressed in Hexadecimal.
        ''' </summary>
        ''' <value>a String which can be HexDecimal decoded into Bytes</value>
        ''' <returns>An empty string if Bytes is null, else a String encoded from Bytes</returns>
        Public Property Hex() As String
            Get
                Return Utils.ToHex(piabytData)
            End Get
            Set(ByVal value As String)
                ' An empty or null string stores Nothing. Input that is not hex raises
                ' FormatException, and the previous bytes are kept.
                piabytData = Utils.FromHex(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the value of Bytes expressed as an array of Bytes
        ''' </summary>
        ''' <value>an array of Bytes which can be used by Hex, Base64, and Text</value>
        ''' <returns>The current array of Bytes</returns>
        Public Property Bytes() As Byte()
            Get
                ' Returns the stored array itself, so edits made by the caller change this
                ' instance.
                Return piabytData
            End Get
            Set(ByVal value As Byte())
                piabytData = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the value of Bytes as a Base64 encoded string.
        ''' </summary>
        ''' <value>a string which can be Base64 decoded into Bytes</value>
        ''' <returns>An empty string if Bytes is null; else a String encoded from Bytes</returns>
        Public Property Base64() As String
            Get
                Return Utils.ToBase64(piabytData)
            End Get
            Set(ByVal value As String)
                ' Invalid Base64 raises FormatException and leaves the previous bytes in place.
                piabytData = Utils.FromBase64(value)
            End Set
        End Property

        ''' <summary>
        ''' Strongly typed ToString()
        ''' </summary>
        ''' <returns>Identical data to Text</returns>
        Public Overloads Function ToString() As String
            ' Overloads is not Overrides, so a call through an Object reference runs
            ' Object.ToString instead.
            Return Me.Text
        End Function

#Region "region : Encoding"

        ''' <summary>
        ''' System.Text.Encoding used to encode and decode the Text String
        ''' </summary>
        Public Property Encoding() As System.Text.Encoding
            Get
                Return Me.pioEncoding
            End Get
            Set(ByVal value As System.Text.Encoding)
                ' Stored bytes are not converted. Text simply decodes the same bytes with the new
                ' encoding, and a Nothing encoding makes Text throw.
                Me.pioEncoding = value
            End Set
        End Property

#End Region


    End Class

End Namespace
