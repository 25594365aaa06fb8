Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component

Friend Class AU4x5122
    Inherits AssignedUnitModel
#Region " Attributs "

    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by PreTest when its common tasks fail. Test reads it to choose the message source.
    ''' </summary>
    Private bHasBDDGeneralMessage As Boolean = False

#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Each phase sets its own number as ErrorNumber on the exception it wraps, so the number
    ''' identifies the failing phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5122_PreInit_Error = 2179507
        AU4x5122_Init_Error = 2179508
        AU4x5122_InitComplete_Error = 2179509
        AU4x5122_PreTest_Error = 2179510
        AU4x5122_Test_Error = 2179511
        AU4x5122_TestComplete_Error = 2179512
    End Enum
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    Protected Shadows Property Paths() As Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

    ''' <summary>
    ''' Phase de pré-initialisation
    ''' </summary>
    ''' <returns>ReadyState avec Vrai ou Faux</returns>
    ''' <history>Créé le 15/10/2010</history>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim prsResult As ReadyState
            ' The application check comes first, and a failure returns before any common tasks
            ' or the printer check run.
            prsResult = My.Component.PreInit.IsValidApplication(Resources)

            'Vérifier l'application utiliser pour la passation de l'exercice
            If prsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return prsResult
            End If

            'Récupérer les actions à réaliser en phase PreInit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Vérifier si Une imprimante est installée.
            prsResult = My.Component.ApplicationManager.IsPrinterExist(Resources)

            'Afficher un message si aucune imprimante présent
            If prsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return prsResult
            End If

            'Sauvegarder le paramétrage utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5122_PreInit_Error}
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every check above returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Phase d'initialisation
    ''' </summary>
    ''' <returns>ReadyState avec Vrai ou Faux</returns>
    ''' <history>Créé le 15/10/2010</history>
    Public Overrides Function Init() As ReadyState
        Dim fiSourceFileFiche As FileInfos
        Dim fioInfos As FolderInfos
        Dim wbWork As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'ETAPE 1 : Copier le fichier de départ dans le dossier de passation (spécifier par "DestinationFolder")
            'Definition des informations pour la copy du fichier de départ
            fioInfos = New FolderInfos
            fioInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest uses the same Paths(Resources) folder to find the workbook, and
            ' TestComplete uses it to close files.
            fioInfos.DestinationFolder = Paths(Resources)

            ' The file is copied under File_DestinationName_1. PreTest looks the workbook up
            ' by that same name, so the two must agree.
            fiSourceFileFiche = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fioInfos.FileInfosList.Add(fiSourceFileFiche)

            'Copier le fichier source vers le dossier de passation
            FileSystem.FileCopy(fioInfos)

            'Ouvrir le fichier de passation
            wbWork = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(fioInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            wbWork.Activate()
            'Deziconifier la fenetre
            If Not (wbWork Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Réaliser les taches de finalisation
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch Jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5122_Init_Error}
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
            ' Setting these to Nothing only drops the local references. The workbook stays
            ' open for the next phases.
            wbWork = Nothing
            fiSourceFileFiche = Nothing
            fioInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Phase d'initialisationComplete
    ''' </summary>
    ''' <returns>ReadyState avec Vrai ou Faux</returns>
    ''' <history>Créé le 15/10/2010</history>
    Public Overrides Function InitComplete() As ReadyState
        Dim wbWork As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim objInsertComments(,) As Object
            Dim objActiveCell(,) As Object

            ' This relies on the workbook opened and activated in Init still being the active
            ' one.
            wbWork = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Insertion des commentaires
            objInsertComments = New Object(1, 1) {}
            ' Each row pairs a sheet index with a cell address. New Object(1, 1) gives a 2 x 2
            ' array because VB bounds are inclusive. The two rows must stay in step with the
            ' IsCommentOK checks on sheets 1 and 2 at D11 in PreTest.
            objInsertComments(0, 0) = 1
            objInsertComments(0, 1) = "D11"
            objInsertComments(1, 0) = 2
            objInsertComments(1, 1) = "D11"
            My.Component.InitComplete.CreateComment(Resources, wbWork, objInsertComments)

            'Affectation des cellules actives par feuille
            objActiveCell = New Object(1, 1) {}
            ' Each row pairs a sheet index with a cell or range to select. Sheet 2 gets A1 and
            ' sheet 1 gets A1:C1.
            objActiveCell(0, 0) = 2
            objActiveCell(0, 1) = "A1"
            objActiveCell(1, 0) = 1
            objActiveCell(1, 1) = "A1:C1"
            My.Component.InitComplete.ActiveCell(Resources, wbWork, objActiveCell)

            'Sauvegarder le classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch Jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5122_InitComplete_Error}
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        Finally
            wbWork = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Phase de pré-test
    ''' </summary>
    ''' <returns>ReadyState avec Vrai ou Faux</returns>
    ''' <remarks>Contrôle que les feuilles ont bien été renommées</remarks>
    ''' <history>Créé le 28/07/2010</history>
    Public Overrides Function PreTest() As ReadyState
        Dim prsReadyState As ReadyState
        Dim wbWork As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Effectuer les taches communes au test et testcomplete
            prsReadyState = My.Component.PreTest.CommonTasks(Resources)
            'Si la PRETACHE n'est pas validé, renvoyer ReadyState.No
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                bHasBDDGeneralMessage = True
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState
            End If

            'Effectuer les taches de mises en place pour le test           
            My.Component.ApplicationManager.Activate()

            ' The same edit-mode check runs again in TestComplete before any file is closed.
            prsReadyState = My.Component.PreTest.IsInEditMode(Resources)
            'Si le mode édition n'est pas actif, renvoyer ReadyState.No
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState

            End If

            'Contrôler que le fichier de passation est ouvert
            prsReadyState = My.Component.PreTest.GetWorkBook(Resources, wbWork, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            'Si le fichier de passation n'est pas ouvert, renvoyer ReadyState.No
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState
            End If

            'Contrôler que le fichier de passation n'est pas masqué
            prsReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            'Si le fichier de passation est masqué, renvoyer ReadyState.No
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState
            End If

            'Contrôler que le fichier de passation est actif
            prsReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wbWork)
            'Si le fichier de passation n'est pas actif, renvoyer ReadyState.No
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState
            End If

            'Contrôler qu'il y a 3 feuilles
            prsReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wbWork)
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState
            End If

            'Contrôler qu'il y a 3 feuilles et qu'elles sont renommées
            prsReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wbWork)
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState
            End If

            ' Sheets 1 and 2 at D11 match the comments inserted in InitComplete.
            prsReadyState = My.Component.PreTest.IsCommentOK(Resources, wbWork, 1, "D11")
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState
            End If

            prsReadyState = My.Component.PreTest.IsCommentOK(Resources, wbWork, 2, "D11")
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsReadyState
            End If

        Catch Jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5122_PreTest_Error}
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        Finally
            wbWork = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is reached only when every check passed.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Phase de test
    ''' </summary>
    ''' <returns>ReadyState avec Vrai ou Faux</returns>
    ''' <remarks>Contrôle que l'aperçu avant impression est affiché</remarks>
    ''' <history>Créé le 28/07/2010</history>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim wbWork As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim cmclsCommon As New Tools.Common
        result = New Result
        ' Test reads the active workbook, not the one PreTest located by path. PreTest has
        ' already checked that the working file is the active one.
        wbWork = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Vérifier que la vue aperçu avant impression ne soit affiché sur l'application
        If Not cmclsCommon.isPrintViewActive(wbWork) Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End If

        Try

            'En cas de bon déroulement
            result.Score = 100
            ' bHasBDDGeneralMessage picks the message source: True uses
            ' Resources.GetStringValue and False uses GetBaseStringValue. It is only set to
            ' True in PreTest and never reset in this class, so it persists for the life of
            ' the instance.
            If bHasBDDGeneralMessage Then
                result.Message = Resources.GetStringValue("Html_WellDone")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone")
            End If

        Catch jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5122_Test_Error}
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        Finally
            wbWork = Nothing
            cmclsCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase du testcomplete
    ''' </summary>
    ''' <returns>ReadyState avec Vrai ou Faux</returns>
    ''' <remarks>Ferme les fichiers devant être fermés</remarks>
    ''' <history>Créé le 23/07/2010</history>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Effectuer les taches communes au test et testcomplete
            Dim prsReadyState As ReadyState
            prsReadyState = My.Component.TestComplete.CommonTasks(Resources)

            'Si la PRETACHE n'est pas validé, renvoyer ReadyState.No
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Pour cet exercice, la PRETACHE consiste à fermer tous les classeurs de passation et du template.
                If prsReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim prsReadyState2 As ReadyState
                    prsReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If prsReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return prsReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prsReadyState
            End If

            prsReadyState = My.Component.PreTest.IsInEditMode(Resources)
            'Si le mode édition n'est pas actif, renvoyer ReadyState.No
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prsReadyState
            End If

            'Effectuer les taches de mises en place pour le test           
            'Fermer le fichier de Passation
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermer les autres fichiers ouverts sans les sauvegarder 
            prsReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prsReadyState
            End If

            'Remettre les paramétres utilisateur
            'récupérer le paramétrage utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' This runs after the user parameters are restored. It closes anything still open
            ' in the exercise and template folders.
            prsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If prsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prsReadyState
            End If

        Catch jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5122_TestComplete_Error}
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
