Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.JobContext
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Cette classe permet de gérer une l'affection type 2.6.1 - Null.
''' </summary>
''' <remarks>
''' </remarks>
Friend Class AU2x5610
    Inherits Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AssignedUnitModel

#Region "Variables privées"
    ''' <summary>
    ''' Permet de sauvegarder les paramétres utilisateurs
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private pioUserParameters As UserParameters

#End Region

#Region "Enumérations"
    ''' <summary>
    ''' Enumération des numéros d'erreur
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ' Erreur sur la phase de preInit
        AU2x5610_PreInit_Error = 2214543
        ' Erreur sur la phase de Init
        AU2x5610_Init_Error = 2214544
        ' Erreur sur la phase de InitComplete
        AU2x5610_InitComplete_Error = 2214545
        ' Erreur sur la phase de PreTest
        AU2x5610_PreTest_Error = 2214546
        ' Erreur sur la phase du Test
        AU2x5610_Test_Error = 2214547
        ' Erreur sur la phase du TestComplete
        AU2x5610_TestComplete_Error = 2214548
    End Enum
#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Retourne le Guid de l'objet.
    ''' </summary>
    ''' <value>Guid de l'objet.</value>
    ''' <remarks>
    ''' </remarks>
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Définition des path
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member only when called through this class. Code that
            ' holds the object as the base type reaches the base Paths instead.
            Paths = pioPaths
        End Get
        Set
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methodes Publiques"

    ''' <summary>
    ''' Pré-initialisation de la classe.
    ''' </summary>
    ''' <returns>Si l'initialisation est correctement réalisée</returns>
    ''' <exception cref="WindowsApplicationException">
    ''' Erreur lors de la pré-initialisation
    ''' </exception>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Initialise l'objet
            Dim initResult As ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state ends PreInit at the first failing check. Installation and dialog
            ' checks are not run after a failed initAU.
            If Not initResult.ReadyState = ReadyState.EnuReadyState.Ok Then Return initResult

            ' Vérifie que l'application est installée 
            Dim endOfCheckResult As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not endOfCheckResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return endOfCheckResult
            End If
            ' Vérifie que les fenetres suivantes sont correctement fermées
            endOfCheckResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not endOfCheckResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return endOfCheckResult
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' The saved settings are the only copy that Init and TestComplete use. The field
            ' is assigned only here, so it stays Nothing if PreInit did not reach this line.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            '  Erreur remontée par le code dans le lib
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException already has its own error number, so it is
            ' rethrown unchanged with Throw, which keeps its stack. Only other exceptions are
            ' wrapped below.
            Throw
        Catch ex As Exception
            'Erreur catchée mais provenant du dll
            Dim err As New WindowsApplicationException("Une erreur est survenue " & _
            "durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Each phase wraps with its own number from enuExceptionNumber, 2214543 to 2214548
            ' in phase order, so the number identifies where the failure happened.
            err.ErrorNumber = enuExceptionNumber.AU2x5610_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check above returned Ok. The final state then comes from the
        ' base class.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation de la classe.
    ''' </summary>
    ''' <returns>Si l'initialisation est correctement réalisée</returns>
    ''' <exception cref="WindowsApplicationException">
    ''' </exception>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As ReadyState
        Dim fiFileInfos As FileInfos
        Dim fiFolderInfos As FolderInfos
        Dim pres As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            fiFolderInfos = New FolderInfos()
            fiFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) applies the default member of the returned Paths object to
            ' Resources. The same expression gives the working folder in PreTest and
            ' TestComplete.
            fiFolderInfos.DestinationFolder = Paths(Resources)
            ' Crée le filtre pour copier le fichier source
            fiFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fiFolderInfos.FileInfosList.Add(fiFileInfos)
            ' Copie les fichiers
            FileSystem.FileCopy(fiFolderInfos, False)
            ' Active l'application PowerPoint
            My.Component.ApplicationManager.Application.Activate()
            ' Ouvre le fichier et enregistre la variable dans "pres"
            pres = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(fiFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' Agrandit la fenetre
            If Not pres Is Nothing Then
                ' ActiveWindow is used rather than a window taken from pres, so this relies on
                ' the window just opened being the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If
            ' This must follow PreInit, which filled pioUserParameters, and the opening of the
            ' working file above.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            '  Erreur remontée par le code dans le lib
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'Erreur catchée mais provenant du dll
            Dim err As New WindowsApplicationException("Une erreur est survenue " & _
            "durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU2x5610_Init_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw err
        Finally
            ' Clearing these locals drops this method's references only. The presentation
            ' stays open in PowerPoint for the learner.
            fiFolderInfos = Nothing
            fiFileInfos = Nothing
            pres = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Gestion du InitComplete
    ''' </summary>
    ''' <returns>Si le InitComplete est correctement réalisée</returns>
    ''' <exception cref="WindowsApplicationException">
    ''' Erreur lors de la sauvegarde du fichier
    ''' </exception>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim initCompleteResult As ReadyState
        Dim openedWorkingFile As Presentation

        Try

            ' This relies on the working file opened in Init still being the active
            ' presentation.
            openedWorkingFile = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(openedWorkingFile)

            ' Sauvegarde le fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks is returned as is, and MyBase.InitComplete is
            ' skipped.
            initCompleteResult = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not initCompleteResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return initCompleteResult
            End If
        Catch ex As WindowsApplicationException
            '  Erreur remontée par le code dans le lib
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Erreur catchée mais provenant du dll
            Dim err As New WindowsApplicationException("Une erreur est survenue " & _
            "durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU2x5610_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
    ''' <summary>
    ''' Effectue le prétraitement du test
    ''' </summary>
    ''' <returns>Si le pré-test est correctement réalisé</returns>
    ''' <exception cref="WindowsApplicationException">
    ''' Erreur lors du pré-test
    ''' </exception>
    Public Overrides Function PreTest() As ReadyState
        Dim activePresentation As Presentation = Nothing ' Variable définie = nothing car obligatoire pour la méthode du dessous.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Effectue les premières tâches du pré-test
            Dim preTestResult As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check runs only if the previous one returned Ok. GetPresentation fills
            ' activePresentation, which the next two checks need.
            If Not preTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

            ' Active l'application PowerPoint et Enregistre la variable le fichier de travail dans la variable "activePresentation".
            My.Component.ApplicationManager.Activate(False)

            ' This path must match the one Init opened (destination folder plus
            ' File_DestinationName_1), or GetPresentation looks for a different file.
            preTestResult = My.Component.PreTest.GetPresentation(Resources, activePresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not preTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

            ' Vérifie que le fichier de travail récupéré dans la variable "activePresentation" existe bien et est ouvert.
            preTestResult = My.Component.PreTest.IsPresentationActive(Resources, activePresentation)
            If Not preTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

            ' Vérifie que le tag est correct (cas des pré-traitement avec le suffixe NOTAG).
            preTestResult = My.Component.PreTest.TagOk(Resources, activePresentation)
            If Not preTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

        Catch ex As WindowsApplicationException
            '  Erreur remontée par le code dans le lib
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Erreur catchée mais provenant du dll
            Dim err As New WindowsApplicationException("Une erreur est survenue " & _
                "durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU2x5610_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw err
        Finally
            ' Only the local reference is cleared. The presentation itself stays open for
            ' Test, which reads ActivePresentation again.
            activePresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Test le fichier produit et définit le score et le message à afficher sur la page web
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>Si le test est correctement réalisé</returns>
    ''' <exception cref="WindowsApplicationException">
    ''' </exception>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim activePresentation As Presentation = Nothing ' Variable définie = nothing car obligatoire pour la méthode du dessous.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Création des variables 
        result = New Result
        ' Enregistre le fichier de travail dans la variable "activePresentation".
        activePresentation = My.Component.ApplicationManager.Application.ActivePresentation
        ' activePresentation is read before this Try, so a failure while reading it is not
        ' wrapped with AU2x5610_Test_Error.
        Try

            ' Scoring is all or nothing. A presentation not marked as final gets 0 and
            ' Html_Response_A, otherwise it gets 100 and HtmlWellDone. Nothing else about the
            ' file is checked.
            If Not activePresentation.Final Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Ok here means the test ran, not that the learner passed. The score carries
                ' the outcome.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            '  Erreur remontée par le code dans le lib
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Erreur catchée mais provenant du dll
            Dim err As New WindowsApplicationException("Une erreur est survenue " & _
                "durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU2x5610_Test_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw err
        Finally
            activePresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Réalise le déchargement de l'aplication dans l'ordre suivant :
    ''' - restauration des paramétres utilisateurs
    ''' - fermeture du fichier de travail
    ''' - fermeture des autres fichiers
    ''' </summary>
    ''' <returns>Si le déchargement est correctement effectué</returns>
    ''' <exception cref="WindowsApplicationException">
    ''' Erreur de déchargement du fichier ou de l'application
    ''' </exception>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim res As ReadyState
        Try
            ' Effectue les tâches communes
            res = My.Component.TestComplete.CommonTasks(Resources)
            If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' Only a Ko state closes the files in the Jalralor folders (working folder and
                ' template folder). Any other non-Ok state returns res and leaves them open.
                If res.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Ferme les fichiers dans les dossiers Jalralor
                    Dim endComplete As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' A failed close is returned in place of the Ko from CommonTasks.
                    If Not endComplete.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return endComplete
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' Restaure les paramétres utilisateurs
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Ferme le fichier 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Ferme les autres fichiers
            res = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            End If
            ' The state from CloseOtherFiles is returned whether Ok or not.
            ' MyBase.TestComplete is not called in this phase.
            Return res
        Catch ex As WindowsApplicationException
            '  Erreur remontée par le code dans le lib
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Erreur catchée mais provenant du dll
            Dim err As New WindowsApplicationException("Une erreur est survenue " & _
                "durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU2x5610_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw err
        End Try

    End Function
#End Region

End Class
