' Runs one assessment exercise in Outlook through ordered lifecycle phases. PreInit checks the
' application, records user settings and the kind of default store. Init builds the contacts
' folder and its items, and InitComplete creates and opens a tagged task. PreTest checks the
' environment, Test scores whether recipients were added to the task, and TestComplete restores
' settings and deletes the task. The phases share state: pioUserParameters goes from PreInit to
' TestComplete, hwndTopMost from InitComplete to PreTest, and the resource manager's
' DefaultStoreType from PreInit to HtmlQuery and Test. Each phase traces its entry and exit and
' turns unexpected exceptions into numbered WindowsApplicationException errors.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Imports OutlookTools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools


Friend Class AU7x4209
    Inherits V1.AssignedUnit.Manager

#Region "Private variables"

    ''' <summary>
    ''' QuickSearchDialogBox and SaveParamUser fill this instance in PreInit, and RestoreParamUser
    ''' gets it back in TestComplete, so the same object must last for the whole lifecycle of this
    ''' unit.
    ''' </summary>
    Private pioUserParameters As New OutlookTools.UserParameters
    ''' <summary>
    ''' Creates and finds the contacts folder and its items in Init, finds the folder again in
    ''' PreTest, and finds and deletes the tagged task in TestComplete.
    ''' </summary>
    Private pioJalralorManager As New OutlookTools.JalralorFolderManager
    Private pioCommon As New OutlookTools.Common
    Private pioDialogBox As New OutlookTools.DialogBox

    ''' <summary>
    ''' Main window handle of the Outlook process, taken just after the task inspector is activated
    ''' in InitComplete. PreTest passes it to isActiveWindow, so it is zero if InitComplete has not
    ''' run.
    ''' </summary>
    Private hwndTopMost As IntPtr
    Private pieStateStore As enuStoreType

#End Region

#Region "Property"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base field pioPaths. The getter casts with CType, so if that field
    ''' holds an incompatible type it throws an InvalidCastException instead of returning Nothing.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Resources"
    ''' <summary>
    ''' Adds a store-type setting to the base resource manager so that HtmlQuery can offer a
    ''' different question text when the session has no Exchange store.
    ''' </summary>
    Public Class ResourceManager
        Inherits V1.AssignedUnit.ResourceManager

#Region "Private variables"

        ''' <summary>
        ''' Starts as Exchange. PreInit only ever changes it to None or OtherAccount, so it stays
        ''' Exchange when the default store is an Exchange store.
        ''' </summary>
        Private pieStateStore As enuStoreType = enuStoreType.Exchange

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' Only None gets the alternative text. Exchange and OtherAccount both read the
                ' Html_Query resource.
                If DefaultStoreType = enuStoreType.None Then
                    Return MyBase.GetStringValue("Html_Query_NotExchange")
                Else
                    Return MyBase.GetStringValue("Html_Query")
                End If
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

#Region "Constructor"

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

#End Region

    End Class
    ''' <summary>
    ''' PreInit and Test cast pioResources to the nested ResourceManager, so this must run before
    ''' them or those casts throw. The resource key is the runtime type name.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub
#End Region

