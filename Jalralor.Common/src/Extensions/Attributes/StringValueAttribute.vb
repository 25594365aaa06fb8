' Attribute for fields that stores one string given to its constructor and exposes it read-only
' through Value, which also implements IAttribute(Of String) so code written against that
' interface can read it.
Namespace Extensions.Attributes

#Region " Classe "
    <AttributeUsage(AttributeTargets.Field)> _
    Public Class StringValueAttribute
        Inherits Attribute
        Implements IAttribute(Of String)

#Region " Propriétés "
        Private _value As String

        ReadOnly Property Value() As String Implements IAttribute(Of String).Value
            Get
                Return _value
            End Get
        End Property

#End Region

#Region " Constructeur "
        Public Sub New(ByVal value As String)
            _value = value
        End Sub

#End Region

    End Class
#End Region

End Namespace
