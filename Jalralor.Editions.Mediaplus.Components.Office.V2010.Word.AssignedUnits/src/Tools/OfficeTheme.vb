' Reads a Word theme's twelve color-scheme RGB values and its major and minor font names. It
' either copies them into a nested array or checks them against fixed reference tables.
' PropertyTheme builds a three-element Object array of strings (colors, major fonts, minor fonts),
' which callers reach through the default indexed property. isEqualArrayPropertiesTheme compares
' two such arrays slot by slot, while the three checker functions read the same slots straight
' from the theme and compare them with local constant tables. Every method brackets its work with
' TraceHelp.DebutTrace and FinTrace, and turns unexpected exceptions into a
' WindowsApplicationException carrying its own error number.
Namespace Tools
    ''' <Projet>
    ''' Office.2010
    ''' </Projet>
    ''' <Nomtest>
    ''' Tools
    ''' <summary>
    ''' Classe contenant les propriétés du thème à retourner
    ''' </summary>
    Public Class OfficeTheme

#Region "Déclaration des énumérés"
        ''' <summary>
        ''' Each value is assigned to WindowsApplicationException.ErrorNumber in the generic Catch
        ''' of the matching method, so a caller can tell which method of this class failed.
        ''' </summary>
        Private Enum enuExceptionNumber
            OfficeTheme_isEqualArrayPropertiesTheme_Error = 2203413
            OfficeTheme_isOpulentTheme_Error = 2203414
            OfficeTheme_IsVerveThemeOpulentColorAspectFont_Error = 2203415
            OfficeTheme_PropertyTheme_Error = 2203416
            OfficeTheme_isOfficeTheme_Error = 2203417
        End Enum

#End Region

#Region "Déclaration des constantes"

#End Region

#Region "Déclaration des variables privées"
        ''' <summary>
        ''' Tableau des propriétés du thème
        ''' </summary>
        Private pioOfficeTheme As Array = Nothing
#End Region


#Region "Déclaration des variables publiques"

#End Region

#Region "Déclaration des propriétés publiques"
        ''' <summary>
        ''' retourne le tableau de proprietes d'un thème
        ''' </summary>
        Default Public ReadOnly Property getPropertiesTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array

            Get
                ' As the Default property, it is invoked as instance(theme); each access builds a
                ' fresh array through PropertyTheme and nothing is cached in the instance.
                Return PropertyTheme(oTheme)
            End Get
        End Property

#End Region