#Region "Exceptions"

    ''' <summary>
    ''' One code per lifecycle phase, stored in ErrorNumber on wrapped exceptions so callers can
    ''' tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4209_PreInit_Error = 2043946
        AU7x4209_Init_Error = 2043947
        AU7x4209_InitComplete_Error = 2043948
        AU7x4209_PreTest_Error = 2043949
        AU7x4209_Test_Error = 2043950
        AU7x4209_TestComplete_Error = 2043951
    End Enum

#End Region

#Region "Pre Init method"

    ''' <summary>
    ''' Each check returns the first non-Ok state right away. For example, if a dialog box is still
    ''' open, it returns at IsDialogBoxClosed, and the user parameters are never saved nor the
    ''' explorer shown.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try
            Dim objReady As AssignedUnit.ReadyState

            objReady = My.Component.PreInit.IsValidApplication(Resources)
            If objReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

            objReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If objReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

            ' Runs before SaveParamUser, and both work on the same pioUserParameters instance.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            objReady = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If objReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

            '----- Check if a Microsoft Exchange account exists
            If (My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange) _
                    And My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                ' Sets None only when the default store is not Exchange and the session has no
                ' accounts. With the same store and two accounts, the next block sets OtherAccount
                ' instead. An Exchange default store matches neither block and stays Exchange.
                CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If
            '----- Check if a Microsoft Exchange account exists
            If (My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange) _
                    And My.Component.ApplicationManager.Application.Session.Accounts.Count > 0 Then
                CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If

            ' Runs after the store type is decided, so every early return above skips saving the
            ' parameters.
            Call My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            '----- Display explorer or inspector
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Resources)

        Catch exWinApp As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged so the error number set
            ' deeper down is kept. All other exceptions are wrapped with this phase's number.
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU7x4209_PreInit_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            Throw exWindowsApplication
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        ' Reached only when every check above returned Ok, so the base class result decides the
        ' final state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init method"

    ''' <summary>
    ''' Creates the folder under the default Contacts folder, looks it up again to get a MAPIFolder
    ''' reference, fills it with items, exposes it as an address book and refreshes the current
    ''' view.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        'Objects
        Dim infos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objFolderJalralor As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try
            '----- Declare the infos object and set parameters
            infos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            infos.SourceFolder = Paths.SourceFilePath
            infos.DestinationFolder = Paths(Resources)

            '----- Création et denfinition du dossier JALRALOR
            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)
            ' The lookup follows creation so the reference points at the folder just made. PreTest
            ' uses the same call to find it later.
            objFolderJalralor = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)

            '----- Create Jalralor Items with the desired categories
            pioJalralorManager.createJalralorItems(objFolderJalralor, Resources, Paths)

            '----- On affiche le dossier
            objFolderJalralor.ShowAsOutlookAB = True
            ' Needs an active explorer, which PreInit opened maximized on the Tasks folder.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Resources)
        Catch exWinApp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU7x4209_Init_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            Throw exWindowsApplication
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            infos = Nothing
        End Try

        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete Method"

    ''' <summary>
    ''' Creates the task that the user must work on. Dates are relative to Today, so on day D it
    ''' starts on D+1 and is due on D+3, with high importance.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Dim objTemp As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Try

            objTemp = CType(My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem), Microsoft.Office.Interop.Outlook.TaskItem)
            objTemp.Subject = Resources.GetStringValue("subject_task")
            objTemp.StartDate = Today.AddDays(1)
            objTemp.DueDate = Today.AddDays(3)
            objTemp.Importance = Microsoft.Office.Interop.Outlook.OlImportance.olImportanceHigh
            ' The "JALRALOR" user property tags this task. PreTest and Test find the task in the
            ' open inspector by that name, and TestComplete finds it in the Tasks folder, so the
            ' name must change in all four places together.
            objTemp.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            ' Saving before Display puts the task into the Tasks folder, where TestComplete later
            ' looks for it by its tag.
            objTemp.Save()
            objTemp.Display()
            objTemp.GetInspector.Activate()
            ' Taken after Activate so the stored handle matches the window state that PreTest
            ' checks with isActiveWindow.
            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

        Catch exWinApp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU7x4209_InitComplete_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            Throw exWindowsApplication
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest Method"

    ''' <summary>
    ''' Checks run in order and each returns the first non-Ok state. Outlook is activated before the
    ''' tagged task is looked up in the inspector, and the folder checks come last.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        'Objects
        Dim objFolderJalralor As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim objReady As AssignedUnit.ReadyState
        Dim objTemp As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Try
            '----- Add here the differents test that must be validated before testing the assigned unit.
            '----- It can be : File exists / Folder exists / Window displayed etc ...

            '----- Teste if Windows exist
            objReady = My.Component.PreTest.CommonTasks(Resources)
            If objReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

            '----- Test if a Outlook Explorer is opened
            objReady = My.Component.PreTest.hasExplorer(Resources)
            If objReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

            '---- Active Outlook
            My.Component.ApplicationManager.Activate()

            '---- Get the outlook task item tagged JALRALOR from the inspector
            objTemp = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem), Microsoft.Office.Interop.Outlook.TaskItem)

            ' The inspector lookup result goes straight to isObjectOpened, which decides whether
            ' the task is still open.
            objReady = My.Component.PreTest.isObjectOpened(objTemp, Resources)
            If objReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

            objReady = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            If objReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

            objFolderJalralor = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)

            '----- Verify if the JALRALOR contacts folder exists
            objReady = My.Component.PreTest.JalralorFolderExists(objFolderJalralor, Resources)
            If objReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

            '----- Check if the number expected of Business Card
            objReady = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(objFolderJalralor, Resources)
            If objReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return objReady
            End If

        Catch exWinApp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU7x4209_PreTest_Error
            Trace.TraceError("Error : " + exWindowsApplication.ToString)
            Throw exWindowsApplication
        Finally
            ' Releases the COM references on every path, including early returns and exceptions.
            objTemp = Nothing
            objFolderJalralor = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test Method"

    ''' <summary>
    ''' Scoring: a store type of None gives 0 with the non-Exchange message and never touches the
    ''' task. A task with zero recipients gives 0, and any recipient gives 100. For example,
    ''' assigning the task to one person makes Recipients.Count 1 and the score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        ' Object
        Dim objTemp As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        ' Created before the Try, so the ByRef result is replaced even when an exception is thrown
        ' later.
        result = New Result
        Try
            'Teste if we have Exchange store
            If CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None Then
                result.Score = 0
                result.Message = CType(pioResources, ResourceManager).GetStringValue("Html_Response_A_NotExchange")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '---- Get the outlook task item tagged JALRALOR from the inspector
            objTemp = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem), Microsoft.Office.Interop.Outlook.TaskItem)
            ' Saves the inspector's current edits to the item before its Recipients collection is
            ' counted.
            objTemp.Save()

            '-- Check the number of recipient
            If objTemp.Recipients.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exWinApp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU7x4209_Test_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            Throw exWindowsApplication
        Finally
            objTemp = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        ' Always reports Ok. The outcome of the exercise is carried by result.Score and
        ' result.Message, not by the ready state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete Method"

    ''' <summary>
    ''' All cleanup runs only when that ProgId resolves. Otherwise the method goes straight to the
    ''' base class result, and the user parameters and the task are left as they are.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Dim objReady As AssignedUnit.ReadyState
        Dim objTemp As Microsoft.Office.Interop.Outlook.TaskItem = Nothing

        Try

            ' Returns early if the common tasks are not Ok, before the parameters are restored or
            ' the task deleted.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                objReady = My.Component.TestComplete.CommonTasks(Resources)
                If objReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return objReady
                End If

                ' Puts back the settings that PreInit captured in the same pioUserParameters
                ' instance.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                'Suppression de la tâche JALRALOR créée précédemment dans le dossier des tâches
                objTemp = CType(pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)), Microsoft.Office.Interop.Outlook.TaskItem)
                ' The task is looked up in the Tasks folder, not through the inspector, so it is
                ' found whether or not it is still open. If it is open, its inspector is closed
                ' with olDiscard, which drops unsaved edits without a prompt, before the item is
                ' deleted.
                If objTemp IsNot Nothing Then
                    If objTemp.GetInspector IsNot Nothing Then objTemp.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    pioJalralorManager.deleteJalralorItem(objTemp, Resources)
                End If

                ' Runs only after the task has been handled, whether or not it was found.
                My.Component.TestComplete.FinalTasks(Resources)
            End If

        Catch exWinApp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU7x4209_TestComplete_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            Throw exWindowsApplication
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Store kind detected in PreInit: None means no Exchange store and no accounts, OtherAccount
    ''' means no Exchange store but at least one account, and Exchange is the default.
    ''' </summary>
    Friend Enum enuStoreType
        None
        Exchange
        OtherAccount
    End Enum


End Class
