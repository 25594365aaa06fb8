Imports System.Data.SqlClient
Imports System.Reflection
Imports Jalralor.Common.Enums
Imports Jalralor.Common.Exceptions

Namespace SqlClient

    '*******************************************************************************
    ' <summary>
    ' Classe permettant d'exécuter une procédure stockée qui retourne un jeu de résultat
    ' </summary>
    ' <remarks>
    ' Les classes filles doivent surcharger la procédure SetCommandParameters afin d'initialiser toutes les propriétés de Sql Command 
    ' </remarks>
    '*******************************************************************************
    Public MustInherit Class StoredProcedureReader
        Inherits StoredProcedure

#Region "Déclaration des variables privées de cette classe"

        ''' <summary>
        ''' Paramètres utilisés pour la pagination
        ''' </summary>
        Protected _paging As New Parameters.Paging(False)

#End Region

#Region "Déclaration des énumérations privées"

        '************************************************************************
        ' <summary>
        ' Liste des codes d'erreurs gérés par cette classe
        ' </summary>
        '************************************************************************
        Private Enum enuExceptionNumber

            ''' <summary>
            ''' Must stay distinct from the writer's and the connection manager's numbers.
            ''' </summary>
            none = 0

            '************************************************************************
            ' <summary>
            ' Une erreur s'est produite durant l'exécution de la procedure stockée
            ' </summary>
            '************************************************************************
            Execute_Error = &H21A765 ' =   2205541

        End Enum

#End Region

#Region "Déclaration des procédures et fonctions protégées de cette classe"

        '*******************************************************************************
        ' <summary>
        ' Définie les paramètres de la procedure stockée
        ' </summary>
        '*******************************************************************************
        Protected MustOverride Sub SetCommandParameters()

#End Region

