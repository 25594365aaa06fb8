' Runs one Outlook note exercise through the phase overrides of the assigned-unit Manager base
' class. PreInit validates the application and closes any window whose title is listed in the
' semicolon-separated var_dialogboxnames resource. It then hands pioUserParameters to
' QuickSearchDialogBox and SaveParamUser and opens the Notes folder maximized, and InitComplete
' saves a new note tagged with a JALRALOR text property. Test scores the learner on whether the
' first listed window is open. TestComplete passes the same pioUserParameters instance to
' RestoreParamUser, closes the listed windows and deletes the tagged notes from Notes and Deleted
' Items. Each phase wraps unexpected exceptions in a WindowsApplicationException carrying that
' phase's number.
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.My.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState

Friend Class AU7x4211
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Les valeurs paramétrables par l'utilisateur
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters

    ''' <summary>
    ''' Les variables globales pour cette activité
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Opens Outlook views: the Notes folder explorer in PreInit and the active explorer's current
    ''' folder in Init.
    ''' </summary>
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Finds windows by title and closes or shows them; the phases treat a handle whose ToInt32 is
    ''' 0 as "no such window".
    ''' </summary>
    Private pioDialogBox As New Tools.DialogBox

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' DirectCast does no conversion, so this getter throws InvalidCastException if the inherited
    ''' pioPaths holds any other Paths type; a Nothing value passes through as Nothing.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths
        Get
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Each helper check that returns a non-Ok ReadyState ends the phase at once with that state
    ''' and skips MyBase.PreInit, while the Finally block still balances the trace indentation.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreInit")
        Trace.Indent()
        Dim poHwnd As IntPtr
        Dim poReadyState As ReadyState
        Dim psDialogBoxNames As String()
        Try
            poReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If poReadyState.ReadyState <> EnuReadyState.Ok Then
                Return poReadyState
            End If

            ' Every listed title is tried, and only titles with an open window are closed; with
            ' "A;B" and only B open, just B is closed.
            psDialogBoxNames = Resources.GetStringValue("var_dialogboxnames").Split(";"c)
            For piIndex As Integer = 0 To psDialogBoxNames.Length - 1
                poHwnd = pioDialogBox.getHwndWindow(psDialogBoxNames(piIndex))
                If poHwnd.ToInt32() <> 0 Then
                    pioDialogBox.closeWindow(poHwnd)
                End If
            Next

            ' Runs after the closing loop, so it checks that the windows really went away rather
            ' than just trusting closeWindow.
            poReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If poReadyState.ReadyState <> EnuReadyState.Ok Then
                Return poReadyState
            End If

            ' pioUserParameters is handed to QuickSearchDialogBox before SaveParamUser receives
            ' it, and TestComplete later gives this same instance to RestoreParamUser, so the
            ' field must not be replaced between phases.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            poReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If poReadyState.ReadyState <> EnuReadyState.Ok Then
                Return poReadyState
            End If

            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Leaves the Notes folder showing maximized, the folder where InitComplete's new note
            ' is saved and where TestComplete later looks for it.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase's number from enuExceptionNumber,
            ' logged with Trace.TraceError, and rethrown, so callers only ever see
            ' WindowsApplicationException.
            Dim poException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            poException.ErrorNumber = enuExceptionNumber.AU7x4211_PreInit_Error
            Trace.TraceError("Error : " & poException.ToString())
            Throw poException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreInit")
        End Try
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim poFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Init")
        Trace.Indent()
        Dim poFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim poFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim poFolderInfosDestination As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            poFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            poFolderInfos.SourceFolder = Paths.SourceFilePath
            poFolderInfos.DestinationFolder = Paths(Resources)

            ' Shows whichever folder the active explorer is on; after PreInit this is the Notes
            ' folder, unless the explorer has been moved.
            pioCommon.displayFolder(ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim poException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            poException.ErrorNumber = enuExceptionNumber.AU7x4211_Init_Error
            Trace.TraceError("Error : " & poException.ToString())
            Throw poException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Init")
            poFolderInfos = Nothing
            poFileInfos = Nothing
            poFolderInfosDestination = Nothing
        End Try
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim poNote As Microsoft.Office.Interop.Outlook.NoteItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".InitComplete")
        Trace.Indent()
        Try
            ' A note created with CreateItem and saved goes to the default Notes folder, which is
            ' the folder TestComplete's first cleanup loop scans.
            poNote = CType(ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olNoteItem), Microsoft.Office.Interop.Outlook.NoteItem)
            ' The note's text comes from the var_contentnote resource.
            poNote.Body = Resources.GetStringValue("var_contentnote")
            ' The JALRALOR property is the tag that TestComplete looks for. Renaming it here
            ' means it must also be renamed in both cleanup loops.
            poNote.ItemProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            ' Save is what persists both the body and the new user property; without it the note
            ' would not exist in the folder for the learner or for the cleanup.
            poNote.Save()
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim poException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            poException.ErrorNumber = enuExceptionNumber.AU7x4211_InitComplete_Error
            Trace.TraceError("Error : " & poException.ToString())
            Throw poException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".InitComplete")
        End Try
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Durant la phase de pré-test, on fait tout ce qu'il y a à faire pour préparer les tests.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim poOutlookItem As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
        Dim poFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreTest")
        Trace.Indent()
        Try
            ' Both checks must return Ok before the application is activated; a failure returns
            ' its ReadyState and skips MyBase.PreTest.
            Dim poReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If poReadyState.ReadyState <> EnuReadyState.Ok Then
                Return poReadyState
            End If

            poReadyState = My.Component.PreTest.hasExplorer(Resources)
            If poReadyState.ReadyState <> EnuReadyState.Ok Then
                Return poReadyState
            End If

            ApplicationManager.Activate()
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim poException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            poException.ErrorNumber = enuExceptionNumber.AU7x4211_PreTest_Error
            Trace.TraceError("Error : " & poException.ToString())
            Throw poException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Durant la phase de test, on récupère la ou les valeurs du contrôle en comparaison par rapport aux résultats
    ''' attendu. Dans cette phase là, ne retouchez pas à la valeur des contrôles car c'est ici qu'on analyse le résultat
    ''' des actions effectuées par l'utilisateur.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Test")
        Trace.Indent()
        ' Result is assigned before the Try, so the caller receives a Result object even when the
        ' phase throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Dim poHwnd As IntPtr
        Dim psDialogBoxNames As String()
        Try
            psDialogBoxNames = Resources.GetStringValue("var_dialogboxnames").Split(";"c)
            ' Only the first name in var_dialogboxnames is checked here; with "A;B" the score
            ' depends on window A alone.
            poHwnd = pioDialogBox.getHwndWindow(psDialogBoxNames(0))
            ' No window means a wrong answer, not a failure: score 0 with the Html_Response_A
            ' message, yet the state is still Ok.
            If poHwnd.ToInt32() = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' The window is open, so the learner gets full marks with the standard well-done
            ' message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim poException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            poException.ErrorNumber = enuExceptionNumber.AU7x4211_Test_Error
            Trace.TraceError("Error : " & poException.ToString())
            Throw poException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Test")
        End Try
        ' Both outcomes return an Ok ReadyState built here, and MyBase.Test is never called.
        Return New ReadyState(EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Durant la phase de testcomplete, on nettoie tout ce qui doit l'être.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim piCount As Integer
        Dim poHwnd As IntPtr
        Dim poDeletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim poNotesFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim poNote As Microsoft.Office.Interop.Outlook.NoteItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".TestComplete")
        Trace.Indent()
        Dim poReadyState As ReadyState
        Dim psDialogBoxNames As String()
        Try
            ' The whole cleanup runs only when Tools.ProgIdType.Get returns something for this
            ' ProgID; otherwise nothing is restored or deleted and MyBase.TestComplete is returned
            ' directly.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                poReadyState = My.Component.TestComplete.CommonTasks(Resources)
                If poReadyState.ReadyState <> EnuReadyState.Ok Then
                    Return poReadyState
                End If

                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                psDialogBoxNames = Resources.GetStringValue("var_dialogboxnames").Split(";"c)
                For piIndex As Integer = 0 To psDialogBoxNames.Length - 1
                    ' On the first pass only, the main explorer window is found by its caption and
                    ' shown maximized before any listed window is closed.
                    If piIndex = 0 Then
                        poHwnd = pioDialogBox.getHwndWindow(ApplicationManager.Application.ActiveExplorer().Caption)
                        pioDialogBox.showHwndWindow(poHwnd, Tools.DialogBox.enuWindowShowStyle.ShowMaximized)
                    End If
                    poHwnd = pioDialogBox.getHwndWindow(psDialogBoxNames(piIndex))
                    If poHwnd.ToInt32() <> 0 Then
                        pioDialogBox.closeWindow(poHwnd)
                    End If
                Next

                poNotesFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes)
                piCount = poNotesFolder.Items.Count
                ' Outlook item indexes are 1-based and deleting an item shifts the ones after it,
                ' so walking from Count down to 1 keeps every index not yet visited valid; with 3
                ' items, deleting item 3 leaves items 1 and 2 where they were.
                For piIndex As Integer = piCount To 1 Step -1
                    ' Only NoteItem entries are cast; any other item type in the folder is
                    ' skipped.
                    If TypeOf poNotesFolder.Items.Item(piIndex) Is Microsoft.Office.Interop.Outlook.NoteItem Then
                        poNote = CType(poNotesFolder.Items.Item(piIndex), Microsoft.Office.Interop.Outlook.NoteItem)
                        ' Only notes carrying the JALRALOR user property are removed, which
                        ' leaves the learner's own notes alone.
                        If poNote.ItemProperties.Item("JALRALOR") IsNot Nothing Then
                            ' An open window on the note is closed with olDiscard before Delete,
                            ' so unsaved edits in it are dropped rather than prompting the user.
                            If poNote.GetInspector IsNot Nothing Then
                                poNote.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                            End If
                            poNote.Delete()
                        End If
                    End If
                Next

                ' Deleting a note from Notes moves it to Deleted Items, so this second pass
                ' deletes the tagged copies there, again walking backwards for the same index
                ' reason.
                poDeletedFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
                piCount = poDeletedFolder.Items.Count
                For piIndex As Integer = piCount To 1 Step -1
                    If TypeOf poDeletedFolder.Items.Item(piIndex) Is Microsoft.Office.Interop.Outlook.NoteItem Then
                        poNote = CType(poDeletedFolder.Items.Item(piIndex), Microsoft.Office.Interop.Outlook.NoteItem)
                        If poNote.ItemProperties.Item("JALRALOR") IsNot Nothing Then
                            poNote.Delete()
                        End If
                    End If
                Next

                ' Runs only after both folders are cleaned and only inside the ProgID branch.
                My.Component.TestComplete.FinalTasks(Resources)
            End If
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim poException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            poException.ErrorNumber = enuExceptionNumber.AU7x4211_TestComplete_Error
            Trace.TraceError("Error : " & poException.ToString())
            Throw poException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".TestComplete")
        End Try
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' One number per phase override, each assigned to ErrorNumber only in that method's general
    ''' catch; the values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Enum enuExceptionNumber
        ' '---------------------------------------------------------------------'
        ' ' Numero de l'erreur lors de la Pré Initialisation de la classe      '
        ' '---------------------------------------------------------------------'
        AU7x4211_PreInit_Error = 2043959

        ' '---------------------------------------------------------------------'
        ' ' Numero de l'erreur lors de l'Initialisation de la classe           '
        ' ' de l'UC                                                            '
        ' '---------------------------------------------------------------------'
        AU7x4211_Init_Error = 2043960

        ' '---------------------------------------------------------------------'
        ' ' Numero de l'erreur lors de l'Initialisation de la classe           '
        ' ' de l'UC                                                            '
        ' '---------------------------------------------------------------------'
        AU7x4211_InitComplete_Error = 2043961

        ' '---------------------------------------------------------------------'
        ' ' Numero de l'erreur lors de la phase de pre-test de la classe       '
        ' ' de l'UC                                                            '
        ' '---------------------------------------------------------------------'
        AU7x4211_PreTest_Error = 2043962

        ' '---------------------------------------------------------------------'
        ' ' Numero de l'erreur lors de la phase de test de la classe       '
        ' ' de l'UC                                                            '
        ' '---------------------------------------------------------------------'
        AU7x4211_Test_Error = 2043963

        ' '---------------------------------------------------------------------'
        ' ' Numero de l'erreur lors du testComplete de la classe     '
        ' '---------------------------------------------------------------------'
        AU7x4211_TestComplete_Error = 2043964
    End Enum
End Class
