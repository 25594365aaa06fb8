Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop

''' <summary>
''' This unit runs the phases in order: PreInit saves the user's settings, Init copies and opens the
''' workbook, InitComplete prepares it, PreTest validates state, Test grades, and TestComplete
''' closes files and restores settings.
''' </summary>
Friend Class AU4x5312
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One consecutive number per phase. A reported error number alone shows where the failure
    ''' happened.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5312_PreInit_Error = 2180393
        AU4x5312_Init_Error = 2180394
        AU4x5312_InitComplete_Error = 2180395
        AU4x5312_PreTest_Error = 2180396
        AU4x5312_Test_Error = 2180397
        AU4x5312_TestComplete_Error = 2180398
        AU4x5312_CountVBreaksManual_Error = 2180399
    End Enum

    'Declare les variables
    Private pioUserParameters As Tools.UserParameters

#Region "Constructeur"

    'Constructeur
    Public Sub New()
    End Sub

#End Region

#Region "Proriétés génériques"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    'Propriété Paths
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The CType fails if the shared field holds an object of another type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes génériques"

    ''' <summary>
    ''' Pré-Initialisation de la classe
    ''' Avant exécution du programme d'installation (contrôle de l'existence et de la bonne installation de l'outil)
    ''' </summary>
    ''' <returns>Etat de préparation de la classe</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Debut des traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        'Initialisation
        Try
            Dim ReadyState As AssignedUnit.ReadyState

            'Vérifie si l'application est valide
            ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' The first non-Ok state is returned as it is, and every later step is skipped.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                'Fin
                Return ReadyState
            End If

            'Effectuer les taches communes 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramètres utilisateur dans un fichier XML
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch e1 As WindowsApplicationException
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Fin
            Throw
        Catch ex As Exception
            ' Only unexpected exceptions are wrapped. A WindowsApplicationException is rethrown
            ' unchanged above so its own ErrorNumber survives.
            Dim e2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The number identifies both this class and the phase that failed.
            e2.ErrorNumber = enuExceptionNumber.AU4x5312_PreInit_Error
            Trace.TraceError("Error : " & e2.ToString)
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Fin
            Throw e2
        End Try
        'Fin des traces
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'Fin
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' Execution du programme d'installation
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim FileInfos As Base.Component.FileInfos
        Dim FolderInfos As Base.Component.FolderInfos
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Debut des traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Initialisation
        Try

            'Declare FolderInfos 
            FolderInfos = New Base.Component.FolderInfos
            'Source Folder contient le chemin du fichier source 
            FolderInfos.SourceFolder = Paths.SourceFilePath
            'Déclare le dossier de destination contenant les fichiers de l'utilisateur 
            FolderInfos.DestinationFolder = Paths(Resources)
            'Déclare FilesInfos contenant le nom du fichier à copier  
            FileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Ajoute FilesInfos à la  liste des fichiers à copier 
            FolderInfos.FileInfosList.Add(FileInfos)

            '----------------- Code Spécifique Desktop -----------------

            'Vérifie que le fichier source avec le chemin complet existe bien dans le répertoire source Et que le fichier cible n'existe pas dans le répertoire cible 
            'Si c'est le cas, copie et écrase en lecture seule dans le répertoire cible 
            Base.Component.FileSystem.FileCopy(FolderInfos)

            ' Ouvre le classeur de l'exercice
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' Définit ce document comme actif
            oWb.Activate()

            ' Agrandit la fenêtre
            If oWb IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            '----------------- Fin Code Spécifique Desktop -----------------

            'Effectuer les taches finales: Supprime le dossier temporaire, et change le nom du fichier source (Nom + nom user)
            My.Component.Init.FinalTasks(Resources, _
                                         Paths.SourceFilePath, _
                                         IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch e1 As WindowsApplicationException
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Fin
            Throw
        Catch ex As Exception
            Dim e2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e2.ErrorNumber = enuExceptionNumber.AU4x5312_Init_Error
            Trace.TraceError("Error : " & e2.ToString)
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Fin
            Throw e2
        Finally
            ' Only the references are cleared here. The copied files and the open workbook are
            ' left as they are.
            FileInfos = Nothing
            FolderInfos = Nothing

            '----------------- Code Spécifique Desktop -----------------

            oWb = Nothing

            '----------------- Fin Code Spécifique Desktop -----------------

        End Try
        'Fin des traces
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'Fin
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Réalise l'initialisation avancée de la classe (après duplication des fichiers)
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim Ranges As Object(,)
        Dim oComments As Object(,)
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        'Debut des traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        'Initialisation
        Try

            '----------------- Code Spécifique Desktop -----------------

            'Définit le classeur actif
            oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Créer des commentaires de références 
            ReDim oComments(0, 1)
            ' Each row holds a 1 and a cell address. The same pair, 1 and "N22", is what PreTest
            ' passes to IsCommentOK; keep both in sync.
            oComments(0, 0) = 1
            oComments(0, 1) = "N22"
            My.Component.InitComplete.CreateComment(Resources, oWb, oComments)

            'Sélectionner la cellule C1
            ReDim Ranges(0, 1)
            Ranges(0, 0) = 1
            Ranges(0, 1) = "C1"
            My.Component.InitComplete.ActiveCell(Resources, oWb, Ranges)

            ' Bloquer les volets
            My.Component.ApplicationManager.Application.ActiveWindow.FreezePanes = True

            ' Défile de 8 colonnes vers la droite
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(, , 8, )

            ' Définit la feuille active
            oSheet = oWb.Sheets(1)

            ' Définit les colonnes à répéter à gauche des pages
            oSheet.PageSetup.PrintTitleColumns = "$A:$B"

            ' Sauvegarde le classeur actif
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            '----------------- Fin Code Spécifique Desktop -----------------

        Catch e1 As WindowsApplicationException
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Fin
            Throw
        Catch ex As Exception
            Dim e2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e2.ErrorNumber = enuExceptionNumber.AU4x5312_InitComplete_Error
            Trace.TraceError("Error : " & e2.ToString)
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Fin
            Throw e2
        Finally
            'Libère de la mémoire

            '----------------- Code Spécifique Desktop -----------------

            oWb = Nothing
            oSheet = Nothing

            '----------------- Fin Code Spécifique Desktop -----------------
        End Try
        'Fin des traces
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'Fin
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Réalise le pré-test 
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Initialisation
        Dim ReadyState As AssignedUnit.ReadyState
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Debut des traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each pre-test check returns its own state at the first failure. The order decides
            ' which message the learner sees.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'Fin
                Return ReadyState
            End If

            '----------------- Code Spécifique Desktop -----------------

            'Mettre l'application active
            My.Component.ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'Fin
                Return ReadyState
            End If

            ' This path must resolve to the file Init copied and opened. Both use Paths(Resources)
            ' and the File_DestinationName_1 resource.
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, oWb, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'Fin
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'Fin
                Return ReadyState
            End If


            ' Checks that the exercise workbook is the active one. Test reads ActiveWorkbook and
            ' ActiveWindow, not a workbook found by name.
            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWb)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'Fin
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWb)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'Fin
                Return ReadyState
            End If

            ' Vérifie si le nom des feuilles est correcte
            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWb)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'Fin
                Return ReadyState
            End If

            ' Must match the comment InitComplete creates. A change to the cell there must be
            ' repeated here.
            ReadyState = My.Component.PreTest.IsCommentOK(Resources, oWb, 1, "N22")
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'Fin
                Return ReadyState
            End If

            '----------------- Fin Code Spécifique Desktop -----------------

        Catch e1 As WindowsApplicationException
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Fin
            Throw
        Catch ex As Exception
            Dim e2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e2.ErrorNumber = enuExceptionNumber.AU4x5312_PreTest_Error
            Trace.TraceError("Error : " & e2.ToString)
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Fin
            Throw e2
        Finally
            'Libère de la mémoire

            '----------------- Code Spécifique Desktop -----------------

            oWb = Nothing

            '----------------- Fin Code Spécifique Desktop -----------------
        End Try
        'Fin des traces
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'Fin
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        'Initialisation
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' Holds the number of manual vertical breaks only. Automatic breaks are never included.
        Dim iCount As Integer = 0

        ' Created before the Try, so the caller's ByRef result is always a new object, even when
        ' an exception follows.
        result = New Interfaces.AssignedUnit.Result
        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Debut des traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            '----------------- Code Spécifique Desktop -----------------

            ' Définit la feuille active
            oSheet = oWb.Sheets(1)

            ' Vérifie si l'aperçu des sauts de page est activé
            If Not (My.Component.ApplicationManager.Application.ActiveWindow.View = Microsoft.Office.Interop.Excel.XlWindowView.xlPageBreakPreview) Then
                ' A wrong answer is still a completed test. The state stays Ok and the score with
                ' its message carries the result.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                'Fin
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Vérifie que l'utilisateur n'a aucun saut de page horizontale 
            If oSheet.HPageBreaks.Count <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                'Fin
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Compte les saut de pages manuels
            iCount = CountVBreaksManual(oSheet)
            ' Vérifie que l'utilisateur n'a aucun saut de page 
            If iCount = 0 Then
                ' Also reached when the sheet has only automatic vertical breaks.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                'Fin
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Vérifie que l'utilisateur a plus d'un saut de page
            If iCount > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                'Fin
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Vérifie si l'utilisateur a bien déplacé le saut de page
            If CType(oSheet.Columns.Item(13), Microsoft.Office.Interop.Excel.Range).PageBreak <> Microsoft.Office.Interop.Excel.XlPageBreak.xlPageBreakManual Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                'Fin
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

            '----------------- Fin Code Spécifique Desktop -----------------

        Catch e1 As WindowsApplicationException
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Fin
            Throw
        Catch ex As Exception
            Dim e2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e2.ErrorNumber = enuExceptionNumber.AU4x5312_Test_Error
            Trace.TraceError("Error : " & e2.ToString)
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Fin
            Throw e2
        Finally
            'Libère de la mémoire

            '----------------- Code Spécifique Desktop -----------------
            oWb = Nothing
            oSheet = Nothing

            '----------------- Fin Code Spécifique Desktop -----------------
        End Try
        'Fin des traces
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        'Fin
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Methode permettant le 'Nettoyage' des traces ou autres
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Ouverture des traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        'Initialisation
        Try
            Dim ReadyState As AssignedUnit.ReadyState

            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' An Issue from the common tasks still closes the confirmation, report and result
                ' files. If that close fails, its state is returned instead of the original one.
                If ReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    'Ferme tous les fichiers inutiles (Confirmation, rapport et fichier de résultat)
                    Dim ReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' This state replaces the Issue state and goes back to the caller.
                    If ReadyState2.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        'Fin des traces
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        'Fin
                        Return ReadyState2
                    End If
                End If
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'Fin
                Return ReadyState
            End If

            ' Checked again at this point, since the learner may be editing a cell when grading
            ' ends. Closing files comes only after it passes.
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'Fin
                Return ReadyState
            End If

            '----------------- Code Spécifique Desktop -----------------

            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close other files
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'Fin
                Return ReadyState
            End If

            '----------------- Fin Code Spécifique Desktop -----------------

            'Récupère les paramètres utilisateur dans le fichier XML
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Ferme tous les fichiers inutiles (Confirmation, rapport et fichier de résultat)
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin des traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'Fin
                Return ReadyState
            End If

        Catch e1 As WindowsApplicationException
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Fin
            Throw
        Catch ex As Exception
            Dim e2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e2.ErrorNumber = enuExceptionNumber.AU4x5312_TestComplete_Error
            Trace.TraceError("Error : " & e2.ToString)
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Fin
            Throw e2
        End Try
        'Fin des traces
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'Fin
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes spécifiques"

    ''' <summary>
    ''' Compte les sauts de page verticaux manuels
    ''' </summary>
    ''' <returns>Retourne le nombre </returns>
    Private Function CountVBreaksManual(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Integer
        ' Reassigned on each pass of the loop and cleared in Finally.
        Dim oPageBreak As Microsoft.Office.Interop.Excel.VPageBreak = Nothing
        Dim iCount As Integer = 0

        'Debut des traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "CountVBreaksManual")

        Try
            ' Effectuer une boucle sur la collection des sauts de page verticaux de la feuille
            For i As Integer = 1 To oSheet.VPageBreaks.Count
                ' Défini la valeur d'un saut de page
                oPageBreak = oSheet.VPageBreaks.Item(i)

                ' Vérifie si le saut de page est manuel
                If oPageBreak.Type = Microsoft.Office.Interop.Excel.XlPageBreak.xlPageBreakManual Then
                    ' Only manual breaks raise the count. With one manual break among several
                    ' automatic ones the result is 1.
                    iCount = iCount + 1
                End If
            Next i
        Catch e1 As WindowsApplicationException
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "CountVBreaksManual")
            'Fin
            Throw
        Catch ex As Exception
            Dim e2 As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction GroupRow du point : " & Me.GetType.ToString, ex)
            e2.ErrorNumber = enuExceptionNumber.AU4x5312_CountVBreaksManual_Error
            Trace.TraceError("Error : " & e2.ToString)
            'Fin des traces
            TraceHelp.FinTrace(Me.GetType.ToString, "CountVBreaksManual")
            'Fin
            Throw e2
        Finally
            'Libère de la mémoire
            oPageBreak = Nothing
        End Try
        'Fin des traces
        TraceHelp.FinTrace(Me.GetType.ToString, "CountVBreaksManual", "iCount")
        'Fin
        Return iCount
    End Function

#End Region

End Class
