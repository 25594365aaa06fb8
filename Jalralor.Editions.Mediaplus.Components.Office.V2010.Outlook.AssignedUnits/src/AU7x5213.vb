' Drives one assessed Outlook task through the lifecycle inherited from AssignedUnitModel:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks and prepares the
' application, saves user parameters and shows the inbox maximized, and Init shows the active
' explorer's current folder. PreTest activates the application in background mode, and Test scores
' the attempt by looking up two windows whose captions come from resources. TestComplete restores
' user parameters through the same object that PreInit saved them into, the one piece of state
' carried across phases. Every phase wraps its work in start and end traces and turns unexpected
' exceptions into WindowsApplicationException tagged with a number for that phase.
Imports Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Friend Class AU7x5213
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance goes to SaveParamUser and QuickSearchDialogBox in PreInit and to
    ''' RestoreParamUser in TestComplete, so those calls all act on one object across the lifecycle.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Used by PreInit to show the inbox explorer and by Init to show the current folder.
    ''' </summary>
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Used only by Test to turn a window caption into a window handle.
    ''' </summary>
    Private pioDialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Each phase stamps its own value on the exception it wraps, so a caught error tells which
    ''' phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5213_PreInit_Error = 2224357
        AU7x5213_Init_Error = 2224358
        AU7x5213_InitComplete_Error = 2224359
        AU7x5213_PreTest_Error = 2224360
        AU7x5213_Test_Error = 2224361
        AU7x5213_TestComplete_Error = 2224363
    End Enum

#Region " Constructors "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

#End Region

    ''' <summary>
    ''' Wraps pioPaths; Init reads the source path and the personal path from it, so it must be set
    ''' before Init runs.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property


#Region "Overrided methods"

    ''' <summary>
    ''' Runs a fixed chain of checks and setup steps, stopping at the first check that is not Ok.
    ''' QuickSearchDialogBox runs before CommonTasks synchronizes the object model and sets focus.
    ''' SaveParamUser runs before the inbox is displayed.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Dim oReadyState As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Is valid application ?
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok is handed back at once and the later steps
            ' of this phase are skipped.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Is dialog box closed ?
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oReadyState


            ' Rechercher les boites de dialogues prioritaires
            '----------------------------------------------

            ' S'il y a des boites à rechercher, mise en file pour fermeture au plus tôt
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'OK, then we can synchronize objectModel and application (Set focus)
            '------------------------------------------------------------------
            oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oReadyState

            'We save User Parameters
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'Display explorer on the inbox (maximized)
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)

            'Final Tasks
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' its own error number and stack trace are kept.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw

        Catch ex As System.Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' numbered for this phase, and is logged before it is thrown.
            Dim exWindows As WindowsApplicationException
            exWindows = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU7x5213_PreInit_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWindows

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the phase's result comes from the base class, not from the last check's
        ' oReadyState.
        Return MyBase.PreInit

    End Function


    ''' <summary>
    ''' Sets up the working folders and then shows whatever folder the active explorer has open.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim ofolder As MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Dim foldersStructure As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            'Set Folder information in folders info
            foldersStructure.SourceFolder = Me.Paths.SourceFilePath
            ' FullPersonalPath needs Resources to build the destination path.
            foldersStructure.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            'Display Explore
            pioCommon.displayFolder((My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder))

            'Final Tasks
            My.Component.Init.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim exWindows As WindowsApplicationException
            exWindows = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU7x5213_Init_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWindows
        Finally
            ofolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Does no work of its own: it traces and returns the base class result.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU7x5213_InitComplete_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWindows
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function
    ''' <summary>
    ''' The common tasks run before the explorer check, and activation happens only when both return
    ''' Ok.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oFolder As MAPIFolder = Nothing
        Dim oMailItem As MailItem = Nothing
        Dim oReadyState As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Vérifier si la fenêtre est affichée à l'écran
            '---------------------------------------------

            'OK, then we can synchronize objectModel and application (Set focus)
            '------------------------------------------------------------------
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oReadyState

            oReadyState = My.Component.PreTest.hasExplorer(Resources)
            ' Checks that an explorer exists before the application is activated.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Make the application visible and activate in background mode (No display on front)
            My.Component.ApplicationManager.Activate(False)


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception

            Dim exWindows As WindowsApplicationException
            exWindows = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU7x5213_PreTest_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWindows

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Result is passed ByRef and replaced by a fresh instance, so the caller always gets a new
    ''' score and message, even when an earlier run filled it.
    ''' </summary>
    Public Overrides Function Test(ByRef Result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim hWnd_ENIMAIL_CLIENT_WRITE, hWnd_ENIMAIL_CLIENT_VIEW As IntPtr
        Dim arrJalralorMailClientCaption() As String

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'on balai toujours tout à 0 au depart
        Result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' The resource holds captions separated by semicolons: entry 0 is the viewing window
            ' and entry 1 is the writing window. A value with fewer than two entries throws
            ' IndexOutOfRangeException, which is reported as AU7x5213_Test_Error.
            arrJalralorMailClientCaption = Resources.GetStringValue("var_dialogboxnames").Split(";"c)
            hWnd_ENIMAIL_CLIENT_WRITE = pioDialogBox.getHwndWindow(arrJalralorMailClientCaption(1))
            hWnd_ENIMAIL_CLIENT_VIEW = pioDialogBox.getHwndWindow(arrJalralorMailClientCaption(0))

            ' A zero handle means that window was not found. If neither window is found, the
            ' message is Html_Response_A and the score is 0.
            If hWnd_ENIMAIL_CLIENT_VIEW.ToInt32 = 0 And hWnd_ENIMAIL_CLIENT_WRITE.ToInt32 = 0 Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_A")
                ' Every outcome, pass or fail, returns Ok. The score in Result
                ' carries the verdict, not the ready state.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)    'on repart au debut du test
            ElseIf Not (hWnd_ENIMAIL_CLIENT_VIEW.ToInt32 = 0) And hWnd_ENIMAIL_CLIENT_WRITE.ToInt32 = 0 Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)    'on repart au debut du test
            Else    'voila c'est gagné
                Result.Score = 100
                Result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU7x5213_Test_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWindows
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")


        ' Only the passing branch reaches this point; the failing branches have already returned.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restoring user parameters depends on CommonTasks returning Ok. Any other state returns
    ''' early, so neither RestoreParamUser nor FinalTasks runs in that call.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim oReadyState As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Common Tasks
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oReadyState

            'We restore User Parameters
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            'Final Tasks
            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception

            Dim exWindows As WindowsApplicationException
            exWindows = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU7x5213_TestComplete_Error
            Trace.TraceError("Error : " & exWindows.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw exWindows
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


        ' As in the other phases, a successful run returns the base class result.
        Return MyBase.TestComplete

    End Function
#End Region

End Class
