Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports IOF = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Grading unit for one exercise. Each stage returns a ReadyState, and any state other than
''' Ready is handed back as is and ends that stage early.
''' </summary>
Friend Class AU4x5806
    Inherits AssignedUnitModel

#Region "Declaration"
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each later member counts up by one from here, so Init_Error is 2180300 and
        ''' ResultConvertOK_Error is 2180305. Inserting a member shifts every number after it.
        ''' </summary>
        AU4x5806_PreInit_Error = 2180299
        AU4x5806_Init_Error
        AU4x5806_InitComplete_Error
        AU4x5806_PreTest_Error
        AU4x5806_Test_Error
        AU4x5806_TestComplete_Error
        AU4x5806_ResultConvertOK_Error
    End Enum

    ' ** Enregistre les paramêtres utilisateur 
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Set in InitComplete from the creation time of the copied workbook, read after that
    ''' workbook has been saved.
    ''' </summary>
    Private dDateBegin As Date

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Accesseur le la property PIO : Paths
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Property Paths() As Component.Paths
        Get
            ' pioPaths is held as the base type. This cast exposes the component-level Paths,
            ' which has SourceFilePath and TemplateFolder.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Tâches communes et spécifiques à réaliser au démarrage et avant la construction de l'interface
    ''' </summary>
    ''' <returns>Retour objet AssignedUnit.ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Contrôle l'application lancée
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' This early return skips SaveParamUser, so pioUserParameters is left unset for
            ' the RestoreParamUser call in TestComplete.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Sauvegarder les paramèters utilisateur propre à l'applicatif de correction
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch utilisée As WindowsApplicationException
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception already of this type passes through with its own error number, and
            ' Throw alone keeps its stack trace. Any other exception is wrapped with this
            ' stage's number, and every stage below follows the same pattern.
            Throw
        Catch ex As Exception
            ' Créaion & Log de l'exception
            Dim utilisée As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                     ex)
            utilisée.ErrorNumber = enuExceptionNumber.AU4x5806_PreInit_Error
            Trace.TraceError("Error : " & utilisée.ToString)
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw utilisée
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when the application check, the common tasks and
        ' the parameter save have all completed.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    '''   Init
    ''' </summary>
    ''' <returns>Retour objet AssignedUnit.ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' File_SourceName_1 is copied into Paths(Resources) as File_DestinationName_1 and
        ' opened there. Test looks in the same folder for File_DestinationName_2, so the
        ' graded file is a second file name and not this copy.
        Try
            ' Tâches communes et spécifiques au point

            ' ** Création un objet de type FolderInfos
            oFolderInfos = New FolderInfos
            ' ** Spécifier le dossier source
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' ** Spécifier le dossier de destination
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' ** Spécifie les fichiers a déplacer dans le dossier de destination
            oFileInfos = New FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))
            ' ** Ajouter loobjet FileInfos à la collection FileInfosList.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' ** Copier les fichiers
            FileSystem.FileCopy(oFolderInfos)

            ' ** Ouvrir le classeur
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
              FileName:=IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' ** Activer le classeur
            oWorkbook.Activate()
            ' ** Agrandir la fenêtre de l'application
            If Not oWorkbook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            ' ** Réalise un certains nombre de tâches communes finales inhérentes à cette séquence (ex : nettoyer les dossiers de travail).
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch utilisée As WindowsApplicationException
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Création & Log de l'exception
            Dim utilisée As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                     ex)
            utilisée.ErrorNumber = enuExceptionNumber.AU4x5806_Init_Error
            Trace.TraceError("Error : " & utilisée.ToString)
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw utilisée
        Finally
            ' Clearing these only drops the managed references. The workbook stays open in
            ' Excel for the learner.
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        ' Message fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Tâches communes et spécifiques les démarrage et après la construction
    ''' l'interface
    ''' </summary>
    ''' <returns>Retour objet AssignedUnit.ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Déclaration des variables pour la gestion des commentaires et de la sélection initiale
        Dim oWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Each row in the comment array is a sheet index and a cell. Sheet 1 L13 and sheet 2
        ' E4 are exactly the cells that ResultConvertOK reads back, so the two places must
        ' change together. The save comes before the creation time is read, so the comments
        ' are already on disk in the copied file.
        Try
            ' ** Récupère le document actif
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' ** Initialise la position des commentaires
            Dim arrCommentPosition(,) As Object = New Object(,) _
              { _
                {1, "L13"}, _
                {2, "E4"} _
              }
            ' ** Crée un commentaire.
            My.Component.InitComplete.CreateComment(Resources, oWorkbook, arrCommentPosition)

            ' ** Initialise la cellule active
            Dim arrActiveCell(,) As Object = New Object(,) _
           { _
            {2, "A1"}, _
            {1, "A1"} _
           }
            ' ** Place le curseur dans les feuilles ayant une cellule active
            My.Component.InitComplete.ActiveCell(Resources, oWorkbook, arrActiveCell)

            ' ** Enregistre le classeur.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            ' ** Capture la date/heure de création du fichier
            dDateBegin = IO.File.GetCreationTime(IO.Path.GetFullPath(IO.Path.Combine( _
                Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

        Catch utilisée As WindowsApplicationException
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Création & Log de l'exception
            Dim utilisée As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                     ex)
            utilisée.ErrorNumber = enuExceptionNumber.AU4x5806_InitComplete_Error
            Trace.TraceError("Error : " & utilisée.ToString)
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw utilisée
        Finally
            ' ** Libére toutes les variables objet
            oWorkbook = Nothing
        End Try

        ' Message fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Tâches de pré-test
    ''' </summary>
    ''' <returns>Retour objet AssignedUnit.ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Déclaration des variables pour la gestion des commentaires et de la sélection initiale
        Dim oWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tâches communes
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ready state from the common tasks ends the stage before Excel is activated
            ' or the edit mode is checked.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' ** Activer l'application Excel
            My.Component.ApplicationManager.Activate()

            ' Contrôler que l'utilisateur soit bien en mode edition
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check runs only after Excel has been activated.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch utilisée As WindowsApplicationException
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Création & Log de l'exception
            Dim utilisée As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                     ex)
            utilisée.ErrorNumber = enuExceptionNumber.AU4x5806_PreTest_Error
            Trace.TraceError("Error : " & utilisée.ToString)
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw utilisée
        Finally
            ' ** Libére toutes les variables objet
            oWorkbook = Nothing
        End Try
        ' Message fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    '''   Test
    ''' </summary>
    ''' <param name="result">AssignedUnit.Result</param>
    ''' <returns>Retour objet AssignedUnit.ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Déclaration des variables pour la gestion des commentaires et de la sélection initiale
        Dim oWorkbook As Workbook = Nothing
        ' objet resultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before any check, so the caller never keeps a Result from an
        ' earlier run, even when an exception leaves this method.
        Try
            ' Contrôler l'existence du classeur
            If Not IO.File.Exists(IO.Path.GetFullPath(IO.Path.Combine( _
                    Paths(Resources), Resources.GetStringValue("File_DestinationName_2")))) Then
                ' A missing file is a fail and not an error. The score is 0 and the state is
                ' Ready, so the grading stage still completes.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim iIndex As Integer
            Dim iFileCount As Integer = My.Component.ApplicationManager.Application.Workbooks.Count
            ' Excel's Workbooks collection is 1-based. Full names are compared in lower case
            ' because Windows file names are not case-sensitive. When the file is already
            ' open, that open workbook is graded, including any edits the learner has not
            ' saved.
            For iIndex = 1 To iFileCount
                If My.Component.ApplicationManager.Application.Workbooks(iIndex).FullName.ToLower = IO.Path.GetFullPath(IO.Path.Combine( _
                     Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))).ToLower Then
                    oWorkbook = My.Component.ApplicationManager.Application.Workbooks(iIndex)
                    Exit For
                End If
            Next

            ' Open is called only when no open workbook matched the path.
            If oWorkbook Is Nothing And IO.File.Exists(IO.Path.GetFullPath(IO.Path.Combine( _
                    Paths(Resources), Resources.GetStringValue("File_DestinationName_2")))) Then
                ' ** Ouvrir le classeur
                oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
               FileName:=IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))))
            End If

            ' ** Activer le classeur
            oWorkbook.Activate()

            ' Vérification des critères de correction
            If Not ResultConvertOK(oWorkbook) Then
                ' The score is always either 0 or 100, with no partial credit.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Enregistrement du résultat du test
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch utilisée As WindowsApplicationException
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Création & Log de l'exception
            Dim utilisée As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _
                     ex)
            utilisée.ErrorNumber = enuExceptionNumber.AU4x5806_Test_Error
            Trace.TraceError("Error : " & utilisée.ToString)
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw utilisée
        Finally
            ' ** Libére toutes les variables objet
            oWorkbook = Nothing
        End Try

        ' Message fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tâches communes et spécifiques à réaliser lors du démarrage
    ''' et avant la destruction de l'interface
    ''' </summary>
    ''' <returns>Retour objet AssignedUnit.ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' The order of steps matters here. The working file and the other workbooks are closed
        ' before the user parameters are restored, and files in the product folders are closed
        ' last.
        Try
            ' ** Tâches communes
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' ** En cas d'assistance
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' ** Nettoyer les dossiers de travail
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' ** Ferme les fichiers ESEC-AE
                    Dim oTempsReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    ' This point is reached only when the common tasks report Error. If
                    ' closing the files also fails, its own state is returned in place of the
                    ' original one.
                    If oTempsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oTempsReadyState
                    End If
                End If

                ' States other than Ready and Error return here with no files closed.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Contrôler que l'utilisateur soit bien en mode edition
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The same edit-mode check as PreTest runs before any workbook is closed. A
            ' non-Ready result leaves every file open.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' ** Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            ' ** Ferme les autres classeurs ouverts
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ready state here returns before the user parameters are restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' ** Restaurer les paramèters utilisateur propres à l'applicatif
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' ** Ferme les fichiers ESEC-AE
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This final close runs only after the user parameters have been restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch utilisée As WindowsApplicationException
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Création & Log de l'exception
            Dim utilisée As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                     ex)
            utilisée.ErrorNumber = enuExceptionNumber.AU4x5806_TestComplete_Error
            Trace.TraceError("Error : " & utilisée.ToString)
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw utilisée
        End Try

        ' Message fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region " Méthodes pour résultat " '///////////////////////////////////////////////////////////////////////////////////////////////////////

    ''' <summary>
    ''' Vérifier si le fichier a bien été converti
    ''' </summary>
    ''' <param name="oWorkbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ResultConvertOK(ByVal oWorkbook As Workbook) As Boolean
        ' Returns True only when the workbook has exactly two sheets and both L13 on sheet 1
        ' and E4 on sheet 2 hold the Comment_General text.
        TraceHelp.DebutTrace(Me.GetType.ToString, "ResultConvertOK")

        ' Sheets counts chart sheets as well as worksheets. A chart sheet in position 1 or 2
        ' fails the Worksheet cast and surfaces as ResultConvertOK_Error (2180305), not as
        ' False.
        Try
            ' ** Vérifie le nombres de feuilles
            If oWorkbook.Sheets.Count <> 2 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK", "False")
                Return False
            End If

            ' Vérifie les commentaires
            If CType(CType(CType(oWorkbook.Sheets(1), Worksheet).Range("L13"), Microsoft.Office.Interop.Excel.Range).NoteText(), String) <> Resources.GetStringValue("Comment_General") Or
               CType(CType(CType(oWorkbook.Sheets(2), Worksheet).Range("E4"), Microsoft.Office.Interop.Excel.Range).NoteText(), String) <> Resources.GetStringValue("Comment_General") Then
                ' Or evaluates both cells every time. A mismatch in either one fails the
                ' check.
                TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK", "False")
                Return False
            End If
        Catch utilisée As WindowsApplicationException
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK")
            Throw
        Catch ex As Exception
            ' Création & Log de l'exception
            Dim utilisée As New WindowsApplicationException( _
                    "Une erreur est survenue la vérification de la fonction ResultConvertOK du point : " & Me.GetType.ToString, _
                     ex)
            utilisée.ErrorNumber = enuExceptionNumber.AU4x5806_ResultConvertOK_Error
            Trace.TraceError("Error : " & utilisée.ToString)
            ' Rejet de l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK")
            ' Test receives this as a WindowsApplicationException and rethrows it unchanged,
            ' so the error number stays 2180305.
            Throw utilisée
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK", "True")
        Return True
    End Function

#End Region

End Class ' AU4x5806
