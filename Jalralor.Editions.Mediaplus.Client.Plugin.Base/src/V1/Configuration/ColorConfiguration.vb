' Holds colours for the title bar, status bar, buttons and panels. Only PrimaryColor is settable
' and kept in a field, so it is the only colour carried through serialization. Every other colour
' is a fixed value that its getter rebuilds on each read.
Imports System
Imports System.ComponentModel
Imports System.Drawing


Namespace V1.Configuration

''' <summary>
''' Serialization copies fields only, so the read-only colours, which have no backing field, are
''' never stored and always come from their getters.
''' </summary>
<Serializable()> _
Public Class ColorConfiguration

#Region "Attributes"

    ''' <summary>
    ''' Primary colour used until a caller assigns another one; a deserialized instance holds the
    ''' stored value instead.
    ''' </summary>
    Private _primaryColor As Color = Color.FromArgb(89, 33, 62)

#End Region


#Region "Propriétés"


    Public Property PrimaryColor() As Color
        Get
            Return _primaryColor
        End Get
        Set(ByVal value As Color)
            _primaryColor = value
        End Set
    End Property


    Public ReadOnly Property TitleBar() As Color
        Get
            ' Built anew on every read, so changing PrimaryColor never alters this or any other
            ' fixed colour.
            Return Color.FromArgb(194, 192, 193)
        End Get
    End Property


    Public ReadOnly Property StatusBar() As Color
        Get
            ' Same RGB values as PanelLessActive, so the status bar and less-active panels match.
            Return Color.FromArgb(236, 236, 236)
        End Get
    End Property


    Public ReadOnly Property ButtonLessActive() As Color
        Get
            Return Color.FromArgb(111, 105, 109)
        End Get
    End Property


    Public ReadOnly Property PanelActive() As Color
        Get
            Return Color.White
        End Get
    End Property


    Public ReadOnly Property PanelLessActive() As Color
        Get
            Return Color.FromArgb(236, 236, 236)
        End Get
    End Property


    Public ReadOnly Property PanelResponse() As Color
        Get
            Return Color.FromArgb(241, 241, 241)
        End Get
    End Property


    Public ReadOnly Property PanelIconResponse() As Color
        Get
            Return Color.FromArgb(209, 210, 205)
        End Get
    End Property

#End Region


#Region "Methodes"


#End Region

End Class

End Namespace
