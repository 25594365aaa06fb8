Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Client = Jalralor.Editions.Mediaplus.Client
Imports Common = Jalralor.Editions.Common
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Namespace My.Component
    ''' <summary>
    ''' Gestion des tâches principales de l'évènement InitComplete
    ''' </summary>
    ''' <remarks>Aucune</remarks>
    Friend NotInheritable Class InitComplete

#Region "Enumeration et Variables"

        ''' <summary>
        ''' Enumeration des erreurs du module
        ''' </summary>
        ''' <remarks>Aucune</remarks>
        Friend Enum enuExceptionNumber
            InitComplete_FinalTasks_Error = 2214918
        End Enum
        ''' <summary>
        ''' This flag is shared across all calls, so testSave reflects the last CommonTasks run for
        ''' any presentation.
        ''' </summary>
        Private Shared pibTestsave As Boolean
        ''' <summary>
        ''' A single Tag instance is shared by CommonTasks and TagShapes.
        ''' </summary>
        Private Shared oTag As New Tools.Tag
#End Region

#Region "Accesseurs"
        Friend Shared Property testSave() As Boolean
            Set(ByVal value As Boolean)
                pibTestsave = value
            End Set
            Get
                Return (pibTestsave)
            End Get
        End Property
#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Exécution des tâches de l'évènement de chargement en 2 étapes
        ''' </summary>
        ''' <param name="oPresentation">Présentation PowerPoint courante</param>
        ''' <remarks>Aucune</remarks>
        Friend Shared Function CommonTasks(ByRef oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Integer
            ' The flag is set before tagging, so it stays True even if TagPresentationSlides
            ' throws.
            testSave = True
            Return oTag.TagPresentationSlides(oPresentation)
        End Function

        ''' <summary>
        ''' marque les ID sur les objets (shape)
        ''' </summary>
       ''' <remarks>Aucune</remarks>
        Friend Shared Sub TagShapes(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iNumSlide As Integer, ByVal bGroup As Boolean)
            oTag.TagShape(oPresentation, iNumSlide, bGroup)
        End Sub
        ''' <summary>
        ''' Exécution des tâches de finalisation de l'évènement de chargement en 2 étapes
        ''' </summary>
        ''' <param name="Paths">Accès aux chemin données au composant</param>
        ''' <returns>Etat du plugin</returns>
        ''' <remarks>Aucune</remarks>
        Friend Shared Function FinalTasks(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths) As jalralor.editions.mediaplus.client.plugin.base.AssignedUnit.ReadyState
            Dim oRegKey As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace("InitComplete", "FinalTasks")
            Try
				' The exercise folder is cleaned first; if that throws, the template folder is not
				' cleaned. FullTemplatePath reads the registry again here.
				ApplicationManager.deleteJALRALORTempFile(Paths.FullPersonalPath(resources))
				ApplicationManager.deleteJALRALORTempFile(Paths.FullTemplatePath(resources))
				TraceHelp.FinTrace("InitComplete", "FinalTasks", "Ok")
                ' Reaching this line means both deletions returned without error.
                Return New jalralor.editions.mediaplus.client.plugin.base.AssignedUnit.ReadyState(jalralor.editions.mediaplus.client.plugin.base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Already-wrapped exceptions keep their own error number; others are wrapped with
                ' InitComplete_FinalTasks_Error. The trace is closed on every exit.
                TraceHelp.FinTrace("InitComplete", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim exceptionAssignedUnit As Common.Exceptions.WindowsApplicationException
                exceptionAssignedUnit = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'initcomplete de la question", ex)
                exceptionAssignedUnit.ErrorNumber = enuExceptionNumber.InitComplete_FinalTasks_Error
                Trace.TraceError("Error : " & exceptionAssignedUnit.ToString)
                TraceHelp.FinTrace("InitComplete", "FinalTasks")
                Throw exceptionAssignedUnit
            End Try

        End Function
        ''' <summary>
        ''' Force l'activation de la diapo donnée en sélectionnant également le volet Normal de la fenetre de document
        ''' </summary>
        ''' <param name="iView">Vue à afficher</param>
        ''' <param name="iNumActiveSlide">index de la diapo à activer</param>
        ''' <param name="bZoom">Active ou non le ZoomToFit sur la diapo</param>
        ''' <remarks>Aucune</remarks>
        Friend Shared Sub ActiveSlide(ByVal iView As Microsoft.Office.Interop.PowerPoint.PpViewType, ByVal iNumActiveSlide As Integer, Optional ByVal bZoom As Boolean = False)
            Dim oFen As Microsoft.Office.Interop.PowerPoint.DocumentWindow

            TraceHelp.DebutTrace("Initcomplete", "ActiveSlide")
            ' This acts on PowerPoint's active window, not on a presentation passed in.
            oFen = ApplicationManager.Application.ActiveWindow
            With oFen
                ' The view type is set first so that GotoSlide runs in the requested view.
                ' iNumActiveSlide is a 1-based slide index.
                .ViewType = iView
                .View.GotoSlide(iNumActiveSlide)
                ' When bZoom is False, the current zoom setting is left as it is rather than
                ' cleared.
                If bZoom Then .View.ZoomToFit = Microsoft.Office.Core.MsoTriState.msoCTrue
            End With
            oFen = Nothing
            TraceHelp.FinTrace("Initcomplete", "ActiveSlide")
        End Sub

#End Region

    End Class

End Namespace
