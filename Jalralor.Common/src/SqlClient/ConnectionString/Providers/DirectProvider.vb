' Provider whose connection string comes from the connectionString attribute of its configuration
' entry. The key passed to GetConnectionString is ignored, so every key yields the same text,
' though each key caches its own builder.
Imports Jalralor.Common.SqlClient.ConnectionString.ProviderBase
Imports System.Collections.Specialized
Imports System.Data.SqlClient


Namespace SqlClient.ConnectionString.Providers

	Public Class DirectProvider
		Inherits SqlConnectionStringProvider

#Region " Members "
		Private _config As NameValueCollection
#End Region

#Region " Public Methods "

		Public Overrides Sub Initialize( ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection )
			MyBase.Initialize( name, config )

			_config = config

		End Sub

#End Region

#Region " Protected Methods "

		Protected Overrides Function InitSqlConnectionStringBuilder( Optional ByVal keyName As String = "" ) As SqlConnectionStringBuilder

			' A missing attribute makes .ToString throw, and GetConnectionString wraps that in a
			' BaseException.
			Return New SqlConnectionStringBuilder( _config( "connectionString" ).ToString )

		End Function

#End Region

	End Class

End Namespace
