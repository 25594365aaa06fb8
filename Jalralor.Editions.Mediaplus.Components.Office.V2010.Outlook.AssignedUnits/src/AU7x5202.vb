' Runs one graded Outlook exercise as a lifecycle of phases, each passing its outcome back as a
' ReadyState. The preparation phases check the Outlook session and save the user's settings. They
' then copy a source file into the personal path, create the Jalralor folder and its items under
' the Inbox, and apply a shared view. The test phase copies the folder's current view and scores
' it by whether the items are grouped or sorted on the sender name field. The final phase restores
' the saved settings. Each phase either returns a non-Ok state early or rethrows failures as
' WindowsApplicationException.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU7x5202
    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and read back by RestoreParamUser in TestComplete, so the
    ''' same instance must live across the whole lifecycle.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Creates and looks up the Jalralor folder under the Inbox; Init, PreTest and Test each fetch
    ''' the folder through it.
    ''' </summary>
    Private pioJalralorManager As JalralorFolderManager
    ''' <summary>
    ''' Shared helper for showing explorers and folders, running command bar controls and emptying
    ''' the folder.
    ''' </summary>
    Private pioCommon As Tools.Common
    Private pioDialogBox As DialogBox

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Each value is assigned to the ErrorNumber of the wrapped exception raised by the matching
    ''' phase or helper, so a logged error points to where it came from.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5202_PreInit_Error = 2224282
        AU7x5202_Init_Error = 2224283
        AU7x5202_InitComplete_Error = 2224284
        AU7x5202_PreTest_Error = 2224285
        AU7x5202_Test_Error = 2224286
        AU7x5202_TestComplete_Error = 2224287
        AU7x5202_isCorrectGroupField_Error = 2224489
        AU7x5202_isSortedGroupField_Error = 2224644
    End Enum

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Builds every helper once per instance, so all lifecycle phases work on the same objects.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Creer toute les ressources.
        pioUserParameters = New UserParameters()
        pioJalralorManager = New JalralorFolderManager()
        pioCommon = New Tools.Common()
        pioDialogBox = New DialogBox()

    End Sub

#End Region

