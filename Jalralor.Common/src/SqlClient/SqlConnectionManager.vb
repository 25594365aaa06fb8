' Wraps one SqlConnection and at most one SqlTransaction for a connection key, creating and
' opening the connection only when first needed. GetConnection and BeginTransaction both go
' through CheckCnxState. That method builds the connection once from the string that
' SqlConnectionStringProviderManager.Current returns for _keyName, and reopens it whenever it is
' closed. Failures while getting the string and failures while opening are each wrapped in
' Exceptions.SqlException with their own error number and the provider name, then traced. The
' stored procedure classes take this manager to get the open connection, the pending transaction
' and the command timeout.
Imports System.Data.SqlClient
Imports System.Reflection
Imports Jalralor.Common.Exceptions

Imports Jalralor.Common.SqlClient.ConnectionString.ProviderBase

Namespace SqlClient

    '*******************************************************************************
    ' <summary>
    ' Classe permettant d'exploiter une connexion a une base Sql Server
    ' </summary>
    '*******************************************************************************
    Public Class SqlConnectionManager

        Implements IDisposable

#Region "Déclaration des variables privées"

        ''' <summary>
        ''' Created on the first CheckCnxState call and reused afterwards; CloseConnection only
        ''' closes it, so a later GetConnection reopens the same object, and only Dispose clears it.
        ''' </summary>
        Private _sqlConnection As SqlConnection
        ''' <summary>
        ''' Set only between BeginTransaction and CommitTransaction or RollbackTransaction; while it
        ''' is set, BeginTransaction does nothing, so nested callers share one transaction.
        ''' </summary>
        Private _sqlTransaction As SqlTransaction
        ''' <summary>
        ''' Passed to the provider to choose the connection string; an empty key is forwarded
        ''' unchanged, and the provider decides what it means.
        ''' </summary>
        Private _keyName As String = ""

#End Region

#Region "Déclaration des énumérations privées"

        '************************************************************************
        ' <summary>
        ' Liste des codes d'erreurs gérés par cette classe
        ' </summary>
        '************************************************************************
        Private Enum enuExceptionNumber

            none = 0

            ''' <summary>
            ''' Used when reading the connection string or building the SqlConnection fails, so
            ''' callers can tell this phase apart from a failed Open.
            ''' </summary>
            CheckCnxState_GetConnectionStringError = &H21A75E ' =   2205534

            ''' <summary>
            ''' Used when opening the connection fails; in that case the exception also carries the
            ''' connection string with its password masked.
            ''' </summary>
            CheckCnxState_OpenConnectionError = &H21A75F ' =   2205535

        End Enum

#End Region

#Region "Constructeurs"

        '*******************************************************************************
        ' <summary>
        ' Constructor
        ' </summary>
        '*******************************************************************************
        Public Sub New()

        End Sub

        '*******************************************************************************
        ' <summary>
        ' Constructor
        ' </summary>
        '*******************************************************************************
        Public Sub New(ByVal keyName As String)

            ' Only stored here; no connection is built until GetConnection or BeginTransaction
            ' runs.
            _keyName = keyName

        End Sub

#End Region

