Imports System.Data.SqlClient

Namespace SqlClient.Parameters

    '*******************************************************************************
    ''' <summary>
    ''' Interface des parametres utilises dans les procedures stockees
    ''' </summary>
    ''' <seealso cref="T:System.Data.SqlClient.SqlParameter"></seealso>
    '*******************************************************************************
    Public Interface IParameter

        '*******************************************************************************
        ' <summary>
        ' Equivalent a sqlParameter.Value
        ' </summary>
        '*******************************************************************************
        ''' <returns>System.String</returns>
        Function GetValue() As String

    End Interface

End Namespace
