Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base


''' <summary>
''' Exercise unit: it forces the inbox reading pane to Right, scores whether the learner moved it to
''' Bottom, then restores the saved user view.
''' </summary>
Friend Class AU7x5102
    Inherits AssignedUnitModel

#Region " Déclaration API de la classe "
    Private pioUserParameters As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.UserParameters
    Private pioJalralorManager As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.JalralorFolderManager
    Private pioCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.Common

#End Region '==> Fin de la déclaration de L'API de la classe

#Region " Déclaration des propriétés JalralorQuest "

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get

    End Property

    Protected Property Paths() As Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            ' The base pioPaths is exposed as the component's Paths type. Assigning an object of
            ' another type makes this getter throw.
            Return CType(pioPaths, Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region '==> Fin de la déclaration de L'API de la classe

#Region " Phase de Pré-Initialisation de l'unité d'apprentissage "

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Trace                                 -------->   Début
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' Test si une application MS Office et plus particulièrement MS Office Outlook 2010 est bien installé
            ' et si une vieille version est déjà en cours d'éxecution (version inférieure situé sur le même serveur)
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Each check returns its non-OK ReadyState at once, so later steps, including the
            ' parameter save, never run on a failed check.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            ' Test si une boite de dialogue MS Office est déjà affichée sur l'écran
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            ' Affichage d'une boite de dialogue MS Office 2010 pour une recherche rapide sur le poste client
            ' si celle ci est installée, lancement de la boite de dialogue de recherche sinon affichage
            ' d'un MsgBox avec un lmessage d'erreur
            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters, Me.Resources)

            ' Vérification de la ligne de commande pour la demande
            ' d'arrêt de la procédure et lancement du scénario multimedia
            oReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            ' Sauvegarde des Paramètres de l'utilisateur.
            My.Component.PreInit.SaveParamUser(Me.pioUserParameters, Me.Resources)
            '=======================================================================================================================================================


            Me.pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Me.Resources)
            '=======================================================================================================================================================
            ' Traitement du dictionnaire de remplacement
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged to
            ' keep their own ErrorNumber. Only other exceptions are wrapped with this phase's
            ' number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Déclaration de l'erreur
            Dim oWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' The phase-specific number tells which phase failed when the traced error is read.
            oWinAppException.ErrorNumber = enuExceptionNumber.AU7x5102_PreInit_Error
            Trace.TraceError("Error : " & oWinAppException.ToString)

            ' Fin de trace avant le lancement d'une exception -------->   fin
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            ' Retour provoquant la fin brutale de la procedure et du programme
            Throw oWinAppException
        End Try

        ' Fin de trace avant le lancement d'une exception -------->   fin
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit is reached only after every check has returned OK and the inbox is
        ' displayed.
        Return MyBase.PreInit()
    End Function
#End Region '==> Fin de la Phase de pré-initialisation de L'unité d'apprentissage

