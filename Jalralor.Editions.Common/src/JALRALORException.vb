' Carries an application error code, title and description together with an underlying
' System.Exception, and renders them as readable text. Each public GetExInfos variant calls
' piGetExceptionMessage. That method builds one string with %vbcrlf% markers in place of line
' breaks, and the variant then swaps the markers for the break its target needs: a plain-text
' token, an HTML tag, a real CRLF, or nothing. The error code must be set before rendering,
' because the OK code yields only a fixed message and skips the exception chain.
#Region " Imports "
Imports System.Data.SqlClient
Imports System.Windows.Forms
#End Region

<Serializable()> _
Public Class JALRALORException


#Region " Attributes "

    Private pieJALRALORErrorNumber As enuFunctionReturnState
    Private pisJALRALORErrorDescription As String
    Private pisJALRALORErrorTitle As String
    ''' <summary>
    ''' Never Nothing after the parameterless constructor; the other constructor stores whatever it
    ''' is given, and Nothing there leaves the exception section of the text empty.
    ''' </summary>
    Private pioSystemException As System.Exception

#End Region

#Region " Properties "

    Public Property JALRALORErrorNumber() As enuFunctionReturnState
        Get
            Return pieJALRALORErrorNumber
        End Get
        Set(ByVal Value As enuFunctionReturnState)
            pieJALRALORErrorNumber = Value
        End Set
    End Property

    Public Property JALRALORErrorDescription() As String
        Get
            Return pisJALRALORErrorDescription
        End Get
        Set(ByVal Value As String)
            pisJALRALORErrorDescription = Value
        End Set
    End Property

    Public Property JALRALORErrorTitle() As String
        Get
            Return pisJALRALORErrorTitle
        End Get
        Set(ByVal Value As String)
            pisJALRALORErrorTitle = Value
        End Set
    End Property

    Public Property Exception() As System.Exception
        Get
            Return pioSystemException
        End Get
        Set(ByVal Value As System.Exception)
            pioSystemException = Value
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' soInfos is output only, since its incoming value is always overwritten; markers become the
    ''' literal text " vbcrlf ", so the result stays on one line.
    ''' </summary>
    Public Sub GetExInfosToMsgbox(ByRef soInfos As String)
        Call piGetExceptionMessage(soInfos)
        soInfos = Replace(soInfos, "%vbcrlf%", " vbcrlf ", , , CompareMethod.Binary)
    End Sub

    Public Sub GetExInfosToHTML(ByRef soInfos As String)
        Call piGetExceptionMessage(soInfos)
        ' Encoding runs before marker replacement so the inserted <br/> tags are not escaped,
        ' while exception text such as "<null>" becomes "&lt;null&gt;"; the marker itself contains
        ' no character HtmlEncode changes.
        soInfos = System.Web.HttpUtility.HtmlEncode(soInfos)
        soInfos = Replace(soInfos, "%vbcrlf%", "<br/>", , , CompareMethod.Binary)
    End Sub

    ''' <summary>
    ''' Returns the text with its %vbcrlf% markers still in place, for the caller to convert.
    ''' </summary>
    Public Sub GetExInfos(ByRef soInfos As String)
        Call piGetExceptionMessage(soInfos)
    End Sub

    Public Sub GetExInfosToFormsMsgBox(ByRef soInfos As String)
        Call piGetExceptionMessage(soInfos)
        ' Worked example: title "Load", code 5, description "Bad file" and one exception give text
        ' starting "Load", CRLF, a space, CRLF, then "JALRALOR Error Number : 5".
        soInfos = Replace(soInfos, "%vbcrlf%", vbCrLf, , , CompareMethod.Binary)
    End Sub

#End Region

#Region " New "

    Public Sub New()
        pioSystemException = New System.Exception
    End Sub

    Public Sub New(ByVal oiExceptions As System.Exception)
        pioSystemException = oiExceptions
    End Sub

#End Region

#Region " Private Methods "

    Private Sub piGetExceptionMessage(ByRef soReturn As String)
        Dim oiCurrentException As System.Exception
        Dim oiSQLException As System.Data.SqlClient.SqlException
        Dim scurrentExceptionInfos As String = ""
        Dim sExceptionType As String

        oiSQLException = Nothing

        ' The OK code means no failure was recorded, so the exception chain is not read in that
        ' case.
        If pieJALRALORErrorNumber <> enuFunctionReturnState._General_Traitement_OK Then

            oiCurrentException = Me.pioSystemException

            ' Walks the chain from outermost to innermost through InnerException, adding one block
            ' per exception; an exception with two nested inner exceptions produces three blocks.
            While oiCurrentException IsNot Nothing
                sExceptionType = oiCurrentException.GetType().Name
                ' Matched by exact type name; only SqlException blocks include the SQL error
                ' Number.
                If sExceptionType = "SqlException" Then
                    oiSQLException = CType(oiCurrentException, System.Data.SqlClient.SqlException)

                    scurrentExceptionInfos += "System Error Number : " & oiSQLException.Number & "%vbcrlf%" & _
                                                "System Source : " & oiSQLException.Source & "%vbcrlf%" & _
                                                "System Message : " & oiSQLException.Message & "%vbcrlf%" & _
                                                "System Exception Type : " & oiSQLException.GetType().ToString & "%vbcrlf%"
                Else
                    'Not an SQLException
                    scurrentExceptionInfos += "System Source : " & oiCurrentException.Source & "%vbcrlf%" & _
                                               "System Message : " & oiCurrentException.Message & "%vbcrlf%" & _
                                               "System Exception Type : " & oiCurrentException.GetType().ToString & "%vbcrlf%"
                End If

                oiCurrentException = oiCurrentException.InnerException

                ' The InnerException heading is added only when another exception follows, so the
                ' text never ends with an empty heading.
                If Not (oiCurrentException Is Nothing) Then scurrentExceptionInfos += "%vbcrlf%" & "InnerException : " & "%vbcrlf%"
            End While

            ' CInt prints the code as its numeric value rather than the enum member name.
            soReturn = Me.pisJALRALORErrorTitle & _
                    "%vbcrlf% %vbcrlf%" & "JALRALOR Error Number : " & CInt(Me.pieJALRALORErrorNumber).ToString & "%vbcrlf%" & _
                    "JALRALOR Error Description : " & Me.pisJALRALORErrorDescription & "%vbcrlf% %vbcrlf%" & _
                    "Base Exception : " & " %vbcrlf% " & scurrentExceptionInfos

        Else

            ' Fixed text that ignores the title, the description and the stored exception.
            soReturn = "Aucune information n'a été enregistré pour l'exception générée"

        End If

    End Sub

#End Region


End Class
