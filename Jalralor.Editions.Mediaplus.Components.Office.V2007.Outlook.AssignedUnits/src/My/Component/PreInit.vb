' Prepares the client application before an assigned unit runs, and tidies up after it, through
' Shared methods of a class that cannot be instantiated. CommonTasks, IsDialogBoxClosed and
' IsValidApplication each return a ReadyState: either OK, or ShowDialogAndExit with a warning
' message box whose text comes from the given resource manager. SaveParamUser copies the first
' explorer's folder, view and window state, plus the MRU registry values, into a UserParameters
' object. QuickSearchDialogBox may write one registry value and flag it, and FinalTasks removes
' the tool's windows, folders and MRU values. The methods work through state held in
' ApplicationManager, such as its process and Application object, so each one depends on that
' shared state being set when it is called.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Namespace My.Component

    Partial Friend NotInheritable Class PreInit

        ''' <summary>
        ''' Common,JalralorFolderManager, DialogBox
        ''' </summary>
#Region "#Members"

        ''' <summary>
        ''' Created once, when the class is first used, and shared by every call; pioCommon supplies
        ''' the MRU registry key, its value names and the default-folder-type lookup used by
        ''' SaveParamUser and FinalTasks.
        ''' </summary>
        Private Shared pioCommon As New Tools.Common
        ''' <summary>
        ''' Used only by FinalTasks to close and delete the tool's own windows and folders.
        ''' </summary>
        Private Shared pioJalralorManager As New Tools.JalralorFolderManager
        Private Shared pioDialogBox As New Tools.DialogBox


#End Region

        ''' <summary>
        ''' The private constructor prevents instances, so callers reach everything through the
        ''' Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' les numéros d'erreur pour la couche de communication et pour la dll PreInit.
        ''' </summary>
#Region "#Errors"

        ''' <summary>
        ''' Each method's catch block sets one of these numbers on the WindowsApplicationException
        ''' it builds, so the caller can tell which step failed from ErrorNumber alone.
        ''' </summary>
        Friend Enum enuExceptionNumber

            PreInit_CommonTasks_Error = 2043741             'On entre ici le numéro d'erreur
            PreInit_SaveParamUser_Error = 2043742             'On entre ici le numéro d'erreur
            PreInit_isDialogBoxClosed_Error = 2043743             'On entre ici le numéro d'erreur
            PreInit_FinalTasks_Error = 2043744
            PreInit_QuickSearchDialogBox_Error = 2043861
            PreInit_JalralorTasks_Error = 2043862
            PreInit_IsValidApplication_Error = 2044039

        End Enum

#End Region

        ''' <summary>
        ''' Returns ShowDialogAndExit with a warning when the application is not installed.
        ''' Otherwise it makes sure the application is running and returns OK.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal processName As String, ByVal resources As ResourceManager) As ReadyState

            ' Every method pairs this WriteLine and Indent with an Unindent and WriteLine in its
            ' Finally block, so trace indentation stays balanced even when an exception is thrown.
            System.Diagnostics.Trace.WriteLine("DEBUT function PreInit.CommonTasks")
            System.Diagnostics.Trace.Indent()

            Dim messageContent As Base.V1.Forms.MessageBoxContent = Nothing

            Try
                Dim applicationState As ApplicationManager.EnuApplicationSate

                ' Hands this call's resource manager to Tools.DialogBox through a Shared property,
                ' so dialog helpers use the same string set.
                Tools.DialogBox.getResources = resources

                applicationState = ApplicationManager.IsApplicationAlive()

                ' A not-installed state is the only one that stops pre-init here; the caller
                ' receives the General_Message_E warning and is expected to show it and exit.
                If (applicationState = ApplicationManager.EnuApplicationSate.IsNotInstalled) Then
                    messageContent = New Base.V1.Forms.MessageBoxContent
                    With messageContent
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndExit, messageContent)
                End If

                ' Any other state that is not Ok leads to CreateNewApplication with the caller's
                ' process name, and OK is returned afterwards without checking the state again.
                If (applicationState <> ApplicationManager.EnuApplicationSate.Ok) Then

                    ApplicationManager.CreateNewApplication(processName)

                End If

                System.Diagnostics.Trace.TraceInformation("Retour : Ok")
                Return New ReadyState(ReadyState.EnuReadyState.OK)

            Catch appException As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim windowsApplicationException2 As WindowsApplicationException
                windowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune Pre-Init.CommonTasks pour la préinitialisation d'une AU", ex)
                System.Diagnostics.Trace.TraceError("Error : " & windowsApplicationException2.ToString)
                windowsApplicationException2.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Throw windowsApplicationException2
            Finally
                System.Diagnostics.Trace.Unindent()
                System.Diagnostics.Trace.WriteLine("FIN function PreInit.CommonTasks")

            End Try

        End Function

        ''' <summary>
        ''' Returns ShowDialogAndExit with a warning when the running application is busy. Otherwise
        ''' it returns OK.
        ''' </summary>
        Friend Shared Function IsDialogBoxClosed(ByVal resources As ResourceManager) As ReadyState

            ' Built up front but filled only on the busy path; the OK result does not carry it.
            Dim messageContent As New Base.V1.Forms.MessageBoxContent

            System.Diagnostics.Trace.WriteLine("DEBUT function Pre-Init.IsDialogBoxClosed")
            System.Diagnostics.Trace.Indent()

            Try
                Tools.DialogBox.getResources = resources
                ' Unlike CommonTasks, the process name here comes from the resources rather than
                ' from a parameter.
                Dim applicationProcessName = resources.GetStringValue("ApplicationProcessName")

                ' The lookup result is stored in ApplicationManager and read back through
                ' getProcess; when it is Nothing the busy check is skipped and OK is returned, so
                ' only a found and busy application blocks.
                ApplicationManager.GetExistingProcess(applicationProcessName)

                If ApplicationManager.getProcess IsNot Nothing Then
                    If ApplicationManager.IsApplicationBusy = True Then
                        With messageContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndExit")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndExit, messageContent)
                    End If
                End If

                System.Diagnostics.Trace.TraceInformation("Retour : Ok")
                Return New ReadyState(ReadyState.EnuReadyState.OK)

            Catch appException As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim windowsApplicationException2 As WindowsApplicationException
                windowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-Init.IsDialogBoxClosed pour la vérification de la présence d'une boite de dialogue ouverte à l'ouverture du point", ex)
                windowsApplicationException2.ErrorNumber = enuExceptionNumber.PreInit_isDialogBoxClosed_Error
                System.Diagnostics.Trace.TraceError("Error : " & windowsApplicationException2.ToString)
                Throw windowsApplicationException2
            Finally
                System.Diagnostics.Trace.Unindent()
                System.Diagnostics.Trace.WriteLine("FIN function Pre-Init.IsDialogBoxClosed")

            End Try

        End Function

        ''' <summary>
        ''' Fields are written in place on the caller's object; fields for a missing explorer,
        ''' missing current folder or missing MRU key are left as they were.
        ''' </summary>
        Friend Shared Sub SaveParamUser(ByRef userParameters As Tools.UserParameters, ByVal resources As ResourceManager)

            Dim keyTemp As Microsoft.Win32.RegistryKey = Nothing

            System.Diagnostics.Trace.WriteLine("DEBUT function Pre-Init.SaveParamUser")
            System.Diagnostics.Trace.Indent()
            Try

                ' Recorded even when the count is zero, so the caller can tell that no explorer
                ' was open.
                userParameters.countExplorers = ApplicationManager.Application.Explorers.Count

                If (ApplicationManager.Application.Explorers.Count > 0) Then

                    ' Outlook collections are 1-based, so Item(1) is the first explorer; the Count
                    ' > 0 test above keeps this from failing when none is open.
                    If (ApplicationManager.Application.Explorers.Item(1).CurrentFolder IsNot Nothing) Then

                        userParameters.activeFolderEntryId = ApplicationManager.Application.Explorers.Item(1).CurrentFolder.EntryID
                        userParameters.activeFolderStoreId = ApplicationManager.Application.Explorers.Item(1).CurrentFolder.StoreID
                        userParameters.currentDefaultFolderType = pioCommon.getCurrentDefaultFolderType(ApplicationManager.Application.Explorers.Item(1).CurrentFolder)

                        userParameters.currentViewName = ApplicationManager.Application.Explorers.Item(1).CurrentFolder.CurrentView.Name

                        ' Only calendar views store a date and a mode; other view types leave
                        ' currentViewCalendarDate and currentViewCalendarMode untouched.
                        If TypeOf (ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView) Is Microsoft.Office.Interop.Outlook.CalendarView Then
                            Dim myDates As Array = (DirectCast(ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, Microsoft.Office.Interop.Outlook.CalendarView)).DisplayedDates
                            ' DisplayedDates can be empty, so the length is checked before taking
                            ' the first element; for a week view showing seven days, GetValue(0)
                            ' gives the first day shown.
                            If myDates.Length > 0 Then
                                userParameters.currentViewCalendarDate = myDates.GetValue(0)
                            End If

                            userParameters.currentViewCalendarMode = getCalendarViewMode()

                        End If

                    End If

                    ' Stored whenever at least one explorer exists, even if it has no current
                    ' folder.
                    userParameters.explorerWindowState = ApplicationManager.Application.Explorers.Item(1).WindowState

                End If

                ' Each value is read by the name getNameMruKey gives for its MRU type;
                ' RegistryKey.GetValue returns Nothing for an absent name, so a missing entry
                ' becomes Nothing in userParameters instead of raising.
                keyTemp = pioCommon.getMruRegKey
                If (keyTemp IsNot Nothing) Then

                    userParameters.businessCardMRU = keyTemp.GetValue(pioCommon.getNameMruKey(Tools.Common.eMruType.businessCardMRU))
                    userParameters.contactMRU = keyTemp.GetValue(pioCommon.getNameMruKey(Tools.Common.eMruType.contactMRU))
                    userParameters.fileOpenMRU = keyTemp.GetValue(pioCommon.getNameMruKey(Tools.Common.eMruType.fileOpenMRU))
                    userParameters.insertMRU = keyTemp.GetValue(pioCommon.getNameMruKey(Tools.Common.eMruType.insertMRU))
                    userParameters.moveFolderMRU = keyTemp.GetValue(pioCommon.getNameMruKey(Tools.Common.eMruType.moveFolderMRU))
                    userParameters.newMailMRU = keyTemp.GetValue(pioCommon.getNameMruKey(Tools.Common.eMruType.newMailMRU))
                    userParameters.searchMRU = keyTemp.GetValue(pioCommon.getNameMruKey(Tools.Common.eMruType.searchMRU))

                End If

                System.Diagnostics.Trace.TraceInformation("Retour : OK")

                Return

            Catch appException As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim windowsApplicationException2 As WindowsApplicationException
                windowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure Pre-Init.SaveParamUser pour la sauvegarde des paramètres utilisateur", ex)
                System.Diagnostics.Trace.TraceError("Error : " & windowsApplicationException2.ToString)
                windowsApplicationException2.ErrorNumber = enuExceptionNumber.PreInit_SaveParamUser_Error
                Throw windowsApplicationException2
            Finally
                ' Closed in Finally so the registry handle is released on both the success and the
                ' failure path.
                If (keyTemp IsNot Nothing) Then
                    keyTemp.Close()
                End If
                System.Diagnostics.Trace.Unindent()
                System.Diagnostics.Trace.WriteLine("FIN function Pre-Init.SaveParamUser")

            End Try

        End Sub

        ''' <summary>
        ''' Runs in a fixed order: the tool's windows are closed first, then its folders are
        ''' deleted, then the MRU values are cleared from the key that getMruRegKey returns.
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager)

            Dim key As Microsoft.Win32.RegistryKey = Nothing

            System.Diagnostics.Trace.WriteLine("DEBUT function Pre-Init.FinalTasks")
            System.Diagnostics.Trace.Indent()
            Try

                pioJalralorManager.closeAllJalralorWindows(resources)
                pioJalralorManager.deleteAllJalralorFolders(resources)

                key = pioCommon.getMruRegKey

                ' The key goes to deleteMruValues as returned, without a Nothing check here.
                pioCommon.deleteMruValues(key)

            Catch appException As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim windowsApplicationException2 As WindowsApplicationException
                windowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-Init.FinalTasks pour la finalisation du pre-init de la question", ex)
                System.Diagnostics.Trace.TraceError("Error : " & windowsApplicationException2.ToString)
                windowsApplicationException2.ErrorNumber = enuExceptionNumber.PreInit_FinalTasks_Error
                Throw windowsApplicationException2
            Finally
                System.Diagnostics.Trace.Unindent()
                System.Diagnostics.Trace.WriteLine("FIN function Pre-Init.FinalTasks")

            End Try

        End Sub

        Friend Shared Sub QuickSearchDialogBox(ByVal userParameters As Tools.UserParameters)

            '' Save Application User Parameters for quick search
            Dim key As Microsoft.Win32.RegistryKey = Nothing
            ' The two search key paths are only tested for existence, while the options key is the
            ' one that may be written.
            Dim registryWDSKeyString As String = "Software\Microsoft\Windows Desktop Search"
            Dim registryWSKeyString As String = "Software\Microsoft\Windows Search"
            Dim registryOQSKeyString As String = "Software\Microsoft\Office\12.0\Outlook\Options\General"

            System.Diagnostics.Trace.WriteLine("DEBUT function Pre-Init.QuickSearchDialogBox")
            System.Diagnostics.Trace.Indent()

            Try

                ' If a search has not ever been done, then set the flag as true, so that it wont show the dialog box
                If (Not currentUserSubKeyExists(registryWDSKeyString)) AndAlso _
                    (Not currentUserSubKeyExists(registryWSKeyString)) Then

                    ' Opened writable because PONT_STRING may be set; OpenSubKey returns Nothing
                    ' when the path is absent, and then nothing is changed.
                    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(registryOQSKeyString, True)

                    If (key IsNot Nothing) Then

                        ' Writes only when the value is absent, so an existing value is never
                        ' overwritten, and quickSearch is set to True only by the call that
                        ' actually wrote it; later runs leave the flag as passed in.
                        If key.GetValue("PONT_STRING") Is Nothing Then
                            userParameters.quickSearch = True
                            key.SetValue("PONT_STRING", "60,", Microsoft.Win32.RegistryValueKind.String)
                        End If

                        key.Close()

                    End If
                End If

            Catch appException As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim windowsApplicationException2 As WindowsApplicationException
                windowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-Init.QuickSearchDialogBox pour la gestion de la Boîte de dialogue recherche rapide dans la base de registre", ex)
                System.Diagnostics.Trace.TraceError("Error : " & windowsApplicationException2.ToString)
                windowsApplicationException2.ErrorNumber = enuExceptionNumber.PreInit_QuickSearchDialogBox_Error
                Throw windowsApplicationException2
            Finally
                System.Diagnostics.Trace.Unindent()
                System.Diagnostics.Trace.WriteLine("FIN function Pre-Init.QuickSearchDialogBox")

            End Try

        End Sub

        ''' <summary>
        ''' Opens the key read-only just to test that it is there, and closes it at once; True means
        ''' the subkey exists under HKEY_CURRENT_USER.
        ''' </summary>
        Private Shared Function currentUserSubKeyExists(ByVal keyPath As String) As Boolean
            Dim testKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, False)
            If (testKey Is Nothing) Then
                Return False
            End If
            testKey.Close()
            Return True
        End Function

        ''' <summary>
        ''' Checks that the application's ProgID is registered rather than whether a process is
        ''' running, and shows the same General_Message_E warning as CommonTasks when it is not.
        ''' </summary>
        Friend Shared Function IsValidApplication(ByVal resources As ResourceManager) As ReadyState

            Dim messageContent As New Base.V1.Forms.MessageBoxContent

            System.Diagnostics.Trace.WriteLine("DEBUT function IsValidApplication")
            System.Diagnostics.Trace.Indent()

            Try

                ' A Nothing result from Tools.ProgIdType.Get is taken to mean the application is
                ' absent from the machine.
                If (Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing) Then
                    With messageContent
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndExit")

                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndExit, messageContent)

                End If

                System.Diagnostics.Trace.TraceInformation("Retour : Ok")
                Return New ReadyState(ReadyState.EnuReadyState.OK)

            Catch appException As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim windowsApplicationException2 As WindowsApplicationException
                windowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                ' Unlike most of the other handlers, the error number is set before the trace, so
                ' the logged text already includes it if ToString reports ErrorNumber.
                windowsApplicationException2.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                System.Diagnostics.Trace.TraceError("Error : " & windowsApplicationException2.ToString)
                Throw windowsApplicationException2
            Finally
                System.Diagnostics.Trace.Unindent()
                System.Diagnostics.Trace.WriteLine("FIN function IsValidApplication")

            End Try

        End Function

    End Class

End Namespace
