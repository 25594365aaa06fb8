' Helpers for a PowerPoint add-in. They convert decimal separators, empty a folder, count and
' locate words in text ranges, find a custom layout by name, and scan a presentation for charts,
' tables or SmartArt. The scans return GraphResult positions, which callers use to reach each
' shape. The text helpers come in pairs: one overload takes a PowerPoint TextRange and the other
' an Office TextRange2. Each method that touches Office objects reports its start and end through
' TraceHelp. It rethrows a WindowsApplicationException unchanged and wraps any other exception in
' one that carries its own error number.
Option Explicit On

Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common.Exceptions
Namespace Tools
    ''' <summary>
    ''' Holds no fields, so each method works only on its arguments, one instance can serve every
    ''' caller, and calls need no particular order.
    ''' </summary>
    Public Class Common

#Region "classes pulics"
        ''' <summary>
        ''' One object found by GetGraphCount, GetTableCount or GetSmartArtCount. The structure does
        ''' not record which kind of object it is; only the method that built the list tells charts,
        ''' tables and SmartArt apart.
        ''' </summary>
        Public Structure GraphResult
            ''' <summary>
            ''' 1-based index in Presentation.Slides; in a single-slide scan it is the SlideNumber
            ''' the caller passed.
            ''' </summary>
            Public SlideNumber As Integer
            ''' <summary>
            ''' 1-based index in that slide's Shapes at scan time, so it stops pointing at the same
            ''' shape if shapes before it are added or removed afterwards.
            ''' </summary>
            Public ShapeNumber As Integer
            ''' <summary>
            ''' The scans store the inverse of Tag.CheckTag for the shape: True when CheckTag
            ''' returned False.
            ''' </summary>
            Public IsTag As Boolean  'ce champ sert a savoir si le traitement est deja passé

            Public Sub New(ByVal iSlideNumber As Integer, ByVal iShapeNumber As Integer, ByVal bTag As Boolean)
                Me.SlideNumber = iSlideNumber
                Me.ShapeNumber = iShapeNumber
                Me.IsTag = bTag
            End Sub
        End Structure

#End Region

#Region "variables"
        ''' <summary>
        ''' Error numbers put on WindowsApplicationException. The methods assign the matching
        ''' literal values rather than these members, so a number changed here must also be changed
        ''' where it is assigned.
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            Common_FindText_1_Error = 2214066
            Common_FindText_2_Error = 2214067
            Common_GetTextPosition_1_Error = 2214068
            Common_GetTextPosition_2_Error = 2214069
            Common_GetMasterCustomLayout_Error = 2214070
            Common_GetGraphCount_Error = 2214071
            Common_CountParagraphs_Error = 2214072
        End Enum

#End Region

#Region "Methodes"
        ''' <summary>
        ''' remplace le point d'un nombre par le séparateur décimal de la culture courante
        ''' </summary>
        ''' <param name="sDecimalNumber">nombre sous forme de texte</param>
        ''' <returns>nombre avec le séparateur décimal de la culture courante</returns>
        Public Function convertDecimalSeparator(ByVal sDecimalNumber As String) As String
            Dim sSeparator As String = ""
            ' Every dot is replaced, not only the last one. Under a culture whose separator is a
            ' comma, "3.5" becomes "3,5" and "1.234.5" becomes "1,234,5". Under a culture that
            ' already uses a dot, the text comes back unchanged. A Nothing argument raises
            ' NullReferenceException at Replace.
            sSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Return sDecimalNumber.Replace(".", sSeparator)
        End Function
        ''' <summary>
        ''' permet de supprimer un répertoire ainsi que tout le contenu
        ''' </summary>
        ''' <param name="sPathFile">adresse du repertoire</param>
        ''' <returns>True ou False selon la réussite de la suppression</returns>
        Public Function DeleteComplete(ByVal sPathFile As String) As Boolean
            TraceHelp.DebutTrace("TestComplete", "DeleteComplete")
            ' A folder that does not exist is not treated as a failure: the method goes straight
            ' to the end and returns True.
            If System.IO.Directory.Exists(sPathFile) Then
                Dim listfile() As String
                Dim listDirectory() As String
                ' The whole tree of files is listed before anything is deleted, so the loop works
                ' on a fixed list even as files disappear.
                listfile = System.IO.Directory.GetFiles(sPathFile, "*", System.IO.SearchOption.AllDirectories)
                listDirectory = System.IO.Directory.GetDirectories(sPathFile)
                For Each element As String In listfile
                    ' The test runs on the path relative to sPathFile, where the +1 skips the
                    ' separator after it, and it is lowercased. A file with "ENITMP_" in its name
                    ' in any case, or one lying under a folder whose name contains it, is not
                    ' deleted by this loop.
                    If Not element.Substring(sPathFile.Length + 1).ToLower.Contains("enitmp_") Then
                        Try
                            Dim myfile As New System.IO.FileInfo(element)
                            ' The first deletion that fails ends the method with False. Files
                            ' already removed stay removed and the rest stay in place.
                            myfile.Delete()
                        Catch ex As Exception
                            TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
                            Return False
                        End Try
                    End If
                Next
                ' Only the direct subfolders are listed here; each is removed with everything
                ' still under it.
                For Each element As String In listDirectory
                    Try
                        My.Computer.FileSystem.DeleteDirectory(element, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Catch ex As Exception
                        TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
                        Return False
                    End Try
                Next
            End If
            ' True means the folder was missing or every listed deletion succeeded; sPathFile
            ' itself is never removed.
            TraceHelp.FinTrace("TestComplete", "DeleteComplete", "True")
            Return True
        End Function
        ''' <summary>
        ''' Rechercher un text
        ''' </summary>
        ''' <param name="oTextRange">textrange à tester</param>
        ''' <param name="sTextToFind">Text qu'on recherche</param>
        ''' <param name="bTwoWords">si vrai on test sur 2 mots</param>
        ''' <returns>nombre de rencontre du text</returns>
        Public Function FindText(ByVal oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal sTextToFind As String, Optional ByVal bTwoWords As Boolean = False) As Integer
            ' Counts the words of a PowerPoint TextRange that equal sTextToFind after trimming
            ' both ends. The comparison is case-sensitive, unlike the TextRange2 overload.
            Dim iReturn As Integer = 0
            Dim icpt As Integer
            TraceHelp.DebutTrace(Me.GetType.ToString, "FindText")
            Try
                If bTwoWords Then
                    ' Joins word icpt with word icpt+1 and stops at Count-1 so icpt+1 stays in
                    ' range; a range with fewer than two words gives 0. Word text keeps its
                    ' trailing space, so "Media " & "Plus " trims to "Media Plus", which matches
                    ' "Media Plus" but not "MediaPlus". Pairs overlap: words 1-2, 2-3 and so on
                    ' are each tested.
                    For icpt = 1 To oTextRange.Words.Count - 1
                        If (oTextRange.Words(icpt).Text & oTextRange.Words(icpt + 1).Text).Trim = sTextToFind Then
                            iReturn += 1
                        End If
                    Next
                Else
                    ' Every word from 1 to Count is tested on its own; an empty range gives 0.
                    For icpt = 1 To oTextRange.Words.Count - 0
                        If oTextRange.Words(icpt).Text.Trim = sTextToFind Then
                            iReturn += 1
                        End If
                    Next
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "Retour : " & iReturn)
                Return iReturn
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du FindText_1 de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = 2214066
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' Rechercher un text
        ''' </summary>
        ''' <param name="oTextRange">textrange à tester</param>
        ''' <param name="sTextToFind">Text qu'on recherche</param>
        ''' <param name="bTwoWords">si vrai on test sur 2 mots</param>
        ''' <returns>nombre de rencontre du text</returns>
        Public Function FindText(ByVal oTextRange As Microsoft.Office.Core.TextRange2, ByVal sTextToFind As String, Optional ByVal bTwoWords As Boolean = False) As Integer
            ' Same counting as the TextRange overload, but both sides are lowercased before
            ' comparing. Errors are wrapped with 2214067.
            Dim iReturn As Integer = 0
            Dim icpt As Integer
            TraceHelp.DebutTrace(Me.GetType.ToString, "FindText")
            Try
                If bTwoWords Then
                    For icpt = 1 To oTextRange.Words.Count - 1
                        ' For example, "Prix " & "Total" trims and lowercases to "prix total",
                        ' which equals "PRIX TOTAL" once that is lowercased too.
                        If (oTextRange.Words(icpt).Text & oTextRange.Words(icpt + 1).Text).Trim.ToLower = sTextToFind.ToLower Then
                            iReturn += 1
                        End If
                    Next
                Else
                    For icpt = 1 To oTextRange.Words.Count - 0
                        If oTextRange.Words(icpt).Text.Trim.ToLower = sTextToFind.ToLower Then
                            iReturn += 1
                        End If
                    Next
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "Retour :" & iReturn)
                Return iReturn
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du FindText_2 de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = 2214067
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' Rechercher un text
        ''' </summary>
        ''' <param name="oTextRange">textrange à tester</param>
        ''' <param name="sTextToFind">Text qu'on recherche</param>
        ''' <param name="iCountWord">Nombre de mots a tester par bloc</param>
        ''' <returns>nombre de rencontre du text</returns>
        ''' <remarks>iCountWord permet de spécifier plus de deux mots en continue</remarks>
        Public Function FindMoreWords(ByVal oTextRange As Microsoft.Office.Core.TextRange2, ByVal sTextToFind As String, ByVal iCountWord As Integer) As Integer
            ' Counts blocks of iCountWord consecutive words that, joined, equal sTextToFind,
            ' ignoring case. Counting stops as soon as it passes 1, so the result is only ever 0,
            ' 1 or 2, which tells callers none, one or more than one.
            Dim iReturn As Integer = 0
            Dim icpt As Integer = 0
            Dim sTextTest As String
            Dim iCpt1 As Integer
            iReturn = 0
            TraceHelp.DebutTrace(Me.GetType.ToString, "FindText")
            Try
                ' Blocks start only at words 1 through Count-1, so the last word never starts a
                ' block; with iCountWord 1 the last word is never tested. A range with one word or
                ' none returns 0.
                For iCpt1 = 1 To oTextRange.Words.Count - 1
                    sTextTest = ""
                    ' Joins iCountWord words starting at iCpt1, appending only indexes up to
                    ' Words.Count. With iCountWord 3 and iCpt1 2, words 2, 3 and 4 are joined as
                    ' they stand, and only the ends of the result are trimmed.
                    For icpt = iCpt1 To iCpt1 + iCountWord - 1
                        If icpt <= oTextRange.Words.Count Then
                            sTextTest &= oTextRange.Words(icpt).Text
                        End If
                    Next
                    ' Only the joined result's ends are trimmed, so the spacing inside it must
                    ' match sTextToFind exactly, apart from case.
                    If sTextTest.Trim.ToLower = sTextToFind.ToLower Then
                        iReturn += 1
                    End If
                    ' For example, with matches at blocks 2, 5 and 8, the loop ends at block 5 and
                    ' returns 2.
                    If iReturn > 1 Then Exit For
                Next
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "Retour :" & iReturn)
                Return iReturn
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du FindText_2 de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = 2214067
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' Obtenir l'index d'un mot dans un TextRange
        ''' </summary>
        ''' <param name="oTextRange">textRange de control à tester</param>
        ''' <param name="sText">Text a testé</param>
        ''' <param name="iStartIndex">index de depart qu'on veut avoir</param>
        ''' <returns>index du mot dans le text à partir de iStartIndex</returns>
        ''' <remarks>Le mot peut être suivi d'un espace un test est fait dans la fonction pour vérifier cela</remarks>
        Public Function GetTextPosition(ByVal oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal sText As String, ByVal iStartIndex As Integer) As Integer
            ' Returns the 1-based index of the first word at or after iStartIndex whose lowercased
            ' text equals sText, or sText followed by one space. It returns 0 when no word
            ' matches.
            Dim iReturn As Integer = 0
            Dim ik As Integer
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetTextPosition")
            Try
                ' A start index past the last word returns 0 without searching.
                If iStartIndex <= oTextRange.Words.Count Then
                    For ik = iStartIndex To oTextRange.Words.Count
                        ' The word text is not trimmed here, so a word carrying anything other
                        ' than exactly one trailing space does not match. For example, with words
                        ' "Le ", "prix ", "total" and sText "PRIX", start 1 gives 2 and start 3
                        ' gives 0.
                        If oTextRange.Words(ik).Text.ToLower = sText.ToLower Or oTextRange.Words(ik).Text.ToLower = sText.ToLower & " " Then
                            iReturn = ik
                            Exit For
                        End If
                    Next
                    ' When the loop runs out without a match, ik ends at Count+1 and the result
                    ' stays 0; after a match, ik is at most Count and the found index stands.
                    If ik > oTextRange.Words.Count Then
                        iReturn = 0
                    End If
                Else
                    iReturn = 0
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition", "Retour : " & iReturn)
                Return iReturn
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw
            Catch ex As Exception
                ' Failures other than WindowsApplicationException are wrapped with 2214068.
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_1 de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = 2214068
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' Obtenir l'index d'un mot dans un TextRange
        ''' </summary>
        ''' <param name="oTextRange">textRange de control à tester</param>
        ''' <param name="sText">Text a testé</param>
        ''' <param name="iStartIndex">index de depart qu'on veut avoir</param>
        ''' <returns>index du mot dans le text à partir de iStartIndex</returns>
        ''' <remarks>Le mot peut être suivi d'un espace un test est fait dans la fonction pour vérifier cela</remarks>
        Public Function GetTextPosition(ByVal oTextRange As Microsoft.Office.Core.TextRange2, ByVal sText As String, ByVal iStartIndex As Integer) As Integer
            ' Same search and return rules as the TextRange overload, run on a TextRange2;
            ' failures are wrapped with 2214069.
            Dim iReturn As Integer = 0
            Dim ik As Integer
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetTextPosition")
            Try
                If iStartIndex <= oTextRange.Words.Count Then
                    For ik = iStartIndex To oTextRange.Words.Count
                        If oTextRange.Words(ik).Text.ToLower = sText.ToLower Or oTextRange.Words(ik).Text.ToLower = sText.ToLower & " " Then
                            iReturn = ik
                            Exit For
                        End If
                    Next
                    If ik > oTextRange.Words.Count Then
                        iReturn = 0
                    End If
                Else
                    iReturn = 0
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition", "Retour : " & iReturn)
                Return iReturn
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = 2214069
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' Obtenir l'index d'un mot dans un TextRange
        ''' </summary>
        ''' <param name="oTextRange">textRange de control à tester</param>
        ''' <param name="iParagraph">Numero du paragraphe </param>
        ''' <param name="sText">Text a testé</param>
        ''' <param name="iStartIndex">index de depart qu'on veut avoir</param>
        ''' <returns>index d'un mot dans le text selon iStartIndex</returns>
        Public Function GetTextPosition(ByVal oTextRange As Microsoft.Office.Core.TextRange2, ByVal iParagraph As Integer, ByVal sText As String, ByVal iStartIndex As Integer) As Integer
            ' Searches only paragraph iParagraph (1-based), and both sides are trimmed before
            ' comparing, so trailing spaces or a paragraph break on a word do not prevent a match.
            ' The index returned counts words from the start of that paragraph, not of the whole
            ' range.
            Dim iReturn As Integer = 0
            Dim ik As Integer
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetTextPosition")
            Try
                ' A start index past the paragraph's last word returns 0 without searching.
                If iStartIndex <= oTextRange.Paragraphs(iParagraph).Words.Count Then
                    For ik = iStartIndex To oTextRange.Paragraphs(iParagraph).Words.Count
                        If oTextRange.Paragraphs(iParagraph).Words(ik).Text.ToLower.Trim = sText.ToLower.Trim Then
                            iReturn = ik
                            Exit For
                        End If
                    Next
                    If ik > oTextRange.Words.Count Then
                        iReturn = 0
                    End If
                Else
                    iReturn = 0
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition", "Retour : " & iReturn)
                Return iReturn
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = 2214069
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' Obtenir un master de diapo 
        ''' </summary>
        ''' <param name="DispositionName">Nom de la disposition recherchée</param>
        ''' <param name="oPresentation">Object qui contient la presentation </param>
        ''' <param name="nNumMaster">numéro du master la presentation par défault à la valeur 1</param>
        ''' <returns>Object type CustomLayout</returns>
        ''' <remarks>Lance une exception si erreur</remarks>
        Public Function GetMasterCustomLayout(ByVal DispositionName As String, ByVal oPresentation As Presentation, Optional ByVal nNumMaster As Integer = 1) As CustomLayout
            ' Searches the custom layouts of the slide master of design nNumMaster (1-based, first
            ' by default) for a Name equal to DispositionName, case included. The first match
            ' wins. With no match, Nothing is returned, so callers must test the result before
            ' using it. A design number out of range fails in the Designs call and is wrapped with
            ' 2214070.
            Dim oMasterLayout As CustomLayout = Nothing
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetMasterCustomLayout")
            Try
                For ik As Integer = 1 To oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts.Count
                    If oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts(ik).Name = DispositionName Then
                        oMasterLayout = oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts(ik)
                        Exit For
                    End If
                Next
                ' The trace records the literal text "oMasterLayout", not the layout that was
                ' found.
                TraceHelp.FinTrace(Me.GetType.ToString, "GetMasterCustomLayout", "oMasterLayout")
                Return oMasterLayout
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "GetMasterCustomLayout")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du GetMasterCustomLayout de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = 2214070
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "GetMasterCustomLayout")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' fonction qui selon une présenation donnée retroune la position des graphiques Insérré par MediaPlus grace a GraphResult 
        ''' </summary>
        ''' <param name="oPresentation">Presentation de traitement</param>
        ''' <param name="SlideNumber">Numero de la diapo optionel si vide la fonction traite toutes les diapos</param>
        ''' <returns>.SlideNumber = No de la diapo contanant l'objet .ShapeNumber = numero de forme ou se trouve l'objet graphique .IsTag si = false  MEP deja consulter  si = True MEP a consulter</returns>
        Public Function GetGraphCount(ByVal oPresentation As Presentation, Optional ByVal SlideNumber As Integer = -1) As List(Of GraphResult)
            ' Lists chart shapes in slide order, then shape order. A SlideNumber of -1 scans every
            ' slide; any other value is passed to Slides as a 1-based index, and one out of range
            ' fails and is wrapped with 2214071. An empty presentation or slide gives an empty
            ' list, not Nothing.
            Dim oCurrentSlide As Slide = Nothing
            Dim oCurrentShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            Dim oTagResult As New Tag
            Dim oList As New List(Of GraphResult)
            Dim bRetour As Boolean = False
            Dim bHasTag As Boolean = False
            Dim iResult As Integer = 0
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetGraphCount")
            Try
                If SlideNumber = -1 Then
                    For iSlide As Integer = 1 To oPresentation.Slides.Count
                        oCurrentSlide = oPresentation.Slides(iSlide)
                        For iShape As Integer = 1 To oCurrentSlide.Shapes.Count
                            oCurrentShape = oCurrentSlide.Shapes(iShape)
                            bRetour = False
                            ' Three kinds count as charts: a placeholder holding a chart, a native
                            ' chart shape, and an embedded OLE object whose ProgID exactly equals
                            ' one of the two strings shown. Every other shape type is skipped.
                            Select Case oCurrentShape.Type
                                Case MsoShapeType.msoPlaceholder
                                    If oCurrentShape.HasChart = True Then
                                        bRetour = True
                                    End If
                                Case MsoShapeType.msoChart
                                    bRetour = True
                                Case MsoShapeType.msoEmbeddedOLEObject
                                    If oCurrentShape.OLEFormat.ProgID = "MSGraph.Chart.8" OrElse oCurrentShape.OLEFormat.ProgID = "Excel.Chart.8" Then
                                        bRetour = True
                                    End If
                            End Select


                            ' CheckTag runs for every shape, chart or not, and its result is
                            ' stored inverted in IsTag.
                            If Not oTagResult.CheckTag(oCurrentShape, "") Then
                                bHasTag = True
                            Else
                                bHasTag = False
                            End If
                            If bRetour Then

                                iResult += 1
                                oList.Add(New GraphResult(iSlide, iShape, bHasTag))
                            End If
                        Next
                    Next
                Else
                    ' Single-slide branch: the same tests as above, with SlideNumber stored as the
                    ' slide index. For example, a slide 2 holding a text box at 1 and a chart at 3
                    ' yields one entry, (2, 3, IsTag).
                    For iShape As Integer = 1 To oPresentation.Slides(SlideNumber).Shapes.Count
                        oCurrentShape = oPresentation.Slides(SlideNumber).Shapes(iShape)
                        bRetour = False
                        Select Case oCurrentShape.Type
                            Case MsoShapeType.msoPlaceholder
                                If oCurrentShape.HasChart = True Then
                                    bRetour = True
                                End If
                            Case MsoShapeType.msoChart
                                bRetour = True
                            Case MsoShapeType.msoEmbeddedOLEObject
                                If oCurrentShape.OLEFormat.ProgID = "MSGraph.Chart.8" OrElse oCurrentShape.OLEFormat.ProgID = "Excel.Chart.8" Then
                                    bRetour = True
                                End If
                        End Select


                        If Not oTagResult.CheckTag(oCurrentShape, "") Then
                            bHasTag = True
                        Else
                            bHasTag = False
                        End If
                        If bRetour Then
                            oList.Add(New GraphResult(SlideNumber, iShape, bHasTag))
                        End If
                    Next
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphCount", "oList")
                Return oList
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphCount")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetGraphCount", ex)
                oWindowsApplicationException.ErrorNumber = 2214071
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphCount")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' fonction qui renvoit les objets tableau contenant des tags
        ''' </summary>
        Public Function GetTableCount(ByVal oPresentation As Presentation, Optional ByVal SlideNumber As Integer = -1) As List(Of GraphResult)
            ' Walks the slides exactly as GetGraphCount does but keeps table shapes instead.
            ' Failures are wrapped with 2214071, the number GetGraphCount and GetSmartArtCount
            ' also use.
            Dim oCurrentSlide As Slide = Nothing
            Dim oCurrentShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            Dim oTagResult As New Tag
            Dim oList As New List(Of GraphResult)
            Dim bRetour As Boolean = False
            Dim bHasTag As Boolean = False
            Dim iResult As Integer = 0
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetTableCount")
            Try
                If SlideNumber = -1 Then
                    For iSlide As Integer = 1 To oPresentation.Slides.Count
                        oCurrentSlide = oPresentation.Slides(iSlide)
                        For iShape As Integer = 1 To oCurrentSlide.Shapes.Count
                            oCurrentShape = oCurrentSlide.Shapes(iShape)
                            bRetour = False
                            ' Only two kinds are kept: a placeholder holding a table and a native
                            ' table shape.
                            Select Case oCurrentShape.Type
                                Case MsoShapeType.msoPlaceholder
                                    If oCurrentShape.HasTable = True Then
                                        bRetour = True
                                    End If
                                Case MsoShapeType.msoTable
                                    bRetour = True

                            End Select

                            ' As in GetGraphCount, CheckTag runs for every shape and IsTag holds
                            ' its inverse.
                            If Not oTagResult.CheckTag(oCurrentShape, "") Then
                                bHasTag = True
                            Else
                                bHasTag = False
                            End If
                            If bRetour Then
                                iResult += 1
                                oList.Add(New GraphResult(iSlide, iShape, bHasTag))
                            End If
                        Next
                    Next
                Else
                    ' Single-slide branch: the same tests, with SlideNumber stored as the slide
                    ' index.
                    For iShape As Integer = 1 To oPresentation.Slides(SlideNumber).Shapes.Count
                        oCurrentShape = oPresentation.Slides(SlideNumber).Shapes(iShape)
                        bRetour = False
                        Select Case oCurrentShape.Type
                            Case MsoShapeType.msoPlaceholder
                                If oCurrentShape.HasTable = True Then
                                    bRetour = True
                                End If
                            Case MsoShapeType.msoTable
                                bRetour = True

                        End Select

                        If Not oTagResult.CheckTag(oCurrentShape, "") Then
                            bHasTag = True
                        Else
                            bHasTag = False
                        End If
                        If bRetour Then
                            oList.Add(New GraphResult(SlideNumber, iShape, bHasTag))
                        End If
                    Next
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTableCount", "oList")
                Return oList
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTableCount")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetTableCount", ex)
                oWindowsApplicationException.ErrorNumber = 2214071
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "GetTableCount")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' fonction qui renvoit les objets SmartArt contenant des tags
        ''' </summary>
        Public Function GetSmartArtCount(ByVal oPresentation As Presentation, Optional ByVal SlideNumber As Integer = -1) As List(Of GraphResult)
            ' Walks the slides exactly as GetGraphCount does but keeps SmartArt shapes instead;
            ' failures are wrapped with 2214071.
            Dim oCurrentSlide As Slide = Nothing
            Dim oCurrentShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            Dim oTagResult As New Tag
            Dim oList As New List(Of GraphResult)
            Dim bRetour As Boolean = False
            Dim bHasTag As Boolean = False
            Dim iResult As Integer = 0
            TraceHelp.DebutTrace(Me.GetType.ToString, "GetSmartArtCount")
            Try
                If SlideNumber = -1 Then
                    For iSlide As Integer = 1 To oPresentation.Slides.Count
                        oCurrentSlide = oPresentation.Slides(iSlide)
                        For iShape As Integer = 1 To oCurrentSlide.Shapes.Count
                            oCurrentShape = oCurrentSlide.Shapes(iShape)
                            bRetour = False
                            ' Only two kinds are kept: a placeholder holding SmartArt and a native
                            ' SmartArt shape.
                            Select Case oCurrentShape.Type
                                Case MsoShapeType.msoPlaceholder
                                    If oCurrentShape.HasSmartArt = True Then

                                        bRetour = True
                                    End If
                                Case MsoShapeType.msoSmartArt
                                    bRetour = True

                            End Select
                            ' CheckTag runs for every shape, and IsTag stores its inverse.
                            If Not oTagResult.CheckTag(oCurrentShape, "") Then

                                bHasTag = True
                            Else
                                bHasTag = False
                            End If
                            If bRetour Then
                                iResult += 1
                                oList.Add(New GraphResult(iSlide, iShape, bHasTag))
                            End If
                        Next
                    Next
                Else
                    ' Single-slide branch: the same tests, with SlideNumber stored as the slide
                    ' index.
                    For iShape As Integer = 1 To oPresentation.Slides(SlideNumber).Shapes.Count
                        oCurrentShape = oPresentation.Slides(SlideNumber).Shapes(iShape)
                        bRetour = False
                        Select Case oCurrentShape.Type
                            Case MsoShapeType.msoPlaceholder
                                If oCurrentShape.HasSmartArt = True Then

                                    bRetour = True
                                End If
                            Case MsoShapeType.msoSmartArt
                                bRetour = True

                        End Select
                        If Not oTagResult.CheckTag(oCurrentShape, "") Then

                            bHasTag = True
                        Else
                            bHasTag = False
                        End If
                        If bRetour Then
                            oList.Add(New GraphResult(SlideNumber, iShape, bHasTag))
                        End If
                    Next
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "GetSmartArtCount", "oList")
                Return oList
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "GetSmartArtCount")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetSmartArtCount", ex)
                oWindowsApplicationException.ErrorNumber = 2214071
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "GetSmartArtCount")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' fonction qui renvoit  le nombre de paragraphe dans une shape
        ''' </summary>
        Public Function CountParagraphs(ByVal oPresentation As Presentation, ByVal iSlide As Integer, ByVal iShape As Integer) As Integer
            ' Counts the paragraphs in the text of shape iShape on slide iSlide, both 1-based. A
            ' slide or shape index out of range, or a shape whose text frame cannot be read, ends
            ' in an exception wrapped with 2214072.
            Dim iRetour As Integer = 0
            TraceHelp.DebutTrace(Me.GetType.ToString, "CountParagraphs")
            Try
                iRetour = oPresentation.Slides(iSlide).Shapes(iShape).TextFrame.TextRange.Paragraphs.Count
                ' When the last paragraph's text ends in a carriage return, the text after that
                ' break counts as one more paragraph. For example, a count of 2 whose paragraph 2
                ' ends in Cr returns 3.
                If oPresentation.Slides(iSlide).Shapes(iShape).TextFrame.TextRange.Paragraphs(iRetour).Text.EndsWith(ControlChars.Cr) Then
                    iRetour += 1
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphs", "Retour : " & iRetour)
                Return iRetour
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphs")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = 2214072
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphs")
                Throw oWindowsApplicationException
            End Try
        End Function
        ''' <summary>
        ''' permet de construire une url valide avec les path des images
        ''' </summary>
        ''' <param name="sBaseUrl">repertoire ou se trouve les images</param>
        ''' <param name="sPaths">liste de path</param>
        ''' <returns> chaine de caractère contenant une url valide</returns>
        Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths() As String) As String
            ' The separator is a slash unless the base turns out to be a file URI, in which case
            ' it becomes a backslash.
            Dim SepCar As Char = "/"c
            Dim sResult As String = sBaseUrl.TrimEnd(New Char() {"/"c}).TrimEnd(New Char() {"\"c})
            ' The Uri is built from the untrimmed base. A relative or malformed base raises
            ' UriFormatException, which this method does not catch, unlike the Office methods. A
            ' local path such as "C:\img\" parses as a file URI.
            Dim oUri As Uri = New Uri(sBaseUrl)
            Dim sElement As String
            If oUri.Scheme = Uri.UriSchemeFile Then
                SepCar = "\"c
            End If
            For Each sElement In sPaths
                sResult = String.Format("{0}{2}{1}", sResult, sElement.TrimStart(New Char() {SepCar}), SepCar)
            Next

            ' With no elements passed, the trimmed base is returned as it is.
            Return sResult

        End Function

#End Region

    End Class
End Namespace
