' Runs one scored Outlook exercise through the plugin's lifecycle phases: PreInit validates the
' application and its dialogs, saves the user's settings and records what kind of default store
' the session has. Init and PreTest set up the explorer and activate the application, and Test
' scores 100 or 0 depending on whether a named dialog and a named tab window inside it are open.
' TestComplete restores the saved settings. PreInit writes the store type to the nested
' ResourceManager, and both Test and HtmlQuery read it from there, so SetResource must run before
' the phases. Each phase rethrows WindowsApplicationException as it is and wraps any other
' exception with its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Friend Class AU7x5402
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' PreInit picks a value from here, and it controls both the query text and the early zero
    ''' score in Test.
    ''' </summary>
    Friend Enum enuStoreType
        None = 0
        Exchange = 1
        OtherAccount = 2
    End Enum

    ''' <summary>
    ''' Init reads SourceFilePath and FullPersonalPath from this value, so it must be assigned
    ''' before Init runs.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' The same instance is filled in PreInit by QuickSearchDialogBox and SaveParamUser, and
    ''' TestComplete later hands it to RestoreParamUser, so it carries the user's settings across
    ''' phases.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Test uses this to look up window handles by name.
    ''' </summary>
    Private pioDialogBox As New Tools.DialogBox

#Region " Phases "
    '--------------------------------------------------------------------------------
    ' Enumerate the different exceptions numbers.
    '--------------------------------------------------------------------------------
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own consecutive value, so an error number shows which phase wrapped
        ''' the failure.
        ''' </summary>
        AU7x5402_PreInit_Error = 2224525
        AU7x5402_Init_Error = 2224526
        AU7x5402_InitComplete_Error = 2224527
        AU7x5402_PreTest_Error = 2224528
        AU7x5402_Test_Error = 2224529
        AU7x5402_TestComplete_Error = 2224530
    End Enum

    '--------------------------------------------------------------------------------
    ' PreInit
    '--------------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        ' The trace opened here is closed before each rethrow in the catch blocks, and on the
        ' normal exit at the end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Check state
            Dim pioResult As ReadyState
            ' The validity and dialog checks run first, and any state other than OK is returned at
            ' once, before settings are saved or windows are changed.
            pioResult = My.Component.PreInit.IsValidApplication(Resources)
            If Not pioResult.ReadyState = ReadyState.EnuReadyState.OK Then Return pioResult

            'Verifie que les boites de dialogue sont fermées
            pioResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not pioResult.ReadyState = ReadyState.EnuReadyState.OK Then Return pioResult


            'Recherche rapide des boites de dialogue 
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)


            'Check state
            pioResult = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not pioResult.ReadyState = ReadyState.EnuReadyState.OK Then Return pioResult
            ' Classifies the default store. For a non-Exchange store with no accounts it sets
            ' None, and with one or more accounts it sets OtherAccount. An Exchange store matches
            ' neither line and keeps the Exchange default from the field initializer. The CType
            ' makes this line throw if SetResource has not installed the nested ResourceManager,
            ' and that exception is then wrapped as a PreInit error.
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count > 0 Then CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount

            'Récupère les paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'Assure que la barre de navigation est présente
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            'Supprime les rappels des messages non traités
            My.Component.PreInit.FinalTasks(Resources)

        Catch pioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and error number of exceptions that are
            ' already of the plugin's type.
            Throw
        Catch pioException As Exception
            ' Any other exception is wrapped with this phase's number and logged before it is
            ' thrown, so callers only see WindowsApplicationException.
            Dim pioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pioException)
            pioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5402_PreInit_Error
            Trace.TraceError("Error : " + pioWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' When every step succeeds, the phase result comes from the base class.
        Return MyBase.PreInit
    End Function


    '--------------------------------------------------------------------------------
    ' Component Initialisation
    '
    ' Initialize the component.
    '--------------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState

        Dim pioFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioFolderInfos As FolderInfos
        Dim pioFileInfos As FileInfos
        Dim pioNewFolderInfos As FolderInfos
        Try
            pioFolderInfos = New FolderInfos
            ' Source and destination paths come from Paths, so a Paths value that was never set
            ' fails here and is reported as an Init error.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            'Affiche le dossier de réception
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' Shows the explorer's current folder before the shared final init tasks run.
            My.Component.Init.FinalTasks(Resources)

        Catch pioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch pioException As Exception

            Dim pioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioException)
            pioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5402_Init_Error
            Trace.TraceError("Error : " & pioWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioWindowsApplicationException
        Finally
            ' Clears the local references on every exit path, including after an exception.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioNewFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    '--------------------------------------------------------------------------------
    ' Component InitComplete
    '
    ' Initialize the component.
    '--------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


        Catch pioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pioException As Exception
            Dim pioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioException)
            pioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5402_InitComplete_Error
            Trace.TraceError("Error : " + pioWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' InitComplete does nothing of its own besides tracing, and it returns the base result.
        Return MyBase.InitComplete
    End Function

    '--------------------------------------------------------------------------------
    ' PreTest
    '
    ' Activate the component to the expected start state.
    '--------------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Dim pioFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim pioResult As ReadyState

            ' PreTest stops with the returned state if the common checks fail or there is no
            ' explorer, and only then activates the application.
            pioResult = My.Component.PreTest.CommonTasks(Resources)
            If Not pioResult.ReadyState = ReadyState.EnuReadyState.OK Then Return pioResult
            pioResult = My.Component.PreTest.hasExplorer(Resources)
            If Not pioResult.ReadyState = ReadyState.EnuReadyState.OK Then Return pioResult
            My.Component.ApplicationManager.Activate(False)

        Catch pioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch pioException As Exception
            Dim pioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pioException)
            pioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5402_PreTest_Error
            Trace.TraceError("Error : " + pioWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    '--------------------------------------------------------------------------------
    ' Component Test
    '--------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The ByRef result is replaced first, so the caller always gets a new Result, even on the
        ' early returns below.
        result = New Result()
        Try


            ' When PreInit found no Exchange store and no accounts, the exercise cannot apply. It
            ' gets score 0 with a dedicated message, and the phase still reports OK.
            If CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotExchange")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If
            Dim lparam As IntPtr
            ' Looks up the top-level dialog by the names stored under var_dialogboxnames. A zero
            ' handle means it is not open, so the score is 0 with message A.
            lparam = pioDialogBox.getHwndWindow(Resources.GetStringValue("var_dialogboxnames"))
            ' In each failing case the phase state is still OK; only Score and Message record the
            ' outcome.
            If lparam.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            Dim lparamSelection As IntPtr
            ' Searches for the window named by var_tabName with the standard dialog window class
            ' "#32770", passing the dialog handle found above as the third argument. If the dialog
            ' is open but this window is not found, the score is 0 with message B.
            lparamSelection = pioDialogBox.getHwndWindow(Resources.GetStringValue("var_tabName"), "#32770", lparam.ToInt32)
            If lparamSelection.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If


            ' Only when both handles are nonzero does the score reach 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch pioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pioException As Exception
            Dim pioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pioException)
            pioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5402_Test_Error
            Trace.TraceError("Error : " + pioWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New ReadyState(ReadyState.EnuReadyState.OK)
    End Function

    '--------------------------------------------------------------------------------
    ' Component Testcomplete
    '
    ' Restore the Computer / Environment to it's original state or at least see
    ' that it's put back.
    '
    ' Note: Do not clear error variables.
    '--------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Check state
            Dim pioResult As ReadyState
            ' If the common checks fail, their state is returned before the user settings are
            ' restored.
            pioResult = My.Component.TestComplete.CommonTasks(Resources)
            If Not pioResult.ReadyState = ReadyState.EnuReadyState.OK Then Return pioResult

            '--------------------------------------------------------------------------------------------
            'Restaure les paramètres utilisateurs 
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            '--------------------------------------------------------------------------------------------
            'Supprime les rappels des messages non traités
            My.Component.TestComplete.FinalTasks(Resources)

        Catch pioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pioException As Exception
            Dim pioWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), pioException)
            pioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5402_TestComplete_Error
            Trace.TraceError("Error : " + pioWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

    Public Overrides Sub SetResource(ByVal resourceAssembly As Reflection.Assembly)
        ' The nested ResourceManager is created under this class's simple type name. PreInit and
        ' Test cast pioResources to this type, so this must run before them.
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Adds a store type to the base resource manager, so resource text can depend on what PreInit
    ''' found.
    ''' </summary>
    Public Class ResourceManager
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' With no Exchange store and no accounts, the query uses the NotExchange text;
                ' Exchange and OtherAccount both get the normal query. Read before PreInit, this
                ' gives the normal query, because the field starts at Exchange.
                If DefaultStoreType = enuStoreType.None Then
                    Return MyBase.GetStringValue("Html_Query_NotExchange")
                End If
                Return MyBase.GetStringValue("Html_Query")
            End Get
        End Property

        ''' <summary>
        ''' Starts at Exchange, and PreInit only overwrites it for non-Exchange default stores.
        ''' </summary>
        Dim pieStateStore As enuStoreType = enuStoreType.Exchange
        Public Property DefaultStoreType() As enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(ByVal value As enuStoreType)
                pieStateStore = value
            End Set
        End Property

    End Class

End Class
