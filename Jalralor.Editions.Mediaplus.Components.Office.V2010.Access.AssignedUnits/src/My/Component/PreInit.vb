' Runs the pre-initialisation steps of an assigned unit before its Office application is used. The
' validation functions check that the application's ProgID is registered, that the current user's
' registry keys exist, and that a local HTML resource is present. Each returns a ReadyState of Ok,
' or ShowDialogAndImmediateExit with a warning message built from resource strings. Other methods
' start or reuse the application instance, read a tooltip setting from the registry, and write
' back the trusted bar registry value. Every public entry brackets its work with
' DebutTrace/FinTrace and turns unexpected exceptions into a WindowsApplicationException carrying
' one of the private error codes.
Option Explicit On
Option Infer On

Imports Jalralor.Editions.Common.Exceptions
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.DialogBox
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Namespace My.Component
    ' NE PAS MODIFIER LES PROPRIETES DE CETTE CLASSE, CELLES-CI SONT GERES PAR LE FRAMEWORK MEDIAPLUS
    Friend NotInheritable Class PreInit

#Region "Enumérations"
        ''' <summary>
        ''' Error codes stored in WindowsApplicationException.ErrorNumber when a method wraps an
        ''' unexpected exception, so a caller can tell which pre-init step failed.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            PreInit_CommonTasks_Error = &H224B80
            PreInit_SaveParamUser_Error = &H224B81
            PreInit_IsValidApplication_Error = &H224B82
            PreInit_ReduceAndMaximize_Error = &H224B83
            PreInit_HasSolverPlugin_Error = &H224B84
            PreInit_IsHtmlFileExist_Error = &H224B85
            PreInit_FinalTasks_Error = &H22498D
        End Enum
#End Region

        ''' <summary>Tâches communes à exécuter en pré-initialisation au lancement d'une AU basée sur Excel.</summary>
        ''' <param name="processName">Nom du processus excel à lancer.</param>
        ''' <param name="resources">Ressources de l'AU.</param>
        ''' <remarks>La méthode démarre une instance de l'application Excel.</remarks>
        Friend Shared Sub CommonTasks(processName As String, resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            TraceHelp.DebutTrace("PreInit", "CommonTasks")
            Try
                ' The resources are stored in the shared getResources member before the
                ' application state is checked, so they are set even if starting the application
                ' fails.
                getResources = resources
                Dim applicationState = ApplicationManager.IsApplicationAlive
                ' A new instance is created for every state except Ok and NotVisible. An existing
                ' hidden instance (NotVisible) is therefore reused rather than duplicated.
                If (applicationState <> ApplicationManager.EnuApplicationSate.Ok) And (applicationState <> ApplicationManager.EnuApplicationSate.NotVisible) Then ApplicationManager.CreateNewApplication(processName)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw
            Catch ex As Exception
                ' Any other failure is wrapped so callers receive a WindowsApplicationException
                ' with the CommonTasks code, and the original exception is kept as the inner
                ' exception.
                Dim appEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
                appEx.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("PreInit", "CommonTasks")
                Throw appEx
            End Try

            TraceHelp.FinTrace("PreInit", "CommonTasks")
        End Sub

        ''' <summary>
        ''' Reads the current trusted bar state into userparameters, which is shared with the
        ''' caller. That value is then written back through setRegTrustedBarValue unless the state
        ''' is NotVisible.
        ''' </summary>
        Friend Shared Sub FinalTasks(userparameters As UserParameters, resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
            Dim oCommon As Tools.Common = New Tools.Common()
            TraceHelp.DebutTrace("PreInit", "FinalTasks")
            Try
                userparameters.regTrustedBar_Value = oCommon.getRegTrustedBarValue(resources)
                ' When the read state is NotVisible, nothing is written to the registry.
                If Not (userparameters.regTrustedBar_Value = Tools.Common.regState.NotVisible) Then oCommon.setRegTrustedBarValue(userparameters.regTrustedBar_Value, resources)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim appEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode FinalTasks du preinit d'une AU", ex)
                appEx.ErrorNumber = enuExceptionNumber.PreInit_FinalTasks_Error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("PreInit", "FinalTasks")
                Throw appEx
            End Try
            TraceHelp.FinTrace("PreInit", "FinalTasks")
        End Sub
        ''' <summary>Sauvegarde des valeurs de paramètres trouvées dans la base de registre de l'ordinateur et relatifs à l'utilisateur courant .</summary>
        ''' <param name="resources">Ressources de l'AU.</param>
        ''' <returns>La classe des paramètres.</returns>
        Friend Shared Function SaveParamUser(resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, sPathFileMacro As String) As UserParameters
            ' The registry key is declared outside the Try so the Finally block can release the
            ' reference on every path.
            Dim _CU As Microsoft.Win32.RegistryKey = Nothing
            TraceHelp.DebutTrace("PreInit", "SaveParamUser")
            Try
                Dim userparameters = New UserParameters()
                ' OpenSubKey with a single argument opens the key read-only. When the key is
                ' missing, a default UserParameters is returned.
                _CU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_CommonToolbars"))
                If Not _CU Is Nothing Then
                    ' ShowToolTips is assigned only when ScreenTipScheme exists. Otherwise it
                    ' keeps whatever default UserParameters gives it.
                    If _CU.GetValue("ScreenTipScheme") IsNot Nothing Then userparameters.ShowToolTips = _CU.GetValue("ScreenTipScheme", "0").ToString
                    _CU.Close()
                End If
                TraceHelp.FinTrace("PreInit", "SaveParamUsers", "OK")
                Return userparameters
            Catch exp As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "SaveParamUsers")
                Throw
            Catch ex As Exception
                Dim appEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur", ex)
                appEx.ErrorNumber = enuExceptionNumber.PreInit_SaveParamUser_Error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("PreInit", "SaveParamUsers")
                Throw appEx
            Finally
                ' Runs after the Return on success as well as after either rethrow.
                _CU = Nothing
            End Try
        End Function

        ''' <summary>Vérifie si une base de registre est présente ou non.</summary>
        ''' <param name="resources">Ressources de l'AU.</param>
        ''' <returns>Etat de lancement de l'AU.</returns>
        Friend Shared Function IsValidApplication(resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState
            ' One message object is prepared up front, and a new one is created before each later
            ' failure branch.
            Dim _msg As V1.Forms.MessageBoxContent = New V1.Forms.MessageBoxContent()
            Dim _PathCurrentUserApp As Microsoft.Win32.RegistryKey = Nothing
            Dim _PathCurrentUserInfo As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace("PreInit", "IsValidApplication")
            Try
                ' First check: the application ProgID must resolve to a type. If it does not, the
                ' unit exits at once and shows General_Message_G.
                If ApplicationManager.GetTypeFromProgID(resources.GetStringValue("var_idApplication")) Is Nothing Then
                    With _msg
                        .Message = resources.GetStringValue("General_Message_G")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, _msg)
                End If
                ' Second check: the application's registry key must exist for the current user.
                ' The checks run in order, and the first failure decides the message.
                _PathCurrentUserApp = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_Application"))
                If _PathCurrentUserApp Is Nothing Then
                    _msg = New V1.Forms.MessageBoxContent()
                    With _msg
                        .Message = resources.GetStringValue("General_Message_H")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, _msg)
                Else
                    _PathCurrentUserApp.Close()
                End If
                ' Third check: the user-info key must exist and hold a UserName value. The OrElse
                ' avoids calling GetValue on a missing key.
                _PathCurrentUserInfo = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_UserInfo"))
                ' A missing key and a missing UserName both lead to the same General_Message_H
                ' warning used by the second check.
                If (_PathCurrentUserInfo Is Nothing) OrElse (_PathCurrentUserInfo.GetValue("UserName") Is Nothing) Then
                    _msg = New V1.Forms.MessageBoxContent()
                    With _msg
                        .Message = resources.GetStringValue("General_Message_H")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, _msg)
                Else
                    _PathCurrentUserInfo.Close()
                End If
                TraceHelp.FinTrace("PreInit", "IsValidApplication", "Ok")
                ' Reached only when all three checks pass.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw
            Catch ex As Exception
                Dim appEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                appEx.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("PreInit", "IsValidApplication")
                Throw appEx
            End Try
        End Function

        ''' <summary>Vérifie si l'url est valide. Utile pour vidéo historique.</summary>
        ''' <param name="sUrlPath">Url</param>        
        ''' <returns>Booléen True ou false</returns>
        Private Shared Function urlExist(sUrlPath As String) As Boolean
            ' Builds the Uri and the request outside the Try, so a malformed URL raises an
            ' exception to the caller instead of returning False.
            Dim wrResponse As Net.WebResponse
            Dim URI As New Uri(sUrlPath)
            Dim wR As Net.WebRequest = Net.WebRequest.Create(URI)
            TraceHelp.DebutTrace("PreInit", "urlExist")
            Try
                ' WebRequest.Timeout is in milliseconds, so this waits up to 100 seconds for a
                ' response.
                wR.Timeout = 100000
                ' Any exception while getting the response, such as a timeout or an error status
                ' that WebRequest reports as an exception, makes the function return False.
                wrResponse = wR.GetResponse
            Catch ex As Exception
                TraceHelp.FinTrace("PreInit", "urlExist")
                Return False
            Finally
                ' These assignments only drop the references. The Finally block runs on both the
                ' False and the True paths.
                URI = Nothing
                wR = Nothing
                wrResponse = Nothing
            End Try
            TraceHelp.FinTrace("PreInit", "urlExist")
            ' Reached only when GetResponse returned without throwing.
            Return True

        End Function
        ''' <summary>Vérifie si le fichier html sur un seveur ou un local existe.</summary>
        ''' <param name="sPathResource">Chemin complet avec le nom du fichier</param>
        ''' <param name="resources">Ressource de l'AU</param>        
        ''' <returns>Ready state</returns>
        Friend Shared Function IsHtmlFileExist(sPathResource As String, resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState
            Dim _msg As V1.Forms.MessageBoxContent = New V1.Forms.MessageBoxContent()
            Dim uri As Uri
            TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")
            Try
                ' A relative or malformed path makes the Uri constructor throw. That exception is
                ' wrapped with the IsHtmlFileExist error code below.
                uri = New Uri(sPathResource)
                ' Only local file URIs are checked; http and other schemes return Ok without
                ' any existence test.
                If uri.Scheme = System.Uri.UriSchemeFile Then
                    ' LocalPath turns a file URI into a file system path. For example,
                    ' C:\docs\a.html parses with the file scheme and maps back to C:\docs\a.html.
                    Dim pathDoc = New IO.FileInfo(uri.LocalPath)
                    ' A missing file stops the unit with General_Message_AZ.
                    If Not pathDoc.Exists Then
                        With _msg
                            .Message = resources.GetStringValue("General_Message_AZ")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, _msg)
                    End If
                End If
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
                ' Reached for an existing local file and for any non-file scheme.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")
                Throw
            Catch ex As Exception
                Dim appEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                appEx.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                ' In this method the wrapped error text is passed to the closing trace call, not
                ' to Trace.TraceError.
                TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " & appEx.ToString)
                Throw appEx
            End Try

        End Function
    End Class
End Namespace
