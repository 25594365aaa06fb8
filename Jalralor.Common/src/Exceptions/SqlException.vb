' Exception that records the connection string, command text and parameter list of a failed
' database call as three strings beside the inherited error number. GetObjectData writes them
' after the base data and the protected constructor reads the same three keys back, so the key
' names in both must stay identical. SetInformations fills all three at once. These values are not
' in Data, so the inherited ToString report does not show them.
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace Exceptions

    <Serializable()> Public Class SqlException
        Inherits BaseException
        Implements ISerializable

#Region " Attributs privés "
        ''' <summary>
        ''' The three fields start as empty strings, so a reader gets "" rather than Nothing when
        ''' they were never set.
        ''' </summary>
        Private pisConnectionString As String = ""
        Private pisCommandText As String = ""
        Private pisParameterList As String = ""

#End Region

#Region " Propriétés "

        Public Property ConnectionString() As String
            Get
                Return pisConnectionString
            End Get
            Set(ByVal Value As String)
                pisConnectionString = Value
            End Set
        End Property

        Public Property CommandText() As String
            Get
                Return pisCommandText
            End Get
            Set(ByVal Value As String)
                pisCommandText = Value
            End Set
        End Property

        Public Property ParameterList() As String
            Get
                Return pisParameterList
            End Get
            Set(ByVal Value As String)
                pisParameterList = Value
            End Set
        End Property

#End Region

#Region " Constructeurs "

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

#End Region

#Region " ISerializable "

        ''' <summary>
        ''' A stream written without these three keys, such as one from a plain BaseException, makes
        ''' GetValue throw SerializationException here.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, _
            ByVal context As StreamingContext)

            MyBase.New(info, context)
            If info Is Nothing = False Then
                Me.pisConnectionString = CType(info.GetValue("pisConnectionString", GetType(System.String)), String)
                Me.pisCommandText = CType(info.GetValue("pisCommandText", GetType(System.String)), String)
                Me.pisParameterList = CType(info.GetValue("pisParameterList", GetType(System.String)), String)
            End If

        End Sub

        <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> _
        Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' The base call first stores the message, inner exception, Data and error number, then
            ' the three strings are added under their own keys.
            MyBase.GetObjectData(info, context)
            info.AddValue("pisConnectionString", Me.pisConnectionString)
            info.AddValue("pisCommandText", Me.pisCommandText)
            info.AddValue("pisParameterList", Me.pisParameterList)
        End Sub

#End Region

#Region " Méthodes publiques "

        ''' <summary>
        ''' Assigns through the properties; Nothing arguments are stored as Nothing, replacing the
        ''' empty defaults.
        ''' </summary>
        Public Overridable Sub SetInformations(ByVal connectionString As String, ByVal commandText As String, ByVal parameterList As String)
            Me.ConnectionString = connectionString
            Me.CommandText = commandText
            Me.ParameterList = parameterList
        End Sub

#End Region

    End Class

End Namespace
