' Stand-in for Microsoft Office (Office shared library, Microsoft.Office.Core): not the real product; only the members this project calls.
' The theme of a stand-in document: twelve colours and the major/minor fonts. A new theme holds the
' values of the default "Office" theme as the components themselves list them; the stand-in
' application changes them where a theme is applied.
Namespace Microsoft.Office.Core

    Public Class OfficeTheme
        Public ReadOnly Property ThemeColorScheme As New ThemeColorScheme
        Public ReadOnly Property ThemeFontScheme As New ThemeFontScheme
    End Class

    Public Class ThemeColorScheme
        Private ReadOnly _colors As ThemeColor() = {
            New ThemeColor(0), New ThemeColor(16777215), New ThemeColor(8210719), New ThemeColor(14806254),
            New ThemeColor(12419407), New ThemeColor(5066944), New ThemeColor(5880731), New ThemeColor(10642560),
            New ThemeColor(13020235), New ThemeColor(4626167), New ThemeColor(16711680), New ThemeColor(8388736)}

        Public Function Colors(ByVal Index As MsoThemeColorSchemeIndex) As ThemeColor
            Return _colors(CInt(Index) - 1)
        End Function
    End Class

    Public Class ThemeColor
        Public Sub New(ByVal rgb As Integer)
            Me.RGB = rgb
        End Sub
        Public Property RGB As Integer
    End Class

    Public Class ThemeFontScheme
        Public ReadOnly Property MajorFont As New ThemeFonts("Cambria")
        Public ReadOnly Property MinorFont As New ThemeFonts("Calibri")
    End Class

    Public Class ThemeFonts
        Private ReadOnly _fonts As ThemeFont()

        Public Sub New(ByVal latin As String)
            _fonts = {New ThemeFont(latin), New ThemeFont(""), New ThemeFont("")}
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As MsoFontLanguageIndex) As ThemeFont
            Get
                Return _fonts(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class ThemeFont
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public Property Name As String
    End Class

End Namespace
