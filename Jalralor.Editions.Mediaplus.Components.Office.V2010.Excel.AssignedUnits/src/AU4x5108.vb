Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

''' <summary>
''' One exercise step. Init copies and opens the practice workbook. InitComplete adds cell comments
''' and records a baseline save time. PreTest checks the workbook state. Test scores 100 or 0.
''' TestComplete closes workbooks and restores the settings saved in PreInit.
''' </summary>
Class AU4x5108
    Inherits AssignedUnitModel
    '----------------------------------------------------------------------------------------------------
    '   Déclaration des variables internes et constantes
    '----------------------------------------------------------------------------------------------------
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' This is the file's last-write time right after the save in InitComplete. Test requires a
    ''' later time.
    ''' </summary>
    Private DateTimeDepart As DateTime

    '----------------------------------------------------------------------------------------------------
    '   Déclaration de la classe
    '----------------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' The values are consecutive from 2179378. For example, Init_Error is 2179379 and
    ''' GetWorkBook108_Error is 2179384. Inserting a member shifts every number after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5108_PreInit_Error = 2179378
        AU4x5108_Init_Error
        AU4x5108_InitComplete_Error
        AU4x5108_PreTest_Error
        AU4x5108_Test_Error
        AU4x5108_TestComplete_Error
        AU4x5108_GetWorkBook108_Error
    End Enum