#Region "Implémentation des fonctions publiques"

        ''' <summary>
        ''' vérifie si deux tableaux sont identiques
        ''' </summary>
        ''' <param name="tarray1">array1 Array</param>
        ''' <param name="tArray2">array2 Array</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Exception levée 
        ''' par la fonction.</exception>
        Public Function isEqualArrayPropertiesTheme(ByVal tarray1 As Array, ByVal tArray2 As Array) As Boolean
            ' DebutTrace indents the trace output and every Return and Catch path below calls
            ' FinTrace to unindent, so any new exit path must also call FinTrace or later trace
            ' lines stay shifted.
            TraceHelp.DebutTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme")

            Try

                ' Both arguments are expected in the shape PropertyTheme builds: outer index 0
                ' holds colors, compared on slots 0 to 11, and outer indexes 1 and 2 hold font
                ' names, compared on slots 0 to 2; slot 12 of colors and slot 3 of fonts are never
                ' compared.
                For i1 As Integer = 0 To 2
                    If i1 = 0 Then
                        For i2 As Integer = 0 To 11
                            ' Values are compared through ToString, so PropertyTheme output is
                            ' compared as decimal text; a Nothing slot or an inner array shorter
                            ' than the loop bound throws and ends in the generic Catch as a
                            ' WindowsApplicationException.
                            If Not DirectCast(tarray1.GetValue(i1), Array).GetValue(i2).ToString = DirectCast(tArray2.GetValue(i1), Array).GetValue(i2).ToString Then

                                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme", "False")
                                ' The first differing slot ends the comparison, so later slots are
                                ' not read.
                                Return False
                            End If
                        Next
                    Else
                        For i2 As Integer = 0 To 2
                            If Not DirectCast(tarray1.GetValue(i1), Array).GetValue(i2).ToString = DirectCast(tArray2.GetValue(i1), Array).GetValue(i2).ToString Then

                                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme", "False")
                                Return False
                            End If
                        Next
                    End If
                Next

                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme", "True")

                Return True
            Catch wExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme")
                Throw
            Catch ex As Exception
                'Si erreur, erreur lancée par une utilisation inappropriée de la fonction
                Dim weApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant l'appel de la fonction isEqualArrayPropertiesTheme de la classe Tools", ex)
                ' Any other exception is wrapped with the original as inner exception, and this
                ' method's number is set so the failing method can be identified.
                weApp.ErrorNumber = enuExceptionNumber.OfficeTheme_isEqualArrayPropertiesTheme_Error
                ' The error is written before FinTrace unindents, so it appears at the nesting
                ' level of this method's trace.
                System.Diagnostics.Trace.TraceError("Error : " & weApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "isEqualArrayPropertiesTheme")
                Throw weApp
            End Try
        End Function

        ''' <summary>
        ''' Retourne True si le thème en cours est opulent, Falase sinon
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Exception levée 
        ''' par la fonction.</exception>
        Public Function isOpulentTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean
            TraceHelp.DebutTrace(Me.GetType().ToString(), "isOpulentTheme")

            ' The value at position i is compared with scheme slot i + 1, so positions 0 to 11 map
            ' to MsoThemeColorSchemeIndex values 1 to 12.
            Dim tOpulentcolors() As Integer = _
                {0, 16777215, 10108849, 15591412, _
                 6831544, 12281516, 3566814, 3782393, _
                  10776015, 4034042, 6741759, 12947668}

            ' Entries are compared with the font names at language indexes 1 to 3; VB string
            ' equality treats Nothing and an empty string as equal, so a Name of Nothing also
            ' matches an empty entry.
            Dim tOpulentMajorFont() As String = {"Trebuchet MS", "", ""}
            ' This assigns the same array reference, so the minor font is tested against exactly
            ' the names used for the major font.
            Dim tOpulentMinorFont() As String = tOpulentMajorFont

            Try
                'couleur
                For i As Integer = 0 To 11
                    ' Colors are checked first, then major font, then minor font, and the first
                    ' mismatch returns False without reading the rest of the theme.
                    If Not oTheme.ThemeColorScheme.Colors(CType(i + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB = tOpulentcolors(i) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isOpulentTheme", "False")
                        Return False
                    End If
                Next
                'major font
                For i As Integer = 0 To 2
                    ' The loop index is converted to the language index enumeration with the same
                    ' + 1 offset as the color loop.
                    If Not oTheme.ThemeFontScheme.MajorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name = tOpulentMajorFont(i) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isOpulentTheme", "False")
                        Return False
                    End If
                Next

                'minor font
                For i As Integer = 0 To 2
                    If Not oTheme.ThemeFontScheme.MinorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name = tOpulentMinorFont(i) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isOpulentTheme", "False")
                        Return False
                    End If
                Next
                TraceHelp.FinTrace(Me.GetType().ToString(), "isOpulentTheme", "True")

                Return True
            Catch wExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "isOpulentTheme")
                Throw
            Catch ex As Exception
                'Si erreur, erreur lancée par une utilisation inappropriée de la fonction
                Dim weApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant l'appel de la fonction isOpulentTheme de la classe Tools", ex)
                weApp.ErrorNumber = enuExceptionNumber.OfficeTheme_isOpulentTheme_Error
                System.Diagnostics.Trace.TraceError("Error : " & weApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "isOpulentTheme")
                Throw weApp
            End Try
        End Function

        ''' <summary>
        ''' vérifie si les propriétés 'couleur, police majeure, police mineure) du thème en cours est identique
        ''' à l'aspect du thème 'verve'
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Exception levée 
        ''' par la fonction.</exception>
        Public Function IsVerveThemeOpulentColorAspectFont(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean()
            'cette fonction permet de vérifier si les propriétés Color, MjorFont,MinorFont) du thème en cours 
            'est identique aux propriétés du thème Agrami
            Dim tOpulentcolors() As Integer = _
                {0, 16777215, 10108849, 15591412, _
                 6831544, 12281516, 3566814, 3782393, _
                  10776015, 4034042, 6741759, 12947668}

            ' These are the reference names for this check; as in isOpulentTheme, the minor font
            ' array is the same reference, so both font groups expect the same three names.
            Dim tOpulentMajorFont() As String = {"Verdana", "", ""}
            Dim tOpulentMinorFont() As String = tOpulentMajorFont

            ' Unlike isOpulentTheme, all three flags start True and a group's flag is cleared on
            ' any mismatch without stopping, so the groups are reported separately: matching
            ' colors, a differing major font and a matching minor font give {True, False, True}.
            Dim vTabReturn() As Boolean = {True, True, True}
            TraceHelp.DebutTrace(Me.GetType().ToString(), "IsVerveThemeOpulentColorAspectFont")

            Try
                'couleur
                For i As Integer = 0 To 11
                    ' A mismatch does not leave the loop, so all twelve colors and all six font
                    ' names are read on every call.
                    If Not oTheme.ThemeColorScheme.Colors(CType(i + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB = tOpulentcolors(i) Then
                        vTabReturn(0) = False
                    End If
                Next


                'major font
                For i As Integer = 0 To 2
                    If Not oTheme.ThemeFontScheme.MajorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name = tOpulentMajorFont(i) Then
                        vTabReturn(1) = False
                    End If
                Next

                'minor font
                For i As Integer = 0 To 2
                    If Not oTheme.ThemeFontScheme.MinorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name = tOpulentMinorFont(i) Then
                        vTabReturn(2) = False
                    End If
                Next
                TraceHelp.FinTrace(Me.GetType().ToString(), "IsVerveThemeOpulentColorAspectFont", "vTabReturn")

                ' A new three-element array is returned on each call, index 0 for colors, 1 for
                ' major font and 2 for minor font.
                Return vTabReturn
            Catch wExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "IsVerveThemeOpulentColorAspectFont")
                Throw
            Catch ex As Exception
                'Si erreur, erreur lancée par une utilisation inappropriée de la fonction
                Dim weApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant l'appel de la fonction IsVerveThemeOpulentColorAspectFont de la classe Tools", ex)
                weApp.ErrorNumber = enuExceptionNumber.OfficeTheme_IsVerveThemeOpulentColorAspectFont_Error
                System.Diagnostics.Trace.TraceError("Error : " & weApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "IsVerveThemeOpulentColorAspectFont")
                Throw weApp
            End Try
        End Function

#End Region

#Region "Implémentation des fonctions privées"
        ''' <summary>
        ''' Retourne les propriétés d'un thème
        ''' </summary>
        ''' <param name="oTheme">l'objet thème</param>
        ''' <returns>tableau de proprietes Array</returns>
        ''' <remarks></remarks>
        ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Exception levée 
        ''' par la fonction.</exception>
        Private Function PropertyTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array

            ' VB array declarations give the upper bound, so tabColors has 13 elements (0 to 12)
            ' and each font array has 4; only 0 to 11 and 0 to 2 are filled, leaving the last slot
            ' Nothing. As String applies to all three arrays.
            Dim tabColors(12), tabMajorFont(3), tabMinorFont(3) As String

            TraceHelp.DebutTrace(Me.GetType().ToString(), "PropertyTheme")

            Try
                'la police majeure et mineure
                For iColorItem As _
                      Microsoft.Office.Core.MsoThemeColorSchemeIndex = 0 To 11
                    ' The enumeration-typed loop variable also serves as the array index, and + 1
                    ' maps index 0 to scheme slot 1; the RGB integer is stored as its decimal
                    ' string, which is the form isEqualArrayPropertiesTheme compares.
                    tabColors(iColorItem) = _
                     oTheme.ThemeColorScheme.Colors(CType(iColorItem + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB.ToString
                Next

                For iFontItem As _
                    Microsoft.Office.Core.MsoFontLanguageIndex = 0 To 2
                    ' Each font name is read for language indexes 1 to 3 and stored in positions 0
                    ' to 2.
                    tabMajorFont(iFontItem) = _
                    oTheme.ThemeFontScheme.MajorFont.Item(CType(iFontItem + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name

                Next
                For iFontItem As _
                Microsoft.Office.Core.MsoFontLanguageIndex = 0 To 2
                    tabMinorFont(iFontItem) = _
                    oTheme.ThemeFontScheme.MinorFont.Item(CType(iFontItem + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name

                Next
                'retourne
                Dim tArray As Array = Array.CreateInstance(GetType(Object), 3)
                ' The order colors, major font, minor font at indexes 0, 1 and 2 is the layout
                ' isEqualArrayPropertiesTheme relies on, so reordering these calls changes what
                ' that comparison matches.
                tArray.SetValue(tabColors, 0)
                tArray.SetValue(tabMajorFont, 1)
                tArray.SetValue(tabMinorFont, 2)

                ' The trace receives the literal text passed here, not the content of the array.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PropertyTheme", "tArray")
                Return tArray
            Catch wExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "PropertyTheme")
                Throw
            Catch ex As Exception
                'Si erreur, erreur lancée par une utilisation inappropriée de la fonction
                Dim weApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant l'appel de la fonction PropertyTheme de la classe Tools", ex)
                weApp.ErrorNumber = enuExceptionNumber.OfficeTheme_PropertyTheme_Error
                System.Diagnostics.Trace.TraceError("Error : " & weApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "PropertyTheme")
                Throw weApp
            End Try
        End Function
#End Region

#Region "Implémentation des procedures privées"

#End Region

#Region "Implémentation des procedures publiques"
        ''' <summary>
        ''' vérifie si les propriétés du thème 'couleur, police des titres, police du corps du texte' du thème 
        ''' en cours est le thème par défaut d'office du thème 'Office'
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Exception levée 
        ''' par la fonction.</exception>
        Public Function isOfficeTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean
            ' Compared in the same way as the other color tables: position i against scheme slot i
            ' + 1, with an early return on the first difference.
            Dim tOfficeColors() As Integer = _
                {0, 16777215, 8210719, 14806254, _
                 12419407, 5066944, 5880731, 10642560, _
                  13020235, 4626167, 16711680, 8388736}

            ' The major and minor tables are separate arrays here, unlike the other checkers, so
            ' different names are expected for the two font groups.
            Dim tOfficeMajorFont() As String = {"Cambria", "", ""}
            Dim tOfficeMinorFont() As String = {"Calibri", "", ""}

            TraceHelp.DebutTrace(Me.GetType().ToString(), "isOfficeTheme")

            Try

                'couleur
                For i As Integer = 0 To 11
                    ' As in isOpulentTheme, a color mismatch returns False before any font name is
                    ' read.
                    If Not oTheme.ThemeColorScheme.Colors(CType(i + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB = tOfficeColors(i) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isOfficeTheme", "False")
                        Return False
                    End If
                Next


                'major font
                For i As Integer = 0 To 2
                    If Not oTheme.ThemeFontScheme.MajorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name = tOfficeMajorFont(i) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isOfficeTheme", "False")
                        Return False
                    End If
                Next

                'minor font
                For i As Integer = 0 To 2
                    ' Each empty entry in the minor table also matches a Name of Nothing, by VB
                    ' string equality.
                    If Not oTheme.ThemeFontScheme.MinorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name = tOfficeMinorFont(i) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "isOfficeTheme", "False")
                        Return False
                    End If
                Next
                TraceHelp.FinTrace(Me.GetType().ToString(), "isOfficeTheme", "True")

                Return True
            Catch wExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "isOfficeTheme")
                Throw
            Catch ex As Exception
                'Si erreur, erreur lancée par une utilisation inappropriée de la fonction
                Dim weApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant l'appel de la fonction isOfficeTheme de la classe Tools", ex)
                ' This number distinguishes failures in this method from those of the other
                ' methods in the class.
                weApp.ErrorNumber = enuExceptionNumber.OfficeTheme_isOfficeTheme_Error
                System.Diagnostics.Trace.TraceError("Error : " & weApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "isOfficeTheme")
                Throw weApp
            End Try
        End Function

#End Region

    End Class
End Namespace
