Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Imports System.Runtime.InteropServices
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel

''' <summary>
''' Class définissant l'activitée : AU4x5610
''' </summary>
''' <remarks></remarks>
Friend Class AU4x5610
    Inherits AssignedUnitModel

#Region "Membres"

    ''' <summary>
    ''' Interface stoquant les données de l'utlisateur
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Guid de l'activité assignée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'Retourne le Guid de l'UA
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Chemin du répertoire source que doit manager le composant
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            'Affectation de la propriété
            Me.pioPaths = value
        End Set
        Get
            'Retourne la propriété
            Return CType(Me.pioPaths, Component.Paths)
        End Get
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Numéros d'erreur de la classe AU4x5610
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' Erreur durant la phase de pré-initialisation de la classe AU4x5610
        ''' </summary>
        ''' <remarks></remarks>
        AU4x5610_PreInit_Error = 2180019

        ''' <summary>
        ''' Erreur durant la phase d'initialisation de la classe AU4x5610
        ''' </summary>
        ''' <remarks></remarks>
        AU4x5610_Init_Error = 2180020

        ''' <summary>
        ''' Erreur durant la phase d'initialisation du poste de travail de la classe AU4x5610
        ''' </summary>
        ''' <remarks></remarks>
        AU4x5610_InitComplete_Error = 2180021

        ''' <summary>
        ''' Erreur durant la phase de post-initialisation de la classe AU4x5610
        ''' </summary>
        ''' <remarks></remarks>
        AU4x5610_PreTest_Error = 2180022

        ''' <summary>
        ''' Erreur durant la phase de test de la classe AU4x5610
        ''' </summary>
        ''' <remarks></remarks>
        AU4x5610_Test_Error = 2180023

        ''' <summary>
        ''' Erreur durant la phase de post-test de la classe AU4x5610
        ''' </summary>
        ''' <remarks></remarks>
        AU4x5610_TestComplete_Error = 2180024

    End Enum

    ''' <summary>
    ''' Réalise les différentes actions nécessaires avant l'initialisation de l'UA (sauvegarde de l'utilisateur, …)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        'Traitement
        Try

            Dim moReadyState As ReadyState
            'Vérifie si l'application active est la bonne
            moReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            'Test si on peut continuer
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' Returning here skips SaveParamUser, so pioUserParameters stays Nothing.
                ' TestComplete still passes that value to RestoreParamUser.
                Return moReadyState
            End If

            'Traitement
            'Réalise les actions génériques
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            'Sauvegarde du paramètre utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Renvoi à l'appelant
            Throw
        Catch ex As Exception
            ' A WindowsApplicationException is rethrown unchanged, so its own error number is
            ' kept. Any other exception is wrapped with this phase's number.
            Dim moEx As WindowsApplicationException
            moEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x5610_PreInit_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & moEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw moEx
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'Renvoie le résultat
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Réalise les différents action nécessaires avant que l'apprenant arrive sur le poste de travail (chargement des fichiers, …)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        Dim moWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        'Traitement
        Try
            'Déclaration des variables
            Dim moFileInfos As FileInfos
            Dim moFolderInfos As FolderInfos

            moFolderInfos = New FolderInfos

            'Complète l'instance de l'objet FolderInfos :
            'le dossier source correspond au dossier de référence du contexteressource
            moFolderInfos.SourceFolder = Paths.SourceFilePath
            ' le dossier destination de correpond au dossier de destination défini par la méthode GetDestinationPath
            moFolderInfos.DestinationFolder = Paths(Resources)

            ' Only one file is copied. The same File_DestinationName_1 resource builds the
            ' path opened here and the path checked in PreTest.
            moFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            moFolderInfos.FileInfosList.Add(moFileInfos)

            'Lance la copie de fichiers
            FileSystem.FileCopy(moFolderInfos)

            'Ouverture du Workbook dans Excel
            moWb = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(moFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating makes this workbook the ActiveWindow minimised below and the
            ' ActiveWorkbook used by InitComplete.
            moWb.Activate()

            'Réduit la fenetre Excel pour que l'application cliente de l'exercice apparaisse
            If Not moWb Is Nothing Then
                ' Minimises the parent window. 
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized
            End If

            'Réalise les actions génériques
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Renvoi à l'appelant
            Throw
        Catch ex As Exception
            Dim moEx As WindowsApplicationException
            moEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x5610_Init_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & moEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw moEx
        Finally
            ' This clears only the local reference. The workbook stays open in Excel for the
            ' later phases.
            moWb = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'Renvoie le résultat
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Réalise les différents action dès que l'apprenant arrive sur le poste de travail (chargement des propriétés, 
    ''' du fichier source, affichage de l'interface, …)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        'Déclaration des variables
        Dim moWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        'Traitement
        Try

            ' The outer Try only has a Finally, so the workbook reference is cleared even when
            ' the inner Catch rethrows.
            Try

                'déclaration des variables
                Dim aStartingPoints(,) As Object
                Dim aCommentaires(,) As Object

                ' InitComplete works on whichever workbook is active, so it relies on Init
                ' having activated the copied file.
                moWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

                ' The same pair (1, "K79") is passed to IsCommentOK in PreTest. Change both
                ' together, or PreTest will reject the learner's workbook.
                aCommentaires = {{1, "K79"}}
                My.Component.InitComplete.CreateComment(Me.Resources, moWorkBook, aCommentaires)

                aStartingPoints = {{1, "A1"}}
                ' The workbook is saved afterwards so that the comment and the starting cell
                ' are kept in the copy the learner opens.
                My.Component.InitComplete.ActiveCell(Me.Resources, moWorkBook, aStartingPoints)

                'Sauvegarde du fichier
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As WindowsApplicationException
                'Trace de l'erreur
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                moEx.ErrorNumber = enuExceptionNumber.AU4x5610_InitComplete_Error
                'Trace de l'erreur
                Trace.TraceError("Error : " & moEx.ToString)
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw moEx
            End Try
        Finally
            moWorkBook = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'Renvoi du résultat
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' réalise les différentes actions avant que l'apprenant ne lance le test (enregistrement du ficheir, …)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        'Traitement
        Dim moReadyState As ReadyState
        Dim moWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' Each check returns the first non-Ready state it gets, so the later checks do not
        ' run. The sheet checks use moWorkBook as GetWorkBook left it.
        Try

            'Realise les actions génériques
            moReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            'Test la réussite de l'action et agit en fonction du résultat
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            'Traitement
            'Focus sur l'application
            My.Component.ApplicationManager.Activate()

            ' Edit mode is checked after the application has been brought to the front.
            moReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            'Test la réussite de l'action et agit en fonction du résultat
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            'Traitement
            'Ouvre et récupère le fichier bitmap
            moReadyState = My.Component.PreTest.GetWorkBook( _
                Me.Resources, _
                moWorkBook, _
                Path.GetFullPath(Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            'Test la réussite de l'action et agit en fonction du résultat
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            'Vérifie que le fichier est masqué (il peut avoir été démasqué en mode debug)
            moReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            'Vérifie que le bitmap est toujours actif et réactive la feuille si nécessaire
            moReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, moWorkBook)
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            'Check le nombre de feuille
            moReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, moWorkBook)
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            'Vérifie le nom des feuilles
            moReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, moWorkBook)
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            'Check que les commentaires n'ont pas été modifié dans le workbook
            moReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, moWorkBook, 1, "K79")
            ' Must match the comment pair (1, "K79") created in InitComplete.
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Renvoi à l'appelant
            Throw
        Catch ex As Exception
            Dim moEx As WindowsApplicationException
            moEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x5610_PreTest_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & moEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw moEx
        Finally

            ' Clears only the local reference. The workbook is closed later, in TestComplete.
            moWorkBook = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'renvoi le résultat
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Réalise les actions de test (appel des assertions, …)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Declaration des variables
        Dim moWb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' Test reads the active workbook, not the file opened by path in PreTest. It relies on
        ' the exercise workbook still being active, and Sheets(1) is its first sheet.
        Dim moWs As Microsoft.Office.Interop.Excel.Worksheet = CType(moWb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
        Dim moRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim moComon As Tools.Common = New Tools.Common
        Dim msSum As String = ""
        Dim mnIndice, i As Integer

        mnIndice = 0
        i = 0

        'Traitement
        Try

            ' A new Result is assigned before any check, so each return path leaves the caller
            ' with a filled score and message.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            'Vérification de la formule de la cellule i13
            moRange = moWs.Range("i13")

            ' For an empty cell Formula gives "", which reaches the first branch. A constant
            ' value gives its text and fails the function-token test instead.
            msSum = moRange.Formula.ToString
            ' Removes "+" and "$" and turns ";" into ",", so absolute references and either
            ' argument separator compare the same. For example, "=+DSUM($A$4:$F$20;...)"
            ' becomes "=DSUM(A4:F20,...)".
            msSum = msSum.Replace("+", "").Replace("$", "").Replace(";", ",")

            If msSum = "" Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", Me.Resources.GetStringValue("Html_Response_A"))
                Return New ReadyState(EnuReadyState.Ok)

            Else

                ' The token is searched anywhere in the formula, but only its length is kept
                ' for the offsets used further down.
                If msSum.IndexOf(Me.Resources.GetStringValue("Var_Function")) <> -1 Then
                    mnIndice = Me.Resources.GetStringValue("Var_Function").Length
                End If

                ' When both tokens are present, this check runs last, so Var_Function1's
                ' length is the one used.
                If msSum.IndexOf(Me.Resources.GetStringValue("Var_Function1")) <> -1 Then
                    mnIndice = Me.Resources.GetStringValue("Var_Function1").Length
                End If

                ' Zero means neither function token was found.
                If mnIndice = 0 Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", Me.Resources.GetStringValue("Html_Response_B"))
                    Return New ReadyState(EnuReadyState.Ok)

                Else

                    ' A formula Tools.Common reports as an error gets the same message B as a
                    ' formula with no function token.
                    If moComon.isErrorFormula(moRange, Me.Resources) = True Then

                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
                        'Trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", Me.Resources.GetStringValue("Html_Response_B"))
                        Return New ReadyState(EnuReadyState.Ok)

                    Else

                        ' The offsets here use only the token's length, not where IndexOf
                        ' found it, so the checks assume the token starts at index 0 and is
                        ' followed by one character. For example, with mnIndice = 4 the range
                        ' is read from index 5 to 10. Only the 6-character ranges A4:F20 and
                        ' A4:F19 are accepted.
                        If Mid(msSum, mnIndice + 2, 6) <> "A4:F20" And Mid(msSum, mnIndice + 2, 6) <> "A4:F19" Then

                            result.Score = 0
                            result.Message = Me.Resources.GetStringValue("Html_Response_C")
                            'Trace
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", Me.Resources.GetStringValue("Html_Response_C"))
                            Return New ReadyState(EnuReadyState.Ok)

                        Else

                            ' Right returns the whole string when it is shorter than the
                            ' count, so this check cannot throw. The last argument is accepted
                            ' as either a name ending in "Criteria)" or the range H1:I3.
                            If Right(msSum, 9) <> "Criteria)" And Right(msSum, 6) <> "H1:I3)" Then

                                result.Score = 0
                                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                                'Trace
                                TraceHelp.FinTrace(Me.GetType.ToString, "Test", Me.Resources.GetStringValue("Html_Response_D"))
                                Return New ReadyState(EnuReadyState.Ok)

                            Else

                                i = Me.Resources.GetStringValue("Var_Total").Length

                                ' Shortens i so that the Var_Total comparison does not read
                                ' past the end of the formula. For example, with mnIndice = 4,
                                ' Var_Total 8 characters long and a formula 18 characters
                                ' long, 4 + 9 + 8 = 21 > 18, so i = 18 - 13 = 5.
                                If mnIndice + 9 + i > msSum.Length Then
                                    ' If the formula is shorter than mnIndice + 9, i becomes
                                    ' negative and the Substring in the next condition throws.
                                    i = msSum.Length - (mnIndice + 9)
                                End If

                                ' VB "And" does not short-circuit, so every Substring in this
                                ' condition runs even when an earlier comparison has already
                                ' decided the result. An out-of-range index in any of them
                                ' throws.
                                If msSum.Substring((mnIndice + 7), 2) <> ",," And msSum.Substring((mnIndice + 7), 4) <> ",F4," _
                                And msSum.Substring((mnIndice + 7), 4) <> ",I1," And msSum.Substring((mnIndice + 7), 3) <> ",6," _
                                And msSum.Substring((mnIndice + 9), i).ToLower <> Me.Resources.GetStringValue("Var_Total").ToLower Then

                                    result.Score = 0
                                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                                    'Trace
                                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", Me.Resources.GetStringValue("Html_Response_D"))
                                    Return New ReadyState(EnuReadyState.Ok)

                                End If

                            End If

                        End If

                    End If

                End If

            End If

            ' Reached only when every check above has passed. Every failing branch returns
            ' with a score of 0.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Renvoi à l'appelant
            Throw
        Catch ex As Exception
            Dim moEx As WindowsApplicationException
            moEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x5610_Test_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & moEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw moEx
        Finally
            moWb = Nothing
            moWs = Nothing
            moRange = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        'Renvoi le résultat
        Return New ReadyState(EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Réalise les différentes actions après que l'apprenant ait finit de réaliser le test (fermeture du fichier, 
    ''' récupération du score, …)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        'Traitement
        Try

            'Realise les actions génériques
            Dim moReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Teste la réussite de l'action si erreur alors trace et renvoie le résultat
            If moReadyState.ReadyState <> EnuReadyState.Ok Then

                ' Si erreurs critiques
                If moReadyState.ReadyState = EnuReadyState.None Then
                    ' Ferme et efface les fichiers
                    Dim moCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)

                    ' On a critical error the files are closed first. If that close fails, its
                    ' state is returned instead of the original error.
                    If moCloseReadyState.ReadyState <> EnuReadyState.Ok Then
                        'Trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return moCloseReadyState
                    End If

                End If

                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' For non-critical states, the original non-Ready state is returned without
                ' closing anything.
                Return moReadyState

            End If

            'Vérifie que le composant est éditable
            moReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            'Test la réussite de l'action et agit en fonction du résultat
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return moReadyState
            End If

            'Traitement
            'Ferme le fichier associé à l'exercice
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            'Ferme les autres fichiers souvent crées par l'exercice
            moReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            'Test la réussite de l'action et agit en fonction du résultat
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return moReadyState
            End If

            ' The result of this call is not checked. It runs after the working file and the
            ' other files are closed, using the parameters saved in PreInit.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'Vérifie qu'il n'y a plus de fichier ouvert dans un répertoire de travail de l'UA.
            ' Pour toute erreur critique
            moReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            ' Test la réussite de l'action et agit en fonction du résultat
            If moReadyState.ReadyState <> EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' This final check runs after the settings are restored, so a failure here
                ' does not undo the restore.
                Return moReadyState
            End If

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Renvoi à l'appelant
            Throw
        Catch ex As Exception
            Dim moEx As WindowsApplicationException
            moEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x5610_TestComplete_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & moEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw moEx
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'Renvoie le résultat
        Return MyBase.TestComplete
    End Function

#End Region

End Class
