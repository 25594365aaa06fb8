''' <summary>
''' One unit of each exercise group run through Interop.Manager as the WinApp runs it: the learner's
''' action done on the Outlook stand-in gives 100 and the well-done message; nothing done gives 0 and
''' the unit's first failing message.
''' </summary>
Public Class ExerciseTests

    ' Mail: show the Sent Items folder.
    <Fact>
    Public Sub ShowingSentItemsPassesAU7x4102()
        Using run As New OutlookRun
            run.Start("AU7x4102")
            run.Outlook.ActiveExplorer().SelectFolder(run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
            Assert.Contains("Bravo", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub LeavingTheRootFolderFailsAU7x4102()
        Using run As New OutlookRun
            run.Start("AU7x4102")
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
            Dim contact As ContactItem = CType(contacts.Items.Add(OlItemType.olContactItem), ContactItem)
            contact.FullName = "Claire MOREAU"
            contact.BusinessAddressStreet = "9 rue de la Paix"
            contact.BusinessAddressCity = "Nantes"
            contact.BusinessAddressPostalCode = "44000"
            contact.Save()
            run.Click("cmdNext")
            Assert.Equal(100, run.LastResult.Score)
            contact.Delete()
        End Using
    End Sub

    <Fact>
    Public Sub ContactsFolderNotShownFailsAU7x4120()
        Using run As New OutlookRun
            run.Start("AU7x4120")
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
            task.Save()
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
            Assert.Contains("(B)", run.LastResult.Message)
            task.Delete()
        End Using
    End Sub

End Class
