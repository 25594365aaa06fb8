''' <summary>
''' The top process of the UIAccess path. Interop.Manager serves its IPC object over the IPC
''' channel and starts "MplusTop.exe &lt;component folder&gt; &lt;serialized args&gt;": this
''' program joins that object, runs the component here with a Manager of its own, and hands
''' back its events, results, trace and exception until the component quits.
''' </summary>
Module Program

    Private Const CONST_SERVER_URL As String = "ipc://localhost:9090/ServerMplus"

    Private WithEvents pioManager As Manager
    Private pioIpc As IPC

    <STAThread()> _
    Public Sub Main(ByVal args As String())
        ChannelServices.RegisterChannel(New IpcChannel(), False)
        pioIpc = CType(Activator.GetObject(GetType(Manager), CONST_SERVER_URL), Manager).Instance.IPC

        pioManager = New Manager
        pioManager.InitDiagnostics(pioIpc.DiagnosticMask)

        Try
            pioManager.Start(args(0), args(1))
        Catch ex As Exception
            pioManager_ExceptionThrown(pioManager.SerializedException)
            Return
        End Try

        Application.Run()
    End Sub

    ''' <summary>What the caller reads back from the IPC object: results, trace, exception.</summary>
    Private Sub Publish()
        pioIpc.Results = pioManager.GetResults()
        pioIpc.Trace = pioManager.GetTrace()
        pioIpc.SerializedTrace = pioManager.GetSerializedTrace()
        pioIpc.SerializedException = pioManager.SerializedException
    End Sub

    Private Sub pioManager_AskServer(ByVal infos As String) Handles pioManager.AskServer
        Publish()
        pioIpc.AskServer(infos)
    End Sub

    Private Sub pioManager_ExceptionThrown(ByVal value As String) Handles pioManager.ExceptionThrown
        Publish()
        pioIpc.SerializedException = value
        pioIpc.ExceptionThrown(value)
    End Sub

    Private Sub pioManager_DownloadError(ByVal url As String, ByVal errorCode As String) Handles pioManager.DownloadError
        pioIpc.DownloadError(url, Convert.ToInt32(errorCode, 16))
    End Sub

    Private Sub pioManager_Quit(ByVal serializedArgs As String, ByVal exitMode As Integer) Handles pioManager.Quit
        Publish()
        pioIpc.Quit(serializedArgs, exitMode)
        Application.Exit()
    End Sub

End Module
