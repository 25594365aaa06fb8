' Builds connection strings from an INI file in which each key names a section. Initialize
' resolves and checks the file's path once: through the web application when an HttpContext
' exists, and otherwise beside the executable. InitSqlConnectionStringBuilder then reads either a
' complete string or separate server, port, database, timeout and credential entries from the
' key's section. Its exceptions reach callers wrapped by the base GetConnectionString.
Imports Jalralor.Common.Exceptions
Imports Jalralor.Common.SqlClient.ConnectionString.ProviderBase
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Reflection

Namespace SqlClient.ConnectionString.Providers

	Public Class IniFileProvider
		Inherits SqlConnectionStringProvider


#Region "Members"

		Private _filePath As String
		Private _fileName As String
		''' <summary>
		''' Absolute path of the INI file, fixed by Initialize and read by every later lookup.
		''' </summary>
		Private _fullPath As String

#End Region

#Region "Constants"
		Private Enum enuExceptionNumber
			none = 0
			Initialize_FileNotFound = 2205538
			InitSqlConnectionStringBuilder_ServerNameNotDefined = 2205539
			InitSqlConnectionStringBuilder_DatabaseNameNotDefined = 2205540
		End Enum

#End Region

#Region " Public Methods "

		Public Overrides Sub Initialize( ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection )
			MyBase.Initialize( name, config )

			' Both attributes must be present in the configuration entry; a missing one makes
			' .ToString throw.
			_filePath = config( "filePath" ).ToString
			_fileName = config( "fileName" ).ToString

			_fullPath = _filePath


			' Outside a web request an empty filePath means the executable's directory, so
			' fileName db.ini resolves to that directory plus db.ini.
			If HttpContext.Current Is Nothing And _fullPath.Length = 0 Then
				_fullPath = My.Application.Info.DirectoryPath
			End If

			_fullPath = Path.Combine( _fullPath, _fileName )

			' In a web request the combined path is mapped to a physical path by Server.MapPath.
			If Not HttpContext.Current Is Nothing Then
				_fullPath = HttpContext.Current.Server.MapPath( _fullPath )
			End If

			' A missing file fails at initialization rather than at the first lookup.
			If Not File.Exists( _fullPath ) Then
				Dim localException As New BaseException( "Aucun fichier de configuration n'a été trouvé" )
				localException.Data.Add( "ConfigBddFilePath", _fullPath )
				localException.ErrorNumber = enuExceptionNumber.Initialize_FileNotFound
				Throw localException
			End If

			' Normalizes the path, resolving relative segments, so later reads do not depend on
			' the current directory.
			_fullPath = Path.GetFullPath( _fullPath )

		End Sub

#End Region

#Region " Protected Methods "

		Protected Overrides Function InitSqlConnectionStringBuilder( Optional ByVal keyName As String = "" ) As SqlConnectionStringBuilder

			Trace.WriteLine( String.Format( "BEGIN : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
			Trace.Indent()

			Dim cnxstrg As String
			Dim tmpStr As String
			Dim connectionStringBuilder As New SqlConnectionStringBuilder

			' A non-empty SQLCnxString in the section wins outright, and every other entry below
			' is then ignored.
			cnxstrg = IniSectionLoader.GetPrivateProfileString( keyName, "SQLCnxString", _fullPath )
			If cnxstrg.Length > 0 Then
				Trace.Unindent()
				Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
				Return New SqlConnectionStringBuilder( cnxstrg )
			End If

			cnxstrg = IniSectionLoader.GetPrivateProfileString( keyName, "SQLServer", _fullPath )
			' An empty result counts as absent; a server name is required whenever no complete
			' string is given.
			If cnxstrg.Length = 0 Then
				Dim localException As New BaseException( "Aucun nom de serveur n'est précisé dans le fichier de paramètres de connexion à la base de données" )
				localException.Data.Add( "ConfigBddFilePath", _fullPath )
				localException.Data.Add( "SectionName", keyName )
				localException.Data.Add( "ParamName", "SQLServer" )
				localException.ErrorNumber = enuExceptionNumber.InitSqlConnectionStringBuilder_ServerNameNotDefined
				Trace.TraceError( "Error : " & localException.ToString )
				Trace.Unindent()
				Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
				Throw localException
			End If

			tmpStr = IniSectionLoader.GetPrivateProfileString( keyName, "SQLPort", _fullPath )
			' A numeric port is appended after a comma: server db01 with SQLPort 1433 gives data
			' source db01,1433. A non-numeric port is dropped silently.
			If IsNumeric( tmpStr ) Then cnxstrg = cnxstrg & "," & tmpStr

			connectionStringBuilder = New SqlConnectionStringBuilder
			With connectionStringBuilder
				.DataSource = cnxstrg

				tmpStr = IniSectionLoader.GetPrivateProfileString( keyName, "SQLDbName", _fullPath )
				' The database name is the second required entry.
				If tmpStr.Length = 0 Then
					Dim localException As New BaseException( "Aucun nom de base de données n'est précisé dans le fichier de paramètres de connexion à la base de données" )
					localException.Data.Add( "ConfigBddFilePath", _fullPath )
					localException.Data.Add( "SectionName", keyName )
					localException.Data.Add( "ParamName", "SQLDbName" )
					localException.ErrorNumber = enuExceptionNumber.InitSqlConnectionStringBuilder_DatabaseNameNotDefined
					Trace.TraceError( "Error : " & localException.ToString )
					Trace.Unindent()
					Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
					Throw localException
				End If
				.InitialCatalog = tmpStr

				tmpStr = IniSectionLoader.GetPrivateProfileString( keyName, "SQLTimeout", _fullPath )
				If IsNumeric( tmpStr ) Then .ConnectTimeout = CInt( tmpStr )

				tmpStr = IniSectionLoader.GetPrivateProfileString( keyName, "SQLCommandTimeOut", _fullPath )
				' This sets the provider-wide timeout, not a builder property, so the last section
				' loaded with this entry decides it for all keys.
				If IsNumeric( tmpStr ) Then Me.CommandTimeout = CInt( tmpStr )

				tmpStr = IniSectionLoader.GetPrivateProfileString( keyName, "SQLUserName", _fullPath )
				' An empty user name or password leaves the builder's default in place.
				If tmpStr.Length > 0 Then .UserID = tmpStr

				tmpStr = IniSectionLoader.GetPrivateProfileString( keyName, "SQLUserPassword", _fullPath )
				If tmpStr.Length > 0 Then .Password = tmpStr

				tmpStr = IniSectionLoader.GetPrivateProfileString( keyName, "SQLSSPI", _fullPath )
				' CBool on a number gives False for 0 and True for any other number, so SQLSSPI 1
				' switches to Windows authentication.
				If IsNumeric( tmpStr ) Then .IntegratedSecurity = CBool( tmpStr )

			End With

			' Each exit path unindents before returning or throwing, so the trace indentation
			' stays balanced with the Indent above.
			Trace.Unindent()
			Trace.WriteLine( String.Format( "END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString ) )
			Return connectionStringBuilder

		End Function


#End Region


	End Class

End Namespace
