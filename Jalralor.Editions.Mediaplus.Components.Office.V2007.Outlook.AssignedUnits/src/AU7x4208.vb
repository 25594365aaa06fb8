' Checks whether the user has created a new Outlook task and scores the attempt. To pass, the task
' must have a given subject, a start date one day after today, a due date three days after today
' and high importance. PreInit and PreTest check and prepare Outlook. InitComplete stamps the
' start time and marks tasks that are already open. Test lists the tasks created since then and
' sets a score and message. TestComplete restores the user parameters and closes and cleans up
' those tasks. Test and TestComplete rely on dDateInit having been set by InitComplete, and every
' phase wraps foreign exceptions with its own error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.Outlook


Friend Class AU7x4208
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Properties"
    ''' <summary>
    ''' Holds the user's parameters across phases: PreInit saves them after the quick-search dialog
    ''' and TestComplete restores them from this same instance.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used only by TestComplete to remove Jalralor items from each new task.
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox
#End Region

#Region "Variables"
    ''' <summary>
    ''' Creation-time threshold set in InitComplete; a task counts as new only when its CreationTime
    ''' is strictly later. Before InitComplete runs it keeps the Date default (1 January of year 1),
    ''' so every task would pass the check.
    ''' </summary>
    Dim dDateInit As Date
    ''' <summary>
    ''' Task that equalItem compares against. A Predicate delegate receives only the item, so
    ''' callers assign this field before each Find or Exists that uses equalItem.
    ''' </summary>
    Dim oCurrentTask As TaskItem = Nothing
    ''' <summary>
    ''' New-task list, rebuilt by getListOfNewTask in both Test and TestComplete.
    ''' </summary>
    Dim oListTask As New List(Of TaskItem)
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set on the wrapped WindowsApplicationException, one per phase, so a traced
    ''' error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x4208_PreInit_Error = 2043939
        AU7x4208_Init_Error = 2043940
        AU7x4208_InitComplete_Error = 2043941
        AU7x4208_PreTest_Error = 2043942
        AU7x4208_Test_Error = 2043943
        AU7x4208_TestComplete_Error = 2043944
        AU7x4208_getListOfNewTask_Error = 2043945
    End Enum
#End Region

#Region "Overrides"

#Region "GUID management"
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property
#End Region

