Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Namespace My.Component
    Friend NotInheritable Class Init

#Region "Déclaration d'énumération"
        ''' <summary>
        ''' Enumération des code d'erreurs
        ''' </summary>
        Friend Enum enuExceptionNumber
            '''<summary>
            ''' Une erreur est survenue durant la création d'un objet capture
            ''' </summary>
            Init_FinalTasks_Error = 2224457
        End Enum
#End Region
#Region "Déclaration de variables membres"

        Private Shared piodialogBox As New DialogBox

#End Region

#Region "Méthodes publiques"

        ''' <summary>
        ''' Effectue les initialisations pour le traitement d'une question. Elle coordonne les différentes méthodes 
        ''' d'initialisation (général, filtre, etc.).
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
            TraceHelp.FinTrace("Init", "FinalTasks")
            Try
            Catch mle As WindowsApplicationException
                TraceHelp.FinTrace("Init", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim mle As New WindowsApplicationException("Une erreur est survenue durant l'appel Init.FinalTasks pour la finalisation de l'init de chaque question", ex)
                Trace.TraceError("Error : " & mle.ToString())
                TraceHelp.FinTrace("Init", "FinalTasks")
                mle.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
                Throw mle
            End Try
            TraceHelp.FinTrace("Init", "FinalTasks")
        End Sub

#End Region

    End Class

End Namespace
