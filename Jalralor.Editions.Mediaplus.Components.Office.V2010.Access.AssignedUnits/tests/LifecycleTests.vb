Imports System.Diagnostics

''' <summary>
''' Every unit of the component through its six phases, and the PreTest branches that send the
''' learner back or make the learner wait.
''' </summary>
Public Class LifecycleTests

    ''' <summary>
    ''' Class names in run order, 91 in all; the last two are the animated units whose scores are
    ''' checked by position at the end of the lifecycle test.
    ''' </summary>
    Friend Shared ReadOnly AllUnits As String() = {
        "AU1x5101", "AU1x5102", "AU1x5103", "AU1x5104", "AU1x5105", "AU1x5106", "AU1x5107", "AU1x5108", "AU1x5109", "AU1x5110",
        "AU1x5111", "AU1x5112", "AU1x5113", "AU1x5114", "AU1x5115", "AU1x5116", "AU1x5117",
        "AU1x5201", "AU1x5202", "AU1x5203", "AU1x5204", "AU1x5205", "AU1x5206", "AU1x5207", "AU1x5208", "AU1x5209", "AU1x5210", "AU1x5211",
        "AU1x5301", "AU1x5302", "AU1x5303", "AU1x5304", "AU1x5305", "AU1x5306", "AU1x5307", "AU1x5308",
        "AU1x5401", "AU1x5402", "AU1x5403", "AU1x5404", "AU1x5405", "AU1x5406", "AU1x5407", "AU1x5408", "AU1x5409", "AU1x5410",
        "AU1x5411", "AU1x5412", "AU1x5413", "AU1x5414", "AU1x5415", "AU1x5416", "AU1x5417", "AU1x5418", "AU1x5419", "AU1x5420",
        "AU1x5421", "AU1x5422", "AU1x5423",
        "AU1x5501", "AU1x5502", "AU1x5503", "AU1x5504", "AU1x5505", "AU1x5506", "AU1x5507", "AU1x5508",
        "AU1x5601", "AU1x5602", "AU1x5603", "AU1x5604", "AU1x5605", "AU1x5606", "AU1x5607", "AU1x5608", "AU1x5609", "AU1x5610",
        "AU1x5611", "AU1x5612", "AU1x5613", "AU1x5614", "AU1x5615", "AU1x5616", "AU1x5617", "AU1x5618", "AU1x5619", "AU1x5620",
        "AU1x5621", "AU1x5622",
        "AU1x588001", "AU1x588002"}

    <Fact>
    Public Sub EveryUnitRunsItsSixPhasesAndTheListEndsWithQuit()
        Using run As New AccessRun
            run.Start(AllUnits)
            Dim clicks As Integer = 0
            ' The loop stops at the first of a quit, an exception, or 2 × 91 = 182 clicks, so a
            ' unit that never moves on cannot keep the test running forever.
            Do While run.QuitMode = -1 AndAlso run.Exceptions.Count = 0 AndAlso clicks < 2 * AllUnits.Length
                clicks += 1
                run.Click("cmdNext")
            Loop
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            ' The print exercise finds no printer here: it says so and the next unit starts.
            Assert.Equal({"Aucune imprimante n'est installée : l'exercice est passé."}, run.Dialogs)
            ' The print unit that finds no printer is passed without reporting to the server, so
            ' 91 units give 90 AskServer calls.
            Assert.Equal(AllUnits.Length - 1, run.Asked.Count)
            ' Mode 3 is the quit mode that comes after the last unit of the list, the same value
            ' DoneThenNotDone expects.
            Assert.Equal(3, run.QuitMode)
            ' Nothing was done: the animated units give no points (their pages have no browser engine here).
            Assert.Equal({0, 0}, run.Results.Skip(run.Results.Count - 2).Select(Function(r) r.Score))
            Assert.Equal("L'animation n'a pas été suivie jusqu'à la fin.", run.Results.Last().Message)
            ' Access is closed with the component.
            run.Manager.Dispose()
            ' Disposing the Manager must also end Access, so no MSACCESS process is left.
            Assert.Empty(Process.GetProcessesByName("MSACCESS"))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWorkingDatabaseStartsTheUnitAgain()
        Using run As New AccessRun
            run.Start("AU1x5502")
            run.Access.CloseCurrentDatabase()
            run.Click("cmdNext")
            Assert.Equal({"La base de données AU1x5502 n'est plus ouverte. L'exercice va recommencer."}, run.Dialogs)
            ' The restart sends nothing to the server: the closed database gives a message and no
            ' result.
            Assert.Empty(run.Asked)
            ' The unit started again on a new copy of its database.
            Assert.EndsWith("AU1x5502.accdb", run.Database.Name)
            run.Access.DoCmd.OpenReport("EtatClients", Microsoft.Office.Interop.Access.AcView.acViewPreview)
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingAccessStartsTheUnitAgainInANewAccess()
        Using run As New AccessRun
            run.Start("AU1x5502")
            ' The first Application is kept so that it can be compared with the one the component
            ' starts after the restart.
            Dim first As Microsoft.Office.Interop.Access.Application = run.Access
            first.Quit()
            run.Click("cmdNext")
            Assert.Equal({"Access a été fermé. L'exercice va recommencer."}, run.Dialogs)
            Assert.NotSame(first, run.Access)
            ' Exactly one MSACCESS process must remain: the one that quit is gone and one new one
            ' runs.
            Assert.Single(Process.GetProcessesByName("MSACCESS"))
            run.Access.DoCmd.OpenReport("EtatClients", Microsoft.Office.Interop.Access.AcView.acViewPreview)
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub ADialogLeftOpenInAccessMakesTheLearnerWait()
        Using run As New AccessRun
            run.Start("AU1x5502")
            run.Access.DoCmd.OpenReport("EtatClients", Microsoft.Office.Interop.Access.AcView.acViewPreview)
            ' A non-empty StandInModalDialog makes Access report an open dialog, and PreTest then
            ' answers with the busy message without testing; the empty string set later clears it.
            run.Access.StandInModalDialog = "Imprimer"
            run.Click("cmdNext")
            Assert.Equal({"Access est occupé : fermez la boîte de dialogue ouverte avant de valider."}, run.Dialogs)
            Assert.Empty(run.Asked)
            run.Access.StandInModalDialog = ""
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub QuittingWhileAccessIsBusyIsRefused()
        Using run As New AccessRun
            run.Start("AU1x5502")
            run.Access.StandInModalDialog = "Imprimer"
            ' cmdQuit goes through the same busy check, so no Quit event fires and QuitMode stays
            ' at -1 while the dialog is open.
            run.Click("cmdQuit")
            Assert.Equal({"Access est occupé : fermez la boîte de dialogue ouverte avant de valider."}, run.Dialogs)
            Assert.Equal(-1, run.QuitMode)
            run.Access.StandInModalDialog = ""
            run.Click("cmdQuit")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            ' Only the fact that a quit happened is checked here, not which mode it used.
            Assert.NotEqual(-1, run.QuitMode)
        End Using
    End Sub

End Class
