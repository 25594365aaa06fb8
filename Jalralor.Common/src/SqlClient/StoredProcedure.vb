' Base for classes that run one stored procedure through a SqlCommand held by the object, keeping
' its execution status and a text listing of its parameters. Subclasses fill _sqlCommand, execute
' it, and may override GetOutputParameters to copy output values back. SetListParamsValue turns
' the current parameters into text that error details and the two list properties expose.
Imports System.Data.SqlClient
Imports System.Reflection
Imports Jalralor.Common.Exceptions

Namespace SqlClient

    '*******************************************************************************
    ' <summary>
    ' Classe chapeau permettant d'exécuter une procédure stockée
    ' </summary>
    '*******************************************************************************
    Public MustInherit Class StoredProcedure

#Region "Déclaration des variables privées de cette classe"

        ''' <summary>
        ''' Created with the instance and reused on every execution; Name reads its CommandText.
        ''' </summary>
        Protected _sqlCommand As New SqlCommand
        ''' <summary>
        ''' The same instance for the object's whole lifetime; each execution overwrites its Number
        ''' and Description.
        ''' </summary>
        Protected _status As New StoredProcedureStatus
        ''' <summary>
        ''' Empty until SetListParamsValue runs; the reader's paging path fills it, and error
        ''' details built by the reader and writer use whatever it holds at that moment.
        ''' </summary>
        Protected _listParamsValue As String = ""

#End Region

#Region "Déclaration des énumérations privées"

        '************************************************************************
        ' <summary>
        ' Liste des codes d'erreurs gérés par cette classe
        ' </summary>
        '************************************************************************
        Private Enum enuExceptionNumber

            none = 0

        End Enum

#End Region

#Region "Déclaration des procédures et fonctions publiques de cette classe"

        '*******************************************************************************
        ' <summary>
        ' Récupère les paramètres de sortie de la procedure stockée
        ' </summary>
        '*******************************************************************************
        Protected Overridable Sub GetOutputParameters()

        End Sub

        '*******************************************************************************
        ' <summary>
        ' Concatene les valeurs des parametres
        ' </summary>
        '************************************************************************
        Protected Overridable Function SetListParamsValue() As Integer

            ' Rebuilds the parameter listing from scratch; callers rely on its side effect on
            ' _listParamsValue.
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Reset first, so repeated calls replace the text instead of appending to it.
            _listParamsValue = ""

            ' Every parameter in the collection is listed, input and output alike, in collection
            ' order.
            For Each parameter As SqlParameter In _sqlCommand.Parameters

                ' There are three cases: a missing value prints "Nothing", DBNull.Value prints
                ' "NULL", and anything else prints its ToString; for example, @id set to 5 gives
                ' "@id : 5" followed by a newline.
                If Not parameter.Value Is Nothing Then

                    If parameter.Value Is DBNull.Value Then

                        _listParamsValue &= parameter.ParameterName & " : NULL" & Environment.NewLine

                    Else

                        _listParamsValue &= parameter.ParameterName & " : " & parameter.Value.ToString() & Environment.NewLine

                    End If

                Else

                    _listParamsValue &= parameter.ParameterName & " : Nothing" & Environment.NewLine

                End If

            Next

            ' Closes the trace block opened at the start of the method.
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, MethodBase.GetCurrentMethod.ToString))

        End Function

#End Region

#Region "Déclaration des propriétés publiques de cette classe"

        '************************************************************************
        ' <summary>
        ' Status d'exécution d'une procedure
        ' </summary>
        '************************************************************************
        Public Overridable ReadOnly Property Status() As StoredProcedureStatus
            Get
                ' Returns the same object each time, so a reference taken before Execute shows the
                ' values written during it.
                Return _status
            End Get
        End Property

        '************************************************************************
        ' <summary>
        ' Nom de la procedure stockée
        ' </summary>
        '************************************************************************
        Public Overridable ReadOnly Property Name() As String
            Get
                ' Read straight from the command, so it is empty until a subclass sets the command
                ' text.
                Return _sqlCommand.CommandText
            End Get
        End Property

        '************************************************************************
        ' <summary>
        ' Liste des parametres d'exécution de cette procedure stockée
        ' </summary>
        '************************************************************************
        Public Overridable ReadOnly Property GetListParamsValue() As String
            Get
                ' Raw text with one "name : value" line per parameter; GetListParamsValueHTML
                ' returns the HTML-encoded form of the same text.
                Return _listParamsValue
            End Get
        End Property

        '************************************************************************
        ' <summary>
        ' Liste des parametres d'exécution de cette procedure stockée
        ' </summary>
        '************************************************************************
        Public Overridable ReadOnly Property GetListParamsValueHTML() As String
            Get
                ' Lines are built with Environment.NewLine, which is vbCrLf on Windows. For
                ' example, "a" vbCrLf "b" becomes "a<br/>&nbsp;b".
                Return System.Net.WebUtility.HtmlEncode(_listParamsValue).Replace(vbCrLf, "<br/>&nbsp;")
            End Get
        End Property

#End Region

#Region "Constructeurs"

        '************************************************************************
        ' <summary>
        ' Constructeur par défaut
        ' </summary>
        '************************************************************************
        Public Sub New()

        End Sub

#End Region

    End Class

End Namespace
