' Drives an Outlook calendar exercise through the plugin's lifecycle phases and scores it. PreInit
' saves the user's parameters and shows the default calendar maximized, Init displays the current
' folder, and InitComplete puts the named calendar view into day mode on today while recording
' that date. Test then runs three checks in turn and gives 100 or 0. The last check opens a new
' appointment to see which day Outlook proposes, then discards it. TestComplete restores the
' parameters that PreInit saved, so the user parameter object and the recorded date are the state
' the phases share.
#Region " Imports "
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
#End Region
''' <summary>
''' One assessed unit. The base class calls the phase overrides, and each override finishes by
''' returning its base implementation's ready state, except Test, which returns Ok itself.
''' </summary>
Friend Class AU7x5113
    Inherits AssignedUnitModel
    'Assigneds' objects
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Used to display the calendar explorer and the current folder, and by isCorrectDate to tell
    ''' whether an inspector is open.
    ''' </summary>
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Set to the day InitComplete ran. isCorrectDate compares the new appointment against this
    ''' value, not against the date when Test runs.
    ''' </summary>
    Private dDateToFind As Date

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


#Region " Propriétés "
    ''' <summary>
    ''' Reads and writes pioPaths. Init takes the source file path and the personal destination path
    ''' from it.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Each value is the ErrorNumber put on the WindowsApplicationException that wraps an
    ''' unexpected error in the matching phase or check.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5113_PreInit_Error = 2224221
        AU7x5113_Init_Error = 2224222
        AU7x5113_InitComplete_Error = 2224223
        AU7x5113_PreTest_Error = 2224224
        AU7x5113_Test_Error = 2224225
        AU7x5113_TestComplete_Error = 2224226
        AU7x5113_isCorrectCalendarView_Error = 2224227
        AU7x5113_isMonthViewMode_Error = 2224228
        AU7x5113_isCorrectDate_Error = 2224229
    End Enum
