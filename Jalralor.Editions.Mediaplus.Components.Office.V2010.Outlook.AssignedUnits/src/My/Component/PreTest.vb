' Runs the pre-test checks for an Outlook-based exercise: each check inspects one piece of Outlook
' state, such as the running application, open explorers, a target folder and its items, the
' current view, categories, an appointment, the signature files, a rule or the main window. Most
' checks return a ReadyState: EnuReadyState.Ok on success, or ShowDialogAndWaitForManualAction or
' ShowDialogAndStartAgain paired with a MessageBoxContent whose text and title come from the
' ResourceManager by key. Expected values such as subjects, recipients, contact fields and item
' counts are also read from the ResourceManager, often under keys built from an item's first user
' property name. isCorrectMail and isCorrectContact return a plain Boolean and feed
' hasCorrectItemInFolder. Every check logs entry with TraceHelp.DebutTrace, rethrows
' WindowsApplicationException unchanged and wraps any other exception in a
' WindowsApplicationException carrying a code from enuExceptionNumber.
Imports System.Windows.Forms
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Namespace My.Component
Partial Friend NotInheritable Class PreTest

#Region "#Attributes"


#End Region

#Region "#Methods"

    ''' <summary>
    ''' Shared helper, created once when the class is first used and reused by every call; it
    ''' supplies getUserProperties for the folder scan and getCurrentDefaultFolderType for
    ''' hasCorrectExplorer.
    ''' </summary>
    Private Shared pioCommon As New AssignedUnits.Tools.Common
    ''' <summary>
    ''' Shared folder helper used to find items by tag (getObjectTaggedFromFolder), to build
    ''' expected recipient strings (getUserNames) and to locate the exercise folder
    ''' (getJalralorFolder).
    ''' </summary>
    Private Shared pioJalralorManager As New AssignedUnits.Tools.JalralorFolderManager
    ''' <summary>
    ''' Shared dialog helper; only hasExplorer uses it, to look up a window handle from the active
    ''' explorer's caption.
    ''' </summary>
    Private Shared pioDialogBox As New AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Common task for checking AU 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The application state returned by ApplicationManager decides which of three outcomes
        ' this method returns.
        Dim myEnuState As ApplicationManager.EnuApplicationSate
        Dim oMsg As MessageBoxContent = Nothing

        TraceHelp.DebutTrace("PreTest", "CommonTasks")
        Try
            myEnuState = ApplicationManager.IsApplicationAlive
            ' The state maps to three outcomes. Ok falls through to the Ok return after the
            ' Select. IsBusy returns ShowDialogAndWaitForManualAction with message AL. Every other
            ' state returns ShowDialogAndStartAgain with message AM.
            Select Case myEnuState
                Case ApplicationManager.EnuApplicationSate.Ok
                    ' the application is running, continue
                Case ApplicationManager.EnuApplicationSate.IsBusy
                    ' The message box content is built only on failure paths; on the Ok path oMsg
                    ' stays Nothing, and the Ok ReadyState is created without one.
                    oMsg = New MessageBoxContent
                    With oMsg
                        .Message = resources.GetStringValue("General_Message_AL")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    ' The trace text matches the state being returned, which makes the log
                    ' readable without decoding the enum.
                    Trace.TraceInformation("Retour: ShowDialogAndWaitForManualAction")

                    ' The busy case asks the user to act and then wait, instead of restarting the
                    ' exercise.
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsg)
                Case Else
                    ' This branch catches every state other than Ok and IsBusy, so any new state
                    ' added to EnuApplicationSate also ends up here and restarts.
                    oMsg = New MessageBoxContent
                    With oMsg
                        .Message = resources.GetStringValue("General_Message_AM")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End Select

            ' The code only gets here when the state was Ok, because both other branches return.
            Trace.TraceInformation("Retour : Ok")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            ' A WindowsApplicationException already carries its own ErrorNumber, so it is rethrown
            ' with a bare Throw, which keeps the original stack and code instead of wrapping it
            ' again.
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            Throw

        Catch ex As Exception
            ' Any other failure, for example a COM error from the Outlook interop, is wrapped with
            ' a French message; the original exception is kept as the inner exception.
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
            ' The ErrorNumber tells the caller which check failed; each method sets its own
            ' enuExceptionNumber value here.
            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            Throw duplicateEx

        End Try
    End Function

    ''' <summary>
    ''' Permet de savoir si l'utilisateur a encore au moins une vue ouverte 
    ''' </summary>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks>veuiller mesuré la méthode en cas de plusieurs vues</remarks>
    Friend Shared Function hasExplorer(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lActiveExplorers As Integer
        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "hasExplorer")
        Try
            ' Counts the open explorer windows. A count of zero means there is no main Outlook
            ' window for the later checks to work on.
            lActiveExplorers = ApplicationManager.Application.Explorers.Count
            ' This test must come before the caption lookup below, because that lookup reads
            ' ActiveExplorer, which needs an open explorer.
            If lActiveExplorers = 0 Then
                With oMsg
                    ' Zero explorers reuses message AM and the restart outcome, the same pair
                    ' CommonTasks uses for an application that is not in the Ok or busy state.
                    .Message = resources.GetStringValue("General_Message_AM")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If

            ' The "test_printpreview" resource is a text flag. Convert.ToBoolean accepts "True" or
            ' "False" in any letter case and returns False for a Nothing string. Any other text
            ' throws a FormatException, which the generic catch turns into
            ' PreTest_hasExplorer_Error.
            If Convert.ToBoolean(resources.GetStringValue("test_printpreview")) Then
                ' Looks up a native window handle from the active explorer's caption. A zero
                ' handle counts as a failure, and the user is asked to act rather than restart.
                If pioDialogBox.getHwndWindow(ApplicationManager.Application.ActiveExplorer.Caption).ToInt32 = 0 Then

                    With oMsg
                        .Message = resources.GetStringValue("General_Message_B")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsg)

                End If
            End If
            Trace.TraceInformation("Retour : OK")

            ' Ok is returned when at least one explorer is open and either the flag is off or the
            ' caption lookup found a non-zero handle.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasExplorer")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasExplorer pour la vérification d'au moins un explorateur ouvert", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasExplorer")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasExplorer_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si le dossier Jalralor champs 1 est actif quand l'utilisateur clique sur le menu
    ''' </summary>
    ''' <param name="oJalralorFolder">dossier JALRALOR</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function isJalralorFolderActive(ByVal oJalralorFolder As OutlookInterop.MAPIFolder, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "isJalralorFolderActive")
        Try

            ' The active explorer must currently show exactly the folder passed in. Otherwise
            ' message A asks the user to select it, and the test waits for that manual action.
            If Not ApplicationManager.Application.ActiveExplorer.IsFolderSelected(oJalralorFolder) Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_A")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isJalralorFolderActive")
            Throw

        Catch ex As Exception
            ' The wrapped message and the PreTest_isJalralorFolderActive_Error code identify this
            ' check in logs and for callers.
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderActive pour la vérification du dossier JALRALOR exercice comme dossier par défaut", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isJalralorFolderActive")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isJalralorFolderActive_Error
            Throw duplicateEx

        End Try
    End Function

    ''' <summary>
    ''' Permet de savoir si le dossier Jalralor champs 1 existe toujours 
    ''' </summary>
    ''' <param name="oJalralorFolder">dossier JALRALOR</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function JalralorFolderExists(ByVal oJalralorFolder As OutlookInterop.MAPIFolder, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "JalralorFolderExists")
        Try

            ' Only a Nothing reference fails. The caller resolves the folder, and any non-Nothing
            ' folder passes whatever it contains. A missing folder restarts the exercise with
            ' message C.
            If oJalralorFolder Is Nothing Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_C")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)

            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "JalralorFolderExists")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.JalralorFolderExists pour la vérification de la présence du dossier JALRALOR exercice", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "JalralorFolderExists")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_JalralorFolderExists_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si le nombre d'élément est en erreur dans le dossier jalralor champs 1
    ''' </summary>
    ''' <param name="oJalralorFolder">dossier JALRALOR</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function isJalralorFolderNumberItemsCorrect(ByVal oJalralorFolder As OutlookInterop.MAPIFolder, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        Dim lNumberItems As Integer = 0

        TraceHelp.DebutTrace("PreTest", "isJalralorFolderNumberItemsCorrect")
        Try
            ' The expected item count comes from the "item-count" resource as text. A non-numeric
            ' value throws a FormatException here, which is wrapped as
            ' PreTest_isNumberJalralorFolderItemsCorrect_Error.
            lNumberItems = Convert.ToInt32(resources.GetStringValue("item-count"))

            ' The counts must be equal. For example, with "item-count" set to 5, a folder holding
            ' 4 or 6 items of any type returns ShowDialogAndStartAgain with message D.
            If Not oJalralorFolder.Items.Count = lNumberItems Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)

            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isJalralorFolderNumberItemsCorrect")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderNumberItemsCorrect pour la vérification du nombre d'éléments dans le dossier JALRALOR exercice", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isJalralorFolderNumberItemsCorrect")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isNumberJalralorFolderItemsCorrect_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si il y a dans le dossier un élément particulier
    ''' </summary>
    ''' <param name="oJalralorFolder">dossier JALRALOR</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <param name="bIsEnifolder">true indique qu'il faut vérifié si le dossier est un dossier Jalralor, false dans l'autre cas</param> 
    ''' <returns>un état composé</returns>
    ''' <param name="sTagName">la propriété pour récupéré un objet taggé</param>
    ''' <remarks></remarks>
    Friend Shared Function hasCorrectItemInFolder(ByVal sTagName As String, ByVal oJalralorFolder As OutlookInterop.MAPIFolder, ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal bIsEnifolder As Boolean) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        Dim objSearch As Object = Nothing
        Dim bResult As Boolean = True

        TraceHelp.DebutTrace("PreTest", "hasCorrectItemInFolder")
        Try

            ' Finds the object in the folder that carries the given tag; Nothing means no tagged
            ' object was found.
            objSearch = pioJalralorManager.getObjectTaggedFromFolder(sTagName, oJalralorFolder)

            ' A missing object sets the result to False. TypeOf on Nothing is False, so neither
            ' content check below runs and the failure stands.
            If objSearch Is Nothing Then
                bResult = False
            End If

            ' With bIsEnifolder True, a tagged mail or contact must also match its expected field
            ' values. Tagged items of any other type, and every item when the flag is False, pass
            ' on existence alone.
            If bIsEnifolder Then
                If TypeOf objSearch Is OutlookInterop.MailItem Then
                    ' The Boolean from isCorrectMail replaces the result. An exception there is
                    ' already a WindowsApplicationException, so the first catch below rethrows it
                    ' with the isCorrectMail code.
                    bResult = isCorrectMail(objSearch, resources)
                End If

                If TypeOf objSearch Is OutlookInterop.ContactItem Then
                    ' isCorrectContact is called without bCheckCategory, so its default of False
                    ' applies and the contact's category is not compared on this path.
                    bResult = isCorrectContact(objSearch, resources)
                End If
            End If

            ' Every content failure gives the same message D and restart outcome, so the message
            ' does not say which field differed.
            If Not bResult Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasCorrectItemInFolder")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectItemInJalralorFolder pour la vérification d'un élément particulier dans le dossier JALRALOR exercice", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasCorrectItemInFolder")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasCorrectItemInJalralorFolder_Error
            Throw duplicateEx

        Finally
            ' Releases the local reference to the found COM object on every exit path, including
            ' returns and throws.
            objSearch = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permet de savoir si l'objet mail est correct
    ''' </summary>
    ''' <param name="oMail">mail à testé</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>true or false</returns>
    ''' <remarks></remarks>
    Private Shared Function isCorrectMail(ByVal oMail As OutlookInterop.MailItem, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Boolean


        'Voir pour tagguer tous les contrôles
        Dim iNumberProperty As Integer
        Dim sPropertyName As String = ""
        Dim sNamesReference As String = ""

        TraceHelp.DebutTrace("PreTest", "isCorrectMail")
        Try
            ' The first user property's name (UserProperties is 1-based) is the prefix for every
            ' resource key below. For example, a property named "mail1" leads to keys
            ' "mail1_property_subject", "mail1_property_to" and so on, so the item must carry at
            ' least one user property.
            sPropertyName = oMail.UserProperties.Item(1).Name

            ' The expected attachment count is 1 when the "_property_fileattachment" entry is
            ' non-empty and 0 otherwise; a mail may never carry more than one attachment.
            If resources.GetStringValue(sPropertyName & "_property_fileattachment") <> "" Then
                iNumberProperty = 1
            Else
                iNumberProperty = 0
            End If

            ' VB's Or evaluates both sides. Either a different subject or an attachment count
            ' other than the expected 0 or 1 rejects the mail.
            If oMail.Subject <> resources.GetStringValue(sPropertyName & "_property_subject") _
                Or oMail.Attachments.Count <> iNumberProperty Then

                Return False
            End If

            ' The expected file name takes two lookups: the "_property_fileattachment" value is
            ' itself a resource key. For example, "mail1_property_fileattachment" = "att1" and
            ' "att1" = "report.docx" means the attachment must be named report.docx. AndAlso makes
            ' sure Attachments.Item(1) is read only when one attachment exists.
            If oMail.Attachments.Count = 1 AndAlso oMail.Attachments.Item(1).FileName <> resources.GetStringValue(resources.GetStringValue(sPropertyName & "_property_fileattachment")) Then
                Return False
            End If

            ' CC BCC
            ' On test avec un string le champ afin ideintifie les exchanges avec name@domaine.com et les autres avec name
            sNamesReference = pioJalralorManager.getUserNames(resources, resources.GetStringValue(sPropertyName & "_property_to"))

            If oMail.To Is Nothing And sNamesReference <> "" Then
                Return False
            End If

            ' Both sides are lowercased, so letter case is ignored: "Ops Team" in the mail matches
            ' "ops team" from the reference. Any other difference, including order or separators,
            ' rejects the mail.
            If oMail.To.ToLower <> sNamesReference.ToLower Then
                Return False
            End If

            ' Same resolve-then-compare steps for the CC field, using the "_property_cc"
            ' reference.
            sNamesReference = pioJalralorManager.getUserNames(resources, resources.GetStringValue(sPropertyName & "_property_cc"))

            If oMail.CC Is Nothing And sNamesReference <> "" Then
                Return False
            End If

            ' CC is compared lowercased, exactly like To.
            If oMail.CC.ToLower <> sNamesReference.ToLower Then
                Return False
            End If

            ' Same steps for the BCC field, using the "_property_bcc" reference.
            sNamesReference = pioJalralorManager.getUserNames(resources, resources.GetStringValue(sPropertyName & "_property_bcc"))

            If oMail.BCC Is Nothing And sNamesReference <> "" Then
                Return False
            End If

            ' BCC is compared lowercased, exactly like To and CC.
            If oMail.BCC.ToLower <> sNamesReference.ToLower Then
                Return False
            End If
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isCorrectMail")
            Throw

        Catch ex As Exception
            ' Wrapped failures from the mail check carry PreTest_isCorrectMail_Error, which
            ' hasCorrectItemInFolder passes on unchanged.
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectMail pour la vérification d'un mail correct dans le dossier JALRALOR exercice", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isCorrectMail")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isCorrectMail_Error
            Throw duplicateEx

        End Try

        ' Reached only after subject, attachment, To, CC and BCC all matched; any mismatch has
        ' already returned False.
        TraceHelp.FinTrace("PreTest", "isCorrectMail")
        Return True

    End Function


    ''' <summary>
    ''' Permet de savoir si tous les éléments sont confirmes dans le dossier JALRALOR exercice
    ''' </summary>
    ''' <param name="oJalralorFolder">dossier JALRALOR</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function hasAllCorrectItemsInJalralorFolder(ByVal oJalralorFolder As OutlookInterop.MAPIFolder, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        Dim oUserProperties As OutlookInterop.UserProperties = Nothing
        Dim bResult As Boolean = True

        TraceHelp.DebutTrace("PreTest", "hasAllCorrectItemsInJalralorFolder")
        Try
            ' Count numérote à partir de 1
            For cpt As Integer = 1 To oJalralorFolder.Items.Count
                ' Items are read by 1-based index. Per the comment below, getUserProperties gives
                ' Nothing for items that cannot carry tags, and those items are skipped.
                oUserProperties = pioCommon.getUserProperties(oJalralorFolder.Items.Item(cpt))

                ' userproperties == nothing on ne peut tagger les notes ( mail contact...)
                If oUserProperties IsNot Nothing Then

                    ' Each tagged item is found again by its own first user property name and
                    ' checked with content comparison switched on. Only the returned state is
                    ' used; the message built inside is discarded. The loop does not stop at a
                    ' failure, so the rest of the items are still checked.
                    If hasCorrectItemInFolder(oUserProperties.Item(1).Name, oJalralorFolder, resources, True).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        bResult = False
                    End If

                End If
            Next

            ' Any single failing item fails the whole folder. A folder with no taggable items, or
            ' no items at all, leaves bResult True and passes.
            If Not bResult Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)

            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasAllCorrectItemsInJalralorFolder")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasAllCorrectItemsInJalralorFolder pour la vérification de tous les éléments dans le dossier JALRALOR exercice", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasAllCorrectItemsInJalralorFolder")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasAllCorrectItemsInJalralorFolder_Error
            Throw duplicateEx

        Finally
            ' Clears the last user-properties reference taken in the loop, on every exit path.
            oUserProperties = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Permet de vérifier le type du document ouvert
    ''' </summary>
    ''' <param name="oExplorer">item</param>
    ''' <param name="resources">contient les valeurs par défaut de l'AU</param>
    ''' <returns>un etat composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function hasCorrectExplorer(ByVal oExplorer As OutlookInterop.Explorer, ByVal eStateType As OutlookInterop.OlDefaultFolders, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "hasCorrectExplorer")
        Try

            ' The type of the folder shown in the explorer must equal eStateType, for example
            ' olFolderInbox. On a mismatch the learner is asked to switch folders, with the same
            ' message A as isJalralorFolderActive.
            If pioCommon.getCurrentDefaultFolderType(oExplorer.CurrentFolder) <> eStateType Then
                'Envoi un message d'erreur
                With oMsg
                    .Message = resources.GetStringValue("General_Message_A")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")

                ' A wrong folder type asks the user to act and waits, rather than restarting the
                ' exercise.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasCorrectExplorer")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectExplorer pour la vérification du type de l'explorateur actif", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasCorrectExplorer")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasCorrectExplorer_Error
            Throw duplicateEx

        End Try
    End Function

    ''' <summary>
    ''' Permet de savoir si le document est ouvert
    ''' </summary>
    ''' <param name="oObject">item</param>
    ''' <param name="resources">contient les valeurs par défaut de l'AU</param>
    ''' <returns>un etat composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function isObjectOpened(ByVal oObject As Object, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "isObjectOpened")
        Try

            ' Only Nothing counts as "not opened". Any object reference passes, whatever its type
            ' or state.
            If oObject Is Nothing Then
                'Envoi un message d'erreur
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isObjectOpened")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isObjectOpened pour la vérification d'un objet ouvert", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isObjectOpened")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isObjectOpened_Error
            Throw duplicateEx

        End Try
    End Function

    ''' <summary>
    ''' Permet de savoir si le texte est toujours présent dans le mail
    ''' </summary>
    ''' <param name="oMail">le mail dans lequel on vérifie si le texte est enocre présent</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function hasStillTextInMail(ByVal oMail As OutlookInterop.MailItem, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "hasStillTextInMail")
        Try

            ' Each of the six resource texts must appear somewhere in the body, compared
            ' lowercased so that letter case is ignored. Or evaluates every test, and if any text
            ' is missing the exercise restarts with message D. For example, a body that lost the
            ' signature text fails even if the other five texts are present.
            If Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_mail_body_1").ToLower) Or _
               Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_country_1").ToLower) Or _
               Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_country_2").ToLower) Or _
               Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_country_3").ToLower) Or _
               Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_mail_body_2").ToLower) Or _
               Not oMail.Body.ToLower.Contains(resources.GetStringValue("var_signature").ToLower) Then


                'Envoi un message d'erreur
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasStillTextInMail")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillTextInMail pour savoir si le texte attendu est toujours présent dans le mail", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasStillTextInMail")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasStillTextInMail_Error
            Throw duplicateEx

        Finally
            ' Clearing the ByVal parameter drops only this method's copy of the reference; the
            ' caller's variable is not changed.
            oMail = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Permet de savoir si il y a toujours des pièces jointes 
    ''' </summary>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function hasStillAttachments(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        Dim bResult As Boolean = False
        Dim oFolderJalralor As OutlookInterop.MAPIFolder = Nothing
        Dim oItem As Object

        TraceHelp.DebutTrace("PreTest", "hasStillAttachments")
        Try

            ' Les tache sont déplacée immédiatement 
            oFolderJalralor = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, resources)

            ' Tous les mail de réceptions sont déplacés immédiatement voir pour tagger ces derniers comme non important
            If oFolderJalralor IsNot Nothing Then
                ' Scans the exercise folder and skips items that are not mail. The scan stops at
                ' the first mail that has at least one attachment. If the folder could not be
                ' found, bResult stays False and the check fails.
                For Each oItem In oFolderJalralor.Items
                    If TypeOf oItem Is OutlookInterop.MailItem Then
                        ' DirectCast cannot fail here, because the TypeOf test above has already
                        ' confirmed the type.
                        If DirectCast(oItem, OutlookInterop.MailItem).Attachments.Count > 0 Then
                            bResult = True
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Fails when no mail in the folder has an attachment left, or when the folder itself
            ' is missing.
            If Not bResult Then
                'Envoi un message d'erreur
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasStillAttachments")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillAttachments pour savoir si un mail contient toujours une pièce jointe", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasStillAttachments")

            ' The wrapped exception carries the code set here in enuExceptionNumber for callers
            ' that switch on ErrorNumber.
            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasStillTextInMail_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si la vue est toujours active
    ''' </summary>
    ''' <param name="sNameView">non de la vue</param>
    ''' <param name="oFolder">le dossier qui ne contient plus la vue jalralor</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un éta composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function isCurrentViewActive(ByVal sNameView As String, ByVal oFolder As OutlookInterop.MAPIFolder, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "isCurrentViewActive")
        Try

            ' A folder with no current view fails before its name is read, so the name comparison
            ' below never runs against Nothing.
            If oFolder.CurrentView Is Nothing Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If

            ' on prend pas en compte l'affichage entre vue deja existante 
            If oFolder.CurrentView.Name <> sNameView Then
                ' Any current view name other than sNameView restarts the exercise. For example,
                ' if the expected view is "Exercise" and the folder now shows "Compact", this
                ' branch is taken.
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isCurrentViewActive")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCurrentViewActive pour savoir si l'affichage actuel a été modifié", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isCurrentViewActive")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isCurrentViewActive_Error
            Throw duplicateEx

        End Try
    End Function

    ''' <summary>
    ''' Permet de savoir si la catégorie existe toujours pour un contact
    ''' </summary>
    ''' <param name="sCategoryName">nom de la catégorie</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un éta composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function hasStillCategory(ByVal sCategoryName As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "hasStillCategory")
        Try

            ' Looks the name up in the MAPI session's category list, not in any one contact's
            ' Categories field. The check passes as long as the category is still defined,
            ' whichever items use it.
            If ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(sCategoryName) Is Nothing Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)

            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasStillCategory")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillCategory pour savoir si la catégorie existe toujours pour un contact", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasStillCategory")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasStillCategory_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si le rdv est toujours présent avec la bonne date  
    ''' </summary>
    ''' <param name="sTagAppointment">Tag de rendez vous</param>
    ''' <param name="dDate">Tableau de date par défaut contenant date de début et  date de fin</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un états composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function hasStillAppointment(ByVal sTagAppointment As String, ByVal dDate() As Date, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        Dim objSearch As Object = Nothing
        Dim oFolderCalendar As OutlookInterop.MAPIFolder = Nothing

        TraceHelp.DebutTrace("PreTest", "hasStillAppointment")
        Try

            ' The appointment is searched for only in the default calendar of the MAPI session.
            oFolderCalendar = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar)
            ' A Nothing result means no calendar item carries the tag, and the next block restarts
            ' the exercise.
            objSearch = pioJalralorManager.getObjectTaggedFromFolder(sTagAppointment, oFolderCalendar)

            If objSearch Is Nothing Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If

            ' The tagged item is cast to AppointmentItem; an item of another type throws
            ' InvalidCastException, which is wrapped as PreTest_hasStillAppointment_Error. Start
            ' must equal dDate(0) and End must equal dDate(1) exactly, so an appointment moved by
            ' even one minute fails. dDate needs at least two elements.
            If Not (Date.Compare(DirectCast(objSearch, OutlookInterop.AppointmentItem).Start, dDate(0))) = 0 Or _
               Not (Date.Compare(DirectCast(objSearch, OutlookInterop.AppointmentItem).End, dDate(1))) = 0 Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)

            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasStillAppointment")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillAppointment pour savoir si un RdV est toujours présent", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasStillAppointment")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasStillAppointment_Error
            Throw duplicateEx

        Finally
            ' Releases both COM references on every exit path, including the early returns.
            objSearch = Nothing
            oFolderCalendar = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Permet de savoir si il y a plusieurs mails ouverts avec calendrier
    ''' </summary>
    ''' <param name="oList">liste de mail ouvert</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un états composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function hasMultipleCalendarMailsOpened(ByVal oList As List(Of OutlookInterop.Attachment), ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "hasMultipleCalendarMailsOpened")
        Try

            ' Zero or one entry passes; two or more restart the exercise. A Nothing list throws
            ' here and is wrapped as PreTest_hasMultipleCalendarMailsOpened_Error.
            If oList.Count > 1 Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasMultipleCalendarMailsOpened")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasMultipleCalendarMailsOpened pour savoir si plusieurs mails avec un calendrier en pièce jointe sont ouverts", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasMultipleCalendarMailsOpened")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasMultipleCalendarMailsOpened_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si la signature créée est correcte
    ''' </summary>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function isValidSignature(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        Dim sPathSignature As String = ""
        Dim sPathSignatureFolder As String = ""

        TraceHelp.DebutTrace("PreTest", "isValidSignature")
        Try

            ' Builds the user's roaming application-data path with "Microsoft\Signatures"
            ' appended, the directory where the signature files are looked for.
            sPathSignature = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Signatures")
            ' The folder name joins two resource values with an underscore. For example,
            ' "var_signaturename" = "Sig" and "var_directoryinfo" = "files" give the folder
            ' "Sig_files".
            sPathSignatureFolder = System.IO.Path.Combine(sPathSignature, resources.GetStringValue("var_signaturename") + "_" + resources.GetStringValue("var_directoryinfo"))

            ' The text file is required only when that folder exists. If the folder is absent the
            ' check returns Ok without looking for any file.
            If System.IO.Directory.Exists(sPathSignatureFolder) Then
                ' The ".txt" file is looked for next to the folder, in the Signatures directory,
                ' not inside it. With the example above, Sig_files existing without Sig.txt
                ' restarts the exercise.
                If Not System.IO.File.Exists(System.IO.Path.Combine(sPathSignature, resources.GetStringValue("var_signaturename") + ".txt")) Then
                    With oMsg
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
                End If
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isValidSignature")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isValidSignature pour savoir si la signature créée est correcte", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isValidSignature")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isValidSignature_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si l'objet contact est correct
    ''' </summary>
    ''' <param name="oContact">contact à testé</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>true or false</returns>
    ''' <remarks></remarks>
    Friend Shared Function isCorrectContact(ByVal oContact As OutlookInterop.ContactItem, ByVal resources As Client.Plugin.Base.V1.ResourceManager, Optional ByVal bCheckCategory As Boolean = False) As Boolean

        'Voir pour tagguer tous les contrôles
        Dim sPropertyName As String = ""
        Dim sCategoryName As String = ""

        TraceHelp.DebutTrace("PreTest", "isCorrectContact")
        Try

            ' As in isCorrectMail, the first user property's name is the prefix for all the
            ' expected-value keys, so the contact must carry at least one user property.
            sPropertyName = oContact.UserProperties.Item(1).Name

            ' The fields are compared in order, and the first mismatch returns False without
            ' checking the rest.
            If oContact.Title <> resources.GetStringValue(sPropertyName & "_property_title") Then
                Return False
            End If

            If oContact.LastName <> resources.GetStringValue(sPropertyName & "_property_lastname") Then
                Return False
            End If

            If oContact.FirstName <> resources.GetStringValue(sPropertyName & "_property_firstname") Then
                Return False
            End If

            ' The expected e-mail is the lowercased first letter of the first name, then the
            ' lowercased last name, then a fixed domain. For example, first name "Zoe" and last
            ' name "Abel" give "zabel" before the domain. An empty first name makes Substring
            ' throw, which is wrapped below.
            If oContact.Email1Address <> resources.GetStringValue(sPropertyName & "_property_firstname").Substring(0, 1).ToLower + resources.GetStringValue(sPropertyName & "_property_lastname").ToLower + "@company.example" Then
                Return False
            End If

            If oContact.CompanyName <> resources.GetStringValue(sPropertyName & "_property_companyname") Then
                Return False
            End If

            If oContact.BusinessAddressPostalCode <> resources.GetStringValue(sPropertyName & "_property_zipcode") Then
                Return False
            End If

            If oContact.BusinessTelephoneNumber <> resources.GetStringValue(sPropertyName & "_property_phonenumber") Then
                Return False
            End If

            If oContact.BusinessAddressCity <> resources.GetStringValue(sPropertyName & "_property_city") Then
                Return False
            End If

            If oContact.BusinessAddressStreet <> resources.GetStringValue(sPropertyName & "_property_address") Then
                Return False
            End If

            If bCheckCategory Then

                ' The category name takes two lookups, like the attachment name in isCorrectMail:
                ' the "_property_category" value is itself the key of the category text.
                sCategoryName = resources.GetStringValue(resources.GetStringValue(sPropertyName & "_property_category"))

                ' Vérification de la catégorie associée au contact        
                If oContact.Categories <> sCategoryName Then
                    Return False
                End If
            End If
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isCorrectContact")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectMail pour la vérification d'un mail correct dans le dossier JALRALOR exercice", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isCorrectContact")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isCorrectMail_Error
            Throw duplicateEx

        End Try

        ' Reached only when every field, and the category when requested, matched.
        TraceHelp.FinTrace("PreTest", "isCorrectContact")
        Return True

    End Function


    ''' <summary>
    ''' Permet de savoir si les cases à cocher sont intactes
    ''' </summary>
    ''' <param name="oMail">mail à testé</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function isCheckBoxOk(ByVal oMail As OutlookInterop.MailItem, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        Dim sPropertyName As String = ""
        Dim sCategoryName As String = ""
        Dim bResult As Boolean = False

        TraceHelp.DebutTrace("PreTest", "isCheckBoxOk")
        Try

            ' The result rests entirely on pageCorrect's Boolean; False restarts the exercise with
            ' message D.
            If Not pageCorrect(oMail) Then
                ' Permet d'informer l'utilisateur 
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isCheckBoxOk")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCheckBoxOk pour savoir si le mail avec les cases à cocher est correct", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isCheckBoxOk")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isCheckBoxOk_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si le contact est toujours présent dans le rendez-vous
    ''' </summary>
    ''' <param name="oAppointment">rendez-vous à testé contient généralement</param>
    ''' <param name="sContactName">nom du contact présent dans le rendez-vous barre décisions</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function hasStillContactInAppointment(ByVal oAppointment As OutlookInterop.AppointmentItem, ByVal sContactName As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent
        Dim bResult As Boolean = False

        TraceHelp.DebutTrace("PreTest", "hasStillContactInAppointment")
        Try

            ' Recipients are read by 1-based index, and the loop stops at the first recipient
            ' whose Name equals sContactName. An appointment with no recipients never enters the
            ' loop and fails.
            For cpt As Integer = 1 To oAppointment.Recipients.Count
                ' Attention  name et nom du carnet d'adresse
                If oAppointment.Recipients.Item(cpt).Name = sContactName Then
                    bResult = True
                    Exit For
                End If
            Next

            If Not bResult Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasStillContactInAppointment")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillContactInAppointment pour savoir si le contact existe toujours dans le rendez-vous", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasStillContactInAppointment")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_hasStillContactInAppointment_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si la fenete active est la même que lors du pret-test
    ''' </summary>
    ''' <param name="hwnd">Identifiant de la fenètre principale</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function isActiveWindow(ByVal hwnd As IntPtr, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "isActiveWindow")
        Try

            ' The handle passed in was taken by the caller earlier. If the process's main window
            ' handle is now different, message AP asks the user to act and the test waits instead
            ' of restarting.
            If ApplicationManager.getProcess.MainWindowHandle <> hwnd Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_AP")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsg)
            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "isActiveWindow")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderActive pour la vérification du dossier JALRALOR exercice comme dossier par défaut", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "isActiveWindow")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isActiveWindow_Error
            Throw duplicateEx

        End Try
    End Function


    ''' <summary>
    ''' Permet de savoir si une règle est toujours présente pas de controle de contenu
    ''' </summary>
    ''' <param name="oRule">la règle à testée</param>
    ''' <param name="resources">object contenant la classe de resources</param>
    ''' <returns>un état composé</returns>
    ''' <remarks></remarks>
    Friend Shared Function hasRule(ByVal oRule As OutlookInterop.Rule, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsg As New MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "hasRule")
        Try

            ' Only the rule's presence is checked; its conditions and actions are not compared.
            If oRule Is Nothing Then
                With oMsg
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)

            End If
            Trace.TraceInformation("Retour : OK")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace("PreTest", "hasRule")
            Throw

        Catch ex As Exception
            Dim duplicateEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasRule pour la vérification de la présence de la règle", ex)
            Trace.TraceError("Error : " + duplicateEx.ToString())
            TraceHelp.FinTrace("PreTest", "hasRule")

            duplicateEx.ErrorNumber = enuExceptionNumber.PreTest_isActiveWindow_Error
            ' Wrapped failures of this check carry the code set on this line.
            Throw duplicateEx

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Codes assigned to ErrorNumber when a check wraps an unexpected exception, so callers can
    ''' tell which check failed. All twenty values are distinct.
    ''' </summary>
    Friend Enum enuExceptionNumber
        PreTest_CommonTasks_Error = 2224465
        PreTest_hasExplorer_Error = 2224466
        PreTest_isJalralorFolderActive_Error = 2224467
        PreTest_JalralorFolderExists_Error = 2224468
        PreTest_isNumberJalralorFolderItemsCorrect_Error = 2224469
        PreTest_hasCorrectItemInJalralorFolder_Error = 2224470
        PreTest_isCorrectMail_Error = 2224471
        PreTest_hasAllCorrectItemsInJalralorFolder_Error = 2224472
        PreTest_hasCorrectExplorer_Error = 2224473
        PreTest_isObjectOpened_Error = 2224474
        PreTest_hasStillTextInMail_Error = 2224475
        PreTest_isCurrentViewActive_Error = 2224476
        PreTest_hasStillCategory_Error = 2224477
        PreTest_hasCorrectItemInFolder_Error = 2224478
        PreTest_isCheckBoxOk_Error = 2224479
        PreTest_hasStillContactInAppointment_Error = 2224480
        PreTest_isActiveWindow_Error = 2224481
        PreTest_isValidSignature_Error = 2224580
        PreTest_hasStillAppointment_Error = 2224581
        PreTest_hasMultipleCalendarMailsOpened_Error = 2224582
    End Enum

End Class
End Namespace
