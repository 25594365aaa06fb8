' -- Fichiers inclus --
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Core

Namespace Tools
''' <summary>
''' Ensemble des constantes et méthodes destinées à faciliter l'utilisation des 
''' thèmes Office 2007
''' </summary>
''' <remarks>
''' </remarks>
Public Class OfficeTheme

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Enumérateur des différentes exceptions auquel peut faire appel cette classe
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each method has its own number, so a wrapped exception shows which step failed.
        ''' </summary>
        OfficeTheme_isEqualArrayPropertiesTheme_Error = 2179446
        OfficeTheme_isMedianTheme_Error = 2179447
        OfficeTheme_PropertyTheme_Error = 2179448
    End Enum

    ' ------------------------------------------------
    ' -- Constantes privées externalisables dans le --
    ' -- fichier de configuration de l'application  --
    ' ------------------------------------------------
    Private pioOfficeTheme As Array = Nothing

#Region "Constructeur"
    ''' <summary>
    ''' Constructeur par defaut
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Sub New()
    End Sub
#End Region

#Region "Accesseur"
    ''' <summary>
    ''' Renvoyer un tableau de tableau de propriétés par ordre décroissant de thèmes (celui en cours, 
    ''' celui par défaut)
    ''' </summary>
    ''' <param name="oTheme">Thème en cours</param>
    ''' <returns>Tableau 3D de propriétés</returns>
    ''' <remarks>
    ''' </remarks>
    Default Public Overloads ReadOnly Property getPropertiesTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array
        Get
            ' Builds new arrays and reads the theme through COM on every access.
            Return PropertyTheme(oTheme)
        End Get
    End Property
#End Region

#Region "Méthodes Publiques"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Fonction qui vérifié si un ensemble de propriétés est identiques à un autre 
    ''' </summary>
    ''' <param name="tarray1">Tableau a comparer</param>
    ''' <param name="tArray2">Tableau auquel comparer</param>
    ''' <returns>Vrai si les deux tableaux sont strictement identique, faux dans le cas contraire</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Function isEqualArrayPropertiesTheme(ByVal tarray1 As Array, _
                                                ByVal tArray2 As Array) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")

        Try


            'Vérification de l'égalité du thème Médian en plaçant un gestionnaire d'erreur
            For lThemeIndex As Integer = 0 To 2
                ' Expects the PropertyTheme layout: slot 0 holds twelve colors, and slots 1 and 2
                ' hold three font names each.
                If lThemeIndex = 0 Then
                    For lColorScheme As Integer = 0 To 11
                        ' Compares string forms, so an array holding Integer 255 matches one
                        ' holding "255". Stops at the first difference.
                        If CType(tarray1.GetValue(lThemeIndex), Array).GetValue(lColorScheme).ToString() <> CType(tArray2.GetValue(lThemeIndex), Array).GetValue(lColorScheme).ToString() Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "False")
                            Return False
                        End If
                    Next
                Else
                    For lFontScheme As Integer = 0 To 2
                        If CType(tarray1.GetValue(lThemeIndex), Array).GetValue(lFontScheme).ToString() <> _
                          CType(tArray2.GetValue(lThemeIndex), Array).GetValue(lFontScheme).ToString() Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "False")
                            Return False
                        End If
                    Next
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")
            ' Rethrown untouched so its own error number survives. Any other failure is wrapped
            ' with this method's number, for example an outer array shorter than 3, an inner array
            ' shorter than 12 or 3, or a Nothing entry.
            Throw
        Catch ex As Exception
            Dim jalralor As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isEqualArrayPropertiesTheme de la classe Tools", ex)
            jalralor.ErrorNumber = enuExceptionNumber.OfficeTheme_isEqualArrayPropertiesTheme_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")
            Throw jalralor
        End Try

        'en cas de succès
        TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "True")
        Return True

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Fonction identifiant si un thème et un thème Médian
    ''' </summary>
    ''' <param name="oTheme">thème en cours</param>
    ''' <returns>Vrai si thème médian, faux dans le cas contraire</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Function isMedianTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean

        'Déclaration des constantes ColorScheme et FontScheme
        Dim lColorScheme() As Integer = {0, 16777215, 5594999, 12836331, 13809300, 4686045, 8498085, 6075096, 10332027, 9211030, 1423095, 279664}
        ' Reference font names for language slots 1 to 3, in order.
        Dim sFontSchemeMajor() As String = {"Tw Cen MT", "Tw Cen MT Condensed", ""}
        ' The same array, not a copy, so changing an entry changes both the major and the minor
        ' reference.
        Dim sFontSchemeMinor() As String = sFontSchemeMajor

        'Initialisation des variables d'itération
        Dim lColorScheme2Index As Integer
        Dim lColorSchemeIndex As MsoThemeColorSchemeIndex
        Dim FontSchemeMajorIndex As Integer
        Dim FontSchemeMajorLanguage As MsoFontLanguageIndex
        Dim FontSchemeMinorIndex As Integer
        Dim FontSchemeMinorLanguage As MsoFontLanguageIndex

        TraceHelp.DebutTrace(Me.GetType.ToString, "isMedianTheme")

        Try

            'Vérification de l'égalité du thème Médian en plaçant un gestionnaire d'erreur

            'Vérification des propriétés ColorScheme 
            For lColorScheme2Index = 0 To 11
                ' The theme color collection starts at 1, so array index 0 maps to slot 1.
                lColorSchemeIndex = CType(lColorScheme2Index + 1, MsoThemeColorSchemeIndex)
                If oTheme.ThemeColorScheme.Colors(lColorSchemeIndex).RGB <> lColorScheme(lColorScheme2Index) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                    Return False
                End If
            Next

            'Vérification des propriétés FontScheme
            For FontSchemeMajorIndex = 0 To 2
                ' The font language index also starts at 1, so names 0 to 2 map to slots 1 to 3.
                FontSchemeMajorLanguage = CType(FontSchemeMajorIndex + 1, MsoFontLanguageIndex)
                If oTheme.ThemeFontScheme.MajorFont.Item(FontSchemeMajorLanguage).Name <> sFontSchemeMajor(FontSchemeMajorIndex) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                    Return False
                End If
            Next

            For FontSchemeMinorIndex = 0 To 2
                FontSchemeMinorLanguage = CType(FontSchemeMinorIndex + 1, MsoFontLanguageIndex)
                If oTheme.ThemeFontScheme.MinorFont.Item(FontSchemeMinorLanguage).Name <> sFontSchemeMinor(FontSchemeMinorIndex) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                    Return False
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme")
            ' Rethrown untouched. COM failures while reading the theme are wrapped with this
            ' method's number.
            Throw
        Catch ex As Exception
            Dim jalralor As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isMedianTheme de la classe Tools", ex)
            jalralor.ErrorNumber = enuExceptionNumber.OfficeTheme_isMedianTheme_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme")
            Throw jalralor
        End Try

        'En cas de succès, on retourne "True"
        TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "True")
        Return True

    End Function
