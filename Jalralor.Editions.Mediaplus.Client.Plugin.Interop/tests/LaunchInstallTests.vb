Imports System.Net
Imports System.Net.Sockets

''' <summary>LaunchInstall: the download window's navigation error, and the installer's exit code, come back as DownloadError.</summary>
Public Class LaunchInstallTests

    <Fact>
    Public Sub ARefusedDownloadRaisesDownloadErrorWithItsStatus()
        ' Port 0 in FreePort makes the port free for this listener. HttpListener prefixes must end
        ' with "/", so setup.exe is cut from the URL to form the prefix.
        Dim lsUrl As String = String.Format("http://localhost:{0}/setup.exe", FreePort())
        Using server As New HttpListener
            server.Prefixes.Add(lsUrl.Replace("setup.exe", ""))
            server.Start()
            ' The listener answers one request with 404, which the download window reports as a
            ' navigation error.
            server.BeginGetContext(Sub(ar)
                                       Dim context = server.EndGetContext(ar)
                                       context.Response.StatusCode = 404
                                       context.Response.Close()
                                   End Sub, Nothing)

            Dim errors As New List(Of String)
            Using manager As New Manager
                AddHandler manager.DownloadError, Sub(url, code) errors.Add(url & "|" & code)
                manager.LaunchInstall(lsUrl)
            End Using

            ' Hex(404) is "194", which is the form the status takes in DownloadError. Exactly one
            ' error is expected.
            Assert.Equal({lsUrl & "|194"}, errors)
        End Using
    End Sub

    <Fact>
    Public Sub TheRunningInstallerExitCodeRaisesDownloadError()
        ' An installer process, named as LaunchInstall looks for it, that fails with exit code 0x1F.
        Dim lsInstaller As String = Path.Combine(Path.GetTempPath(), "JalralorInstaller")
        File.Copy("/bin/sh", lsInstaller, True)
        ' sh sleeps 2 seconds so the process is still alive when LaunchInstall looks for it, then
        ' exits with 31.
        Dim installer As Process = Process.Start(lsInstaller, "-c ""sleep 2; exit 31""")
        ' Gives the process time to show up under its name before LaunchInstall lists processes.
        Thread.Sleep(300)

        Dim received As New ManualResetEvent(False)
        Dim lsError As String = Nothing
        Using manager As New Manager
            AddHandler manager.DownloadError, Sub(url, code)
                                                  lsError = url & "|" & code
                                                  received.Set()
                                              End Sub
            ' A running installer is found, so this URL is never navigated and only the exit
            ' watcher can report.
            manager.LaunchInstall("http://localhost:1/setup.exe")

            ' Exited fires on another thread, hence the wait with a 20-second limit.
            Assert.True(received.WaitOne(20000), "no DownloadError")
        End Using

        ' Exit code 31 becomes Hex "1F", and the URL part is empty because the exit path has no
        ' URL.
        Assert.Equal("|1F", lsError)
        installer.WaitForExit()
    End Sub

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' The OS picks a free port for port 0; it is read back and released so HttpListener can
        ' take it.
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

End Class