#Region "Déclaration des procédures et fonctions publiques de cette classe"

        '*******************************************************************************
        ' <summary>
        ' Retourne un objet System.Data.SqlClient.SqlConnection
        ' </summary>
        ' <returns>Un objet System.Data.SqlClient.SqlConnection correspondant à la connexion</returns>
        '*******************************************************************************
        Public Function GetConnection() As SqlConnection

            ' The BEGIN line and Indent are matched by Unindent and an END line on both the normal
            ' path and the error path, which keeps trace nesting balanced.
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Try

                ' Makes sure the connection exists and is open before it is returned; an already
                ' open connection is returned as it is, even with a transaction pending on it.
                Me.CheckCnxState()

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Return _sqlConnection

            Catch ex As Exceptions.SqlException

                ' CheckCnxState wraps its own failures in Exceptions.SqlException, so this handler
                ' only restores the trace indentation and rethrows the same exception.
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw

            End Try

        End Function

        '*******************************************************************************
        ' <summary>
        ' Retourne la chaine de connexion à une base
        ' </summary>
        ' <param name="hidePassword">
        ' True pour masquer le mot de passe
        ' Valeur par defaut : True
        ' </param>
        ' <returns>Retourne une chaine de connexion</returns>
        '*******************************************************************************
        Public Function GetConnectionString(Optional ByVal hidePassword As Boolean = True) As String

            ' Masks the password by default, unlike the interface default of False; the reader and
            ' writer call this without an argument when building error details, so they request
            ' the masked form.
            Return SqlConnectionStringProviderManager.Current.GetConnectionString(_keyName, hidePassword)

        End Function

        '*******************************************************************************
        ' <summary>
        ' Ferme la connexion
        ' </summary>
        '*******************************************************************************
        Public Sub CloseConnection()

            ' Closing leaves both fields set: the connection object is kept for reuse, and any
            ' transaction reference stays in place.
            If Not _sqlConnection Is Nothing Then

                _sqlConnection.Close()

            End If

        End Sub

        '*******************************************************************************
        ' <summary>
        ' Lance une transaction
        ' </summary>
        '*******************************************************************************
        Public Sub BeginTransaction()

            ' A second call while a transaction is pending does nothing, so the outermost commit
            ' or rollback decides for all callers.
            If _sqlTransaction Is Nothing Then

                ' SqlConnection.BeginTransaction needs an open connection, so the connection is
                ' created and opened here first.
                Me.CheckCnxState()

                _sqlTransaction = _sqlConnection.BeginTransaction()

            End If

        End Sub

        '*******************************************************************************
        ' <summary>
        ' Valide une transaction
        ' </summary>
        '*******************************************************************************
        Public Sub CommitTransaction()

            ' With no transaction pending, the commit is skipped without error.
            If Not _sqlTransaction Is Nothing Then

                _sqlTransaction.Commit()
                ' Disposing and clearing the field lets the next BeginTransaction start a fresh
                ' transaction; the writer reads Transaction, so commands issued afterwards run
                ' without one.
                _sqlTransaction.Dispose()
                _sqlTransaction = Nothing

            End If

        End Sub

        '*******************************************************************************
        ' <summary>
        ' Annule une transaction
        ' </summary>
        '*******************************************************************************
        Public Sub RollbackTransaction()

            ' Also does nothing when no transaction is pending, so it can be called from any error
            ' path.
            If Not _sqlTransaction Is Nothing Then

                _sqlTransaction.Rollback()
                _sqlTransaction.Dispose()
                _sqlTransaction = Nothing

            End If

        End Sub

#End Region

