Imports Microsoft.Win32
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Namespace My.Component

    ''' <summary>
    ''' Classe Helper
    ''' Ne devrait contenir que des fonctions sans état (Shared)
    ''' 
    ''' Cette classe n'est pas censée varier d'un produit à l'autre
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Friend NotInheritable Class TestComplete

#Region "Private Enum"
        ''' <summary>
        ''' Tous les numéros d'exceptions sont listés ici
        ''' </summary>
        ''' <remarks>
        ''' Toutes les exceptions du composant sont à lister dans cette énumération et commencer par le nom de la méthode concerné
        ''' ne jamais alimenter un autre numéro
        ''' </remarks>
        Private Enum enuExceptionNumber
            ''' <summary>
            ''' The numbers run on from this first value: RestoreParamDocument is 2203516 and
            ''' RestoreGallery is 2203522. Add new members at the end, because inserting one would
            ''' renumber every member after it.
            ''' </summary>
            TestComplete_RestoreParamApplication_Error = 2203515
            TestComplete_RestoreParamDocument_Error
            TestComplete_CloseWorkingFile_Error
            TestComplete_CloseOtherFiles_Error
            TestComplete_CommonTasks_Error
            TestComplete_CloseNewFiles_Error
            TestComplete_CloseAllFilesInJalralorFolders_Error
            TestComplete_RestoreGallery_Error
            'Rajouter d'autres constantes d'erreurs si nécessaire
        End Enum
#End Region 'Private Enum

#Region "Friend Methodes"

        ''' <summary>
        ''' Restauration des parametres utilisateurs lié à l'application
        ''' </summary>
        ''' <param name="userParameters">UserParameters contenant les paramètres à remettre</param>
        ''' <remarks></remarks>
        Friend Shared Sub RestoreParamApplication(ByVal userParameters As Tools.UserParameters)
            ' This puts back the Word application settings and the Office 14.0 registry options
            ' held in userParameters. A Nothing userParameters fails on first use and is rethrown
            ' as the numbered error.
            Dim regKey As RegistryKey = Nothing
            'start trace here
            TraceHelp.DebutTrace("TestComplete", "RestoreParamApplication")

            Try
                ' An empty OldDocumentPath leaves Word's current file-open directory as it is.
                If userParameters.OldDocumentPath <> "" Then _
                    ApplicationManager.Application.ChangeFileOpenDirectory(userParameters.OldDocumentPath)
                ApplicationManager.Application.UserAddress = userParameters.UserAddress

                If userParameters.DisplayToolTips IsNot Nothing Then
                    ' The key is opened writable. When the key is missing, the tooltip setting is
                    ' skipped without an error.
                    regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars", True)
                    If regKey IsNot Nothing Then
                        ' Only a value that already exists is overwritten, so this step never
                        ' creates ScreenTipScheme.
                        If regKey.GetValue("ScreenTipScheme") IsNot Nothing Then _
                                                regKey.SetValue("ScreenTipScheme", userParameters.DisplayToolTips, RegistryValueKind.DWord)
                        regKey.Close()
                    End If
                End If

                regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Word\Options", True)
                If regKey IsNot Nothing Then
                    ' SqlSecurity "-1" means the value is to be removed, so it is deleted. Any
                    ' other value is written back as a DWord. Nothing happens when
                    ' SQLSecurityCheck is absent.
                    If regKey.GetValue("SQLSecurityCheck") IsNot Nothing Then
                        If userParameters.SqlSecurity = "-1" Then
                            regKey.DeleteValue("SQLSecurityCheck")
                        Else
                            regKey.SetValue("SQLSecurityCheck", userParameters.SqlSecurity, RegistryValueKind.DWord)
                        End If
                    End If
                    regKey.Close()
                End If

                ApplicationManager.Application.MailingLabel.DefaultLabelName = userParameters.MailingLabelDefaultLabelName

            Catch ex As WindowsApplicationException
                ' An exception that is already a WindowsApplicationException keeps its own number
                ' and goes up unchanged. Every method in this class closes its trace before
                ' leaving.
                TraceHelp.FinTrace("TestComplete", "RestoreParamApplication")
                Throw

            Catch ex As Exception
                'Creation et envoi d'une exception personnalisée au client Mediaplus
                Dim windowsCommonException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés à l'application", ex)
                Trace.TraceError("Error : " & windowsCommonException.ToString)
                'Recupération du numéro d'erreur contruit automatiquement par le Tool VBAddin
                windowsCommonException.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamApplication_Error
                TraceHelp.FinTrace("TestComplete", "RestoreParamApplication")
                'throw the standard exception
                Throw windowsCommonException
            Finally
                If regKey IsNot Nothing Then regKey.Close()
            End Try
            TraceHelp.FinTrace("TestComplete", "RestoreParamApplication")
        End Sub

        ''' <summary>
        ''' Restauration des parametres utilisateurs lié au document
        ''' </summary>
        ''' <param name="userParameters">UserParameters contenant les paramètres à remettre</param>
        ''' <remarks></remarks>
        Friend Shared Sub RestoreParamDocument(ByVal userParameters As Tools.UserParameters)
            ' This puts back the document and window settings held in userParameters. ActiveWindow
            ' and ActiveDocument are read only after a count check, because they are not available
            ' when nothing is open.
            Dim newFile As Boolean
            Dim tempDoc As Microsoft.Office.Interop.Word.Document = Nothing
            Dim activeDocument As Microsoft.Office.Interop.Word.Document = Nothing
            'start trace here
            TraceHelp.DebutTrace("TestComplete", "RestoreParamDocument")

            Try
                If ApplicationManager.Application.Windows.Count > 0 Then
                    'EDW-3178
                    'une relecture AU doit toujours être effectué en page unique et non en double page'
                    If ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdReadingView _
                        Then ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                End If
                'Remet la valeur stoqué
                ApplicationManager.Application.UserInitials = userParameters.UserInitials
                ApplicationManager.Application.UserName = userParameters.UserName
                If ApplicationManager.Application.Windows.Count > 0 Then
                    ' In print preview or magnifier mode, these window settings are left as they
                    ' are.
                    If Not ApplicationManager.Application.PrintPreview And Not ApplicationManager.Application.ActiveWindow.View.Magnifier Then
                        'remet la valeur stoqué
                        ApplicationManager.Application.ActiveWindow.DisplayScreenTips = userParameters.DisplayScreenTips
                        ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = userParameters.ShowPicturePlaceHolder
                    End If
                End If

                ' Spelling, grammar, envelope and mail-merge settings are applied to the active
                ' document only, and other open documents keep theirs.
                If ApplicationManager.Application.Documents.Count > 0 Then
                    ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = userParameters.ShowSpelling
                    ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = userParameters.ShowGrammatical
                    ' An empty DefaultEnvelopeSize leaves the document's envelope size unchanged.
                    If userParameters.DefaultEnvelopeSize <> "" Then _
                         ApplicationManager.Application.ActiveDocument.Envelope.DefaultSize = userParameters.DefaultEnvelopeSize
                    ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = userParameters.MailMergeMainDocumentType
                End If

                ' With no document open, a temporary document is added with Visible False so a
                ' window exists for the picture placeholder setting. It is then closed without
                ' saving.
                If ApplicationManager.Application.Documents.Count = 0 Then
                    tempDoc = ApplicationManager.Application.Documents.Add(, , , False)
                    tempDoc.Activate()
                    newFile = True
                    'remet la valeur stoqué
                    ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = userParameters.ShowPicturePlaceHolder
                    tempDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "RestoreParamDocument")
                Throw

            Catch ex As Exception
                'Creation et envoi d'une exception personnalisée au client Mediaplus
                Dim windowsCommonException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés au document", ex)
                Trace.TraceError("Error : " & windowsCommonException.ToString)
                'Recupération du numéro d'erreur contruit automatiquement par le Tool VBAddin
                windowsCommonException.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamDocument_Error
                TraceHelp.FinTrace("TestComplete", "RestoreParamDocument")
                'throw the standard exception
                Throw windowsCommonException
            End Try
            TraceHelp.FinTrace("TestComplete", "RestoreParamDocument")
        End Sub


        ''' <summary>
        ''' Fermeture du dossier de travail et de ces fichiers
        ''' </summary>
        ''' <param name="resources">resources de l'AU appelante</param>
        ''' <remarks></remarks>
        Friend Shared Sub CloseWorkingFile(ByVal resources As V1.ResourceManager, ByVal iNbFile As Integer)
            ' Only documents named by the resources File_DestinationName_1 to
            ' File_DestinationName_iNbFile are closed, and the names are compared
            ' case-insensitively. When iNbFile is 0 or less, nothing is closed.
            Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
            'start trace here
            TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")

            Try
                For i As Integer = 1 To iNbFile
                    For Each oDocument In ApplicationManager.Application.Documents
                        If oDocument.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & i)).ToLower Then
                            Try
                                ' In print preview the preview is closed before the document. Any
                                ' error from that step is ignored, so the close still goes ahead.
                                If ApplicationManager.Application.ActiveWindow.View.Magnifier Then
                                    ApplicationManager.Application.ActiveDocument.CommandBars.ExecuteMso("PrintPreviewClose")
                                End If
                            Catch ex As Exception
                                'Warning sans conséquence lorsque le fichier n'est pas en prev imp
                            End Try
                            ' Changes are discarded, never saved.
                            oDocument.Close(False)
                        End If
                    Next
                Next
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw

            Catch ex As Exception
                'Creation et envoi d'une exception personnalisée au client Mediaplus
                Dim windowsCommonException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
                Trace.TraceError("Error : " & windowsCommonException.ToString)
                'Recupération du numéro d'erreur contruit automatiquement par le Tool VBAddin
                windowsCommonException.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                'throw the standard exception
                Throw windowsCommonException
            Finally
                oDocument = Nothing
            End Try
            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
        End Sub


        ''' <summary>
        ''' Fermeture des fichiers perso utilisateurs ouverts
        ''' </summary>
        ''' <param name="resources">resources de l'AU appelante</param>
        ''' <remarks></remarks>
        Friend Shared Function CloseOtherFiles(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
            ' Nothing is closed here. When any document is open, the caller gets a warning dialog
            ' and waits for the user to close the files.
            Dim messageContent As New MessageBoxContent
            Dim monDoc As Microsoft.Office.Interop.Word.Document = Nothing
            'start trace here
            TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")

            Try
                ' The body returns on the first document, so the loop only checks whether the
                ' collection is empty.
                For Each monDoc In ApplicationManager.Application.Documents
                    With messageContent
                        .Message = resources.GetStringValue("General_Message_AO")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageContent)
                Next
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "Ok")
                ' Ok is returned only when no document is open in Word.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw

            Catch ex As Exception

                'Creation et envoi d'une exception personnalisée au client Mediaplus
                Dim windowsCommonException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                Trace.TraceError("Error : " & windowsCommonException.ToString)
                'Recupération du numéro d'erreur contruit automatiquement par le Tool VBAddin
                windowsCommonException.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                'throw the standard exception
                Throw windowsCommonException
            Finally
                monDoc = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Taches communes aux tests des AU
        ''' </summary>
        ''' <param name="resources">resources de l'AU appelante</param>
        ''' <remarks></remarks>
        Friend Shared Function CommonTasks(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
            ' This pre-test checks Word's state. Ok goes on to the final Ok return. IsBusy returns
            ' a warning that waits for the user. Any other state returns None with no message.
            Dim result As ApplicationManager.EnuApplicationSate
            Dim messageContent As MessageBoxContent = Nothing
            Dim oDialogBox As New DialogBox
            'start trace here
            TraceHelp.DebutTrace("TestComplete", "CommonTasks")

            Try

                'Check si l'application est dispo ("ni en pause ou down")
                result = ApplicationManager.IsApplicationAlive
                Select Case result
                    Case ApplicationManager.EnuApplicationSate.Ok
                        'tests specifiques de l'AU (base sur cette methode)
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        'message a l'utilisateur et on arrete
                        messageContent = New MessageBoxContent

                        With messageContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = Windows.Forms.MessageBoxButtons.OK
                            .Icon = Windows.Forms.MessageBoxIcon.Warning
                        End With
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageContent)
                    ' A state other than Ok or IsBusy gives None without a message, so the caller
                    ' must handle it separately.
                    Case Else
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.None)
                End Select


                Trace.TraceInformation("Retour : OK")
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                ' Only the Ok case of the Select reaches this point.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw

            Catch ex As Exception
                'Creation et envoi d'une exception personnalisée au client Mediaplus
                Dim windowsCommonException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                Trace.TraceError("Error : " & windowsCommonException.ToString)
                'Recupération du numéro d'erreur contruit automatiquement par le Tool VBAddin
                windowsCommonException.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                'throw the standard exception
                Throw windowsCommonException
            Finally
                oDialogBox = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Fermeture de tout les fichiers utilisateurs dans les dossiers JALRALOR
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal sPathWorkingfile As String, ByVal sPathTemplateFile As String, ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
            ' Both folders are emptied. If either one fails, the caller gets the same warning as
            ' for open user files, so the user can close them and retry.
            Dim messageContent As New MessageBoxContent

            TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")

            Try

                'fermer fichiers DOCX encore ouvert
                If Not DeleteComplete(sPathWorkingfile) Or Not DeleteComplete(sPathTemplateFile) Then

                    With messageContent
                        .Message = resources.GetStringValue("General_Message_AO")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageContent)

                End If
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw

            Catch ex As Exception
                'Creation et envoi d'une exception personnalisée au client Mediaplus
                Dim windowsCommonException As New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR", ex)
                Trace.TraceError("Error : " & windowsCommonException.ToString)
                'Recupération du numéro d'erreur contruit automatiquement par le Tool VBAddin
                windowsCommonException.ErrorNumber = enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolders_Error
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                'throw the standard exception
                Throw windowsCommonException
            End Try


        End Function
