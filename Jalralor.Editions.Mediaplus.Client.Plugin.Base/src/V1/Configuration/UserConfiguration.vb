' Serializable user settings: a UserConfiguration owns one MainForm settings object, which stores
' a window location as a Point.
Imports System
Imports System.Drawing

Namespace V1.Configuration

<Serializable()> _
Public Class UserConfiguration

#Region "Attributes"

#End Region

#Region "Proprietes"

    Public Property MainForm() As MainForm
        Get
            Return _mainForm
        End Get
        Set(ByVal value As MainForm)
            _mainForm = value
        End Set
    End Property
    ''' <summary>
    ''' Created with the instance, so MainForm is not Nothing unless a caller assigns Nothing.
    ''' MainForm is also marked serializable, so it is saved along with its owner.
    ''' </summary>
    Private _mainForm As New MainForm

#End Region

#Region "Methodes"

#End Region

End Class


<Serializable()> _
Public Class MainForm

#Region "Propriétés"

    ''' <summary>
    ''' Point is a structure, so this is (0, 0) until it is set.
    ''' </summary>
    Private _location As Point

    Public Property Location() As Point
        Get
            Return _location
        End Get
        Set(ByVal value As Point)
            _location = value
        End Set
    End Property

#End Region

End Class

End Namespace
