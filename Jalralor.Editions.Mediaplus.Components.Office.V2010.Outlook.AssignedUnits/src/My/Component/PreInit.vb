' Prepares Outlook before an assigned unit runs, through shared methods the host calls one at a
' time. Four checks return a ReadyState that tells the host either to continue (Ok) or to show the
' message box content it carries and then exit. Other procedures save the user's Outlook and
' registry state into a UserParameters object, adjust a search option, or remove Jalralor windows,
' folders and MRU values. State is shared through the three static helper fields and through
' ApplicationManager, whose application and process several methods read. Inside its Try, each
' method wraps unexpected exceptions in a WindowsApplicationException carrying its own code, and
' rethrows one already raised lower down unchanged.
Imports Jalralor.Editions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports MediaPF = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.IO
Imports System.Windows.Forms
Namespace My.Component
    Partial Friend NotInheritable Class PreInit

#Region "Déclarations"
        ' Déclaration des classes pour la gestion de la messagerie 
        Private Shared pioCommon As AssignedUnits.Tools.Common = New AssignedUnits.Tools.Common
        'Déclaration de la classe Jalralor Manager
        Private Shared pioJalralorManager As AssignedUnits.Tools.JalralorFolderManager = New AssignedUnits.Tools.JalralorFolderManager
        'Déclaration de la classe Boites de dialogues
        Private Shared pioDialogBox As AssignedUnits.Tools.DialogBox = New AssignedUnits.Tools.DialogBox

        'Codes erreurs
        Friend Enum enuExceptionNumber
            ''' <summary>
            ''' Each value is set as ErrorNumber by the method of the same name. The message texts
            ''' of IsValidApplication and IsHtmlFileExist are identical, so only this number tells
            ''' those two failures apart.
            ''' </summary>
            PreInit_CommonTasks_Error = 2224458
            PreInit_SaveParamUser_Error = 2224459
            PreInit_isDialogBoxClosed_Error = 2224460
            PreInit_FinalTasks_Error = 2224461
            PreInit_QuickSearchDialogBox_Error = 2224462
            PreInit_JalralorTasks_Error = 2224463
            PreInit_IsValidApplication_Error = 2224464
            PreInit_IsHtmlFileExist_Error = 2204628
        End Enum
#End Region

        ''' <summary>
        ''' The private constructor blocks instances, so the class is used only through its Shared
        ''' members and the helper fields above are shared by every caller.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Méthodes"

