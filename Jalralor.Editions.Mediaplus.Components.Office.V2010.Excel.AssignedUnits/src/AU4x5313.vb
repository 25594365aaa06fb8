Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp
Imports COMPONENT = Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' This is one exercise step: it prepares a copy of the practice workbook, checks that the
''' expected state is in place, scores the learner's print area and then closes the files and
''' restores the user's settings.
''' </summary>
Friend Class AU4x5313 : Inherits AssignedUnitModel

' Gestion des exceptions PlugIns (Off : 21- Word : 22- Excel : 23 Ppt : 24)


#Region "Variables, Properties, Constantes"
    ''' <summary>
    ''' These are the error numbers given to exceptions wrapped by each phase of this unit.
    ''' </summary>
    Private Enum enuExceptionNumber
        'Exception de profondeur 1
        AU4x5313_PreInit_Error = 2180400
        AU4x5313_Init_Error = 2180401
        AU4x5313_InitComplete_Error = 2180402
        AU4x5313_PreTest_Error = 2180403
        AU4x5313_Test_Error = 2180404
        AU4x5313_TestComplete_Error = 2180405
    End Enum

    Private pioUserParameters As Tools.UserParameters

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Implémentation des évènements sur AssignedUnit"


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim lobjGuid As System.Guid
            Return lobjGuid
        End Get
    End Property

    Protected Property Paths() As COMPONENT.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object that is not a
            ' COMPONENT.Paths.
            Return CType(pioPaths, COMPONENT.Paths)
        End Get
        Set(ByVal value As COMPONENT.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Méthode PreInit"
    ''' <summary>
    ''' Méthode appellée lors du PréInit de la classe
    ''' </summary>
    ''' <remarks>Ne doit pas être signée par l'utilisateur<br>
    ''' - Le PréInit rend disponible la gestion des paramètres utilisateurs<br>
    ''' - Le PréInit initialise les chemins en fonction du type de ressource</br>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path calls FinTrace with the same method name, so each DebutTrace is
        ' closed whether the phase returns early, succeeds or throws.
        Call DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            Dim lobjReadyState As AssignedUnit.ReadyState

            '<Exécution en context>
            lobjReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An early return here skips CommonTasks, the parameter save and MyBase.PreInit.
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreInit")
                Return lobjReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' The snapshot is kept in pioUserParameters for RestoreParamUser in TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch lobjWindowsAppException As WindowsApplicationException
            'Relance l'exception sans la modifier
            Call FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch lobjExc As Exception
            ' Wrapping keeps the original exception as the inner exception for the trace.
            Dim lobjWindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), lobjExc)
            ' Each phase has its own number in enuExceptionNumber. Keep the values distinct so
            ' a logged error identifies the phase.
            lobjWindowsAppException.ErrorNumber = enuExceptionNumber.AU4x5313_PreInit_Error
            Trace.TraceError("Error : " & lobjWindowsAppException.ToString())
            Call FinTrace(Me.GetType().ToString, "PreInit")
            Throw lobjWindowsAppException
        End Try
        Call FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Méthode Init"
    ''' <summary>
    ''' Méthode appellée lors de l'initialisation de la classe
    ''' </summary>
    ''' <remarks>Ne doit pas être signée par l'utilisateur<br>
    ''' - Méthode utilisée pour mettre en place les données de départ de l'exercice<br>
    ''' - Ajout des données métiers dans le contexte d'exécution d'Office</br>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim lobjFileInfos As BaseComponent.FileInfos
        Dim lobjFoldersInfos As BaseComponent.FolderInfos
        Dim lobjWorkBook As ExcelInterop.Workbook = Nothing

        '<Exécution hors context>
        Call DebutTrace(Me.GetType().ToString, "Init")
        Try
            lobjFoldersInfos = New BaseComponent.FolderInfos
            lobjFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            lobjFoldersInfos.DestinationFolder = Me.Paths(Resources)
            lobjFileInfos = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lobjFoldersInfos.FileInfosList.Add(lobjFileInfos)

            ' The source file is copied first, so the learner only ever edits the copy in the
            ' destination folder.
            BaseComponent.FileSystem.FileCopy(lobjFoldersInfos)

            ' This builds the same folder and file name that PreTest passes to GetWorkBook.
            ' Change both together.
            lobjWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(lobjFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            lobjWorkBook.Activate()
            If (lobjWorkBook IsNot Nothing) Then
                ' WindowState acts on ActiveWindow, so it must follow Activate for the
                ' workbook just opened to be the one maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch lobjWindowsAppException As WindowsApplicationException
            'Relance l'exception sans la modifier
            Call FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch lobjExc As Exception
            Dim lobjWindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), lobjExc)
            lobjWindowsAppException.ErrorNumber = enuExceptionNumber.AU4x5313_Init_Error
            Trace.TraceError("Error : " & lobjWindowsAppException.ToString())
            Call FinTrace(Me.GetType().ToString, "Init")
            Throw lobjWindowsAppException
        Finally
            lobjWorkBook = Nothing
            lobjFileInfos = Nothing
            lobjFoldersInfos = Nothing
        End Try
        Call FinTrace(Me.GetType().ToString, "Init")
        ' Retourne l'état d'initialisation 
        Return MyBase.Init
    End Function

