''' <summary>
''' One unit of each exercise group run through Interop.Manager as the WinApp runs it: the learner's
''' action done on the Outlook stand-in gives 100 and the well-done message; nothing done gives 0 and
''' the unit's first failing message.
''' </summary>
Public Class ExerciseTests

    ' Mail: show the Sent Items folder.
    <Fact>
    Public Sub ShowingSentItemsPassesAU7x4102()
        ' Each test runs inside its own OutlookRun, whose Dispose closes any Outlook left open, so
        ' no test sees the previous test's Outlook session.
        Using run As New OutlookRun
            run.Start("AU7x4102")
            ' The folder is selected in the active explorer before cmdNext, because Next runs
            ' PreTest and Test on whatever state the learner left in Outlook.
            run.Outlook.ActiveExplorer().SelectFolder(run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
            ' Click first asserts that the button is visible and enabled, then raises its OnClick;
            ' LastResult then reads the last result the server was told of, and throws if nothing
            ' was asked.
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
            Assert.Contains("Bravo", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub LeavingTheRootFolderFailsAU7x4102()
        Using run As New OutlookRun
            run.Start("AU7x4102")
            ' Nothing is done after Start, so the test checks what the unit reports for the folder
            ' it opened on: score 0 and the message tagged (A).
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
    End Sub

    ' Contacts: in the Contacts folder, a new contact with the expected business address.
    <Fact>
    Public Sub NewContactWithItsAddressPassesAU7x4120()
        Using run As New OutlookRun
            run.Start("AU7x4120")
            Dim contacts As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderContacts)
            run.Outlook.ActiveExplorer().SelectFolder(contacts)
            ' Items.Add on the Contacts folder creates the contact in that folder; CreateItem
            ' would not let the test choose it.
            Dim contact As ContactItem = CType(contacts.Items.Add(OlItemType.olContactItem), ContactItem)
            contact.FullName = "Claire MOREAU"
            contact.BusinessAddressStreet = "9 rue de la Paix"
            contact.BusinessAddressCity = "Nantes"
            contact.BusinessAddressPostalCode = "44000"
            contact.Save()
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
            ' The contact is deleted so that later runs on the same Outlook do not find it in
            ' Contacts.
            contact.Delete()
        End Using
    End Sub

    <Fact>
    Public Sub ContactsFolderNotShownFailsAU7x4120()
        Using run As New OutlookRun
            run.Start("AU7x4120")
            ' Selecting the Inbox instead of Contacts makes the unit stop at its first check,
            ' tagged (A).
            run.Outlook.ActiveExplorer().SelectFolder(run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox))
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
    End Sub

    ' Tasks: a new task starting tomorrow, due in three days, of high importance.
    <Fact>
    Public Sub NewTaskWithItsDatesPassesAU7x4208()
        Using run As New OutlookRun
            run.Start("AU7x4208")
            Dim task As TaskItem = CType(run.Outlook.CreateItem(OlItemType.olTaskItem), TaskItem)
            task.Subject = "Préparer la réunion JALRALOR"
            ' The dates are relative to the run day: run on the 10th, the task starts on the 11th
            ' and is due on the 13th.
            task.StartDate = Date.Today.AddDays(1)
            task.DueDate = Date.Today.AddDays(3)
            task.Importance = OlImportance.olImportanceHigh
            task.Save()
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
            task.Delete()
        End Using
    End Sub

    <Fact>
    Public Sub TaskWithoutItsImportanceFailsAU7x4208()
        Using run As New OutlookRun
            run.Start("AU7x4208")
            Dim task As TaskItem = CType(run.Outlook.CreateItem(OlItemType.olTaskItem), TaskItem)
            task.Subject = "Préparer la réunion JALRALOR"
            task.StartDate = Date.Today.AddDays(1)
            task.DueDate = Date.Today.AddDays(3)
            ' This is the same task as the passing test but with Importance left unset, so the
            ' earlier checks pass and the failure is reported as (B).
            task.Save()
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(B)", run.LastResult.Message)
            task.Delete()
        End Using
    End Sub

    ' Categories: the third category given to the two contacts that have none.
    <Fact>
    Public Sub ThirdCategoryOnTheNewContactsPassesAU7x4304()
        Using run As New OutlookRun
            run.Start("AU7x4304")
            ' Only the two contacts matched by last name get the category; any other contact in
            ' the exercise folder is left as found.
            For Each contact As ContactItem In ExerciseContacts(run)
                If contact.LastName = "FAURE" OrElse contact.LastName = "BLANC" Then
                    contact.Categories = "Partenaires"
                    contact.Save()
                End If
            Next
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub ContactsLeftWithoutCategoryFailAU7x4304()
        Using run As New OutlookRun
            run.Start("AU7x4304")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
    End Sub

    ' Calendar: the exercise's appointment made recurring every day (Outlook stores the pattern's text).
    <Fact>
    Public Sub DailyAppointmentPassesAU7x4203()
        Using run As New OutlookRun
            run.Start("AU7x4203")
            Dim appointment As AppointmentItem = ExerciseAppointment(run)
            ' The item is made a recurrence master and its pattern text is written directly, so
            ' that Save stores both.
            appointment.RecurrenceState = OlRecurrenceState.olApptMaster
            appointment.PropertyAccessor.SetProperty(RecurrencePatternText, "Tous les jours de 14:00 à 16:00")
            appointment.Save()
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub SingleAppointmentFailsAU7x4203()
        Using run As New OutlookRun
            run.Start("AU7x4203")
            ' ExerciseAppointment throws if no tagged appointment exists, so this line checks that
            ' the unit created its appointment before cmdNext is clicked.
            Assert.NotNull(ExerciseAppointment(run))
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
    End Sub

    ' Calendar: the calendar's view put in month mode, on today.
    <Fact>
    Public Sub MonthViewPassesAU7x4201()
        Using run As New OutlookRun
            run.Start("AU7x4201")
            ' The cast throws unless the current view is a calendar view, so the unit must have
            ' opened the calendar.
            Dim view As CalendarView = CType(run.Outlook.ActiveExplorer().CurrentView, CalendarView)
            view.CalendarViewMode = OlCalendarViewMode.olCalendarViewMonth
            ' Apply is required for the new mode to reach the explorer; setting CalendarViewMode
            ' alone only changes the view object.
            view.Apply()
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub DayViewFailsAU7x4201()
        Using run As New OutlookRun
            run.Start("AU7x4201")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            ' With nothing changed, the view the unit opened passes check (A) and fails at (B).
            Assert.Contains("(B)", run.LastResult.Message)
        End Using
    End Sub

    ' Calendar: a new appointment tomorrow from 14:00, out of office, without reminder.
    <Fact>
    Public Sub NewAppointmentPassesAU7x4202()
        Using run As New OutlookRun
            run.Start("AU7x4202")
            Dim appointment As AppointmentItem = CType(run.Outlook.CreateItem(OlItemType.olAppointmentItem), AppointmentItem)
            appointment.Subject = "Réunion JALRALOR"
            ' Today plus one day plus 14 hours is tomorrow at 14:00; the end, at 16:00, gives a
            ' two-hour appointment.
            appointment.Start = Date.Today.AddDays(1).AddHours(14)
            appointment.End = Date.Today.AddDays(1).AddHours(16)
            appointment.BusyStatus = OlBusyStatus.olOutOfOffice
            appointment.ReminderSet = False
            appointment.Save()
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub NoNewAppointmentFailsAU7x4202()
        Using run As New OutlookRun
            run.Start("AU7x4202")
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(A)", run.LastResult.Message)
        End Using
    End Sub

    ''' <summary>
    ''' This is used only by DailyAppointmentPassesAU7x4203, through PropertyAccessor.SetProperty,
    ''' which takes a property name in this schema form.
    ''' </summary>
    Private Const RecurrencePatternText As String = "http://schemas.microsoft.com/mapi/id/{00062002-0000-0000-C000-000000000046}/8232001E"

    Private Shared Function ExerciseContacts(run As OutlookRun) As IEnumerable(Of ContactItem)
        Dim contacts As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderContacts)
        ' ToList takes a snapshot before the caller edits and saves contacts; Cast throws if the
        ' subfolder holds a non-contact item.
        Return contacts.Folders("JALRALOR Exercice").Items.Cast(Of ContactItem)().ToList()
    End Function

    ''' <summary>
    ''' First throws InvalidOperationException when no calendar appointment has the tag user
    ''' property.
    ''' </summary>
    Private Shared Function ExerciseAppointment(run As OutlookRun) As AppointmentItem
        Dim calendar As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderCalendar)
        ' The unit checks the first appointment of the calendar that carries its tag.
        Return calendar.Items.OfType(Of AppointmentItem)().First(Function(a) a.UserProperties("JALRALOR") IsNot Nothing)
    End Function

    ' Mail: the reply to mail-4 goes to contacts 1, 2, 3 and 5, with contact 4 in copy.
    <Fact>
    Public Sub ReplyWithAnotherCopyFailsAU7x4110()
        Using run As New OutlookRun
            run.Start("AU7x4110")
            ' The Folders indexer looks up the subfolder by its name.
            Dim exercise As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders("JALRALOR Exercice")
            Dim mail As MailItem = Nothing
            For Each item As Object In exercise.Items
                ' The last mail whose subject matches is kept.
                If CType(item, MailItem).Subject = "Réunion du service 4" Then mail = CType(item, MailItem)
            Next
            mail.Display()
            ' The original mail is displayed first, then the reply is displayed, so both are open
            ' in inspectors when the unit checks.
            Dim reply As MailItem = mail.Reply()
            reply.To = "Paul MARTIN; Julie DURAND; Marc LEROY; Luc PETIT"
            ' The To list is right, but CC repeats a recipient from To instead of the expected
            ' copy recipient, so the failure is tagged (B) rather than (A).
            reply.CC = "Paul MARTIN"
            reply.Display()
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(B)", run.LastResult.Message)
        End Using
    End Sub

    ' Mail: the three countries of the new mail become a bulleted list; text and signature stay.
    <Fact>
    Public Sub CountriesAsABulletedListPassAU7x4107()
        Using run As New OutlookRun
            run.Start("AU7x4107")
            ' The unit opens the new mail in an inspector; the cast requires its current item to
            ' be a MailItem.
            Dim mail As MailItem = CType(run.Outlook.ActiveInspector().CurrentItem, MailItem)
            ' The mail as first written, its body tag as Outlook writes it, the countries in a list.
            mail.HTMLBody = "<HTML><BODY lang=FR link=blue vlink=purple><P>Voici la liste des pays visités :</P><UL><LI>France</LI><LI>Italie</LI><LI>Espagne.</LI></UL><P>Bonne lecture.</P><P>Apprenant JALRALOR</P></BODY></HTML>"
            ' Only HTMLBody is changed and the mail is not saved, so the unit reads the open
            ' inspector's item.
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

End Class
