' Runs one Outlook exercise through its phases in order: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. Each phase overrides the base assigned-unit model, calls shared component
' helpers, and ends by returning the base result. PreInit checks the application and opens the
' Notes explorer, and InitComplete saves a tagged note. Test looks up a dialog window by name and
' scores 100 only when an accessible Notes pane is found inside it, and TestComplete restores the
' user settings and deletes the tagged notes. The pioUserParameters field links the phases:
' PreInit fills and saves it, and TestComplete reads it back. Every phase passes a
' WindowsApplicationException on unchanged and wraps any other exception with its own error
' number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010
Imports Microsoft.Office.Interop
Imports AU = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions


Friend Class AU7x5311
    Inherits AU.AssignedUnitModel

    ''' <summary>
    ''' Only the first member has an explicit value, and each later member takes the next integer,
    ''' so Init_Error is 2224448 and TestComplete_Error is 2224452.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5311_PreInit_Error = 2224447
        AU7x5311_Init_Error
        AU7x5311_InitComplete_Error
        AU7x5311_PreTest_Error
        AU7x5311_Test_Error
        AU7x5311_TestComplete_Error
    End Enum

#Region "Private fields"

    ''' <summary>
    ''' Filled by the quick-search dialog in PreInit and read back by RestoreParamUser in
    ''' TestComplete, so both phases must run on the same instance for the settings to be restored.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Shows the explorer and the folder in PreInit and Init, and checks whether a note's inspector
    ''' is open in TestComplete.
    ''' </summary>
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Finds window handles by title in Test, and by class under a parent window in
    ''' isNotesSelected.
    ''' </summary>
    Private pioDialogBox As New Tools.DialogBox
#End Region

#Region "Shared methods"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            ' Nothing becomes the default value of the System.Guid structure here, not a null
            ' reference.
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast needs pioPaths to hold a Component.Paths instance; any other type throws
            ' InvalidCastException, which Init would wrap as Init_Error.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Public methods"
