' Defines an exception base class that carries an integer error number and a DesktopImage type
' that can travel with exceptions. BaseException keeps the error number through serialization by
' writing and reading it under a fixed key, and its ToString lays out the type name, message,
' number, Data entries and the first inner exception as indented text. WebServerException only
' forwards its constructors to BaseException. DesktopImage captures the primary screen, encodes it
' as JPEG and keeps the bytes in one field, which is then handed out as a byte array or a Base64
' string.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text

Namespace Exceptions

    ''' <summary>
    ''' Classe de base pour les exceptions JALRALOR   
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class BaseException
        Inherits Exception

#Region "Declaration"

        ''' <summary>
        ''' Stays 0 unless ErrorNumber is set; it is saved under the key "pinErrorNumber", which the
        ''' serialization constructor and GetObjectData must both use.
        ''' </summary>
        Protected pinErrorNumber As Integer
        ''' <summary>
        ''' Placeholders are {0} line break, {1} message, {2} error number, {3} Data block, {4}
        ''' inner-exception block and {5} full type name, so the argument order in ToString must
        ''' match this.
        ''' </summary>
        Private Const toStringFormat As String = "Exception Type : {5}{0}Message : {1}{0}Numéro JALRALOR : {2}{0}Data :{0}{3}{0}Inner Exception :{0}{4}"

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()

        End Sub

        Public Sub New(message As String)
            MyBase.New(message)

        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Numéro erreur JALRALOR
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Property ErrorNumber As Integer
            Get
                Return pinErrorNumber
            End Get
            Set(value As Integer)
                pinErrorNumber = value
            End Set
        End Property

#End Region

#Region "Public"

        ''' <summary>
        ''' Builds the Data block and the inner-exception block first, then fills the template; when
        ''' Data is empty or there is no inner exception, the headings still appear with nothing
        ''' under them, and only the direct inner exception is described.
        ''' </summary>
        Public Overloads Function ToString() As String

            Dim strRetour As String

            Dim dataBuilder As StringBuilder = New StringBuilder
            Dim innerExceptionBuilder As StringBuilder = New StringBuilder
            Dim key As String

            For Each key In Me.Data.Keys
                ' Each entry becomes two tabs, key, " : ", value and a line break, e.g. key "User"
                ' with value 5 gives a tab, a tab, then "User : 5" and CRLF.
                dataBuilder.AppendFormat("{1}{1}{2} : {3}{0}", vbCrLf, vbTab, key, Me.Data.Item(key).ToString)
            Next

            If Not (Me.InnerException Is Nothing) Then
                ' The type, message and stack trace go on separate double-tab lines; an inner
                ' exception that was never thrown has no stack trace, so that field comes out
                ' blank.
                innerExceptionBuilder.AppendFormat("{1}{1}Type : {2}{0}{1}{1}Message : {3}{0}{1}{1}StackTrace : {4}{0}", vbCrLf, vbTab, Me.InnerException.GetType.ToString, Me.InnerException.Message, Me.InnerException.StackTrace)
            End If

            ' Example: message "Echec" with ErrorNumber 12, no Data and no inner exception gives
            ' the type line, "Message : Echec", "Numéro JALRALOR : 12", then the empty "Data :"
            ' and "Inner Exception :" sections.
            strRetour = String.Format(toStringFormat, vbCrLf, Me.Message, Me.ErrorNumber.ToString, dataBuilder.ToString, innerExceptionBuilder.ToString, Me.GetType.FullName)

            Return strRetour

        End Function

#End Region

#Region "Serialization"

        ' Constructeur adapte pour la surcharge de GetObjectData (voir methode ci dessous)
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ' The base constructor restores the standard exception fields before the extra number
            ' is read back.
            MyBase.New(info, context)
            If Not info Is Nothing Then
                ' Reads the value stored by GetObjectData under the same key.
                pinErrorNumber = CType(info.GetValue("pinErrorNumber", Type.GetType("System.Int32")), Integer)
            End If
        End Sub

        ' Surcharge de la methode pour insertion des champs supplementaires
        <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
        Public Overloads Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' The base fields are written first so that a subclass calling this override still
            ' gets the standard exception state plus the error number.
            MyBase.GetObjectData(info, context)
            info.AddValue("pinErrorNumber", pinErrorNumber)
        End Sub


#End Region

    End Class