#Region " Phase d'Initialisation de l'unité d'apprentissage "

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMapiFolderRacine As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        ' Trace                                 -------->   Début
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            'Prepare Parameters
            Dim pioFoldersInfos As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' SourceFolder and DestinationFolder come from Paths, and FullPersonalPath depends on
            ' the current Resources.
            pioFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            pioFoldersInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' The inbox is shown in the explorer before the replacement dictionary is processed,
            ' because that processing depends on the displayed window.
            Me.pioCommon.displayFolder(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            '---------------------------------------------------------------------------
            ' Traitement du Dictionnaire de remplacement qui dépend de la fenetre du paramètre
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' FinTrace is called in each exit path rather than in Finally, so every new exit path
            ' needs its own call.
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            ' Déclaration de l'erreur
            Dim oWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWinAppException.ErrorNumber = enuExceptionNumber.AU7x5102_Init_Error
            Trace.TraceError("Error : " & oWinAppException.ToString)
            ' Fin de trace avant le lancement d'une exception -------->   fin
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw oWinAppException
        Finally
            ' Libération mémoire des objets
        End Try

        ' Fin de trace avant le lancement d'une exception -------->   fin
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' The base Init runs only when no exception was raised above.
        Return MyBase.Init()
    End Function

#End Region '==> Fin de la Phase d'initialisation de L'unité d'apprentissage

#Region " Phase Init Complète de L'unité d'apprentissage "

    ''' <summary>
    ''' This phase runs after Init. It saves the learner's reading pane state and sets the pane to
    ''' Right.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommandBarControls As Microsoft.Office.Core.CommandBarControls = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            ' Saves the learner's reading pane state before it is forced to Right.
            ' restoreReadingPane compares against this saved value and reapplies it, so it must be
            ' read before the pane is changed.
            pioUserParameters.readingPane = Me.pioCommon.readingPane

            ' The pane is always left at Right, which is not the Bottom position that Test
            ' rewards, so the learner has to move it. If it is already at Right, nothing is
            ' clicked.
            If pioUserParameters.readingPane <> Tools.Common.enuStateReadingPane.Right Then
                oCommandBarControls = CType(CType(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer, Microsoft.Office.Interop.Outlook._Explorer).CommandBars, Microsoft.Office.Core._CommandBars).FindControl(, 31134), Microsoft.Office.Core.CommandBarPopup).Controls
                ' An empty popup is skipped, so the pane is left as it was rather than throwing on
                ' the index.
                If Not oCommandBarControls Is Nothing AndAlso oCommandBarControls.Count > 0 Then
                    ' The enum value is used directly as the item index in the popup's Controls
                    ' collection. This only works while each enuStateReadingPane value matches the
                    ' position of its entry in that popup.
                    Me.pioCommon.executeControl(oCommandBarControls(Tools.Common.enuStateReadingPane.Right))
                End If
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            ' Déclaration de l'erreur
            Dim oWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWinAppException.ErrorNumber = enuExceptionNumber.AU7x5102_InitComplete_Error
            Trace.TraceError("Error : " & oWinAppException.ToString)

            ' Fin de trace avant le lancement d'une exception -------->   fin
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            ' Retour provoquant la fin brutale de la procedure et du programme
            Throw oWinAppException
        Finally
            ' This drops the reference to the COM collection on both the success and failure
            ' paths.
            oCommandBarControls = Nothing
        End Try

        ' Fin de trace avant le lancement d'une exception -------->   fin
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region '==> Fin de la phase d'Init Complète de L'unité d'apprentissage

#Region "Phase de Pré-Test"

    ''' <summary>
    ''' These pre-test checks make sure an explorer exists and that the active one shows the inbox
    ''' before Test reads the pane state.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMAPIFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim olMessage As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        ' Trace                                 -------->           Début
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If
            ' hasExplorer runs before the cast of ActiveExplorer below, so that call is only
            ' reached when the check returns OK.
            oReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            ' The application is activated before the check, because hasCorrectExplorer inspects
            ' ActiveExplorer and expects it to show the inbox.
            My.Component.ApplicationManager.Activate(False)

            oReadyState = My.Component.PreTest.hasCorrectExplorer(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer, Microsoft.Office.Interop.Outlook.Explorer), Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            ' Déclaration de l'erreur
            Dim oWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oWinAppException.ErrorNumber = enuExceptionNumber.AU7x5102_PreTest_Error
            Trace.TraceError("Error : " & oWinAppException.ToString)

            ' Fin de trace avant le lancement d'une exception -------->           fin
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            ' Retour provoquant la fin brutale de la procedure et du programme
            Throw oWinAppException

        End Try

        ' Fin de trace avant le lancement d'une exception -------->           fin
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region '==> Fin de la Phase de pré-Test

#Region "Phase de test"
    ''' <param name="result"> Objet de retour du résultat (qui contient une note et un
    ''' message explicatif).
    ''' </param>
    ''' <returns>Code ReadyState</returns>
    Public Overrides Function Test(ByRef result As Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTableView As Microsoft.Office.Interop.Outlook.TableView = Nothing
        ' Trace                                 -------->   Début
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' A new Result is assigned before the Try, so the caller gets a fresh object on every
        ' path, including the early returns.
        result = New Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            '1 - Recherche l'action utilisateur scénario.
            '2 - Vérifier que Acticité utilisateur <> Restriction Utilisateur = Résultats.
            If Me.pioCommon.readingPane = Tools.Common.enuStateReadingPane.Inactive Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            ElseIf Me.pioCommon.readingPane <> Tools.Common.enuStateReadingPane.Bottom Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            '100 de "bien joué"
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            ' Déclaration de l'erreur
            Dim oWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oWinAppException.ErrorNumber = enuExceptionNumber.AU7x5102_Test_Error
            Trace.TraceError("Error : " & oWinAppException.ToString)

            ' Fin de trace avant le lancement d'une exception -------->   fin
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            ' Retour provoquant la fin brutale de la procedure et du programme
            Throw oWinAppException
        End Try

        ' Fin de trace avant le lancement d'une exception -------->   fin
        TraceHelp.FinTrace(Me.GetType().ToString, "Test")

        ' This is reached only after a Bottom result has been scored 100. Every other outcome
        ' returns earlier.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

#End Region '==> Fin de la Phase de test

#Region "Phase de Post-test"
    ''' <summary>
    ''' Permet de sauvegarder les paramètres utilisateur
    ''' </summary>
    ''' <returns>Code ReadyState</returns>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oMAPIFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        ' Trace                                 -------->   Début
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            ' If the common tasks do not return OK, the user's settings and reading pane are not
            ' restored.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            ' The user's saved parameters are put back before the reading pane. The pane is
            ' restored separately, from the value saved in InitComplete.
            My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Me.Resources)

            ' restoreReadingPane reads ActiveExplorer, so it only runs when at least one explorer
            ' is open. With none, the pane is left untouched.
            If CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).Explorers.Count > 0 Then
                restoreReadingPane()
            End If

            ' The final tasks run after both restorations.
            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            ' Déclaration de l'erreur
            Dim oWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oWinAppException.ErrorNumber = enuExceptionNumber.AU7x5102_TestComplete_Error
            Trace.TraceError("Error : " & oWinAppException.ToString)

            ' Fin de trace avant le lancement d'une exception -------->   fin
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            ' Retour provoquant la fin brutale de la procedure et du programme
            Throw oWinAppException
        End Try

        ' Fin de trace avant le lancement d'une exception -------->   fin
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region '==> Fin Phase Post-test

    ''' <summary>
    ''' This method restores the reading pane saved in InitComplete on the inbox explorer and
    ''' reverts the displayed folder if it opened a new one.
    ''' </summary>
    Public Sub restoreReadingPane()
        Dim lb_CreateExplorer As Boolean = False
        Dim lo_Explorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Dim lo_ExplorerView As Microsoft.Office.Interop.Outlook.TableView = Nothing
        Dim lo_CommandBarControls As Microsoft.Office.Core.CommandBarControls = Nothing

        '---------------------------------------------------------------------------------
        ' Trace                                 -------->   Début
        TraceHelp.DebutTrace(Me.GetType().ToString, "restoreReadingPane")

        Try

            '1. Vérifier si l'Explorer affiche comme activité en cours "Mail courrier entrant"
            If pioCommon.getCurrentDefaultFolderType(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer.CurrentFolder, Microsoft.Office.Interop.Outlook.MAPIFolder)) <> Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox Then

                '   a) Sinon, Ouvrir "Mail courrier entrant". 
                lo_Explorer = CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).Explorers.Add(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox), Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal), Microsoft.Office.Interop.Outlook.Explorer)
                ' This marks that a new explorer was opened here, so the view is restored only in
                ' that case.
                lb_CreateExplorer = True

            Else '   c) activer l'Explorer s'il affiche déjà comme activité en cours "Mail courrier entrant".
                lo_Explorer = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer()
            End If

            '2. Affichage du reading Pane (Option) Facultatif.
            If (pioCommon.readingPane <> pioUserParameters.readingPane) Then

                lo_CommandBarControls = CType(CType(CType(lo_Explorer, Microsoft.Office.Interop.Outlook._Explorer).CommandBars, Microsoft.Office.Core._CommandBars).FindControl(, 31134), Microsoft.Office.Core.CommandBarPopup).Controls
                If Not lo_CommandBarControls Is Nothing AndAlso lo_CommandBarControls.Count > 0 Then

                    ' This uses the same enum-as-index rule as InitComplete, now with the value
                    ' saved before the exercise.
                    pioCommon.executeControl(lo_CommandBarControls(pioUserParameters.readingPane))
                End If

            End If

            ' restoreDefaultFolder runs only when this method opened its own inbox explorer. An
            ' explorer that was already showing the inbox is left as it is.
            If (lb_CreateExplorer) Then

                ' Restauration de l'Affichage à L'écran 
                pioCommon.restoreDefaultFolder(Me.pioUserParameters)

            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "restoreReadingPane")
            Throw

        Catch ex As Exception
            ' Déclaration de l'erreur
            Dim oWinAppException As New WindowsApplicationException("Une erreur est survenue durant la procédure restoreReadingPane de la classe : " & Me.GetType().ToString(), ex)
            oWinAppException.ErrorNumber = enuExceptionNumber.AU7x5102_restoreReadingPane_Error
            Trace.TraceError("Error : " & oWinAppException.ToString)

            ' Fin de trace avant le lancement d'une exception -------->   fin
            TraceHelp.FinTrace(Me.GetType().ToString, "restoreReadingPane")

            ' Retour provoquant la fin brutale de la procedure et du programme
            Throw oWinAppException

        Finally
            ' Libération mémoire des objets

            lo_Explorer = Nothing
            lo_ExplorerView = Nothing
            lo_CommandBarControls = Nothing

        End Try


        ' Fin de trace avant le lancement d'une exception -------->   fin
        TraceHelp.FinTrace(Me.GetType().ToString, "restoreReadingPane")

    End Sub

#Region "Enumeration des erreurs"
    ''' <summary>
    ''' Each phase and restoreReadingPane has its own number, so a wrapped exception identifies its
    ''' source. The values must stay distinct.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        AU7x5102_PreInit_Error = 2224144
        AU7x5102_Init_Error = 2224145
        AU7x5102_InitComplete_Error = 2224146
        AU7x5102_PreTest_Error = 2224147
        AU7x5102_Test_Error = 2224149
        AU7x5102_TestComplete_Error = 2224150
        AU7x5102_restoreReadingPane_Error = 2224151
    End Enum
#End Region

End Class
