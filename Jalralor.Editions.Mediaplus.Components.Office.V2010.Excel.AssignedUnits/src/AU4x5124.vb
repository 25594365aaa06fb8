Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Model
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component

Friend Class AU4x5124
    Inherits AssignedUnitModel

#Region "Enumeration"
    ''' <summary>
    ''' Each value is the ErrorNumber set on the WindowsApplicationException that wraps an
    ''' unexpected failure in the method of the same name.
    ''' </summary>
    Private Enum enuExceptionNumber
        '// AU4x5124 : Erreur pré-initialisation de l'AU
        AU4x5124_PreInit_Error = 2179532
        '// AU4x5124 : Erreur initialisation de l'AU
        AU4x5124_Init_Error = 2179533
        '// AU4x5124 : Erreur post-initialisation de l'AU
        AU4x5124_InitComplete_Error = 2179534
        '// AU4x5124 : Erreur pré-test de l'AU
        AU4x5124_PreTest_Error = 2179535
        '// AU4x5124 : Erreur test de l'AU
        AU4x5124_Test_Error = 2179536
        '// AU4x5124 : Erreur post-test de l'AU
        AU4x5124_TestComplete_Error = 2179537
        '// AU4x5124 : Erreur de la fonction ProcessExcelHelp de la classe
        AU4x5124_ProcessExcelHelp_Error = 2179552
    End Enum
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property
#End Region

#Region " Variables "
    Private pioUserParameters As Tools.UserParameters
    Dim oProcessHelp As Process
