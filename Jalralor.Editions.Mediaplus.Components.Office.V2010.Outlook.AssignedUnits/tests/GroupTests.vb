''' <summary>
''' One unit of each exercise group run from the component's start, through Interop.Manager: the
''' learner's action made on the Outlook stand-in scores 100, nothing done scores 0 with the unit's
''' first message.
''' </summary>
Public Class GroupTests

    ''' <summary>
    ''' Name of the exercise subfolder, looked up by name under the default Contacts folder and kept
    ''' as the only Inbox subfolder that the deletion test leaves alone.
    ''' </summary>
    Private Const ExerciseFolder As String = "JALRALOR Exercice"

    <Fact>
    Public Sub MailShowingSentItems()
        ' Each Using block disposes its run, which removes the Idle handler and disposes the
        ' manager, before the second block starts the same unit again from scratch.
        Using run As New OutlookRun
            run.Start("AU7x5101")
            ' Nothing is done before Next, so the unit's first check fails: score 0 and a message
            ' carrying "(A)".
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
        Using run As New OutlookRun
            run.Start("AU7x5101")
            ' The scored action is making Sent Items the current folder of the active explorer.
            run.Outlook.ActiveExplorer().SelectFolder(run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
            Assert.Contains("Bravo", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub MailCountriesAsABulletedList()
        Using run As New OutlookRun
            run.Start("AU7x5105")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
        Using run As New OutlookRun
            run.Start("AU7x5105")
            ' The cast expects the unit's start to leave a mail open in the active inspector; any
            ' other item type would throw here.
            Dim mail As MailItem = CType(run.Outlook.ActiveInspector().CurrentItem, MailItem)
            ' The mail as first written, the countries in a list, text and signature unchanged.
            mail.HTMLBody = "<HTML><BODY lang=FR link=blue vlink=purple><P>Voici la liste des pays visités :</P><UL><LI>France</LI><LI>Italie</LI><LI>Espagne.</LI></UL><P>Bonne lecture.</P><P>Apprenant JALRALOR</P></BODY></HTML>"
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub ContactsTakingACategory()
        Using run As New OutlookRun
            run.Start("AU7x5118")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
        Using run As New OutlookRun
            run.Start("AU7x5118")
            ' Folders(name) finds the exercise subfolder by its display name under the default
            ' Contacts folder.
            Dim folder As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderContacts).Folders(ExerciseFolder)
            For Each contact As ContactItem In folder.Items
                ' Only contacts holding a user property named contact-15 or contact-16 get the
                ' category; the test relies on the lookup yielding Nothing for contacts without
                ' that property.
                If contact.UserProperties("contact-15") IsNot Nothing OrElse contact.UserProperties("contact-16") IsNot Nothing Then contact.Categories = "Partenaires"
            Next
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub InboxFolderDeletedForGoodStillEndsTheUnit()
        ' The folder the unit made is deleted for good: TestComplete finds it no more and still ends the unit.
        Using run As New OutlookRun
            run.Start("AU7x5215")
            Dim inbox As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            Dim deleted As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            ' Every Inbox subfolder except the exercise folder is removed.
            For Each folder As MAPIFolder In inbox.Folders
                If folder.Name <> ExerciseFolder Then
                    folder.Delete()
                    ' Delete only moves a folder into Deleted Items, so the copy there is deleted
                    ' too, found by the same name; after that it cannot be found anywhere.
                    deleted.Folders(folder.Name).Delete()
                End If
            Next
            run.Click("cmdNext")
            ' No exception reported and exactly one AskServer call: the unit still ends and
            ' reports once, although its folder is gone.
            Assert.Empty(run.Errors)
            Assert.Equal(1, run.Asked.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CalendarGroupOfTwoContactsCalendars()
        Using run As New OutlookRun
            run.Start("AU7x5407")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
        Using run As New OutlookRun
            run.Start("AU7x5407")
            ' The navigation groups of the Calendar module in the active explorer's navigation
            ' pane.
            Dim groups As NavigationGroups = CType(run.Outlook.ActiveExplorer().NavigationPane.Modules.GetNavigationModule(OlNavigationModuleType.olModuleCalendar), CalendarModule).NavigationGroups
            Dim group As NavigationGroup = groups.Create("JALRALOR")
            Dim root As MAPIFolder = run.Outlook.Session.DefaultStore.GetRootFolder()
            For Each owner As String In {"Claire MOREAU (cmoreau@company.example)", "Henri FAURE (hfaure@company.example)"}
                ' Each owner gets a new calendar folder under the default store's root, and that
                ' folder is shown in the new group.
                group.NavigationFolders.Add(root.Folders.Add(owner, OlDefaultFolders.olFolderCalendar))
            Next
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
            ' TestComplete takes the exercise's group away again.
            Assert.Null(groups.Item("JALRALOR"))
        End Using
    End Sub

    <Fact>
    Public Sub CalendarViewInMonthMode()
        Using run As New OutlookRun
            run.Start("AU7x5113")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            ' With nothing done, this unit fails its second check, so the message carries "(B)",
            ' not "(A)".
            Assert.Contains("(B)", run.LastResult.Message)
        End Using
        Using run As New OutlookRun
            run.Start("AU7x5113")
            Dim view As CalendarView = CType(run.Outlook.ActiveExplorer().CurrentView, CalendarView)
            view.CalendarViewMode = OlCalendarViewMode.olCalendarViewMonth
            ' Apply puts the changed mode on the explorer's displayed view; without it only the
            ' view object holds the new mode.
            view.Apply()
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub CalendarNewOutOfOfficeAppointment()
        Using run As New OutlookRun
            run.Start("AU7x5301")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
        Using run As New OutlookRun
            run.Start("AU7x5301")
            Dim appointment As AppointmentItem = CType(run.Outlook.CreateItem(OlItemType.olAppointmentItem), AppointmentItem)
            appointment.Subject = "Réunion d'équipe"
            ' Times are relative to Date.Today (tomorrow, 14:00 to 16:00), so the test works on
            ' any day it runs.
            appointment.Start = Date.Today.AddDays(1).AddHours(14)
            appointment.End = Date.Today.AddDays(1).AddHours(16)
            appointment.BusyStatus = OlBusyStatus.olOutOfOffice
            appointment.ReminderSet = False
            ' Saving a created appointment places it in the default Calendar, where the unit looks
            ' for it.
            appointment.Save()
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub TasksAssigningTheOpenTask()
        Using run As New OutlookRun
            run.Start("AU7x5310")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
        Using run As New OutlookRun
            run.Start("AU7x5310")
            Dim task As TaskItem = CType(run.Outlook.ActiveInspector().CurrentItem, TaskItem)
            ' Adding a recipient to the open task is the assignment; the task is not saved before
            ' Next.
            task.Recipients.Add("Claire MOREAU (cmoreau@company.example)")
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub AnimatedUnitWithoutItsPageStops()
        ' The page is there but no browser engine runs it here: the unit is shown, and Test reads no
        ' "Bravo" from the page, so it scores 0.
        Using run As New OutlookRun
            run.Start("AU7x588001")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            ' The missing browser engine gives a 0 score but raises no exception.
            Assert.Empty(run.Errors)
        End Using
    End Sub

End Class
