' Contract for connection string sources: a string looked up by key name, optionally with the
' password masked, plus a command timeout.
Namespace SqlClient.ConnectionString.ProviderBase

    Public Interface ISqlConnectionStringProvider

        Function GetConnectionString(Optional ByVal keyName As String = "", Optional ByVal hidePassword As Boolean = False) As String

        Property CommandTimeout() As Integer

    End Interface

End Namespace