#Region "Classes Creees par Nous"

    ''' <summary>
    ''' Classe specifique aux exceptions liees aux services WebServices
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class WebServerException
        Inherits BaseException

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Classe permettant l'encapsulation de l'écran de bureau.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class DesktopImage
        ''' <summary>
        ''' JPEG quality used by the parameterless TakeScreenshot, on the encoder's 0 to 100 scale.
        ''' </summary>
        Private Const defaultQualityLevel As Integer = 30
        ''' <summary>
        ''' Encoded JPEG bytes; Nothing until TakeScreenshot completes, which is what HasImage
        ''' tests.
        ''' </summary>
        Private piabytDesktopImage() As Byte

#Region "Properties"

        Public ReadOnly Property HasImage As Boolean
            Get
                Return Not (IsNothing(piabytDesktopImage))
            End Get
        End Property

#End Region

#Region "Methodes Publiques"

        Public Function ToByteArray() As Byte()
            ' Returns the field itself, so a caller that changes the array changes the stored
            ' image.
            Return piabytDesktopImage
        End Function

        Public Function ToBase64String() As String
            ' Convert.ToBase64String throws ArgumentNullException when no image was taken, so
            ' check HasImage first.
            Return Convert.ToBase64String(piabytDesktopImage)
        End Function

        ''' <summary>
        ''' Permet de récupérer une image du bureau
        ''' </summary>
        ''' <param name="qualityLevel"></param>
        ''' <remarks></remarks>
        Public Sub TakeScreenshot(qualityLevel As Integer)
            Dim myImage As Bitmap
            Dim bounds As Rectangle
            Dim graph As Graphics
            Dim myImageEncoderParameters As Imaging.EncoderParameters
            Dim imageCodecInfo As Imaging.ImageCodecInfo
            Dim myMemoryStream As MemoryStream

            ' Only the primary monitor is captured.
            bounds = Screen.PrimaryScreen.Bounds

            myImage = New Bitmap(bounds.Width, bounds.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
            graph = Graphics.FromImage(myImage)

            ' Copies from the screen's top-left corner into the bitmap at 0,0, covering the whole
            ' screen size.
            graph.CopyFromScreen(bounds.X, bounds.Y, 0, 0, bounds.Size, CopyPixelOperation.SourceCopy)
            graph.Dispose()

            myImageEncoderParameters = Nothing
            imageCodecInfo = Nothing
            ' Both variables are filled through ByRef parameters.
            GetJpegEncoder(qualityLevel, imageCodecInfo, myImageEncoderParameters)

            myMemoryStream = New MemoryStream()
            myImage.Save(myMemoryStream, imageCodecInfo, myImageEncoderParameters)
            ' An upper bound of Length minus 1 gives exactly Length bytes, e.g. a 48000-byte JPEG
            ' fills indices 0 to 47999.
            ReDim Me.piabytDesktopImage(CInt(myMemoryStream.Length) - 1)
            ' Save leaves the position at the end of the stream, so it must be rewound or Read
            ' would copy nothing.
            myMemoryStream.Position = 0
            myMemoryStream.Read(Me.piabytDesktopImage, 0, CInt(myMemoryStream.Length))
            myMemoryStream.Dispose()
            myImage.Dispose()

        End Sub

        Public Sub TakeScreenshot()
            TakeScreenshot(defaultQualityLevel)
        End Sub

#End Region

#Region "Methodes Privates"

        ''' <summary>
        ''' Builds one Quality parameter; the value is passed as Long because the quality encoder
        ''' parameter takes a 64-bit value.
        ''' </summary>
        Private Sub GetJpegEncoder(qualityLevel As Integer, ByRef imageCodecInfo As Imaging.ImageCodecInfo, ByRef encoderParameters As Imaging.EncoderParameters)
            imageCodecInfo = GetEncoderInfo("image/jpeg")
            Dim encoder As System.Drawing.Imaging.Encoder = Drawing.Imaging.Encoder.Quality
            encoderParameters = New Drawing.Imaging.EncoderParameters(1)
            Dim encoderParameter As New Drawing.Imaging.EncoderParameter(encoder, CType(qualityLevel, Long))
            encoderParameters.Param(0) = encoderParameter
        End Sub

        ''' <summary>
        ''' Linear search over the installed encoders by exact MIME string; returns Nothing when
        ''' none matches.
        ''' </summary>
        Private Function GetEncoderInfo(mimeType As String) As Imaging.ImageCodecInfo
            Dim imageEncoders() As Imaging.ImageCodecInfo
            Dim imageEncoder As System.Drawing.Imaging.ImageCodecInfo

            imageEncoders = Drawing.Imaging.ImageCodecInfo.GetImageEncoders()

            For Each imageEncoder In imageEncoders
                If imageEncoder.MimeType = mimeType Then Return imageEncoder
            Next

            Return Nothing
        End Function

#End Region

    End Class

#End Region

End Namespace
