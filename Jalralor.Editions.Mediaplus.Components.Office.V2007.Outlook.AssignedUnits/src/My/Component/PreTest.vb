Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Office.Interop
Imports Jalralor.Editions
Imports Jalralor.Editions.Mediaplus

Namespace My.Component
Partial Friend NotInheritable Class PreTest


#Region " Variables "

    ''' <summary>
    ''' These three helpers are created once, when the class is first used, and every check below
    ''' shares them. Each check returns Ok, or a ReadyState that carries a warning dialog for the
    ''' learner.
    ''' </summary>
    Private Shared pioCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.Common
    Private Shared pioJalralorManager As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.JalralorFolderManager
    Private Shared pioDialogBox As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.DialogBox

#End Region

#Region " Méthodes Communes "

    ''' <summary>
    ''' Gère le pré-test en début d'AU, vérifie si Outlook est ouvert , s'il est entrain de répondre, s'il n'existe pas de boîte de dialogue
    ''' </summary>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim eState As ApplicationManager.EnuApplicationSate
        Dim oContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing

        System.Diagnostics.Trace.WriteLine("DEBUT function PreTest.CommonTasks")
        System.Diagnostics.Trace.Indent()

        Try

            ' Test si l'application est en cours d'execution et si elle répond
            eState = ApplicationManager.IsApplicationAlive()

            ' Three outcomes: Ok continues to the final Ok return, IsBusy waits for the learner,
            ' and every other state restarts the exercise.
            Select Case (eState)

                Case ApplicationManager.EnuApplicationSate.Ok
                    ' Ok

                Case ApplicationManager.EnuApplicationSate.IsBusy
                    ' Outlook is running but not responding, so the learner is asked to wait and
                    ' confirm instead of restarting.
                    oContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                    With oContent
                        .Message = resources.GetStringValue("General_Message_AL")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    System.Diagnostics.Trace.TraceInformation("Retour: ShowDialogAndWaitForManualAction")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oContent)

                Case Else
                    ' Any state other than Ok or IsBusy, including states added to the enum later,
                    ' restarts the exercise.
                    oContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                    With oContent
                        .Message = resources.GetStringValue("General_Message_AM")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)

            End Select

            ' Tests effectués, l'état est déclaré OK
            System.Diagnostics.Trace.TraceInformation("Retour : Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            ' Exceptions already wrapped are rethrown unchanged so they are not wrapped twice.
            ' This Catch must stay above the general Exception Catch, or it would never be
            ' reached.
            Throw

        Catch exThrown As Exception

            ' Any other error is wrapped with this method's error number, traced, and thrown to
            ' the caller. Pre-test failures from exceptions therefore never come back as a
            ' ReadyState.
            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", exThrown)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            Throw exOut

        Finally

            ' Finally runs on every Return and Throw, so Unindent always balances the Indent
            ' above, and nested checks keep the trace indentation consistent.
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function PreTest.CommonTasks")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si un explorateur est ouvert : la méthode explorer.getGate supporte seulement l'ouverture d'explorers provenant d'Ms Word et Excel
    ''' </summary>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function hasExplorer(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The dialog content is filled only on a failure path. Ok results are built without
        ' content.
        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.hasExplorer")
        System.Diagnostics.Trace.Indent()

        Try

            ' Aucun explorateur ouvert, il faut en ouvrir un pour préparer la fenêtre
            If (ApplicationManager.Application.Explorers.Count = 0) Then
                ' With no explorer open there is no window to prepare, so the exercise is
                ' restarted instead of waiting for the learner.
                With oContent
                    .Message = resources.GetStringValue("General_Message_AM")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' Test d'une boite de dialogue supplémentaire pour l'AU teste l'affichage avant impression du mail
            If (Convert.ToBoolean(resources.GetStringValue("test_printpreview"))) Then
                ' ActiveExplorer is called here, so this test depends on the Explorers.Count check
                ' above returning first when no explorer is open. A zero handle means
                ' getHwndWindow found no window for the active explorer's caption. The test runs
                ' only when "test_printpreview" reads as True. Convert.ToBoolean accepts only
                ' "True"/"False" text, so any other non-empty value throws and is wrapped below.
                If (pioDialogBox.getHwndWindow(ApplicationManager.Application.ActiveExplorer().Caption).ToInt32 = 0) Then
                    With oContent
                        .Message = resources.GetStringValue("General_Message_B")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oContent)
                End If
            End If

            ' La fenêtre ne contenant pas de champs de saisie validé la fermeture de la fenêtre est validée pour passer à l'AU suivante
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasExplorer pour la vérification d'au moins un explorateur ouvert", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_hasExplorer_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.hasExplorer")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si le dossier Jalralor est ouvert comme dossier par défaut de l'utilisateur
    ''' </summary>
    ''' <param name="oJalralorFolder">La référence de l'objet JALRALOR exercice</param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function isJalralorFolderActive(ByVal oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, _
                                            ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isJalralorFolderActive")
        System.Diagnostics.Trace.Indent()

        Try

            ' Si le dossier JALRALOR exercice n'est pas le dossier par défaut
            If (Not (ApplicationManager.Application.ActiveExplorer().IsFolderSelected(oJalralorFolder))) Then
                With oContent
                    .Message = resources.GetStringValue("General_Message_A")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                ' Selecting the folder again is something the learner can do by hand, so the step
                ' waits rather than restarting. If there is no active explorer, the call above
                ' throws and the error is wrapped below.
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oContent)
            End If

            ' Le dossier a été trouvé en tant que dossier par défaut l'AU se réalise correctement
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderActive pour la vérification du dossier JALRALOR exercice comme dossier par défaut", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isJalralorFolderActive_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isJalralorFolderActive")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si le dossier a bien été créé (test de sécurité si l'utilisateur à supprimé le dossier au milieu de l'AU)
    ''' </summary>
    ''' <param name="oJalralorFolder">La référence de l'objet JALRALOR exercice</param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function JalralorFolderExists(ByVal oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, _
                                            ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.JalralorFolderExists")
        System.Diagnostics.Trace.Indent()

        Try

            ' Si le dossier JALRALOR exercice a été supprimé
            If (oJalralorFolder Is Nothing) Then
                ' Only a Nothing reference fails. A non-Nothing reference is not re-read from the
                ' store here.
                With oContent
                    .Message = resources.GetStringValue("General_Message_C")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)

            End If

            ' Le dossier a été retrouvé l'AU réalise correctement
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.JalralorFolderExists pour la vérification de la présence du dossier JALRALOR exercice", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_JalralorFolderExists_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.JalralorFolderExists")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si le dossier JALRALOR exercice contient le nombre de mail correct
    ''' </summary>
    ''' <param name="oJalralorFolder">La référence de l'objet JALRALOR exercice</param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function isJalralorFolderNumberItemsCorrect(ByVal oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, _
                                                        ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim nbitemscorrect As Integer = 0

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isJalralorFolderNumberItemsCorrect")
        System.Diagnostics.Trace.Indent()

        Try

            ' Convert.ToInt32 turns a missing (Nothing) value into 0 and throws on text that is
            ' not a number. The thrown error is wrapped below with this method's error number.
            nbitemscorrect = Convert.ToInt32(resources.GetStringValue("item-count"))
            ' Si le nombre d'éléments est différent du nombre défini dans le fichier
            If (oJalralorFolder.Items.Count <> nbitemscorrect) Then
                ' Items.Count counts every item in the folder, whatever its type. Any extra or
                ' missing item of any kind restarts the exercise.
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' Le nombre d'éléments est correct l'AU réalise correctement
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderNumberItemsCorrect pour la vérification du nombre d'éléments dans le dossier JALRALOR exercice", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isNumberJalralorFolderItemsCorrect_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isJalralorFolderNumberItemsCorrect")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si le dossier JALRALOR exercice contient un contact ou un mail
    ''' </summary>
    ''' <param name="oJalralorFolder">La référence de l'objet JALRALOR exercice</param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function hasCorrectItemInFolder(ByVal sTagName As String, ByVal oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, _
                                                            ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal bIsEnifolder As Boolean) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oMailItem As Object = Nothing
        Dim bCorrectItem As Boolean = True

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.hasCorrectItemInJalralorFolder")
        System.Diagnostics.Trace.Indent()

        Try

            ' The tagged item is fetched again from the folder, so an item the learner deleted or
            ' moved shows up as Nothing here.
            oMailItem = pioJalralorManager.getObjectTaggedFromFolder(sTagName, oJalralorFolder)

            ' Si le mail-JALRALOR exercice n'existe plus 
            If (oMailItem Is Nothing) Then
                bCorrectItem = False
            End If
            ' Without bIsEnifolder, only the item's existence is checked. With it, a mail or
            ' contact must also match its configured fields. Any other item type that exists
            ' passes, and a Nothing item stays incorrect because TypeOf Nothing is False.
            If (bIsEnifolder) Then
                If (TypeOf oMailItem Is Microsoft.Office.Interop.Outlook.MailItem) Then
                    bCorrectItem = isCorrectMail(CType(oMailItem, Microsoft.Office.Interop.Outlook.MailItem), resources)
                End If
                If (TypeOf oMailItem Is Microsoft.Office.Interop.Outlook.ContactItem) Then
                    ' Folder checks never compare contact categories; hasStillCategory covers
                    ' those separately.
                    bCorrectItem = isCorrectContact(CType(oMailItem, Microsoft.Office.Interop.Outlook.ContactItem), resources, False)
                End If
            End If


            ' Si l'élément n'est pas correct
            If (Not bCorrectItem) Then
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' Le mail a été trouvé et est correct l'AU réalise correctement
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectItemInJalralorFolder pour la vérification d'un élément particulier dans le dossier JALRALOR exercice", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_hasCorrectItemInJalralorFolder_Error
            Throw exOut

        Finally
            ' This clears only the local reference. It does not delete or close the Outlook item.
            oMailItem = Nothing
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.hasCorrectItemInJalralorFolder")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie que le mail contient bien un destinataire, un sujet un corps correct (vérification faible)
    ''' </summary>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    Private Shared Function isCorrectMail(ByVal oMail As Microsoft.Office.Interop.Outlook.MailItem, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Boolean

        Dim nbAttachments As Integer
        Dim sTemp As String = ""
        Dim sNameMail As String = ""

        ' Vérification de la correspondance entre l'objet, le destinataire , le corps et les pièces jointes
        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isCorrectMail")
        System.Diagnostics.Trace.Indent()

        Try

            ' Adaptation du nombre de pièces jointes
            sNameMail = oMail.UserProperties.Item(1).Name
            ' A non-empty attachment key means exactly one attachment is expected, and an empty
            ' one means none. A mail is never expected to carry more than one attachment.
            If (resources.GetStringValue(sNameMail & "_property_fileattachment") <> "") Then
                nbAttachments = 1
            Else
                nbAttachments = 0
            End If

            ' Or evaluates both sides. A subject that differs from the configured text, compared
            ' exactly, or an attachment count that differs from the expected 0 or 1, rejects the
            ' mail.
            If oMail.Subject <> resources.GetStringValue(sNameMail & "_property_subject") Or oMail.Attachments.Count <> nbAttachments Then
                Return False
            End If

            ' This is reached only when the count already matched, so a count of 1 here means an
            ' attachment was expected and its name must match too.
            If oMail.Attachments.Count = 1 Then
                ' The attachment key holds another resource key rather than a file name, so its
                ' value is looked up a second time. For example, if
                ' "mail1_property_fileattachment" = "file_a" and "file_a" = "report.pdf", the
                ' single attachment's FileName must be exactly "report.pdf".
                If oMail.Attachments.Item(1).FileName <> resources.GetStringValue(resources.GetStringValue(sNameMail & "_property_fileattachment")) Then
                    Return False
                End If
            End If

            ' To, CC and BCC are checked in that order. Each is compared, ignoring case, with the
            ' string getUserNames builds from the configured recipient key, and the first mismatch
            ' returns False.
            sTemp = pioJalralorManager.getUserNames(resources, resources.GetStringValue(sNameMail & "_property_to"))
            If (oMail.To Is Nothing And sTemp <> "") Then
                Return False
            End If

            If oMail.To IsNot Nothing AndAlso oMail.To.ToLower <> sTemp.ToLower Then
                Return False
            End If

            sTemp = pioJalralorManager.getUserNames(resources, resources.GetStringValue(sNameMail & "_property_cc"))
            If (oMail.CC Is Nothing And sTemp <> "") Then
                Return False
            End If

            If oMail.CC IsNot Nothing AndAlso oMail.CC.ToLower <> sTemp.ToLower Then
                Return False
            End If

            sTemp = pioJalralorManager.getUserNames(resources, resources.GetStringValue(sNameMail & "_property_bcc"))
            If (oMail.BCC Is Nothing And sTemp <> "") Then
                Return False
            End If

            If oMail.BCC IsNot Nothing AndAlso oMail.BCC.ToLower <> sTemp.ToLower Then
                Return False
            End If


        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectMail pour la vérification d'un mail correct dans le dossier JALRALOR exercice", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isCorrectMail_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isCorrectMail")

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Vérifie si le dossier JALRALOR exercice contient tous les mails corrects (vérification faible)
    ''' </summary>
    ''' <param name="oJalralorFolder">La référence de l'objet JALRALOR exercice</param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function hasAllCorrectItemsInJalralorFolder(ByVal oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, _
                                                            ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
        Dim bCorrectItem As Boolean = True

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.hasAllCorrectItemsInJalralorFolder")
        System.Diagnostics.Trace.Indent()

        Try

            ' Vérification de tous les mails dans le dossier     
            For index As Integer = 1 To oJalralorFolder.Items.Count
                oProperties = pioCommon.getUserProperties(oJalralorFolder.Items.Item(index))
                ' Items without user properties are skipped and count as correct. An empty folder,
                ' or one holding only untagged items, therefore returns Ok.
                If (Not oProperties Is Nothing) Then
                    ' The loop does not stop at the first failure. Every tagged item is checked,
                    ' and any one failure sends the whole folder to ShowDialogAndStartAgain.
                    If (hasCorrectItemInFolder(oProperties.Item(1).Name, oJalralorFolder, resources, True).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        bCorrectItem = False
                    End If
                End If
            Next

            ' Si un des éléments n'est pas correct
            If (Not bCorrectItem) Then
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' Les éléments ont été trouvés et sont corrects l'AU réalise correctement
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasAllCorrectItemsInJalralorFolder pour la vérification de tous les éléments dans le dossier JALRALOR exercice", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_hasAllCorrectItemsInJalralorFolder_Error
            Throw exOut

        Finally

            oProperties = Nothing
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.hasAllCorrectItemsInJalralorFolder")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si l'explorateur a le même type que celui ouvert à l'étape précédente , le type est donné dans le fichier
    ''' </summary>
    ''' <param name="oExplorer">La référence de l'explorateur ouvert </param>
    ''' <param name="eStateType">La valeur contenant le type d'explorateur que l'on attend </param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function hasCorrectExplorer(ByVal oExplorer As Microsoft.Office.Interop.Outlook.Explorer, ByVal eStateType As Microsoft.Office.Interop.Outlook.OlDefaultFolders, _
                                            ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.hasCorrectExplorer")
        System.Diagnostics.Trace.Indent()

        Try

            ' Controle que l'explorateur est du type attendu
            If (pioCommon.getCurrentDefaultFolderType(oExplorer.CurrentFolder) <> eStateType) Then
                ' A wrong folder type uses the same message and manual-wait state as a wrong
                ' selected folder in isJalralorFolderActive.
                With oContent
                    .Message = resources.GetStringValue("General_Message_A")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oContent)
            End If

            ' L'explorateur est bien du type attendu l'AU réalise correctement 
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectExplorer pour la vérification du type de l'explorateur actif", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_hasCorrectExplorer_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.hasCorrectExplorer")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie que l'objet est ouvert
    ''' </summary>
    ''' <param name="oObject">La référence de l'objet ouvert </param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function isObjectOpened(ByVal oObject As Object, _
                                            ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isObjectOpened")
        System.Diagnostics.Trace.Indent()

        Try

            ' On teste si l'objet existe bien
            If (oObject Is Nothing) Then
                ' Only a Nothing object fails; whether its window is actually visible is not
                ' tested.
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' L'objet est bien ouvert l'AU réalise correctement
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isObjectOpened pour la vérification d'un objet ouvert", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isObjectOpened_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isObjectOpened")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie que le texte n'a pas été modifié partiellement 
    ''' </summary>
    ''' <param name="oMail">L'objet courrier que l'on vérifie </param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function hasStillTextInMail(ByVal oMail As Microsoft.Office.Interop.Outlook.MailItem, _
                                                ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.hasStillTextInMail")
        System.Diagnostics.Trace.Indent()

        Try

            ' On teste si le texte saisie est toujours en place 
            If Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_mail_body_1").ToLower) Or _
                    Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_country_1").ToLower) Or _
                    Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_country_2").ToLower) Or _
                    Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_country_3").ToLower) Or _
                    Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_mail_body_2").ToLower) Or _
                    Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_signature").ToLower) Then
                ' All six configured phrases must still appear in the body, compared as
                ' lower-cased substrings. Or evaluates every Contains, so a body that is Nothing
                ' throws, and the error is wrapped below rather than treated as a failed check.
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' L'objet text est bien ouvert l'AU réalise correctement
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillTextInMail pour savoir si le texte attendu est toujours présent dans le mail", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_hasStillTextInMail_Error
            Throw exOut

        Finally
            ' oMail is passed ByVal, so this clears only this method's copy. The caller's
            ' reference and the mail itself are untouched.
            oMail = Nothing

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.hasStillTextInMail")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si le mail détient toujours une pièce jointe
    ''' </summary>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function hasStillAttachments(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim bContainsAttachments As Boolean = False
        Dim oMAPIFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.hasStillAttachments")
        System.Diagnostics.Trace.Indent()

        Try

            ' On teste si la pièce existe toujours 
            oMAPIFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, resources)
            ' If the inbox-type folder cannot be found, the loop is skipped and the check fails as
            ' if no attachment existed.
            If (Not (oMAPIFolder Is Nothing)) Then
                ' Only MailItem entries are inspected; meetings, reports and other item types are
                ' ignored.
                For Each oItem As Object In oMAPIFolder.Items
                    If (TypeOf oItem Is Microsoft.Office.Interop.Outlook.MailItem) Then
                        ' A single mail with at least one attachment anywhere in the folder
                        ' passes. Which mail it is, and which file it carries, is not checked.
                        If (CType(oItem, Microsoft.Office.Interop.Outlook.MailItem).Attachments.Count > 0) Then
                            bContainsAttachments = True
                            Exit For
                        End If
                    End If
                Next
            End If

            ' La pièce jointe n'a pas été trouvée
            If Not bContainsAttachments Then
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' L'AU réalise correctement la piece jointe a été trouvée 
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillAttachments pour savoir si un mail contient toujours une pièce jointe", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_hasStillTextInMail_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.hasStillAttachments")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie que la vue est toujours en place 
    ''' </summary>
    ''' <param name="oFolder">La référence sur le dossier contenant des informations </param>
    ''' <param name="sNameView">Le nom de la vue attendue par le pré-test</param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function isCurrentViewActive(ByVal sNameView As String, ByVal oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isCurrentViewActive")
        System.Diagnostics.Trace.Indent()

        Try

            ' La vue est-elle toujours active ? 
            If (oFolder.CurrentView IsNot Nothing AndAlso oFolder.CurrentView.Name <> sNameView) Then
                ' A folder with no current view passes. Only a view that exists under a different
                ' name restarts the exercise.
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' L'AU réalise correctement la vue a été trouvée 
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCurrentViewActive pour savoir si l'affichage actuel a été modifié", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isCurrentViewActive_Error
            Throw exOut

        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isCurrentViewActive")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie que la catégorie existe toujours 
    ''' </summary>
    ''' <param name="sCategoryName">Le nom de la categorie</param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function hasStillCategory(ByVal sCategoryName As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.hasStillCategory")
        System.Diagnostics.Trace.Indent()

        Try

            'Test la présence de la categorie pour le contact     
            If (ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(sCategoryName) Is Nothing) Then
                ' The category is looked up by name in the MAPI namespace's master category list.
                ' A Nothing result is treated as a deleted category.
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            'L'AU réalise correctement la catégorie a été trouvée 
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillCategory pour savoir si la catégorie existe toujours pour un contact", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_hasStillCategory_Error

            Throw exOut
        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.hasStillCategory")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si la signature créée est correcte 
    ''' </summary>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function isValidSignature(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim sPath As String = ""
        Dim sDirectory As String = ""

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isValidSignature")
        System.Diagnostics.Trace.Indent()

        Try

            ' En cas de doute on vérifie la description complete de la signature 
            sPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Signatures")
            ' For example, with var_signaturename = "Sig" and var_directoryinfo = "files", the
            ' folder tested is <ApplicationData>\Microsoft\Signatures\Sig_files and the file
            ' tested is <ApplicationData>\Microsoft\Signatures\Sig.txt.
            sDirectory = Path.Combine(sPath, resources.GetStringValue("var_signaturename") & "_" & resources.GetStringValue("var_directoryinfo"))
            ' Test si le répertoire est toujours présent avec son contenu et si le fichier source a toujours sa balise 
            If (Directory.Exists(sDirectory) AndAlso Not File.Exists(Path.Combine(sPath, resources.GetStringValue("var_signaturename") & ".txt"))) Then
                ' Only one combination fails: the directory is present but the .txt file is
                ' missing. If the directory is absent, the check returns Ok whether or not the
                ' .txt file exists.
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' Tout est ok 
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isValidSignature pour savoir si la signature créée est correcte", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isCurrentViewActive_Error

            Throw exOut
        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isValidSignature")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si le contact est correct 
    ''' </summary>
    ''' <param name="oContact">Contient la référence de l'objet Contact </param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <param name="bCheckCategory">Si la verification de la categorie</param>  
    ''' <returns>Vrai si le contact est correct, faux sinon</returns>
    Friend Shared Function isCorrectContact(ByVal oContact As Microsoft.Office.Interop.Outlook.ContactItem, _
                                           ByVal resources As Client.Plugin.Base.V1.ResourceManager, Optional ByVal bCheckCategory As Boolean = False) As Boolean

        Dim sNameContact As String = ""
        Dim sCategories As String = ""

        ' Vérification de la correspondance entre les champs
        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isCorrectMail")
        System.Diagnostics.Trace.Indent()

        Try

            ' As for mails, the first user property name is the key prefix for every expected
            ' contact field. Fields are compared exactly in the order below, and the first
            ' difference returns False.
            sNameContact = oContact.UserProperties.Item(1).Name

            If (oContact.Title <> resources.GetStringValue(sNameContact & "_property_title")) Then
                Return False
            End If

            If (oContact.LastName <> resources.GetStringValue(sNameContact & "_property_lastname")) Then
                Return False
            End If

            If (oContact.FirstName <> resources.GetStringValue(sNameContact & "_property_firstname")) Then
                Return False
            End If

            ' The expected address is the first letter of the first name plus the last name, both
            ' lower-cased, followed by the fixed domain. For example, first name "Paul" and last
            ' name "Durand" give "pdurand" before the "@".
            If (oContact.Email1Address <> resources.GetStringValue(sNameContact & "_property_firstname").Substring(0, 1).ToLower & resources.GetStringValue(sNameContact & "_property_lastname").ToLower & "@company.example") Then
                Return False
            End If

            If (oContact.CompanyName <> resources.GetStringValue(sNameContact & "_property_companyname")) Then
                Return False
            End If

            If (oContact.BusinessAddressPostalCode <> resources.GetStringValue(sNameContact & "_property_zipcode")) Then
                Return False
            End If

            If (oContact.BusinessTelephoneNumber <> resources.GetStringValue(sNameContact & "_property_phonenumber")) Then
                Return False
            End If

            If (oContact.BusinessAddressCity <> resources.GetStringValue(sNameContact & "_property_city")) Then
                Return False
            End If

            If (oContact.BusinessAddressStreet <> resources.GetStringValue(sNameContact & "_property_address")) Then
                Return False
            End If

            ' The category is compared only when the caller asks for it. hasCorrectItemInFolder
            ' passes False, so folder checks ignore contact categories.
            If (bCheckCategory) Then
                ' Like the attachment key, the category key holds another key whose value is the
                ' expected Categories string, so two lookups are made. The contact's Categories
                ' must equal that string exactly, including order and separators.
                sCategories = resources.GetStringValue(resources.GetStringValue(sNameContact & "_property_category"))
                If (oContact.Categories <> sCategories) Then
                    Return False
                End If
            End If

        Catch exThrown As Common.Exceptions.WindowsApplicationException
            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectMail pour la vérification d'un mail correct dans le dossier JALRALOR exercice", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isCorrectMail_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isCorrectMail")

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Vérifie si les choix des cases à cocher sont toujours corrects 
    ''' </summary>
    ''' <param name="oMail">Contient la référence de l'objet Mail </param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function isCheckBoxOk(ByVal oMail As Microsoft.Office.Interop.Outlook.MailItem, _
                                                ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim sNameMail As String = ""
        Dim sCheckItems As String = ""
        Dim bCorrectMail As Boolean = False

        ' Vérification de la correspondance entre les valeurs prises par le mail
        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isCheckBoxOk")
        System.Diagnostics.Trace.Indent()

        Try

            ' On teste si les cases sont toujours cochées alors que l'onglet a était fermé
            If (Not pageCorrect(oMail)) Then
                ' The result depends only on pageCorrect for this mail; a False result restarts
                ' the exercise.
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' L'AU réalise correctement 
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCheckBoxOk pour savoir si le mail avec les cases à cocher est correct", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isCheckBoxOk_Error

            Throw exOut
        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isCheckBoxOk")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie si le contact existe toujours dans le rendez-vous
    ''' </summary>
    ''' <param name="oAppointment">Le rendez vous Jalralor actuel que l'on test </param>
    ''' <param name="sContactName">Le nom du contact que l'on doit trouver dans le rendez vous </param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function hasStillContactInAppointment(ByVal oAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem, ByVal sContactName As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim bContactFound As Boolean = False

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.hasStillContactInAppointment")
        System.Diagnostics.Trace.Indent()

        Try

            ' On boucle dans les contacts du rendez vous pour rechercher le nom du contact
            For iCount As Integer = 1 To oAppointment.Recipients.Count
                ' Recipient display names must match exactly, and the search stops at the first
                ' match.
                If (oAppointment.Recipients.Item(iCount).Name = sContactName) Then
                    bContactFound = True
                    Exit For
                End If
            Next

            ' Aucun contact n'a était trouvé dans le rendez-vous
            If (Not bContactFound) Then
                ' An appointment with no recipients always fails here.
                With oContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContent)
            End If

            ' Le contact a était trouvé 
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillContactInAppointment pour savoir si le contact existe toujours dans le rendez-vous", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_hasStillContactInAppointment_Error

            Throw exOut
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.hasStillContactInAppointment")

        End Try

    End Function

    ''' <summary>
    ''' Vérifie que la fenêtre active est bien celle appelée précédemment
    ''' </summary>
    ''' <param name="hwnd">Le handle de la fenêtre en cours</param>
    ''' <param name="resources">Le resourceManager contenant l'ensemble des variables nécessaires pour exécuter l'AU</param>
    ''' <returns>Une variable de type Ready State avec statut ok ou non</returns>
    Friend Shared Function isActiveWindow(ByVal hwnd As IntPtr, _
                                            ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        System.Diagnostics.Trace.WriteLine("DEBUT function Pre-test.isActiveWindow")
        System.Diagnostics.Trace.Indent()

        Try
            ' Si la boite de dialogue n'a pas le même handle, la boite de dialogue est différente 
            If (ApplicationManager.getProcess.MainWindowHandle <> hwnd) Then
                ' The expected handle is compared with the Outlook process's main window handle. A
                ' different window is treated as something the learner can correct, so the step
                ' waits for manual action instead of restarting.
                With oContent
                    .Message = resources.GetStringValue("General_Message_AP")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oContent)
            End If

            ' La boite de dialogue est la même l'AU réalise correctement
            System.Diagnostics.Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exThrown As Common.Exceptions.WindowsApplicationException

            Throw

        Catch exThrown As Exception

            Dim exOut As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderActive pour la vérification du dossier JALRALOR exercice comme dossier par défaut", exThrown)
            System.Diagnostics.Trace.TraceError("Error : " & exOut.ToString)
            exOut.ErrorNumber = enuExceptionNumber.PreTest_isActiveWindow_Error
            Throw exOut

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function Pre-test.isActiveWindow")

        End Try

    End Function

#End Region

#Region " Exception "

    ''' <summary>
    ''' These are fixed error codes carried by WindowsApplicationException.ErrorNumber. Existing
    ''' values should not be renumbered, and new members need values not already in use.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        PreTest_CommonTasks_Error = 2043746
        PreTest_hasExplorer_Error = 2043747
        PreTest_isJalralorFolderActive_Error = 2043748
        PreTest_JalralorFolderExists_Error = 2043749
        PreTest_isNumberJalralorFolderItemsCorrect_Error = 2043750
        PreTest_hasCorrectItemInJalralorFolder_Error = 2043751
        PreTest_isCorrectMail_Error = 2043752
        PreTest_hasAllCorrectItemsInJalralorFolder_Error = 2043753
        PreTest_hasCorrectExplorer_Error = 2043754
        PreTest_isObjectOpened_Error = 2043755
        PreTest_hasStillTextInMail_Error = 2043778
        PreTest_isCurrentViewActive_Error = 2043830
        PreTest_hasStillCategory_Error = 2043883
        PreTest_hasCorrectItemInFolder_Error = 2043913
        PreTest_isCheckBoxOk_Error = 2044035
        PreTest_hasStillContactInAppointment_Error = 2044037
        PreTest_isActiveWindow_Error = 2044038
    End Enum

#End Region

End Class
End Namespace