#Region "Path management"

    ''' <summary>
    ''' Shadows the base Paths with the component's own Paths type, stored in pioPaths; Init reads
    ''' SourceFilePath and FullPersonalPath from it.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Pre init
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Runs the preparation checks in sequence. The first check that returns a state other than
        ' Ok ends the method with that state; the Finally still unindents and closes the trace.
        Dim result As Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreInit")
        Trace.Indent()
        Try
            'Y-a-t-il plusieurs versions d'Office Outlook ?
            result = My.Component.PreInit.IsValidApplication(Me.Resources)
            If (result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return result

            'Y-a-t-il une boite de dialogue ouverte ?
            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return result

            'Display the dialog box
            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters)

            'Tasks to do
            result = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If (result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return result

            'Save user parameters
            My.Component.PreInit.SaveParamUser(Me.pioUserParameters, Me.Resources)

            'Display the tasks explorer maximized
            pioCommon.displayExplorer(OlDefaultFolders.olFolderTasks, OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Me.Resources)
        Catch exWindowsApplicationException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Exception.ErrorNumber = enuExceptionNumber.AU7x4208_PreInit_Error
            Trace.TraceError("Error : " & Exception.ToString)
            Throw Exception
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreInit")
        End Try

        ' Reached only when no check returned early, so the base PreInit runs only after full
        ' success.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Shows the active explorer's current folder and then runs the component's final init
        ' tasks; any foreign exception is wrapped with AU7x4208_Init_Error.
        Dim result As Plugin.Base.AssignedUnit.ReadyState
        Dim oOlOutlook As MAPIFolder = Nothing
        Dim oFolderInfos As New Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Init")
        Trace.Indent()
        Try
            'Check the source folder and the destination folder
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            'Display the explorer
            pioCommon.displayFolder(CType(My.Component.ApplicationManager.Application.ActiveExplorer, Explorer).CurrentFolder)

            My.Component.Init.FinalTasks(Me.Resources)
        Catch exWindowsApplicationException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Exception.ErrorNumber = enuExceptionNumber.AU7x4208_Init_Error
            Trace.TraceError("Error : " & Exception.ToString)
            Throw Exception
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Init")
            oFolderInfos = Nothing
            oOlOutlook = Nothing
            oFolderInfos = Nothing
        End Try

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Init complete
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioOlInspector As Inspector = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".InitComplete")
        Trace.Indent()
        ' Now is captured before the inspectors are examined, so any task created after this
        ' instant counts as new in Test and TestComplete.
        Try
            ' Store date initial
            dDateInit = Now()

            'Parcourt tous les taches qui sont ouverte.
            For Each pioOlInspector In My.Component.ApplicationManager.Application.Inspectors
                ' Each task already open in a visible inspector gets a JALRALOR text property.
                ' getListOfNewTask skips inspector tasks that carry any user property, so these
                ' tasks are not reported as new.
                If TypeOf (pioOlInspector.CurrentItem) Is TaskItem AndAlso pioCommon.isInspectorOpened(pioOlInspector) Then
                    CType(pioOlInspector.CurrentItem, TaskItem).UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
                End If
            Next

        Catch exWindowsApplicationException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Exception.ErrorNumber = enuExceptionNumber.AU7x4208_InitComplete_Error
            Trace.TraceError("Error : " & Exception.ToString)
            Throw Exception
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".InitComplete")
        End Try
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pre TEST
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Checks Outlook's state before the test. It runs the common checks, requires an explorer,
        ' brings Outlook to the front, then requires the active explorer to show the default Tasks
        ' folder. The first non-Ok state is returned as is.
        Dim result As Plugin.Base.AssignedUnit.ReadyState
        Dim objOlMapiFolder As MAPIFolder = Nothing
        Dim objOlAppoitmentItem As AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreTest")
        Trace.Indent()
        Try
            'Exist-il une boite de dialogue ouverte ?
            result = My.Component.PreTest.CommonTasks(Me.Resources)
            If (result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return result

            ' Existe t'-il l'explorer concerné ?
            result = My.Component.PreTest.hasExplorer(Me.Resources)
            If (result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return result

            ' Si Outlook est minimisé le mettre à l'écran
            My.Component.ApplicationManager.Activate()

            ' Les fenêtres de l'explorer des tâches existent-elles ?
            result = My.Component.PreTest.hasCorrectExplorer(CType(My.Component.ApplicationManager.Application.ActiveExplorer, Explorer), OlDefaultFolders.olFolderTasks, Me.Resources)
            If (result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return result

        Catch exWindowsApplicationException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Exception.ErrorNumber = enuExceptionNumber.AU7x4208_PreTest_Error
            Trace.TraceError("Error : " & Exception.ToString)
            Throw Exception
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCurrentOlTask As TaskItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Test")
        ' The ByRef result is replaced before the Try, so the caller gets a fresh Result even when
        ' the test throws.
        Trace.Indent()

        ' Initialisation du résultat
        result = New Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' Récupération de la liste de tâches nouvellement crées
            oListTask = getListOfNewTask()

            ' Erreur, si vide
            If oListTask.Count = 0 Then
                ' An empty list is a failed attempt, not an error: the score is 0 with message
                ' Html_Response_A, and the ready state is still Ok.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                'Sortie sans erreur
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On ramène au premier plan la fenêtre dont le titre corresponds à la 1er Tache trouvée
            oCurrentOlTask = oListTask.Find(AddressOf Me.inspectorOpenened)
            ' Find returns the first task in list order whose inspector is open. Tasks found
            ' through inspectors are listed before those found only in the folder.
            If (Not oCurrentOlTask Is Nothing) Then oCurrentOlTask.GetInspector.Activate()

            ' La nouvelle tache dans outlook
            oCurrentOlTask = oListTask.Find(AddressOf findTask)

            'Si la tâche n'existe pas
            If oCurrentOlTask Is Nothing Then
                ' New tasks exist but none matches findTask: the score is 0 with message
                ' Html_Response_B, and the ready state is still Ok.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si l'inspecteur de la tâche est ouvert
            If pioCommon.isInspectorOpened(oCurrentOlTask.GetInspector) Then oCurrentOlTask.GetInspector.Activate()

            'Tout est bon !!!
            result.Score = 100
            ' A score of 100 needs at least one new task that matches subject, both dates and
            ' importance.
            result.Message = Me.Resources.HtmlWellDone


        Catch exWindowsApplicationException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Exception.ErrorNumber = enuExceptionNumber.AU7x4208_Test_Error
            Trace.TraceError("Error : " & Exception.ToString)
            Throw Exception
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Test")
        End Try
        ' Reached only after a match; the failing cases returned earlier with a score of 0.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Cleans up after the test: it restores the user parameters, then for every new task it
        ' removes the JALRALOR property, discards any open inspector and removes Jalralor items,
        ' before the final tasks run.
        Dim result As Plugin.Base.AssignedUnit.ReadyState
        Dim objOlMapiFolder As MAPIFolder = Nothing
        Dim oCurrentOlTask As TaskItem = Nothing
        Dim oCurrentOlInspector As Inspector = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".TestComplete")
        Trace.Indent()
        ' When the Outlook.Application.12 ProgID lookup returns Nothing, the whole cleanup is
        ' skipped and only the base TestComplete runs.
        Try

            ' Cible Outlook 2007
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then

                'call the class commontasks.
                result = My.Component.TestComplete.CommonTasks(Me.Resources)
                If (result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return result

                'Restore all parameters.
                My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters)

                '// Access the mapi foler.
                objOlMapiFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderTasks)

                'Récupère la liste de nouvelles taches
                oListTask = getListOfNewTask()

                '// Get task item
                For iTask As Integer = objOlMapiFolder.Items.Count To 1 Step -1
                    ' Items are indexed from Count down to 1, so removing the item at iTask leaves
                    ' the indexes not yet visited unchanged.
                    oCurrentOlTask = objOlMapiFolder.Items(iTask)

                    ' Indique la Tâche Courante au WS
                    Me.oCurrentTask = oCurrentOlTask

                    ' The list was rebuilt just above, before any JALRALOR property is deleted. A
                    ' folder task matches when its CreationTime equals that of a listed task.
                    If oListTask.Exists(AddressOf equalItem) Then

                        ' Supprimer une éventuelle propriété Jalralor
                        If Not oCurrentTask.UserProperties("JALRALOR") Is Nothing Then oCurrentTask.UserProperties("JALRALOR").Delete()

                        ' Un inspecteur est-il lié à cet item ?
                        If Not oCurrentTask.GetInspector Is Nothing Then oCurrentTask.GetInspector.Close(OlInspectorClose.olDiscard)

                        ' Retire les items Jalralor des tâches
                        pioJalralorManager.deleteJalralorItem(oCurrentTask, Me.Resources)

                    End If

                Next

                ' Fermer l'inspecteur correspondant à cet item
                For iInsp As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    ' Inspectors are walked downward too, since closing one can shrink the
                    ' collection. olDiscard closes without saving pending changes.
                    oCurrentOlInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInsp)
                    If TypeOf (oCurrentOlInspector.CurrentItem) Is TaskItem Then
                        ' oCurrentTask is reused here so that equalItem compares this inspector's
                        ' task with the new-task list.
                        oCurrentTask = oCurrentOlInspector.CurrentItem
                        If oListTask.Exists(AddressOf equalItem) Then
                            oCurrentOlInspector.Close(OlInspectorClose.olDiscard)
                        End If
                    End If
                Next

                My.Component.TestComplete.FinalTasks(Me.Resources)
            End If

        Catch exWindowsApplicationException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Exception.ErrorNumber = enuExceptionNumber.AU7x4208_TestComplete_Error
            Trace.TraceError("Error : " & Exception.ToString)
            Throw Exception
        Finally
            ' References are cleared whether or not the cleanup ran or threw.
            objOlMapiFolder = Nothing
            oCurrentOlTask = Nothing
            oCurrentOlInspector = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".TestComplete")
        End Try
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Builds the new-task list in two passes. It first takes tasks shown in open inspectors, then
    ''' tasks in the default Tasks folder. A task found in both passes is added once, because the
    ''' folder pass checks the list by CreationTime.
    ''' </summary>
    Private Function getListOfNewTask() As List(Of TaskItem)
        Dim oListNewTask As New List(Of TaskItem)
        Dim pioCurrentOlInspector As Inspector = Nothing
        Dim oCurrentOlTask As TaskItem = Nothing
        Dim objOlMapiFolder As MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".getListOfNewTask")
        Trace.Indent()

        Try
            '// Access the inspector
            For Each pioCurrentOlInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf (pioCurrentOlInspector.CurrentItem) Is TaskItem AndAlso pioCommon.isInspectorOpened(pioCurrentOlInspector) Then
                    ' An inspector task is kept only if it was created after dDateInit and has no
                    ' user property; the second condition excludes tasks marked in InitComplete.
                    oCurrentOlTask = pioCurrentOlInspector.CurrentItem
                    'Seules les tâches crées après l'initialisation du composant seront prises en compte.
                    If oCurrentOlTask.CreationTime > dDateInit And oCurrentOlTask.UserProperties.Count = 0 Then oListNewTask.Add(pioCurrentOlInspector.CurrentItem)
                End If
            Next

            ' Access the mapi foler.
            objOlMapiFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderTasks)

            '// Get task item
            For Each oCurrentOlTask In objOlMapiFolder.Items()
                ' Note la Tâche Courante à la Classe
                oCurrentTask = oCurrentOlTask

                ' Example: a task created after dDateInit, open in an inspector and saved, is
                ' added in the first pass. When the folder loop reaches it, equalItem finds the
                ' same CreationTime, so it is not added again.
                If Not oListNewTask.Exists(AddressOf equalItem) AndAlso oCurrentOlTask.CreationTime > dDateInit Then
                    oListNewTask.Add(oCurrentOlTask)
                End If
            Next
        Catch exWindowsApplicationException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewTask de la classe : " & Me.GetType.ToString, ex)
            Exception.ErrorNumber = enuExceptionNumber.AU7x4208_getListOfNewTask_Error
            Trace.TraceError("Error : " & Exception.ToString)
            Throw Exception
        Finally
            objOlMapiFolder = Nothing
            oCurrentOlTask = Nothing
            pioCurrentOlInspector = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".getListOfNewTask")
        End Try
        ' May return an empty list, which Test scores as 0.
        Return oListNewTask
    End Function

