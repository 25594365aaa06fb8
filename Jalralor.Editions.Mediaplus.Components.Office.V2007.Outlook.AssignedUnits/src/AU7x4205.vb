' Runs one graded Outlook exercise through the plug-in lifecycle. PreInit checks the environment
' and closes leftover dialog windows, and Init and InitComplete set up a day view with a tagged
' appointment for tomorrow. PreTest re-checks the environment and looks for that item, Test scores
' the user's work, and TestComplete restores settings and deletes the appointment. Each phase
' returns the first non-Ok ReadyState a helper check gives, or the base class result when all
' pass. The "JALRALOR" tag, the var_dialogboxnames caption list and the single pioUserParameters
' instance are the state these phases share.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.JalralorFolderManager
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Imports Microsoft.Office.Interop.Outlook

Friend Class AU7x4205
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declarations "

    ''' <summary>
    ''' One instance per object, handed to QuickSearchDialogBox and SaveParamUser in PreInit and to
    ''' RestoreParamUser in TestComplete, so all three calls work on the same object.
    ''' </summary>
    Dim pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used only in TestComplete, to find the appointment carrying the "JALRALOR" tag and delete
    ''' it.
    ''' </summary>
    Dim pioJalralorManager As New Tools.JalralorFolderManager
    Dim pioCommon As New Tools.Common
    ''' <summary>
    ''' Finds top-level windows by caption and closes or shows them. PreInit and TestComplete use it
    ''' to close the dialogs named in var_dialogboxnames, and Test uses it to find the open dialog
    ''' and read its print style.
    ''' </summary>
    Dim pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' One code per phase plus getSelectedAppointment. Each phase sets its code as ErrorNumber on
    ''' the exception that wraps an unexpected error, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4205_PreInit_Error = 2043920
        AU7x4205_Init_Error = 2043921
        AU7x4205_InitComplete_Error = 2043922
        AU7x4205_PreTest_Error = 2043923
        AU7x4205_Test_Error = 2043924
        AU7x4205_TestComplete_Error = 2043925
        AU7x4205_getSelectedAppointment_Error = 2043926
    End Enum

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field. Init reads SourceFilePath and FullPersonalPath from it.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Runs the environment checks in a fixed order and returns the first non-Ok status. Steps
    ''' after a failed check, including saving the user parameters and showing the calendar, do not
    ''' run.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()

        Try
            Dim lioState As ReadyState
            Dim lioWindows As IntPtr
            Dim lstrDialogBoxNames() As String
            Dim lintCount As Integer

            lioState = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
                ' var_dialogboxnames is a semicolon-separated list of window captions. For
                ' example, "A;B" gives two captions, and each one found open is closed, so no
                ' dialog left from an earlier run is still open when Test looks for one.
                lstrDialogBoxNames = MyBase.Resources.GetStringValue("var_dialogboxnames").Split(";"c)
                For lintCount = 0 To lstrDialogBoxNames.Length - 1
                    lioWindows = pioDialogBox.getHwndWindow(lstrDialogBoxNames(lintCount))
                    ' The Integer from ToInt32 is converted to Boolean, so any non-zero handle
                    ' counts as an open window and a zero handle skips the close.
                    If lioWindows.ToInt32 Then pioDialogBox.closeWindow(lioWindows)
                Next
            Else
                Return lioState
            End If

            ' This check comes after the close loop, so it sees the windows as they are once the
            ' leftover dialogs have been closed.
            lioState = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
            Else
                Return lioState
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' A non-Ok status here returns before SaveParamUser runs, so no user parameters are
            ' stored for TestComplete to restore.
            lioState = My.Component.ApplicationManager.IsPrinterExist(MyBase.Resources)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
            Else
                Return lioState
            End If

            lioState = My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
            Else
                Return lioState
            End If

            ' The parameters are saved before the calendar explorer is shown maximized, and
            ' FinalTasks runs last, only once every earlier check has passed.
            My.Component.PreInit.SaveParamUser(pioUserParameters, MyBase.Resources)
            pioCommon.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized)
            My.Component.PreInit.FinalTasks(MyBase.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            ' Rethrown as is, so the ErrorNumber set by whichever code raised it is kept rather
            ' than replaced with PreInit_Error.
            Throw
        Catch ex As System.Exception
            ' Any other exception is wrapped with the original as its inner exception, numbered
            ' PreInit_Error, traced and rethrown. The same pattern ends every phase below.
            Dim exFinal As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU7x4205_PreInit_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            Throw exFinal
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")

        End Try

        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Builds a FolderInfos from the source path and the per-user destination path in Paths. It
    ''' then redisplays the active explorer's current folder through pioCommon and runs the
    ''' component's Init final tasks before returning the base result.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lioFolder As MAPIFolder = Nothing
        Dim lioFileInfos As FileInfos
        Dim lioFilesInfos As FolderInfos
        Dim lioFolderInfos As FolderInfos

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Try
            lioFilesInfos = New FolderInfos
            lioFilesInfos.SourceFolder = Me.Paths.SourceFilePath
            lioFilesInfos.DestinationFolder = Me.Paths.FullPersonalPath(MyBase.Resources)

            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks(MyBase.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim exFinal As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU7x4205_Init_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            Throw exFinal
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            lioFilesInfos = Nothing
            lioFileInfos = Nothing
            lioFolderInfos = Nothing
        End Try

        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioCalendarView As CalendarView = Nothing
        Dim lioAppointmentItem As AppointmentItem = Nothing
        Dim lioFolder As MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Try

            ' Applies the view named by calendarviewname to the current folder and then casts its
            ' CurrentView to CalendarView. If the applied view is not a calendar view, CType
            ' throws and the error comes out as InitComplete_Error.
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item(Resources.GetStringValue("calendarviewname")).Apply()
            lioCalendarView = CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, CalendarView)
            ' The day view mode must be set before Apply, or the change is not shown.
            lioCalendarView.CalendarViewMode = OlCalendarViewMode.olCalendarViewDay
            lioCalendarView.Apply()

            ' The item is saved once before its fields are filled in and again after tagging at
            ' the second Save, so the times, subject and tag are all stored.
            lioAppointmentItem = My.Component.ApplicationManager.Application.CreateItem(OlItemType.olAppointmentItem)
            lioAppointmentItem.Save()
            ' Today.AddDays(1) handles month and year rollover. On the last day of a month the
            ' start moves to the 1st of the next month at 14:00, and the end at 16:00 gives a
            ' two-hour block.
            lioAppointmentItem.Start = New Date(Today.AddDays(1).Year, Today.AddDays(1).Month, Today.AddDays(1).Day, 14, 0, 0)
            lioAppointmentItem.End = New Date(Today.AddDays(1).Year, Today.AddDays(1).Month, Today.AddDays(1).Day, 16, 0, 0)
            lioAppointmentItem.Subject = MyBase.Resources.GetStringValue("subject_appointment")
            ' With no reminder set, no reminder window pops up while the user works.
            lioAppointmentItem.ReminderSet = False
            lioAppointmentItem.BusyStatus = OlBusyStatus.olOutOfOffice
            ' The "JALRALOR" user property is the tag that marks this appointment. PreTest,
            ' getSelectedAppointment and TestComplete all look the item up by this same name, so
            ' renaming it means changing all four places.
            lioAppointmentItem.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            ' Saves the item again so the tag property added above is stored with it.
            lioAppointmentItem.Save()

            ' Switching the explorer to the Inbox and then back to the default Calendar leaves it
            ' on the folder that getSelectedAppointment requires when Test runs.
            lioFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(lioFolder)
            lioFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar)
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(lioFolder)

            ' Moves the day view to tomorrow, the day of the appointment created above, so the
            ' user can see it.
            lioCalendarView.GoToDate(Today.AddDays(1))

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim exFinal As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU7x4205_InitComplete_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            Throw exFinal
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Repeats the printer and common checks, makes sure an explorer exists, brings the application
    ''' forward, and then requires the tagged item in the default calendar. The first non-Ok status
    ''' is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioFolder As MAPIFolder = Nothing
        Dim lioAppointmentItem As AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try
            Dim lioState As ReadyState

            lioState = My.Component.ApplicationManager.IsPrinterExist(MyBase.Resources)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
            Else
                Return lioState
            End If

            lioState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
            Else
                Return lioState
            End If

            lioState = My.Component.PreTest.hasExplorer(MyBase.Resources)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
            Else
                Return lioState
            End If


            ' Activation comes after hasExplorer has returned Ok and before the item lookup below.
            My.Component.ApplicationManager.Activate()

            ' Looks in the default calendar for the item tagged "JALRALOR" in InitComplete,
            ' passing False as the last argument.
            lioState = My.Component.PreTest.hasCorrectItemInFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar), MyBase.Resources, False)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
            Else
                Return lioState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim exFinal As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU7x4205_PreTest_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            Throw exFinal
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades in a fixed order: the tagged appointment must be selected (Html_Response_B), then one
    ''' of the named dialogs must be open (Html_Response_C), then the chosen print style must equal
    ''' var_memostylename (Html_Response_A). A failed criterion gives Score 0 but still returns an
    ''' Ok status, so a wrong answer is not reported as an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        Dim lioWindows As IntPtr
        Dim lstrPrintSyle As String = ""
        ' The ByRef result gets a fresh Result before the Try, so every return path below fills in
        ' this new object.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Checked first, so when the appointment is not selected no dialog lookup is done.
            If Not Me.getSelectedAppointment Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' Stops at the first caption whose window is open, and lioWindows keeps that handle.
            ' For example, with "A;B;C" and only B open, the loop ends at B and C is never looked
            ' up. When none is open, the zero handle from the last lookup remains.
            For Each lstrDialogBoxName As String In Resources.GetStringValue("var_dialogboxnames").Split(";"c)
                lioWindows = pioDialogBox.getHwndWindow(lstrDialogBoxName)
                If lioWindows.ToInt32 <> 0 Then Exit For
            Next
            ' A zero handle means no window with any of those names is open, which is answered with
            ' Html_Response_C.
            If lioWindows.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' Récupération du style sélectionné.
            lstrPrintSyle = pioDialogBox.getPrintStyleSelected(lioWindows, MyBase.Resources.GetStringValue("var_printstylegroup"))

            ' Test afin de définir le message retourné.
            If lstrPrintSyle <> Resources.GetStringValue("var_memostylename") Then
                ' Reached when the dialog's selected style differs from var_memostylename. The
                ' "#1" placeholder in Html_Response_A is replaced with the style the dialog
                ' reported, so the message names what the user chose.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A").Replace("#1", lstrPrintSyle)
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' The full score is given only after all three checks above have passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim exFinal As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU7x4205_Test_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            Throw exFinal
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        ' Reached only through the success path, because every failed criterion returns early
        ' inside the Try.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioWindows As IntPtr
        Dim lioAppointmentItem As AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Try

            ' Execution uniquement sour Outlook 2007.
            If Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then Return MyBase.TestComplete

            ' Reached only when the ProgID "Outlook.Application.12" resolves. Otherwise
            ' TestComplete returns the base result at once, and no restore, window closing or
            ' appointment deletion takes place.
            Dim lioState As ReadyState
            lioState = My.Component.TestComplete.CommonTasks(Resources)
            ' On teste le statut de 'lioState.ReadyState'.
            ' Attention, l'enuReadyState.Ok == 1.
            If lioState.ReadyState = enuReadyState.Ok Then
            Else
                Return lioState
            End If

            ' Runs only when CommonTasks returned Ok, and restores through the same
            ' pioUserParameters object PreInit gave to SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters)

            ' Fermeture des différentes fenêtres ouvertes.
            Dim lstrDialogBoxNames() As String
            Dim lintCount As Integer

            ' Split always returns at least one element, so the first iteration always runs.
            ' Before any dialog is closed, it finds the active explorer's window by its caption
            ' and maximizes it.
            lstrDialogBoxNames = MyBase.Resources.GetStringValue("var_dialogboxnames").Split(";"c)
            For lintCount = 0 To lstrDialogBoxNames.Length - 1
                If lintCount = 0 Then
                    lioWindows = pioDialogBox.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption)
                    pioDialogBox.showHwndWindow(lioWindows, Tools.DialogBox.enuWindowShowStyle.ShowMaximized)
                End If
                lioWindows = pioDialogBox.getHwndWindow(lstrDialogBoxNames(lintCount))
                ' As in PreInit, a non-zero handle converts to True and the named dialog is
                ' closed, and a zero handle is skipped.
                If lioWindows.ToInt32 Then pioDialogBox.closeWindow(lioWindows)
            Next

            ' Finds the tagged appointment in the default calendar. When it is found, any open
            ' inspector is closed with olDiscard, dropping unsaved edits, and the item is then
            ' deleted through pioJalralorManager.
            lioAppointmentItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar))
            If Not lioAppointmentItem Is Nothing Then
                If Not lioAppointmentItem.GetInspector Is Nothing Then lioAppointmentItem.GetInspector.Close(OlInspectorClose.olDiscard)
                pioJalralorManager.deleteJalralorItem(lioAppointmentItem, Resources)
            End If

            ' FinalTasks runs after the deletion and only when no earlier step has thrown.
            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim exFinal As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU7x4205_TestComplete_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            Throw exFinal
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Returns True only when the active explorer shows the default calendar, the folder paths
    ''' being compared after ToLower, and some selected item is an AppointmentItem whose
    ''' UserProperties gives a non-Nothing value for "JALRALOR".
    ''' </summary>
    Private Function getSelectedAppointment() As Boolean

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".getSelectedAppointment")
        Trace.Indent()

        Try

            ' Si la sélection de l'utilisateur ne valide pas, on ne passe plus.
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower <> My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar).FolderPath.ToLower Then Return False
            ' An empty selection returns False before the loop.
            If My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Count = 0 Then Return False
            ' Selection is indexed from 1 to Count. In a selection of three where only item 2 is
            ' the tagged appointment, True is returned at index 2 and item 3 is not examined.
            For lintCount As Integer = 1 To My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Count
                If TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.Selection(lintCount) Is AppointmentItem Then
                    ' When no selected appointment has the tag, the loop ends and the function
                    ' reaches End Function, where it returns the Boolean default False.
                    If CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection(lintCount), AppointmentItem).UserProperties("JALRALOR") IsNot Nothing Then Return True
                End If
            Next

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, while any other error is
            ' wrapped with getSelectedAppointment_Error. Test does not catch either, so both pass
            ' up through Test's own handlers.
            Throw
        Catch ex As System.Exception
            Dim exFinal As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getSelectedAppointment de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU7x4205_getSelectedAppointment_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            Throw exFinal
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getSelectedAppointment")
        End Try

    End Function

#End Region

End Class
