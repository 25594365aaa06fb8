' Supplies SQL Server connection strings through the .NET provider model. A configuration section
' lists provider types and names a default. The manager's shared constructor reads that section
' from the application configuration, or from a file given to SetConfigurationFile, creates every
' listed provider and keeps them in a read-only collection along with the default. Each provider
' builds one SqlConnectionStringBuilder per key through its subclass's
' InitSqlConnectionStringBuilder, caches it under a lock and returns its text, with the password
' masked on request. Calling SetConfigurationFile reloads the section and replaces both the
' collection and the default provider.
Imports Jalralor.Common.Exceptions
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Configuration.Provider
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading
Imports System.Web.Hosting

Namespace SqlClient.ConnectionString.ProviderBase

	''' <summary>
	''' Subclasses decide only how a builder is made for a key; caching, locking, tracing and error
	''' wrapping stay here, and each instance keeps its own cache.
	''' </summary>
	Public MustInherit Class SqlConnectionStringProvider
		Inherits System.Configuration.Provider.ProviderBase
		Implements ISqlConnectionStringProvider

#Region " Constants "

		Private Enum enuExceptionNumber
			none = 0
		End Enum

#End Region

#Region "Members"

		''' <summary>
		''' Maps each key to its builder; it is filled on first request in GetConnectionString,
		''' never cleared, and is also the object locked while it is being filled.
		''' </summary>
		Private _sqlConnectionStringBuilderList As New Dictionary( Of String, SqlConnectionStringBuilder )
		''' <summary>
		''' Seconds; 30 remains unless Initialize reads a numeric commandTimeout attribute or a
		''' subclass assigns CommandTimeout.
		''' </summary>
		Private _commandTimeout As Integer = 30

#End Region

