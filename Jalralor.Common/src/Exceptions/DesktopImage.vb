' Captures the primary screen as JPEG bytes and keeps them in a serializable object so they can
' travel with an exception. TakeScreenshot draws the screen into a 32-bit bitmap, gets the JPEG
' codec and a single quality parameter from GetJpegEncoder, saves into a memory stream and copies
' the stream into the byte array. Until TakeScreenshot runs, the array is Nothing, which HasImage
' reports; the two accessors expose the stored bytes as they are.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Exceptions
    <Serializable()> Public Class DesktopImage
        ''' <summary>
        ''' Quality used by the parameterless overload; the JPEG encoder's quality scale runs from 0
        ''' to 100.
        ''' </summary>
        Private Const defaultQualityLevel As Integer = 30
        Private piabytDesktopImage() As Byte

#Region " Propriétés publiques "

        Public ReadOnly Property HasImage As Boolean
            Get
                Return Not IsNothing(Me.piabytDesktopImage)
            End Get
        End Property

#End Region

#Region " Méthodes publiques "

        Public Function ToByteArray() As Byte()
            ' Returns the stored array itself, so changes made by the caller affect this object;
            ' Nothing before any capture.
            Return Me.piabytDesktopImage
        End Function

        Public Function ToBase64String() As String
            ' Call only when HasImage is true: Convert.ToBase64String throws ArgumentNullException
            ' on a Nothing array.
            Return Convert.ToBase64String(Me.piabytDesktopImage)
        End Function

        Public Sub TakeScreenshot(ByVal qualityLevel As Integer)
            Dim DeskTopSize As Rectangle
            Dim ScreenShot As Bitmap
            Dim DesktopGraphic As Graphics
            Dim jpgEncoderParams As System.Drawing.Imaging.EncoderParameters
            Dim jpgEncoder As System.Drawing.Imaging.ImageCodecInfo
            Dim ms As System.IO.MemoryStream

            ' Only the primary display is captured; other monitors are not in the image.
            DeskTopSize = Screen.PrimaryScreen.Bounds
            ScreenShot = New Bitmap(DeskTopSize.Width, DeskTopSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            DesktopGraphic = System.Drawing.Graphics.FromImage(ScreenShot)
            DesktopGraphic.CopyFromScreen(DeskTopSize.X, DeskTopSize.Y, 0, 0, DeskTopSize.Size, CopyPixelOperation.SourceCopy)
            DesktopGraphic.Dispose()

            jpgEncoderParams = Nothing
            jpgEncoder = Nothing

            ' The encoder and its parameters come back through the ByRef arguments, which is why
            ' both are set to Nothing first.
            Me.GetJpegEncoder(qualityLevel, jpgEncoder, jpgEncoderParams)

            ms = New IO.MemoryStream

            ScreenShot.Save(ms, jpgEncoder, jpgEncoderParams)
            ScreenShot.Dispose()

            ' Sized to the encoded length, e.g. a 120000-byte JPEG gives indices 0 to 119999; the
            ' position is reset because Save leaves the stream at its end.
            ReDim Me.piabytDesktopImage(CInt(ms.Length) - 1)

            ms.Position = 0
            ms.Read(Me.piabytDesktopImage, 0, CInt(ms.Length))

        End Sub

        Public Sub TakeScreenshot()
            Me.TakeScreenshot(defaultQualityLevel)
        End Sub

#End Region

#Region " Méthodes privées "

        ''' <summary>
        ''' Builds a one-entry parameter set holding only the quality value and returns it together
        ''' with the JPEG codec through the ByRef arguments.
        ''' </summary>
        Private Sub GetJpegEncoder(ByVal qualityLevel As Integer, _
            ByRef imageCodecInfo As System.Drawing.Imaging.ImageCodecInfo, _
            ByRef encoderParameters As System.Drawing.Imaging.EncoderParameters)

            Dim imageEncoder As System.Drawing.Imaging.Encoder
            Dim jpgEncoderParam As System.Drawing.Imaging.EncoderParameter

            imageCodecInfo = Me.GetEncoderInfo("image/jpeg")
            imageEncoder = System.Drawing.Imaging.Encoder.Quality

            encoderParameters = New System.Drawing.Imaging.EncoderParameters(1)

            ' Save the image as a JPEG file with quality level.
            jpgEncoderParam = New System.Drawing.Imaging.EncoderParameter(imageEncoder, qualityLevel)

            encoderParameters.Param(0) = jpgEncoderParam
        End Sub

        ''' <summary>
        ''' Linear search of the installed encoders for an exact MIME type match; returns Nothing
        ''' when none matches.
        ''' </summary>
        Private Function GetEncoderInfo(ByVal mimeType As String) As System.Drawing.Imaging.ImageCodecInfo
            Dim _encoders() As Imaging.ImageCodecInfo
            Dim encoder As Imaging.ImageCodecInfo

            _encoders = Imaging.ImageCodecInfo.GetImageEncoders()

            For Each encoder In _encoders
                If encoder.MimeType = mimeType Then
                    Return encoder
                End If
            Next

            Return Nothing
        End Function

#End Region

    End Class
End Namespace
