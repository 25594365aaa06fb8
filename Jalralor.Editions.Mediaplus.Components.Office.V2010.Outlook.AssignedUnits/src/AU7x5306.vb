' Runs one scored Outlook exercise through the plugin lifecycle phases, each overriding the
' AssignedUnitModel base and ending by returning the base result. PreInit checks the environment,
' captures the user's parameters and opens the calendar maximized. Init shows the active folder,
' and InitComplete switches the current folder to a named view in month mode at today's date.
' PreTest rechecks the printer and explorer and then activates the application. Test scores 0 or
' 100 from the text and a checkbox of a dialog window, and TestComplete restores the parameters
' captured in PreInit. Every phase rethrows WindowsApplicationException unchanged and wraps any
' other exception with a phase-specific number from enuExceptionNumber.
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Friend Class AU7x5306
    Inherits AssignedUnitModel

#Region " Propriétés "

    ''' <summary>
    ''' Shared between phases: PreInit passes this instance to QuickSearchDialogBox and
    ''' SaveParamUser, and TestComplete passes the same instance to RestoreParamUser, so replacing
    ''' it between those phases would lose what was saved.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Used only by Test to find the dialog window handle, read its text and check its option.
    ''' </summary>
    Private pioDialogBox As New tools.DialogBox

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Init reads SourceFilePath and FullPersonalPath from this, so it must be assigned before Init
    ''' runs or the access fails and is wrapped as an Init error.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Implementation des methodes AssignedUnitBase "

    ''' <summary>
    ''' Each check runs in order and stops at the first non-Ok ReadyState, returning it to the
    ''' caller without calling the base PreInit; only a fully Ok run reaches MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Validation de la présence du composant
            Dim och_readystate As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If och_readystate.ReadyState <> enuReadyState.Ok Then
                Return och_readystate
            End If

            ' Assigned before IsDialogBoxClosed and before any later DialogBox helper call that
            ' receives no resources argument.
            DialogBox.getResources = Resources

            och_readystate = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If och_readystate.ReadyState <> enuReadyState.Ok Then
                Return och_readystate
            End If

            ' Its return value is not checked; it receives the same parameters object that
            ' SaveParamUser stores below.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'Vérification de la présence d'une imprimante
            och_readystate = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)

            If och_readystate.ReadyState <> enuReadyState.Ok Then
                Return och_readystate
            End If

            'Validation de la présence du composant
            och_readystate = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)

            If och_readystate.ReadyState <> enuReadyState.Ok Then
                Return och_readystate
            End If

            ' Saved after all checks pass and before displayExplorer changes the Outlook window,
            ' so TestComplete restores the state from before the exercise began.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' Opens the default calendar folder with the window maximized, which InitComplete then
            ' relies on when it reads ActiveExplorer.CurrentFolder.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            'Save version document
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch exBusiness As WindowsApplicationException
            ' Business exceptions are already numbered, so only the trace is closed before
            ' rethrowing with the original stack.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception and tagged 2224415
            ' so the phase can be identified from the number.
            Dim exBusiness As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exBusiness.ErrorNumber = enuExceptionNumber.AU7x5306_PreInit_Error
            Trace.TraceError("Error : " & exBusiness.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exBusiness
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim och_fichinfo As FileInfos
        Dim ochFolderInfoSource As FolderInfos
        Dim ochFolderInfoCible As FolderInfos
        Try
            ochFolderInfoSource = New FolderInfos
            ochFolderInfoSource.SourceFolder = Me.Paths.SourceFilePath
            ochFolderInfoSource.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' DirectCast throws InvalidCastException if the managed application is not an
            ' Outlook.Application; that exception is wrapped and numbered as an Init error.
            pioCommon.displayFolder(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook.Application).ActiveExplorer.CurrentFolder)

            'Save version document
            My.Component.Init.FinalTasks(Me.Resources)

        Catch exBusiness As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exBusiness As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exBusiness.ErrorNumber = enuExceptionNumber.AU7x5306_Init_Error
            Trace.TraceError("Error : " & exBusiness.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exBusiness
        Finally
            ' Runs on success and on failure, dropping the local references before the method
            ' returns or rethrows.
            ochFolderInfoSource = Nothing
            och_fichinfo = Nothing
            ochFolderInfoCible = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim viewCalendar As Microsoft.Office.Interop.Outlook.CalendarView = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Views.Item looks the view up by the name stored under the calendarviewname resource;
            ' an unknown name makes the COM call fail, which is wrapped as an InitComplete error.
            DirectCast(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook.Application).ActiveExplorer.CurrentFolder, Microsoft.Office.Interop.Outlook.MAPIFolder).Views.Item(Resources.GetStringValue("calendarviewname")).Apply()
            ' Read back after Apply so the object is the view now in effect; the DirectCast fails
            ' if that view is not a CalendarView.
            viewCalendar = DirectCast(DirectCast(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook.Application).ActiveExplorer.CurrentFolder, Microsoft.Office.Interop.Outlook.MAPIFolder).CurrentView, Microsoft.Office.Interop.Outlook.CalendarView)
            viewCalendar.GoToDate(Today)
            viewCalendar.CalendarViewMode = Microsoft.Office.Interop.Outlook.OlCalendarViewMode.olCalendarViewMonth
            ' The second Apply commits the date and month mode set on the view object.
            viewCalendar.Apply()

        Catch exBusiness As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text is the same as Init's; only the error number 2224417 tells the two
            ' phases apart.
            Dim exBusiness As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exBusiness.ErrorNumber = enuExceptionNumber.AU7x5306_InitComplete_Error
            Trace.TraceError("Error : " & exBusiness.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exBusiness
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim och_readystate As ReadyState = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)

            If och_readystate.ReadyState <> enuReadyState.Ok Then
                Return och_readystate
            End If

            'Validation de la présence du composant
            och_readystate = My.Component.PreTest.CommonTasks(Me.Resources)

            If och_readystate.ReadyState <> enuReadyState.Ok Then
                Return och_readystate
            End If


            'Validation de la présence du composant
            och_readystate = My.Component.PreTest.hasExplorer(Resources)

            If och_readystate.ReadyState <> enuReadyState.Ok Then
                Return och_readystate
            End If

            ' Reached only when the printer, common and explorer checks all return Ok.
            My.Component.ApplicationManager.Activate(False)

        Catch exBusiness As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exBusiness As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exBusiness.ErrorNumber = enuExceptionNumber.AU7x5306_PreTest_Error
            Trace.TraceError("Error : " & exBusiness.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exBusiness
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Created before the Try so the ByRef argument holds a fresh Result even when an exception
        ' propagates.
        result = New Result
        Try
            ' Only the first name of the semicolon-separated resource is used; for a value "A;B"
            ' the window searched for is "A".
            Dim ptrWindow As IntPtr = pioDialogBox.getHwndWindow(Resources.GetStringValue("var_dialogboxnames").Split(";"c)(0))

            ' A zero handle means no matching window was found; the learner scores 0, yet the
            ' phase still returns Ok because a failed answer is not a phase error.
            If ptrWindow.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(enuReadyState.Ok)
            Else
                ' Case-insensitive substring test: the window text and var_monthstyle are both
                ' lowercased, so "Month Style" contains "month style".
                If pioDialogBox.GetText(ptrWindow).ToLower.Contains(Resources.GetStringValue("var_monthstyle").ToLower) = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Return New ReadyState(enuReadyState.Ok)
                End If


                ' Checked only after the month-style text matched, and it reports Html_Response_B
                ' so the learner can tell this failure from the missing-window or wrong-style
                ' case.
                If pioDialogBox.isCheckedPrintWorkingDays(ptrWindow, Resources.GetStringValue("var_checkoption_name")) = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Return New ReadyState(enuReadyState.Ok)
                End If

            End If

            ' Reached only when the window exists, its text matches and the option is checked.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exBusiness As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exBusiness As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exBusiness.ErrorNumber = enuExceptionNumber.AU7x5306_Test_Error
            Trace.TraceError("Error : " & exBusiness.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exBusiness
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New ReadyState(enuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' If the common tasks are not Ok, the method returns before RestoreParamUser, so the
            ' parameters saved in PreInit are not restored on that path.
            Dim och_readystate As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If och_readystate.ReadyState <> enuReadyState.Ok Then
                Return och_readystate
            End If

            'Restitution des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)


            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch exBusiness As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exBusiness As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exBusiness.ErrorNumber = enuExceptionNumber.AU7x5306_TestComplete_Error
            Trace.TraceError("Error : " & exBusiness.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exBusiness
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Gestion Exceptions"

    ''' <summary>
    ''' One consecutive code per phase, 2224415 to 2224420, set on the WindowsApplicationException
    ''' each phase builds when it wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5306_PreInit_Error = 2224415
        AU7x5306_Init_Error = 2224416
        AU7x5306_InitComplete_Error = 2224417
        AU7x5306_PreTest_Error = 2224418
        AU7x5306_Test_Error = 2224419
        AU7x5306_TestComplete_Error = 2224420
    End Enum

#End Region

End Class