#Region " Public Methods "

		Public Overrides Sub Initialize( ByVal name As String, ByVal config As NameValueCollection )

			' The base call rejects a null or empty name and a second initialization of the same
			' instance.
			MyBase.Initialize( name, config )

			' A missing or non-numeric attribute leaves the timeout as it is: "45" gives 45, while
			' "abc" keeps 30.
			If config( "commandTimeout" ) IsNot Nothing Then
				If IsNumeric( config( "commandTimeout" ) ) Then
					Me.CommandTimeout = CType( config( "commandTimeout" ), Integer )
				End If
			End If

		End Sub


		''' <summary>
		''' An empty keyName is an ordinary key like any other. The builder is fetched under the
		''' lock and turned into text outside it; a failure in either phase is traced and rethrown
		''' as a BaseException carrying the key in Data.
		''' </summary>
		Public Overloads Function GetConnectionString( Optional ByVal keyName As String = "", Optional ByVal hidePassword As Boolean = False ) As String Implements ISqlConnectionStringProvider.GetConnectionString

			Trace.WriteLine( String.Format( "BEGIN : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
			Trace.Indent()

			Dim sqlConnectionStringBuilder As SqlConnectionStringBuilder

			Try
				' Serializes the check-then-add, so concurrent first calls for one key build it
				' only once and no two threads write the dictionary at the same time.
				Monitor.Enter( _sqlConnectionStringBuilderList )

				If Not _sqlConnectionStringBuilderList.ContainsKey( keyName ) Then
					' If the subclass throws, nothing is stored and the next call for that key
					' tries again.
					sqlConnectionStringBuilder = Me.InitSqlConnectionStringBuilder( keyName )
					_sqlConnectionStringBuilderList.Add( keyName, sqlConnectionStringBuilder )
				End If
				sqlConnectionStringBuilder = _sqlConnectionStringBuilderList.Item( keyName )

			Catch ex As Exception
				Dim localException As New Exceptions.BaseException( "Une exception a été générée durant la récupération d'une chaine de connexion SQL", ex )
				localException.ErrorNumber = enuExceptionNumber.none
				localException.Data.Add( "keyName", keyName )
				Trace.TraceError( "Error : " & localException.ToString )
				Trace.Unindent()
				Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
				Throw localException
			Finally
				Monitor.Exit( _sqlConnectionStringBuilderList )
			End Try

			Try
				If hidePassword = True Then
					' String.Replace throws on an empty search string, so a builder without a
					' password is returned unmasked.
					If sqlConnectionStringBuilder.Password.Trim.Length = 0 Then
						Trace.Unindent()
						Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
						Return sqlConnectionStringBuilder.ToString
					Else
						Trace.Unindent()
						Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
						' Every occurrence of the password text in the whole string is masked:
						' with Password abc, "Data Source=s;User ID=u;Password=abc" becomes "Data
						' Source=s;User ID=u;Password=********".
						Return sqlConnectionStringBuilder.ToString.Replace( sqlConnectionStringBuilder.Password, "********" )
					End If
				Else
					Trace.Unindent()
					Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
					Return sqlConnectionStringBuilder.ToString
				End If

			Catch ex As Exception
				Dim localException As New Exceptions.BaseException( "Une exception a été générée durant la récupération d'une chaine de connexion SQL", ex )
				localException.ErrorNumber = enuExceptionNumber.none
				localException.Data.Add( "keyName", keyName )
				Trace.TraceError( "Error : " & localException.ToString )
				Trace.Unindent()
				Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
				Throw localException
			End Try



		End Function


#End Region

#Region " Public Properties "
		Public Property CommandTimeout As Integer Implements ISqlConnectionStringProvider.CommandTimeout
			Get
				Return _commandTimeout
			End Get
			Set( ByVal value As Integer )
				_commandTimeout = value
			End Set
		End Property
#End Region

#Region " Protected MustOverride "

		''' <summary>
		''' Called under the lock only for keys not yet cached; a returned builder is stored and
		''' reused for every later request with that key.
		''' </summary>
		Protected MustOverride Function InitSqlConnectionStringBuilder( Optional ByVal keyName As String = "" ) As SqlConnectionStringBuilder

#End Region


	End Class

	Public Class SqlConnectionStringProviderCollection
		Inherits ProviderCollection

		Default Public Overloads ReadOnly Property Item( ByVal name As String ) As SqlConnectionStringProvider
			Get
				' ProviderCollection returns Nothing for an unknown name, so this indexer yields
				' Nothing rather than throwing.
				Return CType( MyBase.Item( name ), SqlConnectionStringProvider )
			End Get
		End Property

	End Class

	''' <summary>
	''' Section "Jalralor.Common.SqlClient.ConnectionString.Providers": a providers list plus the
	''' name of the default provider.
	''' </summary>
	Public Class SqlConnectionStringProviderConfiguration
		Inherits ConfigurationSection

		<ConfigurationProperty( "providers" )> _
		Public ReadOnly Property Providers() As ProviderSettingsCollection
			Get
				Return CType( MyBase.Item( "providers" ), ProviderSettingsCollection )
			End Get
		End Property

		<ConfigurationProperty( "default" )> _
		Public Property [Default]() As String
			Get
				Return MyBase.Item( "default" ).ToString()
			End Get
			Set( ByVal value As String )
				MyBase.Item( "default" ) = value
			End Set
		End Property
	End Class

	''' <summary>
	''' All state is shared; the shared constructor loads the application configuration before any
	''' member, SetConfigurationFile included, can run.
	''' </summary>
	Public Class SqlConnectionStringProviderManager

#Region " Members "
		Private Shared _defaultProvider As SqlConnectionStringProvider
		Private Shared _providers As SqlConnectionStringProviderCollection
		Private Shared _configurationFile As System.Configuration.Configuration
#End Region

#Region " Constants "
		Private Enum enuExceptionNumber
			none = 0
			Initialize_SectionNotSetCorrectly = 2205536
			Initialize_DefaultProviderNotSetCorrectly = 2205537
		End Enum
#End Region


#Region " Shared Methods "

		Shared Sub New()
			Initialize()
		End Sub

		Private Shared Sub Initialize()

			Dim section As SqlConnectionStringProviderConfiguration

			'If not null, specify alternate configuration file
			If _configurationFile IsNot Nothing Then
				section = CType( _configurationFile.GetSection( "Jalralor.Common.SqlClient.ConnectionString.Providers" ), SqlConnectionStringProviderConfiguration )
			Else
				section = CType( System.Configuration.ConfigurationManager.GetSection( "Jalralor.Common.SqlClient.ConnectionString.Providers" ), SqlConnectionStringProviderConfiguration )
			End If

			'If null and no configuration file was set, don't initialize
			If section Is Nothing And _configurationFile Is Nothing Then Return

			'Otherwise, throw exception
			If section Is Nothing And _configurationFile IsNot Nothing Then
				' Reached only when an explicit file lacks the section; a missing section in the
				' application configuration returns silently instead and leaves Current and
				' Providers unchanged, which is Nothing on first load.
				Dim localException As New BaseException( "Jalralor.Common.SqlClient.ConnectionString.Providers configuration section is not set correctly in the configuration file : " & _configurationFile.FilePath )
				localException.ErrorNumber = enuExceptionNumber.Initialize_SectionNotSetCorrectly
				Throw localException
			End If

			'Initialize the new providers collection
			Dim providerCollection As New SqlConnectionStringProviderCollection()

			'Instantiate new providers
			System.Web.Configuration.ProvidersHelper.InstantiateProviders( section.Providers, providerCollection, GetType( SqlConnectionStringProvider ) )
			' ProvidersHelper has already created and initialized each listed provider, failing on
			' a type that does not derive from SqlConnectionStringProvider; SetReadOnly then
			' blocks any later Add or Remove.
			providerCollection.SetReadOnly()
			_providers = providerCollection

			'Initialize _defaultProvider
			_defaultProvider = providerCollection( section.Default )

			'If the default provider is not set correctly, throw exception
			If _defaultProvider Is Nothing Then
				' Raised when the default attribute names no listed provider; by then the new
				' collection is already stored in _providers.
				Dim localException As New Exceptions.BaseException( "Default provider is not set correctly in the section of the configuration file." )
				localException.ErrorNumber = enuExceptionNumber.Initialize_DefaultProviderNotSetCorrectly
				Throw localException
			End If

		End Sub


		''' <summary>
		''' Reloads at once. If the file lacks the section, the exception propagates before anything
		''' is assigned and the previous providers remain.
		''' </summary>
		Public Shared Sub SetConfigurationFile( ByVal configurationFile As System.Configuration.Configuration )
			_configurationFile = configurationFile
			Initialize()
		End Sub

		Public Shared Sub SetConfigurationFile( ByVal configurationFile As String )
			Dim configurationFileMap As ExeConfigurationFileMap
			configurationFileMap = New ExeConfigurationFileMap
			configurationFileMap.ExeConfigFilename = configurationFile

			SetConfigurationFile( ConfigurationManager.OpenMappedExeConfiguration( configurationFileMap, ConfigurationUserLevel.None ) )
		End Sub

		''' <summary>
		''' Nothing when neither the application configuration nor a set file supplied the section.
		''' </summary>
		Public Shared ReadOnly Property Current() As SqlConnectionStringProvider
			Get
				Return _defaultProvider
			End Get
		End Property

		Public Shared ReadOnly Property Providers() As SqlConnectionStringProviderCollection
			Get
				Return _providers
			End Get
		End Property


#End Region

	End Class

End Namespace
