Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Core

Namespace Tools
''' <summary>
''' Reconnaissance des thèmes Office 2010 appliqués aux présentations
''' </summary>
Public Class OfficeTheme

    Private Enum enuExceptionNumber As Integer
        OfficeTheme_isUrbainTheme_Error = 2179447
    End Enum

    ''' <summary>
    ''' Fonction identifiant si un thème est le thème Urbain : ses douze couleurs (dans l'ordre de
    ''' MsoThemeColorSchemeIndex, en RGB tel qu'Office le renvoie) et ses polices de titre et de
    ''' corps (emplacements de langue 1 à 3).
    ''' </summary>
    ''' <param name="oTheme">thème en cours</param>
    ''' <returns>Vrai si thème Urbain, faux dans le cas contraire</returns>
    Public Function isUrbainTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean

        Dim lColorScheme() As Integer = {0, 16777215, 5653570, 14606046, 9065555, 8814659, 10702240, 2975172, 4021643, 11899484, 12431207, 7645378}
        Dim sFontSchemeMajor() As String = {"Trebuchet MS", "", ""}
        Dim sFontSchemeMinor() As String = {"Georgia", "", ""}
        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "isUrbainTheme")

        Try
            For i = 0 To 11
                If oTheme.ThemeColorScheme.Colors(CType(i + 1, MsoThemeColorSchemeIndex)).RGB <> lColorScheme(i) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isUrbainTheme", "False")
                    Return False
                End If
            Next

            For i = 0 To 2
                If oTheme.ThemeFontScheme.MajorFont.Item(CType(i + 1, MsoFontLanguageIndex)).Name <> sFontSchemeMajor(i) OrElse
                   oTheme.ThemeFontScheme.MinorFont.Item(CType(i + 1, MsoFontLanguageIndex)).Name <> sFontSchemeMinor(i) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isUrbainTheme", "False")
                    Return False
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isUrbainTheme")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isUrbainTheme de la classe Tools", ex)
            oException.ErrorNumber = enuExceptionNumber.OfficeTheme_isUrbainTheme_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "isUrbainTheme")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "isUrbainTheme", "True")
        Return True

    End Function

End Class
End Namespace
