Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' The UIAccess path: Start serves the IPC object and starts MplusTop.exe, which runs the component
''' in its own process and hands back its events and results.
''' </summary>
Public Class TopProcessTests

    <Fact>
    Public Sub TheTopProcessRunsTheComponentAndRelaysItsEvents()
        Dim lsFolder As String = Path.Combine("TopTest", "Component")
        ' The UIAccess custom option set to True selects the top-process path. The application
        ' assembly is this test assembly, which also holds the component class below.
        AppFolder.WriteConfig(lsFolder, "<Root><Properties><Name>Top</Name><Version>1.0.0</Version></Properties>" &
                              "<Assemblies><Assembly Type=""Application"" Name=""Tests.Interop.dll"" /></Assemblies>" &
                              "<CustomOptions><CustomOption Key=""UIAccess"" Value=""True"" /></CustomOptions></Root>")
        File.Copy(GetType(TopProcessTests).Assembly.Location, Path.Combine(AppFolder.Path, lsFolder, "Tests.Interop.dll"), True)

        ' Quit comes back from the other process, so the test waits on this event instead of
        ' checking results right after Start.
        Dim quit As New ManualResetEvent(False)
        Dim lsAsked As String = Nothing, lsQuitArgs As String = Nothing, liExitMode As Integer = -1

        Using manager As New Manager
            AddHandler manager.AskServer, Sub(infos) lsAsked = infos
            AddHandler manager.Quit, Sub(args, mode)
                                         lsQuitArgs = args
                                         liExitMode = mode
                                         quit.Set()
                                     End Sub

            manager.Start(lsFolder, "SERIALIZEDARGS")

            ' IPC is set by Start once it serves the IPC object, before the top process answers.
            Assert.NotNull(manager.IPC)
            ' The top process must start, load the component and relay Quit; 60 seconds allows for
            ' that start-up.
            Assert.True(quit.WaitOne(60000), "no Quit from the top process")
            ' The component's AskServer text travels back unchanged, proving the relay passes the
            ' args that Start received.
            Assert.Equal("asked by SERIALIZEDARGS", lsAsked)
            Assert.Equal("SERIALIZEDARGS", lsQuitArgs)
            ' 3 is the exit mode the test component passes to Quit, so seeing it proves the event
            ' came from the component.
            Assert.Equal(3, liExitMode)
            ' Results are asked of the component after it quit and still carry the args it was
            ' started with.
            Assert.Equal("results of SERIALIZEDARGS", manager.GetResults())
        End Using
    End Sub

End Class

Namespace TopComponent

    ''' <summary>The component the top process runs: it asks the server and quits as soon as it starts.</summary>
    Public Class Manager
        Implements Component.IManager

        Public Event AskServer(ByVal infos As String) Implements Component.IManager.AskServer
        Public Event Quit(ByVal serializedArgs As String, ByVal exitMode As Integer) Implements Component.IManager.Quit
        Public Event ExceptionThrown(ByVal value As String) Implements Component.IManager.ExceptionThrown

        ''' <summary>
        ''' Set by PreStart and read by Start and GetResults, so PreStart must come first. With
        ''' "SERIALIZEDARGS", AskServer gets "asked by SERIALIZEDARGS".
        ''' </summary>
        Private msArgs As String

        Public Sub PreStart(ByVal serializedArgs As String) Implements Component.IManager.PreStart
            msArgs = serializedArgs
        End Sub

        Public Sub Start() Implements Component.IManager.Start
            ' Both events are raised synchronously inside Start, AskServer before Quit, so a host
            ' relaying them sees them before Start returns.
            RaiseEvent AskServer("asked by " & msArgs)
            RaiseEvent Quit(msArgs, 3)
        End Sub

        Public Function GetResults() As String Implements Component.IManager.GetResults
            ' Same args as PreStart received, e.g. "results of SERIALIZEDARGS".
            Return "results of " & msArgs
        End Function

        ''' <summary>
        ''' Nothing to release: the component holds only a string.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
