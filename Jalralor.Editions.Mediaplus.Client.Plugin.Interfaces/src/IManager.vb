''' <summary>
''' What a host program calls on the interop manager (InteropMulti.Manager): start a component,
''' read its package's config.xml, diagnostics, installer download.
''' </summary>
Public Interface IManager
    Sub LaunchInstall(ByVal Url As String)
    Function ReadPackageXml(ByVal assemblyFolder As String, ByVal Xpath As String) As String
    Function GetPackageVersion(ByVal assemblyFolder As String) As String
    Function IsInUserProfileFolder() As Boolean
    Function GetResults() As String
    Sub Start(ByVal assemblyFolder As String, ByVal serializedArgs As String)
    Sub InitDiagnostics(ByVal statemask As Integer)
    Function IsTrustedSite(ByVal url As String) As Boolean
    Function GetTrace() As String
    Function GetSerializedTrace() As String
    ReadOnly Property SerializedException As String
    Sub Dispose()
End Interface

''' <summary>The interop manager's side: raises the component's events to the registered listener.</summary>
Public Interface IHehServer
    Sub RaiseQuitEvent(ByVal serializedArgs As String, ByVal ExitCode As Integer)
    Sub RaiseAskServerEvent(ByVal infos As String)
    Sub RaiseExceptionThrownEvent(ByVal value As String)
    Sub RaiseDownloadErrorEvent(ByVal url As String, ByVal errorCode As String)
    Sub AddListener(ByVal evt As IHEhServerEvents)
End Interface

''' <summary>The listener a host registers with IHehServer.AddListener to receive the events.</summary>
Public Interface IHEhServerEvents
    Sub QuitEvent(ByVal serializedArgs As String, ByVal ExitCode As Integer)
    Sub AskServerEvent(ByVal infos As String)
    Sub ExceptionThrownEvent(ByVal value As String)
    Sub DownloadErrorEvent(ByVal url As String, ByVal errorCode As String)
End Interface

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin

    ''' <summary>
    ''' What the IPC object (published on the IPC channel for the top process) forwards to the
    ''' interop manager. In the Plugin namespace so that Interop sees it without an import.
    ''' </summary>
    Public Interface IPCEvents
        Sub SendDownloadError(ByVal url As String, ByVal errorCode As Int32)
        Sub SendException(ByVal value As String)
        Sub SendQuit(ByVal serializedArgs As String, ByVal exitMode As Int32)
        Sub SendAskServer(ByVal infos As String)
    End Interface

End Namespace
