' Grades an Outlook exercise in which the learner creates a task, then removes what the learner
' created. Each phase is an override returning a ReadyState. PreInit saves user parameters and
' shows the Tasks folder. InitComplete records the start time in dDateInit and tags task editors
' already open. Test scores tasks created after that time, and TestComplete restores the
' parameters and deletes or discards those tasks. Test and TestComplete both call
' getListOfNewTask, so both need dDateInit set first; tasks are matched only by CreationTime, with
' oCurrentTask carrying the item to compare into the equalItem predicate.
Imports System.Runtime.InteropServices

Imports Office = Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Vbe.Interop

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' Every phase handles errors the same way. A WindowsApplicationException is rethrown unchanged
''' after the trace is closed. Any other exception is wrapped in a WindowsApplicationException
''' carrying this class's enuExceptionNumber value for that phase, written with Trace.TraceError,
''' and thrown.
''' </summary>
Friend Class AU7x5116

    Inherits AssignedUnitModel

#Region "VAR"

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete, so
    ''' this one instance must live across both phases.
    ''' </summary>
    Dim pioUserParameters As New Tools.UserParameters()
    Dim pioJalralorManager As New Tools.JalralorFolderManager()
    Dim pioCommon As New Tools.Common()
    Dim pioDialogBox As New Tools.DialogBox()

    ''' <summary>
    ''' Start of the exercise, set in InitComplete; a task whose CreationTime is later counts as
    ''' learner-made. Before InitComplete it holds DateTime.MinValue, so practically every task
    ''' would count as new.
    ''' </summary>
    Dim dDateInit As DateTime

    ''' <summary>
    ''' Comparison target for equalItem. List.Find and List.Exists take a one-argument predicate, so
    ''' callers store the item to look for here just before calling them.
    ''' </summary>
    Dim oCurrentTask As TaskItem = Nothing
    ''' <summary>
    ''' Latest result of getListOfNewTask; Test and TestComplete each recompute it rather than rely
    ''' on an earlier value.
    ''' </summary>
    Dim oListTask As New List(Of TaskItem)

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property with the Outlook-specific Paths type while reading and writing the
    ''' same base field, pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Etapes"

    ''' <summary> 
    ''' Pré-initialisation de la classe. 
    ''' </summary> 
    '''  <exclude/> 
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim pobjReadyState As AssignedUnit.ReadyState

            ' 1 - Vérifie que Outlook est ouvert 
            pobjReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check returns its non-Ok ReadyState at once, so the later steps, including the
            ' user-parameter save, do not run.
            If pobjReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then Return pobjReadyState

            'Verifier que le dialogBox n'est pas ouvert
            pobjReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If pobjReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then Return pobjReadyState

            'Quick Search
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)


            ' 3 - Tâches communes à toutes les UT 
            pobjReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If pobjReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then Return pobjReadyState

            'SaveUserParameters
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Shows the default Tasks folder in a maximized explorer; PreTest later requires the
            ' active explorer to be on this same folder.
            pioCommon.displayExplorer(OlDefaultFolders.olFolderTasks, OlWindowState.olMaximized, Resources)

            ' 4 - Tâches de clôture de l’initialisation 
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            ' This exception already carries its own error number, so only the trace is closed;
            ' Throw without an argument keeps its original stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw
        Catch ex As Exception

            ' Any other failure is wrapped so callers see one exception type tagged with this
            ' phase's number.
            Dim iex As New WindowsApplicationException( _
                                            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                            Me.GetType.ToString, ex)


            iex.ErrorNumber = enuExceptionNumber.AU7x5116_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & iex.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw iex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")


        ' Reached only when every step succeeded; the base class supplies the final ReadyState.
        Return MyBase.PreInit()

    End Function

    ''' <summary> 
    ''' Initialisation de la classe. Renvoie la resource. 
    ''' </summary> 
    ''' <exclude/> 
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pobjfoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        Try


            pobjfoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos


            pobjfoldersInfos.SourceFolder = Paths.SourceFilePath
            pobjfoldersInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' ActiveExplorer returns Nothing when Outlook has no explorer window, and reading
            ' CurrentFolder then fails into the generic catch as Init_Error.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' 3 - Tâches de clôture de l’initialisation 
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim iex As New WindowsApplicationException( _
                                           "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                           Me.GetType.ToString, ex)


            iex.ErrorNumber = enuExceptionNumber.AU7x5116_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & iex.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw iex

        Finally

            pobjfoldersInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary> 
    ''' Initialisation complémentaire. Suite à l’erreur survenant lors du chargement de la classe (ou non remontée à temps). 
    ''' </summary> 
    ''' <exclude/> 
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Try

            ' Taken before the tagging loop, so only tasks created after this moment pass the
            ' CreationTime test in getListOfNewTask.
            dDateInit = Now
            ' Tasks already open in an editor are tagged with a JALRALOR user property.
            ' getListOfNewTask then skips tagged open items even if their creation time looks
            ' new.
            For Each insp As Inspector In My.Component.ApplicationManager.Application.Inspectors
                ' Editors can hold mail, appointments and other items; only tasks are tagged.
                If TypeOf insp.CurrentItem Is TaskItem Then
                    If pioCommon.isInspectorOpened(insp) Then
                        ' Nothing here calls Save on the item, so the tag is added only to the
                        ' item as held by the open editor.
                        CType(insp.CurrentItem, TaskItem).UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
                    End If

                End If
            Next

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim iex As New WindowsApplicationException( _
                                           "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                           Me.GetType.ToString, ex)


            iex.ErrorNumber = enuExceptionNumber.AU7x5116_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & iex.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw iex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary> 
    ''' Pré-test de la classe 
    ''' </summary> 
    ''' <exclude/> 
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim pobjReadyState As AssignedUnit.ReadyState

            ' 2 - Tâches communes à toutes les UT 
            pobjReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pobjReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then Return pobjReadyState

            pobjReadyState = My.Component.PreTest.hasExplorer(Resources)
            If pobjReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then Return pobjReadyState

            ' Activation happens before ActiveExplorer is read for the folder check below.
            My.Component.ApplicationManager.Activate(False)

            ' Fails the pre-test unless the active explorer shows the default Tasks folder opened
            ' in PreInit.
            pobjReadyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlDefaultFolders.olFolderTasks, Resources)
            If pobjReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then Return pobjReadyState

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim iex As New WindowsApplicationException( _
                                      "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                      Me.GetType.ToString, ex)


            iex.ErrorNumber = enuExceptionNumber.AU7x5116_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & iex.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")


            Throw iex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")


        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the exercise. Score 0 with message A means no task was created since InitComplete;
    ''' score 0 with message B means new tasks exist but none matches findTask; otherwise the score
    ''' is 100. Scoring is all-or-nothing.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim citem As TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Result is replaced before anything else, so even an exception after this line leaves no
        ' earlier score in it.
        result = New AssignedUnit.Result()

        Try

            oListTask = getListOfNewTask()

            If oListTask.Count = 0 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Brings forward the editor of the first new task still open, whether or not it
            ' matches. List order puts open editors before folder items, so an editor found in the
            ' first pass wins.
            citem = oListTask.Find(AddressOf inspectorOpenened)

            If citem IsNot Nothing Then
                CType(citem.GetInspector, Inspector).Activate()
            End If

            ' Only the first match counts; other new tasks, matching or not, do not change the
            ' score.
            citem = oListTask.Find(AddressOf findTask)

            If citem Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If
            ' A matching task still being edited is brought to the front, after any editor
            ' activated above.
            If pioCommon.isInspectorOpened(citem.GetInspector) Then
                CType(citem.GetInspector, Inspector).Activate()

            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim iex As New WindowsApplicationException( _
                                      "Une erreur est survenue durant la phase du test de la classe : " & _
                                      Me.GetType.ToString, ex)


            iex.ErrorNumber = enuExceptionNumber.AU7x5116_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & iex.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")


            Throw iex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")


        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the exercise. It restores user parameters, then deletes every new task found in the
    ''' Tasks folder and closes without saving any editor still holding a new task.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolder As MAPIFolder = Nothing
        Dim oInspector As Inspector = Nothing
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oTask As TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' If the common checks fail, parameters are not restored and the learner's tasks stay
            ' in place.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then Return oReadyState

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            oFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderTasks)
            oListTask = getListOfNewTask()

            ' Walks the 1-based Items collection from the end, because deleting an item shifts the
            ' indices of those after it; counting upward would skip items.
            For i As Integer = oFolder.Items.Count To 1 Step -1
                oTask = oFolder.Items(i)
                ' equalItem compares against this field, so it must be set before Exists is
                ' called.
                oCurrentTask = oTask
                If oListTask.Exists(AddressOf equalItem) Then
                    ' Removes the JALRALOR tag, if present, before the item is handled further.
                    If oCurrentTask.UserProperties("JALRALOR") IsNot Nothing Then
                        oCurrentTask.UserProperties("JALRALOR").Delete()
                    End If
                    ' olDiscard closes the editor without keeping unsaved changes.
                    If pioCommon.isInspectorOpened(oCurrentTask.GetInspector) Then
                        oCurrentTask.GetInspector.Close(OlInspectorClose.olDiscard)
                    End If
                    pioJalralorManager.deleteJalralorItem(oCurrentTask, Resources)

                End If


            Next

            ' Second pass for tasks that exist only in an open editor, such as a new task never
            ' saved to the folder. It counts down because each Close removes an entry from
            ' Inspectors.
            For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)
                If TypeOf oInspector.CurrentItem Is TaskItem Then
                    oCurrentTask = oInspector.CurrentItem
                    If oListTask.Exists(AddressOf equalItem) Then
                        oInspector.Close(OlInspectorClose.olDiscard)
                    End If

                End If

            Next
            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim iex As New WindowsApplicationException( _
                                      "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                      Me.GetType.ToString, ex)


            iex.ErrorNumber = enuExceptionNumber.AU7x5116_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & iex.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


            Throw iex

        Finally

            oFolder = Nothing
            oTask = Nothing
            oInspector = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Util"

    ''' <summary>
    ''' Collects tasks created after dDateInit in two passes: open task editors first, then the
    ''' default Tasks folder. The editor pass catches unsaved tasks and skips any carrying a user
    ''' property. The folder pass adds saved tasks not already listed. Example: a task saved five
    ''' minutes after dDateInit and still open enters in the first pass; it is skipped in the second
    ''' because equalItem finds the same CreationTime.
    ''' </summary>
    Private Function getListOfNewTask() As List(Of TaskItem)

        Dim oInspector As Inspector = Nothing
        Dim listTask As New List(Of TaskItem)
        Dim oTask As TaskItem = Nothing
        Dim ofolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewTask")

        Try
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors

                If TypeOf oInspector.CurrentItem Is TaskItem Then
                    If pioCommon.isInspectorOpened(oInspector) Then
                        oTask = CType(oInspector.CurrentItem, TaskItem)

                        ' Open items carrying any user property are skipped. This covers the
                        ' JALRALOR tag set in InitComplete.
                        If oTask.CreationTime > dDateInit And oTask.UserProperties.Count = 0 Then
                            listTask.Add(oInspector.CurrentItem)

                        End If
                    End If

                End If

            Next

            ' The folder pass casts every item to TaskItem through the For Each variable.
            ofolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderTasks)
            For Each oTask In ofolder.Items
                ' Sets the comparison target for equalItem on each item before the duplicate
                ' check.
                oCurrentTask = oTask

                If listTask.Exists(AddressOf equalItem) = False Then

                    ' Unlike the editor pass, this pass does not look at user properties, so a
                    ' saved tagged task created after dDateInit is still listed.
                    If oTask.CreationTime > dDateInit Then listTask.Add(oTask)
                End If

            Next



        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")

            Throw

        Catch ex As Exception

            Dim iex As New WindowsApplicationException( _
                                      "Une erreur est survenue durant la phase du getListOfNewTask de la classe : " & _
                                      Me.GetType.ToString, ex)


            iex.ErrorNumber = enuExceptionNumber.AU7x5116_getListOfNewTask_Error
            System.Diagnostics.Trace.TraceError("Error : " & iex.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")


            Throw iex

        Finally

            ofolder = Nothing
            oTask = Nothing
            oInspector = Nothing

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")

        Return listTask

    End Function

    ''' <summary>
    ''' Two tasks count as equal when their CreationTime values are identical. No other field is
    ''' compared, so distinct tasks sharing a creation time match each other.
    ''' </summary>
    Private Function equalItem(ByVal item As TaskItem) As Boolean

        If item.CreationTime = oCurrentTask.CreationTime Then
            Return True

        End If

        Return False

    End Function

    ''' <summary>
    ''' Predicate for List.Find: true when isInspectorOpened reports the task's editor as open.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As TaskItem) As Boolean

        If pioCommon.isInspectorOpened(item.GetInspector) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Matches the expected task: a subject equal to the resource subject_task ignoring case, a
    ''' start date of tomorrow, a due date three days from today, and high importance. Example: run
    ''' on day D, a task needs StartDate D+1 and DueDate D+3 at midnight, since Today has no time
    ''' part; a due date of D+2 fails.
    ''' </summary>
    Private Function findTask(ByVal item As TaskItem) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "findTask")

        ' A task with no subject is rejected here, before ToLower is called on it.
        If item.Subject Is Nothing Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findTask")

            Return False
        End If
        ' VB's And is not short-circuiting, so all four comparisons are evaluated even after one
        ' fails.
        If item.Subject.ToLower = Resources.GetStringValue("subject_task").ToLower And _
            item.StartDate = Today.AddDays(1) And _
            item.DueDate = Today.AddDays(3) And _
            item.Importance = OlImportance.olImportanceHigh Then

            TraceHelp.FinTrace(Me.GetType.ToString, "findTask")
            Return True

        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "findTask")

        Return False

    End Function

#End Region

#Region "Enumération"

    ''' <summary> 
    ''' Listes des exceptions générées par cette classe 
    ''' </summary> 
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' One number per phase plus the list helper, in consecutive values, so a logged
        ''' ErrorNumber shows where the failure was wrapped.
        ''' </summary>
        AU7x5116_PreInit_Error = 2224246

        AU7x5116_Init_Error = 2224247

        AU7x5116_InitComplete_Error = 2224248

        AU7x5116_PreTest_Error = 2224249

        AU7x5116_Test_Error = 2224250

        AU7x5116_TestComplete_Error = 2224251

        AU7x5116_getListOfNewTask_Error = 2224252

    End Enum
#End Region

End Class
