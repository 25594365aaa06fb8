' Extends the inherited Paths type with one overridable read-write text property, SourceFilePath,
' whose value lives in a private field.
Namespace V1.Component

Public Class Paths
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.Paths



    Private pisSourceFilePath As String = ""

    Public Overridable Property SourceFilePath() As String
        Get
            Return pisSourceFilePath
        End Get
        Set(ByVal Value As String)
            pisSourceFilePath = Value
        End Set
    End Property


End Class

End Namespace
