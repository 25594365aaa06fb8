Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports MsExcel = Microsoft.Office.Interop.Excel

Friend Class AU4x5113
    Inherits AssignedUnitModel


#Region "Enumerations"

    ''' <summary>
    ''' Each phase wraps unexpected exceptions in a WindowsApplicationException carrying its own
    ''' number from this list, so a logged number identifies the failing step. A
    ''' WindowsApplicationException raised by a helper is rethrown unchanged and keeps the helper's
    ''' number.
    ''' </summary>
    Private Enum enuExceptionNumber

        'PreInit
        ''Expected error  : /
        ''Unexpected error : /
        AU4x5113_PreInit_Error = 2179416

        ''Init
        ''Expected error  : /
        ''Unexpected error : /
        AU4x5113_Init_Error = 2179417

        ''InitComplete
        ''Expected error  : /
        ''Unexpected error : /
        AU4x5113_InitComplete_Error = 2179418

        ''PreTest
        ''Expected error  : /
        ''Unexpected error : /
        AU4x5113_PreTest_Error = 2179419

        ''Test
        ''Expected error  : /
        ''Unexpected error : /
        AU4x5113_Test_Error = 2179420

        ''TestComplete
        ''Expected error  : /
        ''Unexpected error : /
        AU4x5113_TestComplete_Error = 2179421

        'FormatFormulaD5
        'Expected error  : /
        'Unexpected error : /
        AU4x5113_FormatFormulaD5_Error = 2179422

        'CellSourceFormulaOK
        'Expected error  : /
        'Unexpected error : /
        AU4x5113_CellSourceFormulaOK_Error = 2179423

    End Enum

#End Region

