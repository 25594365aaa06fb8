' Shared helpers, never instantiated, for the work done when the test of a question in the Outlook
' component is complete. They restore the user's saved settings, report whether Outlook is ready,
' close extra windows and delete the folders the tests created, and check whether an attachment is
' still open in Word or Excel. Each method brackets its work with indented trace lines and
' rethrows a WindowsApplicationException unchanged. Any other exception is wrapped in a new
' WindowsApplicationException, and three of the four methods also set its ErrorNumber from the
' enum. The state checks return a ReadyState of OK, None, or ShowDialogAndWaitForManualAction
' carrying a warning box for the user.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.VisualBasic
Imports System
Imports System.diagnostics
Imports System.runtime
Imports System.Security
Imports Microsoft.Win32

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools

Namespace My.Component


#Region "Class"
    ''' <summary>
    ''' Class for the common tasks run when the test of a question is complete.
    ''' </summary>
    ''' <remarks></remarks>
    Friend NotInheritable Class TestComplete

#Region "-: Constantes"

        ''' <summary>
        ''' Enumeration of the numbers of the errors of the function TestComplete
        ''' </summary>
        ''' <remarks></remarks>
        Friend Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' An error occurred into "RestoreParamUser" function
            ''' </summary>
            ''' <remarks></remarks>
            TestComplete_RestoreParamUser_Error = 2043756
            ''' <summary>
            ''' An error occurred into "CommonTasks" function
            ''' </summary>
            ''' <remarks></remarks>
            TestComplete_CommonTasks_Error = 2043757
            ''' <summary>
            ''' An error occurred into "closeAllJalralorWindows" function
            ''' </summary>
            ''' <remarks></remarks>
            TestComplete_CloseAllJalralorWindows_Error = 2043758
            ''' <summary>
            ''' An error occurred into "FinalTasks" function
            ''' </summary>
            ''' <remarks></remarks>
            TestComplete_FinalTasks_Error = 2043759

        End Enum

#End Region

#Region "-: Variables privées"

        ''' <summary>
        ''' This variable used to access to functions common for all the development
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared pioCommon As AssignedUnits.Tools.Common = New AssignedUnits.Tools.Common()


        ''' <summary>
        ''' This variable is used as an object to access to functions for the JalralorFolder.pst in Outlook
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared pioJalralorManager As AssignedUnits.Tools.JalralorFolderManager = New JalralorFolderManager()


        ''' <summary>
        ''' This variable is used as an object to access to dialogbox common to all development
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared pioDialogBox As AssignedUnits.Tools.DialogBox = New DialogBox()