#Region "Déclaration des procédures et fonctions publiques de cette classe"

        '*******************************************************************************
        ' <summary>
        ' Paramètres utilisés pour la pagination
        ' </summary>
        '*******************************************************************************
        Public ReadOnly Property Paging() As Parameters.Paging
            Get
                ' The caller sets Enabled, PageNumber and PageCount before Execute. Execute fills
                ' in TotalRowCount and TotalNbPages.
                Return _paging
            End Get
        End Property

        '*******************************************************************************
        ' <summary>
        ' Remplie un sqlDataReader à partir de la procedure stockée spécifiée
        ' </summary>
        ' <param name="sqlCnxManager">Une SqlConnection correspond à la connexion</param>
        ' <param name="dataReader">Un objet de type DataReader</param>
        '*******************************************************************************
        Public Overridable Overloads Sub Execute(ByVal sqlCnxManager As SqlConnectionManager, _
                                ByRef dataReader As SqlDataReader)

            ' The command is not given the manager's transaction, and ADO.NET rejects such a
            ' command while its connection has a transaction open. The reader opens with
            ' CloseConnection, so closing it closes the manager's connection, and the next
            ' GetConnection reopens it.
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Without MARS, a connection allows only one open reader, so the previous one is
            ' closed first.
            If Not IsNothing(dataReader) Then dataReader.Close()

            Try

                ' Exceptions from parameter setup are not wrapped with Execute_Error.
                Me.SetCommandParameters()

            Catch ex1 As Exceptions.SqlException

                Trace.Unindent()
                Throw

            Catch ex2 As BaseException

                Trace.Unindent()
                Throw

            Catch ex3 As Exception

                Trace.Unindent()
                Throw

            End Try

            ' Preset so that a procedure without @loReturnStatus counts as successful.
            _status.Number = enuReturnState.Ok

            Try

                With _sqlCommand

                    .Connection = sqlCnxManager.GetConnection
                    .CommandTimeout = sqlCnxManager.CommandTimeout

                    ''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Traitement en cas de pagination
                    ''''''''''''''''''''''''''''''''''''''''''''''''''
                    If _paging.Enabled Then

                        ' Paging runs the procedure twice. The first pass, with page -1, is used
                        ' only to read the total row count, and any rows it returns are discarded.
                        ' The second pass reads the requested page. The procedure must declare
                        ' @liPageNumber and @lioTotalNbRows.
                        .Parameters("@liPageNumber").Value = -1  ' Execution par defaut

                        ' Lecture du nombre de pages max.
                        .ExecuteNonQuery()

                        ' The status is read only when @loReturnStatus is declared.
                        ' @soReturnStatus must then exist too, or the indexer throws.
                        If .Parameters.IndexOf("@loReturnStatus") >= 0 Then

                            If Not .Parameters("@loReturnStatus").Value Is Nothing Then

                                ' A DBNull status is not Nothing, so CInt throws and the call ends
                                ' as a wrapped Execute_Error.
                                Me._status.Number = CInt(.Parameters("@loReturnStatus").Value)
                                Me._status.Description = .Parameters("@soReturnStatus").Value.ToString

                                ' Si sortie sur erreur, on retourne le jeu de résultat
                                If Me._status.Number <> enuReturnState.Ok Then

                                    ' Returns before any reader is opened. dataReader keeps the
                                    ' value the caller passed in.
                                    Trace.Unindent()
                                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                                    Exit Sub

                                End If

                            End If

                        End If

                        ' Affectation du nombre total d'enregistrements
                        _paging.TotalRowCount = CInt(.Parameters("@lioTotalNbRows").Value)

                        ''''''''''''''''''''''''''''''''''''''''''''''''''
                        ' Calcul du nombre total de pages
                        ''''''''''''''''''''''''''''''''''''''''''''''''''
                        Dim remainder As Integer
                        ' PageCount is the divisor. For example, 45 rows with PageCount 10 gives
                        ' 4, remainder 5, so 5 pages. A PageCount of 0 throws and ends as a
                        ' wrapped Execute_Error.
                        _paging.TotalNbPages = Math.DivRem(_paging.TotalRowCount, _paging.PageCount, remainder)

                        ' A partial last page counts as a page.
                        If remainder > 0 Then _paging.TotalNbPages += 1

                        ' Inscription du numero de la page à lire
                        .Parameters("@liPageNumber").Value = _paging.PageNumber
                        ' Written back so the page pass receives the count found by the first
                        ' pass.
                        .Parameters("@lioTotalNbRows").Value = _paging.TotalRowCount

                        ' Affichage des paramètres
                        SetListParamsValue()

                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Execusion de la requete
                    ''''''''''''''''''''''''''''''''''''''''''''''''''
                    dataReader = .ExecuteReader(CommandBehavior.CloseConnection)

                    ' Récupération du statut de retour 
                    If .Parameters.IndexOf("@loReturnStatus") >= 0 Then

                        ' ADO.NET fills a reader command's output parameters only after the reader
                        ' is closed. The values read here therefore predate this ExecuteReader,
                        ' for example those left by the first paging pass.
                        If Not .Parameters("@loReturnStatus").Value Is Nothing Then

                            Me._status.Number = CInt(.Parameters("@loReturnStatus").Value)
                            Me._status.Description = .Parameters("@soReturnStatus").Value.ToString

                            ' Si sortie sur erreur, on retourne le jeu de résultat
                            If Me._status.Number <> enuReturnState.Ok Then

                                ' The open reader is still returned, and the caller must close it.
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                                Exit Sub

                            End If

                        End If

                    End If

                    ' Réallocation des paramètres de sortie
                    GetOutputParameters()

                End With

            Catch ex1 As Exceptions.SqlException

                ' Exceptions already wrapped by this library pass through, so they are not wrapped
                ' twice.
                Trace.Unindent()
                Throw

            Catch ex2 As BaseException

                Trace.Unindent()
                Throw

            Catch ex3 As System.Data.SqlClient.SqlException

                Dim readStoredProcedureException As New Exceptions.SqlException("Une exception a été générée durant l'exécution d'une procédure stockée", ex3)
                readStoredProcedureException.ErrorNumber = enuExceptionNumber.Execute_Error
                ' GetConnectionString without an argument returns the masked form.
                ' _listParamsValue is rebuilt only on the paging path.
                readStoredProcedureException.SetInformations(sqlCnxManager.GetConnectionString, _sqlCommand.CommandText, _listParamsValue)
                Trace.TraceError("Error : " & readStoredProcedureException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw readStoredProcedureException

            Catch ex4 As Exception

                Dim readStoredProcedureException As New Exceptions.SqlException("Une exception a été générée durant l'exécution d'une procédure stockée", ex4)
                readStoredProcedureException.ErrorNumber = enuExceptionNumber.Execute_Error
                readStoredProcedureException.SetInformations(sqlCnxManager.GetConnectionString, _sqlCommand.CommandText, _listParamsValue)
                Trace.TraceError("Error : " & readStoredProcedureException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw readStoredProcedureException

            End Try

            ' On success the caller owns the open reader. Closing it also closes the connection.
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

        End Sub

        '*******************************************************************************
        ' <summary>
        ' Remplie une dataTable à partir de la procedure stockée spécifiée
        ' </summary>
        ' <param name="sqlCnxManager">Une SqlConnection correspond à la connexion</param>
        ' <param name="dataTable">Un objet de type DataTable</param>
        '*******************************************************************************
        Public Overridable Overloads Sub Execute(ByVal sqlCnxManager As SqlConnectionManager, _
                                ByRef dataTable As DataTable)

            ' Loads the whole first result into a table named after the procedure, then closes the
            ' reader and with it the connection.
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim reader As SqlDataReader = Nothing

            Try

                Execute(sqlCnxManager, reader)

                dataTable = New DataTable(_sqlCommand.CommandText)

                ' Aucun reader n'est ouvert si la première passe de pagination retourne une erreur.
                If Not IsNothing(reader) Then

                    dataTable.Load(reader)

                    ' Closing the reader releases the connection and lets ADO.NET fill the output
                    ' parameters.
                    reader.Close()
                    reader = Nothing

                    ' Relecture du statut une fois le reader fermé
                    With _sqlCommand
                        If .Parameters.IndexOf("@loReturnStatus") >= 0 AndAlso .Parameters("@loReturnStatus").Value IsNot Nothing Then
                            Me._status.Number = CInt(.Parameters("@loReturnStatus").Value)
                            Me._status.Description = .Parameters("@soReturnStatus").Value.ToString
                        End If
                    End With

                End If

                If Not Status.Number = enuReturnState.Ok Then

                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                    Exit Sub

                End If

                ' Réallocation des paramètres de sortie
                GetOutputParameters()

            Catch ex1 As Exceptions.SqlException

                Trace.Unindent()
                Throw

            Catch ex2 As BaseException

                Trace.Unindent()
                Throw

            Catch ex3 As Exception

                ' Une exception interceptée est levée
                Dim readStoredProcedureException As New Exceptions.SqlException("Une exception a été générée durant l'exécution d'une procédure stockée", ex3)
                readStoredProcedureException.ErrorNumber = enuExceptionNumber.Execute_Error
                readStoredProcedureException.SetInformations(sqlCnxManager.GetConnectionString, _sqlCommand.CommandText, _listParamsValue)
                Trace.TraceError("Error : " & readStoredProcedureException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw readStoredProcedureException

            Finally

                If Not IsNothing(reader) Then reader.Close()

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

        End Sub

#End Region

#Region "Constructeurs"

        '*******************************************************************************
        ' <summary>
        ' Constructeur par défaut
        ' </summary>
        '*******************************************************************************
        Public Sub New()

        End Sub

#End Region

    End Class

End Namespace
