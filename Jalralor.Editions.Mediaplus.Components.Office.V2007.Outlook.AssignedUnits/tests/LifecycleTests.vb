Imports Microsoft.Win32

''' <summary>
''' Every unit of the component through its phases, and the PreTest branches that send a unit back to
''' its start, as the WinApp runs them through Interop.Manager on the Outlook stand-in.
''' </summary>
Public Class LifecycleTests

    Private Const NoPrinter As String = "Aucune imprimante"
    Private Const ItemsAltered As String = "Les éléments de l'exercice ont été modifiés"

    ''' <summary>
    ''' PreInit, Init and InitComplete open the unit; Next runs PreTest, Test and TestComplete: a score
    ''' and a message come back, or PreTest sends the unit back to its start with its message. The
    ''' print units stop at PreInit with their message on a machine with no printer.
    ''' </summary>
    <Fact>
    Public Sub EveryUnitRunsItsPhases()
        Dim units As String() = OutlookRun.AllUnits()
        Assert.Equal(43, units.Length)
        For Each unit As String In units
            Using run As New OutlookRun
                run.Start(unit)
                Assert.True(run.Errors.Count = 0, unit & ": " & String.Join(vbLf, run.Errors))
                If run.QuitMode <> -1 Then
                    Assert.Contains(run.Dialogs, Function(d) d.StartsWith(NoPrinter))
                    Continue For
                End If
                Assert.Equal(unit, run.CurrentUnit)
                run.Click("cmdNext")
                Assert.True(run.Errors.Count = 0, unit & ": " & String.Join(vbLf, run.Errors))
                If run.Asked.Count = 0 Then
                    Assert.True(run.Dialogs.Count > 0, unit & " gave no result and no message")
                    Assert.Equal(unit, run.CurrentUnit)
                Else
                    Assert.True(run.LastResult.Score = 0 OrElse run.LastResult.Score = 100, unit)
                End If
            End Using
        Next
    End Sub

    ''' <summary>Outlook closed by the learner: PreTest starts the unit again, which opens Outlook again.</summary>
    <Fact>
    Public Sub OutlookClosedStartsTheUnitAgain()
        Using run As New OutlookRun
            run.Start("AU7x4102")
            run.Outlook.Quit()
            run.Click("cmdNext")
            Assert.Empty(run.Asked)
            Assert.Contains(run.Dialogs, Function(d) d.StartsWith("Outlook a été fermé"))
            Assert.Equal("AU7x4102", run.CurrentUnit)
            Assert.NotEmpty(Process.GetProcessesByName("OUTLOOK"))
        End Using
    End Sub

    ''' <summary>A mail of the exercise folder deleted: PreTest starts the unit again with its message.</summary>
    <Fact>
    Public Sub AlteredExerciseFolderStartsTheUnitAgain()
        Using run As New OutlookRun
            run.Start("AU7x4112")
            Dim inbox As MAPIFolder = run.Outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            Dim exercise As MAPIFolder = inbox.Folders("JALRALOR Exercice")
            CType(exercise.Items(1), MailItem).Delete()
            run.Click("cmdNext")
            Assert.Empty(run.Asked)
            Assert.Contains(run.Dialogs, Function(d) d.StartsWith(ItemsAltered))
            Assert.Equal("AU7x4112", run.CurrentUnit)
        End Using
    End Sub

    ''' <summary>
    ''' The package enables the Outlook 2007 context: with no default mail profile in the registry the
    ''' component's start runs it (up to the registry import, which has no regedit here), with one it
    ''' does not; the unit opens either way. The registry is left as it was found.
    ''' </summary>
    <Fact>
    Public Sub TheOutlookContextRunsFromTheComponentStart()
        Const Profiles As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
        Dim found As Object = Registry.GetValue("HKEY_CURRENT_USER\" & Profiles, "DefaultProfile", Nothing)
        Dim trace As New IO.StringWriter
        Dim listener As New TextWriterTraceListener(trace)
        System.Diagnostics.Trace.Listeners.Add(listener)
        Try
            For Each profile As String In {Nothing, "Outlook"}
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(Profiles)
                    If profile Is Nothing Then key.DeleteValue("DefaultProfile", False) Else key.SetValue("DefaultProfile", profile)
                End Using
                trace.GetStringBuilder().Clear()
                Using run As New OutlookRun
                    run.Start("AU7x4102")
                    listener.Flush()
                    Assert.Equal(profile Is Nothing, trace.ToString().Contains("Outlook2007Context.StartCmd"))
                    Assert.Equal(profile IsNot Nothing, trace.ToString().Contains("No initialization required"))
                    Assert.Equal("AU7x4102", run.CurrentUnit)
                End Using
            Next
        Finally
            ' Left in the listeners (the component's threads may be tracing), writing nowhere.
            listener.Writer = IO.TextWriter.Null
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(Profiles)
                If found Is Nothing Then key.DeleteValue("DefaultProfile", False) Else key.SetValue("DefaultProfile", found)
            End Using
        End Try
    End Sub

End Class
