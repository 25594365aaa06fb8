Option Strict Off

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports Microsoft.Office.Interop.Outlook

Friend Class AU7x5111
    Inherits AssignedUnitModel


#Region "Constantes"
    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number, so a logged error number
    ''' identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5111_PreInit_Error = 2224207
        AU7x5111_Init_Error = 2224208
        AU7x5111_InitComplete_Error = 2224209
        AU7x5111_PreTest_Error = 2224210
        AU7x5111_Test_Error = 2224211
        AU7x5111_TestComplete_Error = 2224212
        AU7x5111_isCorrectMailsSelected_Error = 2224214
    End Enum

#End Region

#Region "Variables privées"
    'objets manipulés
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gets Paths
    ''' </summary>
    ''' <value>Paths As Paths</value>
    ''' <returns>The actual value of Paths As Paths</returns>
    Protected Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Fonctions du composant"
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Vérifier que l'application est correcte
            Dim state As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Only a ReadyState of 1 lets the checks continue. Any other state is returned
            ' unchanged, and the steps after it are skipped.
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'Vérifier que la boite de dialogue est fermée
            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'Rechercher la boite de dialogue existante pour la fermer
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            'vérifier qu'au moins 1 imprimante est définie
            state = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'Verifier les taches communes
            state = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'Sauvegarder le profil utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            'gere l'affichage de l'explorer
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Me.Resources)

            My.Component.PreInit.FinalTasks(Me.Resources)
        Catch exec As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as it is,
            ' keeping its own error number. Any other exception is wrapped with this phase's
            ' number from enuExceptionNumber. The other phases follow the same pattern.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim exec As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exec.ErrorNumber = enuExceptionNumber.AU7x5111_PreInit_Error
            Trace.TraceError("Error : " & exec.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exec
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")


        'renvoyer true pour indiquer qu'il ne s'est rien passé d'anormal
        Return MyBase.PreInit

    End Function


    ''' <summary>
    ''' Copies the configured source file into the personal folder, creates the Jalralor folder
    ''' under the Inbox, fills it with the prepared items, and shows it.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            'copier le répertoire label source vers le répertoire perso
            Dim destinfos As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            destinfos.SourceFolder = Me.Paths.SourceFilePath
            destinfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            'en fait il y a plusieurs fichiers à copier
            Dim pioFileInfos As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only the pair File_SourceName_1 / File_DestinationName_1 is added to the copy
            ' list.
            destinfos.FileInfosList.Add(pioFileInfos)


            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(destinfos)

            'créer les dossiers jalralor
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)

            'récupérer l'instance du dossier Jalralor
            Dim pioFolder As MAPIFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)
            'copier les elements Outlook préparés.
            pioJalralorManager.createJalralorItems(pioFolder, Me.Resources, Me.Paths)

            ' InitComplete acts on ActiveExplorer().CurrentFolder, so the practice folder is
            ' displayed here before that phase runs.
            pioCommon.displayFolder(pioFolder)
            'fonction de post-condition

            My.Component.Init.FinalTasks(Me.Resources)


        Catch exec As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exec As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exec.ErrorNumber = enuExceptionNumber.AU7x5111_Init_Error
            Trace.TraceError("Error : " & exec.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exec
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        'renvoyer true pour indiquer qu'il ne s'est rien passé d'anormal
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Copies the current view under the name "JALRALOR" for this folder and everyone, and
    ''' applies it. It then runs command bar control 7623, or 7626 if that fails, puts back the
    ''' learner's view by its saved name, and empties the folder.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim blnOK As Boolean
        Dim PiopctlControl As Microsoft.Office.Core.CommandBarControl = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            'Imposer une vue pour l'exercice
            'recupérer la vue actuelle
            Dim strSourceView As String = My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView.Name


            'creer la vue
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView.Copy("JALRALOR", _
            OlViewSaveOption.olViewSaveOptionThisFolderEveryone)
            ' The view is looked up by the name just given to the copy.
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views.Item("JALRALOR").Apply()

            ' FindControl gives Nothing when no control has this Id. In that case neither
            ' command runs and no error is raised.
            PiopctlControl = My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.FindControl(Id:=7623)
            If Not PiopctlControl Is Nothing Then
                'execute command
                blnOK = pioCommon.executeControl(PiopctlControl)
                ' The second control is tried only when executeControl reports failure on the
                ' first. Its own outcome is not checked.
                If Not blnOK Then
                    'essayer un autre item
                    PiopctlControl = My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.FindControl(Id:=7626)
                    If Not PiopctlControl Is Nothing Then pioCommon.executeControl(PiopctlControl)
                End If
            End If
            'restaurer la vue
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views.Item(strSourceView).Apply()
            'vider le dossier
            pioCommon.emptyTheFolder(Me.Resources, Me.Paths)
        Catch exec As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exec As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exec.ErrorNumber = enuExceptionNumber.AU7x5111_InitComplete_Error
            Trace.TraceError("Error : " & exec.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exec
        Finally
            ' Drops the reference to the COM control whether the step succeeded or threw.
            PiopctlControl = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")


        'renvoyer true pour indiquer qu'il ne s'est rien passé d'anormal
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' The checks gate the test in order, and the first state that is not ready is returned to
    ''' the caller.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim jalralorFolder As MAPIFolder = Nothing
        Dim MailRef As MailItem = Nothing
        Try

            'vérifier qu'au moins 1 imprimante est définie
            Dim state As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'verifier les taches communes
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'verifier qu'il y ait des explorers d'ouvert
            state = My.Component.PreTest.hasExplorer(Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'passer sur l'application
            My.Component.ApplicationManager.Activate(False)

            'recuperer l'item de reference
            jalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)

            'verifier que le dossier est correctement cree
            state = My.Component.PreTest.JalralorFolderExists(jalralorFolder, Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'verifier que l'explorer soit visible et valide la vue
            state = My.Component.PreTest.isJalralorFolderActive(jalralorFolder, Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state

            'vérifier le nombre d'éléments du dossier
            state = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder, Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state


            ' PreTest needs an item tagged "mail-2" in the folder, the same tag that
            ' isCorrectMailsSelected looks for on the selection in Test.
            state = My.Component.PreTest.hasCorrectItemInFolder("mail-2", jalralorFolder, Me.Resources, True)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state



        Catch exec As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exec As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exec.ErrorNumber = enuExceptionNumber.AU7x5111_PreTest_Error
            Trace.TraceError("Error : " & exec.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exec
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        'renvoyer true pour indiquer qu'il ne s'est rien passé d'anormal
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Scoring is all or nothing: 100 when every check passes, 0 otherwise. The first failing
    ''' check picks the message, in order E, A, D, C. A failed attempt is reported through
    ''' result, and the ready state is OK in every case where nothing is thrown.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim hwd As IntPtr

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        'créer un objet résultat
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            'verifier que les mails ont bien du etre selectionnes
            If Not isCorrectMailsSelected() Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)
            End If


            'verifier que la boite de dialogue a ete lancee
            hwd = pioDialogBox.getHwndWindow(Me.Resources.GetStringValue("var_dialogboxnames"))
            ' A zero handle means no window matching the configured dialog names was found, so
            ' the learner is taken not to have opened the print dialog.
            If hwd.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)
            End If


            'test si on a imprimer en memo
            If Not pioDialogBox.isMemoPrintStyle(hwd, Me.Resources.GetStringValue("var_printStyle")) Then
                ' The style check and the attachment check below both read the dialog found
                ' above, so they see the settings the learner left in it.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)
            End If

            'verifier que la case des pieces jointes soit cochee
            If Not pioDialogBox.isCheckedOption(hwd, Me.Resources.GetStringValue("var_attachmentCheckBox")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch exec As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exec As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exec.ErrorNumber = enuExceptionNumber.AU7x5111_Test_Error
            Trace.TraceError("Error : " & exec.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exec
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        'renvoyer true pour indiquer qu'il ne s'est rien passé d'anormal
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

    End Function


    ''' <summary>
    ''' Common end-of-test tasks must succeed before the dialogs are closed and the learner's
    ''' settings are restored.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'fonction commune de fin de test
            Dim state As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not state.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then Return state


            ' Print dialogs are closed before the user's saved parameters are restored and the
            ' final tasks run.
            CloseBDDPrint()

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)
            My.Component.TestComplete.FinalTasks(Me.Resources)
        Catch exec As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exec As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exec.ErrorNumber = enuExceptionNumber.AU7x5111_TestComplete_Error
            Trace.TraceError("Error : " & exec.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exec
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")


        'renvoyer true pour indiquer qu'il ne s'est rien passé d'anormal
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Fonctions privées"
    ''' <summary>
    ''' close the print dialog boxes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseBDDPrint()

        'if the window has been printed by the user, search it and close it
        If Me.Resources.GetStringValue("var_dialogboxnames") <> "null" Then

            ' The value is a semicolon-separated list of dialog titles. For example "A;B"
            ' gives two passes, one for A and one for B. The literal text "null" means no
            ' list, and then nothing is closed.
            Dim dialogBoxNames As String = Me.Resources.GetStringValue("var_dialogboxnames")
            Dim arrKeyWords() As String
            arrKeyWords = dialogBoxNames.Split(CType(";", Char))
            Dim hwdDialogBox As IntPtr
            Dim i As Integer
            For i = 0 To arrKeyWords.Length - 1

                'sur la premiere recherche il y a oublie de print preview
                'recherche manuelle du titre de fenetre
                If i = 0 Then
                    ' On the first pass only, the explorer window, found by its caption and
                    ' the class rctrl_renwnd32, is shown maximized before any dialog is looked
                    ' for.
                    Dim hwndPrintThisPage As IntPtr
                    hwndPrintThisPage = pioDialogBox.findHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption(), "rctrl_renwnd32")
                    pioDialogBox.showHwndWindow(hwndPrintThisPage, Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.DialogBox.enuWindowShowStyle.ShowMaximized)
                End If

                ' "#32770" is the standard Win32 dialog window class. The search uses title
                ' and class first, then falls back to the title alone.
                hwdDialogBox = pioDialogBox.findHwndWindow(arrKeyWords(i), "#32770")

                'recherche du 32770 via son titre
                If hwdDialogBox.ToInt32 = 0 Then
                    hwdDialogBox = pioDialogBox.getHwndWindow(arrKeyWords(i))
                End If

                ' A title that matches no window is skipped silently, so a dialog already
                ' closed by the learner causes no error.
                If hwdDialogBox.ToInt32 <> 0 Then
                    pioDialogBox.closeHwnd(hwdDialogBox)
                End If

            Next
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when exactly two items are selected, both are MailItem objects, both
    ''' sit in the Jalralor folder under the Inbox, and at least one is tagged "mail-2". Any
    ''' failed check returns False rather than throwing.
    ''' </summary>
    Private Function isCorrectMailsSelected() As Boolean
        Dim mailRef As MailItem = Nothing
        Dim jalralorFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isCorrectMailsSelected")
        Try

            'recuperer l'item de reference
            jalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)
            mailRef = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-2", jalralorFolder), MailItem)

            'verifier que l'on ait bien select les deux
            If My.Component.ApplicationManager.Application.ActiveExplorer().Selection.Count <> 2 Then Return False
            If Not TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(1) Is MailItem Or Not TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(2) Is MailItem Then Return False
            If Not TypeOf CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(1), MailItem).Parent Is MAPIFolder Or Not TypeOf CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(2), MailItem).Parent Is MAPIFolder Then Return False

            ' Folder paths are compared after ToLower, so a difference in case alone still
            ' counts as the same folder.
            If CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(1), MailItem).Parent, MAPIFolder).FolderPath.ToLower <> jalralorFolder.FolderPath.ToLower Or CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(2), MailItem).Parent, MAPIFolder).FolderPath.ToLower <> jalralorFolder.FolderPath.ToLower Then Return False
            ' Only a selection where neither mail carries the "mail-2" user property fails
            ' here, so one tagged mail among the two is enough.
            If CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(1), MailItem).UserProperties.Item("mail-2") Is Nothing And CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(2), MailItem).UserProperties.Item("mail-2") Is Nothing Then Return False


        Catch exec As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectMailsSelected")
            Throw
        Catch ex As Exception
            Dim exec As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectMailsSelected de la classe : " & Me.GetType().ToString(), ex)
            exec.ErrorNumber = enuExceptionNumber.AU7x5111_isCorrectMailsSelected_Error
            Trace.TraceError("Error : " & exec.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectMailsSelected")
            Throw exec
        Finally
            ' Finally also runs on every early Return False above, so both references are
            ' always cleared.
            mailRef = Nothing
            jalralorFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectMailsSelected")
        Return True
    End Function

#End Region

End Class
