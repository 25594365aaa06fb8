' Provider in which the key itself is the connection string. GetConnectionString("Data
' Source=s;Initial Catalog=d") parses that text into a builder and caches one builder per distinct
' string; an empty key gives an empty builder with empty text.
Imports Jalralor.Common.SqlClient.ConnectionString.ProviderBase
Imports System.Collections.Specialized
Imports System.Data.SqlClient

Namespace SqlClient.ConnectionString.Providers

	Public Class ParameterizedProvider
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

			Return New SqlConnectionStringBuilder( keyName )

		End Function

#End Region

	End Class

End Namespace
