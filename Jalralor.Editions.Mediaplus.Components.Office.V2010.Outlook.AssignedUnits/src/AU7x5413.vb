' Runs an Outlook exercise through the assigned-unit phases, in order. PreInit checks the
' application and its dialogs and saves the user's settings. Init builds the JALRALOR folder and
' its items. InitComplete creates a tagged task, applies a task view and stamps dDateInit. Test
' scores the journal entries the learner made, and TestComplete restores the settings and deletes
' what was created. Test and TestComplete rely on dDateInit, because getListOfNewJournalItem keeps
' only journal items created after it. The equalItem predicate reads the field
' oCurrentJournalItem, so callers set that field before each Exists call.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU7x5413
    Inherits AssignedUnitModel

    'Lecture des parametres utilisateurs
    Private pioUserParameters As New Tools.UserParameters

    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Journal items judged new. Test rebuilds this list from getListOfNewJournalItem, and
    ''' TestComplete rebuilds it again before cleaning up.
    ''' </summary>
    Private oListJournalItem As New List(Of Microsoft.Office.Interop.Outlook.JournalItem)
    ''' <summary>
    ''' Right-hand side for equalItem. A Predicate(Of T) receives only the candidate item, so the
    ''' value it is compared with travels through this field, set just before each Exists call.
    ''' </summary>
    Private oCurrentJournalItem As Microsoft.Office.Interop.Outlook.JournalItem = Nothing
    ''' <summary>
    ''' Cutoff set at the end of InitComplete. Until then it holds Date's default value, so every
    ''' journal item would count as new.
    ''' </summary>
    Private dDateInit As Date

    ''' <summary>
    ''' One error number per phase plus one for the helper. Each catch block sets the number on the
    ''' wrapping exception so a logged failure names the phase it came from.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5413_PreInit_Error = 2224518
        AU7x5413_Init_Error = 2224519
        AU7x5413_InitComplete_Error = 2224520
        AU7x5413_PreTest_Error = 2224521
        AU7x5413_Test_Error = 2224522
        AU7x5413_TestComplete_Error = 2224523
        AU7x5413_getListOfNewJournalItem_Error = 2224524
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Casts the base class's pioPaths to Component.Paths. If pioPaths held another type, CType
    ''' would throw InvalidCastException, which Init's general catch wraps under
    ''' AU7x5413_Init_Error.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "Overrides standard methods"

    ''' <summary>
    ''' Each check returns a ReadyState. The first one that is not Ok is returned at once, which
    ''' skips the later steps, including the settings save and the explorer display.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '------------------------------------------------
            'vérifie si l'application est correct
            '------------------------------------------------
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' This stops here when the target application is not valid, before any dialog
            ' inspection happens.
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return oReadyState
            End If

            '-------------------------------------------------
            'vérifie si toutes les boites de dialogue sont fermées
            '-------------------------------------------------
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' This stops here when a dialog box is still open. The later steps then never run
            ' against a busy window.
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return oReadyState
            End If

            '-------------------------------------------------
            'recherche de la boite de dialogue 'Opition de recherche rapide' 
            '-------------------------------------------------
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'Tâches communes 
            oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The CommonTasks result is checked before SaveParamUser. A failed run therefore
            ' returns before the user's settings are saved.
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return oReadyState
            End If

            '-----------------------------------------------------
            'sauvergarde des paramétres utilisateurs 
            '-----------------------------------------------------
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            '-----------------------------------------------
            ' afficher l'explorer
            '-----------------------------------------------
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)

            'Tâches finales
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException from a helper already carries its own number. The
            ' trace is closed and Throw rethrows it unchanged, keeping its stack trace.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped, with the original kept as the inner exception, so
            ' callers only ever see WindowsApplicationException from this phase.
            Dim windowsEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU7x5413_PreInit_Error
            Trace.TraceError("Error : " & windowsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw windowsEx
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok. The final ReadyState comes from the base
        ' class.
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Creates the JALRALOR folder under Deleted Items, fills it from the source paths, exposes it
    ''' as an address book and then displays the Contacts folder.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oDefaultFileFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            ' Récupération des chemins d'accès
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos

            ' The source comes straight from Paths. The destination is resolved through Resources
            ' by FullPersonalPath.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            'recherche du dossier JALRALOR
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderDeletedItems, Resources)

            'on obtient la référence sur le dossier
            oDefaultFileFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderDeletedItems, Resources)

            'Initialisation des objets dans le dossier jalralor
            pioJalralorManager.createJalralorItems(oDefaultFileFolder, Resources, CType(Me.Paths, Component.Paths))

            ' Important pour le test
            oDefaultFileFolder.ShowAsOutlookAB = True

            ' Activation du dossier par defaut JALRALOR
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts))

            'Tâches finales
            My.Component.Init.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Same rethrow rule as PreInit: the exception is already typed, so only the trace is
            ' closed.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim windowsEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU7x5413_Init_Error
            Trace.TraceError("Error : " & windowsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw windowsEx
        Finally
            ' Runs on success and on both failure paths, dropping the local folder reference.
            oDefaultFileFolder = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function
    ''' <summary>
    ''' Prepares the state the exercise works on: a high-importance task tagged with a JALRALOR user
    ''' property, the Tasks view named by the resources, and the dDateInit cutoff.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oJournalFolder As Microsoft.Office.Interop.Outlook.MAPIFolder

        Dim oTaskItem As Microsoft.Office.Interop.Outlook.TaskItem = Nothing
        Dim oView As Microsoft.Office.Interop.Outlook.View = Nothing

        oJournalFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' CreateItem returns an Object, so the result is cast to TaskItem before its
            ' properties are set.
            oTaskItem = CType(My.Component.ApplicationManager.Application.CreateItem(OlItemType.olTaskItem), Microsoft.Office.Interop.Outlook.TaskItem)

            ' The subject comes from resource key subject_task. findJournalItem later compares a
            ' journal entry's subject against that same key, which ties the learner's entry to
            ' this task.
            oTaskItem.Subject = Resources.GetStringValue("subject_task")
            oTaskItem.StartDate = Today
            ' The due date falls two days after the start date. For example, a start on Monday
            ' gives a due date on Wednesday.
            oTaskItem.DueDate = Today.AddDays(2)
            oTaskItem.Importance = OlImportance.olImportanceHigh
            oTaskItem.UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
            ' Save stores the task in the default Tasks folder together with the JALRALOR property
            ' that Test and TestComplete look for.
            oTaskItem.Save()

            ' Views(name) raises an error when no view has the name held in category_viewname.
            ' That error is wrapped as AU7x5413_InitComplete_Error.
            oView = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks).Views(Resources.GetStringValue("category_viewname"))
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentView = oView
            ' The current view is cast to TableView before Apply. A view of another kind would
            ' throw here and be wrapped the same way.
            CType(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentView, Microsoft.Office.Interop.Outlook.TableView).Apply()


            oJournalFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            ' Selection du dossier boite de reception
            My.Component.ApplicationManager.Application.ActiveExplorer().SelectFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            'selection du dossier taches
            My.Component.ApplicationManager.Application.ActiveExplorer().SelectFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks))

            ' Stamped last, after the setup work. Only journal items created after this moment are
            ' picked up by getListOfNewJournalItem.
            dDateInit = Now

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim windowsEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Shares its message text with Init, so the error number is what tells the two phases
            ' apart.
            windowsEx.ErrorNumber = enuExceptionNumber.AU7x5413_InitComplete_Error
            Trace.TraceError("Error : " & windowsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw windowsEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Two checks, each able to stop the phase with its non-Ok state. Only when both pass is the
    ''' application activated.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            'Tâches communes 
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return oReadyState
            End If

            ' Reached only after CommonTasks and hasExplorer both returned Ok.
            My.Component.ApplicationManager.Activate(False)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim windowsEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU7x5413_PreTest_Error
            Trace.TraceError("Error : " & windowsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw windowsEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest

    End Function
    ''' <summary>
    ''' Scores the learner's work in three gates. With no new journal entry the score is 0 with
    ''' message A. With no new entry that matches the task the score is 0 with message B. With the
    ''' tagged task gone from Tasks the score is 0 with message C. Otherwise the score is 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oJournalItem As Microsoft.Office.Interop.Outlook.JournalItem = Nothing
        Dim oJournalFolder2 As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oTaskItem As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The result is replaced before the Try, so every early return hands back a fresh Result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' The field is refreshed on every call, since the learner may have added entries since
            ' the last test.
            oListJournalItem = getListOfNewJournalItem()

            ' With an empty list, the inspector and task checks below never run.
            If oListJournalItem.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Find returns the first new entry whose inspector is open, or Nothing. That entry's
            ' window is brought to the front.
            oJournalItem = oListJournalItem.Find(AddressOf inspectorOpenened)

            If Not oJournalItem Is Nothing Then
                oJournalItem.GetInspector.Activate()
            End If

            ' findJournalItem requires at least one attachment, Type "Task" and the subject_task
            ' subject. Find returns the first entry that passes all three checks.
            oJournalItem = oListJournalItem.Find(AddressOf findJournalItem)

            If oJournalItem Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' The matching entry's window is activated only if it is already open, so no closed
            ' entry is reopened here.
            If pioCommon.isInspectorOpened(oJournalItem.GetInspector) Then
                oJournalItem.GetInspector.Activate()
            End If

            ' This is the default Tasks folder, where InitComplete saved the tagged task.
            oJournalFolder2 = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

            ' Looks up the setup task by the same "JALRALOR" name given to the user property in
            ' InitComplete. If the learner deleted or moved that task, the attempt scores 0 with
            ' message C.
            oTaskItem = CType(pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", oJournalFolder2), Microsoft.Office.Interop.Outlook.TaskItem)

            If oTaskItem Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' All three gates passed. A well-done message from the resources goes with the full
            ' score.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim windowsEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU7x5413_Test_Error
            Trace.TraceError("Error : " & windowsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw windowsEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        ' Reached only from the scoring path, since each gate that fails returns its own Ok state
        ' earlier.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    '
    ' Supprimer tous les items JournalItem EN JALRALOR
    '
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oJournalFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim oJournalItem As Microsoft.Office.Interop.Outlook.JournalItem = Nothing
        Dim oJournalFolder2 As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oTaskItem As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        oJournalFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' A non-Ok result here returns before any cleanup, so the settings, journal entries
            ' and task are left as they are.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return oReadyState
            End If

            ' Puts back the user settings that PreInit saved, through the same pioUserParameters
            ' instance.
            My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Me.Resources)

            oJournalFolder2 = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderJournal)

            ' Recomputed rather than reusing the list from Test, so entries made after the last
            ' Test are removed too.
            oListJournalItem = getListOfNewJournalItem()

            Dim oJournalItems As Microsoft.Office.Interop.Outlook.Items = oJournalFolder2.Items()
            ' The loop walks backwards because deleting an item shifts the later indexes down. For
            ' example, with five items, deleting index 3 moves item 4 into index 3, which a
            ' forward loop would skip.
            For iIndex As Integer = oJournalItems.Count To 1 Step -1
                oJournalItem = CType(oJournalItems.Item(iIndex), Microsoft.Office.Interop.Outlook.JournalItem)
                ' equalItem reads this field, so it must hold the current folder item before
                ' Exists runs.
                oCurrentJournalItem = oJournalItem

                ' Items are matched by CreationTime only. Any folder item with the same creation
                ' time as a listed entry is treated as new.
                If oListJournalItem.Exists(AddressOf equalItem) Then
                    If pioCommon.isInspectorOpened(oCurrentJournalItem.GetInspector) Then
                        ' An open inspector is closed with olDiscard before the item is deleted,
                        ' which throws away its unsaved edits.
                        oCurrentJournalItem.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If

                    pioJalralorManager.deleteJalralorItem(oJournalItem, Me.Resources)
                End If
            Next

            Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing

            ' Entries collected from inspectors need not be saved in the Journal folder, so this
            ' second pass closes their windows. It walks backwards because closing an inspector
            ' removes it from the collection.
            For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)
                ' The TypeOf test filters out inspectors showing other item kinds before the cast.
                If TypeOf oInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.JournalItem Then
                    oCurrentJournalItem = CType(oInspector.CurrentItem, Microsoft.Office.Interop.Outlook.JournalItem)
                    If oListJournalItem.Exists(AddressOf equalItem) Then
                        oInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            oJournalFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

            ' The setup task is found by its JALRALOR tag. If the learner already removed it, the
            ' lookup yields Nothing and no deletion is attempted.
            oTaskItem = CType(pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", oJournalFolder), Microsoft.Office.Interop.Outlook.TaskItem)

            If Not oTaskItem Is Nothing Then
                pioJalralorManager.deleteJalralorItem(oTaskItem, Me.Resources)
            End If

            'Tâches finales
            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim windowsEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU7x5413_TestComplete_Error
            Trace.TraceError("Error : " & windowsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw windowsEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#Region "MyControls"

    ''' <summary>
    ''' Collects journal items created after dDateInit from two sources. Open inspectors come first,
    ''' which includes unsaved entries, and then the default Journal folder. Folder items whose
    ''' CreationTime already appears in the list are skipped.
    ''' </summary>
    Private Function getListOfNewJournalItem() As List(Of Microsoft.Office.Interop.Outlook.JournalItem)

        Dim oResultList As New List(Of Microsoft.Office.Interop.Outlook.JournalItem)
        Dim oTmpInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oTmpJournalItem As Microsoft.Office.Interop.Outlook.JournalItem = Nothing
        Dim oJournalFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewJournalItem")

        Try

            For Each oTmpInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf oTmpInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.JournalItem Then
                    oTmpJournalItem = CType(oTmpInspector.CurrentItem, Microsoft.Office.Interop.Outlook.JournalItem)
                    ' The comparison is strict, so an item created exactly at dDateInit is not
                    ' counted as new.
                    If oTmpJournalItem.CreationTime > dDateInit Then
                        oResultList.Add(CType(oTmpInspector.CurrentItem, Microsoft.Office.Interop.Outlook.JournalItem))
                    End If
                End If
            Next

            oJournalFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderJournal)

            For Each oTmpJournalItem In oJournalFolder.Items()
                ' Sets the comparison target for equalItem before the Exists call below.
                oCurrentJournalItem = oTmpJournalItem
                ' Skips folder items already collected from an inspector. Because matching uses
                ' CreationTime only, two different items created at the same instant collapse into
                ' one entry.
                If Not oResultList.Exists(AddressOf equalItem) Then
                    If oTmpJournalItem.CreationTime > dDateInit Then
                        oResultList.Add(oTmpJournalItem)
                    End If
                End If
            Next

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewJournalItem")
            Throw
        Catch ex As Exception
            Dim windowsEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewJournalItem de la classe : " & Me.GetType.ToString, ex)
            windowsEx.ErrorNumber = enuExceptionNumber.AU7x5413_getListOfNewJournalItem_Error
            Trace.TraceError("Error : " & windowsEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewJournalItem")
            Throw windowsEx
        Finally
            ' Releases the loop and folder references on every path out of the method.
            oTmpInspector = Nothing
            oTmpJournalItem = Nothing
            oJournalFolder = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewJournalItem")

        Return oResultList

    End Function

    ''' <summary>
    ''' Adapts isInspectorOpened to Predicate(Of JournalItem) so it can be passed to List.Find.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As Microsoft.Office.Interop.Outlook.JournalItem) As Boolean

        If pioCommon.isInspectorOpened(item.GetInspector) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Compares only creation times, against oCurrentJournalItem rather than a second argument.
    ''' </summary>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.JournalItem) As Boolean

        If item.CreationTime = oCurrentJournalItem.CreationTime Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Rejects at the first failed check: attachments first, then the Type string, then the
    ''' subject. For example, an entry of type "Task" with the right subject but no attachment
    ''' returns False at the first test.
    ''' </summary>
    Private Function findJournalItem(ByVal item As Microsoft.Office.Interop.Outlook.JournalItem) As Boolean

        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        ' controle qu'il y a bien des pièces jointes
        If item.Attachments.Count = 0 Then
            Return False
        End If

        ' controle qu'il s'agit bien d'un type 'Task'
        If Not item.Type = "Task" Then
            Return False
        End If

        ' controle qu'il s'agit bien du sujet attendu
        If Not item.Subject = Resources.GetStringValue("subject_task") Then
            Return False
        End If

        ' All three conditions held, so the entry counts as the one the exercise asks for.
        Return True

    End Function


#End Region

End Class