#End Region

#Region "Méthode InitComplete"
    ''' <summary>
    ''' Méthode appellée lors de la fin de l'initialisation de la classe
    ''' </summary>
    ''' <remarks>Ne doit pas être signée par l'utilisateur<br>
    ''' - Méthode permettant à l'utilisateur d'effectuer certains traitements supplémentaires.
    ''' Il pourra, par exemple pour les exercices de type USE_CORRECTED_ FILE, s'appuyer sur les 
    ''' données corrigées </br>
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim lobjWorkBook As ExcelInterop.Workbook = Nothing
        Dim lobjWorkSheetActif As ExcelInterop.Worksheet = Nothing
        Call DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            lobjWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            Dim lobjValues(,) As Object = New Object(,) {{1, "N22"}}
            ' The comment is placed on sheet 1 at N22. PreTest checks the same sheet and cell
            ' through IsCommentOK, so the two must stay in sync.
            My.Component.InitComplete.CreateComment(Me.Resources, lobjWorkBook, lobjValues)
            lobjValues = New Object(,) {{1, "M1"}}
            My.Component.InitComplete.ActiveCell(Me.Resources, lobjWorkBook, lobjValues)
            ' FreezePanes splits at the active cell, so this must come after M1 is made
            ' active. With M1 active, columns A to L are frozen and no rows are.
            My.Component.ApplicationManager.Application.ActiveWindow.FreezePanes = True

            lobjWorkSheetActif = DirectCast(lobjWorkBook.Sheets(1), ExcelInterop.Worksheet)
            ' Print title columns are separate from the print area. Setting them leaves
            ' PrintArea for the learner to define.
            lobjWorkSheetActif.PageSetup.PrintTitleColumns = "$A:$B"

            ' Saving writes the comment, the frozen panes and the print titles into the
            ' working copy before the learner starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch lobjWindowsAppException As WindowsApplicationException
            'Relance l'exception sans la modifier
            Call FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch lobjExc As Exception
            Dim lobjWindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), lobjExc)
            lobjWindowsAppException.ErrorNumber = enuExceptionNumber.AU4x5313_InitComplete_Error
            Trace.TraceError("Error : " & lobjWindowsAppException.ToString())
            Call FinTrace(Me.GetType().ToString, "InitComplete")
            Throw lobjWindowsAppException
        Finally
            lobjWorkBook = Nothing
            lobjWorkSheetActif = Nothing
        End Try

        Call FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Méthode PreTest"
    ''' <summary>
    ''' Méthode appellée lors du Preset de la classe
    ''' </summary>
    ''' <remarks>Ne doit pas être signée par l'utilisateur<br>
    ''' - PreTest permet d'effectuer des tests spécifiques avant l'éxécution de la phase Test.
    ''' Cette phase est appeler uniqument si le PreTest est défini dans le fichier _AU.xml</br>
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim lobjReadyState As AssignedUnit.ReadyState
        Dim lobjWorkBook As ExcelInterop.Workbook = Nothing

        Call DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            lobjReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its own non-Ok state as soon as it fails, and MyBase.PreTest
            ' is then not reached.
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreTest")
                Return lobjReadyState
            End If

            'On s'assure que l'application courante est bien Excel pour la suite du code
            My.Component.ApplicationManager.Activate()

            'On s'assure que l'application est en mode modification
            lobjReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreTest")
                Return lobjReadyState
            End If

            'On vérifie que le document de travail est ouvert
            lobjReadyState = My.Component.PreTest.GetWorkBook(Resources, lobjWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreTest")
                Return lobjReadyState
            End If

            'Vérification que le fichier de travail est bien caché
            lobjReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreTest")
                Return lobjReadyState
            End If

            'Vérification que le classeur de travail est bien actif
            lobjReadyState = My.Component.PreTest.IsWorkBookActive(Resources, lobjWorkBook)
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreTest")
                Return lobjReadyState
            End If

            'Vérification que le bon nombre de feuilles sont utilisées:
            lobjReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, lobjWorkBook)
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreTest")
                Return lobjReadyState
            End If

            'Vérification que les bonnes feuilles sont utilisées:
            lobjReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, lobjWorkBook)
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreTest")
                Return lobjReadyState
            End If

            ' This must match the sheet index and cell used by CreateComment in InitComplete.
            lobjReadyState = My.Component.PreTest.IsCommentOK(Resources, lobjWorkBook, 1, "N22")
            If (lobjReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "PreTest")
                Return lobjReadyState
            End If

        Catch lobjWindowsAppException As WindowsApplicationException
            'Relance l'exception sans la modifier
            Call FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch lobjExc As Exception
            Dim lobjWindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), lobjExc)
            lobjWindowsAppException.ErrorNumber = enuExceptionNumber.AU4x5313_PreTest_Error
            Trace.TraceError("Error : " & lobjWindowsAppException.ToString())
            Call FinTrace(Me.GetType().ToString, "PreTest")
            Throw lobjWindowsAppException
        Finally
            lobjWorkBook = Nothing
        End Try
        Call FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#Region "Méthode Test"
    ''' <summary>
    ''' Méthode appellée lors du test de la classe par un personnal
    ''' </summary>
    ''' <remarks>Ne doit pas être signée par l'utilisateur</remarks>
    ''' <param name="result">Valeur retournée par lavalidation du test (elle même définit par l'utilisateur).
    ''' Cette valeur est persistée pour les stats utilisateur, si le test est ensuite joué dans My.Resources.LabServer.</param>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim lobjWorkBook As ExcelInterop.Workbook
        Dim lobjWorkSheetActif As ExcelInterop.Worksheet = Nothing

        lobjWorkBook = Nothing

        ' A fresh Result is assigned before anything else, so the caller never sees a result
        ' left over from an earlier call.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' This line runs outside the Try, so a failure here is not wrapped with the Test error
        ' number.
        lobjWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Call DebutTrace(Me.GetType().ToString, "Test")

        Try

            ' The print area is read from Sheets(1) of the active workbook, whichever sheet is
            ' active. PreTest has already checked that the working workbook is the active one.
            lobjWorkSheetActif = DirectCast(lobjWorkBook.Sheets(1), ExcelInterop.Worksheet)

            'Vérifier qu'une zone d'impression est définie sur la feuille active.
            If lobjWorkSheetActif.PageSetup.PrintArea = "" Then
                ' An empty PrintArea means the learner set no print area at all. It is tested
                ' first so that this case gets Html_Response_A rather than the wrong-range
                ' message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier que la zone d'impression de la feuille active correspond à la zone d'impression attendue.
            If lobjWorkSheetActif.PageSetup.PrintArea <> "$A$1:$G$18" Then
                ' A wrong answer is scored 0 but still returns Ok. A failed attempt is a
                ' normal outcome, not an error state.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch lobjWindowsAppException As WindowsApplicationException
            'Relance l'exception sans la modifier
            Call FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch lobjExc As Exception
            Dim lobjWindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), lobjExc)
            lobjWindowsAppException.ErrorNumber = enuExceptionNumber.AU4x5313_Test_Error
            Trace.TraceError("Error : " & lobjWindowsAppException.ToString())
            Call FinTrace(Me.GetType().ToString, "Test")
            Throw lobjWindowsAppException
        Finally
            lobjWorkBook = Nothing
            lobjWorkSheetActif = Nothing
        End Try
        Call FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Méthode TestComplete"
    ''' <summary>
    ''' Méthode appellée lorsque le test est terminé
    ''' </summary>
    ''' <remarks>Ne doit pas être signée par l'utilisateur<br>
    ''' Cette Méthode est utilisée par les exercices annulable pour nettoyer les documents
    ''' de travail (le retour à la normale puis la nouvelle Init avec l'ancienne version des cours)</br>
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim lobjResult As AssignedUnit.ReadyState
        Call DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' CommonTasks decides whether cleanup continues. Ok runs the full sequence below.
            lobjResult = My.Component.TestComplete.CommonTasks(Me.Resources)

            If (lobjResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only None still closes the files in the Jalralor folders. Any other non-Ok
                ' state returns at once with nothing closed.
                If (lobjResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    'Fermeture des fichiers de travail
                    Dim lobjResultClose As AssignedUnit.ReadyState
                    lobjResultClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (lobjResultClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Call FinTrace(Me.GetType().ToString, "TestComplete")
                        ' If closing fails, that failure is returned instead of the None from
                        ' CommonTasks.
                        Return lobjResultClose
                    End If
                End If
                Call FinTrace(Me.GetType().ToString, "TestComplete")
                Return lobjResult
            End If

            'On s'assure que l'application est en mode modification
            lobjResult = My.Component.PreTest.IsInEditMode(Resources)
            If (lobjResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "TestComplete")
                Return lobjResult
            End If

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            'Fermeture des fichiers non marqués à la création de l'exercice
            lobjResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other files cannot be closed, the method returns here and the user parameters
            ' saved in PreInit are not restored.
            If (lobjResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "TestComplete")
                Return lobjResult
            End If

            'Restaure les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'Fermeture des fichiers de travail
            lobjResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If (lobjResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call FinTrace(Me.GetType().ToString, "TestComplete")
                Return lobjResult
            End If

        Catch lobjWindowsAppException As WindowsApplicationException
            'Relance l'exception sans la modifier
            Call FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch lobjExc As Exception
            Dim lobjWindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), lobjExc)
            lobjWindowsAppException.ErrorNumber = enuExceptionNumber.AU4x5313_TestComplete_Error
            Trace.TraceError("Error : " & lobjWindowsAppException.ToString())
            Call FinTrace(Me.GetType().ToString, "TestComplete")
            Throw lobjWindowsAppException

        End Try

        Call FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
