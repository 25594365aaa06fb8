Namespace Enums

    ''' <summary>
    ''' Visibilité d'un Article
    ''' </summary>
    Public Enum enuArticleState

        ' Visible dans Gescom
        GescomVisible = 1

        ' Visible sur le site
        WebVisible = 2

        ' Agrément FIAFEC
        FiafecAgreement = 4

        ' Formation éligible SA
        SAValueEligibleCourse = 8

        ' Formation tuteur
        TutoredCenter = 16

    End Enum

    ''' <summary>
    ''' Code retour
    ''' </summary>
    Public Enum enuReturnState

        ' Procédure réussie
        Ok = 1

    End Enum

    ''' <summary>
    ''' Visibilité d'un Rubrique
    ''' </summary>
    Public Enum enuRubriqueState

        ' Visible cote Formation
        Formation = 1

        ' Visible cote Filiere
        Filiere = 2

    End Enum

End Namespace
