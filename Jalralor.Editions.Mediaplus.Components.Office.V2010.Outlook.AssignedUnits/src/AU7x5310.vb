' An Outlook exercise that has the user add a recipient to a prepared task and then scores the
' result. PreInit records what kind of default store and accounts the session has and opens the
' Tasks folder. Init builds the Jalralor contacts folder and exposes it as an address book.
' InitComplete creates and opens a task tagged with a JALRALOR user property and resolves the list
' of accepted recipient names. PreTest and Test find that task again through its open window; Test
' scores 100 only if one of its recipients matches an accepted name. TestComplete restores the
' user's settings and deletes the tagged task, so the phases must run in that order.
Imports Jalralor.Editions.Common

Friend Class AU7x5310
    Inherits AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' Saved by PreInit and handed back to RestoreParamUser in TestComplete, so the same instance
    ''' must live across all phases.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Main window handle of the Outlook process, captured at the end of InitComplete after the
    ''' task window is open, and handed to isActiveWindow in PreTest.
    ''' </summary>
    Private hwndTopMost As IntPtr
    Private pieStateStore As enuStoreType

    Private sNameRecipient As String            'Correspond au nom d'un contact recupere a partir de la classe Recipient grace a un Predicate
    Private tlistRecipients As List(Of String)  'Contient les noms des destinataires attendus
#End Region
#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Method"
    ''' <summary>
    ''' Each check returns early with its own non-Ok ready state, so later checks and the setup
    ''' steps run only when every earlier check passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

            readyState = My.Component.PreInit.IsValidApplication(Resources)
            'Si reponse "Non" à IsValidApplication, sortie de PreInit
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            'Si reponse "Non" à IsDialogBoxClosed, sortie de PreInit
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            readyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            'Si defaut dans les tâches communes, sortie de PreInit
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'Si le magasin par défaut n'est pas Exchange et qu'il n'y a pas de compte
            If (My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count = 0) Then
                ' Store classification. A non-Exchange default store with 0 accounts becomes None,
                ' and one with, say, 2 accounts becomes OtherAccount. An Exchange store matches
                ' neither test and keeps the Exchange value set when the nested ResourceManager is
                ' created.
                CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If
            'Si le magasin par défaut n'est pas Exchange et qu'il y a au moins un compte
            If (My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count > 0) Then
                CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If

            'Sauvegarde des parametres utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Leaves the user in the Tasks folder, maximized, where the exercise task will later
            ' be created.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            ' Exceptions already wrapped are rethrown unchanged after closing the trace. Anything
            ' else is wrapped below with this phase's error number, so callers always receive a
            ' WindowsApplicationException.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim err As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x5310_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw err
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when the whole sequence ran without an early exit or
        ' exception.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objJalralorManager As New Tools.JalralorFolderManager
        Dim ofdDossier As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            'Creation du dossier et des elements
            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)

            ' Read back right after creation because createJalralorItems and the address-book flag
            ' need the folder object itself.
            ofdDossier = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)

            pioJalralorManager.createJalralorItems(ofdDossier, Resources, Me.Paths)
            ' Shows the Jalralor contacts in the Outlook address book, so they can be chosen when
            ' adding task recipients.
            ofdDossier.ShowAsOutlookAB = True

            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim err As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x5310_Init_Error
            Trace.TraceError("Error : " & err.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw err
        Finally
            ' Only drops the local references; the folder itself stays in the mailbox for PreTest
            ' to check.
            objJalralorManager = Nothing
            ofdDossier = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTaskItem As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The created task is the object the user works on; the checks in PreTest, Test and
            ' TestComplete all look it up by its JALRALOR tag.
            oTaskItem = CType(My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem), Microsoft.Office.Interop.Outlook.TaskItem)
            oTaskItem.Subject = Resources.GetStringValue("subject_task")

            ' Dates are relative to the run day: the task starts one day after today and is due
            ' three days after, a two-day span.
            oTaskItem.StartDate = Today.AddDays(1)
            oTaskItem.DueDate = Today.AddDays(3)
            oTaskItem.Importance = Microsoft.Office.Interop.Outlook.OlImportance.olImportanceHigh
            ' The JALRALOR user property tags this task. PreTest and Test find it through its open
            ' inspector, and TestComplete finds it in the Tasks folder to delete it.
            oTaskItem.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            ' Saved before Display so the tagged item already exists in the Tasks folder, where
            ' TestComplete searches for it.
            oTaskItem.Save()
            oTaskItem.Display()

            Dim inspector As Microsoft.Office.Interop.Outlook.Inspector
            inspector = CType(oTaskItem.GetInspector, Microsoft.Office.Interop.Outlook.Inspector)
            ' Brings the task window to the front so the user starts in it.
            inspector.Activate()

            ' Accepted names come from the resources: an "item-count" of 2 reads "item-1" and
            ' "item-2" and stores each resolved contact name. A count of 0 leaves the list empty,
            ' so Test can never pass; a non-numeric count makes CInt throw and ends in the
            ' InitComplete error.
            tlistRecipients = New List(Of String)
            For i As Integer = 1 To CInt(Resources.GetStringValue("item-count"))
                tlistRecipients.Add(pioJalralorManager.getUserContactResolveName(Resources.GetStringValue("item-" & i.ToString), Resources))
            Next

            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim err As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x5310_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw err
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim folderInfos As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oTaskItem As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Same early-exit pattern as PreInit: each failed check returns its ready state
            ' straight away.
            readyState = My.Component.PreTest.CommonTasks(Resources)
            'Si reponse "Non" à CommonTasks, sortie de PreTest
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.hasExplorer(Resources)
            'Si l'Explorer d'Outlook est réduit, sortie de PreTest
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The task is found through its open window, not the folder, so isObjectOpened below
            ' can tell whether the user closed it.
            oTaskItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem), Microsoft.Office.Interop.Outlook.TaskItem)

            readyState = My.Component.PreTest.isObjectOpened(oTaskItem, Resources)
            'Si la tâche n'est pas ouverte, sortie de PreTest
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If


            ' Compares the foreground window with the handle captured in InitComplete.
            readyState = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            'Si la fenêtre d'Outlook n'est pas au premier plan, sortie de PreTest
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            folderInfos = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)

            readyState = My.Component.PreTest.JalralorFolderExists(folderInfos, Resources)
            'Le dossier n'existe pas, sortie de PreTest
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' Guards against the user having added or removed contacts in the Jalralor folder
            ' before the test runs.
            readyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(folderInfos, Resources)
            'Si il n'y a pas le bon nombre d'éléments dans le Dossier Jalralor, sortie de PreTest
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim err As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x5310_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw err
        Finally
            oTaskItem = Nothing
            folderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTaskItem As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Created before the Try so the ByRef result is always assigned, even when a check returns
        ' early.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' With no account the task cannot be assigned, so the score is 0 with its own message,
            ' and the task is never looked up.
            If CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotExchange")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oTaskItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem), Microsoft.Office.Interop.Outlook.TaskItem)
            ' Commits the user's edits to the task before its recipients are checked.
            oTaskItem.Save()
            If Not hasCorrectRecipient(oTaskItem) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when at least one recipient matched an accepted name; one matching
            ' recipient among several is enough.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim err As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x5310_Test_Error
            Trace.TraceError("Error : " & err.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw err
        Finally
            oTaskItem = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTaskItem As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Cleanup runs only if the common checks succeed; otherwise the tagged task and user
            ' settings are left as they are.
            readyState = My.Component.TestComplete.CommonTasks(Resources)
            'Si reponse "Non" à CommonTasks, sortie de TestComplete
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            ' Searched in the default Tasks folder rather than through an inspector, so the task
            ' is found even when its window was closed. A Nothing result skips deletion.
            oTaskItem = CType(pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)), Microsoft.Office.Interop.Outlook.TaskItem)
            If Not oTaskItem Is Nothing Then
                If pioCommon.isInspectorOpened(oTaskItem.GetInspector) Then
                    ' Closing with discard drops any unsaved edits in the open window before the
                    ' item is deleted.
                    oTaskItem.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                End If
                pioJalralorManager.deleteJalralorItem(oTaskItem, Resources)
            End If

            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x5310_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw err
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Walks the task's recipients in order and returns True at the first whose name is in
    ''' tlistRecipients; a task with no recipients returns False. It needs the list built in
    ''' InitComplete.
    ''' </summary>
    Public Function hasCorrectRecipient(ByVal oTask As Microsoft.Office.Interop.Outlook.TaskItem) As Boolean
        For Each oRecipient As Microsoft.Office.Interop.Outlook.Recipient In oTask.Recipients
            ' The predicate passed to Exists takes only the list element, so the name being sought
            ' is handed over through this field and read back in findRecipient.
            sNameRecipient = oRecipient.Name
            If tlistRecipients.Exists(AddressOf findRecipient) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Exists: compares one accepted name with the recipient name stored by
    ''' hasCorrectRecipient, using VB string equality.
    ''' </summary>
    Public Function findRecipient(ByVal pisNameRecipient As String) As Boolean
        If pisNameRecipient = sNameRecipient Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        ' The store-type checks in PreInit and Test cast pioResources to the nested
        ' ResourceManager, so the manager must be created here with this class's name.
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub
#End Region

#Region "ResourceManager"
    ''' <summary>
    ''' Adds the default-store classification to the base resource manager, so the store type
    ''' travels with the resources and can change which texts are used.
    ''' </summary>
    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

#Region "Attributes"
        ''' <summary>
        ''' Starts at Exchange; PreInit only ever lowers it to None or OtherAccount.
        ''' </summary>
        Private pieStateStore As enuStoreType = enuStoreType.Exchange
