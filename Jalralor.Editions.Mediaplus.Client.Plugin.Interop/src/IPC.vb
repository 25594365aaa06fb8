' Provides an object that derives from MarshalByRefObject, so callers in another application
' domain reach it by reference rather than by copy. Each method passes its arguments unchanged to
' the Manager given at construction, and the properties only store values.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Public Class IPC
    Inherits MarshalByRefObject

#Region "Variables"


    Private m_instance As Manager
#End Region


#Region "Constructeurs"

    ''' <summary>
    ''' The instance is stored without a Nothing check, so a missing Manager fails only when a
    ''' forwarding method is first called.
    ''' </summary>
    Public Sub New(instance As Manager)
        Me.m_instance = instance
    End Sub

#End Region

#Region "Propriétés"


    Public Property Results As String

    Public Property DiagnosticMask As Integer


    Public Property Trace As String


    Public Property SerializedTrace As String

    Public Property SerializedException As String

    Public Sub Quit(serializedArgs As String, exitMode As Integer)
        m_instance.SendQuit(serializedArgs, exitMode)
    End Sub

    Public Sub ExceptionThrown(value As String)
        m_instance.SendException(value)

    End Sub

    Public Sub DownloadError(url As String, errorCode As Integer)
        m_instance.SendDownloadError(url, errorCode)
    End Sub

    Public Sub AskServer(infos As String)
        m_instance.SendAskServer(infos)
    End Sub

#End Region

End Class
