Imports Jalralor.Common.SqlClient.ConnectionString.ProviderBase
Imports System.Collections.Specialized
Imports System.Data.SqlClient

Namespace SqlClient.ConnectionString.Providers

	''' <summary>
	''' Reads only the base commandTimeout setting from its configuration.
	''' </summary>
	Public Class WcfProvider
		Inherits SqlConnectionStringProvider


#Region " Public Methods "

		''' <summary>
		''' Adds nothing to the base setup. The timeout comes only from a numeric commandTimeout
		''' entry, so "60" gives 60, while a missing entry or one like "abc" keeps 30.
		''' </summary>
		Public Overrides Sub Initialize( ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection )
			' The base ProviderBase.Initialize throws on a null or empty name, and when called a
			' second time on the same instance.
			MyBase.Initialize( name, config )

		End Sub

#End Region

#Region " Protected Methods "

		Protected Overrides Function InitSqlConnectionStringBuilder( Optional ByVal keyName As String = "" ) As SqlConnectionStringBuilder

		End Function

#End Region

	End Class

End Namespace
