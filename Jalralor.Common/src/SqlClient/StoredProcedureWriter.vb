Imports System.Data.SqlClient
Imports System.Reflection
Imports Jalralor.Common.Enums
Imports Jalralor.Common.Exceptions

Namespace SqlClient

    '*******************************************************************************
    ' <summary>
    ' Classe permettant d'exécuter une procédure stockée
    ' </summary>
    ' <remarks>
    ' Les classes filles doivent surcharger la procédure SetCommandParameters afin d'initialiser toutes les propriétés de Sql Command 
    ' </remarks>
    '*******************************************************************************
    Public MustInherit Class StoredProcedureWriter
        Inherits StoredProcedure

#Region "Déclaration des variables privées de cette classe"

        ' Nombre de lignes modifiées, créées ou supprimées par l'exécution de l'instruction
        Protected _nbRowsAffected As Integer = -1

#End Region

#Region "Déclaration des énumérations privées"

        '************************************************************************
        ' <summary>
        ' Liste des codes d'erreurs gérés par cette classe
        ' </summary>
        '************************************************************************
        Private Enum enuExceptionNumber

            ''' <summary>
            ''' Must stay distinct from the reader's and the connection manager's numbers.
            ''' </summary>
            none = 0

            '************************************************************************
            ' <summary>
            ' Une erreur s'est produite durant l'exécution de la procedure stockée
            ' </summary>
            '************************************************************************
            Execute_Error = &H21A766 ' =   2205542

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
        ' Exécute une procedure stockée de type insert
        ' </summary>
        ' <param name="sqlCnxManager">Une SqlConnectionManager correspond à la connexion</param>
        '*******************************************************************************
        Public Overridable Overloads Sub Execute(ByVal sqlCnxManager As SqlConnectionManager)

            ' Runs inside the manager's transaction when one is open. The connection stays open
            ' afterwards. The status is not preset to 1, so without @loReturnStatus it keeps its
            ' previous value.
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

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

            Try
                With _sqlCommand
                    .Connection = sqlCnxManager.GetConnection
                    ' Nothing when no transaction is open, and the command then runs on its own.
                    ' Connection and transaction come from the same manager, as ADO.NET requires.
                    .Transaction = sqlCnxManager.Transaction
                    .CommandTimeout = sqlCnxManager.CommandTimeout

                    ' ExecuteNonQuery returns -1 when no row counts are reported, for example
                    ' under SET NOCOUNT ON.
                    _nbRowsAffected = .ExecuteNonQuery()

                    ' The status is read only when @loReturnStatus exists, at any position,
                    ' and @soReturnStatus must then exist.
                    If .Parameters.IndexOf("@loReturnStatus") >= 0 Then

                        If Not .Parameters("@loReturnStatus").Value Is Nothing Then

                            ' A DBNull status is not Nothing, so CInt throws and the call ends as
                            ' a wrapped Execute_Error.
                            Me._status.Number = CInt(.Parameters("@loReturnStatus").Value)
                            Me._status.Description = .Parameters("@soReturnStatus").Value.ToString

                            ' Si sortie sur erreur, on s'arrête
                            If Me._status.Number <> enuReturnState.Ok Then

                                ' GetOutputParameters is skipped, and nothing is rolled back here.
                                ' The caller decides what to do with an open transaction.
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

                Trace.Unindent()
                Throw

            Catch ex2 As BaseException

                Trace.Unindent()
                Throw

            Catch ex3 As System.Data.SqlClient.SqlException

                ' Une exception Sql intercepté est levée
                Dim writeStoredProcedureException As New Exceptions.SqlException("Une exception a été générée durant l'exécution d'une procédure stockée", ex3)
                writeStoredProcedureException.ErrorNumber = enuExceptionNumber.Execute_Error
                ' GetConnectionString without an argument returns the masked form.
                writeStoredProcedureException.SetInformations(sqlCnxManager.GetConnectionString, _sqlCommand.CommandText, _listParamsValue)
                Trace.TraceError("Error : " & writeStoredProcedureException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw writeStoredProcedureException

            Catch ex4 As Exception

                ' Une exception intercepté est levée
                Dim writeStoredProcedureException As New Exceptions.SqlException("Une exception a été générée durant l'exécution d'une procédure stockée", ex4)
                writeStoredProcedureException.ErrorNumber = enuExceptionNumber.Execute_Error
                writeStoredProcedureException.SetInformations(sqlCnxManager.GetConnectionString, _sqlCommand.CommandText, _listParamsValue)
                Trace.TraceError("Error : " & writeStoredProcedureException.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

                Throw writeStoredProcedureException

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

        End Sub

#End Region

#Region "Déclaration des propriétés publiques de cette classe"

        '*******************************************************************************
        ' <summary>
        ' Retourne le nombre de lignes affectées par l'exécution de l'instruction
        ' </summary>
        '************************************************************************
        Public ReadOnly Property NbRowsAffected() As Integer
            Get
                ' -1 until Execute has run ExecuteNonQuery.
                Return _nbRowsAffected
            End Get
        End Property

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
