Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports msoExcel = Microsoft.Office.Interop


''' <summary>
''' Classe AU4x5107
''' </summary>
''' <remarks>Classe d'UA créée à partir du template 1.0.0.0</remarks>
Friend Class AU4x5107
    Inherits AssignedUnitModel

#Region "Enums"
    ' Numéros d'erreur des différentes phases de l'UA
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' There is one number per phase, running in order from PreInit to TestComplete. Each
        ''' phase's catch block assigns its own number, so changing a value here changes what
        ''' that phase reports.
        ''' </summary>
        AU4x5107_PreInit_Error = 2179372
        AU4x5107_Init_Error = 2179373
        AU4x5107_InitComplete_Error = 2179374
        AU4x5107_PreTest_Error = 2179375
        AU4x5107_Test_Error = 2179376
        AU4x5107_TestComplete_Error = 2179377
    End Enum
#End Region

#Region "Fields"
    
    ' Paramètres de l'utilisateur sauvegardés en pré-initialisation
    Private pioUserParameters As Tools.UserParameters

    ' Variable de contrôle - Stockage de la valeur initiale de la cellule A1
    Private sInitA1 As String

#End Region

#Region "Properties"
    ''' <summary>
    ''' Retourne un Guid vide
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Chemin des différents éléments utiles à l'UA
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Because this property is Shadows and not Overrides, code holding an
            ' AssignedUnitModel reference reaches the base member instead. Both the getter and
            ' the setter here work on pioPaths.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "CodeurPhases"
    ''' <summary>
    ''' Phase de préinitialisation (1A) de l'UA
    ''' </summary>
    ''' <returns>ReadyState.EnuReadyState.Ok si l'UA est prête à passer en phase d'initialisation, un autre état sinon.</returns>
    ''' <remarks>Si des erreurs sont correctement repérées, il est possible de jouer cette phase sur un nouveau document à partir d'ici</remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every way out of a phase, including early returns and both catch blocks, calls
        ' FinTrace exactly once so that each DebutTrace stays paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, _
                             "PreInit")
        Dim iocReadyState As ReadyState    ' État prêt / pas prêt

        Try
            ' If the application check is not Ready, the method returns before CommonTasks and
            ' SaveParamUser run. pioUserParameters then stays Nothing, and that is the value
            ' TestComplete later passes to RestoreParamUser.
            iocReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, _
                                   "PreInit")
                Return iocReadyState
            End If

            ' Réalisation des tâches communes sur toutes les UAs
            My.Component.PreInit.CommonTasks( _
                processName:=Me.Resources.ApplicationProcessName)

            ' Sauvegarde des paramètres de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser( _
                resources:=Me.Resources, _
                sPathFileMacro:=Paths.SourceFilePath)


        Catch ioEx As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so that the error number set
            ' where it was raised is kept. Only other exceptions are wrapped.
            TraceHelp.FinTrace(Me.GetType.ToString, _
                               "PreInit")
            Throw

        Catch ioEx As Exception
            ' The wrapper keeps the original exception as its inner exception and carries this
            ' phase's number from enuExceptionNumber.
            Dim ioEX2 As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString, _
                ioEx)

            ioEX2.ErrorNumber = enuExceptionNumber.AU4x5107_PreInit_Error
            Trace.TraceError("Error : " & ioEX2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, _
                               "PreInit")
            Throw ioEX2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, _
                           "PreInit")

        ' The base PreInit runs only after this unit's own tasks have succeeded, and its state
        ' is what the caller receives.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Phase d'initialisation (1B) de l'UA
    ''' </summary>
    ''' <returns>ReadyState.EnuReadyState.Ok si l'UA est prête à passer en phase d'initComplete, un autre état sinon.</returns>
    ''' <remarks>Si des erreurs sont correctement repérées, il est possible de jouer cette phase sur un nouveau document à partir d'ici</remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, _
                             "Init")
        Dim ioFolders As FolderInfos        ' Info dossiers
        Dim ioFiles As FileInfos            ' Info fichiers
        Dim oWkbk As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            ' Information des dossiers de copie
            ioFolders = New FolderInfos()
            ' The copy goes from the shared source path to the exercise folder returned by
            ' Paths(Me.Resources). PreTest looks for the workbook in that same folder, and
            ' TestComplete closes files there, so all three must use the same folder.
            ioFolders.SourceFolder = Paths.SourceFilePath
            ioFolders.DestinationFolder = Paths(Me.Resources)

            ' Ajout du fichier
            ioFiles = New FileInfos( _
                sourceName:=Me.Resources.GetStringValue("File_SourceName_1"), _
                destinationName:=Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Ajout du fichier à la liste des information sur les fichiers à copier
            ioFolders.FileInfosList.Add(ioFiles)

            ' Appel de la fonction de copie de fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolders)

            ' Ouvre le fichier
            oWkbk = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolders.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation matters because InitComplete works on ActiveWorkbook and does not
            ' reopen this file.
            oWkbk.Activate()

            If Not oWkbk Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If


            ' The student folder passed here is built from pioPaths.PersonalFolder and
            ' JalralorExerciseFolder, not from the copy destination used above.
            My.Component.Init.FinalTasks( _
                Resource:=Me.Resources, _
                SourceFilePath:=Paths.SourceFilePath, _
                StudentFolderPath:=System.IO.Path.GetFullPath(System.IO.Path.Combine(pioPaths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, _
                               "Init")
            Throw
        Catch ioEx As Exception
            Dim ioEX2 As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                 Me.GetType.ToString, _
                 ioEx)

            ioEX2.ErrorNumber = enuExceptionNumber.AU4x5107_Init_Error
            Trace.TraceError("Error : " & ioEX2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, _
                               "Init")
            Throw ioEX2
        Finally
            ' Clearing the locals only drops this method's references. Nothing here closes the
            ' workbook, so it stays open for the later phases.
            oWkbk = Nothing
            ioFiles = Nothing
            ioFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, _
                           "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Phase d'initialisation complete (1C) de l'UA
    ''' </summary>
    ''' <returns>ReadyState.EnuReadyState.Ok si l'UA est prête à passer en phase de pré-test, un autre état sinon.</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, _
                             "InitComplete")
        ' The workbook is taken from ActiveWorkbook, not from a path. This relies on Init
        ' having activated the exercise file and on nothing else having been activated since.
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' Each row of these arrays is {sheet number, cell address}. New Object(1, 1) gives
        ' upper bounds, not lengths, so it makes two rows of two entries. Adding a row means
        ' raising the first bound as well.
        Dim iArrayCelAction(,) As Object

        ' A1 of the first sheet is read before Phase 3 changes any cell. Range.Text gives the
        ' string as the cell displays it, with its format applied, rather than the underlying
        ' value. The result is kept in sInitA1 so that PreTest can write it back later, so
        ' PreTest must run on this same instance after this phase. After the comments and cell
        ' changes, the active workbook is saved so that they are already in the file when the
        ' learner works on it.
        Try
            '-----------------------------------------------------------------------------------
            ' Phase 1  : Récupération du Workbook ouvert pour cet exercices,
            '            ainsi que la valeur initiale car on est certain que le script
            '            ExpectedScriptStep1 se trouve dans la cellule A1. 
            '            Les valeurs des cellules de cette feuille sont fixes dans cet exercice
            '            car elle résulte d'un copier coller d'une feuille de Playground lors
            '            de la création de l'exercice sous JalralorStudio. 
            '-----------------------------------------------------------------------------------
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'sInitA1 contient la valeur du Script Step 1. Elle servira à la construction du script au fil de la progression de l'apprenant.
            sInitA1 = CType(CType(workbook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("A1", Nothing).Text, String)

            '-----------------------------------------------------------------------------------
            ' Phase 2  : Création des commentaires cervaux à l'endroit prévu.
            '            
            '-----------------------------------------------------------------------------------

            'Création du tableau regroupant les commentaires à créer, leur numéro de feuille
            'et le numéro ("code") correspondant
            iArrayCelAction = New Object(1, 1) {{1, "D11"}, {2, "D11"}}

            'Création des commentaires cervaux
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, iArrayCelAction)

            '-----------------------------------------------------------------------------------
            ' Phase 3 : Ajouter un espace en A1. Déplacement de la cellule active
            '-----------------------------------------------------------------------------------

            'Création du tableau regroupant les cellules à modifier, leur numéro de feuille
            '(dans le classeur après ouverture et leur nouvelle valeur 
            iArrayCelAction = New Object(1, 1) {{2, "A1"}, {1, "A2"}}

            'Modification des A1 en "espace", les feuilles deviennent activées dès la constante
            'correspondant à leur code associé validée.
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, iArrayCelAction)

            '------------------------------------------------------------------
            ' Suppression de cette ligne de commentaire pour que l'apprenant,
            ' lorsqu'il ouvrira le fichier, ne trouve plus cette ligne dans
            ' la cellule A1 comme expected_ScriptStep2
            '------------------------------------------------------------------
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ioEx As Exception
            Dim ioEX2 As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                 Me.GetType.ToString, _
                 ioEx)

            ioEX2.ErrorNumber = enuExceptionNumber.AU4x5107_InitComplete_Error
            Trace.TraceError("Error : " & ioEX2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, _
                               "InitComplete")
            Throw ioEX2

        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, _
                           "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Phase de pré-test (2A) de l'UA
    ''' </summary>
    ''' <returns>ReadyState.EnuReadyState.Ok si l'UA est prête à passer en phase de test, un autre état sinon.</returns>
    ''' <remarks>L'objectif est d'arriver à un état qui permettra de valider les critères de réussite à la phase de test. Dans le cas d'un exercice de copie la mise en place de la copie du document de référence doit être faite ici</remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Checks run in a fixed order, and the first state that is not Ready is returned as it
        ' is. Sheets(1) is only used after the sheet count and sheet name checks have passed.
        Dim iocReadyState As ReadyState
        Dim wbkMe As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim iArrayNames() As Object = Nothing
        Dim iArrayTextes() As Object = Nothing

        Try
            '-----------------------------------------------------------------------------------
            ' Step 2 Pre-test : Tests réalisés :
            ' 
            ' - Ouverture d'Excel
            ' - L'instance Excel est accessible
            ' - L'apprenant n'est pas en édition de cellule
            ' - Le fichier associé à cet exercice est ouvert
            '-----------------------------------------------------------------------------------

            '-----------------------------------------------------------------------------------
            ' Tests communs pour tous les exercices. 
            ' - Ouverture d Excel
            ' - Structure du dossier personnel
            ' - Result.htm
            ' - Detail.txt
            ' - Mef.xml
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            ' Activation du l'instance Excel
            My.Component.ApplicationManager.Activate()

            '-----------------------------------------------------------------------------------
            '  L'apprenant est-il en mode édition de texte dans exel ? 
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            '-----------------------------------------------------------------------------------
            '  On récupère le bon Work Book. En retour, on a le fichier ouvert.
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.GetWorkBook( _
                                                    Me.Resources, _
                                                    wbkMe, _
                                                    System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built exactly as in Init, from Paths(Me.Resources) and
            ' File_DestinationName_1. Changing the folder or the key in one place only makes
            ' the two stop matching.
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            '-----------------------------------------------------------------------------------
            ' La feuille de calcul est-elle cachée ?
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            '-----------------------------------------------------------------------------------
            ' Le bon Work Book est-il toujours actif ? 
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wbkMe)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            '-----------------------------------------------------------------------------------
            ' Le workbook a-t-il le bon nombre de SHEET ? Ni plus, ni moins.
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wbkMe)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            '-----------------------------------------------------------------------------------
            ' Le nom des SHEET est-il valide ?
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wbkMe)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            '-----------------------------------------------------------------------------------
            ' La bonne worksheet est-elle active ? 
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(wbkMe.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If


            '-----------------------------------------------------------------------------------
            ' Step 3 Précondition : Tests réalisés : 
            '
            ' - La valeur initiale de la cellule A1 est toujours OK. On n'a pas fait de modif
            ' - Le commentaire "cerveau" associé en cellule D11 est toujours présent.
            '-----------------------------------------------------------------------------------

            '-----------------------------------------------------------------------------------
            ' Modification des données A1 dans la feuille une
            '-----------------------------------------------------------------------------------
            iArrayNames = New Object() {"A1"}
            ' If InitComplete has not run on this instance, sInitA1 is still Nothing, and that
            ' is the value passed to ModifCells for A1.
            iArrayTextes = New Object() {sInitA1}
            ' Names and texts are matched by position, so the two arrays must have the same
            ' length and the same order.
            iocReadyState = My.Component.PreTest.ModifCells(Me.Resources, CType(wbkMe.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), iArrayNames, iArrayTextes)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            '-----------------------------------------------------------------------------------
            ' Le commentaire "cerveau" en D11 de la 1re feuille
            ' est-il toujours en place ?
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, wbkMe, 1, "D11")
            ' Both sheets are checked at D11, mirroring the two comments created in
            ' InitComplete. A comment added there needs a matching check here.
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            '-----------------------------------------------------------------------------------
            ' Le commentaire "cerveau" en D11 de la 2e feuille
            ' est-il toujours en place ?
            '-----------------------------------------------------------------------------------
            iocReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, wbkMe, 2, "D11")
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ioEx As Exception
            Dim ioEX2 As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString, _
                ioEx)

            ioEX2.ErrorNumber = enuExceptionNumber.AU4x5107_PreTest_Error
            Trace.TraceError("Error : " & ioEX2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioEX2

        Finally
            wbkMe = Nothing
            iArrayNames = Nothing
            iArrayTextes = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Phase de test (2B) de l'UA
    ''' </summary>
    ''' <returns>ReadyState.EnuReadyState.Ok une fois le test réalisé et le résultat renseigné.</returns>
    ''' <remarks>Cette phase est l'endroit où l'on doit vérifier que les critères de réussites sont réalisés</remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim wbkThis As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim shtOne As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rngOne As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim iTestCommon As New Tools.Common()
        ' The result is replaced on every call, so nothing from an earlier attempt carries
        ' over into this score.
        result = New AssignedUnit.Result()
        wbkThis = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, _
                            "Test")
        Try
            '-----------------------------------------------------------------------------------
            ' Step 3 Action sur le workbook A 
            '  Largeur de cellule sélectionnable
            '-----------------------------------------------------------------------------------
            shtOne = CType(wbkThis.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            rngOne = shtOne.Range("A9", Nothing)
            If Convert.ToDouble(rngOne.ColumnWidth) < Convert.ToDouble(iTestCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ColumnWidth"))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed attempt still returns Ready. A low score is a graded result, not a
                ' phase error.
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' La largeur de la colonne est suffisante
            result.Score = 100
            ' The score is only ever 0 or 100; there is no partial credit.
            result.Message = Resources.HtmlWellDone

            '-----------------------------------------------------------------------------------
            '--   OK pour Test
            '-----------------------------------------------------------------------------------

        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, _
                         "Test")
            Throw

        Catch ioEx As Exception
            Dim ioEX2 As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de test de la classe : " & _
                    Me.GetType.ToString, _
                ioEx)
            ioEX2.ErrorNumber = enuExceptionNumber.AU4x5107_Test_Error
            Trace.TraceError("Error : " & ioEX2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, _
                         "Test")
            Throw ioEX2

        Finally
            wbkThis = Nothing
            rngOne = Nothing
            shtOne = Nothing
            iTestCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "OK")
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase de test complete (2C) de l'UA
    ''' </summary>
    ''' <returns>ReadyState.EnuReadyState.Ok si l'UA est prête à être notée, un autre état sinon.</returns>
    ''' <remarks>Cette phase permet de rendre le test disponible à tout moment. Elle doit laisser le poste client avec son état initial (à l'état "nouveau document").</remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim oReadyState As ReadyState

        Try
            '--------------------------------------------------------------------------------------
            ' Step X TestComplete : On restaure l'environnement de travail de l'utilisateur
            '--------------------------------------------------------------------------------------
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A Ready state carries on to the steps below. On Warning, the files in the
            ' exercise and template folders are closed first. If that close is not Ready, its
            ' state is returned; otherwise the original Warning is returned. Any other state
            ' is returned straight away.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                'Tentative de fermeture de tous les documents de TOUTES les UA
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                                    sJalralorExerciceFolderPath:=Me.Paths(Me.Resources), _
                                    sJalralorTemplateFolderPath:=Me.Paths.TemplateFolder(Me.Resources), _
                                    Resource:=Me.Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '--------------------------------------------------------------------------------------
            ' Tests propres à ce type d'UA.
            '--------------------------------------------------------------------------------------
            ' Mise en conditions du test.
            ' En mode édition de style dans Office, alors il faut passer en lecture seule sinon on ne peut fermer le doc.
            '-----------------------------------------------------------------------------------
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' This check comes before anything is closed or restored. An early return here
            ' leaves the workbook open and the user's settings as they are.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '--------------------------------------------------------------------------------------
            ' Mise en conditions du test. Step : Test Complete 
            ' Le workbook associé à cette UA est-il toujours ouvert. Si elles le sont, on les ferme
            '--------------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '-----------------------------------------------------------------------------------
            ' Mise en conditions du test. Step : Test Complete 
            ' On ferme tous les autres WorkBook.
            '-----------------------------------------------------------------------------------

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' RestoreParamUser is only reached when CloseOtherFiles is Ready. Returning here
            ' leaves the settings saved in PreInit unrestored.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '-----------------------------------------------------------------------------------
            ' Mise en conditions du test. Step : Test Complete 
            ' On restaure les paramètres utilisateurs enregistrés
            '-----------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, pioUserParameters)

            '--------------------------------------------------------------------------------------
            ' On ferme les workbook chargés depuis les répertoires JALRALOR
            '--------------------------------------------------------------------------------------
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                            sJalralorExerciceFolderPath:=Me.Paths(Me.Resources), _
                            sJalralorTemplateFolderPath:=Me.Paths.TemplateFolder(Me.Resources), _
                            Resource:=Me.Resources)
            ' The exercise and template folders are closed once more after the settings are
            ' restored. This call is the last step before the base TestComplete.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ioEx As Exception
            Dim ioEX2 As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                 Me.GetType.ToString, _
                 ioEx)

            ioEX2.ErrorNumber = enuExceptionNumber.AU4x5107_TestComplete_Error
            Trace.TraceError("Error : " & ioEX2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioEX2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete runs only when every step above has returned Ready.
        Return MyBase.TestComplete
    End Function
#End Region
End Class