#Region "Membres privés"

    ''' <summary>
    ''' Set by SaveParamUser in PreInit and passed to RestoreParamUser in TestComplete. It stays
    ''' Nothing when PreInit returns early at the application check.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.UserParameters

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Accès à Component.Paths
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths only when accessed through this type. Code that holds
            ' the base type gets the base property. DirectCast throws InvalidCastException if
            ' pioPaths holds any other type.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Méthode de pré-init de l'unité
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Etape 1 : Verifie si l'OS contient Excel 2010, 2013 ou 2003 et si le service pack est ok
            Dim state = My.Component.PreInit.IsValidApplication(Resources)
            ' On a non-OK state, CommonTasks and SaveParamUser do not run, so no user settings are
            ' saved for this run.
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state 'Si = ko, l'utilisateur a été renvoyé vers le choix du SP, on ferme.
            End If

            'Etape 2 : Verifie qu'il n'y a pas d'autre processus Excel lancé dans la session
            'Excute les commandes generales d'initialisation.
            'Supprime les elements de registre excel, ferme excel s'il est ouvert, affiche le type de module, 
            'les XP pour affichage differents
            'Verifie que les formats d'enregistrements et que le fichier n'existe pas déja.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des parametres utilisateurs 
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim waex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5113_PreInit_Error} : Trace.TraceError("Error : " & waex.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw waex
        End Try
        ' MyBase.PreInit is reached only when every step succeeded. Early returns pass back the
        ' failing state instead.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'Siginfique que le preInit s'est effectué sans erreur
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Méthode d'initialisation de l'unité
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'fichier source
        Dim oSourceFilePath As FileInfos
        Dim oFoldersInfos As FolderInfos
        Dim oWorkbook As MsExcel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Etape 1 : Copie du fichier excel dans le dossier associé a l'unité
        Try

            oFoldersInfos = New FolderInfos()
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Resources)
            ' The copy is renamed to File_DestinationName_1. Init, PreTest (GetWorkBook and
            ' IsWorkBookHide) all build the workbook path from that same key, so they must stay in
            ' step.
            oSourceFilePath = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oSourceFilePath)
            ' The copy must finish before Workbooks.Open, which opens the file in the destination
            ' folder, not the source.
            FileSystem.FileCopy(oFoldersInfos)

            'ouverture du fichier Excel en lecture/écriture
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'affichage de l'appli selon la casse
            oWorkbook.Activate()
            If Not (oWorkbook Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsExcel.XlWindowState.xlMaximized
            End If

            'final tasks ...
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim waex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5113_Init_Error} : Trace.TraceError("Error : " & waex.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw waex
        Finally
            ' This only drops the local references. The workbook stays open in Excel for the
            ' learner.
            oWorkbook = Nothing
            oSourceFilePath = Nothing
            oFoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init runs only after the copy, the open and FinalTasks all succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Méthode d'initComplete de l'unité
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim oWorkbook As MsExcel.Workbook = Nothing
        Dim oComments(,) As Object
        Dim oSelectedCells(,) As Object
        Try
            ' This relies on the workbook opened in Init still being the active one.
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'creation des commentaires
            oComments = New Object(1, 1) {{1, "D11"}, {2, "D11"}}
            My.Component.InitComplete.CreateComment(Resources, oWorkbook, oComments)

            'celle active et le défilement
            oSelectedCells = New Object(1, 1) {{2, "A1"}, {1, "E5"}}
            My.Component.InitComplete.ActiveCell(Resources, oWorkbook, oSelectedCells)

            'enregistrement du fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5113_InitComplete_Error} : Trace.TraceError("Error : " & waex.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw waex
        Finally
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' The base InitComplete runs only after the comments, the cell positions and the save
        ' succeeded.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Méthode de préTest
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oState As AssignedUnit.ReadyState
        Dim oWorkbook As MsExcel.Workbook = Nothing
        Dim oCellSourceAddress(,) As Object
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Verification des taches communes.
            oState = My.Component.PreTest.CommonTasks(Resources)
            ' Checks stop at the first non-OK state and return it, so their order decides which
            ' message the learner sees first. Reordering changes that priority.
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' On active l'application Excel
            My.Component.ApplicationManager.Activate()

            'Verifie que l'utilisateur n'est plus en mode edition dans une cellule
            oState = My.Component.PreTest.IsInEditMode(Resources)
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'verification de la présence du classeur de travail et récupèration dans un objet
            oState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Verification que le classeur n'est pas caché.
            oState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Verification que le classeur de travail est le seul et unique actif
            oState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'verification que le nombre de feuille est unique
            oState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'verification que les noms de feuille sont ok
            oState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook)
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Verification que la feuille active est bien la premiere feuille
            oState = My.Component.PreTest.IsSheetActive(Resources, oWorkbook.Sheets(1))
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'verification des commentaires cellule D11 des feuilles 1 et 2
            oState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "D11")
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 2, "D11")
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Verification des cellules D5 et E5 de la premiere feuille.
            oCellSourceAddress = New Object(1, 1) {{1, "D5"}, {1, "E5"}}
            ' Sheet 1 only. CellSourceFormulaOK then checks the content of these two cells.
            oState = My.Component.PreTest.IsValidCell(Resources, oWorkbook, oCellSourceAddress)
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Verificaiton que les formules sources sont ok
            oState = CellSourceFormulaOK(Resources, oWorkbook)
            ' This check runs last, after the workbook, sheets and comments are validated. Test
            ' then reads D5 on the assumption that it matched one of the accepted forms.
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim waex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5113_PreTest_Error} : Trace.TraceError("Error : " & waex.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw waex
        Finally
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check above returned OK.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Méthode de test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim BoolLigneOk As Boolean = True
        Dim BoolColonneOk As Boolean = True
        Dim oWorkbook As MsExcel.Workbook = Nothing
        Dim oSheet As MsExcel.Worksheet = Nothing
        Dim oRange As MsExcel.Range = Nothing
        Dim oRangeRelated As MsExcel.Range = Nothing
        ' result is replaced before anything else. The caller's variable is therefore reset even
        ' if the test later throws.
        result = New AssignedUnit.Result()
        ' This runs before Try and before the opening trace. A failure here reaches the caller
        ' without the AU4x5113_Test_Error wrapping.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Always the first sheet. PreTest has checked that it is the active one.
            oSheet = oWorkbook.Worksheets(1)

            'Recupère le format de la formule saisie en D5
            Dim sAddress As String = FormatFormulaD5(oSheet.Range("D5").Formula.ToString, 5)


            'Verification que chaque cellule de D6 à D10 contient une formule au même format que D5
            For iIndex As Integer = 6 To 10
                oRange = oSheet.Range("D" & iIndex)
                ' Or does not short-circuit, so FormatFormulaD5 also runs on cells without a
                ' formula. A missing formula already fails the row whatever the label is. Spaces
                ' are removed before matching, so "= B6 - C6" matches like "=B6-C6".
                If oRange.HasFormula.Equals(False) Or Not (FormatFormulaD5(Replace(oRange.Formula.ToString, " ", ""), iIndex) = sAddress) Then
                    BoolLigneOk = False
                End If

                'Verification que E6 à E10 est rempli avec =D/B de la ligne
                oRangeRelated = oSheet.Range("E" & iIndex)
                ' The E column must divide by its own row with relative references. Row 8 needs
                ' "=D8/B8". "= D8 / B8" passes after spaces are removed, but "=$D8/B8" or
                ' "=D8/B$8" fail.
                If oRangeRelated.HasFormula.Equals(False) Or Not (Replace(oRangeRelated.Formula.ToString, " ", "") = "=D" & iIndex & "/B" & iIndex) Then
                    BoolColonneOk = False
                End If
            Next

            ' The loop never exits early. Both flags cover all of rows 6 to 10, and any single
            ' failing row in either column scores 0 with Html_Response_A. The return inside Try
            ' still runs Finally. The closing trace for this path is written at the line before
            ' the return, not at the end of the method.
            If BoolLigneOk = False Or BoolColonneOk = False Then
                result.Score = 0
                'Veuillez remplir les cellules vides par copie de la plage de données de la ligne 5 vers la ligne 10.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Verification que D11 et E11 sont bien vides.
            oRange = oSheet.Range("D11")
            oRangeRelated = oSheet.Range("E11")
            ' Only formulas are checked, so a typed constant left in D11 or E11 does not fail this
            ' step. This check runs only after rows 6 to 10 have passed, so Html_Response_A takes
            ' priority over Html_Response_B.
            If (oRange.HasFormula.Equals(True)) Or (oRangeRelated.HasFormula.Equals(True)) Then
                result.Score = 0
                'Veuillez vider les cellules D11 et E11.
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' The only path to 100: every D and E formula in rows 6 to 10 matched, and neither D11
            ' nor E11 holds a formula.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim waex = New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5113_Test_Error} : Trace.TraceError("Error : " & waex.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw waex
        Finally
            oWorkbook = Nothing
            oSheet = Nothing
            oRange = Nothing
            oRangeRelated = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Méthode de testComplete de l'unité
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oState As AssignedUnit.ReadyState
        Dim oStateClose As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Verification des taches communes, (is excel in edition, do scedualTest Exist?)
            oState = My.Component.TestComplete.CommonTasks(Resources)
            'Si ok on continue
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                'Si le testsocreExist n'existe pas
                If oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'On ferme tous les fichiers dans le dossier familly et jalralorExercice
                    'Et dans le dossier user\mes documents\jalralor puisque le scoretest est absent, 
                    'donc l'unité à etait lancée dans le but de le générer, par donc le fichier  
                    'd'origine est toujours ouvert.)
                    oStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    'Si ok on continue, sinon retourne un msg à l'utilisateur.
                    If Not oStateClose.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oStateClose
                    End If
                End If
                ' Any non-OK state from CommonTasks ends here. For None, the Jalralor
                ' folders are closed first and the original state is returned. If that closing
                ' fails, its state is returned instead.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'On verifie encore si l'user est en edit Mode
            oState = My.Component.PreTest.IsInEditMode(Resources)
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                'Si il y est encore on quitte l'appli
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' A cell still in edit mode stops TestComplete before any file is closed or any
                ' setting restored.
                Return oState
            End If

            'On ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' RestoreParamUser runs only when this returns OK. An early return here leaves the
            ' user's settings as the exercise left them.
            oState = My.Component.TestComplete.CloseOtherFiles(Resources)
            'Si ok on continue, sinon retourne un msg à l'utilisateur.
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'Restauration des parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'On ferme tous les fichiers dans le dossier familly et jalralorExercice
            'Et dans le dossier user\mes documents\jalralor 
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            'Si ok on continue, sinon retourne un msg à l'utilisateur.
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' This is the second call to CloseAllFilesInJalralorFolders. It runs after the
                ' user settings have been restored.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waex = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x5113_TestComplete_Error} : Trace.TraceError("Error : " & waex.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and the restore succeeded.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Méthode de vérification que D5 contient une formule lié au dessus et qui est correcte.
    ''' </summary>
    ''' <param name="sFormula">Formule de la cellule</param>
    ''' <param name="iLigne">Ligne à verifier</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Private Function FormatFormulaD5(ByVal sFormula As String, ByVal iLigne As Integer) As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "FormatFormulaD5")
        Try

            ' Removing spaces lets "= B5 - C5" match the same case as "=B5-C5".
            sFormula = Replace(sFormula, " ", "")

            'Le verification est faite comme ceci, car en fonction de la langue, par exemple en français
            'Si la formule renseigné est "=B10-C10", en anglais, "=B10 - C10", dans excel
            'le + devient -, et le - devient +. Même tout autre méthode de vérification fonctionne pour la langue francaise.
            'mais en anglais il n'y a que cette méthode qui fonctionne.

            Select Case sFormula

                ' Every accepted case is an arrangement of B minus C on row iLigne, with relative
                ' references only. For iLigne 7, format4 is "=-(C7-B7)" and format8 is
                ' "=+-C7--B7". "=C7-B7", "=$B7-C7" or a reference to another row gives "none". The
                ' labels only need to be distinct. Callers compare them with each other or with
                ' "none".
                Case "=B" + iLigne.ToString() + "-C" + iLigne.ToString()
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format1")
                    Return "format1"
                Case "=+B" + iLigne.ToString() + "-C" + iLigne.ToString()
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format2")
                    Return "format2"
                Case "=-C" + iLigne.ToString() + "+B" + iLigne.ToString()
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format3")
                    Return "format3"
                Case "=-(C" + iLigne.ToString() + "-B" + iLigne.ToString() + ")"
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format4")
                    Return "format4"
                Case "=-(-B" + iLigne.ToString() + "+C" + iLigne.ToString() + ")"
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format5")
                    Return "format5"
                Case "=--B" + iLigne.ToString() + "+-C" + iLigne.ToString()
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format6")
                    Return "format6"
                Case "=--B" + iLigne.ToString() + "-+C" + iLigne.ToString()
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format7")
                    Return "format7"
                Case "=+-C" + iLigne.ToString() + "--B" + iLigne.ToString()
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format8")
                    Return "format8"
                Case "=-+C" + iLigne.ToString() + "--B" + iLigne.ToString()
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "format9")
                    Return "format9"
                Case Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5", "none")
                    Return "none"
            End Select
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5")
            Throw
        Catch ex As Exception
            Dim waex = New WindowsApplicationException("Une erreur est survenue durant la vérification de la formule en D5", ex) With {.ErrorNumber = enuExceptionNumber.AU4x5113_FormatFormulaD5_Error} : Trace.TraceError("Error : " & waex.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "FormatFormulaD5") : Throw waex
        End Try

    End Function

    ''' <summary>
    ''' Métode permettant de verifier que la formule D5 est correctement saisie.
    ''' </summary>
    ''' <param name="resources">ressource de l'unité</param>
    ''' <param name="oWorkbook">Classeur de travail</param>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Private Function CellSourceFormulaOK(ByVal resources As V1.ResourceManager, ByVal oWorkbook As MsExcel.Workbook) As AssignedUnit.ReadyState
        Dim oWorkSheet As MsExcel.Worksheet = Nothing
        Dim oMessageBox As MessageBoxContent = New MessageBoxContent()
        TraceHelp.DebutTrace(Me.GetType.ToString, "CellSourceFormulaOK")
        Try
            'Feuille active.
            oWorkSheet = oWorkbook.Sheets(1)

            ' All three failures in this method return the same General_Message_D warning with
            ' ShowDialogAndStartAgain. The same message has to cover an empty cell, a D5 that does
            ' not match any accepted subtraction, and a wrong E5.
            If oWorkSheet.Range("D5").HasFormula.Equals(False) Or oWorkSheet.Range("E5").HasFormula.Equals(False) Then
                'Veuillez renseigner chacune des cellules pour pouvoir continuer.
                With oMessageBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBox)
            End If
            'verification du type de formule
            If FormatFormulaD5(oWorkSheet.Range("D5").Formula.ToString, 5).Equals("none") Then
                With oMessageBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBox)
            End If

            ' Unlike the E6 to E10 check in Test, spaces are not removed here. E5 must read
            ' exactly "=D5/B5".
            If (Not (oWorkSheet.Range("E5").Formula.ToString = "=D5/B5")) Then
                With oMessageBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBox)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CellSourceFormulaOK")
            Throw
        Catch ex As Exception
            Dim waex = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la formule des cellules sources", ex) With {.ErrorNumber = enuExceptionNumber.AU4x5113_CellSourceFormulaOK_Error} : Trace.TraceError("Error : " & waex.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "CellSourceFormulaOK") : Throw waex
        Finally
            oWorkSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CellSourceFormulaOK", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

#End Region

End Class
