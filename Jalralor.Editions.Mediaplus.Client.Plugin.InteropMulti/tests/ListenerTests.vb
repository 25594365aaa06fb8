Imports Multi = Jalralor.Editions.Mediaplus.Client.Plugin.InteropMulti

''' <summary>The InteropMulti Manager starts a component folder and raises its events to the listener added with AddListener.</summary>
Public Class ListenerTests

    ''' <summary>
    ''' Records each event call as one string, in the order the calls arrive, so a test can compare
    ''' the whole sequence in one assertion.
    ''' </summary>
    Private Class Listener
        Implements IHEhServerEvents

        Public ReadOnly Received As New List(Of String)

        Public Sub QuitEvent(ByVal serializedArgs As String, ByVal ExitCode As Integer) Implements IHEhServerEvents.QuitEvent
            ' Fields are joined with single spaces, so a quit with "ARGS" and exit code 3 is
            ' recorded as "Quit ARGS 3".
            Received.Add("Quit " & serializedArgs & " " & ExitCode)
        End Sub

        Public Sub AskServerEvent(ByVal infos As String) Implements IHEhServerEvents.AskServerEvent
            Received.Add("AskServer " & infos)
        End Sub

        Public Sub ExceptionThrownEvent(ByVal value As String) Implements IHEhServerEvents.ExceptionThrownEvent
            Received.Add("ExceptionThrown " & value)
        End Sub

        Public Sub DownloadErrorEvent(ByVal url As String, ByVal errorCode As String) Implements IHEhServerEvents.DownloadErrorEvent
            Received.Add("DownloadError " & url & " " & errorCode)
        End Sub
    End Class

    <Fact>
    Public Sub TheListenerReceivesTheComponentEvents()
        ' The folder is created beside the Manager's assembly, and Start receives only the folder
        ' name.
        Dim lsFolder As String = Path.Combine(Path.GetDirectoryName(GetType(Multi.Manager).Assembly.Location), "MultiTest")
        Directory.CreateDirectory(lsFolder)
        ' The config names one assembly, and the copy made next provides it, so the component that
        ' runs is the MultiComponent.Manager below.
        File.WriteAllText(Path.Combine(lsFolder, "config.xml"), "<Root><Assemblies><Assembly Type=""IHM"" Name=""Tests.InteropMulti.dll"" /></Assemblies></Root>")
        ' Overwrite is True so that a rerun replaces the copy left by an earlier run.
        File.Copy(GetType(ListenerTests).Assembly.Location, Path.Combine(lsFolder, "Tests.InteropMulti.dll"), True)

        Dim listener As New Listener
        Using manager As New Multi.Manager
            ' The listener must be added before Start, because the test component raises both of
            ' its events inside Start.
            manager.AddListener(listener)
            manager.Start("MultiTest", "ARGS")

            ' AskServer comes before Quit because the component raises them in that order.
            Assert.Equal({"AskServer asked by ARGS", "Quit ARGS 3"}, listener.Received)
            ' GetResults still answers after the component has raised Quit.
            Assert.Equal("results of ARGS", manager.GetResults())
        End Using
    End Sub

    <Fact>
    Public Sub AMissingComponentAssemblyFailsWithASerializedException()
        Dim lsFolder As String = Path.Combine(Path.GetDirectoryName(GetType(Multi.Manager).Assembly.Location), "MultiMissing")
        Directory.CreateDirectory(lsFolder)
        ' Missing.dll is never created, so the named assembly cannot be found.
        File.WriteAllText(Path.Combine(lsFolder, "config.xml"), "<Root><Assemblies><Assembly Type=""IHM"" Name=""Missing.dll"" /></Assemblies></Root>")

        Dim listener As New Listener
        Using manager As New Multi.Manager
            manager.AddListener(listener)

            Dim ex = Assert.Throws(Of Jalralor.Editions.Common.Exceptions.WindowsApplicationException)(Sub() manager.Start("MultiMissing", "ARGS"))
            Assert.Equal(2000002, ex.ErrorNumber)
            Assert.NotEqual("", manager.SerializedException)
            ' The component never started, so no event reaches the listener.
            Assert.Empty(listener.Received)
        End Using
    End Sub

End Class

Namespace MultiComponent

    ''' <summary>A component that asks the server and quits as soon as it starts.</summary>
    Public Class Manager
        Implements Component.IManager

        Public Event AskServer(ByVal infos As String) Implements Component.IManager.AskServer
        Public Event Quit(ByVal serializedArgs As String, ByVal exitMode As Integer) Implements Component.IManager.Quit
        Public Event ExceptionThrown(ByVal value As String) Implements Component.IManager.ExceptionThrown

        ''' <summary>
        ''' Set by PreStart and read by Start and GetResults. If PreStart is skipped, the field is
        ''' Nothing and Start raises "asked by " with no arguments.
        ''' </summary>
        Private msArgs As String

        Public Sub PreStart(ByVal serializedArgs As String) Implements Component.IManager.PreStart
            msArgs = serializedArgs
        End Sub

        Public Sub Start() Implements Component.IManager.Start
            RaiseEvent AskServer("asked by " & msArgs)
            ' The fixed exit code 3 is the value the listener test expects.
            RaiseEvent Quit(msArgs, 3)
        End Sub

        Public Function GetResults() As String Implements Component.IManager.GetResults
            Return "results of " & msArgs
        End Function

        ''' <summary>
        ''' The test component holds nothing to release.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