#End Region

#Region "Méthodes Privées"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourner un tableau de tableau de trois tableaux de propriétés (color,fontscheme0
    ''' </summary>
    ''' <param name="oTheme">thème en cours</param>
    ''' <returns>Tableau à trois dimensions de propriétés, en commencant par les thèmes
    ''' courant puis par thème par défaut</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Private Function PropertyTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array

        ' In VB the bounds are upper bounds, so these arrays hold 13 and 4 elements. The last slot
        ' stays Nothing, and isEqualArrayPropertiesTheme never reads it because it stops at 11 and
        ' 2.
        Dim lColorScheme(12), sFontSchemeMajor(3), sFontSchemeMinor(3) As String
        Dim lColorSchemeIndex As MsoThemeColorSchemeIndex
        Dim FontSchemeLanguage As MsoFontLanguageIndex

        TraceHelp.DebutTrace(Me.GetType.ToString, "PropertyTheme")

        'Ajout de la gestion des exceptions
        Try
            'Récupération des propriétés ColorScheme 
            For lColorSchemeIndex = 0 To 11
                ' RGB is stored as decimal text, which is what isEqualArrayPropertiesTheme
                ' compares.
                lColorScheme(lColorSchemeIndex) = oTheme.ThemeColorScheme.Colors(lColorSchemeIndex + 1).RGB.ToString
            Next

            'Récupération des propriétés FontScheme mineur	et majeur
            For FontSchemeLanguage = 0 To 2
                sFontSchemeMajor(FontSchemeLanguage) = oTheme.ThemeFontScheme.MajorFont.Item(FontSchemeLanguage + 1).Name
            Next

            For FontSchemeLanguage = 0 To 2
                sFontSchemeMinor(FontSchemeLanguage) = oTheme.ThemeFontScheme.MinorFont.Item(FontSchemeLanguage + 1).Name
            Next

            Dim tContenuTemp As Array

            'instanciation du Tableau de Tableau de chaines de caractères de dimension 3
            tContenuTemp = Array.CreateInstance(GetType(Object), 3)

            'On remplit tdocs de toutes les données
            tContenuTemp.SetValue(lColorScheme, 0)
            tContenuTemp.SetValue(sFontSchemeMajor, 1)
            tContenuTemp.SetValue(sFontSchemeMinor, 2)
            TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme", "Tableau des propriétés")

            Return tContenuTemp

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme")
            Throw
        Catch ex As Exception
            ' Any failure other than WindowsApplicationException is wrapped with this method's
            ' number.
            Dim jalralor As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction PropertyTheme de la classe Tools", ex)
            jalralor.ErrorNumber = enuExceptionNumber.OfficeTheme_PropertyTheme_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme")
            Throw jalralor
        End Try
    End Function
#End Region

End Class
End Namespace
