Namespace Component

    ''' <summary>
    ''' What the interop manager calls on the component it loads (the type named Manager of the
    ''' component's Application assembly), and the events it relays to the caller.
    ''' </summary>
    Public Interface IManager
        Inherits IDisposable

        ''' <summary>Called when an assigned unit has finished, with the serialized SharedArgs.</summary>
        Event AskServer(ByVal serializedResults As String)
        ''' <summary>Called when the component exits, with the serialized SharedArgs and the exit mode.</summary>
        Event Quit(ByVal serializedArgs As String, ByVal quitModeNumber As Integer)
        ''' <summary>Raised with a serialized exception when an error is not handled.</summary>
        Event ExceptionThrown(ByVal ex As String)

        ''' <summary>Receives the serialized V1.Component.SharedArgs and reads config.xml.</summary>
        Sub PreStart(ByVal serializedArgs As String)
        Sub Start()
        ''' <summary>Returns the serialized V1.Component.SharedArgs with the results.</summary>
        Function GetResults() As String

    End Interface

End Namespace
