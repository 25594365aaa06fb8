Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports ResourceManager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports MsExcel = Microsoft.Office.Interop.Excel

Namespace My.Component

    ''' <summary>
    ''' Les contrôles communs aux AU avant le test : Excel disponible et hors mode édition, le
    ''' classeur de travail ouvert, visible et actif, et les éléments que l'exercice a posés
    ''' (feuilles, commentaires, cellules, graphiques, images...) toujours en place. Chaque contrôle
    ''' rend Ok, ou l'état et le message qui disent à l'apprenant d'agir (attendre) ou de recommencer.
    ''' </summary>
    Friend NotInheritable Class PreTest

        ''' <summary>
        ''' Each value identifies one check. Wrap stores it in ErrorNumber, so a logged failure
        ''' points to the check that raised it. SeriesNb4OK and SeriesNb5OK share the SeriesNb
        ''' value. The text box and picture checks each pass their own value through HasShape.
        ''' </summary>
        Private Enum enuExceptionNumber
            PreTest_CommonTasks_Error = 2180430
            PreTest_IsInEditMode_Error = 2180431
            PreTest_GetWorkBook_Error = 2180432
            PreTest_IsWorkBookHide_Error = 2180433
            PreTest_IsWorkBookActive_Error = 2180434
            PreTest_IsSheetNumberOK_Error = 2180435
            PreTest_IsSheetsNameOK_Error = 2180436
            PreTest_IsCommentOK_Error = 2180437
            PreTest_IsSheetActive_Error = 2180438
            PreTest_IsValidCell_Error = 2180439
            PreTest_ModifCells_Error = 2180440
            PreTest_IsChartOK_Error = 2180441
            PreTest_SeriesNb_Error = 2180442
            PreTest_IsTextBoxOK_Error = 2180443
            PreTest_IsPictureOK_Error = 2180444
            PreTest_IsListObjectsNumberOk_Error = 2180445
            PreTest_CountFilterOk_Error = 2180446
            PreTest_IsPivotTableNumberOK_Error = 2180447
            PreTest_IsNormalView_Error = 2180448
            PreTest_IsCaptionWindowCorrect_Error = 2180449
            PreTest_isMedianTheme_Error = 2180450
        End Enum

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since every member is
        ''' Shared and nothing is kept between calls.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Un état avec la boîte de message de la clé donnée.
        ''' </summary>
        Private Shared Function Dialog(ByVal resources As ResourceManager, ByVal state As AssignedUnit.ReadyState.EnuReadyState, ByVal messageKey As String, ByVal method As String) As AssignedUnit.ReadyState
            ' Builds the warning box from the text under messageKey, with the shared warning
            ' title, an OK button and the exclamation icon. The state tells the caller what
            ' follows the box. The checks use ShowDialogAndWaitForManualAction when the learner
            ' can put things right in Excel (busy, editing, hidden window, wrong active workbook
            ' or sheet, view, caption). They use ShowDialogAndStartAgain when the exercise content
            ' itself no longer matches.
            Dim oMsgBox As New MessageBoxContent
            With oMsgBox
                .Message = resources.GetStringValue(messageKey)
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With
            ' Closing the trace here, with the state name as its result, means each check that
            ' ends in a dialog closes the trace its own DebutTrace opened, with no extra call.
            TraceHelp.FinTrace("PreTest", method, state.ToString())
            Return New AssignedUnit.ReadyState(state, oMsgBox)
        End Function

        ''' <summary>
        ''' The success path: closes the method's trace with "Ok" and returns a ready state that
        ''' carries no message box.
        ''' </summary>
        Private Shared Function Ok(ByVal method As String) As AssignedUnit.ReadyState
            TraceHelp.FinTrace("PreTest", method, "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

        ''' <summary>
        ''' Wraps any unexpected exception, keeping the original as inner exception, and tags it
        ''' with the check's number. It logs the error and closes the trace. It returns the
        ''' exception instead of throwing it, so callers write "Throw Wrap(...)" and the throw stays
        ''' visible in each Catch.
        ''' </summary>
        Private Shared Function Wrap(ByVal ex As Exception, ByVal number As enuExceptionNumber, ByVal method As String) As WindowsApplicationException
            Dim wrapped As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode " & method & " de pré-test d'une AU", ex)
            wrapped.ErrorNumber = number
            Trace.TraceError("Error : " & wrapped.ToString())
            ' This is the only FinTrace on the wrapped-error path, so the begin/end trace pairs
            ' stay balanced even when a check fails with an exception.
            TraceHelp.FinTrace("PreTest", method)
            Return wrapped
        End Function

        ''' <summary>
        ''' Teste la disponibilité de l'application : Excel occupé (dialogue modal) fait attendre
        ''' l'apprenant, Excel fermé ou absent fait recommencer l'exercice.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            ' Every check follows the same pattern: DebutTrace on entry, then exactly one FinTrace
            ' on each exit, through Ok, Dialog, Wrap or the rethrow branch.
            TraceHelp.DebutTrace("PreTest", "CommonTasks")
            Try
                Select Case ApplicationManager.IsApplicationAlive
                    ' A running but hidden Excel counts as available here. The visibility of the
                    ' workbook windows is checked separately by IsWorkBookHide.
                    Case ApplicationManager.EnuApplicationSate.Ok, ApplicationManager.EnuApplicationSate.NotVisible
                        Return Ok("CommonTasks")
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, "General_Message_AL", "CommonTasks")
                    ' Any state other than Ok, NotVisible or IsBusy, such as Excel being closed or
                    ' unreachable, ends in a restart rather than a wait.
                    Case Else
                        Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AM", "CommonTasks")
                End Select
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_CommonTasks_Error, "CommonTasks")
            End Try
        End Function

        ''' <summary>
        ''' Une cellule en cours de saisie (Excel pas prêt) fait attendre l'apprenant.
        ''' </summary>
        Friend Shared Function IsInEditMode(ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsInEditMode")
            Try
                ' Excel's Ready is False while a cell is being edited. When there is no
                ' Application object at all, the method returns Ok and leaves that case to the
                ' other checks.
                If ApplicationManager.Application IsNot Nothing AndAlso Not ApplicationManager.Application.Ready Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, "General_Message_AL", "IsInEditMode")
                End If
                Return Ok("IsInEditMode")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsInEditMode")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsInEditMode_Error, "IsInEditMode")
            End Try
        End Function

        ''' <summary>
        ''' Retrouve parmi les classeurs ouverts celui du chemin donné ; absent (fermé, renommé),
        ''' l'exercice est à recommencer.
        ''' </summary>
        Friend Shared Function GetWorkBook(ByVal resources As ResourceManager, ByRef oWorkbook As MsExcel.Workbook, ByVal sFullName As String) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "GetWorkBook")
            Try
                ' Cleared first, so a caller that ignores the returned state still finds Nothing
                ' whenever no workbook matched.
                oWorkbook = Nothing
                For Each oBook As MsExcel.Workbook In ApplicationManager.Application.Workbooks
                    ' Both paths go through GetFullPath and are compared ignoring case. For
                    ' example, "C:\Ex\..\Ex\Data.xlsx" matches "c:\ex\DATA.xlsx". The first
                    ' matching workbook is the one returned.
                    If String.Equals(System.IO.Path.GetFullPath(oBook.FullName), System.IO.Path.GetFullPath(sFullName), StringComparison.OrdinalIgnoreCase) Then
                        oWorkbook = oBook
                        Return Ok("GetWorkBook")
                    End If
                Next
                ' Reached only after every open workbook has been compared without a match. A
                ' workbook that was closed or saved under another name therefore restarts the
                ' exercise.
                Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AN", "GetWorkBook")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "GetWorkBook")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_GetWorkBook_Error, "GetWorkBook")
            End Try
        End Function

        ''' <summary>
        ''' La fenêtre du classeur de ce nom masquée (Affichage > Masquer) : l'apprenant la réaffiche.
        ''' </summary>
        Friend Shared Function IsWorkBookHide(ByVal resources As ResourceManager, ByVal sWorkbookName As String) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsWorkBookHide")
            Try
                For Each oBook As MsExcel.Workbook In ApplicationManager.Application.Workbooks
                    ' Matches on the workbook name only, not the full path, ignoring case. When no
                    ' open workbook has that name, the loop finds nothing and the method returns
                    ' Ok.
                    If String.Equals(oBook.Name, sWorkbookName, StringComparison.OrdinalIgnoreCase) Then
                        ' A workbook can have several windows (opened with New Window). If any one
                        ' of them is hidden, the learner is asked to act, even when another window
                        ' is visible.
                        For Each oWindow As MsExcel.Window In oBook.Windows
                            If Not oWindow.Visible Then
                                Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, "General_Message_AO", "IsWorkBookHide")
                            End If
                        Next
                    End If
                Next
                Return Ok("IsWorkBookHide")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsWorkBookHide")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsWorkBookHide_Error, "IsWorkBookHide")
            End Try
        End Function

        ''' <summary>
        ''' Le classeur de travail doit être le classeur actif.
        ''' </summary>
        Friend Shared Function IsWorkBookActive(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsWorkBookActive")
            Try
                Dim oActive As MsExcel.Workbook = ApplicationManager.Application.ActiveWorkbook
                ' ActiveWorkbook is Nothing when no workbook window is active, which is also
                ' treated as the wrong workbook. FullName is compared as is, ignoring case,
                ' without the GetFullPath step used in GetWorkBook. oWorkbook must not be Nothing;
                ' otherwise the exception is wrapped.
                If oActive Is Nothing OrElse Not String.Equals(oActive.FullName, oWorkbook.FullName, StringComparison.OrdinalIgnoreCase) Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, "General_Message_AP", "IsWorkBookActive")
                End If
                Return Ok("IsWorkBookActive")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsWorkBookActive")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsWorkBookActive_Error, "IsWorkBookActive")
            End Try
        End Function

        ''' <summary>
        ''' Le nombre de feuilles du classeur est celui de l'exercice (Var_SheetsNumber).
        ''' </summary>
        Friend Shared Function IsSheetNumberOK(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsSheetNumberOK")
            Try
                ' The comparison is between strings. Three sheets give "3", which must equal the
                ' resource text exactly, so a value such as " 3" or "03" fails. Sheets also counts
                ' chart sheets, not just worksheets.
                If oWorkbook.Sheets.Count.ToString() <> resources.GetStringValue("Var_SheetsNumber") Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AQ", "IsSheetNumberOK")
                End If
                Return Ok("IsSheetNumberOK")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsSheetNumberOK")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsSheetNumberOK_Error, "IsSheetNumberOK")
            End Try
        End Function

        ''' <summary>
        ''' Les feuilles portent, dans l'ordre, les noms de l'exercice (Var_SheetsName, séparés par ";").
        ''' </summary>
        Friend Shared Function IsSheetsNameOK(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsSheetsNameOK")
            Try
                ' Splitting "Data;Summary" gives two names. Entry i-1 is the expected name of
                ' sheet i, since Sheets is 1-based and the array is 0-based.
                Dim tNames() As String = resources.GetStringValue("Var_SheetsName").Split(";"c)
                For i As Integer = 1 To oWorkbook.Sheets.Count
                    ' A workbook with more sheets than listed names fails at the first sheet
                    ' without a name. Only as many names as there are sheets are compared. Each
                    ' sheet is cast to Worksheet, so a chart sheet raises an exception that comes
                    ' back wrapped with this check's number.
                    If i > tNames.Length OrElse Not String.Equals(CType(oWorkbook.Sheets(i), MsExcel.Worksheet).Name, tNames(i - 1), StringComparison.OrdinalIgnoreCase) Then
                        Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AQ", "IsSheetsNameOK")
                    End If
                Next
                Return Ok("IsSheetsNameOK")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsSheetsNameOK")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsSheetsNameOK_Error, "IsSheetsNameOK")
            End Try
        End Function

        ''' <summary>
        ''' Le commentaire posé par InitComplete (Comment_General) est toujours sur la cellule.
        ''' </summary>
        Friend Shared Function IsCommentOK(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal iSheet As Integer, ByVal sCell As String) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsCommentOK")
            Try
                ' iSheet indexes Worksheets (1-based, worksheets only), not Sheets. An address
                ' that Range cannot parse throws, and the error is wrapped.
                Dim oRange As MsExcel.Range = CType(oWorkbook.Worksheets(iSheet), MsExcel.Worksheet).Range(sCell)
                ' A missing comment and a comment whose whole text differs from Comment_General
                ' are treated the same way: the exercise restarts. OrElse skips reading Text when
                ' there is no comment.
                If oRange.Comment Is Nothing OrElse oRange.Comment.Text() <> resources.GetStringValue("Comment_General") Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AR", "IsCommentOK")
                End If
                Return Ok("IsCommentOK")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsCommentOK")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsCommentOK_Error, "IsCommentOK")
            End Try
        End Function

        ''' <summary>
        ''' La feuille donnée doit être la feuille active.
        ''' </summary>
        Friend Shared Function IsSheetActive(ByVal resources As ResourceManager, ByVal oSheet As MsExcel.Worksheet) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsSheetActive")
            Try
                ' Parent is the workbook, reached through Object, so ActiveSheet is resolved at
                ' run time. TryCast yields Nothing when the active sheet is a chart sheet, and
                ' that case is handled like the wrong sheet.
                Dim oActive As MsExcel.Worksheet = TryCast(oSheet.Parent.ActiveSheet, MsExcel.Worksheet)
                ' Excel does not allow two sheets in one workbook whose names differ only by case.
                ' Comparing names while ignoring case is therefore enough to identify the sheet.
                If oActive Is Nothing OrElse Not String.Equals(oActive.Name, oSheet.Name, StringComparison.OrdinalIgnoreCase) Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, "General_Message_AS", "IsSheetActive")
                End If
                Return Ok("IsSheetActive")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsSheetActive")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsSheetActive_Error, "IsSheetActive")
            End Try
        End Function

        ''' <summary>
        ''' Chaque cellule {n° de feuille, adresse} existe et n'est ni vide ni en erreur.
        ''' </summary>
        Friend Shared Function IsValidCell(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal tCells As Object(,)) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsValidCell")
            Dim oCommon As New Tools.Common
            Try
                ' tCells is a two-column array: column 0 holds a worksheet index and column 1
                ' holds an address. UBound with no dimension argument returns the last row index.
                For i As Integer = 0 To UBound(tCells)
                    Dim oSheet As MsExcel.Worksheet = CType(oWorkbook.Worksheets(CInt(tCells(i, 0))), MsExcel.Worksheet)
                    ' An address can name a range, and every cell in it is tested. For example,
                    ' {{1, "B2:B4"}, {2, "C5"}} checks B2, B3 and B4 on worksheet 1, then C5 on
                    ' worksheet 2. The first failing cell stops the loop.
                    For Each oCell As MsExcel.Range In oSheet.Range(CStr(tCells(i, 1)))
                        ' Text is the displayed text. A cell that shows a value, even "####" in a
                        ' narrow column, is not empty here. Cells with an error result are caught
                        ' by the isErrorFormula call.
                        If oCell.Text.ToString().Length = 0 OrElse oCommon.isErrorFormula(oCell, resources) Then
                            Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AT", "IsValidCell")
                        End If
                    Next
                Next
                Return Ok("IsValidCell")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsValidCell")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsValidCell_Error, "IsValidCell")
            End Try
        End Function

        ''' <summary>
        ''' Les cellules données gardent les valeurs relevées à l'initialisation (tCells(i) garde
        ''' tValues(i)) : une donnée modifiée fait recommencer l'exercice.
        ''' </summary>
        Friend Shared Function ModifCells(ByVal resources As ResourceManager, ByVal oSheet As MsExcel.Worksheet, ByVal tCells() As Object, ByVal tValues() As Object) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "ModifCells")
            Try
                ' tCells and tValues are parallel. tValues needs at least as many items as tCells,
                ' or the indexing throws and the error comes back wrapped.
                For i As Integer = 0 To tCells.Length - 1
                    ' Both sides are turned into strings before comparing. Convert.ToString gives
                    ' an empty string for Nothing, so an empty cell matches a stored Nothing or
                    ' "". Numbers are formatted in the current culture: 12.5 becomes "12,5" under
                    ' a French culture, and the stored value must produce the same text.
                    If Convert.ToString(oSheet.Range(CStr(tCells(i))).Value) <> Convert.ToString(tValues(i)) Then
                        Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AT", "ModifCells")
                    End If
                Next
                Return Ok("ModifCells")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "ModifCells")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_ModifCells_Error, "ModifCells")
            End Try
        End Function

        ''' <summary>
        ''' La feuille donnée porte toujours le graphique de l'exercice.
        ''' </summary>
        Friend Shared Function IsChartOK(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal iSheet As Integer) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsChartOK")
            Try
                ' Any embedded chart on the worksheet is enough. Which chart it is, and its
                ' content, are left to SeriesNb.
                If CType(oWorkbook.Worksheets(iSheet), MsExcel.Worksheet).ChartObjects.Count < 1 Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AU", "IsChartOK")
                End If
                Return Ok("IsChartOK")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsChartOK")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsChartOK_Error, "IsChartOK")
            End Try
        End Function

        ''' <summary>
        ''' Le premier graphique de la feuille garde ses 4 séries.
        ''' </summary>
        Friend Shared Function SeriesNb4OK(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal iSheet As Integer) As AssignedUnit.ReadyState
            ' Fixes the expected series count at 4 for exercises whose chart has four series. The
            ' trace and the error number are those of SeriesNb.
            Return SeriesNb(resources, oWorkbook, iSheet, 4)
        End Function

        ''' <summary>
        ''' Le premier graphique de la feuille garde ses 5 séries.
        ''' </summary>
        Friend Shared Function SeriesNb5OK(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal iSheet As Integer) As AssignedUnit.ReadyState
            Return SeriesNb(resources, oWorkbook, iSheet, 5)
        End Function

        Private Shared Function SeriesNb(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal iSheet As Integer, ByVal iCount As Integer) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "SeriesNb")
            Try
                ' Always reads the first embedded chart. When the sheet has no chart, this index
                ' throws and the result is a wrapped exception rather than a restart state.
                ' Calling IsChartOK first turns that case into a dialog.
                Dim oChart As MsExcel.Chart = CType(CType(oWorkbook.Worksheets(iSheet), MsExcel.Worksheet).ChartObjects(1), MsExcel.ChartObject).Chart
                ' The count must match exactly. With 5 expected, a chart with 4 or with 6 series
                ' both restart the exercise.
                If oChart.SeriesCollection.Count <> iCount Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AU", "SeriesNb")
                End If
                Return Ok("SeriesNb")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "SeriesNb")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_SeriesNb_Error, "SeriesNb")
            End Try
        End Function

        ''' <summary>
        ''' La zone de texte de l'exercice (Var_NameTextBox) est toujours sur la feuille.
        ''' </summary>
        Friend Shared Function IsTextBoxOK(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal iSheet As Integer) As AssignedUnit.ReadyState
            Return HasShape(resources, oWorkbook, iSheet, "Var_NameTextBox", "IsTextBoxOK", enuExceptionNumber.PreTest_IsTextBoxOK_Error)
        End Function

        ''' <summary>
        ''' L'image de l'exercice (Var_PictureName) est toujours sur la feuille.
        ''' </summary>
        Friend Shared Function IsPictureOK(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal iSheet As Integer) As AssignedUnit.ReadyState
            Return HasShape(resources, oWorkbook, iSheet, "Var_PictureName", "IsPictureOK", enuExceptionNumber.PreTest_IsPictureOK_Error)
        End Function

        ''' <summary>
        ''' Shared by the text box and picture checks. The caller supplies the resource key holding
        ''' the shape name, plus its own method name and error number, so the traces and errors
        ''' still name the original check.
        ''' </summary>
        Private Shared Function HasShape(ByVal resources As ResourceManager, ByVal oWorkbook As MsExcel.Workbook, ByVal iSheet As Integer, ByVal sNameKey As String, ByVal method As String, ByVal number As enuExceptionNumber) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", method)
            Try
                Dim sName As String = resources.GetStringValue(sNameKey)
                For Each oShape As MsExcel.Shape In CType(oWorkbook.Worksheets(iSheet), MsExcel.Worksheet).Shapes
                    ' Only the shape name is tested, ignoring case. Any shape with that name
                    ' passes, whatever its type. The first match ends the search.
                    If String.Equals(oShape.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return Ok(method)
                Next
                ' Reached when no shape on the worksheet carries the expected name, for example
                ' after the learner deleted or renamed it.
                Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AV", method)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", method)
                Throw
            Catch ex As Exception
                Throw Wrap(ex, number, method)
            End Try
        End Function

        ''' <summary>
        ''' La feuille porte un tableau (liste) au moins.
        ''' </summary>
        Friend Shared Function IsListObjectsNumberOk(ByVal resources As ResourceManager, ByVal oSheet As MsExcel.Worksheet) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsListObjectsNumberOk")
            Try
                ' Any table (ListObject) on the sheet passes. Its range and name are not checked.
                If oSheet.ListObjects.Count < 1 Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AW", "IsListObjectsNumberOk")
                End If
                Return Ok("IsListObjectsNumberOk")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsListObjectsNumberOk_Error, "IsListObjectsNumberOk")
            End Try
        End Function

        ''' <summary>
        ''' Le filtre automatique de la feuille porte au moins iCount colonnes.
        ''' </summary>
        Friend Shared Function CountFilterOk(ByVal resources As ResourceManager, ByVal oSheet As MsExcel.Worksheet, ByVal iCount As Integer) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "CountFilterOk")
            Try
                ' AutoFilter is Nothing when the sheet has no automatic filter, and OrElse then
                ' skips reading Filters. Excel keeps one Filter per column of the filtered range,
                ' so a filter over A1:E20 counts 5 and passes for any iCount up to 5.
                If oSheet.AutoFilter Is Nothing OrElse oSheet.AutoFilter.Filters.Count < iCount Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AW", "CountFilterOk")
                End If
                Return Ok("CountFilterOk")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CountFilterOk")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_CountFilterOk_Error, "CountFilterOk")
            End Try
        End Function

        ''' <summary>
        ''' La feuille porte un tableau croisé dynamique au moins.
        ''' </summary>
        Friend Shared Function IsPivotTableNumberOK(ByVal resources As ResourceManager, ByVal oSheet As MsExcel.Worksheet) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsPivotTableNumberOK")
            Try
                ' PivotTables called without an argument returns the collection as Object, so it
                ' is cast before Count is read.
                If CType(oSheet.PivotTables(), MsExcel.PivotTables).Count < 1 Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AW", "IsPivotTableNumberOK")
                End If
                Return Ok("IsPivotTableNumberOK")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsPivotTableNumberOK_Error, "IsPivotTableNumberOK")
            End Try
        End Function

        ''' <summary>
        ''' La fenêtre active est en affichage Normal.
        ''' </summary>
        Friend Shared Function IsNormalView(ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsNormalView")
            Try
                ' Reads the view of whichever window is active. Page Break Preview or Page Layout
                ' asks the learner to switch back. When no window is active, ActiveWindow is
                ' Nothing and the resulting exception comes back wrapped.
                If ApplicationManager.Application.ActiveWindow.View <> MsExcel.XlWindowView.xlNormalView Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, "General_Message_AX", "IsNormalView")
                End If
                Return Ok("IsNormalView")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsNormalView")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsNormalView_Error, "IsNormalView")
            End Try
        End Function

        ''' <summary>
        ''' La fenêtre active est celle du classeur de travail (son titre est File_DestinationName_1).
        ''' </summary>
        Friend Shared Function IsCaptionWindowCorrect(ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "IsCaptionWindowCorrect")
            Try
                ' The active window's caption must equal the expected file name, ignoring case.
                ' Excel adds a suffix such as ":2" to the caption when a workbook has more than
                ' one window, so those windows do not match. The message is the same as in
                ' IsWorkBookActive.
                If Not String.Equals(ApplicationManager.Application.ActiveWindow.Caption, resources.GetStringValue("File_DestinationName_1"), StringComparison.OrdinalIgnoreCase) Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, "General_Message_AP", "IsCaptionWindowCorrect")
                End If
                Return Ok("IsCaptionWindowCorrect")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_IsCaptionWindowCorrect_Error, "IsCaptionWindowCorrect")
            End Try
        End Function

        ''' <summary>
        ''' Le classeur garde le thème Médian de l'exercice.
        ''' </summary>
        Friend Shared Function isMedianTheme(ByVal resources As ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("PreTest", "isMedianTheme")
            Try
                ' The decision is delegated to a new Tools.OfficeTheme instance on each call. A
                ' False result means the theme was changed, and the exercise restarts.
                If Not New Tools.OfficeTheme().isMedianTheme(oTheme) Then
                    Return Dialog(resources, AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, "General_Message_AY", "isMedianTheme")
                End If
                Return Ok("isMedianTheme")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isMedianTheme")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.PreTest_isMedianTheme_Error, "isMedianTheme")
            End Try
        End Function

    End Class

End Namespace