#End Region

    ''' <summary>
    ''' Shadows hides the base member by name, so code that holds this object as its base type
    ''' reaches the base member and not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property


#Region "Public"

#Region "PréInit"
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '//Vérifie que l'application est valide
            Dim readyStateIsValidApplication As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than True is returned at once. The common tasks and the save of
            ' the user's settings are then not run, and MyBase.PreInit is not reached.
            If readyStateIsValidApplication.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateIsValidApplication
            End If

            '//Tache communes a toutes les AU.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '//Sauvegarde les parametres l'utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so it keeps its own error
            ' number. Any other exception is wrapped with the number for this phase. Every
            ' method in the class follows the same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x5124_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw waex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fileOriginCopy As Base.Component.FileInfos, FolderInfos As Base.Component.FolderInfos
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            '//Infos sur les dossiers
            FolderInfos = New Base.Component.FolderInfos
            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination comes from the Paths indexer with Resources, while the source is
            ' Paths.SourceFilePath. FileCopy copies between these two folders.
            FolderInfos.DestinationFolder = Me.Paths(Resources)

            '//Copie du fichier WorkBook
            Base.Component.FileSystem.FileCopy(FolderInfos)

            '// On ajoute un classeur
            workbook = My.Component.ApplicationManager.Application.Workbooks.Add

            workbook.Activate()

            '//Agrandit la fenetre
            If workbook Is Nothing = False Then
                ' After Activate, the active window is the one showing the workbook just
                ' added, so that is the window maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '//Tache finales communes a toutes les AU.
            My.Component.Init.FinalTasks(Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x5124_Init_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw waex
        Finally
            ' Runs on both success and failure, so the local references are dropped whichever
            ' way Init exits.
            workbook = Nothing
            fileOriginCopy = Nothing
            FolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oProcesses() As Process = Process.GetProcesses()
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' On appelle la fonction ProcessExcelHelp pour tester si la fenêtre d'aide est affichée
            If Me.ProcessExcelHelp(Me.Resources, oProcesses, Me.oProcessHelp) Then
                ' si elle est affichée, on ferme la fenêtre d'aide
                Me.oProcessHelp.CloseMainWindow()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x5124_InitComplete_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw waex
        Finally
            ' Only the local array is dropped. ProcessExcelHelp takes its own process list and
            ' does not use this one.
            oProcesses = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PréTest"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '//Vérifie
            Dim readyState As AssignedUnit.ReadyState

            '//Vérifie
            readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '//Active l'application
            My.Component.ApplicationManager.Activate()

            ' A non-True state is handed back unchanged, so the hidden-workbook check and
            ' MyBase.PreTest are not reached.
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


            '//Verification si le classeur est masque ou non
            readyState = My.Component.PreTest.IsWorkBookHide(Resources, String.Empty)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x5124_PreTest_Error
            Trace.TraceError("Error : " & waex.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oProcesses() As Process = Process.GetProcesses()
        ' The result is created before the Try, so the caller gets a non-null result even when
        ' the test throws.
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' On appelle la fonction ProcessExcelHelp pour tester si la fenêtre d'aide est affichée
            If Me.ProcessExcelHelp(Me.Resources, oProcesses) = False Then
                ' si elle n'est pas affichée, alors le score vaut 0
                result.Score = 0
                ' A closed help window is a normal outcome, not an error. The score is 0, the
                ' message comes from the Html_Response_A resource, and the state is still
                ' True. Finally still runs on this early return.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' si elle est affichée, alors le score vaut 100
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x5124_Test_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw waex
        Finally
            oProcesses = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim readyState As AssignedUnit.ReadyState

            '//Vérifie
            readyState = My.Component.TestComplete.CommonTasks(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' An Unknow state from the common tasks triggers a close of every file in the
                ' Jalralor folders before returning. Any other non-True state is returned as
                ' it is.
                If readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture de tout les fichiers dans les dossiers Jalralor
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Me.Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' After CloseAllFilesInJalralorFolders succeeds, readyState still holds the
                ' common tasks' state. It is returned here, so the edit-mode check, the settings
                ' restore and MyBase.TestComplete are skipped on that path.
                Return readyState
            End If

            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '//Ferme les nouveaux fichiers et les fichiers du dossier template
            My.Component.TestComplete.CloseNewFiles()

            '//Fermes les autres fichiers si existants dans Office JALRALOR ayant le meme nom que le fichier template et si ils ont ete modifies
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before the user's settings are restored.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '//Restauration des parametres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            '//Fermeture de tout les fichiers dans les dossiers Jalralor
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Me.Resources), Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Alors erreur.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x5124_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "ProcessExcelHelp"

    ''' <summary>
    ''' Recherche le processus de la fenêtre d'aide. Renvoie True si la fenêtre d'aide est affichée.
    ''' </summary>
    ''' <param name="resources">Resources</param>
    ''' <param name="oProcess">Tableau oProcesses</param>
    ''' <param name="oProcessHelp">oProcessHelp</param>
    ''' <returns>Retourne True si le processus de la fenêtre d'aide est trouvé, et False sinon.</returns>
    Function ProcessExcelHelp(ByVal resources As Base.V1.ResourceManager, ByVal oProcess() As Process, Optional ByRef oProcessHelp As Process = Nothing) As Boolean
        Dim i%
        TraceHelp.DebutTrace(Me.GetType.ToString, "ProcessExcelHelp")
        Try
            ' The array passed in is replaced by a fresh process list, so the answer reflects
            ' the processes running at this moment and not the snapshot the caller took.
            oProcess = Process.GetProcesses
            ' An empty process list skips the loop and returns False.
            For i = 0 To oProcess.Length - 1
                ' on compare le nom et le titre de la fenêtre du process
                If oProcess(i).ProcessName = "CLVIEW" AndAlso oProcess(i).MainWindowTitle = Me.Resources.GetStringValue("Var_FenAide") Then ' Fenêtre Aide
                    ' Only the first matching process is kept. The reference reaches the
                    ' caller only when a third argument is passed: InitComplete passes
                    ' Me.oProcessHelp, Test passes none.
                    oProcessHelp = oProcess(i)
                    ' Si process trouvé, alors on renvoie True
                    TraceHelp.FinTrace(Me.GetType.ToString, "ProcessExcelHelp", "True")
                    Return True
                End If
            Next
            ' Si process non trouvé, alors on renvoie False
            TraceHelp.FinTrace(Me.GetType.ToString, "ProcessExcelHelp", "False")
            Return False
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ProcessExcelHelp")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la récupération de la référence au classeur de travail de l'AU en cours", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x5124_ProcessExcelHelp_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "ProcessExcelHelp")
            Throw waex
        End Try
    End Function
#End Region

#End Region

#Region "Private"

#End Region

End Class