#Region "Delegate"

    ''' <summary>
    ''' Compare la tâche avec la Tâche Courante
    ''' </summary>
    Private Function equalItem(ByVal item As TaskItem) As Boolean
        ' Identity rests on CreationTime alone, so two distinct tasks created at the same instant
        ' compare as equal. oCurrentTask must be set before the call.
        If item.CreationTime = Me.oCurrentTask.CreationTime Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Inspecteur ouvert ?
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As TaskItem) As Boolean

        ' Used by Test to pick the first listed task whose inspector isInspectorOpened reports as
        ' open.
        If pioCommon.isInspectorOpened(item.GetInspector) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Predicate for the expected task. A Nothing subject returns False before ToLower is called,
    ''' so tasks without a subject never match.
    ''' </summary>
    Private Function findTask(ByVal item As TaskItem) As Boolean
        If item.Subject Is Nothing Then Return False
        'Si le subject est renseigné, effectue le test du subject (on se protège des bugs WS/Versionning)
        If ((item.Subject.ToLower = Me.Resources.GetStringValue("subject_task").ToLower) And (item.StartDate = Today.AddDays(1)) And (item.DueDate = Today.AddDays(3)) And (item.Importance = OlImportance.olImportanceHigh)) Then Return True
        ' Example: a task matches when its subject equals subject_task in any letter case, it
        ' starts on Today plus one day, it is due on Today plus three days and its importance is
        ' high. Run on a Monday, start must be Tuesday and due Thursday. Both dates compare with =
        ' against Today, whose time is midnight.
        Return False
    End Function

#End Region

End Class