#End Region

        ''' <summary>
        ''' The private constructor stops instances from being created. All work goes through the
        ''' shared members and the helper objects in the shared fields, which are built once for the
        ''' type.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "-: Méthodes privées"


        ''' <summary>
        ''' This function restore the user's parameters previously save by the call of SaveParamUser
        ''' </summary>
        ''' <remarks></remarks>
        ''' 
        Friend Shared Sub RestoreParamUser(ByVal userParameters As UserParameters)

            ' Registry path, under the current user's hive, where the quick-search value is
            ' removed.
            Dim psREGISTRY_KEY_PATH As String = "Software\Microsoft\Office\12.0\Outlook\Options\General"

            Dim poMRURegKey As RegistryKey = Nothing

            ' Every Indent here is matched by the Unindent in Finally, so trace nesting stays
            ' balanced even when the method throws.
            Trace.WriteLine("DEBUT function TestComplete.RestoreParamUser")

            Trace.Indent()

            Try

                ' restore the quick search
                If (userParameters.quickSearch) Then
                    ' The key is opened writable because DeleteValue needs write access.
                    ' OpenSubKey returns Nothing when the key does not exist, and then the
                    ' deletion is skipped.
                    poMRURegKey = Registry.CurrentUser.OpenSubKey(psREGISTRY_KEY_PATH, True)
                    If Not poMRURegKey Is Nothing Then
                        'Suppression valeur du registre
                        If Not poMRURegKey.GetValue("PONT_STRING") Is Nothing Then
                            ' The value is deleted only when GetValue finds it, so a missing value
                            ' is not treated as an error.
                            poMRURegKey.DeleteValue("PONT_STRING")
                        End If
                        poMRURegKey.Close()
                    End If
                End If

                'TV 2251 _ Restauration de la folder par défaut si active dans les préferences
                If userParameters.countExplorers > 0 Then
                    ' The default folder is restored only when the saved parameters record at
                    ' least one explorer. With countExplorers = 0 this step is skipped, and the
                    ' method goes straight to the MRU list.
                    pioCommon.restoreDefaultFolder(userParameters)
                End If
                'fin TV 2251 

                ' restore the MRU list

                poMRURegKey = pioCommon.getMruRegKey()
                ' The MRU list is restored on every call, whatever the two flags above say. The
                ' poMRURegKey variable is reused here for the key returned by getMruRegKey.
                pioCommon.restoreMruValues(poMRURegKey, userParameters)

            Catch wae As WindowsApplicationException
                ' A bare Throw keeps the original stack trace and error number, so errors already
                ' wrapped by the helpers reach the caller as they are.
                Throw
            Catch ex As Exception
                Dim we As WindowsApplicationException
                ' Any other failure, including a NullReferenceException when userParameters is
                ' Nothing, is wrapped with the original as its inner exception.
                we = New WindowsApplicationException(
                "Une erreur est survenue durant l'appel de la méthode TestComplete.RestoreParamUser pour la vérification sur la restauration des paramètres utilisateurs", ex)
                Trace.TraceError("Error : " & we.ToString())
                ' The number 2043756 tells the caller which step of the test-complete sequence
                ' failed.
                we.ErrorNumber = CInt(enuExceptionNumber.TestComplete_RestoreParamUser_Error)

                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TestComplete.RestoreParamUser")
            End Try

        End Sub

        ''' <summary>
        ''' Maps the state reported by ApplicationManager.IsApplicationAlive to a ReadyState the
        ''' caller acts on: Ok gives OK, IsBusy gives a warning dialog to wait on, and every other
        ''' state gives None.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState

            Dim returnCode As AssignedUnit.ReadyState
            Dim state As ApplicationManager.EnuApplicationSate
            Dim poMessageBoxContent As MessageBoxContent = Nothing


            Trace.WriteLine("DEBUT function TestComplete.CommonTasks")

            Trace.Indent()


            Try

                'si il y a une Erreur au niveau du fichier Ini ou si Outlook est dans un état innatendu
                state = ApplicationManager.IsApplicationAlive

                Select Case state
                    ' Ok has no body, so control leaves the Select and reaches the OK result built
                    ' after it.
                    Case ApplicationManager.EnuApplicationSate.Ok

                    ' Same resource keys, button and icon as the manager's BeforeQuit check, so a
                    ' busy Outlook shows the same warning in both places.
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        poMessageBoxContent = New MessageBoxContent
                        With poMessageBoxContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        ' The message box content travels with the ReadyState, and the caller
                        ' shows it and waits for the user to act.
                        returnCode = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, poMessageBoxContent)
                        Return returnCode

                    ' Returning from inside the Try still runs the Finally block, so the trace is
                    ' unindented on every exit path.
                    Case ApplicationManager.EnuApplicationSate.IsNotInstalled
                        Trace.TraceInformation("Retour : None")
                        returnCode = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.None)
                        Return returnCode

                    ' Covers any state the cases above do not list and treats it like
                    ' IsNotInstalled.
                    Case Else
                        Trace.TraceInformation("Retour : None")
                        returnCode = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.None)
                        Return returnCode
                End Select

                ' This line is reached only from the Ok case, because every other case has already
                ' returned.
                Trace.TraceInformation("Retour : OK")
                returnCode = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch wae As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As WindowsApplicationException
                we = New WindowsApplicationException(
                "Une erreur est survenue durant l'appel de la méthode TestComplete.CommonTasks pour chaque AU", ex)
                Trace.TraceError("Error : " & we.ToString())
                we.ErrorNumber = CInt(enuExceptionNumber.TestComplete_CommonTasks_Error)

                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TestComplete.CommonTasks")
            End Try

            Return returnCode
        End Function

        ''' <summary>
        ''' FinalTasks: general final action for the testcomplete of the question
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub FinalTasks(ByVal resources As V1.AssignedUnit.ResourceManager)

            ' Closes the extra Mediaplus windows first and then deletes the folders the tests
            ' created. If the close step throws, the deletion does not run.
            Trace.WriteLine("DEBUT function TestComplete.FinalTasks")

            Trace.Indent()

            Try

                'fermer les fenetres supplémentaires Mediaplus créées
                pioJalralorManager.closeAllJalralorWindows(resources)


                'supprimer les objets Outlook crées automatiquemment par les tests (cf OutlookUnitSetup) -> jalralorFolder.pst
                pioJalralorManager.deleteAllJalralorFolders(resources)

            Catch wae As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As WindowsApplicationException
                we = New WindowsApplicationException(
                "Une erreur est survenue durant l'appel de la fonction TestComplete.FinalTasks pour la finalisation du TestComplete de la question", ex)
                Trace.TraceError("Error : " & we.ToString())
                ' The error is tagged with 2043759, the FinalTasks number.
                we.ErrorNumber = CInt(enuExceptionNumber.TestComplete_FinalTasks_Error)

                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TestComplete.FinalTasks")
            End Try

        End Sub

        ''' <summary>
        ''' Common function to be used to close an attachement file
        ''' </summary>
        ''' <param name="sNameWindow"></param>
        ''' <param name="resources"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function CloseFile(ByVal sNameWindow As String, ByVal resources As V1.AssignedUnit.ResourceManager) As AssignedUnit.ReadyState

            ' Checks whether the attachment window named sNameWindow is still open in Word or
            ' Excel. It returns a warning dialog when it is and OK when it is not.
            Dim returnCode As AssignedUnit.ReadyState
            Dim poMessageBoxContent As New MessageBoxContent
            Dim iPos As Integer = 1
            Dim hwndWindow As IntPtr

            Trace.WriteLine("DEBUT function CloseFile")

            Trace.Indent()
            Try

                ' iPos marks where the extension starts, so the name can be retried without it.
                ' For "notes.docx" IndexOf returns 5, and Substring(0, 5) yields "notes". A name
                ' with no dot uses its whole length, so the retry searches for the same name
                ' again.
                If (sNameWindow.IndexOf(".") <> -1) Then
                    iPos = sNameWindow.IndexOf(".")
                Else
                    iPos = sNameWindow.Length
                End If

                ' A zero handle means no window with that exact name was found.
                hwndWindow = pioDialogBox.getHwndWindow(sNameWindow)

                If hwndWindow.ToInt32() <> 0 Then

                    ' If a window with the full name exists but its title mentions neither Word
                    ' nor Excel, the file is treated as closed and control jumps to Ok. The Or
                    ' does not short-circuit, so GetText is called twice.
                    If Not (pioDialogBox.GetText(hwndWindow).Contains("Microsoft Word") Or pioDialogBox.GetText(hwndWindow).Contains("Microsoft Excel")) Then
                        GoTo Ok
                    End If

                    With poMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_AO")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    returnCode = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, poMessageBoxContent)
                    Return returnCode
                Else
                    ' Second attempt using the name without its extension, for when the full name
                    ' matches no window.
                    hwndWindow = pioDialogBox.getHwndWindow(sNameWindow.Substring(0, iPos))

                    If hwndWindow.ToInt32() <> 0 Then
                        ' Only a Word or Excel title on the window found without the extension
                        ' produces the warning. Any other title, or no window at all, falls
                        ' through to Ok.
                        If pioDialogBox.GetText(hwndWindow).Contains("Microsoft Word") Or pioDialogBox.GetText(hwndWindow).Contains("Microsoft Excel") Then
                            With poMessageBoxContent
                                .Message = resources.GetStringValue("General_Message_AO")
                                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                                .Buttons = MessageBoxButtons.OK
                                .Icon = MessageBoxIcon.Exclamation
                            End With
                            Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                            returnCode = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, poMessageBoxContent)
                            Return returnCode
                        End If
                    End If

                End If

' Target of the GoTo above and also the end point of the branches that found no Word or Excel
' window.
Ok:

                Trace.TraceInformation("Retour : OK")
                returnCode = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch wae As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As WindowsApplicationException
                we = New WindowsApplicationException(
                "Une erreur est survenue durant durant l'appel de la fonction TestComplete.CloseFile pour la fermeture de la pièce jointe du point 108", ex)
                Trace.TraceError("Error : " & we.ToString())

                ' Unlike the other methods, this wrapper is rethrown without an ErrorNumber.
                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseFile")
            End Try

            Return returnCode
        End Function


#End Region


    End Class

#End Region

End Namespace
