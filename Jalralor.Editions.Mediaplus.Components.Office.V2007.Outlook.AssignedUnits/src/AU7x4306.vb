' Runs one Outlook exercise through a fixed call order: PreInit, Init, InitComplete, PreTest,
' Test, TestComplete. The setup steps check the environment, save the user's settings, create a
' Jalralor contacts folder, and create a high-importance task that carries the "JALRALOR" user
' property. InitComplete then records a start time in dDateInit. Test scores the user's work by
' collecting the journal items created after that time and looking for one that matches the task.
' TestComplete restores the user's settings and deletes the new journal items and the tagged task.
' Every phase logs through Trace and reports unexpected errors with its own error number.
Imports Jalralor.Editions.Common

Friend Class AU7x4306
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Each phase's catch block stamps one of these codes on the WindowsApplicationException it
    ''' wraps, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x4306_PreInit_Error = 2044000
        AU7x4306_Init_Error = 2044001
        AU7x4306_InitComplete_Error = 2044002
        AU7x4306_PreTest_Error = 2044003
        AU7x4306_Test_Error = 2044004
        AU7x4306_TestComplete_Error = 2044005
        AU7x4306_getListOfNewJournalItem_Error = 2044006
    End Enum

    ''' <summary>
    ''' PreInit saves the user's Outlook settings into this instance and TestComplete restores them
    ''' from it, so the same object must live for the whole run.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Holds the journal items counted as new. Test and TestComplete each rebuild it through
    ''' getListOfNewJournalItem rather than reuse an earlier result.
    ''' </summary>
    Private oListJournalItem As New List(Of Microsoft.Office.Interop.Outlook.JournalItem)
    ''' <summary>
    ''' Comparison target for equalItem. Callers must assign it before each List.Exists call,
    ''' because the predicate reads this field and not its argument.
    ''' </summary>
    Private oCurrentJournalItem As Microsoft.Office.Interop.Outlook.JournalItem = Nothing
    ''' <summary>
    ''' Set at the very end of InitComplete. Only journal items whose CreationTime is strictly later
    ''' than this count as the user's work. If InitComplete has not run, it keeps the Date default,
    ''' and every journal item passes the check.
    ''' </summary>
    Private dDateInit As Date

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the base class's pioPaths as the component-specific Paths type. The getter is a
    ''' CType cast, so a pioPaths of another type throws here.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the readiness checks in order. The first one that does not report Ok is returned at
    ''' once, and the later steps and MyBase.PreInit are skipped. The Finally block still closes the
    ''' trace indentation.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Code à exécuter obligatoirement avant LOAD
        'Vérification : 
        'Présence de l'application
        'Lancement de pré-requis spécifiques
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".PreInit")
        Trace.Indent()

        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérification de l'activation du module
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Stops before any dialog or settings work if the application check fails. In that
            ' case nothing has been saved for TestComplete to restore.
            If Not oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Vérification de la fermeture correcte des dialogBox lors de la précédente exécution
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Lancement d'une boite de recherche ciblé sur les objets de l'UA
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            'Tâches communes
            '***************************************************************************************
            oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The user's settings are saved only after the common tasks succeed, so an early
            ' return here leaves them untouched.
            If Not oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState
            '***************************************************************************************

            'Sauvegarde des parametres utilisateurs
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'Afficher espace dossier
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            'Tâches finales
            My.Component.PreInit.FinalTasks(Resources)

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            ' Exceptions already wrapped by lower layers pass through unchanged, which keeps their
            ' original error number.
            Throw

        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException

            ' Any other exception is wrapped with the PreInit number and traced before it is
            ' thrown. The original exception becomes the inner exception.
            oException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x4306_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oException.ToString()))
            Throw oException

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".PreInit")
        End Try

        ' Reached only when every check returned Ok and no exception was thrown.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the Outlook data the exercise relies on. It creates a Jalralor folder under
    ''' Contacts, fills it with items, and then shows the Tasks folder so the user starts there.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Code à exécuter obligatoirement avant LOAD
        Dim oTempFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine(String.Concat("DEBUT function ", Me.GetType.ToString(), ".Init"))
        Trace.Indent()

        Dim oSource As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oDestination As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try
            oSource = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oSource.SourceFolder = Paths.SourceFilePath
            oSource.DestinationFolder = Paths(Resources)

            '****************************************************************************************
            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)
            ' The folder is fetched right after it is created, so createJalralorItems always
            ' receives the folder just prepared.
            oTempFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)
            pioJalralorManager.createJalralorItems(oTempFolder, Resources, Paths)
            ' Makes the new contacts folder appear in Outlook's address book.
            oTempFolder.ShowAsOutlookAB = True
            ' Switches the explorer to the default Tasks folder. InitComplete later applies a view
            ' to that folder.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks))

            'Tâches finales
            My.Component.Init.FinalTasks(Resources)

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException

            oException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x4306_Init_Error
            Trace.TraceError(String.Concat("Error : ", oException.ToString()))
            Throw oException
        Finally
            Trace.Unindent()
            Trace.WriteLine(String.Concat("FIN function ", Me.GetType.ToString(), ".Init"))
            oSource = Nothing
            oFileInfos = Nothing
            oDestination = Nothing
        End Try

        ' Reached only after the folder setup and the final tasks complete without an exception.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Creates the tagged task the user must work from and sets the Tasks folder view. It then
    ''' stamps dDateInit, so journal items made during setup are not counted later.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTempFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim oTasks As Microsoft.Office.Interop.Outlook.TaskItem = Nothing
        Dim oView As Microsoft.Office.Interop.Outlook.View = Nothing
        oTempFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".InitComplete")
        Trace.Indent()

        Try
            ' The inner Try wraps errors with the InitComplete number. The outer Try only
            ' guarantees that the trace indentation is closed.
            Try
                'Création de la tâche
                oTasks = My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)
                oTasks.Subject = Resources.GetStringValue("subject_task")
                oTasks.StartDate = Today
                ' The task is due two days after its start; for example, a start of today gives a
                ' due date of today plus two days.
                oTasks.DueDate = Today.AddDays(2)
                oTasks.Importance = Microsoft.Office.Interop.Outlook.OlImportance.olImportanceHigh
                ' The property is added with no value. Test and TestComplete find the task by
                ' the property name "JALRALOR", so the three strings must stay identical.
                oTasks.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
                ' Saving stores the task in the Tasks folder. Test and TestComplete find it later
                ' through getObjectTaggedFromFolder with the "JALRALOR" name.
                oTasks.Save()

                'Affichage par categories
                oView = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks).Views.Item(Resources.GetStringValue("category_viewname"))
                My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView = oView
                ' The view named by the "category_viewname" resource is applied through a
                ' TableView cast. If that view is not a table view, the cast throws and is
                ' reported as an InitComplete error.
                CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView, Microsoft.Office.Interop.Outlook.TableView).Apply()

                'Affichage dossier Jalralor
                oTempFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)

                'Revenir à affichage défaut
                My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))
                ' Selects the Inbox and then the Tasks folder, so the explorer ends on Tasks with
                ' the view applied above.
                My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks))

                ' Stamped last, after the task and the view exist. Anything created before this
                ' moment is excluded from scoring.
                dDateInit = Now

            Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim oException As Common.Exceptions.WindowsApplicationException

                oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                oException.ErrorNumber = enuExceptionNumber.AU7x4306_InitComplete_Error
                Trace.TraceError("Error : " & oException.ToString())
                Throw oException
            End Try

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks the common pre-test conditions and that an Outlook explorer exists, then brings
    ''' Outlook to the front. A check that is not Ok is returned before activation.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".PreTest")
        Trace.Indent()

        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '********************************************************************************************
            'Tâches communes PréTest
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            oReadyState = My.Component.PreTest.hasExplorer(Resources)
            ' Without an explorer there is no window to activate, so the check result is returned
            ' as it is.
            If Not oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState
            '********************************************************************************************

            'Activer l'application
            My.Component.ApplicationManager.Activate()

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException

            oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x4306_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString())
            Throw oException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".PreTest")
        End Try

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the user's work: 0 with message A, B or C at the first missing piece, or 100 when all
    ''' are present. Each scored outcome returns an Ok ReadyState, so a failed exercise shows only
    ''' in result.Score and is not treated as an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Le test doit s'assurer de la réalisation de la partie procédure souhaitée
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".Test")
        Trace.Indent()
        ' result is ByRef and is replaced here, so the caller never keeps a score from an earlier
        ' run.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Dim oCurrentJournalItem As Microsoft.Office.Interop.Outlook.JournalItem = Nothing
        Dim oTempFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oTasks As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Try
            ' Rebuilds the shared list of journal items created after dDateInit.
            oListJournalItem = getListOfNewJournalItem()
            ' With no new journal item at all, the score is 0 with message A.
            If oListJournalItem.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' If any new item's inspector is open, the first one found is brought forward. This
            ' happens even when that item does not match.
            oCurrentJournalItem = oListJournalItem.Find(AddressOf Me.inspectorOpenened)
            If Not oCurrentJournalItem Is Nothing Then
                oCurrentJournalItem.GetInspector.Activate()
            End If

            ' Finds the first new item that has an attachment, type "Task" and the task's subject.
            ' If none matches, the score is 0 with message B.
            oCurrentJournalItem = oListJournalItem.Find(AddressOf Me.findJournalItem)
            If oCurrentJournalItem Is Nothing Then
                'Aucun élément du journal correspondant
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Brings the matching item's window forward when it is open, so the user sees the
            ' entry that was scored.
            If pioCommon.isInspectorOpened(oCurrentJournalItem.GetInspector) Then
                oCurrentJournalItem.GetInspector.Activate()
            End If

            'Vérification de la présence de la tâche taggée dans Outlook.
            oTempFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)
            ' Uses the same "JALRALOR" property name that InitComplete added to the task. If the
            ' user deleted the task, the score is 0 with message C.
            oTasks = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", oTempFolder)
            If oTasks Is Nothing Then
                'Aucune tâches définie !!!
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score is given only after all three checks pass: a new journal item exists, one
            ' matches, and the tagged task is present.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Throw

        Catch oEx As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException

            oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), oEx)
            oException.ErrorNumber = enuExceptionNumber.AU7x4306_Test_Error
            Trace.TraceError("Error : " & oException.ToString())
            Throw oException

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".Test")
        End Try

        ' Reached only on the full-score path, after the Finally block has closed the trace.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise. It restores the user's settings, discards and deletes the journal items
    ''' created after dDateInit, closes their remaining inspectors, and deletes the tagged task.
    ''' Nothing is cleaned up when the ProgID lookup returns Nothing.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oCurrentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oCurrentJournalItem As Microsoft.Office.Interop.Outlook.JournalItem = Nothing
        Dim oTempFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oTasks As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".TestComplete")
        Trace.Indent()

        Try
            ' The whole cleanup depends on this ProgID lookup returning an object. Otherwise the
            ' method goes straight to MyBase.TestComplete.
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then

                Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

                'Tâches Commune TestComplete
                oReadyState = My.Component.TestComplete.CommonTasks(Resources)
                ' A failing common check returns before the user's settings are restored or any
                ' item is deleted.
                If Not oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

                'Restaure les paramètres utilisateurs
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                '******************************************************************************************************
                'Suppression des éléments créés par l'utilisateur dans Outlook.

                'Suppression des ressources crées par l'utilisateur dans le dossier journal
                oCurrentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderJournal)

                ' Recomputed here so that items created after Test ran are also removed.
                oListJournalItem = getListOfNewJournalItem()

                ' The loop counts down from Count to 1 because deleting an item shifts the later
                ' indexes. Counting up would skip the item after each deletion.
                For iIndex As Integer = oCurrentFolder.Items.Count To 1 Step -1
                    oCurrentJournalItem = oCurrentFolder.Items(iIndex)

                    ' The current item is the local, while equalItem reads the field, so both
                    ' are set.
                    Me.oCurrentJournalItem = oCurrentJournalItem

                    ' An item matches when some listed item has the same CreationTime. For
                    ' example, an item created at setup time plus one minute matches the list
                    ' entry with that same time.
                    If oListJournalItem.Exists(AddressOf Me.equalItem) Then
                        ' The item's window is closed with olDiscard before deletion, so pending
                        ' edits in it are thrown away rather than saved.
                        If Not Me.oCurrentJournalItem.GetInspector Is Nothing Then
                            Me.oCurrentJournalItem.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                        End If
                        pioJalralorManager.deleteJalralorItem(oCurrentJournalItem, Resources)
                    End If
                Next

                'Suppression des ressources crées par l'utilisateur différemment
                For iInsp As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    ' Inspectors closed inside the loop leave the collection, so this loop also
                    ' runs downward. It catches new journal items that are open but not in the
                    ' journal folder.
                    oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInsp)
                    If TypeOf oInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.JournalItem Then
                        Me.oCurrentJournalItem = oInspector.CurrentItem
                        ' Closing with olDiscard removes unsaved new entries that were never
                        ' stored in the folder.
                        If oListJournalItem.Exists(AddressOf Me.equalItem) Then
                            oInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                        End If
                    End If

                Next
                'Suppression de la tâche dans Outlook
                oTempFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

                ' The task is deleted only if it still exists, since the user may have removed it
                ' already.
                oTasks = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", oTempFolder)
                If Not oTasks Is Nothing Then
                    pioJalralorManager.deleteJalralorItem(oTasks, Resources)
                End If

                'Tâches finales
                My.Component.TestComplete.FinalTasks(Resources)
            End If

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException

            oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x4306_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString())
            Throw oException

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".TestComplete")

        End Try

        ' Reached after the cleanup, or directly when the ProgID lookup returned Nothing.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Builds the list of journal items created after dDateInit. It takes open inspectors first, so
    ''' unsaved entries are included. It then adds saved journal-folder items not already listed.
    ''' Items are treated as the same when their CreationTime is equal.
    ''' </summary>
    Private Function getListOfNewJournalItem() As List(Of Microsoft.Office.Interop.Outlook.JournalItem)
        Dim oListJournalItem As New List(Of Microsoft.Office.Interop.Outlook.JournalItem)
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oCurrentJournalItem As Microsoft.Office.Interop.Outlook.JournalItem = Nothing
        Dim oCurrentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".getListOfNewJournalItem")
        Trace.Indent()

        Try
            'Éléments du journal ouverts dans un inspecteur et créés après l'initialisation
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                ' Only inspectors showing a JournalItem are considered; other open windows are
                ' skipped.
                If TypeOf oInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.JournalItem Then
                    oCurrentJournalItem = oInspector.CurrentItem
                    ' The comparison is strict. An item created exactly at dDateInit is excluded,
                    ' and one created a second later is kept.
                    If oCurrentJournalItem.CreationTime > dDateInit Then
                        oListJournalItem.Add(oInspector.CurrentItem)
                    End If
                End If
            Next

            oCurrentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderJournal)
            For Each oCurrentJournalItem In oCurrentFolder.Items
                ' The loop variable is the local; the field must also be set because equalItem
                ' reads the field.
                Me.oCurrentJournalItem = oCurrentJournalItem
                ' Skips folder items whose CreationTime equals one already taken from an
                ' inspector, so an item that is both open and saved appears only once.
                If oListJournalItem.Exists(AddressOf Me.equalItem) = False Then
                    If oCurrentJournalItem.CreationTime > dDateInit Then
                        oListJournalItem.Add(oCurrentJournalItem)
                    End If
                End If
            Next

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException

            oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewJournalItem de la classe : " & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x4306_getListOfNewJournalItem_Error
            Trace.TraceError("Error : " & oException.ToString())
            Throw oException
        Finally
            ' Clears the local references to the Outlook objects, whether the method succeeds or
            ' fails.
            oInspector = Nothing
            oCurrentJournalItem = Nothing
            oCurrentFolder = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".getListOfNewJournalItem")
        End Try

        ' The list may be empty. Test turns an empty list into a score of 0 with message A.
        Return oListJournalItem
    End Function

    ''' <summary>
    ''' Predicate for List.Find. It returns True when the item's inspector is reported as open by
    ''' pioCommon.isInspectorOpened.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As Microsoft.Office.Interop.Outlook.JournalItem) As Boolean
        'Vérifie si l'inspecteur corresponand à l'objet passé en paramétres est ouvert
        If pioCommon.isInspectorOpened(item.GetInspector) = True Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Exists that compares creation times with the oCurrentJournalItem field,
    ''' not object identity. Two different items created at the same instant count as equal. The
    ''' field must be assigned before each call.
    ''' </summary>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.JournalItem) As Boolean
        'Vérifier les dates de creations. Si identiques, l'élément est déjà présent
        'dans la liste
        If item.CreationTime = oCurrentJournalItem.CreationTime Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Find that picks the journal entry the exercise asks for. The entry needs
    ''' at least one attachment, a Type exactly equal to "Task", and a Subject equal to the
    ''' "subject_task" resource, which is the same text InitComplete gave the task. Each check
    ''' returns False as soon as it fails.
    ''' </summary>
    Private Function findJournalItem(ByVal item As Microsoft.Office.Interop.Outlook.JournalItem) As Boolean
        'Rechercher que les éléments du journal répondant aux critères sont bien présents, afin de les différencier
        'des autres élements non pris en compte dans la formation
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        'Avec pièce jointe
        If item.Attachments.Count = 0 Then Return False

        'Vérifie que le type de l'objet Outlook soit bien "Task" pour ce module
        If item.Type <> "Task" Then Return False

        'Vérifie que l'objet porte bien le sujet de la tâche
        If item.Subject <> Resources.GetStringValue("subject_task") Then Return False

        ' Reached only when all three conditions hold.
        Return True
    End Function

End Class