#End Region
#Region " PreInit "
    ''' <summary>
    ''' Runs the platform checks in order: valid application, then the dialog box is closed, then
    ''' common tasks. The first state that is not Ok is returned at once and the remaining setup is
    ''' skipped. The user parameters are saved only after all three pass.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim enuReadyState As AssignedUnit.ReadyState

            ' Patch Windows 8
            enuReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If (enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return enuReadyState
            End If

            'Vérifie que la DialogBox est bien fermée avant de continuer
            enuReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return enuReadyState
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            enuReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If (enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return enuReadyState
            End If

            ' Stores pioUserParameters before the exercise changes anything in Outlook.
            ' TestComplete relies on this snapshot to restore them.
            My.Component.PreInit.SaveParamUser( _
                pioUserParameters, _
                Resources)

            ' Opens the default calendar maximized. Init and InitComplete then work on the
            ' explorer's current folder, which this call has just shown.
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderCalendar, _
                                      OutlookInterop.OlWindowState.olMaximized, _
                                      Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch jalralorExcept As WindowsApplicationException
            ' A WindowsApplicationException already carries its error number, so it is rethrown
            ' unchanged. Any other exception is wrapped with the PreInit number and logged before
            ' being thrown. The same two-branch pattern appears in every phase below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Exception modifiée on laisse donc remonter
            Throw
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                                                              Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_PreInit_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and no exception occurred.
        Return MyBase.PreInit()
    End Function
#End Region
#Region " Init "
    ''' <summary>
    ''' Builds a source/destination folder pair from Paths, displays the explorer's current folder,
    ''' and runs the Init final tasks. Errors follow the same rethrow-or-wrap rule as PreInit.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim aidePath As FolderInfos = Nothing
        Dim fileInfo As FileInfos
        Dim destinationFolder As FolderInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            aidePath = New FolderInfos
            aidePath.SourceFolder = Paths.SourceFilePath
            aidePath.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' Displays the folder the active explorer is showing, which is the calendar after
            ' PreInit.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Resources)
        Catch jalralorExecpt As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                                                              Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_Init_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorException
        Finally
            'Libere la mémoire
            aidePath = Nothing
            fileInfo = Nothing
            destinationFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region
#Region " InitComplete "
    ''' <summary>
    ''' Leaves the calendar in a known starting state: the named view, day mode, today. The exercise
    ''' then expects the user to change these.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim vue As OutlookInterop.CalendarView = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Applies the view whose name comes from the "calendarviewname" resource.
            ' isCorrectCalendarView later requires this same name.
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item(Resources.GetStringValue("calendarviewname")).Apply()
            ' DirectCast throws if the applied view is not a CalendarView. That error is then
            ' wrapped with the InitComplete number.
            vue = DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, OutlookInterop.CalendarView)
            vue.CalendarViewMode = OutlookInterop.OlCalendarViewMode.olCalendarViewDay
            ' Apply comes after the mode change so that the explorer shows day mode before
            ' GoToDate moves it to today.
            vue.Apply()
            vue.GoToDate(Today)
            ' Recorded only after the view has moved to today, so a failure earlier in this block
            ' leaves dDateToFind unset.
            dDateToFind = Today
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                                                              Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_InitComplete_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Returns the first non-Ok state, first from the common tasks and then from the explorer
    ''' check. Otherwise it activates the application with False before the base PreTest runs.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Dossier As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim enuReadyState As AssignedUnit.ReadyState

            enuReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.hasExplorer(Resources)
            If (enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return enuReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

        Catch jalralorExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                                                              Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_PreTest_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' The checks run in this order, the first that fails giving its message: the calendar in its named
    ''' view (A), that view in month mode (B), and a new appointment falling on dDateToFind (C).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is built on every call, with score 0 unless all three checks pass.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            result.Score = 0
            ' Because of ElseIf, each check runs only after the previous one passed. For example,
            ' the right view in day mode gives message B and score 0, and isCorrectDate never
            ' opens an appointment.
            If Not isCorrectCalendarView() Then
                result.Message = Resources.GetStringValue("Html_Response_A")
            ElseIf Not isMonthViewMode() Then
                result.Message = Resources.GetStringValue("Html_Response_B")
            ElseIf Not isCorrectDate() Then
                result.Message = Resources.GetStringValue("Html_Response_C")
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                                       Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_Test_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Ok is returned whether the checks passed or failed. The outcome is carried only in
        ' result.Score and result.Message, and exceptions still propagate.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

    ''' <summary>
    ''' Runs the common tasks and stops on a non-Ok state. Otherwise it restores the user parameters
    ''' saved in PreInit, then runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim enuReadyState As AssignedUnit.ReadyState

            enuReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return enuReadyState
            End If

            My.Component.TestComplete.RestoreParamUser( _
                pioUserParameters, _
                Resources)

            My.Component.TestComplete.FinalTasks(Resources)

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                                       Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_TestComplete_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region " isCorrectCalendarView "
    ''' <summary>
    ''' Passes only when all three conditions hold: the current folder is the default calendar or a
    ''' folder below it, the current view is a CalendarView, and that view has the name from the
    ''' "calendarviewname" resource.
    ''' </summary>
    Private Function isCorrectCalendarView() As Boolean
        Dim Dossier As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectCalendarView")
        Try

            ' The folder  : calendar
            Dossier = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar)
            ' The folder paths are compared without case, as the same path or a path below it. A subfolder of the
            ' default calendar also passes, for example "\\Mailbox\Calendar\Team" contains
            ' "\\Mailbox\Calendar".
            If (My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder Is Nothing) OrElse _
                (Not (My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower = Dossier.FolderPath.ToLower OrElse _
                      My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower.StartsWith(Dossier.FolderPath.ToLower & "\"))) Then
                ' The Is Nothing test comes first, and OrElse skips the FolderPath reads when no
                ' folder is open. The backslash appended to the calendar path keeps a sibling such
                ' as "\\Mailbox\Calendar2" from passing, since it does not start with
                ' "\\Mailbox\Calendar\".
                Return False
            End If

            ' Checked before the name, so a table or other non-calendar view fails here. Test
            ' later relies on this when isMonthViewMode casts the view.
            If (Not TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView Is OutlookInterop.CalendarView) Then
                Return False
            End If

            ' The view must be the same named view that InitComplete applied. Switching to another
            ' calendar view fails even if that view is in month mode.
            If (My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name <> Resources.GetStringValue("calendarviewname")) Then
                Return False
            End If
        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectCalendarView")
            Throw
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectCalendarView de la classe : " & _
                                                                       Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_isCorrectCalendarView_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectCalendarView")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectCalendarView")
        Return True
    End Function
#End Region

    ''' <summary>
    ''' True when the calendar view shown is in month mode (InitComplete leaves it in day mode).
    ''' </summary>
    Private Function isMonthViewMode() As Boolean
        ' The DirectCast cannot fail in Test, because isMonthViewMode runs only after
        ' isCorrectCalendarView has confirmed a CalendarView. Unlike the other members, this
        ' function has no trace calls and no separate branch for WindowsApplicationException, so
        ' every error is wrapped with its own number.
        Try
            Return DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, OutlookInterop.CalendarView).CalendarViewMode = OutlookInterop.OlCalendarViewMode.olCalendarViewMonth
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du isMonthViewMode de la classe : " & _
                                                                       Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_isMonthViewMode_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            Throw jalralorException
        End Try
    End Function

    ''' <summary>
    ''' Opens a new appointment, reads the start and end Outlook proposes for it, and discards it.
    ''' Outlook pre-fills a new appointment from the calendar selection, so this reveals which day
    ''' the user has selected. Existing open appointments are tagged so that the new one can be told
    ''' apart from them.
    ''' </summary>
    Private Function isCorrectDate() As Boolean
        Dim inspector As OutlookInterop.Inspector = Nothing
        Dim inspectorList As List(Of OutlookInterop.Inspector) = New List(Of OutlookInterop.Inspector)
        Dim newRdvDebut, newRdvFin As Date
        Dim x As Integer
        Dim appointmentItem As OutlookInterop.AppointmentItem = Nothing
        Dim newAppointmentButton As Microsoft.Office.Core.CommandBarControl = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectDate")
        Try
            ' Mark every appointment already open in edit
            For Each inspector In My.Component.ApplicationManager.Application.Inspectors
                If (TypeOf inspector.CurrentItem Is OutlookInterop.AppointmentItem) AndAlso _
                (pioCommon.isInspectorOpened(inspector)) Then
                    inspectorList.Add(inspector)
                    ' The "JALRALOR" text property makes UserProperties.Count non-zero on every
                    ' appointment already open. The search after the command therefore skips
                    ' these.
                    DirectCast(inspector.CurrentItem, OutlookInterop.AppointmentItem).UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
                End If
            Next

            ' Open a new appointment and find it among the unmarked ones
            My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("NewAppointment")
            ' Waits one second so the inspector opened by NewAppointment is in the Inspectors
            ' collection before it is searched.
            System.Threading.Thread.Sleep(1000)
            For Each inspector In My.Component.ApplicationManager.Application.Inspectors
                If (TypeOf inspector.CurrentItem Is OutlookInterop.AppointmentItem) AndAlso _
                (pioCommon.isInspectorOpened(inspector)) AndAlso _
                (DirectCast(inspector.CurrentItem, OutlookInterop.AppointmentItem).UserProperties.Count = 0) Then
                    ' The first open, unmarked appointment is taken. If none is found,
                    ' appointmentItem stays Nothing, and reading Start throws an error that is
                    ' wrapped with the isCorrectDate number.
                    appointmentItem = DirectCast(inspector.CurrentItem, OutlookInterop.AppointmentItem)
                    Exit For
                End If
            Next

            ' With the New Appointment
            newRdvDebut = appointmentItem.Start
            newRdvFin = appointmentItem.End
            ' olDiscard closes the test appointment without saving, so the check leaves no item in
            ' the calendar.
            appointmentItem.Close(OutlookInterop.OlInspectorClose.olDiscard)

            ' Delete the specific UserProperties of JALRALOR 
            For x = 0 To inspectorList.Count - 1
                ' Removes the tag from each appointment marked in the first loop, so those items
                ' return to the properties they had before the check.
                DirectCast(DirectCast(inspectorList(x), OutlookInterop.Inspector).CurrentItem, OutlookInterop.AppointmentItem).UserProperties.Item("JALRALOR").Delete()
            Next

            ' Only the date parts are compared, through their short-date strings, and both ends
            ' must fall on dDateToFind. For example, an appointment from 23:30 that day to 00:00
            ' the next day fails because its end falls on the following day.
            If (newRdvDebut.ToShortDateString <> dDateToFind.ToShortDateString) Or (newRdvFin.ToShortDateString <> dDateToFind.ToShortDateString) Then
                Return False
            Else
                Return True
            End If

        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectDate")
            Throw
        Catch ex As Exception
            Dim jalralorException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectDate de la classe : " & _
                                                                       Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU7x5113_isCorrectDate_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectDate")
            Throw jalralorException
        End Try
    End Function
End Class
