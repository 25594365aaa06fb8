' Runs one graded Outlook exercise as lifecycle steps that the base manager calls in order:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. The setup steps check the
' environment, build a contacts folder shown as an address book, and create a two-hour meeting for
' tomorrow with three resolved recipients, tagged with a text user property and left open in its
' own window. PreTest and Test find that tagged meeting again, and Test scores 100 only if it is
' still a meeting and the third contact is an optional attendee. TestComplete restores the saved
' user settings and deletes the meeting. The steps share state through fields, so InitComplete
' must run on the same instance before PreTest and Test.
Imports System.Diagnostics.Debug
Imports System.Resources
Imports System.IO.File
Imports System.IO.Directory
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.PublishInfos
Imports OutlookInterop = Microsoft.Office.Interop.Outlook

''' <summary>
''' Every override follows one pattern: trace entry and indent, do the work, return the first non-Ok
''' ReadyState from a check unchanged, and call the base method only when every check passed. The
''' Finally block still logs the exit trace after an early return or an exception.
''' </summary>
Friend Class AU7x4204
    Inherits V1.AssignedUnit.Manager
    ''' <summary>
    ''' The same object is filled by QuickSearchDialogBox and SaveParamUser in PreInit and handed to
    ''' RestoreParamUser in TestComplete, so one instance must serve the whole run.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Assigned in InitComplete; only the third name is read afterwards, by PreTest and Test, to
    ''' find the recipient whose attendee type is graded.
    ''' </summary>
    Private pisContactName1 As String = ""
    Private pisContactName2 As String = ""
    Private pisContactName3 As String = ""
    Private pisContactNameOrganizer As String = ""
    ''' <summary>
    ''' Captured at the end of InitComplete from the application's main window and checked by
    ''' PreTest through isActiveWindow.
    ''' </summary>
    Private hwndTopMost As IntPtr

    ''' <summary>
    ''' One error number per lifecycle step, set on the exception that a step throws when it wraps
    ''' an unexpected error.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4204_PreInit_Error = 2043914
        AU7x4204_Init_Error = 2043915
        AU7x4204_InitComplete_Error = 2043916
        AU7x4204_PreTest_Error = 2043917
        AU7x4204_Test_Error = 2043918
        AU7x4204_TestComplete_Error = 2043919
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so that this class reads and writes the inherited pioPaths field
    ''' directly; Init uses it for the source path and the destination lookup.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
        Get
            Return Me.pioPaths
        End Get
    End Property

    ''' <summary>
    ''' Each check runs in turn and stops at the first non-Ok result, so the calendar explorer is
    ''' not shown and FinalTasks does not run when, for example, a dialog box is still open.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreInit")
        Trace.Indent()
        Try
            Dim result As AssignedUnit.ReadyState
            result = My.Component.PreInit.IsValidApplication(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)
            result = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            ' User parameters are saved only after CommonTasks passes, so a failed check leaves
            ' nothing for TestComplete to restore.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderCalendar, OutlookInterop.OlWindowState.olMaximized)
            My.Component.PreInit.FinalTasks(Resources)
        Catch envex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim envex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            envex.ErrorNumber = enuExceptionNumber.AU7x4204_PreInit_Error
            Trace.TraceError("Error : " & envex.ToString())
            Throw envex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreInit")
        End Try
        ' Reached only when no check returned early and nothing was thrown.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the exercise data: a contacts folder created under the default Contacts folder,
    ''' filled with items, then opened up for address resolution.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pioJalralorFolder As OutlookInterop.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Init")
        Trace.Indent()
        Dim FilesInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim FoldersInfos, OtherFoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            FoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            FoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Me.Paths(Resources)
            ' Creation comes first, so the lookup on the next line returns the folder that
            ' createJalralorItems then fills.
            pioJalralorManager.createJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Resources)
            pioJalralorFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Resources)
            pioJalralorManager.createJalralorItems(pioJalralorFolder, Resources, Paths)
            ' Lists the folder's contacts in the Outlook Address Book, which makes them available
            ' to the recipient resolution that InitComplete does later.
            pioJalralorFolder.ShowAsOutlookAB = True
            ' Redisplays the explorer's current folder after the changes above.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            My.Component.Init.FinalTasks(Resources)
        Catch envex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim envex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            envex.ErrorNumber = enuExceptionNumber.AU7x4204_Init_Error
            Trace.TraceError("Error : " & envex.ToString())
            Throw envex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Init")
            FoldersInfos = Nothing
            FilesInfos = Nothing
            OtherFoldersInfos = Nothing
        End Try
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Builds the scenario the learner works on and leaves the meeting open in a normal-sized
    ''' window with the application's main window handle recorded.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim pioAppointmentCalTodayPlus1AM As OutlookInterop.CalendarView = Nothing
        Dim pioItem As OutlookInterop.AppointmentItem = Nothing
        Dim pioFolder As OutlookInterop.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".InitComplete")
        Trace.Indent()
        Try
            ' The view is looked up by the name stored in resources, applied, then switched to day
            ' mode and applied again so that the change takes effect.
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views(Resources.GetStringValue("calendarviewname")).Apply()
            pioAppointmentCalTodayPlus1AM = My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView
            pioAppointmentCalTodayPlus1AM.CalendarViewMode = OutlookInterop.OlCalendarViewMode.olCalendarViewDay
            pioAppointmentCalTodayPlus1AM.Apply()
            ' The new appointment is saved once before any fields are set and again after the
            ' recipients are resolved.
            pioItem = My.Component.ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olAppointmentItem)
            pioItem.Save()
            ' Tomorrow's date with a fixed 14:00 start and a 16:00 end gives a two-hour slot; the
            ' reminder is off and the time shows as out of office.
            pioItem.Start = New Date((System.DateTime.Today.AddDays(1).Year), (System.DateTime.Today.AddDays(1).Month), (System.DateTime.Today.AddDays(1).Day), 14, 0, 0)
            pioItem.[End] = New Date((System.DateTime.Today.AddDays(1).Year), (System.DateTime.Today.AddDays(1).Month), (System.DateTime.Today.AddDays(1).Day), 16, 0, 0)
            pioItem.Subject = Resources.GetStringValue("subject_appointment")
            pioItem.ReminderSet = False
            pioItem.BusyStatus = OutlookInterop.OlBusyStatus.olOutOfOffice
            ' The "JALRALOR" user property is the tag that PreTest, Test and TestComplete
            ' search for. The name must match in all four places.
            pioItem.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
            ' Making it a meeting is what allows the attendees below; Test gives a score of 0 if
            ' this status has changed.
            pioItem.MeetingStatus = OutlookInterop.OlMeetingStatus.olMeeting
            pisContactName1 = "contact-9"
            pisContactName2 = "contact-12"
            pisContactName3 = "contact-14"

            ' Each stored name is turned into a recipient string by getUserContactName, and
            ' ResolveAll then matches all three against the address books, including the folder
            ' that Init exposed.
            pioItem.Recipients.Add(pioJalralorManager.getUserContactName(pisContactName1, Resources))
            pioItem.Recipients.Add(pioJalralorManager.getUserContactName(pisContactName2, Resources))
            pioItem.Recipients.Add(pioJalralorManager.getUserContactName(pisContactName3, Resources))

            pioItem.Recipients.ResolveAll()
            pioItem.Save()
            ' The explorer moves to the Inbox and back to the Calendar before the captured day
            ' view jumps to tomorrow, so the calendar shows the day that holds the new meeting.
            pioFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(pioFolder)
            pioFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar)
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(pioFolder)
            pioAppointmentCalTodayPlus1AM.GoToDate(New Date((System.DateTime.Today.AddDays(1).Year), (System.DateTime.Today.AddDays(1).Month), (System.DateTime.Today.AddDays(1).Day)))
            ' The meeting opens in its own inspector, which is brought forward and set to a normal
            ' window; PreTest later relies on the item being open.
            pioItem.Display()
            DirectCast(pioItem.GetInspector, OutlookInterop._Inspector).Activate()
            pioItem.GetInspector.WindowState = OutlookInterop.OlWindowState.olNormalWindow
            ' Read after the inspector is shown, so it is the handle that PreTest compares against
            ' the active window.
            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

        Catch envex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim envex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            envex.ErrorNumber = enuExceptionNumber.AU7x4204_InitComplete_Error
            Trace.TraceError("Error : " & envex.ToString())
            Throw envex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".InitComplete")
        End Try
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks, before grading, that the learner's state is usable: an explorer exists, the tagged
    ''' meeting is open, the expected window is active and the third contact is still on the
    ''' meeting.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim pioFolder As OutlookInterop.MAPIFolder = Nothing
        Dim pioItem As OutlookInterop.AppointmentItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreTest")
        Trace.Indent()
        Try

            Dim result As AssignedUnit.ReadyState
            result = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            result = My.Component.PreTest.hasExplorer(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            My.Component.ApplicationManager.Activate()
            ' Looks for the tagged appointment through getObjectTaggedFromInspector;
            ' isObjectOpened then receives whatever comes back, including Nothing.
            pioItem = pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olAppointmentItem)

            result = My.Component.PreTest.isObjectOpened(pioItem, Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            result = My.Component.PreTest.isActiveWindow(Me.hwndTopMost, Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            ' Saving before and after ResolveAll stores the learner's edits and any newly resolved
            ' recipients, so the check below and Test read committed data.
            pioItem.Save()
            pioItem.Recipients.ResolveAll()
            pioItem.Save()

            ' The third contact's name, as resolved by getUserContactResolveName, is the same
            ' value that Test compares with each recipient name.
            result = My.Component.PreTest.hasStillContactInAppointment(pioItem, pioJalralorManager.getUserContactResolveName(pisContactName3, Resources), Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

        Catch envex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim envex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            envex.ErrorNumber = enuExceptionNumber.AU7x4204_PreTest_Error
            Trace.TraceError("Error : " & envex.ToString())
            Throw envex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the meeting: 0 with message B if it is no longer a meeting, 0 with message A if the
    ''' third contact is present but not optional, otherwise 100. The ReadyState is Ok for all three
    ''' outcomes; only the Result carries the grade.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim pioAppointment As OutlookInterop.AppointmentItem = Nothing
        Dim NomContact As List(Of String) = New List(Of String)
        Dim i As Integer
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Test")
        Trace.Indent()
        ' Created before the Try, so the caller's ByRef argument is replaced even if the work
        ' below throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            ' When no tagged appointment is found, the Recipients call fails with a null
            ' reference, which is wrapped with the Test error number.
            pioAppointment = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olAppointmentItem), OutlookInterop.AppointmentItem)
            pioAppointment.Recipients.ResolveAll()
            pioAppointment.Save()

            If pioAppointment.MeetingStatus <> OutlookInterop.OlMeetingStatus.olMeeting Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Outlook collections are 1-based, so the loop runs from 1 to Count. Recipient names
            ' are compared for exact equality with the resolved name. If the contact were missing,
            ' no recipient would match and the score would reach 100; PreTest checks for that
            ' contact before this step.
            For i = 1 To pioAppointment.Recipients.Count
                If pioAppointment.Recipients.Item(i).Name = pioJalralorManager.getUserContactResolveName(pisContactName3, Resources) Then
                    If pioAppointment.Recipients.Item(i).Type <> OutlookInterop.OlMeetingRecipientType.olOptional Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next

            ' Reached only when the meeting status check passed and no recipient with the third
            ' contact's name was anything other than optional.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch envex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim envex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            envex.ErrorNumber = enuExceptionNumber.AU7x4204_Test_Error
            Trace.TraceError("Error : " & envex.ToString())
            Throw envex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Test")
        End Try
        ' Returned after the success path; the two failure branches return their own Ok state
        ' earlier.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up only when Tools.ProgIdType.Get finds the versioned Outlook ProgID; otherwise it
    ''' skips straight to the base TestComplete call.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim pioItem As OutlookInterop.AppointmentItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".TestComplete")
        Trace.Indent()
        Try
            'Test si Outlook Office 2007 est existant
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                'Code execute uniquement lorsque Office 2007 est détecté sur le poste 
                Dim result As AssignedUnit.ReadyState
                result = My.Component.TestComplete.CommonTasks(Resources)
                If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
                ' Restores the settings saved in PreInit before the exercise item is removed.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)
                ' Here the tagged item is searched for in the default Calendar folder through
                ' getObjectTaggedFromFolder, not looked up through an inspector as in PreTest and
                ' Test.
                pioItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar))
                If Not (pioItem Is Nothing) Then
                    ' An open inspector is closed with olDiscard, which drops any unsaved edits,
                    ' before deleteJalralorItem removes the item.
                    If Not (pioItem.GetInspector Is Nothing) Then DirectCast(pioItem.GetInspector(), OutlookInterop._Inspector).Close(OutlookInterop.OlInspectorClose.olDiscard)
                    pioJalralorManager.deleteJalralorItem(pioItem, Resources)
                End If
                My.Component.TestComplete.FinalTasks(Resources)
            End If
        Catch envex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim envex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            envex.ErrorNumber = enuExceptionNumber.AU7x4204_TestComplete_Error
            Trace.TraceError("Error : " & envex.ToString())
            Throw envex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".TestComplete")
        End Try
        ' Called once cleanup has run, or directly when the ProgID check failed.
        Return MyBase.TestComplete()
    End Function

End Class