#Region "Methodes"

    ''' <summary>
    '''     Gère la pré-initialisation de l'AU
    ''' </summary>
    ''' <returns>Un objet ReadyState indiquant si la tache s'est terminée correctement ou non</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' vérifie si c'est un système d'exploitation valide et si l'application Excel est installée
            Dim s = My.Component.PreInit.IsValidApplication(Resources)
            ' On this early return the user settings are not saved, and pioUserParameters keeps
            ' whatever it held before.
            If s.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return s
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'sauvegarde paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as is, so its own ErrorNumber is kept. Any
            ' other exception is wrapped with this method's number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim nouvelleEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            nouvelleEx.ErrorNumber = enuExceptionNumber.AU4x5108_PreInit_Error
            Trace.TraceError("Error : " + nouvelleEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw nouvelleEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit runs only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    '''     Gère l'initialisation de l'AU
    ''' </summary>
    ''' <returns>Un objet ReadyState indiquant si la tache s'est terminée correctement ou non</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Déclaration  Paramètres:
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oFoldersInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        ' écriture dans les fichiers de trace du début d'exécution du code de la méthode
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            'Initialise paramètres communs
            oFoldersInfos = New Client.Plugin.Base.Component.FolderInfos()
            oFoldersInfos.SourceFolder = Paths.SourceFilePath()
            oFoldersInfos.DestinationFolder = Paths(Resources)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)

            'Copy fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)
            ' This opens the copy in the destination folder, not the source file.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()
            If oWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'Execute action de nettoyage
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim nouvelleEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            nouvelleEx.ErrorNumber = enuExceptionNumber.AU4x5108_Init_Error
            Trace.TraceError("Error : " + nouvelleEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw nouvelleEx
        Finally
            ' Only the local references are cleared. The workbook stays open in Excel for the
            ' exercise.
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    '''     Gère la post-initialisation de l'AU
    ''' </summary>
    ''' <returns>Un objet ReadyState indiquant si la tache s'est terminée correctement ou non</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration variables internes
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oActivateCellInfos(,) As Object
        Dim oCommentCelInfos(,) As Object
        ' écriture dans les fichiers de trace du début d'exécution du code de la méthode
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' modifie la valeur d'une cellule ou commentaire d'une cellule
            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each row pairs a number with a cell address. PreTest checks for comments at D11 on
            ' sheets 1 and 2, so keep these rows and those checks in step.
            oCommentCelInfos = New [Object](,) {{1, "D11"}, {2, "D11"}}
            ' The comments are created before the save below, so they are written to the file. The
            ' file time read right after that save is the baseline that Test compares against,
            ' which means a later save by the learner is needed to pass.
            My.Component.InitComplete.CreateComment(Resources, oWorkBook, oCommentCelInfos)
            ' enregistre le classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            'sauvegarde date de dernière modification
            DateTimeDepart = FileDateTime(My.Component.ApplicationManager.Application.ActiveWorkbook.FullName)
            ' insertion caractère dans cellule A3
            oWorkSheet = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' A3 is set to a space after the baseline time was taken. The workbook then holds
            ' unsaved changes, so Test scores 0 until the learner saves it again.
            oWorkSheet.Range("A3").Select()
            My.Component.ApplicationManager.Application.ActiveCell.Value = " "

            ' Valide la feuille ou le classeur de travail pour la suite de l'activité
            oActivateCellInfos = New [Object](,) {{2, "A1"}, {1, "A2"}}
            My.Component.InitComplete.ActiveCell(Resources, oWorkBook, oActivateCellInfos)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim nouvelleEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            nouvelleEx.ErrorNumber = enuExceptionNumber.AU4x5108_InitComplete_Error
            Trace.TraceError("Error : " + nouvelleEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw nouvelleEx
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    '''     Gère la pré-activation de l'AU
    ''' </summary>
    ''' <returns>Un objet ReadyState indiquant si la tache s'est terminée correctement ou non</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' écriture dans les fichiers de trace du début d'exécution du code de la méthode
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            result = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' on active l'application Excel
            My.Component.ApplicationManager.Activate()

            'Verrifie si le mode édition est activé
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' vérifie si le classeur de travail existe
            result = GetWorkBook108(Resources, oWorkBook, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Verifie si le classeur est caché
            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' vérifie si le classeur de travail est actif
            result = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' vérifie si le nombre de feuilles de travail est OK
            result = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' vérifie si le nom des feuilles de travail est OK
            result = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
            ' vérifie si la présence d'un commentaire dans la cellule D11 de la 1ère feuille de travail(total)
            result = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "D11")
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
            ' vérifie si la présence d'un commentaire dans la cellule D11 de la 2ème feuille de travail(total)
            result = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "D11")
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim nouvelleEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            nouvelleEx.ErrorNumber = enuExceptionNumber.AU4x5108_PreTest_Error
            Trace.TraceError("Error : " + nouvelleEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw nouvelleEx
        Finally
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    '''     Gère le test de l'AU
    ''' </summary>
    ''' <returns>Un objet ReadyState indiquant si la tache s'est terminée correctement ou non</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim dateTimeTest As DateTime
        ' The result is created before anything can fail, so the ByRef argument is never left
        ' Nothing when an exception escapes.
        result = New AssignedUnit.Result()
        ' récupère la référence au classeur actif
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' écriture dans les fichiers de trace du début d'exécution du code de la méthode
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' Three checks in a row: unsaved changes, wrong path, no save since the start. Any failure
        ' gives score 0 but still returns Ok, so a failed attempt is a result, not an error.
        ' If no workbook is active, reading Saved throws and surfaces as AU4x5108_Test_Error.
        Try

            'affecte le score
            If Not oWorkBook.Saved Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The comparison is case-insensitive. It uses the same folder and file name that Init
            ' opens from, so a workbook saved under another name or folder scores 0. Change both
            ' places together.
            If oWorkBook.FullName.ToLower() <> System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))).ToLower() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            dateTimeTest = FileDateTime(oWorkBook.FullName)
            ' Strictly later only. A file whose time equals the baseline taken in InitComplete
            ' counts as not saved by the learner and scores 0.
            If dateTimeTest <= DateTimeDepart Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim nouvelleEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            nouvelleEx.ErrorNumber = enuExceptionNumber.AU4x5108_Test_Error
            Trace.TraceError("Error : " + nouvelleEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw nouvelleEx
        Finally
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    '''     Gère la post-activation de l'AU
    ''' </summary>
    ''' <returns>Un objet ReadyState indiquant si la tache s'est terminée correctement ou non</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' écriture dans les fichiers de trace du début d'exécution du code de la méthode
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' When CommonTasks reports None, the exercise workbooks are closed
            ' before its state is returned, and a failure from that close is returned instead. Any
            ' other state that is not ready returns without closing anything.
            Dim state = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme tous les classeurs jalralorApp ouvert si on échoue le pré-test ou si on est sur l'AU
                    Dim resultclose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If resultclose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return resultclose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            'Verrifie si le mode édition est activé
            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            'ferme l'espace de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Ferme tous les classeurs ouvert potentiellement hors espace de travail
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamUser, so on this path the user settings
            ' saved in PreInit are not restored.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            'Restore params utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            'Ferme tous les classeurs jalralorApp ouvert si on échoue le pré-test ou si on est sur l'AU
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim nouvelleEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            nouvelleEx.ErrorNumber = enuExceptionNumber.AU4x5108_TestComplete_Error
            Trace.TraceError("Error : " + nouvelleEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw nouvelleEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' permet de récupérer le workBook de travail de l'AU4x5108
    ''' </summary>
    ''' <param name="resources">
    ''' information de ressource
    ''' </param>
    ''' <param name="oWorkBook">
    ''' classeur de travail à récupérer
    ''' </param>
    ''' <param name="sWorkBookName">
    ''' nom du classeur de travail
    ''' </param>
    ''' <returns> retourne un ReadyState avec un status et un message dans le cas 
    ''' d'affichage de boite de dialogue</returns>
    ''' <remarks>
    ''' </remarks>
    Function GetWorkBook108(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByRef oWorkBook As Microsoft.Office.Interop.Excel.Workbook, ByVal sWorkBookName As String) As AssignedUnit.ReadyState
        Dim messageBox As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetWorkBook108")
        Try
            With My.Component.ApplicationManager.Application
                For Each oWorkBook In .Workbooks
                    If oWorkBook.Name = sWorkBookName Then
                        Exit For
                    End If
                    ' Without this reset, the variable would still hold the last workbook after a
                    ' loop with no match, and the Nothing check below would pass. The loop
                    ' variable is the caller's ByRef argument, so a match is handed back through
                    ' it.
                    oWorkBook = Nothing
                Next
            End With
            ' With no workbook open, the loop leaves the value passed in untouched. PreTest passes
            ' Nothing, so the warning is shown in that case.
            If oWorkBook Is Nothing Then

                With messageBox
                    .Message = resources.GetStringValue("General_Message_C")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType().ToString(), "GetWorkBook108", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetWorkBook108")
            Throw
        Catch ex As Exception
            Dim nouvelleEx = New WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au classeur de travail de l'AU en cours" & Me.GetType().ToString(), ex)
            nouvelleEx.ErrorNumber = enuExceptionNumber.AU4x5108_GetWorkBook108_Error
            Trace.TraceError("Error : " + nouvelleEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetWorkBook108")
            Throw nouvelleEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "GetWorkBook108", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

End Class
