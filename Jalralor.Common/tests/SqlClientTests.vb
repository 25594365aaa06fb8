Imports System.Data.SqlClient
Imports Jalralor.Common.Exceptions
Imports Jalralor.Common.SqlClient
Imports Jalralor.Common.SqlClient.ConnectionString.ProviderBase
Imports Jalralor.Common.SqlClient.Enums
Imports Jalralor.Common.SqlClient.Parameters

' SQL Server is not to be had: the stored procedures are followed up to the server call, which
' fails at the connection (nothing listens on localhost port 1).
<Collection("ConnectionStringProviders")>
Public Class SqlClientTests

    ''' <summary>
    ''' This string serves both as the declared section name and as that section's element name.
    ''' </summary>
    Private Const Section As String = "Jalralor.Common.SqlClient.ConnectionString.Providers"

    ''' <summary>
    ''' defaultName selects the default provider. extraProviders is raw XML appended after the
    ''' direct and parameterized entries. The direct provider targets localhost port 1 with Connect
    ''' Timeout=2, so connection attempts fail within seconds.
    ''' </summary>
    Friend Shared Function ProvidersConfig(defaultName As String, Optional extraProviders As String = "") As String
        Return "<?xml version=""1.0""?><configuration><configSections>" &
            "<section name=""" & Section & """ type=""Jalralor.Common.SqlClient.ConnectionString.ProviderBase.SqlConnectionStringProviderConfiguration, Jalralor.Common"" />" &
            "</configSections><" & Section & " default=""" & defaultName & """><providers>" &
            "<add name=""direct"" type=""Jalralor.Common.SqlClient.ConnectionString.Providers.DirectProvider, Jalralor.Common"" commandTimeout=""45"" connectionString=""Data Source=localhost,1;Initial Catalog=Mediaplus;User ID=mplus;Password=s3cret;Connect Timeout=2"" />" &
            "<add name=""parameterized"" type=""Jalralor.Common.SqlClient.ConnectionString.Providers.ParameterizedProvider, Jalralor.Common"" />" &
            extraProviders & "</providers></" & Section & "></configuration>"
    End Function

    Private Shared Sub UseConfiguration(xml As String)
        Dim file As String = Path.Combine(Path.GetTempPath(), "providers-" & Guid.NewGuid().ToString("N") & ".config")
        IO.File.WriteAllText(file, xml)
        Try
            ' The file is deleted right after this call and later code still uses the providers,
            ' so SetConfigurationFile reads everything it needs during the call.
            SqlConnectionStringProviderManager.SetConfigurationFile(file)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' The StringValue names are the column names that the parameter helpers write.
    ''' </summary>
    Public Enum UserField
        <Jalralor.Common.Extensions.Attributes.StringValue("usr_id")> Id = 1
        <Jalralor.Common.Extensions.Attributes.StringValue("usr_name")> Name = 2
    End Enum

    Public Enum UserState
        Active = 1
        Locked = 2
    End Enum

    ''' <summary>A caller's reader: list users, with the library's parameter helpers.</summary>
    Private Class ListUsers
        Inherits StoredProcedureReader
        ''' <summary>
        ''' Joins the StringValue names with commas; for example Id then Name gives
        ''' "usr_id,usr_name".
        ''' </summary>
        Public Fields As New ReturnedFieldList(Of UserField)
        ''' <summary>
        ''' Each entry is written as "column direction", ascending when no direction is given:
        ''' "usr_name desc,usr_id asc".
        ''' </summary>
        Public OrderBy As New OrderByClauseList(Of UserField)
        ''' <summary>
        ''' One object supplies both the value 18 and the comparer text "&gt;=".
        ''' </summary>
        Public MinAge As ComparerParameter(Of Integer) = New ComparerParameter(Of Integer)(18, enuComparer.HigherOrEquals)
        ''' <summary>
        ''' Get(Active = 1) followed by Get(Locked = 2) gives the value "3".
        ''' </summary>
        Public States As New ReadStateParameter(Of UserState)
        Protected Overrides Sub SetCommandParameters()
            With _sqlCommand
                .CommandText = "ps_ListUsers"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                .Parameters.Add("@loReturnValue", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                .Parameters.Add("@loReturnStatus", SqlDbType.Int).Direction = ParameterDirection.Output
                .Parameters.Add("@soReturnStatus", SqlDbType.NVarChar, 255).Direction = ParameterDirection.Output
                .Parameters.AddWithValue("@lsFields", Fields.GetParametersValue())
                .Parameters.AddWithValue("@lsOrderBy", OrderBy.GetParametersValue())
                .Parameters.AddWithValue("@lsAgeComparer", MinAge.GetComparer())
                .Parameters.AddWithValue("@liAge", MinAge.Value)
                .Parameters.AddWithValue("@lsStates", States.Value)
            End With
        End Sub
        ''' <summary>
        ''' Exposes the protected command so the test can inspect its parameters after Execute has
        ''' failed.
        ''' </summary>
        Public ReadOnly Property Command As SqlCommand
            Get
                Return _sqlCommand
            End Get
        End Property
    End Class

    ''' <summary>The paging pass answers with an error status, so no reader is opened.</summary>
    Private Class RefusedPage
        Inherits ListUsers
        ''' <summary>
        ''' Replaces the step that opens the reader: it sets status 50 and leaves dataReader
        ''' Nothing. The DataTable overload of Execute then returns an empty table instead of
        ''' throwing.
        ''' </summary>
        Public Overloads Overrides Sub Execute(ByVal sqlCnxManager As SqlConnectionManager, ByRef dataReader As SqlDataReader)
            _status.Number = 50
        End Sub
    End Class

    Private Class SaveUser
        Inherits StoredProcedureWriter
        ''' <summary>
        ''' A single state, Locked (2), is written as "+2".
        ''' </summary>
        Public State As New WriteStateParameter(Of UserState)(UserState.Locked)
        Protected Overrides Sub SetCommandParameters()
            _sqlCommand.CommandText = "ps_SaveUser"
            _sqlCommand.CommandType = CommandType.StoredProcedure
            _sqlCommand.Parameters.Clear()
            _sqlCommand.Parameters.AddWithValue("@lsState", State.Value)
        End Sub
        Public ReadOnly Property Command As SqlCommand
            Get
                Return _sqlCommand
            End Get
        End Property
    End Class

    <Fact>
    Public Sub Providers_FromAConfigurationFile()
        UseConfiguration(ProvidersConfig("direct"))
        Dim direct = SqlConnectionStringProviderManager.Current
        ' Name and commandTimeout come from the attributes of the provider's add element.
        Assert.Equal("direct", direct.Name)
        Assert.Equal(45, direct.CommandTimeout)
        Assert.Contains("Password=s3cret", direct.GetConnectionString())
        ' hidePassword replaces the password value with eight asterisks.
        Dim hidden As String = direct.GetConnectionString(hidePassword:=True)
        Assert.Contains("Password=********", hidden)
        Assert.DoesNotContain("s3cret", hidden)

        Dim parameterized = SqlConnectionStringProviderManager.Providers("parameterized")
        ' Keywords are normalized: "data source = srv; initial catalog = db" becomes "Data
        ' Source=srv;Initial Catalog=db".
        Assert.Equal("Data Source=srv;Initial Catalog=db", parameterized.GetConnectionString("data source = srv; initial catalog = db"))
        Dim bad = Assert.Throws(Of BaseException)(Function() parameterized.GetConnectionString("no such keyword=1"))
        ' For an unknown keyword, Data("keyName") holds the offending text.
        Assert.Equal("no such keyword=1", bad.Data("keyName"))
        ' Looking up an unknown provider name returns Nothing rather than throwing.
        Assert.Null(SqlConnectionStringProviderManager.Providers("unknown"))
    End Sub

    <Fact>
    Public Sub Providers_UnknownDefaultOrMissingSection_Throw()
        Dim unknown = Assert.Throws(Of BaseException)(Sub() UseConfiguration(ProvidersConfig("unknown")))
        ' 2205537 means the default names no configured provider; 2205536 means the section is
        ' absent.
        Assert.Equal(2205537, unknown.ErrorNumber)
        Dim missing = Assert.Throws(Of BaseException)(Sub() UseConfiguration("<?xml version=""1.0""?><configuration></configuration>"))
        Assert.Equal(2205536, missing.ErrorNumber)
        ' Restores a working configuration, because the manager's state outlives this test.
        UseConfiguration(ProvidersConfig("direct"))
    End Sub

    <Fact>
    Public Sub Reader_BuildsTheCommandThenFailsAtTheConnection()
        UseConfiguration(ProvidersConfig("direct"))
        Dim reader As New ListUsers()
        reader.Fields.Add(UserField.Id)
        reader.Fields.Add(UserField.Name)
        reader.OrderBy.Add(UserField.Name, enuOrder.Descending)
        reader.OrderBy.Add(UserField.Id)
        reader.States.Get(UserState.Active)
        reader.States.Get(UserState.Locked)
        Assert.False(reader.Paging.Enabled)
        reader.Paging.Enabled = True
        ' Paging stays off even after being set to True on this reader.
        Assert.False(reader.Paging.Enabled)

        Dim table As DataTable = Nothing
        Using manager As New SqlConnectionManager("Mediaplus")
            ' The connection failure arrives as the library's SqlException with code 2205535. It
            ' carries a masked connection string, the provider name in Data and the SqlClient
            ' exception as its inner exception.
            Dim ex = Assert.Throws(Of Jalralor.Common.Exceptions.SqlException)(Sub() reader.Execute(manager, table))
            Assert.Equal(2205535, ex.ErrorNumber)
            Assert.Contains("Password=********", ex.ConnectionString)
            Assert.Equal("direct", ex.Data("SqlConnectionStringProvider.Name"))
            Assert.IsAssignableFrom(Of System.Data.SqlClient.SqlException)(ex.InnerException)
            ' The manager takes the timeout of 45 from the direct provider.
            Assert.Equal(45, manager.CommandTimeout)
        End Using

        ' These parameters are read after the failure, which shows the command was built before
        ' the connection attempt.
        Dim cmd = reader.Command
        Assert.Equal("ps_ListUsers", reader.Name)
        Assert.Equal(CommandType.StoredProcedure, cmd.CommandType)
        Assert.Equal("usr_id,usr_name", cmd.Parameters("@lsFields").Value)
        Assert.Equal("usr_name desc,usr_id asc", cmd.Parameters("@lsOrderBy").Value)
        Assert.Equal(">=", cmd.Parameters("@lsAgeComparer").Value)
        Assert.Equal(18, cmd.Parameters("@liAge").Value)
        Assert.Equal("3", cmd.Parameters("@lsStates").Value)
        ' The ByRef table stays Nothing when the connection fails.
        Assert.Null(table)
    End Sub

    <Fact>
    Public Sub Reader_AnErrorStatusWithoutRows_IsReturned()
        UseConfiguration(ProvidersConfig("direct"))
        Dim reader As New RefusedPage()
        Dim table As DataTable = Nothing
        Using manager As New SqlConnectionManager("Mediaplus")
            reader.Execute(manager, table)
        End Using
        Assert.Equal(50, reader.Status.Number)
        ' Status 50 is reported, and the table is empty but not Nothing.
        Assert.Equal(0, table.Rows.Count)
    End Sub

    <Fact>
    Public Sub Writer_InATransaction_FailsAtTheConnection()
        UseConfiguration(ProvidersConfig("direct"))
        Dim writer As New SaveUser()
        ' Without a name, the manager uses the default provider.
        Using manager As New SqlConnectionManager()
            Dim begin = Assert.Throws(Of Jalralor.Common.Exceptions.SqlException)(Sub() manager.BeginTransaction())
            Assert.Equal(2205535, begin.ErrorNumber)
            ' A failed BeginTransaction leaves no transaction behind.
            Assert.Null(manager.Transaction)
            Dim ex = Assert.Throws(Of Jalralor.Common.Exceptions.SqlException)(Sub() writer.Execute(manager))
            Assert.Equal(2205535, ex.ErrorNumber)
        End Using
        Assert.Equal("ps_SaveUser", writer.Name)
        Assert.Equal("+2", writer.Command.Parameters("@lsState").Value)
        ' NbRowsAffected stays -1 because the command never ran.
        Assert.Equal(-1, writer.NbRowsAffected)
    End Sub

    <Fact>
    Public Sub WriteStateParameter_KeepsEveryState()
        Dim state As New WriteStateParameter(Of UserState)(UserState.Active, UserState.Locked)
        Assert.Equal("+1,+2", state.Value)
        state.Remove(UserState.Active)
        ' Remove appends "-1" instead of deleting "+1", so the value keeps every state ever given.
        Assert.Equal("+1,+2,-1", state.Value)
    End Sub

End Class