#Region "Properties"

    Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths; the CType in the getter throws if
    ''' the stored object is of another type.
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

#Region "Methods"

#Region "Lifecycle"

    ''' <summary>
    ''' Stops at the first check that is not Ok and returns that state as is, so the later steps and
    ''' the base PreInit do not run.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim ioReadyString As ReadyState
            'With Outlook application, Resource PreInitialization is useless.

            ioReadyString = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

            ioReadyString = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            ioReadyString = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

            ' Saves the user's parameters before the explorer is changed; TestComplete puts them
            ' back from this same object.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Opens the Inbox in a maximized explorer so the later phases have an active explorer
            ' to work with.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch exWin As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw rethrows the exception with its original stack and keeps it from being
            ' wrapped a second time.
            Throw

        Catch ex As Exception

            Dim exMe As WindowsApplicationException

            ' Any other failure is wrapped with the phase's error number, logged, and then thrown;
            ' the original exception is kept as the inner exception.
            exMe = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            exMe.ErrorNumber = enuExceptionNumber.AU7x5202_PreInit_Error

            Trace.TraceError("Error : " & exMe.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw exMe

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Only reached when every step succeeded; the base class decides the final ready state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' The file copy, folder creation and item creation must succeed in this order, because the
    ''' items are created in the folder returned by the lookup.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim ioFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            Dim ioFileInfos As FileInfos
            Dim ioFolderInfos As FolderInfos

            ' Source and destination folders come from the component paths; the destination is the
            ' resource-dependent personal path.
            ioFolderInfos = New FolderInfos()
            ioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The file names come from resources, so a missing key surfaces here as a wrapped Init
            ' error.
            ioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileInfos)

            FileSystem.FileCopy(ioFolderInfos)

            ' The folder is created first and then fetched separately; the fetched reference is
            ' the one passed to item creation and display.
            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
            ioFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)

            pioJalralorManager.createJalralorItems(ioFolder, Resources, Paths)
            pioCommon.displayFolder(ioFolder)

            My.Component.Init.FinalTasks(Resources)

        Catch exWin As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim exMe As WindowsApplicationException

            exMe = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exMe.ErrorNumber = enuExceptionNumber.AU7x5202_Init_Error

            Trace.TraceError("Error : " & exMe.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw exMe

        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState

        Dim ioCommand As Microsoft.Office.Core.CommandBarControl = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim bTestExecuteControl As Boolean
            Dim sViewTemp As String

            ' The current view is copied to a view named JALRALOR, saved for everyone on this
            ' folder, and that copy is then applied, so the following changes affect the copy.
            sViewTemp = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Copy("JALRALOR", Microsoft.Office.Interop.Outlook.OlViewSaveOption.olViewSaveOptionThisFolderEveryone)
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views("JALRALOR").Apply()
            ' The control is looked up by numeric ID; if it is missing, nothing is executed and
            ' the method moves on.
            ioCommand = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 7623)

            If Not ioCommand Is Nothing Then
                bTestExecuteControl = pioCommon.executeControl(ioCommand)
                ' A second control ID is tried only when the first control exists but
                ' executeControl reports failure.
                If (Not bTestExecuteControl) Then
                    ioCommand = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 7631)
                    If Not ioCommand Is Nothing Then
                        pioCommon.executeControl(ioCommand)
                    End If
                End If
            End If

            ' Assumes the current view is a table view; any other view type makes the cast throw,
            ' which is wrapped as an InitComplete error.
            CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView, Microsoft.Office.Interop.Outlook.TableView).ShowItemsInGroups = True

            pioCommon.emptyTheFolder(Resources, Paths)

        Catch exWin As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim exMe As WindowsApplicationException

            exMe = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exMe.ErrorNumber = enuExceptionNumber.AU7x5202_InitComplete_Error

            Trace.TraceError("Error : " & exMe.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw exMe

        Finally

            ' Drops the reference to the COM control whether or not the steps succeeded.
            ioCommand = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' The checks run in dependency order: the session and explorer first, then folder existence,
    ''' before the folder's active state and item count are examined.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim ioFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim ioItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim ioReadyString As ReadyState
            ioReadyString = My.Component.PreTest.CommonTasks(Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

            ioReadyString = My.Component.PreTest.hasExplorer(Me.Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

            ' The Outlook application is activated before the folder is looked up and checked.
            My.Component.ApplicationManager.Activate(False)

            ioFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)

            ioReadyString = My.Component.PreTest.JalralorFolderExists(ioFolder, Me.Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

            ioReadyString = My.Component.PreTest.isJalralorFolderActive(ioFolder, Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

            ioReadyString = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(ioFolder, Me.Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

        Catch exWin As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim exMe As WindowsApplicationException

            exMe = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            exMe.ErrorNumber = enuExceptionNumber.AU7x5202_PreTest_Error

            Trace.TraceError("Error : " & exMe.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw exMe

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The score is read from a private copy of the folder's current view, so the user's own view
    ''' is never changed by the test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim ioFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim ioExplorerView As Microsoft.Office.Interop.Outlook.TableView = Nothing
        Dim ioTempView As Microsoft.Office.Interop.Outlook.TableView = Nothing
        Dim bAutomaticGroup As Boolean
        Dim bIsCorrectGroupFieldOk As Boolean = False
        Dim bIsSortedGroupFieldOk As Boolean = False

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A new result is handed back through the ByRef parameter before any work starts, so the
        ' caller always receives a fresh object.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ioFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)

            ioExplorerView = ioFolder.CurrentView

            ' The copy is saved for this folder and this user only, and it is applied so its
            ' grouping and sort settings can be read.
            ioTempView = ioExplorerView.Copy("JALRALORView", Microsoft.Office.Interop.Outlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)
            ioTempView.Apply()

            bAutomaticGroup = ioTempView.AutomaticGrouping
            bIsCorrectGroupFieldOk = isCorrectGroupField(ioTempView)
            bIsSortedGroupFieldOk = isSortedGroupField(ioTempView)
            ' The user's view is reapplied and the temporary copy deleted before scoring; only the
            ' three flags read above are used after this point.
            ioExplorerView.Apply()
            ioTempView.Delete()

            ' Fails when the first group field is not a sender field and the view is not sorted on
            ' the sender alone. For example, a view grouped by subject gives False for both flags
            ' and leads to response A.
            If bIsCorrectGroupFieldOk = False And bIsSortedGroupFieldOk = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A view sorted only by sender, with automatic grouping turned off, scores 0 with
            ' response B. The same sort with automatic grouping turned on falls through to 100.
            If bAutomaticGroup = False And bIsSortedGroupFieldOk = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached when the first group field is a sender field, or when the view is sorted by
            ' sender with automatic grouping on.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exWin As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim exMe As WindowsApplicationException

            exMe = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            exMe.ErrorNumber = enuExceptionNumber.AU7x5202_Test_Error

            Trace.TraceError("Error : " & exMe.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw exMe

        Finally
            ' Releases the COM references on every path, including the early returns above.
            ioFolder = Nothing
            ioExplorerView = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        ' Unlike the other phases, Test reports Ok itself instead of calling the base
        ' implementation.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim ioReadyString As ReadyState
            ioReadyString = My.Component.TestComplete.CommonTasks(Resources)
            If Not ioReadyString.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return ioReadyString
            End If

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            My.Component.TestComplete.FinalTasks(Resources)

        Catch exWin As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim exMe As WindowsApplicationException

            exMe = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exMe.ErrorNumber = enuExceptionNumber.AU7x5202_TestComplete_Error

            Trace.TraceError("Error : " & exMe.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw exMe

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns True only when the first grouping level uses one of the two accepted schema names.
    ''' With no grouping at all, the If is skipped and the function returns its default value of
    ''' False.
    ''' </summary>
    Private Function isCorrectGroupField(ByVal oView As Microsoft.Office.Interop.Outlook.TableView) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isCorrectGroupField")

        Try
            If oView.GroupByFields.Count > 0 Then
                ' Outlook collections start at index 1, so only the outermost group level is
                ' checked. Or evaluates both comparisons, and either match is enough.
                If oView.GroupByFields(1).ViewXMLSchemaName = "urn:schemas:httpmail:fromname" Or oView.GroupByFields(1).ViewXMLSchemaName = "http://schemas.microsoft.com/mapi/proptag/0x0042001f" Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch exWin As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectGroupField")

            Throw
        Catch ex As Exception

            Dim exMe As WindowsApplicationException

            exMe = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exMe.ErrorNumber = enuExceptionNumber.AU7x5202_isCorrectGroupField_Error

            Trace.TraceError("Error : " & exMe.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectGroupField")

            Throw exMe

        End Try

    End Function

    ''' <summary>
    ''' Returns True only for an ungrouped view with exactly one sort field, and that field is the
    ''' sender name. Every other case falls through to the default False.
    ''' </summary>
    Private Function isSortedGroupField(ByVal oView As Microsoft.Office.Interop.Outlook.TableView) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isSortedGroupField")

        Try
            ' Any grouping makes this False, so isCorrectGroupField and this function are never
            ' True at the same time.
            If oView.GroupByFields.Count = 0 Then
                ' A view sorted on sender plus a second key has two sort fields and therefore does
                ' not count.
                If oView.SortFields.Count = 1 Then
                    If oView.SortFields(1).ViewXMLSchemaName = "urn:schemas:httpmail:fromname" Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If

        Catch exWin As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "isSortedGroupField")

            Throw
        Catch ex As Exception

            Dim exMe As WindowsApplicationException

            exMe = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exMe.ErrorNumber = enuExceptionNumber.AU7x5202_isSortedGroupField_Error

            Trace.TraceError("Error : " & exMe.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "isSortedGroupField")

            Throw exMe

        End Try

    End Function

#End Region

#End Region

End Class