#Region "Méthodes relatives à la sauvegarde des paramètres"
        ''' <summary>
        ''' Checks the installed application through ApplicationManager. If the application is
        ''' missing, it returns ShowDialogAndExit with a warning. Any other state that is not Ok
        ''' makes it create a new application for processName, and then it returns Ok.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal processName As String, ByVal resources As MediaPF.V1.ResourceManager) As MediaPF.AssignedUnit.ReadyState
            Dim oState As ApplicationManager.enuApplicationSate
            Dim mboxContent As MediaPF.V1.Forms.MessageBoxContent = Nothing
            debutTrace("PreInit", "CommonTasks")

            Try
                ' This is stored in a shared property of DialogBox, so later DialogBox calls use
                ' these resources until another method sets them again.
                AssignedUnits.Tools.DialogBox.getResources = resources

                'verification de la présence de l'application sur le poste
                oState = ApplicationManager.IsApplicationAlive
                ' Only IsNotInstalled stops the unit. Every other non-Ok state is handled by
                ' creating a new application below.
                If oState = ApplicationManager.enuApplicationSate.IsNotInstalled Then
                    mboxContent = New MediaPF.V1.Forms.MessageBoxContent
                    With mboxContent
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    ' Success paths log through Trace.TraceInformation and return without calling
                    ' finTrace. Only the Catch blocks close the trace.
                    Trace.TraceInformation("Retour : ShowDialogAndExit")
                    ' The message box content is carried inside the ReadyState; this method shows
                    ' nothing itself.
                    Return New MediaPF.AssignedUnit.ReadyState(MediaPF.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, mboxContent)

                Else

                    ' Si la version de l'application trouvée n'est pas celle prévue
                    If oState <> ApplicationManager.enuApplicationSate.Ok Then
                        ' on arrete de traiter la version trouvée
                        ' on créé une nouvelle instance correspondant
                        ApplicationManager.CreateNewApplication(processName)
                    End If
                End If

                Trace.TraceInformation("Retour : Ok")
                Return New MediaPF.AssignedUnit.ReadyState(MediaPF.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' An exception that is already a WindowsApplicationException keeps its original
                ' ErrorNumber; only the trace is closed here.
                finTrace("PreInit", "CommonTasks")
                Throw
            Catch ex As Exception
                ' Any other exception becomes the inner exception, so the original cause stays
                ' reachable from the wrapper.
                Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune Pre-Init.CommonTasks pour la préinitialisation d'une AU", ex)
                Trace.TraceError("Error : " + oEx.ToString)
                finTrace("PreInit", "CommonTasks")
                oEx.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Throw oEx
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Closes unwanted dialog boxes named in the resources. It then returns ShowDialogAndExit
        ''' with a warning if the application process exists and reports itself busy; otherwise it
        ''' returns Ok.
        ''' </summary>
        Friend Shared Function IsDialogBoxClosed(ByVal resources As MediaPF.V1.ResourceManager) As MediaPF.AssignedUnit.ReadyState
            Dim mboxContent As New MediaPF.V1.Forms.MessageBoxContent
            debutTrace("PreInit", "IsDialogBoxClosed")
            Dim i As Integer
            Dim hWnd As IntPtr
            Try
                AssignedUnits.Tools.DialogBox.getResources = resources
                ' fermeture des boites de dialogues parasites 
                If resources.GetStringValue("var_dialogboxnames") <> "null" Then
                    Dim arrayBoxNames() As String
                    ' The resource holds window names separated by semicolons, so "A;B" gives two
                    ' names, and the literal "null" means there is no list. A trailing semicolon
                    ' produces an empty entry, which is searched like any other name.
                    arrayBoxNames = resources.GetStringValue("var_dialogboxnames").Split(";"c)
                    For i = 0 To arrayBoxNames.Length - 1
                        'récupération du hwnd de la fenetre à fermer
                        hWnd = pioDialogBox.findHwndWindow(arrayBoxNames(i), "#32770")
                        ' A zero handle means the search with a window class found nothing. The
                        ' name is then passed to getHwndWindow alone.
                        If hWnd.ToInt32 = 0 Then
                            hWnd = pioDialogBox.getHwndWindow(arrayBoxNames(i))
                        End If
                        ' Only a non-zero handle is closed. Names that match no window are skipped
                        ' without error.
                        If hWnd.ToInt32 <> 0 Then
                            pioDialogBox.closeHwnd(hWnd)
                        End If
                    Next
                End If

                ' This looks up the configured process name through ApplicationManager. When
                ' getProcess is Nothing afterwards, the busy check is skipped and Ok is returned.
                ApplicationManager.GetExistingProcess(resources.GetStringValue("ApplicationProcessName"))
                If ApplicationManager.getProcess IsNot Nothing Then
                    ' Only a process found by the line above is tested for being busy.
                    If ApplicationManager.IsApplicationBusy Then
                        With mboxContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        Trace.TraceInformation("Retour : ShowDialogAndExit")
                        Return New MediaPF.AssignedUnit.ReadyState(MediaPF.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, mboxContent)

                    End If
                End If
                Trace.TraceInformation("Retour : Ok")
                Return New MediaPF.AssignedUnit.ReadyState(MediaPF.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As Common.Exceptions.WindowsApplicationException
                finTrace("PreInit", "IsDialogBoxClosed")
                Throw
            Catch ex As Exception
                Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-Init.IsDialogBoxClosed pour la vérification de la présence d'une boite de dialogue ouverte à l'ouverture du point", ex)
                oEx.ErrorNumber = enuExceptionNumber.PreInit_isDialogBoxClosed_Error
                Trace.TraceError("Error : " + oEx.ToString)
                finTrace("PreInit", "IsDialogBoxClosed")
                Throw oEx
            End Try
        End Function

        ''' <summary>
        ''' Records the first explorer's folder, view and window state, plus the MRU registry
        ''' values, into userParameters. The object is passed ByRef, so the caller keeps the filled
        ''' snapshot.
        ''' </summary>
        Friend Shared Sub SaveParamUser(ByRef userParameters As AssignedUnits.Tools.UserParameters, ByVal resources As MediaPF.V1.ResourceManager)

            Dim myReg As Microsoft.Win32.RegistryKey = Nothing
            Dim explorer As OutlookInterop.Explorer = Nothing
            Dim arrayDatesView As Array

            debutTrace("PreInit", "SaveParamUser")
            Try

                ' With no explorer open there is nothing to record, so one is opened on the
                ' default Inbox, shown and maximized. countExplorers is read after this, so in
                ' that case it counts the window just added.
                If ApplicationManager.Application.Explorers.Count = 0 Then
                    explorer = ApplicationManager.Application.Explorers.Add(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), OutlookInterop.OlFolderDisplayMode.olFolderDisplayNormal)
                    explorer.Display()
                    explorer.WindowState = OutlookInterop.OlWindowState.olMaximized
                End If

                'récupération du nombre d'explorers
                userParameters.countExplorers = ApplicationManager.Application.Explorers.Count

                If ApplicationManager.Application.Explorers.Count > 0 Then
                    ' The Explorers collection is 1-based, so Item(1) is the first explorer. An
                    ' explorer with no current folder leaves every folder and view field unset.
                    If ApplicationManager.Application.Explorers.Item(1).CurrentFolder IsNot Nothing Then

                        userParameters.activeFolderEntryId = ApplicationManager.Application.Explorers.Item(1).CurrentFolder.EntryID
                        userParameters.activeFolderStoreId = ApplicationManager.Application.Explorers.Item(1).CurrentFolder.StoreID
                        'récupération du type du dossier (autre que boîte de réception )
                        userParameters.currentDefaultFolderType = pioCommon.getCurrentDefaultFolderType(ApplicationManager.Application.Explorers.Item(1).CurrentFolder)
                        userParameters.currentViewName = ApplicationManager.Application.Explorers.Item(1).CurrentFolder.CurrentView.Name
                        ' This check reads ActiveExplorer rather than Item(1). The date and
                        ' calendar mode are recorded only when that view is a CalendarView.
                        If TypeOf ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView Is OutlookInterop.CalendarView Then
                            arrayDatesView = CType(ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView, OutlookInterop.CalendarView).DisplayedDates
                            ' An empty DisplayedDates array leaves currentViewCalendarDate
                            ' unchanged, while the mode is still recorded.
                            If arrayDatesView.Length > 0 Then
                                userParameters.currentViewCalendarDate = arrayDatesView.GetValue(0)
                            End If
                            userParameters.currentViewCalendarMode = getCalendarViewMode()
                        End If

                    End If

                    'récupération de l'état de l'explorer
                    userParameters.explorerWindowState = ApplicationManager.Application.Explorers.Item(1).WindowState

                End If

                'récupération de l'état de la clé MRU (elle peut être modifiée par les macros de création...)
                myReg = pioCommon.getMruRegKey
                ' RegistryKey.GetValue returns Nothing for a missing value, so an absent MRU list
                ' is stored as Nothing. FinalTasks passes the key from getMruRegKey to
                ' deleteMruValues, so a snapshot taken after FinalTasks would reflect that step.
                If myReg IsNot Nothing Then
                    userParameters.businessCardMRU = myReg.GetValue(pioCommon.getNameMruKey(AssignedUnits.Tools.Common.eMruType.businessCardMRU))
                    userParameters.contactMRU = myReg.GetValue(pioCommon.getNameMruKey(AssignedUnits.Tools.Common.eMruType.contactMRU))
                    userParameters.fileOpenMRU = myReg.GetValue(pioCommon.getNameMruKey(AssignedUnits.Tools.Common.eMruType.fileOpenMRU))
                    userParameters.insertMRU = myReg.GetValue(pioCommon.getNameMruKey(AssignedUnits.Tools.Common.eMruType.insertMRU))
                    userParameters.moveFolderMRU = myReg.GetValue(pioCommon.getNameMruKey(AssignedUnits.Tools.Common.eMruType.moveFolderMRU))
                    userParameters.newMailMRU = myReg.GetValue(pioCommon.getNameMruKey(AssignedUnits.Tools.Common.eMruType.newMailMRU))
                    userParameters.searchMRU = myReg.GetValue(pioCommon.getNameMruKey(AssignedUnits.Tools.Common.eMruType.searchMRU))
                End If
                Trace.TraceInformation("Retour : OK")

            Catch ex As Common.Exceptions.WindowsApplicationException
                finTrace("PreInit", "SaveParamUser")
                Throw
            Catch ex As Exception
                Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure Pre-Init.SaveParamUser pour la sauvegarde des paramètres utilisateur", ex)
                Trace.TraceError("Error : " + oEx.ToString)
                finTrace("PreInit", "SaveParamUser")
                oEx.ErrorNumber = enuExceptionNumber.PreInit_SaveParamUser_Error
                Throw oEx
            End Try
            ' This line is reached only when no exception escaped, because the Catch blocks close
            ' the trace and rethrow.
            finTrace("PreInit", "SaveParamUser")
        End Sub

        ''' <summary>
        ''' Closes all Jalralor windows, deletes all Jalralor folders, then passes the MRU key to
        ''' deleteMruValues, in that order. Unlike the other methods, it takes the AssignedUnit
        ''' ResourceManager type.
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal resources As MediaPF.V1.AssignedUnit.ResourceManager)
            Dim myReg As Microsoft.Win32.RegistryKey = Nothing

            debutTrace("PreInit", "FinalTasks")
            Try
                'suppression des fenetres jalralor 
                pioJalralorManager.closeAllJalralorWindows(resources)

                'suppression dossiers jalralor
                pioJalralorManager.deleteAllJalralorFolders(resources)

                ' This uses the same getMruRegKey source that SaveParamUser reads from.
                myReg = pioCommon.getMruRegKey
                pioCommon.deleteMruValues(myReg)

            Catch ex As Common.Exceptions.WindowsApplicationException
                finTrace("PreInit", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-Init.FinalTasks pour la finalisation du pre-init de la question", ex)
                Trace.TraceError("Error : " + oEx.ToString)
                finTrace("PreInit", "FinalTasks")
                oEx.ErrorNumber = enuExceptionNumber.PreInit_FinalTasks_Error
                Throw oEx
            End Try
            finTrace("PreInit", "FinalTasks")
        End Sub

        ''' <summary>
        ''' Acts only when neither Windows Search registry path exists under the current user. In
        ''' that case, if the general options key lacks PONT_STRING, it writes the value "60," and
        ''' sets userParameters.quickSearch to True, which records that the value was created here
        ''' rather than found.
        ''' </summary>
        Friend Shared Sub QuickSearchDialogBox(ByVal userParameters As AssignedUnits.Tools.UserParameters, ByVal resources As MediaPF.V1.ResourceManager)
            ' Récupération des paramètres avant le lancement du point 
            ' Vérification de la présence des clés WindowsSearch

            Dim myReg As Microsoft.Win32.RegistryKey = Nothing
            Dim sWindowsDesktopSearchOldPath As String
            Dim sWindowsDesktopSearchNewPath As String
            Dim sGeneralOptionsPath As String

            ' The three paths are read before the Try, so a failure here is not wrapped with this
            ' method's error code and does not reach finTrace.
            sWindowsDesktopSearchOldPath = resources.GetStringValue("Var_RegistryPath_WindowsDesktopSearch")
            sWindowsDesktopSearchNewPath = resources.GetStringValue("Var_RegistryPath_WindowsSearch")
            sGeneralOptionsPath = resources.GetStringValue("Var_RegistryPath_GeneralOptions")

            debutTrace("PreInit", "QuickSearchDialogBox")
            Try
                'Recherche des clés search dans WindowsDesktopSearch et WindowsSearch
                If Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sWindowsDesktopSearchOldPath, False) Is Nothing AndAlso Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sWindowsDesktopSearchNewPath, False) Is Nothing Then

                    'Si elles sont absentes, récupération de la clé Options sous General 
                    myReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sGeneralOptionsPath, True)
                    ' A missing options key leaves the registry and quickSearch untouched. The key
                    ' is opened writable because SetValue needs that access.
                    If myReg IsNot Nothing Then
                        ' Vérification de la présence de la sous clé Pont_string
                        If myReg.GetValue("PONT_STRING") Is Nothing Then
                            ' Création de la clé Pont_String dans la sous clé Options
                            userParameters.quickSearch = True
                            myReg.SetValue("PONT_STRING", "60,", Microsoft.Win32.RegistryValueKind.String)
                        End If
                        ' The key is closed whether or not a value was written.
                        myReg.Close()
                    End If
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                finTrace("PreInit", "QuickSearchDialogBox")
                Throw
            Catch ex As Exception
                Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-Init.QuickSearchDialogBox pour la gestion de la Boîte de dialogue recherche rapide dans la base de registre", ex)
                Trace.TraceError("Error : " + oEx.ToString)
                oEx.ErrorNumber = enuExceptionNumber.PreInit_QuickSearchDialogBox_Error
                finTrace("PreInit", "QuickSearchDialogBox")
                Throw oEx
            End Try
            finTrace("PreInit", "QuickSearchDialogBox")
        End Sub

        ''' <summary>
        ''' Returns ShowDialogAndImmediateExit with the General_Message_E warning when the lookup
        ''' for the Outlook.Application.14 ProgId yields Nothing; otherwise it returns Ok.
        ''' </summary>
        Friend Shared Function IsValidApplication(ByVal resources As MediaPF.V1.ResourceManager) As MediaPF.AssignedUnit.ReadyState
            Dim mboxContent As New MediaPF.V1.Forms.MessageBoxContent
            debutTrace("PreInit", "IsValidApplication")

            Try
                If Tools.ProgIdType.Get("Outlook.Application.14") Is Nothing Then
                    'MessageBox 
                    With mboxContent
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndExit")
                    ' This returns ShowDialogAndImmediateExit, whereas CommonTasks returns
                    ' ShowDialogAndExit for the same General_Message_E text.
                    Return New MediaPF.AssignedUnit.ReadyState(MediaPF.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, mboxContent)
                Else
                    Trace.TraceInformation("Retour : Ok")
                    Return New MediaPF.AssignedUnit.ReadyState(MediaPF.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As Common.Exceptions.WindowsApplicationException
                finTrace("PreInit", "IsValidApplication")
                Throw
            Catch ex As Exception
                Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                oEx.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                Trace.TraceError("Error : " + oEx.ToString)
                finTrace("PreInit", "IsValidApplication")
                Throw oEx
            End Try
        End Function

        ''' <summary>
        ''' Checks that a file URI points to an existing file and returns ShowDialogAndImmediateExit
        ''' with General_Message_AZ when it does not. URIs with any other scheme, such as http, are
        ''' not checked and yield Ok.
        ''' </summary>
        Friend Shared Function IsHtmlFileExist(ByVal sPathResource As String, ByVal resources As MediaPF.V1.ResourceManager) As MediaPF.AssignedUnit.ReadyState
            Dim mboxContent As New MediaPF.V1.Forms.MessageBoxContent
            debutTrace("PreInit", "IsHtmlFileExist")

            Try

                Dim uriData As New Uri(sPathResource)
                If uriData.Scheme = Uri.UriSchemeFile Then
                    If Not (New FileInfo(uriData.LocalPath)).Exists Then
                        'MessageBox 
                        With mboxContent
                            .Message = resources.GetStringValue("General_Message_AZ")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        ' Unlike the other checks, this method closes its trace on each return
                        ' path and passes the outcome to finTrace.
                        finTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                        Return New MediaPF.AssignedUnit.ReadyState(MediaPF.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, mboxContent)
                    End If
                End If
                finTrace("PreInit", "IsHtmlFileExist", "Ok")
                Return New MediaPF.AssignedUnit.ReadyState(MediaPF.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As Common.Exceptions.WindowsApplicationException
                finTrace("PreInit", "IsHtmlFileExist")
                Throw
            Catch ex As Exception
                Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                oEx.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                ' The error text goes into finTrace here instead of Trace.TraceError.
                finTrace("PreInit", "IsHtmlFileExist", "Error : " + oEx.ToString)
                Throw oEx
            End Try
        End Function


#End Region
    End Class
End Namespace
