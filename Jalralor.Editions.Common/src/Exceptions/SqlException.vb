Imports System.Runtime.Serialization

Namespace Exceptions
    ''' <summary>
    ''' Exception specifique pour la couche SQL
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class SqlException
        Inherits BaseException

#Region "Declaration"

        ''' <summary>
        ''' Context of the failing command, kept as plain strings so it travels with the exception
        ''' when serialized.
        ''' </summary>
        Private pisConnectionString As String = ""
        Private pisCommandText As String = ""
        Private pisParameterList As String = ""

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New()

        End Sub

        Public Sub New(message As String)
            MyBase.New(message)

        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)

        End Sub

        ' Constructeur adapte pour la surcharge de GetObjectData (voir methode ci dessous)
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
            If Not info Is Nothing Then
                ' Key names must match those written in GetObjectData. Renaming either side breaks
                ' reading exceptions serialized before the change.
                pisConnectionString = CType(info.GetValue("pisConnectionString", Type.GetType("System.String")), String)
                pisCommandText = CType(info.GetValue("pisCommandText", Type.GetType("System.String")), String)
                pisParameterList = CType(info.GetValue("pisParameterList", Type.GetType("System.String")), String)
            End If
        End Sub

#End Region

#Region "Methodes partagees"

        ''' <summary>
        ''' Exrait les informations (chaînes de connexion, valeurs des paramètres et nom du stored procedure incriminés) dans la commande passée en paramètre
        ''' </summary>
        ''' <param name="connectionString"></param>
        ''' <param name="commandText"></param>
        ''' <param name="parameterList"></param>
        ''' <remarks></remarks>
        Public Overridable Sub SetInformations(connectionString As String, commandText As String, parameterList As String)
            ' Overridable so derived exceptions can record more context. This version stores the
            ' three strings exactly as given.
            Me.ConnectionString = connectionString
            Me.CommandText = commandText
            Me.ParameterList = parameterList
        End Sub

#End Region

#Region "Serialization"

        ' Surcharge de la methode pour insertion des champs supplementaires
        <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
        Public Overloads Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
            ' Base data is written first, then these three fields under the names the
            ' serialization constructor reads back.
            info.AddValue("pisConnectionString", pisConnectionString)
            info.AddValue("pisCommandText", pisCommandText)
            info.AddValue("pisParameterList", pisParameterList)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Chaine de connexion a la base
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConnectionString As String
            Get
                Return pisConnectionString
            End Get
            Set(value As String)
                pisConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Nom du stored procedure
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CommandText As String
            Get
                Return pisCommandText
            End Get
            Set(value As String)
                pisCommandText = value
            End Set
        End Property

        ''' <summary>
        ''' Valeur des parametres passes (chaine concatene)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ParameterList As String
            Get
                Return pisParameterList
            End Get
            Set(value As String)
                pisParameterList = value
            End Set
        End Property

#End Region

    End Class
End Namespace