#Region "Déclaration des procédures et fonctions privées de cette classe"

        '*******************************************************************************
        ' <summary>
        ' Crée la connexion si nécessaire et l'ouvre si elle est fermée
        ' </summary>
        '************************************************************************
        Private Sub CheckCnxState()

            ' The connection string is requested unmasked because SqlConnection needs the real
            ' password.
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim connectionString As String
            Dim initializeConnectionException As Exceptions.SqlException

            Try

                ' The string is fetched on every call, even when the connection already exists and
                ' the value goes unused, so a provider failure surfaces here on each call.
                connectionString = SqlConnectionStringProviderManager.Current.GetConnectionString(_keyName, False)

                ' Built only once: changing KeyName afterwards does not rebuild an existing
                ' connection.
                If _sqlConnection Is Nothing Then _sqlConnection = New SqlConnection(connectionString)

            Catch ex1 As System.Data.SqlClient.SqlException

                ' Both handlers in this first phase wrap the cause the same way, tag it with the
                ' connection string error number and record the provider name in Data.
                initializeConnectionException = New Exceptions.SqlException("Une exception a été générée durant la récupération de la chaine de connexion à une base de données", ex1)
                initializeConnectionException.ErrorNumber = enuExceptionNumber.CheckCnxState_GetConnectionStringError
                initializeConnectionException.Data.Add("SqlConnectionStringProvider.Name", SqlConnectionStringProviderManager.Current.Name)
                ' The error is traced and the indentation restored before the throw, because the
                ' END line at the bottom of the method is never reached on this path.
                Trace.TraceError("Error : " & initializeConnectionException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw initializeConnectionException

            Catch ex2 As Exception

                initializeConnectionException = New Exceptions.SqlException("Une exception a été générée durant la récupération de la chaine de connexion à une base de données", ex2)
                initializeConnectionException.ErrorNumber = enuExceptionNumber.CheckCnxState_GetConnectionStringError
                initializeConnectionException.Data.Add("SqlConnectionStringProvider.Name", SqlConnectionStringProviderManager.Current.Name)
                Trace.TraceError("Error : " & initializeConnectionException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw initializeConnectionException

            End Try

            Try

                ' Only the Closed state triggers Open; a connection in any other state is left
                ' untouched.
                If _sqlConnection.State = ConnectionState.Closed Then

                    _sqlConnection.Open()

                End If

            Catch ex3 As System.Data.SqlClient.SqlException

                ' Failures to open are wrapped the same way but carry the open error number.
                initializeConnectionException = New Exceptions.SqlException("Une exception a été générée durant la connexion à une base de données", ex3)
                initializeConnectionException.ErrorNumber = enuExceptionNumber.CheckCnxState_OpenConnectionError
                ' The masked string is requested here so the exception carries connection details
                ' without the password; this calls the provider again from inside the handler.
                initializeConnectionException.ConnectionString = SqlConnectionStringProviderManager.Current.GetConnectionString(_keyName, True)
                initializeConnectionException.Data.Add("SqlConnectionStringProvider.Name", SqlConnectionStringProviderManager.Current.Name)
                Trace.TraceError("Error : " & initializeConnectionException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw initializeConnectionException

            Catch ex4 As Exception

                initializeConnectionException = New Exceptions.SqlException("Une exception a été générée durant la connexion à une base de données", ex4)
                initializeConnectionException.ErrorNumber = enuExceptionNumber.CheckCnxState_OpenConnectionError
                initializeConnectionException.ConnectionString = SqlConnectionStringProviderManager.Current.GetConnectionString(_keyName, True)
                initializeConnectionException.Data.Add("SqlConnectionStringProvider.Name", SqlConnectionStringProviderManager.Current.Name)
                Trace.TraceError("Error : " & initializeConnectionException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw initializeConnectionException

            End Try

            ' Normal exit, matching the Indent at the start of the method.
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

        End Sub

#End Region

#Region "Déclaration des propriétés publiques de cette classe"

        '*******************************************************************************
        ' <summary>
        ' Nom de cette clef de connexion
        ' </summary>
        '************************************************************************
        Public Property KeyName() As String
            Get
                Return _keyName
            End Get
            Set(ByVal Value As String)
                ' Affects only a connection not yet created; see CheckCnxState.
                _keyName = Value
            End Set
        End Property

        '*******************************************************************************
        ' <summary>
        ' Délai d'attente pendant une opération
        ' </summary>
        '************************************************************************
        Public Property CommandTimeout() As Integer
            Get
                ' Not stored per instance: the value lives on the provider returned by
                ' SqlConnectionStringProviderManager.Current, so setting it changes what every
                ' manager that reads that provider sees.
                Return SqlConnectionStringProviderManager.Current.CommandTimeout
            End Get
            Set(ByVal Value As Integer)
                SqlConnectionStringProviderManager.Current.CommandTimeout = Value
            End Set
        End Property

        '*******************************************************************************
        ' <summary>
        ' Transaction en cours
        ' </summary>
        '************************************************************************
        Public ReadOnly Property Transaction() As SqlTransaction
            Get
                ' Nothing unless BeginTransaction has run with no commit or rollback since; the
                ' writer assigns this to its command so the command joins the transaction.
                Return _sqlTransaction
            End Get
        End Property

#End Region

#Region "IDisposable Support"

        ''' <summary>
        ''' Makes Dispose release resources only once; later calls do nothing.
        ''' </summary>
        Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' The objects are disposed only on a call from Dispose(); the transaction goes
                    ' first because it runs on the connection.
                    If Not _sqlTransaction Is Nothing Then _sqlTransaction.Dispose()
                    If Not _sqlConnection Is Nothing Then _sqlConnection.Dispose()
                End If

                ' References are cleared in both cases, so a disposed manager holds no live
                ' objects.
                _sqlTransaction = Nothing
                _sqlConnection = Nothing
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Ce code est ajouté par Visual Basic pour permettre une implémentation correcte du modèle Dispose.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne modifiez pas ce code. Ajoutez du code de nettoyage dans Dispose(ByVal disposing As Boolean).
            Dispose(True)
            ' Tells the runtime that no finalization is needed, because cleanup has already run.
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

    End Class

End Namespace
