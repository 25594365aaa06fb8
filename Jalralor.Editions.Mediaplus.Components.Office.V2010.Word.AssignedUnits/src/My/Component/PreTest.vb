' Runs checks on the running Word instance, on the working document, and on template or document
' files on disk, and reports each outcome as an AssignedUnit.ReadyState: OK,
' ShowDialogAndStartAgain or ShowDialogAndWaitForManualAction. Every non-OK result carries a
' MessageBoxContent with an OK button and an exclamation icon, whose warning text and title are
' read from the ResourceManager passed in. GetDocument finds the working document by its full path
' and hands it back ByRef, and most other checks take a Word Document parameter. Checks at
' application level read ApplicationManager directly. No method keeps state between calls, so
' callers choose which checks to run and in what order. Unexpected exceptions are logged and
' rethrown as WindowsApplicationException with a code from the private enum, while an exception
' that is already a WindowsApplicationException passes through unchanged.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Windows.Forms

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports Jalralor.Editions.Common.Exceptions

Namespace My.Component

    ''' <summary>
    ''' Holds only Shared functions and no fields, so nothing carries over from one check to the
    ''' next. Each function returns at its first failed condition, so a caller chaining several
    ''' checks should stop at the first result that is not OK.
    ''' </summary>
    Friend NotInheritable Class PreTest

        ''' <summary>
        ''' The private constructor, together with NotInheritable, stops the class from being
        ''' instantiated or extended, so it is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Codes written to ErrorNumber when a method wraps an unexpected exception. Only the
        ''' wrapping catch blocks use them. A check that fails normally returns a ReadyState and
        ''' carries no code.
        ''' </summary>
        Private Enum enuExceptionNumber
            PreTest_CommonTasks_Error = 2203714
            PreTest_GetDocument_Error = 2203715
            PreTest_IsDocumentActive_Error = 2203716
            PreTest_IsBookmarkOK_Error = 2203718
            PreTest_IsNumberparagraphOK_Error = 2203719
            PreTest_isOpulentTheme_Error = 2203720
            PreTest_isOfficeTheme_Error = 2203721
            PreTest_isTableOk_Error = 2203722
            PreTest_hasTemplate_Error = 2203723
            PreTest_isShapesOk_Error = 2203724
            PreTest_hasDocument_Error = 2203725
            PreTest_CountSectionOK_Error = 2203726
            PreTest_CountPagesOK_Error = 2203727
            PreTest_CountTableOfContents_Error = 2203728
            ''' <summary>
            ''' ModePrintPreview and IsPrintViewActive also take their codes from this enum, under
            ''' names without the _Error suffix the other members carry.
            ''' </summary>
            PreTest_ModePrintPreview = 2204631
            PreTest_IsPrintViewActive = 2204633

        End Enum

        ''' <summary>
        ''' Teste la disponibilité de l'application, détecte si le source est plus disponible ou si un dialogue modal est affiché
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function CommonTasks(ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            ' Opens the trace for this call. Every exit below, including both catch blocks, closes
            ' it with FinTrace, and the normal exits also pass the outcome name.
            TraceHelp.DebutTrace("PreTest", "CommonTasks")
            Dim oReadyState As AssignedUnit.ReadyState

            Try

                ' IsApplicationAlive is read once and its result is routed three ways. Ok leaves
                ' the Select and builds the OK state. IsBusy asks the user to act. Any other value
                ' asks the caller to start again.
                Select Case ApplicationManager.IsApplicationAlive

                    ' The Ok case is empty on purpose: control falls through to the OK result
                    ' after End Select.
                    Case ApplicationManager.EnuApplicationSate.Ok

                    ' When the application is busy, the result tells the caller to show
                    ' General_Message_AL and wait for the user instead of starting again.
                    Case ApplicationManager.EnuApplicationSate.IsBusy

                        Dim oMsgBox As MessageBoxContent = New MessageBoxContent
                        With oMsgBox
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        ' The ReadyState carries the filled message box so the caller can display
                        ' it. The OK results in this class are built without one.
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsgBox)

                    ' Catches every EnuApplicationSate value other than Ok and IsBusy and maps it
                    ' to ShowDialogAndStartAgain with the General_Message_AM text.
                    Case Else

                        Dim oMsgBox As MessageBoxContent = New MessageBoxContent
                        With oMsgBox
                            .Message = resources.GetStringValue("General_Message_AM")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End Select

                TraceHelp.FinTrace("PreTest", "CommonTasks", "Ok")
                ' Only reached from the Ok branch, because both other branches return from inside
                ' the Select.
                oReadyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw ExceptionToThrow

            End Try
            Return oReadyState
        End Function

        ''' <summary>
        ''' Récupère le document depuis son path
        ''' </summary>
        ''' <param name="oDocument">Référence au document trouvé</param>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function GetDocument(ByVal resources As ResourceManager, ByRef oDocument As Microsoft.Office.Interop.Word.Document, ByVal sDocumentName As String) As AssignedUnit.ReadyState
            ' Built up front, but only filled and returned when no open document matches.
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "GetDocument")
            Dim oReadyState As AssignedUnit.ReadyState

            Try

                ' Scans the Documents collection of the running Word instance. The ByRef parameter
                ' itself serves as the loop variable, so the caller receives the matching document
                ' directly.
                With ApplicationManager.Application
                    For Each oDocument In .Documents
                        ' Both sides are compared in lower case, so "C:\Work\Doc.docx" and
                        ' "c:\work\doc.DOCX" match. FullName includes the folder, so a bare file
                        ' name such as "Doc.docx" never matches. A Nothing sDocumentName fails on
                        ' ToLower and ends in the wrapping catch.
                        If oDocument.FullName.ToLower = sDocumentName.ToLower Then
                            ' Exit For leaves oDocument pointing at the matching document and
                            ' skips the reset below.
                            Exit For
                        End If
                        ' Cleared after each document that does not match. When the scan runs to
                        ' the end without a match, oDocument is Nothing and the test below reports
                        ' it.
                        oDocument = Nothing
                    Next
                End With

                ' When the scan found nothing, the caller is told to show General_Message_C and
                ' start again.
                If oDocument Is Nothing Then

                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_C")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "GetDocument", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "GetDocument", "Ok")
                oReadyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "GetDocument")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au document de travail de l'AU en cours", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_GetDocument_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "GetDocument")
                Throw ExceptionToThrow

            End Try
            Return oReadyState
        End Function

        ''' <summary>
        ''' Vérifie que le Document en cours traité par Com est toujours le Document de travail.
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function IsDocumentActive(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "IsDocumentActive")

            Try
                ' Compares the given document with Word's ActiveDocument through Equals. The check
                ' fails when another document window is in front. If no document is open, Word
                ' raises an error on reading ActiveDocument, and the generic catch wraps it with
                ' PreTest_IsDocumentActive_Error.
                If Not oDocument.Equals(ApplicationManager.Application.ActiveDocument) Then

                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_A")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "IsDocumentActive", "ShowDialogAndWaitForManualAction")
                    ' This result asks the caller to wait for the user. Most checks in this class
                    ' instead return ShowDialogAndStartAgain.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "IsDocumentActive", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsDocumentActive")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'état actif du document de travail", ex)
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_IsDocumentActive_Error
                TraceHelp.FinTrace("PreTest", "IsDocumentActive")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Vérifie la présence d'un signet dans la page.
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function IsBookmarkOK(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal tBookmarks() As String) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            ' Filled with every name from tBookmarks, not a filtered subset. The loop only reads
            ' it.
            Dim lstBookmarksFailed As New List(Of String)
            TraceHelp.DebutTrace("PreTest", "IsBookmarkOK")
            Try
                ' AddRange throws when tBookmarks is Nothing, and the generic catch wraps that. An
                ' empty array leaves the list empty, the loop never runs, and the result is OK.
                lstBookmarksFailed.AddRange(tBookmarks)
                ' Stops at the first name that Bookmarks.Exists rejects. With "Title", "Name",
                ' "Date" and only "Name" missing, "Title" passes, "Name" fails, and "Date" is
                ' never checked.
                For Each sBookmark As String In lstBookmarksFailed
                    If Not oDocument.Bookmarks.Exists(sBookmark) Then

                        With oMsgBox
                            .Message = resources.GetStringValue("General_Message_D")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        TraceHelp.FinTrace("PreTest", "IsBookmarkOK", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                    End If
                Next
                TraceHelp.FinTrace("PreTest", "IsBookmarkOK", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsBookmarkOK")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de signet dans la page", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_IsBookmarkOK_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "IsBookmarkOK")
                Throw ExceptionToThrow

            Finally
                ' Runs on every exit, including the early return inside the loop. It only drops
                ' the local reference.
                lstBookmarksFailed = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Vérifie le nombre de paragraphes dans le document
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function IsNumberparagraphOK(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal pioUserParameters As UserParameters) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "IsNumberparagraphOK")

            Try
                ' Requires an exact match with NumberParagraph from the user parameters. With
                ' NumberParagraph = 5, a document with 4 paragraphs fails and so does one with 6.
                ' Word also counts the final paragraph mark, so an empty document reports 1. A
                ' Nothing pioUserParameters ends in the wrapping catch.
                If oDocument.Paragraphs.Count <> pioUserParameters.NumberParagraph Then
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_B")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)
                End If
                TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de paragraphe dans le document", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_IsNumberparagraphOK_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Test si le thème du document est le Thème Médian.
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function isOpulentTheme(ByVal resources As ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As AssignedUnit.ReadyState
            ' The theme test itself is done by the Tools.OfficeTheme helper, and this method only
            ' turns its Boolean into a ReadyState. The namespace is written out because
            ' Microsoft.Office.Core, imported above, also has an OfficeTheme type, which the
            ' parameter uses.
            Dim ocheck As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.OfficeTheme
            ' VB names are case-insensitive, so oMsgBox in the body below is this same variable.
            ' The failure path assigns it a fresh instance before filling it.
            Dim oMsgbox As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "isOpulentTheme")

            Try
                If Not ocheck.isOpulentTheme(oTheme) Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        ' isOfficeTheme uses the same General_Message_F text, so the user sees the
                        ' same warning whichever theme test failed.
                        .Message = resources.GetStringValue("General_Message_F")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "isOpulentTheme", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "isOpulentTheme", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isOpulentTheme")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant le test du thème Median du classeur actif", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_isOpulentTheme_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "isOpulentTheme")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Test si le thème du document est le Thème Office.
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function isOfficeTheme(ByVal resources As ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As AssignedUnit.ReadyState
            ' Same pattern as isOpulentTheme but calls the helper's isOfficeTheme, and the
            ' wrapping catch uses PreTest_isOfficeTheme_Error.
            Dim ocheck As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.OfficeTheme
            Dim oMsgbox As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "isOfficeTheme")

            Try
                If Not ocheck.isOfficeTheme(oTheme) Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_F")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "isOfficeTheme", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "isOfficeTheme", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isOfficeTheme")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'application du thème Office sur le document", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_isOfficeTheme_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "isOfficeTheme")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Test si le tableau répond aux demandes.
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function isTableOk(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal iCountTable As Integer, ByVal iIndexTable As Integer, ByVal iCountColumn As Integer, ByVal iCountRow As Integer, ByVal iCountCell As Integer) As AssignedUnit.ReadyState
            ' Counter for the column walk below.
            Dim i As Integer
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            Dim oColumn As Microsoft.Office.Interop.Word.Column = Nothing
            TraceHelp.DebutTrace("PreTest", "isTableOk")

            Try
                ' First, the total number of tables must equal iCountTable exactly. Both more and
                ' fewer tables fail before any single table is examined.
                If oDocument.Tables.Count <> iCountTable Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If

                ' Next, the table at iIndexTable (1-based, as in Word) must have exactly the
                ' expected columns, rows and cells. VB's Or does not short-circuit, so all three
                ' counts are read each time. Example: 3, 4 and 12 pass for a plain 3 by 4 grid,
                ' but merging two cells drops the cell count to 11 and fails. An iIndexTable
                ' outside 1 to Tables.Count raises an error here, outside the inner Try, and ends
                ' in the wrapping catch.
                If oDocument.Tables(iIndexTable).Columns.Count <> iCountColumn Or
                    oDocument.Tables(iIndexTable).Rows.Count <> iCountRow Or
                    oDocument.Tables(iIndexTable).Range.Cells.Count <> iCountCell Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If

                ' Each column of the table at iIndexTable is fetched by index. Word raises an
                ' error when a single column is requested from a table whose rows have different
                ' cell widths, so merged or split cells end up in the catch below.
                Try
                    ' Runs from 1 to iCountColumn, which the check above has just made equal to
                    ' the table's Columns.Count.
                    For i = 1 To iCountColumn
                        oColumn = oDocument.Tables.Item(iIndexTable).Columns.Item(i)
                    Next i

                Catch IndexOutOfRangeException As Exception

                    ' oMsgBox still holds the instance created at the top, because the earlier
                    ' failure paths returned with their own instances.
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End Try
                TraceHelp.FinTrace("PreTest", "isTableOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isTableOk")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant le test sur le tableau du document", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_isTableOk_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "isTableOk")
                Throw ExceptionToThrow

            Finally
                ' Runs on every exit, including the returns inside the nested Try.
                oColumn = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Test si le formulaire possede un template associé
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function hasTemplate(ByVal sTemplatePath As String, ByVal sTemplateFile As String, ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            ' Stays Nothing unless the file is missing. Unlike most methods here, resources is the
            ' last parameter, after the path and the file name.
            Dim oMsgBox As MessageBoxContent = Nothing
            TraceHelp.DebutTrace("PreTest", "hasTemplate")

            Try
                ' Path.Combine joins the parts and GetFullPath normalizes the result. "C:\Models"
                ' and "Letter.dotx" give "C:\Models\Letter.dotx". A relative folder resolves
                ' against the process's current directory, and a rooted file name replaces the
                ' folder. File.Exists returns False for a directory or an unreachable path, which
                ' gives the restart result. Nothing or invalid characters make Combine or
                ' GetFullPath throw, and the generic catch wraps that.
                If Not System.IO.File.Exists(System.IO.Path.GetFullPath(System.IO.Path.Combine(sTemplatePath, sTemplateFile))) Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "hasTemplate", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "hasTemplate", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasTemplate")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode hasTemplate de pré-test d'une AU", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_hasTemplate_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "hasTemplate")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Test si le formulaire possede un document associé
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function hasDocument(ByVal sDocumentPath As String, ByVal sDocumentFile As String, ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = Nothing
            TraceHelp.DebutTrace("PreTest", "hasDocument")

            Try
                ' Same path logic as hasTemplate, applied to sDocumentPath and sDocumentFile. Only
                ' the file's presence on disk is tested, not whether Word has it open, which is
                ' what GetDocument checks.
                If Not System.IO.File.Exists(System.IO.Path.GetFullPath(System.IO.Path.Combine(sDocumentPath, sDocumentFile))) Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "hasDocument", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "hasDocument", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasDocument")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode hasDocument de pré-test d'une AU", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_hasDocument_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "hasDocument")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Vérifie le nombre de sections dans le document
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function CountSectionOk(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal iCountSection As Integer) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "CountSectionOk")

            Try
                ' Requires an exact match on Sections.Count. A document without section breaks has
                ' one section, so an iCountSection of 1 means no break, and each section break
                ' adds one.
                If oDocument.Sections.Count <> iCountSection Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "CountSectionOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "CountSectionOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CountSectionOk")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant le test sur le nombre de sections du document", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_CountSectionOK_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "CountSectionOk")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Vérifie le nombre de table des matières dans le document
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function CountTableOfContents(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "CountTableOfContents")

            Try
                ' The expected count is fixed at 1 rather than passed in, so a document with no
                ' table of contents fails, and so does one with two.
                If oDocument.TablesOfContents.Count <> 1 Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "CountTableOfContents", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "CountTableOfContents", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CountTableOfContents")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant le test sur le nombre de table de matière du document", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_CountTableOfContents_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "CountTableOfContents")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Vérifie le nombre de pages dans le document
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function CountPagesOk(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal iCountPage As Integer) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "CountPagesOk")

            Try

                ' The page count comes from Information(wdNumberOfPagesInDocument) on the
                ' whole-document range, which returns an Object that CInt converts. Word computes
                ' it from the current pagination, so the same text can give another count after
                ' changes of printer, margins or fonts. With an iCountPage of 2, a document that
                ' spills one line onto page 3 fails.
                If CInt(oDocument.Range().Information(Microsoft.Office.Interop.Word.WdInformation.wdNumberOfPagesInDocument)) <> iCountPage Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "CountPagesOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "CountPagesOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CountPagesOk")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant le test sur le nombre de pages du document", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_CountPagesOK_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "CountPagesOk")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Teste si le document est toujours en mode publipostage
        ''' </summary>
        ''' <param name="oDocument">Le document à analyser</param>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function isMergedDocument(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "isMergedDocument")

            Try

                ' Fails only on wdNotAMergeDocument. A document still set up as a mail-merge main
                ' document of any type passes, and one whose merge setup is gone leads to a
                ' restart.
                If oDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "isMergedDocument", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "isMergedDocument", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isMergedDocument")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant le test pour savoir si le document est toujours un document préparé pour le publipostage", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_CountSectionOK_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "isMergedDocument")
                Throw ExceptionToThrow
            End Try
        End Function

        ''' <summary>
        ''' Vérifier que l'affichage n'est pas en mode Aperçu.
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function ModePrintPreview(ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = Nothing

            Try
                ' Fails if any of three conditions holds on Word's active window: the magnifier is
                ' on, the view is print preview, or the view is reading view. Or does not
                ' short-circuit, so all three properties are read. When no window is open, reading
                ' ActiveWindow raises an error that the generic catch wraps.
                If ApplicationManager.Application.ActiveWindow.View.Magnifier Or
                    ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintPreview Or
                    ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdReadingView Then

                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_AN")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "ModePrintPreview", "ShowDialogAndWaitForManualAction")
                    ' This result asks the caller to wait for manual action, as IsDocumentActive
                    ' does.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsgBox)
                End If

                TraceHelp.FinTrace("PreTest", "ModePrintPreview", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "ModePrintPreview")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_ModePrintPreview
                TraceHelp.FinTrace("PreTest", "ModePrintPreview")
                Throw ExceptionToThrow

            End Try
        End Function

        ''' <summary>
        ''' Vérifier que l'affichage est bien en mode Aperçu avant impression.
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function IsPrintViewActive(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "IsPrintViewActive")

            Try
                ' Not binds tighter than Or, so the test reads as (Not view is wdPrintView) Or
                ' Magnifier. Print layout view without the magnifier passes, while draft view, or
                ' print layout with the magnifier on, both fail. This check reads the document's
                ' own ActiveWindow, whereas ModePrintPreview reads the application's.
                If Not oDocument.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView Or
                    oDocument.ActiveWindow.View.Magnifier Then

                    With oMsgBox
                        ' Shares the General_Message_AN text with ModePrintPreview.
                        .Message = resources.GetStringValue("General_Message_AN")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "IsPrintViewActive", "ShowDialogAndWaitForManualAction")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsgBox)
                End If

                TraceHelp.FinTrace("PreTest", "IsPrintViewActive", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsPrintViewActive")
                Throw
            Catch ex As Exception
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'affichage du mode aperçu avant impression", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_IsPrintViewActive
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "IsPrintViewActive")
                Throw ExceptionToThrow

            End Try
        End Function
    End Class

End Namespace
