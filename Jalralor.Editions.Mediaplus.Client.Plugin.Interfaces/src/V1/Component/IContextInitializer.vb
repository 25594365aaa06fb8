Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig

Namespace V1.Component

    ''' <summary>
    ''' Prepares the machine (e.g. an Outlook profile) before a component starts: the type named by
    ''' config.xml's InitContext, given its Parameters.
    ''' </summary>
    Public Interface IContextInitializer
        Function MustInitialize(ByVal Parameters As List(Of CustomOption)) As Boolean
        Sub InitializeContext(ByVal Parameters As List(Of CustomOption))
    End Interface

End Namespace
