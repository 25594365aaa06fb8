Option Explicit On
Option Strict On

Imports Jalralor.Editions.Common.Exceptions
Imports System.Environment
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

''' <summary>
''' This is the assigned unit for the Outlook search exercise. Its phase overrides prepare
''' Outlook, score the learner's search and restore the user's settings.
''' </summary>
Friend Class AU7x5201
    Inherits AssignedUnitModel


#Region "Constantes"
    ''' <summary>
    ''' These are the error numbers, one per lifecycle phase, that the phase catch blocks assign
    ''' to the wrapping WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5201_PreInit_Error = 2224276
        AU7x5201_Init_Error = 2224277
        AU7x5201_InitComplete_Error = 2224278
        AU7x5201_PreTest_Error = 2224279
        AU7x5201_Test_Error = 2224280
        AU7x5201_TestComplete_Error = 2224281
    End Enum
#End Region

#Region "Propriétés"

    ''' <summary>
    ''' This single instance is filled by QuickSearchDialogBox and SaveParamUser in PreInit and
    ''' later passed to RestoreParamUser in TestComplete. It must survive between those phases.
    ''' </summary>
    Private pioUserParameters As UserParameters = New UserParameters()
    Private pioJalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private pioCommon As Tools.Common = New Tools.Common()
    Private pioDialogBox As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.DialogBox = New Tools.DialogBox()

#End Region

#Region "Méthodes"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' This property hides the base Paths with a typed view of the same field. DirectCast
    ''' throws if pioPaths holds another type, and callers going through a base-class reference
    ''' still get the base property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'On verifie que l'on a pas envoyé d'evennement
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        ' Any non-Valid state below is returned as is. That skips the closing trace and
        ' MyBase.PreInit, and for the last check it also skips SaveParamUser.
        Try

            'Teste si les applications sont démarrées
            Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'vérifie si aucune dialogbox n'st présente
            rs = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'Gestion des dialogbox de recherche
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            'Tâches communes
            rs = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'Sauvegarde des paramètres utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            'Ouvre l'explorer que l'on attend
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Me.Resources)

            'Tâches finale
            My.Component.PreInit.FinalTasks(Me.Resources)


        Catch ex As WindowsApplicationException
            'Gestion de l'erreur
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' WindowsApplicationException is rethrown unchanged so that an error number set
            ' deeper down is kept. This catch must stay ahead of the generic Exception catch,
            ' or the error would be wrapped again under this phase's number.
            Throw

        Catch ex As Exception

            'Gestion de l'erreur
            Dim err As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString), ex)
            ' Each phase stamps its own enum value, so the logged error shows which phase of
            ' this unit failed.
            err.ErrorNumber = AU7x5201.enuExceptionNumber.AU7x5201_PreInit_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw err

        End Try

        'On verifie que l'on a pas envoyé d'evennement
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The folder is declared outside the Try so that Finally can clear it on every path.
        ' Clearing it only drops this reference.
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            'Copie du fichier avec suppression de l'objet ou du nom du tuteur pour l'assigned unit
            Dim foldInfos As New Client.Plugin.Base.Component.FolderInfos()
            foldInfos.SourceFolder = Paths.SourceFilePath
            foldInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)
            ' Both file names come through a cast to V1.ResourceManager, which throws if
            ' Resources is another type. That error then surfaces as Init_Error.
            Dim fileInfos As New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(foldInfos)

            'Création du répértoire JALRALOR s'il n'existe pas
            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            ' The folder is fetched only after createJalralorFolder, so the lookup finds the
            ' folder even on a first run.
            jalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)

            'Création des éléments dans l'exerciseur
            pioJalralorManager.createJalralorItems(jalralorFolder, Me.Resources, Me.Paths)

            'Affiche le dossier JALRALOR
            pioCommon.displayFolder(jalralorFolder)

            'Tâches finale
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            'Gestion de l'erreur
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            'Gestion de l'erreur
            Dim err As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            err.ErrorNumber = AU7x5201.enuExceptionNumber.AU7x5201_Init_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw err

        Finally
            jalralorFolder = Nothing
        End Try

        'On verifie que l'on a pas envoyé d'evennement
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The collection is declared outside the Try so that Finally can drop the reference on
        ' every path.
        Dim ctrlCol As Microsoft.Office.Core.CommandBarControls = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            'Trace le nomv actig de la vue pour qu'il puisse etre reposé en fonction de ce que l'utilisateur a choisi
            Dim viewNameString As String = My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView.Name
            ' The current view's name is kept before the copy, so the same view can be
            ' re-applied by name once the filter control has been run on the "JALRALOR" copy.
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView.Copy("JALRALOR", Microsoft.Office.Interop.Outlook.OlViewSaveOption.olViewSaveOptionThisFolderEveryone)
            ' This lookup name must match the name given to Copy just above.
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views("JALRALOR").Apply()

            'Positionne le filtre lu pour afficher "Pour : moi" avec réponse
            ctrlCol = DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.FindControl(System.Type.Missing, 31289, System.Type.Missing, System.Type.Missing), Microsoft.Office.Core.CommandBarPopup).Controls
            ' The control is run only when the popup's collection is not empty.
            ' CommandBarControls.Item is 1-based.
            If Not ctrlCol Is Nothing AndAlso ctrlCol.Count > 0 Then
                pioCommon.executeControl(ctrlCol.Item(3))
            End If

            'Restore la vue
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views(viewNameString).Apply()

            'Vide tous les éléments dans des dossiers ayant le meme nom que les dossiers servant a la création d'item
            pioCommon.emptyTheFolder(Me.Resources, Me.Paths)

            'Efface le filtre sur l'explorer
            My.Component.ApplicationManager.Application.ActiveExplorer().ClearSearch()

        Catch ex As WindowsApplicationException
            'Gestion de l'erreur
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            'Gestion de l'erreur
            Dim err As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            err.ErrorNumber = AU7x5201.enuExceptionNumber.AU7x5201_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw err

        Finally
            ctrlCol = Nothing

        End Try

        'On verifie que l'on a pas envoyé d'evennement
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")


        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing


        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            'Tâches Communes
            Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'Vérifie si un explorer est deja ouvert
            rs = My.Component.PreTest.hasExplorer(Me.Resources)
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            ' Activate is called only after both readiness checks pass and before the folder
            ' lookup below.
            My.Component.ApplicationManager.Activate(False)


            'Récupère le répertoire JALRALOR
            jalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)

            'Vérifie si le répertoire JALRALOR existe
            rs = My.Component.PreTest.JalralorFolderExists(jalralorFolder, Me.Resources)
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'Vérifie si l’item JALRALOR exerciseur existe
            rs = My.Component.PreTest.hasCorrectItemInFolder("mail-5", jalralorFolder, Me.Resources, True)
            ' Testing cannot start unless the exercise item "mail-5" is found in the JALRALOR
            ' folder.
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

        Catch ex As WindowsApplicationException
            'Gestion de l'erreur
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            'Gestion de l'erreur
            Dim err As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString), ex)
            err.ErrorNumber = AU7x5201.enuExceptionNumber.AU7x5201_PreTest_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw err


        End Try

        'On verifie que l'on a pas envoyé d'evennement
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' result is replaced before the Try, so the caller's previous Result is discarded even
        ' when an exception follows.
        Dim hWndWindow As IntPtr

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        'Définitions variables locales
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            'Récupération de l'ID de la fenêtre
            hWndWindow = pioDialogBox.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer().Caption)
            'Vérifie que le critère de recherche est présent dans la fenêtre
            If Not pioDialogBox.hasSearchText(hWndWindow, Resources.GetStringValue("var_searchcriteria")) Then
                ' Every failed check still returns a Valid state with Score 0. Valid only
                ' means the test ran, not that the learner succeeded. The search text is
                ' checked first, so a missing criterion gives Html_Response_A even when the
                ' folder is also wrong.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Test si le répertoire JALRALOR est sélectionné
            If Not My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder Is Nothing Then
                ' The folder paths are compared case-insensitively by lowering both sides. The
                ' expected path is looked up again here rather than kept from Init or PreTest.
                If My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.FolderPath.ToLower() <> pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources).FolderPath.ToLower() Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                ' Having no current folder scores the same as having the wrong folder and gets
                ' the same Html_Response_B message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only full marks or zero are possible. 100 is reached only when both the search
            ' text and the folder checks pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            'Gestion de l'erreur
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            'Gestion de l'erreur
            Dim err As New WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString), ex)
            err.ErrorNumber = AU7x5201.enuExceptionNumber.AU7x5201_Test_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw err

        End Try

        'On verifie que l'on a pas envoyé d'evennement
        TraceHelp.FinTrace(Me.GetType().ToString, "Test")

        ' Test returns a Valid state directly rather than calling MyBase.Test. The score and
        ' message in result carry the outcome.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            'Tâches communes
            Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Valid state returns before RestoreParamUser, so the settings saved in
            ' PreInit are not restored on that path.
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'Efface le filtre sur l'explorer
            If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveExplorer().ClearSearch()
            End If

            'Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)

            'Tâches finales
            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            'Gestion de l'erreur
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            'Gestion de l'erreur
            Dim err As New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString), ex)
            err.ErrorNumber = AU7x5201.enuExceptionNumber.AU7x5201_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw err

        End Try

        'On verifie que l'on a pas envoyé d'evennement
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
