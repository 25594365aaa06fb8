' Hosts the InteropMulti Manager as a COM caller would: creates it, adds a listener, starts a
' component folder with serialized SharedArgs and prints what the listener receives.
'
'   cd Jalralor.Editions.Mediaplus.Client.Plugin.Tests.WinApp/src/bin/Debug
'   MONO_IOMAP=all xvfb-run -a mono InteropMultiHost.exe Office2010/Word 104,506 10
'
' Arguments: the component folder (its config.xml names the component assembly with Type="IHM"),
' the units to run (numbers or first-last ranges, comma-separated) and the seconds each unit is
' given. When they run out, the component says so in a message box, which this host answers with
' OK; it then sends the unit's result (AskServer) and goes on to the next unit, and quits after
' the last one.
Module Program

    Private Class ConsoleListener
        Implements IHEhServerEvents

        Public Sub QuitEvent(ByVal serializedArgs As String, ByVal ExitCode As Integer) Implements IHEhServerEvents.QuitEvent
            Console.WriteLine("QuitEvent: exit mode {0}", ExitCode)
            PrintResults(serializedArgs)
            Application.Exit()
        End Sub

        Public Sub AskServerEvent(ByVal infos As String) Implements IHEhServerEvents.AskServerEvent
            Console.WriteLine("AskServerEvent:")
            PrintResults(infos)
        End Sub

        Public Sub ExceptionThrownEvent(ByVal value As String) Implements IHEhServerEvents.ExceptionThrownEvent
            Dim ex As Exception = Nothing
            BinaryFormatter.Deserialize(ex, value)
            Console.WriteLine("ExceptionThrownEvent: {0}", ex.Message)
            Application.Exit()
        End Sub

        Public Sub DownloadErrorEvent(ByVal url As String, ByVal errorCode As String) Implements IHEhServerEvents.DownloadErrorEvent
            Console.WriteLine("DownloadErrorEvent: {0} {1}", url, errorCode)
        End Sub

    End Class

    Private Sub PrintResults(ByVal serializedArgs As String)
        Dim sharedArgs As V1.Component.SharedArgs = Nothing
        BinaryFormatter.Deserialize(sharedArgs, serializedArgs)
        For Each au As V1.AssignedUnit.SharedArgs In sharedArgs.AuList
            Console.WriteLine("  {0}: score {1} {2}", au.ClasseName, au.Result.Score, au.Result.Message)
        Next
    End Sub

    ' The learner's part: a message box the component opens (modal, on this thread) is printed and
    ' answered with OK, once each time it shows.
    Private answered As Form

    Private Sub AnswerMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        If answered IsNot Nothing AndAlso Not answered.Visible Then answered = Nothing
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If box IsNot answered AndAlso box.Modal AndAlso box.Visible AndAlso box.Controls.ContainsKey("txtMessage") Then
                answered = box
                Console.WriteLine("MessageBox: {0}", box.Controls("txtMessage").Text)
                ' The box is reused and keeps its last result: it closes on a change of result.
                box.DialogResult = DialogResult.None
                box.DialogResult = DialogResult.OK
            End If
        Next
    End Sub

    <STAThread()>
    Public Sub Main(ByVal args As String())
        Dim folder As String = args(0)
        Dim manager As New Jalralor.Editions.Mediaplus.Client.Plugin.InteropMulti.Manager
        manager.AddListener(New ConsoleListener)

        Console.WriteLine("{0} {1}", manager.ReadPackageXml(folder, "/Root/Properties/Name"), manager.GetPackageVersion(folder))

        ' The units as the WinApp's manual mode names them, each under its own timer.
        Dim sharedArgs As New V1.Component.SharedArgs
        sharedArgs.Timer.Mode = V1.Component.Timer.EnuTimerMode.PerAU
        For Each range As String In args(1).Split(","c)
            Dim bounds As String() = range.Split("-"c)
            For number As Integer = CInt(bounds(0)) To CInt(bounds(bounds.Length - 1))
                Dim au As New V1.AssignedUnit.SharedArgs
                au.ClasseName = manager.ReadPackageXml(folder, "/Root/Debug/AuClassPrefix") & number.ToString("000")
                au.TimeAllocated = CInt(args(2))
                au.Result.State = AssignedUnit.Result.EnuState.Visited
                sharedArgs.AuList.Add(au)
            Next
        Next
        Dim serializedArgs As String = ""
        BinaryFormatter.Serialize(sharedArgs, serializedArgs)

        Try
            AddHandler Application.Idle, AddressOf AnswerMessageBoxes
            manager.Start(folder, serializedArgs)
            Application.Run()
        Catch ex As Exception
            Console.WriteLine("Start failed: {0}", ex.Message)
        End Try
        manager.Dispose()
    End Sub

End Module
