' Carries the values a main form needs as one serializable object: query, title, forwarding and
' reference strings, an identifier, a MainFormStates object and three counters. Each property is a
' plain get and set over its field with no checks, and nothing ties the counters to one another.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters

Namespace V1.Forms.Parameters
    ''' <summary>
    ''' Serializable makes runtime serialization copy every field, so MainFormStates must itself be
    ''' serializable for a whole instance to serialize.
    ''' </summary>
    <Serializable()> _
    Public Class MainFormArgs
        ''' <summary>
        ''' The string fields start as empty strings rather than Nothing, and they stay that way
        ''' until a caller assigns another value, Nothing included.
        ''' </summary>
        Private pisHtmlQuery As String = ""
        Private pisTitle As String = ""
        Private pisForwarding As String = ""
        Private pisReference As String = ""
        Private pisAuId As String = ""
        ''' <summary>
        ''' A States object is created with each instance, so the getter returns an object until the
        ''' setter replaces it; the setter also accepts Nothing.
        ''' </summary>
        Private pioStates As New MainFormStates
        ''' <summary>
        ''' The counters default to 0 and accept any Integer, negative values included.
        ''' </summary>
        Private pinAuNumber As Integer
        Private pinAuCount As Integer
        Private pinAuCorrectAnswerCount As Integer

        Public Property HtmlQuery() As String
            Get
                Return pisHtmlQuery
            End Get
            Set(ByVal Value As String)
                pisHtmlQuery = Value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return pisTitle
            End Get
            Set(ByVal Value As String)
                pisTitle = Value
            End Set
        End Property

        Public Property Forwarding() As String
            Get
                Return pisForwarding
            End Get
            Set(ByVal Value As String)
                pisForwarding = Value
            End Set
        End Property

        Public Property Reference() As String
            Get
                Return pisReference
            End Get
            Set(ByVal Value As String)
                pisReference = Value
            End Set
        End Property

        Public Property AUId() As String
            Get
                Return pisAuId
            End Get
            Set(ByVal Value As String)
                pisAuId = Value
            End Set
        End Property

        Public Property States() As MainFormStates
            Get
                Return pioStates
            End Get
            Set(ByVal Value As MainFormStates)
                pioStates = Value
            End Set
        End Property

        Public Property AuNumber() As Integer
            Get
                Return pinAuNumber
            End Get
            Set(ByVal Value As Integer)
                pinAuNumber = Value
            End Set
        End Property

        Public Property AuCount() As Integer
            Get
                Return pinAuCount
            End Get
            Set(ByVal Value As Integer)
                pinAuCount = Value
            End Set
        End Property

        Public Property AuCorrectAnswerCount() As Integer
            Get
                Return pinAuCorrectAnswerCount
            End Get
            Set(ByVal value As Integer)
                pinAuCorrectAnswerCount = value
            End Set
        End Property

    End Class
End Namespace
