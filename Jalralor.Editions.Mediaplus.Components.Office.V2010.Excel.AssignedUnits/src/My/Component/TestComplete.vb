Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Win32
Imports System.IO
Imports ResourceManager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports MsExcel = Microsoft.Office.Interop.Excel

Namespace My.Component

    ''' <summary>
    ''' Les opérations communes de fin d'AU : Excel disponible, fermeture des classeurs de
    ''' l'exercice, retour aux paramètres de l'utilisateur.
    ''' </summary>
    Friend NotInheritable Class TestComplete

        ''' <summary>
        ''' Error numbers that Wrap stores on the wrapped exception. Each catching method has its
        ''' own number, so a logged error points back to the step that failed.
        ''' </summary>
        Private Enum enuExceptionNumber
            TestComplete_CommonTasks_Error = 2180465
            TestComplete_CloseWorkingFile_Error = 2180466
            TestComplete_CloseOtherFiles_Error = 2180467
            TestComplete_RestoreParamUser_Error = 2180468
            TestComplete_CloseAllFilesInJalralorFolders_Error = 2180469
            TestComplete_CloseNewFiles_Error = 2180470
        End Enum

        ''' <summary>
        ''' The constructor is private and every member is Shared, so the class is used without
        ''' creating an instance.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Turns an unexpected exception into a WindowsApplicationException that keeps the original
        ''' as its inner exception and carries the method's number. It logs the error and closes
        ''' that method's trace before the caller throws it. The callers rethrow
        ''' WindowsApplicationException unchanged before reaching this path, so an error is never
        ''' wrapped twice.
        ''' </summary>
        Private Shared Function Wrap(ByVal ex As Exception, ByVal number As enuExceptionNumber, ByVal method As String) As WindowsApplicationException
            Dim wrapped As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode " & method & " de fin d'une AU", ex)
            wrapped.ErrorNumber = number
            Trace.TraceError("Error : " & wrapped.ToString())
            TraceHelp.FinTrace("TestComplete", method)
            Return wrapped
        End Function

        ''' <summary>
        ''' Builds a warning box with only an OK button, the text under messageKey and the shared
        ''' warning title. It returns that box inside a ReadyState asking the caller to show it and
        ''' wait for the learner to act.
        ''' </summary>
        Private Shared Function Warning(ByVal resources As ResourceManager, ByVal messageKey As String) As AssignedUnit.ReadyState
            Dim messageContent As New MessageBoxContent
            With messageContent
                .Message = resources.GetStringValue(messageKey)
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Warning
            End With
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageContent)
        End Function

        ''' <summary>
        ''' Excel occupé : l'apprenant attend ; Excel fermé : None (None), l'AU ferme alors les
        ''' fichiers des dossiers de l'exercice.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("TestComplete", "CommonTasks")
            Try
                ' Ok and NotVisible both count as ready, and IsBusy returns the warning. Every
                ' other state falls to Case Else and yields None, with no dialog.
                Select Case ApplicationManager.IsApplicationAlive
                    Case ApplicationManager.EnuApplicationSate.Ok, ApplicationManager.EnuApplicationSate.NotVisible
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "Ok")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return Warning(resources, "General_Message_AL")
                    Case Else
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.None)
                End Select
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.TestComplete_CommonTasks_Error, "CommonTasks")
            End Try
        End Function

        ''' <summary>
        ''' Ferme sans enregistrer les classeurs File_DestinationName_1 à File_DestinationName_iNbFile.
        ''' </summary>
        Friend Shared Sub CloseWorkingFile(ByVal resources As ResourceManager, Optional ByVal iNbFile As Integer = 1)
            TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")
            Try
                ' Resource keys are numbered from 1. With iNbFile = 2, workbooks named by
                ' File_DestinationName_1 and then File_DestinationName_2 are closed. When iNbFile
                ' is 0 or less, the loop does not run and nothing is closed.
                For i As Integer = 1 To iNbFile
                    For Each oWorkbook As MsExcel.Workbook In ApplicationManager.Application.Workbooks
                        ' The expected name is read again for every open workbook and compared
                        ' without regard to case, so "Exo.xlsx" matches "EXO.XLSX".
                        If String.Equals(oWorkbook.Name, resources.GetStringValue("File_DestinationName_" & i), StringComparison.OrdinalIgnoreCase) Then
                            ' Passing False discards unsaved changes without asking the learner.
                            oWorkbook.Close(False)
                        End If
                    Next
                Next
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.TestComplete_CloseWorkingFile_Error, "CloseWorkingFile")
            End Try
            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
        End Sub

        ''' <summary>
        ''' Des classeurs de l'apprenant encore ouverts : il les ferme lui-même (attente).
        ''' </summary>
        Friend Shared Function CloseOtherFiles(ByVal resources As ResourceManager) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")
            Try
                ' Any open workbook counts, whatever its origin. If the exercise and new workbooks
                ' are still open when this runs, they also trigger the warning.
                If ApplicationManager.Application.Workbooks.Count > 0 Then
                    TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")
                    Return Warning(resources, "General_Message_AO")
                End If
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.TestComplete_CloseOtherFiles_Error, "CloseOtherFiles")
            End Try
        End Function

        ''' <summary>
        ''' Rend à l'utilisateur ce que PreInit.SaveParamUser a relevé : dossier par défaut (macro
        ''' SetRep du classeur File_Macro), schéma d'infobulles, indicateurs de commentaire.
        ''' </summary>
        Friend Shared Sub RestoreParamUser(ByVal resources As ResourceManager, ByVal sPathFileMacro As String, ByVal userParameters As UserParameters)
            Dim oMacro As MsExcel.Workbook = Nothing
            Dim oRegistryCU As RegistryKey = Nothing
            TraceHelp.DebutTrace("TestComplete", "RestoreParamUser")
            Try
                ' When no parameters were saved, nothing is restored and the method ends normally.
                If userParameters IsNot Nothing Then
                    ' The macro workbook is opened from sPathFileMacro so that its SetRep macro
                    ' can receive the saved folder. It is closed without saving, then cleared so
                    ' that Finally does not close it a second time.
                    oMacro = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(sPathFileMacro, resources.GetStringValue("File_Macro"))))
                    ' The macro is addressed as workbook!module.SetRep, with all three parts taken
                    ' from the resources.
                    ApplicationManager.Application.Run(resources.GetStringValue("File_Macro") & "!" & resources.GetStringValue("ModuleName_Macro") & ".SetRep", userParameters.OldFilePath)
                    oMacro.Close(False)
                    oMacro = Nothing

                    ' The key is opened for writing. If it does not exist, the tooltip setting is
                    ' skipped without any error.
                    oRegistryCU = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars", True)
                    If oRegistryCU IsNot Nothing Then
                        ' An empty ShowToolTips means no value was saved, so the registry is left
                        ' as it is. Otherwise CInt converts the text, and text that is not numeric
                        ' throws, which ends up as the wrapped RestoreParamUser error.
                        If userParameters.ShowToolTips.Length > 0 Then
                            oRegistryCU.SetValue("ScreenTipScheme", CInt(userParameters.ShowToolTips), RegistryValueKind.DWord)
                        End If
                        oRegistryCU.Close()
                    End If

                    ' The comment indicator is set only after both the macro and the registry
                    ' steps have succeeded, because a failure in either one skips it.
                    ApplicationManager.Application.DisplayCommentIndicator = userParameters.CommentStatus
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.TestComplete_RestoreParamUser_Error, "RestoreParamUser")
            Finally
                ' oMacro is still set here only when an exception came between opening and closing
                ' the macro workbook.
                If oMacro IsNot Nothing Then oMacro.Close(False)
                oMacro = Nothing
                oRegistryCU = Nothing
            End Try
            ' Only the successful path reaches this trace end, because the catch blocks close the
            ' trace themselves.
            TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
        End Sub

        ''' <summary>
        ''' Ferme sans enregistrer tous les classeurs ouverts depuis le dossier des exercices ou
        ''' celui des modèles.
        ''' </summary>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal sJalralorExerciceFolderPath As String, ByVal sJalralorTemplateFolderPath As String, ByVal Resource As ResourceManager) As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")
            Try
                ' When there is no Excel application, nothing is closed and the result is still
                ' Ok.
                If ApplicationManager.Application IsNot Nothing Then
                    ' Both folders are normalised with GetFullPath, the same form used for each
                    ' workbook path, so the prefix test compares like with like. For example,
                    ' folder C:\Ex and a workbook in C:\Ex\Unit1 match.
                    Dim tFolders() As String = {Path.GetFullPath(sJalralorExerciceFolderPath), Path.GetFullPath(sJalralorTemplateFolderPath)}
                    For Each oWorkbook As MsExcel.Workbook In ApplicationManager.Application.Workbooks
                        ' A workbook that was never saved has an empty Path and is skipped here.
                        ' CloseNewFiles is the method that closes those.
                        If oWorkbook.Path.Length > 0 AndAlso tFolders.Any(Function(f) Path.GetFullPath(oWorkbook.Path).StartsWith(f, StringComparison.OrdinalIgnoreCase)) Then
                            oWorkbook.Close(False)
                        End If
                    Next
                End If
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As Exception
                ' A workbook that cannot be closed is left to the learner.
                Trace.TraceWarning("Error : " & ex.Message)
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")
                ' Unlike the other methods, this one reports any failure as a warning instead of
                ' throwing. It uses the same message key as CloseOtherFiles.
                Return Warning(Resource, "General_Message_AO")
            End Try
        End Function

        ''' <summary>
        ''' Ferme sans enregistrer les nouveaux classeurs jamais enregistrés (Classeur1...).
        ''' </summary>
        Friend Shared Sub CloseNewFiles()
            TraceHelp.DebutTrace("TestComplete", "CloseNewFiles")
            Try
                For Each oWorkbook As MsExcel.Workbook In ApplicationManager.Application.Workbooks
                    ' An empty Path marks a workbook that has never been saved, such as a new
                    ' blank workbook. It is closed without saving.
                    If oWorkbook.Path.Length = 0 Then oWorkbook.Close(False)
                Next
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                Throw
            Catch ex As Exception
                Throw Wrap(ex, enuExceptionNumber.TestComplete_CloseNewFiles_Error, "CloseNewFiles")
            End Try
            ' This is reached only when every workbook has been handled without an exception.
            TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
        End Sub

    End Class

End Namespace
