' Stand-in for Microsoft Office (Office shared library): not the real product.
' While a stand-in Office application is open it runs an operating-system process under the name
' the real one has (EXCEL, WINWORD, POWERPNT, OUTLOOK, MSACCESS), so that code finding Office with
' Process.GetProcessesByName sees it; Stop (the application's Quit) ends it. Under Mono on Linux the
' process name is the executable's file name: the process is a copy of /bin/sh, named so, that waits
' and ends by itself once the program that started it is gone.
Imports System.IO

Namespace Microsoft.Office.Core

    Public NotInheritable Class StandInProcess

        Private ReadOnly _process As Process

        Private Sub New(ByVal name As String, ByVal process As Process)
            Me.Name = name
            _process = process
        End Sub

        ''' <summary>The process name, e.g. EXCEL.</summary>
        Public ReadOnly Property Name As String

        ''' <summary>The running process.</summary>
        Public ReadOnly Property Process As Process
            Get
                Return _process
            End Get
        End Property

        ''' <summary>Starts a process called <paramref name="name"/> and returns once GetProcessesByName finds it.</summary>
        Public Shared Function Start(ByVal name As String) As StandInProcess
            StandInRegistry.EnsureWritten()
            Dim info As New ProcessStartInfo(Executable(name), "-c ""while kill -0 " & Diagnostics.Process.GetCurrentProcess().Id & " 2>/dev/null; do sleep 1; done""")
            info.UseShellExecute = False
            info.CreateNoWindow = True
            Dim started As Process = Diagnostics.Process.Start(info)
            Dim deadline As Date = Date.UtcNow.AddSeconds(5)
            Do Until Array.Exists(Diagnostics.Process.GetProcessesByName(name), Function(p) p.Id = started.Id) OrElse Date.UtcNow > deadline
                Threading.Thread.Sleep(20)
            Loop
            Return New StandInProcess(name, started)
        End Function

        ''' <summary>Ends the process (nothing happens when it has already ended).</summary>
        Public Sub [Stop]()
            Try
                If Not _process.HasExited Then
                    _process.Kill()
                    _process.WaitForExit(5000)
                End If
            Catch ex As InvalidOperationException
                ' ended (or killed by the caller) in the meantime
            Catch ex As ComponentModel.Win32Exception
            End Try
        End Sub

        ' A copy of the shell named after the process, made once per name and user.
        Private Shared Function Executable(ByVal name As String) As String
            Dim folder As String = Path.Combine(Path.GetTempPath(), "office-standin-" & Environment.UserName)
            Dim target As String = Path.Combine(folder, name)
            If Not File.Exists(target) Then
                Directory.CreateDirectory(folder)
                Dim temporary As String = target & "." & Diagnostics.Process.GetCurrentProcess().Id
                File.Copy("/bin/sh", temporary, True)
                Try
                    File.Move(temporary, target)
                Catch ex As IOException
                    File.Delete(temporary) ' another program made it first
                End Try
            End If
            Return target
        End Function

    End Class

End Namespace
