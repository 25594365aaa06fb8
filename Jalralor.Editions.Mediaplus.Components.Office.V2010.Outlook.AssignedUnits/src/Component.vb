''' <summary>
''' Base class for these units. Type decides whether showing and hiding act on the application
''' window or on the HTML container.
''' </summary>
Friend MustInherit Class AssignedUnitModel
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' L'identifiant unique de la classe
    ''' </summary>
    Public MustOverride Overrides ReadOnly Property Guid() As System.Guid

    ''' <summary>
    ''' The component's paths (source files, the learner's folder, templates).
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Gestion Affichage "
    Public Overrides Sub ShowApplication()
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.ShowApplication()
            Return
        End If
        'Affichage de la classe Html
        My.Component.ApplicationManager.ShowHtmlContainer()
    End Sub

    Public Overrides Sub HideApplication()
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.HideApplication()
            Return
        End If
        'Affichage de la classe Html
        My.Component.ApplicationManager.HideHtmlContainer()
    End Sub

    Public Enum enuAuType
        Interactive = 1
        Html = 2
    End Enum

    ''' <summary>
    ''' The two scores a unit gives: nothing or all.
    ''' </summary>
    Public Enum enuScore
        NoScore = 0
        FullScore = 100
    End Enum

    ''' <summary>
    ''' Interactive unless a unit overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property
#End Region

End Class
