Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Win32
Imports System.Windows.Forms

Namespace My.Component
    Friend NotInheritable Class PreInit
#Region "Enumeration"
        Friend Enum enuExceptionNumber
            PreInit_InitAU_Error = 44506811
            ''' <summary>
            ''' Members after this one take the next numbers in turn: SaveParamApplication is
            ''' 2214647, IsDialogBoxClosed 2214648 and isApplicationInstalled 2214649. Inserting or
            ''' reordering a member here shifts those codes.
            ''' </summary>
            PreInit_CommonTasks_Error = 2214646
            PreInit_SaveParamApplication_Error
            PreInit_IsDialogBoxClosed_Error
            PreInit_isApplicationInstalled_Error
            ''' <summary>
            ''' This value is set explicitly, so it does not follow on from the members above it.
            ''' </summary>
            PreInit_IsHtmlFileExist_Error = 2214847
        End Enum
#End Region

#Region "Constants"
#End Region

#Region "Member"
#End Region

#Region "Event"
#End Region

#Region "Constructor"
        ''' <summary>
        ''' The constructor is private because every member is shared and the class is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region "Properties"
#End Region

#Region "Methods"
        ''' <summary>
        '''     Initialise les ressources prises en compte par l'AU.
        ''' </summary>
        ''' <param name="resources">Ressources à prendre en compte pour l'AU.</param>
        ''' <value>Etat indiquant si l'AU est prête.</value>
        Friend Shared Function initAU(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As ReadyState
            TraceHelp.DebutTrace("PreInit", "initAU")
            Try
                ' Stores the resources in shared state for later calls. This is the only work
                ' here, so the method returns Ok unless this assignment throws.
                My.Component.Resources.AuResources = resources
                Trace.TraceInformation("Retour : Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "initAU")
                Throw
            Catch ex As Exception
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune Pre-Init.initAU pour la préinitialisation d'une AU", ex)
                Trace.TraceError("Error : " & appException.ToString)
                TraceHelp.FinTrace("PreInit", "initAU")
                appException.ErrorNumber = PreInit.enuExceptionNumber.PreInit_InitAU_Error
                Throw appException
            End Try
        End Function

        ''' <summary>
        '''     Effectue les taches communes à tous les composants (Test Kill,Test Poste Perso et
        '''     Suppression des dossiers temporaires).
        ''' </summary>
        ''' <param name="processName">
        '''     Nom du processus de l'application du composant
        ''' </param>
        ''' <param name="resources">Represente les ressources que l'on utilise pour le composant.</param>
        ''' <param name="paths">Represente les chemins external gérés par le composant.</param>
        Friend Shared Sub CommonTasks(ByVal processName As String, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Paths)
            Dim meFromContentProvider As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
            Dim myApplicationState As ApplicationManager.EnuApplicationSate
            Dim myCommon As New Tools.Common
            TraceHelp.DebutTrace("PreInit", "CommonTasks")

            Try
                'Permet de mettre à jour la variable WindowsResources du dialog box
                DialogBox.getResources = resources

                'Vérifie l'état de l'application
                myApplicationState = ApplicationManager.IsApplicationAlive()

                'Si l'application n'est pas disponible, on en crée une nouvelle
                If myApplicationState <> ApplicationManager.EnuApplicationSate.Ok Then
                    ' A new application is started only when the current state is not Ok, so a
                    ' running, healthy instance is reused.
                    ApplicationManager.CreateNewApplication(processName)
                End If

                'Suppression des dossiers temporaires qui ne seront pas seulement utilisés au cours de Preinit
                myCommon.DeleteComplete(paths.TempPath(resources))
                myCommon.DeleteComplete(paths.FullTemplatePath(resources))

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
                appException.ErrorNumber = PreInit.enuExceptionNumber.PreInit_CommonTasks_Error
                Trace.TraceError("Error : " & appException.ToString)
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw appException
            End Try
        End Sub


        ''' <summary>
        '''     Récuperation du répertoir par défaut un son fichier multimedia, son son image deu'ne
        '''     image et son template
        ''' </summary>
        ''' <returns>Object contenant les différents emplacement répertoire par défaut</returns>
        Friend Shared Function SaveParamApplication(ByVal resources As ResourceManager) As UserParameters
            Const mStrRegKeyPrefsDir As String = "SOFTWARE\Microsoft\Office\14.0\Powerpoint\RecentFolderList"
            Dim regKey As RegistryKey = Nothing
            TraceHelp.DebutTrace("PreInit", "SaveParamApplication")

            Try
                'Object qui vas contenir les différentes valeurs
                Dim myUserParameters As New UserParameters

                'Récupération du lieu de sauvegarde par défaut pour office
                regKey = Registry.CurrentUser.OpenSubKey(mStrRegKeyPrefsDir)

                'Si on obtient null on crée le chemin en question
                If regKey Is Nothing Then
                    ' Reading has a side effect: a missing key is created empty under the current
                    ' user. Every value below is then absent and stays at its default in
                    ' UserParameters.
                    regKey = Registry.CurrentUser.CreateSubKey(mStrRegKeyPrefsDir)
                End If

                'Sauvegarde du path
                If Not regKey.GetValue("Default") Is Nothing Then
                    myUserParameters.OldDefaultPath = regKey.GetValue("Default").ToString
                End If
                If Not regKey.GetValue("SoundDir") Is Nothing Then
                    myUserParameters.OldSoundPath = regKey.GetValue("SoundDir").ToString
                End If

                If Not regKey.GetValue("MultimediaDir") Is Nothing Then
                    myUserParameters.OldMultimediaPath = regKey.GetValue("MultimediaDir").ToString
                End If

                If Not regKey.GetValue("PictureDir") Is Nothing Then
                    myUserParameters.OldPicturePath = regKey.GetValue("PictureDir").ToString
                End If

                If Not regKey.GetValue("TemplateDir") Is Nothing Then
                    myUserParameters.OldTemplatePath = regKey.GetValue("TemplateDir").ToString
                End If

                'Fermeture de la clé sauvegardé
                If Not regKey Is Nothing Then
                    regKey.Close()
                End If

                'Récupération des infobulles
                regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars")
                If Not regKey Is Nothing Then
                    ' Without this key, DisplayToolTips keeps its default. When the key exists but
                    ' the value is missing, "0" is used.
                    myUserParameters.DisplayToolTips = regKey.GetValue("ScreenTipScheme", "0").ToString
                    regKey.Close()
                End If

                Trace.TraceInformation("Retour : OK")
                TraceHelp.FinTrace("PreInit", "SaveParamApplication", "userParameters")
                Return myUserParameters

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "SaveParamApplication")
                Throw
            Catch ex As Exception
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés à l'application", ex)
                appException.ErrorNumber = PreInit.enuExceptionNumber.PreInit_SaveParamApplication_Error
                Trace.TraceError("Error : " & appException.ToString)
                TraceHelp.FinTrace("PreInit", "SaveParamApplication")
                Throw appException
            End Try
        End Function

        ''' <summary>
        '''     Vérifie si la Dialog box est fermée ou pas dans ce cas, on retourne une erreur et on
        '''     l'affiche à l'utilisateur.
        ''' </summary>
        ''' <returns>Une erreur de code 4 si la dialogue box est ouverte</returns>
        Friend Shared Function IsDialogBoxClosed(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As ReadyState
            Dim answers As New MessageBoxContent
            TraceHelp.DebutTrace("PreInit", "IsDialogBoxClosed")
            Try
                'Permet de mettre à jour la variable WindowsResources du dialog box
                DialogBox.getResources = resources
                'Recupere le processus existant
                ApplicationManager.GetExistingProcess(resources.GetStringValue("ApplicationProcessName"))

                'Vérifie que le processus est différent de nothing
                If ApplicationManager.getProcess IsNot Nothing AndAlso ApplicationManager.IsApplicationBusy() Then
                    With answers
                        .Message = resources.GetStringValue("General_Message_I")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreInit", "IsDialogBoxClosed", "ShowDialogAndExit")
                    ' This returns ShowDialogAndExit rather than the immediate variant used by the
                    ' installation and HTML checks.
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndExit, answers)
                End If
                TraceHelp.FinTrace("PreInit", "IsDialogBoxClosed", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsDialogBoxClosed")
                Throw
            Catch ex As Exception
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                appException.ErrorNumber = PreInit.enuExceptionNumber.PreInit_IsDialogBoxClosed_Error
                Trace.TraceError("Error : " & appException.ToString)
                TraceHelp.FinTrace("PreInit", "IsDialogBoxClosed")
                Throw appException
            End Try
        End Function

        ''' <summary>
        '''     Vérifie l'existence de powepoint sur le poste du client, si l'application n'est pas
        '''     installée, on envoi le plugin vers L'état d'afficher un message d'erreur et d'arreter
        '''     le plugin
        ''' </summary>
        ''' <param name="resources">Ressources à prendre en compte pour l'AU.</param>
        ''' <returns>Etat indiquant si l'AU est prête</returns>
        Friend Shared Function isApplicationInstalled(ByVal resources As ResourceManager) As ReadyState
            Dim answers As MessageBoxContent = Nothing
            Dim regKey As RegistryKey = Nothing
            TraceHelp.DebutTrace("PreInit", "isApplicationInstalled")

            Try
                'On verifie que le nom de l'application est présent dans la base de registre CLASS_ROOT
                If ProgIdType.Get("PowerPoint.Application.14") Is Nothing Then
                    answers = New MessageBoxContent
                    With answers
                        .Message = resources.GetStringValue("General_Message_H")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreInit", "isApplicationInstalled", "ShowDialogAndImmediateExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, answers)
                End If

                'On verifie que l'application est correctement installée.
                Dim strKey As String = "Software\Microsoft\Office\14.0"
                ' The ProgID can be registered machine-wide while this per-user key is absent.
                ' That case gets its own message (General_Message_J) instead of the "not
                ' installed" one.
                regKey = Registry.CurrentUser.OpenSubKey(strKey)
                If regKey Is Nothing Then
                    answers = New MessageBoxContent
                    With answers
                        .Message = resources.GetStringValue("General_Message_J")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreInit", "isApplicationInstalled", "ShowDialogAndImmediateExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, answers)
                Else
                    ' The key is only probed for existence and is closed straight away.
                    regKey.Close()
                End If

                'Si tout est ok on retourne ok
                TraceHelp.FinTrace("PreInit", "isApplicationInstalled", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "isApplicationInstalled")
                Throw
            Catch ex As Exception
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isApplicationInstalled de préinitialisation d'une AU", ex)
                Trace.TraceError("Error : " & appException.ToString)
                appException.ErrorNumber = PreInit.enuExceptionNumber.PreInit_isApplicationInstalled_Error
                TraceHelp.FinTrace("PreInit", "isApplicationInstalled")
                Throw appException
            End Try
        End Function

        ''' <summary>
        '''     Vérifie l'existence de la page HTML représentant le document à traiter lorsque son
        '''     chemin correspond à un lien de type FILE.
        ''' </summary>
        ''' <returns>Etat indiquant si l'AU est prête</returns>
        Friend Shared Function IsHtmlFileExist(ByVal sPathResource As String, ByVal resources As ResourceManager) As ReadyState
            Dim answers As New MessageBoxContent
            Dim uriResource As Uri
            TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")

            Try
                'Vérification de l'existence du fichier HTML
                uriResource = New Uri(sPathResource)
                'Si le chemin est un lien de type FILE, on vérifie que le fichier existe
                If uriResource.Scheme = Uri.UriSchemeFile AndAlso _
                        Not New IO.FileInfo(uriResource.LocalPath).Exists Then
                    With answers
                        .Message = resources.GetStringValue("General_Message_AZ")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, answers)
                Else
                    TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")
                Throw
            Catch ex As Exception
                Dim appException As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                appException.ErrorNumber = PreInit.enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                ' Unlike the other methods, this one writes the error text only through FinTrace
                ' and not through Trace.TraceError.
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " & appException.ToString)
                Throw appException
            End Try
        End Function
#End Region

#Region "Events Handlers"
#End Region

    End Class
End Namespace
