Imports Microsoft.Win32

''' <summary>The units' lifecycle from a component start: every unit, the PreTest branches, the Outlook context.</summary>
Public Class LifecycleTests

    ''' <summary>
    ''' Each unit alone: PreInit, Init and InitComplete at the start, then Next runs PreTest, Test and
    ''' TestComplete. No phase throws; the unit ends with a result for the server, or with the message
    ''' that sends it back (items changed, no printer here).
    ''' </summary>
    <Fact>
    Public Sub EveryUnitRunsItsPhasesWithoutAnException()
        Dim failures As New List(Of String)
        For Each unit As String In OutlookRun.AllUnits()
            Using run As New OutlookRun
                run.Start(unit)
                If run.QuitMode = -1 Then run.Click("cmdNext")
                If run.Errors.Count > 0 Then failures.Add(unit & ": " & run.Errors(0))
                If run.Asked.Count = 0 AndAlso run.Dialogs.Count = 0 Then failures.Add(unit & ": neither a result nor a message")
            End Using
        Next
        Assert.Empty(failures)
    End Sub

    ''' <summary>An exercise item the learner altered: PreTest shows why and starts the unit again, items made anew.</summary>
    <Fact>
    Public Sub AnAlteredItemStartsTheUnitAgain()
        Using run As New OutlookRun
            run.Start("AU7x5118")
            Dim folder As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderContacts).Folders("JALRALOR Exercice")
            Dim contact As ContactItem = CType(folder.Items.Find("[LastName] = 'FAURE'"), ContactItem)
            contact.LastName = "FAURES"
            contact.Save()

            run.Click("cmdNext")

            Assert.Equal({"Les éléments de l'exercice ont été modifiés : l'exercice va recommencer."}, run.Dialogs)
            Assert.Empty(run.Asked)
            folder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderContacts).Folders("JALRALOR Exercice")
            Assert.NotNull(folder.Items.Find("[LastName] = 'FAURE'"))
            Assert.Null(folder.Items.Find("[LastName] = 'FAURES'"))
        End Using
    End Sub

    ''' <summary>The exercise folder left: PreTest asks the learner to go back and waits; then Next tests.</summary>
    <Fact>
    Public Sub LeavingTheExerciseFolderWaitsForTheLearner()
        Using run As New OutlookRun
            run.Start("AU7x5118")
            Dim explorer As Explorer = run.Outlook.ActiveExplorer()
            Dim exercise As MAPIFolder = explorer.CurrentFolder
            explorer.SelectFolder(run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox))

            run.Click("cmdNext")
            Assert.Equal({"Affichez le dossier de l'exercice, puis validez à nouveau."}, run.Dialogs)
            Assert.Empty(run.Asked)

            explorer.SelectFolder(exercise)
            run.Click("cmdNext")
            Assert.Equal(0, run.LastResult.Score)
        End Using
    End Sub

    ''' <summary>
    ''' The package enables the Outlook 2010 context: with no default mail profile in the registry the
    ''' component's start initializes it (here it stops at the registry import, which has no regedit to
    ''' run), with one it leaves it; the exercise starts either way.
    ''' </summary>
    <Fact>
    Public Sub TheOutlookContextRunsFromTheComponentStart()
        Const Profiles As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
        Dim trace As New IO.StringWriter
        Dim listener As New TextWriterTraceListener(trace)
        System.Diagnostics.Trace.Listeners.Add(listener)
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(Profiles)
                key.DeleteValue("DefaultProfile", False)
            End Using
            Using run As New OutlookRun
                run.Start("AU7x5101")
                listener.Flush()
                Assert.Contains("Initializing context...", trace.ToString())
                Assert.Contains("Generation fichier Reg", trace.ToString())
                Assert.Contains("Outlook2010Context.StartCmd", trace.ToString())
                Assert.True(run.MainForm.Visible)
            End Using

            ' A default profile there (as Outlook's first start writes it): no context is needed.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(Profiles)
                key.SetValue("DefaultProfile", "Outlook")
            End Using
            trace.GetStringBuilder().Clear()
            Using run As New OutlookRun
                run.Start("AU7x5101")
                listener.Flush()
                Assert.Contains("No initialization required", trace.ToString())
                Assert.DoesNotContain("Initializing context...", trace.ToString())
            End Using
        Finally
            ' Left in the listeners (the component's threads may be tracing), writing nowhere.
            listener.Writer = IO.TextWriter.Null
        End Try
    End Sub

End Class