#End Region

#Region "Private Methodes"

        ''' <summary>
        ''' suppression complete des fichiers présents dans le dossier 
        ''' </summary>
        ''' <param name="sPathFile">nom du dossier à vider</param>
        ''' <returns>false si erreur</returns>
        ''' <remarks></remarks>
        Private Shared Function DeleteComplete(ByVal sPathFile As String) As Boolean
            'start trace here
            TraceHelp.DebutTrace("TestComplete", "DeleteComplete")

            ' Any exception from EmptyTheFolder is reported as False instead of being thrown, so
            ' the caller shows a warning rather than an error.
            Try
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(sPathFile)
            Catch ex As Exception
                Trace.TraceWarning("Error EmptyTheFolder")
                TraceHelp.FinTrace("TestComplete", "DeleteComplete", False.ToString)
                Return False
            End Try
            TraceHelp.FinTrace("TestComplete", "DeleteComplete", True.ToString)
            Return True
        End Function

#End Region

        ''' <summary>
        ''' The gallery file in the current folder (True) is copied over the one in the initial
        ''' folder (False) and then deleted. If either file is missing, nothing changes.
        ''' </summary>
        Friend Shared Sub RestoreGallery(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal oPath As Paths)
            Dim sPathInitFolderGallery As String = ""
            Dim sPathCurrentFolderGallery As String = ""

            TraceHelp.DebutTrace("TestComplete", "RestoreGallery")

            Try
                ' Gallery'
                sPathInitFolderGallery = String.Concat(oPath.FullGalleriesFolder(resources, False), "\", resources.GetStringValue("Galleries_File"))
                sPathCurrentFolderGallery = String.Concat(oPath.FullGalleriesFolder(resources, True), "\", resources.GetStringValue("Galleries_File"))

                If File.Exists(sPathInitFolderGallery) And File.Exists(sPathCurrentFolderGallery) Then
                    ' The copy happens before the delete, so a failed copy leaves the current file
                    ' in place.
                    File.Copy(sPathCurrentFolderGallery, sPathInitFolderGallery, True)
                    File.Delete(sPathCurrentFolderGallery)
                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "RestoreGallery")
                Throw
            Catch ex As Exception
                'Creation et envoi d'une exception personnalisee au client Mediaplus
                Dim customException As New WindowsApplicationException("Une erreur est survenue durant le replacement du fichier de gallerie", ex)
                Trace.TraceError("Error : " & customException.ToString)
                'Recuperation du numero d'erreur contruit automatiquement par le Tool VBAddin
                customException.ErrorNumber = enuExceptionNumber.TestComplete_RestoreGallery_Error
                TraceHelp.FinTrace("TestComplete", "RestoreGallery")
                'throw the standard exception
                Throw customException
            End Try
            TraceHelp.FinTrace("TestComplete", "RestoreGallery")

        End Sub
    End Class
End Namespace