#End Region

#Region "Properties"
        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' When the session has no account, the query text shown to the user is replaced by
                ' its NotExchange variant; OtherAccount and Exchange share the normal text.
                If Me.DefaultStoreType = enuStoreType.None Then
                    Return Me.GetStringValue("Html_Query_NotExchange")
                End If
                Return Me.GetStringValue("Html_Query")
            End Get
        End Property

        Public Property DefaultStoreType() As enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(ByVal value As enuStoreType)
                pieStateStore = value
            End Set
        End Property
#End Region
    End Class
#End Region

#Region "Enumeration"
    ''' <summary>
    ''' One error number per phase, set on the wrapped exception so a failure can be traced back to
    ''' the phase that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5310_PreInit_Error = 2224441
        AU7x5310_Init_Error = 2224442
        AU7x5310_InitComplete_Error = 2224443
        AU7x5310_PreTest_Error = 2224444
        AU7x5310_Test_Error = 2224445
        AU7x5310_TestComplete_Error = 2224446
    End Enum

    ''' <summary>
    ''' None means a non-Exchange default store with no account, the only value that changes the
    ''' query text and forces a 0 score.
    ''' </summary>
    Friend Enum enuStoreType
        None = 0
        Exchange = 1
        OtherAccount = 2
    End Enum
#End Region
End Class