#Region "PreInit"
    ''' <summary>Prelance une messagebox de type Avertissement / OK </summary>
    ''' 
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            ' The checks run in order, and the first state that is not Ok goes straight back to
            ' the caller, so the parameters are saved and the explorer shown only when every
            ' earlier check has passed.
            Dim _objreadystate As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If (_objreadystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return _objreadystate
            End If

            _objreadystate = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (_objreadystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return _objreadystate
            End If

            ' Affichage de la fenêtre de démarrage rapide
            ' ou saisie des données utilisateur
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            ' This check runs after the quick-search dialog, so the parameters entered there exist
            ' before they are saved two steps later.
            _objreadystate = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If (_objreadystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return _objreadystate
            End If

            ' Sauvegarde les paramètres utilisateurs 
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' Affichage de l'explorer par rapport à la valeur du registre
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Me.Resources)

            ' Tâches de pré-initialisation finales
            My.Component.PreInit.FinalTasks(Me.Resources)
        Catch ex As WindowsApplicationException
            ' Throw with no argument keeps the original stack trace and the error number set by
            ' the helper that raised it.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the original exception as its inner exception, so
            ' the cause is kept under this phase's error number.
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = enuExceptionNumber.AU7x5311_PreInit_Error
            Trace.TraceError("Error : " & _exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw _exception
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base result is returned only after every PreInit step has completed without an early
        ' return.
        Return (MyBase.PreInit)

    End Function

#End Region
#Region "Init"
    ''' <summary>Crée les dossiers utilisés par les UA</summary>
    ''' 
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim objPersFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim FileInfo As Base.Component.FileInfos
        Dim PathInfos As Base.Component.FolderInfos
        Dim FolderInfo As Base.Component.FolderInfos

        Try

            ' Dossier Source et Destination (dans dossier (personnel) Notes) des fichiers pour l'UA
            PathInfos = New Base.Component.FolderInfos
            ' The source comes from the component paths and the destination from the personal
            ' Notes path built from the resources, so Paths must be set before Init runs.
            PathInfos.SourceFolder = Me.Paths.SourceFilePath
            PathInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            'Affichage du dossier Notes
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = enuExceptionNumber.AU7x5311_Init_Error
            Trace.TraceError("Error : " & _exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw _exception

        Finally
            ' Clearing the locals in Finally runs on both the success path and the rethrow paths.
            PathInfos = Nothing
            FileInfo = Nothing
            FolderInfo = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return (MyBase.Init)
    End Function


#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim objNote As Microsoft.Office.Interop.Outlook.NoteItem = Nothing

        Try

            ' CreateItem with olNoteItem returns a new, unsaved note, and the cast gives access to
            ' its Body and ItemProperties.
            objNote = CType(My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olNoteItem), Microsoft.Office.Interop.Outlook.NoteItem)
            ' The note text is read from the resources, so changing the exercise content needs no
            ' code change.
            objNote.Body() = Me.Resources.GetStringValue("var_contentnote")
            ' The JALRALOR user property marks this note as created by the exercise.
            ' TestComplete looks for it to decide what to delete. It is added before Save so
            ' that it is stored with the note.
            objNote.ItemProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            objNote.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = enuExceptionNumber.AU7x5311_InitComplete_Error
            Trace.TraceError("Error : " & _exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw _exception

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        ' The base result is reached only after the tagged note has been saved.
        Return MyBase.InitComplete
    End Function

#End Region

#Region "PreTest"
    ''' <summary>Calcule si la Unité Assignée peut passer en Test </summary>
    ''' 
    ''' <remarks>fait un test de préconditions pour le test</remarks>
    ''' 
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Dim objPersFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try

            ' Vérifie que l'application n'a plus aucune tâche à effectuer avant le test
            Dim _objreadystate As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Both prerequisite checks must return Ok before the application is activated, and any
            ' other state is handed back to the caller as is.
            If (_objreadystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return _objreadystate
            End If

            ' Vérifie que l'explorer est ouvert
            _objreadystate = My.Component.PreTest.hasExplorer(Me.Resources)
            If (_objreadystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return _objreadystate
            End If

            ' Activate runs only after both checks have passed.
            My.Component.ApplicationManager.Activate(False)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = enuExceptionNumber.AU7x5311_PreTest_Error
            Trace.TraceError("Error : " & _exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw _exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region


#Region "Test"
    ''' <summary>Passe l'UA dans l'état Test il faut lancer une boîte de messages pour chaque type de dossier affiché </summary>
    ''' 
    ''' <remarks> 
    ''' </remarks>
    ''' 
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' The caller's result is replaced before any check runs, so even on an exception the
        ' caller holds a fresh Result rather than the one it passed in.
        result = New Interfaces.AssignedUnit.Result()

        Try


            Dim pintHwnd As IntPtr
            ' Only the first name in the ';'-separated list is used. Split always returns at
            ' least one element, so dialogBoxNames(0) exists even when the value holds no ';'.
            Dim dialogBoxNames As String() = Me.Resources.GetStringValue("var_dialogboxnames").Split(";"c)
            ' The handle comes from a lookup by window title, using the first name from the
            ' resource list.
            pintHwnd = pioDialogBox.getHwndWindow(dialogBoxNames(0))

            ' A zero handle means the dialog window was not found. The learner scores 0, but
            ' the phase still reports Ok so that grading completes.
            If pintHwnd.ToInt32 = 0 Then
                ' Modification du score
                result.Score = 0
                ' Modification du message d'erreur
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is the second failing case: the window exists but no Notes pane is found in it.
            ' It gives the same score and message as a missing window, so the caller cannot tell
            ' the two apart.
            If Not (isNotesSelected(pintHwnd)) Then
                ' Modification du score
                result.Score = 0
                ' Modification du message d'erreur
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Modification du score
            result.Score = 100
            ' A score of 100 is reached only when the dialog was found and a Notes pane was
            ' detected inside it.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = enuExceptionNumber.AU7x5311_Test_Error
            Trace.TraceError("Error : " & _exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw _exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        ' Unlike the other phases, Test returns Ok directly instead of the base implementation's
        ' result.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Dim nbItens As Integer
        Dim objNotesFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim objNote As Microsoft.Office.Interop.Outlook.NoteItem = Nothing
        Dim objDeletdFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' Vérifie que l'application n'a plus aucune tâche à effectuer
            Dim _objreadystate As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (_objreadystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return _objreadystate
            End If

            ' Restauration de l'emplacement des dossiers systèmes
            My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Me.Resources)

            ' This is the default Notes folder of the MAPI namespace, the same folder in which
            ' InitComplete's CreateItem call stored the note.
            objNotesFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes)
            nbItens = objNotesFolder.Items.Count

            ' Outlook Items collections are 1-based, and deleting an item shifts the indexes of
            ' those after it, so the loop runs downward. With 3 items, deleting item 3 and then
            ' item 2 still leaves item 1 at index 1.
            For i = nbItens To 1 Step -1
                ' Supression des notes créée par JalralorPlus
                If TypeOf objNotesFolder.Items(i) Is Microsoft.Office.Interop.Outlook.NoteItem Then
                    objNote = objNotesFolder.Items(i)
                    ' Only notes that carry the JALRALOR property added in InitComplete are
                    ' deleted. The learner's own notes stay in the folder.
                    If Not objNote.ItemProperties("JALRALOR") Is Nothing Then
                        ' Fermeture de l'inspecteur si celui-ci est ouvert (Comportement de OL2003 !)
                        If pioCommon.isInspectorOpened(objNote.GetInspector) Then
                            ' olDiscard closes the window without saving, so the note's pending
                            ' edits are dropped rather than written back just before deletion.
                            objNote.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                        End If
                        ' Deleting an item from an ordinary Outlook folder moves it to Deleted
                        ' Items, which is why the loop below clears that folder as well.
                        objNote.Delete()

                    End If
                End If
            Next

            ' The second pass removes the tagged notes moved here by the loop above, along with
            ' any the learner deleted earlier.
            objDeletdFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            nbItens = objDeletdFolder.Items.Count


            ' The loop runs downward for the same index reason as the first loop. Items here are
            ' not checked for an open inspector before deletion.
            For i = nbItens To 1 Step -1
                ' Supression des notes créée par JalralorPlus
                If TypeOf objDeletdFolder.Items(i) Is Microsoft.Office.Interop.Outlook.NoteItem Then
                    objNote = objDeletdFolder.Items(i)
                    If (Not objNote.ItemProperties("JALRALOR") Is Nothing) Then
                        ' Deleting from Deleted Items removes the note from that folder rather
                        ' than moving it again.
                        objNote.Delete()
                    End If
                End If
            Next

            ' Tâches de test finales
            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = enuExceptionNumber.AU7x5311_TestComplete_Error
            Trace.TraceError("Error : " & _exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw _exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Takes the dialog handle found in Test, finds the ribbon window of class NetUIHWND under it,
    ''' and reports whether the UI manager can reach the Notes pane through accessibility.
    ''' </summary>
    Private Function isNotesSelected(ByVal lptr As IntPtr) As Boolean


        ' A new UI manager is built from the resources on each call, so no accessibility state is
        ' kept between calls.
        Dim pioUIManager As New Tools.UIManager(Me.Resources)
        Dim objAccessible As Accessibility.IAccessible
        Dim pintHwnd As IntPtr

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "isNotesSelected")

        ' The dialog handle is passed as the parent, so the search is limited to windows of that
        ' dialog, with no title filter.
        pintHwnd = pioDialogBox.getHwndWindow("", "NetUIHWND", lptr.ToInt32)

        'Récupération du conteneur du ruban
        objAccessible = pioUIManager.getAccnotesJournalPane(pintHwnd)

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isNotesSelected")

        ' True only when the accessible pane was found. A missing pane gives False, which Test
        ' scores as 0.
        Return (Not (objAccessible Is Nothing))

    End Function
#End Region

End Class
