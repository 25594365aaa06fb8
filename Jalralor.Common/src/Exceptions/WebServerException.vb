' Adds no members of its own: each of its three constructors passes straight to BaseException, so
' it differs only in type, which lets callers catch it separately.
Namespace Exceptions

    <Serializable()> Public Class WebServerException
        Inherits BaseException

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


    End Class

End Namespace
