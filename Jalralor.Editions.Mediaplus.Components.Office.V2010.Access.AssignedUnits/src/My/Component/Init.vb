Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Namespace My.Component
    ' NE PAS MODIFIER LES PROPRIETES DE CETTE CLASSE, CELLES-CI SONT GERES PAR LE FRAMEWORK MEDIAPLUS
    Friend NotInheritable Class Init

#Region "Enumérations"
        ''' <summary>
        ''' Error numbers for this class; each value is unique so a logged error points to its source.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            Init_FinalTasks_Error = &H22498E
        End Enum
#End Region

        ''' <summary>
        ''' Tâches communes de fin d'initialisation d'une AU, une fois les fichiers d'exercice copiés :
        ''' l'application reprend le premier plan si elle est ouverte.
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
            TraceHelp.DebutTrace("Init", "FinalTasks")
            Try
                If ApplicationManager.Application IsNot Nothing Then ApplicationManager.Activate()
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Init", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant l'appel Init.FinalTasks pour la finalisation de l'init d'une AU", ex)
                appEx.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
                Trace.TraceError("Error : " & appEx.ToString())
                TraceHelp.FinTrace("Init", "FinalTasks")
                Throw appEx
            End Try
            TraceHelp.FinTrace("Init", "FinalTasks")
        End Sub

    End Class
End Namespace
