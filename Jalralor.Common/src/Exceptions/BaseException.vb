' Defines a serializable exception base that carries an integer error number alongside the
' standard message and inner exception. The number lives in a protected field so derived classes
' can reach it; GetObjectData writes it into the serialization stream, and the protected
' deserialization constructor reads it back under the same key. ToString builds a multi-line
' report of the full type name, message, number, every Data entry and a summary of the inner
' exception.
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace Exceptions

    <Serializable()> Public Class BaseException
        Inherits Exception
        Implements ISerializable

#Region " Attributs privés "
        Protected pinErrorNumber As Integer

#End Region

#Region " Propriétés "

        Public Overridable Property ErrorNumber() As Integer
            Get
                Return Me.pinErrorNumber
            End Get
            Set(ByVal Value As Integer)
                Me.pinErrorNumber = Value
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

#Region " ToString "
        ''' <summary>
        ''' Placeholders: {0} newline, {1} message, {2} error number, {3} Data block, {4}
        ''' inner-exception block, {5} full type name, which is printed first despite its index.
        ''' </summary>
        Private Const toStringFormat As String = "Exception Type : {5}{0}Message : {1}{0}Numéro JALRALOR : {2}{0}Data :{0}{3}{0}Inner Exception :{0}{4}"

        ''' <summary>
        ''' Declared Overloads rather than Overrides, so this report is produced only when the call
        ''' is made through a BaseException-typed reference; through an Exception reference the base
        ''' ToString runs.
        ''' </summary>
        Public Overloads Function ToString() As String
            Dim returnValue As String
            Dim pibldData As New System.Text.StringBuilder
            Dim pibldInnerExceptionData As New System.Text.StringBuilder
            Dim _key As String

            ' Each entry becomes two tabs, the key, " : ", the value and a newline;
            ' Convert.ToString turns a Nothing value into an empty string.
            For Each _key In Me.Data.Keys
                pibldData.AppendFormat("{1}{1}{2} : {3}{0}", _
                    Environment.NewLine, _
                    vbTab, _
                    _key, _
                    Convert.ToString(Me.Data(_key)))
            Next

            ' With no inner exception this block stays empty, so the "Inner Exception :" heading
            ' is followed by nothing.
            If Not Me.InnerException Is Nothing Then
                pibldInnerExceptionData.AppendFormat("{1}{1}Type : {2}{0}{1}{1}Message : {3}{0}{1}{1}StackTrace : {4}{0}", _
                    Environment.NewLine, _
                    vbTab, _
                    Me.InnerException.GetType().ToString(), _
                    Me.InnerException.Message, _
                    Me.InnerException.StackTrace)
            End If

            returnValue = String.Format(toStringFormat, _
                Environment.NewLine, _
                Me.Message, _
                Me.ErrorNumber.ToString, _
                pibldData.ToString, _
                pibldInnerExceptionData.ToString, _
                Me.GetType().FullName)

            Return returnValue
        End Function

#End Region

#Region " ISerializable "

        ''' <summary>
        ''' Reads the number under the same "pinErrorNumber" key that GetObjectData writes; if the
        ''' stream lacks that key, GetValue throws SerializationException.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, _
            ByVal context As StreamingContext)

            MyBase.New(info, context)
            If info Is Nothing = False Then
                Me.pinErrorNumber = CType(info.GetValue("pinErrorNumber", GetType(System.Int32)), Integer)
            End If

        End Sub

        <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> _
        Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' The base data goes in first so the message, inner exception and Data travel with the
            ' error number.
            MyBase.GetObjectData(info, context)
            info.AddValue("pinErrorNumber", Me.pinErrorNumber)
        End Sub

#End Region

    End Class

End Namespace
