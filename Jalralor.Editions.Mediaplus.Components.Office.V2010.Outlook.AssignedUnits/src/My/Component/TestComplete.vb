' Shared checks and cleanup steps run around an assigned unit. CommonTasks and CloseFile return a
' ReadyState: Ok to go on, or ShowDialogAndWaitForManualAction with a filled warning box when the
' application manager reports busy or a Word or Excel window is still open for a file.
' RestoreParamUser puts user settings back in the registry and through Common. FinalTasks closes
' listed dialogs, then the component windows, then deletes the component folders. All methods
' share three helpers held in Shared fields. A WindowsApplicationException passes through
' unchanged, while any other exception is wrapped, traced and rethrown.
Imports Jalralor.Editions.Common.Windows.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Tools
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Namespace My.Component
    Friend NotInheritable Class TestComplete

#Region " Declaration des variables "
        ''' <summary>
        ''' The helpers are Shared, so they are created once for the class and every call of every
        ''' method uses the same instances.
        ''' </summary>
        Private Shared pioCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.Common()
        Private Shared pioJalralorManager As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.JalralorFolderManager()
        Private Shared pioDialogBox As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.DialogBox()

#End Region

        ''' <summary>
        ''' Private constructor, because the class has only Shared members and is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

#Region " Declaration des constantes "

        ''' <summary>
        ''' Enumeration des constantes d'erreurs.
        ''' </summary>
        Enum enuExceptionNumber
            ''' <summary>
            ''' Stored in WindowsApplicationException.ErrorNumber when RestoreParamUser, CommonTasks
            ''' or FinalTasks wraps an unexpected exception, so the failing step can be told apart.
            ''' </summary>
            TestComplete_RestoreParamUser_Error = 2224482
            TestComplete_CommonTasks_Error = 2224483
            TestComplete_CloseAllJalralorWindows_Error = 2224484
            TestComplete_FinalTasks_Error = 2224485
        End Enum

#End Region

#Region " Restauration des parametres par defaut "
        ''' <summary>
        ''' Undoes up to three user settings in order: removes PONT_STRING when quickSearch is set,
        ''' restores the default folder when countExplorers is above zero, and always restores the
        ''' MRU values. For example, quickSearch False with countExplorers 0 still runs the MRU
        ''' step.
        ''' </summary>
        Friend Shared Sub RestoreParamUser(ByVal userParameters As UserParameters, ByVal resources As Client.Plugin.Base.V1.ResourceManager)

            Dim Key As RegistryKey
            ' Read before the Try, so a failure of this lookup is not wrapped by the Catch blocks
            ' below.
            Dim sPath As String = resources.GetStringValue("Var_RegistryPath_GeneralOptions")

            Key = Nothing

            TraceHelp.DebutTrace("TestComplete", "RestoreParamUser")
            Try
                ' on teste la suppression du pont
                If userParameters.quickSearch Then

                    ' Opened writable because a value may be deleted. OpenSubKey returns Nothing
                    ' when the key does not exist, which skips this step.
                    Key = Registry.CurrentUser.OpenSubKey(sPath, True)
                    If Key IsNot Nothing Then
                        ' Checked first because DeleteValue throws when the value is missing.
                        If Not key.GetValue("PONT_STRING") Is Nothing Then key.DeleteValue("PONT_STRING")
                        Key.Close()
                    End If
                End If

                'on teste la restauration du dossier par defaut 
                If userParameters.countExplorers > 0 Then
                    pioCommon.restoreDefaultFolder(userParameters)
                End If

                ' on teste l'affichage des derniers fichiers
                key = pioCommon.getMruRegKey

                ' Runs whatever the two flags above are. Key is reused here to hold the MRU key
                ' from pioCommon.getMruRegKey.
                pioCommon.restoreMruValues(key, userParameters)

            Catch exp As WindowsApplicationException
                ' Already a component exception, so the trace is ended and it is rethrown as is,
                ' keeping its error number.
                TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw
            Catch ex As Exception
                ' Any other failure is wrapped with the original kept as inner exception, traced
                ' as an error and given the RestoreParamUser number.
                Dim wex As New WindowsApplicationException( _
                        "Une erreur est survenue durant l'appel de la méthode TestComplete.RestoreParamUser pour la vérification sur la restauration des paramètres utilisateurs", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                wex.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamUser_Error
                Throw wex
            End Try

            ' Reached only on success, because each Catch block ends the trace itself before
            ' throwing.
            TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
        End Sub

#End Region

#Region " TestComplete sur les taches communes à chaque AU "

        ''' <summary>
        ''' Tâche commune pour chaque AU.
        ''' </summary>
        ''' <returns>True si l'appel est correctement effectué sinon false</returns>
        Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim msgboxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing

            'debut du log technique
            TraceHelp.DebutTrace("TestComplete", "CommonTasks")

            Try
                ' State Ok leaves the Select and reaches the Ok return below. IsBusy returns a
                ' dialog request. Any other state returns None.
                Select Case component.ApplicationManager.IsApplicationAlive()
                    Case component.ApplicationManager.EnuApplicationSate.Ok
                    Case component.ApplicationManager.EnuApplicationSate.IsBusy
                        'Un message
                        msgboxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                        With msgboxContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                        End With

                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        ' The filled message box travels inside the ReadyState together with the
                        ' state value.
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgboxContent)
                    Case Else
                        Trace.TraceInformation("Retour : None")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None)
                End Select
                Trace.TraceInformation("Retour : OK")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch exp As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw

            Catch ex As Exception
                Dim wex As New WindowsApplicationException( _
                        "Une erreur est survenue durant l'appel de la méthode TestComplete.CommonTasks pour chaque AU", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("TestComplete", "CommonTasks")

                'Préciser le Numéro de l'exception
                wex.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                Throw wex
            End Try

        End Function
#End Region

#Region " TestComplete de finalisation "
        ''' <summary>
        ''' Tache finale de l'assigned unit
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
            TraceHelp.DebutTrace("TestComplete", "FinalTasks")

            Try

                Dim sTabName() As String
                Dim hwndDlgBox As IntPtr
                ' The resource holds window titles separated by semicolons, and the literal text
                ' "null" skips the loop. For example, "A;B" runs the loop for z = 0 and z = 1.
                If (resources.GetStringValue("var_dialogboxnames") <> "null") Then
                    sTabName = resources.GetStringValue("var_dialogboxnames").Split(";"c)

                    For z As Integer = 0 To sTabName.Length - 1
                        ' On the first pass only, the window titled with the active explorer's
                        ' caption and of class rctrl_renwnd32 is shown maximized, before any
                        ' dialog is searched.
                        If z = 0 Then
                            Dim hwndInlineWindow = pioDialogBox.findHwndWindow(component.ApplicationManager.Application.ActiveExplorer.Caption, "rctrl_renwnd32")
                            pioDialogBox.showHwndWindow(hwndInlineWindow, DialogBox.enuWindowShowStyle.ShowMaximized)
                        End If

                        ' #32770 is the standard Windows dialog class, so this first looks for a
                        ' dialog with exactly this title.
                        hwndDlgBox = pioDialogBox.findHwndWindow(sTabName(z), "#32770")
                        If hwndDlgBox.ToInt32 = 0 Then
                            ' If no dialog matched, this falls back to getHwndWindow with the
                            ' title alone.
                            hwndDlgBox = pioDialogBox.getHwndWindow(sTabName(z))
                        End If

                        ' A zero handle means neither search found a window, and nothing is closed
                        ' for this name.
                        If Not ((hwndDlgBox.ToInt32) = 0) Then pioDialogBox.closeHwnd(hwndDlgBox)
                    Next
                End If

                ' Runs whether or not any dialog names were listed. Folders are deleted only after
                ' the windows are closed, and a throw from either call skips what follows.
                pioJalralorManager.closeAllJalralorWindows(resources)

                ' Supprimer les dossiers Jalralor
                pioJalralorManager.deleteAllJalralorFolders(resources)

            Catch exp As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "FinalTasks")
                Throw

            Catch ex As Exception
                Dim wex As New WindowsApplicationException( _
                       "Une erreur est survenue durant l'appel de la fonction TestComplete.FinalTasks pour la finalisation du TestComplete de la question", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("TestComplete", "FinalTasks")

                'Préciser le Numéro de l'exception
                wex.ErrorNumber = enuExceptionNumber.TestComplete_FinalTasks_Error
                Throw wex
            End Try

            TraceHelp.FinTrace("TestComplete", "FinalTasks")
        End Sub
#End Region

#Region " TestComplete eliminatoire au point 108 "
        ''' <summary>
        ''' Controle de l'opération de fermeture d'un fichier attaché joint 
        ''' </summary>
        ''' <returns>True si l'appel est correctement effectué sinon false</returns>
        Friend Shared Function CloseFile(ByVal sNameWindow As String, ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

            ' One message box object serves both branches and is filled only when a Word or Excel
            ' window is found.
            Dim msgboxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent()
            ' When the name has no dot this is set to the full length, so the fallback search uses
            ' the whole name.
            Dim nPosition As Integer = 1
            Dim hWndControlFile As IntPtr

            'debut du log technique
            TraceHelp.DebutTrace("TestComplete", "CloseFile")

            Try
                'on cherche la position du "." dans le nom du fichier
                If sNameWindow.IndexOf(".") <> -1 Then
                    ' For "report.docx", IndexOf gives 6, so the fallback below searches "report".
                    ' With several dots the first one counts, so "a.b.xlsx" gives "a".
                    nPosition = sNameWindow.IndexOf(".")
                Else
                    nPosition = sNameWindow.Length
                End If

                'on cherche si la fenetre existe toujours elle doit etre détruite ( fermeture excel ou word)
                hWndControlFile = pioDialogBox.getHwndWindow(sNameWindow)
                ' A window matching the full name was found. The warning is returned only if its
                ' text names Word or Excel, otherwise control falls through to Ok.
                If hWndControlFile.ToInt32 <> 0 Then
                    ' Or evaluates both sides, so GetText is called twice on the same handle.
                    If (pioDialogBox.GetText(hWndControlFile).Contains("Microsoft Word") = True Or pioDialogBox.GetText(hWndControlFile).Contains("Microsoft Excel") = True) Then
                        With msgboxContent
                            .Message = resources.GetStringValue("General_Message_AO")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                        End With
                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgboxContent)
                    End If
                Else
                    ' Some windows show the file name without its extension. An empty name gives
                    ' an empty title here.
                    hWndControlFile = pioDialogBox.getHwndWindow(sNameWindow.Substring(0, nPosition))
                    ' Reached only when the full name matched nothing, and applies the same Word
                    ' or Excel text test to the window found by the shortened name.
                    If hWndControlFile.ToInt32 <> 0 Then
                        If (pioDialogBox.GetText(hWndControlFile).Contains("Microsoft Word") = True Or pioDialogBox.GetText(hWndControlFile).Contains("Microsoft Excel") = True) Then
                            With msgboxContent
                                .Message = resources.GetStringValue("General_Message_AO")
                                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                            End With
                            Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgboxContent)
                        End If

                    End If
                End If

                Trace.TraceInformation("Retour : OK")
                ' Ok is returned when no window matches, or when the matching window's text names
                ' neither Word nor Excel.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch exp As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseFile")
                Throw

            Catch ex As Exception
                Dim wex As New WindowsApplicationException( _
                        "Une erreur est survenue durant durant l'appel de la fonction TestComplete.CloseFile pour la fermeture de la pièce jointe du point 108", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("TestComplete", "CloseFile")
                Throw wex
            End Try

        End Function
#End Region

    End Class
End Namespace
