Namespace SqlClient

    '*******************************************************************************
    ' <summary>
    ' Structure permettant d'exploiter le status d'execution d'une procedure stockee
    ' </summary>
    ' <seealso cref="T:System.Data.SqlClient.SqlCommand"></seealso>
    ' <seealso cref="T:System.Data.SqlClient.SqlConnection"></seealso>
    ' <seealso cref="T:System.Data.SqlClient.SqlDataReader"></seealso>
    ' <seealso cref="T:System.Data.SqlClient.SqlParameter"></seealso>
    ' <seealso cref="T:System.Data.SqlClient.SqlParameterCollection"></seealso>
    '*******************************************************************************
    Public Class StoredProcedureStatus

#Region "Déclaration des variables privées de cette classe"

        Private _description As String = ""
        ''' <summary>
        ''' 1 means success. Both executors compare against 1, matching enuReturnState.Ok. The value
        ''' is 0 until set. The reader sets it to 1 before running, but the writer does not.
        ''' </summary>
        Private _number As Integer

#End Region

#Region "Déclaration des propriétés publiques de cette classe"

        '*******************************************************************************
        ' <summary>
        ' Descriptif de l'action réalisée par la procedure stockée
        ' </summary>
        '*******************************************************************************
        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal Value As String)
                _description = Value
            End Set
        End Property

        '*******************************************************************************
        ' <summary>
        ' Code de retour de la procedure stockee
        ' </summary>
        '*******************************************************************************
        Public Property Number() As Integer
            Get
                Return _number
            End Get
            Set(ByVal Value As Integer)
                _number = Value
            End Set
        End Property

#End Region

    End Class

End Namespace
