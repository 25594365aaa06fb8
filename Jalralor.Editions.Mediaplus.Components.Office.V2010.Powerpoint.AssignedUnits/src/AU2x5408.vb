' Checks that the user has added exactly one new table with 4 rows and 3 columns on slide 2 of a
' working copy of a PowerPoint presentation, and scores it. The host calls the overridden phases
' in turn. PreInit checks the environment and saves the application settings, and Init copies and
' opens the file. InitComplete tags what is already there and saves, PreTest validates the open
' presentation, Test scores it, and TestComplete restores the settings and closes everything. The
' user parameters captured in PreInit are reused by Init and TestComplete, so PreInit must have
' completed first. Each phase rethrows WindowsApplicationException as it is and wraps any other
' exception with a phase-specific number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Classe correspondant à l'unité 2.5 - 408
''' </summary>
Friend Class AU2x5408
    Inherits AssignedUnitModel

#Region "Enumeration"
    ''' <summary>
    ''' Numbers set on the wrapped exception when an exception that is not a
    ''' WindowsApplicationException escapes a phase. There is one consecutive value per phase, from
    ''' 2214340 for PreInit to 2214345 for TestComplete, so a logged number identifies the phase
    ''' that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5408_PreInit_Error = 2214340                    ' Erreur dans la phase de PreInit de l'unité
        AU2x5408_Init_Error = 2214341                       ' Erreur dans l'initialisation de l'unité
        AU2x5408_InitComplete_Error = 2214342               ' Erreur dans la phase d'InitComplete de l'unité
        AU2x5408_PreTest_Error = 2214343                    ' Erreur dans la phase de PreTest de l'unité
        AU2x5408_Test_Error = 2214344                       ' Erreur dans la phase de Test de l'unité
        AU2x5408_TestComplete_Error = 2214345               ' Erreur dans la phase de TestComplete de l'unité
    End Enum
#End Region

#Region "Variables membres privées"
    ''' <summary>
    ''' Set in InitComplete to the value returned by Tag.TagDesignSM.
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' Assigned by SaveParamApplication at the end of PreInit, passed to SaveParamPresentation and
    ''' FinalTasks in Init, and handed to both restore calls in TestComplete. It stays Nothing if
    ''' PreInit returned early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriété(s)"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Cette propriété permet de recupérer ou de spécifier les chemins de l'unité
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            ' Reads and writes the inherited pioPaths field directly. Because the property is
            ' declared Shadows rather than Overrides, code that holds the unit through a
            ' base-class reference gets the base property, not this one.
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthode(s)"

#Region "Phases du projet"

    ''' <summary>
    ''' Cette méthode permet de tester l'environnement du client avant de lancer l'unité
    ''' </summary>
    ''' <returns>Retourne True si l'environnement est propice à la lecture de l'unité; False sinon.</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' DebutTrace and FinTrace bracket the phase, and every exit path in this method, including
        ' the early returns and both catch blocks, writes FinTrace before leaving.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        '-----------------------------------------------------
        ' Variables locales
        '-----------------------------------------------------
        Dim CurrentResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Each check returns a ReadyState, and the first one that is not Ok goes straight back
            ' to the host, so the remaining checks and the parameter save are skipped.
            CurrentResult = My.Component.PreInit.initAU(Resources)
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return CurrentResult
            End If

            '1) Vérifier que PowerPoint est installé
            CurrentResult = My.Component.PreInit.isApplicationInstalled(Resources)
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return CurrentResult
            End If


            ' Only when initAU, the installation check and this dialog check all pass do the
            ' common tasks run with the process name from Resources and SaveParamApplication fill
            ' pioUserParameters. Any early return leaves that field unset for the later phases.
            CurrentResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return CurrentResult
            End If

            '4) Tache Final commune
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)


            '5) Sauvegarde de parametrage
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions that already carry their own ErrorNumber pass up unchanged, with only the
            ' exit trace added.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception, numbered
            ' AU2x5408_PreInit_Error and logged through Trace.TraceError before being thrown.
            Dim NEWEX As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            NEWEX.ErrorNumber = enuExceptionNumber.AU2x5408_PreInit_Error
            Trace.TraceError("Error : " & NEWEX.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw NEWEX
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the final state comes from the base PreInit, not from the last helper result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Cette méthode permet d'initialiser les éléments de l'application avant la lecture de l'unité
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ''' Déclaration des variables
        Dim CurrentPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim CurrentFolder As Client.Plugin.Base.Component.FolderInfos
        Dim CurrentFile As Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' This phase makes no ReadyState checks, so a failure in the copy, open or settings steps
        ' reaches the host only as an exception.
        Try
            '1) Copie du fichier dans le répertoire de travail
            CurrentFolder = New Client.Plugin.Base.Component.FolderInfos
            CurrentFolder.SourceFolder = Paths.SourceFilePath
            ' The copy goes to the folder given by Paths(Resources). PreTest and TestComplete
            ' rebuild that folder with the same expression, so the expressions must keep agreeing.
            CurrentFolder.DestinationFolder = Paths(Resources)

            ' The destination name from File_DestinationName_1 is reused below to open the copy
            ' and again in PreTest to find it.
            CurrentFile = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                                    Resources.GetStringValue("File_DestinationName_1"))
            CurrentFolder.FileInfosList.Add(CurrentFile)

            ' The copy must finish before Presentations.Open below, which reads the file from the
            ' destination folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(CurrentFolder)
            My.Component.ApplicationManager.Application.Activate()
            ' GetFullPath turns the combined destination folder and file name into an absolute
            ' path before it is passed to Presentations.Open.
            CurrentPres = My.Component.ApplicationManager.Application.Presentations.Open( _
                                                                            System.IO.Path.GetFullPath( _
                System.IO.Path.Combine(CurrentFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' ouverture du fichier en mode maximisé 
            If CurrentPres IsNot Nothing Then
                ' The maximized window is whatever ActiveWindow is after Open, and this step is
                ' skipped when Open returned Nothing. The presentation settings are saved only
                ' after the copy is open.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramétre de présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '9)  Taches commune finale
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim NEWEX As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            NEWEX.ErrorNumber = enuExceptionNumber.AU2x5408_Init_Error
            Trace.TraceError("Error : " & NEWEX.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw NEWEX
        Finally
            ' libération de la mémoire
            CurrentFolder = Nothing
            CurrentFile = Nothing
            ' Clearing these locals only drops this method's references; nothing here closes the
            ' presentation, which the following phases reach through ActivePresentation.
            CurrentPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' As in PreInit, success returns the base class state.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Cette méthode permet de définir un système de mesures de paramètres que l'utilisateur aura à modifier afin de corriger le rythme de lecture
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim CurrentResult As Client.Plugin.Base.AssignedUnit.ReadyState
        ''' Déclaration des variables
        Dim CurrentPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Tag and Common are helper objects created for this call and dropped in Finally.
        Dim Tag As New Tag
        Dim Common As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' 1/ ajout du Tag
            CurrentPres = My.Component.ApplicationManager.Application.ActivePresentation
            ' The presentation opened in Init is picked up as ActivePresentation, so it must still
            ' be the active one when the host calls this phase.
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
            ' Slide 2, the slide that Test later inspects, is made active in normal view before
            ' its shapes are tagged.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
            ' Tagging the shapes already on slide 2 here is what lets Test later tell a table the
            ' user adds, reported with IsTag False, from tables that were already there.
            My.Component.InitComplete.TagShapes(CurrentPres, 2, False)

            '2/ Mise à jour du nombre de points
            iShapeCount = Tag.TagDesignSM(CurrentPres)

            ' The slide master layout is found by the name of slide 2's custom layout and tagged
            ' too. The FileSave command that follows writes these tags into the working copy
            ' before the final tasks run.
            Tag.TagSlideMasterLayout(Common.GetMasterCustomLayout(CType(CurrentPres.Slides(2), Microsoft.Office.Interop.PowerPoint.Slide).CustomLayout.Name, CurrentPres, 1))

            ' 3/ sauvegarde du fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' 4/ Tache commune
            CurrentResult = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned as it is, and the base InitComplete is
            ' then not called.
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return CurrentResult
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim NEWEX As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            NEWEX.ErrorNumber = enuExceptionNumber.AU2x5408_InitComplete_Error
            Trace.TraceError("Error : " & NEWEX.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw NEWEX
        Finally
            ' libération de la mémoire
            CurrentPres = Nothing
            Tag = Nothing
            Common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Cette méthode permet de tester l'environnement avant le test
    ''' </summary>
    ''' <returns>Retourne True si l'environnement est propice à la lecture de l'unité; False sinon.</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ''' Déclaration des variables
        Dim CurrentPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' Every check below follows one pattern: a non-Ok ReadyState is returned right after the
        ' exit trace, so each later check only runs once the earlier ones have passed.
        Try
            Dim CurrentResult As Client.Plugin.Base.AssignedUnit.ReadyState

            '1) Tache commune
            CurrentResult = My.Component.PreTest.CommonTasks(Resources)
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return CurrentResult
            End If

            '2 Affichage de l'environnement
            My.Component.ApplicationManager.Activate()

            '3 Ouverture de la présentation
            CurrentResult = My.Component.PreTest.GetPresentation(Resources, CurrentPres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built exactly as in Init, from Paths(Resources) and
            ' File_DestinationName_1. The same CurrentPres variable given to GetPresentation is
            ' passed to each later check.
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return CurrentResult
            End If

            '4) Présentation active
            CurrentResult = My.Component.PreTest.IsPresentationActive(Resources, CurrentPres)
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return CurrentResult
            End If

            '5 Tag Ok sur la layout du masque des diapos
            CurrentResult = My.Component.PreTest.TagOk(Resources, CurrentPres)
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return CurrentResult
            End If


            CurrentResult = My.Component.PreTest.SlidesOk(Resources, CurrentPres, 5)
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return CurrentResult
            End If

            ' NewShapeInMask is the last gate, and only when it is Ok does the method reach the
            ' base PreTest.
            CurrentResult = My.Component.PreTest.NewShapeInMask(Resources, 1, CurrentPres, 2)
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return CurrentResult
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim NEWEX As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            NEWEX.ErrorNumber = enuExceptionNumber.AU2x5408_PreTest_Error
            Trace.TraceError("Error : " & NEWEX.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw NEWEX
        Finally
            ' libération de la mémoire
            CurrentPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' On success the host receives the base PreTest result.
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Cette méthode est appelée automatiquement par l'environnement d'accueil et permet de tester l'unité de programme.
    ''' </summary>
    ''' <param name="result">Contiendra le score (noté sur 100), une appréciation (AssignedUnit.Result) ainsi que des messages de retour</param>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim common As New Tools.Common
        ' Holds the GraphResult entries that GetTableCount returns for the presentation with slide
        ' argument 2.
        Dim Nbtables As List(Of Tools.Common.GraphResult) = Nothing
        Dim Pres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Becomes True when an untagged table is found. i then holds that table's ShapeNumber,
        ' which indexes slide 2's Shapes collection.
        Dim IsTagger As Boolean = False
        Dim i As Integer = 0

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A new Result replaces whatever the caller passed by reference, so the caller never sees
        ' an earlier score or message.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' ActivePresentation is read before the Try, so a failure here reaches the host without
        ' the Test_Error wrapping and without an exit trace.
        Pres = My.Component.ApplicationManager.Application.ActivePresentation
        Try

            ' 1 - Détection du nombre de tables
            Nbtables = common.GetTableCount(Pres, 2)
            ' Every grading outcome, pass or fail, returns an Ok state, and the score (0 or 100)
            ' and the resource message carry the verdict. A slide with no table gets
            ' Html_Response_A.
            If Nbtables.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' 2-1
                ' Détection des nombres de tables contenues dans la présentation.
                If Nbtables.Count > 1 Then
                    ' Two or more tables are rejected with Html_Response_B before any tag is
                    ' examined, so the loop below only ever sees one entry.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    '2-2 
                    ' Contrôle du Tag, on verifie que la forme qui a été créée n'était pas déjà taguée.
                    ' La propriété Name d'une forme n'est pas à prendre en compte, PowerPoint pouvant positionner automatiquement son contenu
                    For Each item As Tools.Common.GraphResult In Nbtables
                        If item.IsTag = False Then
                            IsTagger = True
                            ' 3 on récupere l'index de la table
                            i = item.ShapeNumber
                            Exit For
                        End If
                    Next
                    ' A lone table that already carries a tag counts as no new table, so it gets
                    ' the same Html_Response_A message as a slide with no table.
                    If IsTagger = False Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else


                        '5-1 
                        ' on verifie que le nombre de ligne est correct (4 lignes)
                        If CType(Pres.Slides(2), Microsoft.Office.Interop.PowerPoint.Slide).Shapes(i).Table.Rows.Count <> 4 Then
                            ' Rows are checked before columns, so a table that is wrong in both
                            ' only reports its row count. For a 5 x 3 table, the #1 placeholder in
                            ' Html_Response_C becomes 5.
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", CType(Pres.Slides(2), Microsoft.Office.Interop.PowerPoint.Slide).Shapes(i).Table.Rows.Count.ToString())
                            TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                        Else
                            '5-2
                            ' on verifie que le nombre de colonne est correct
                            If CType(Pres.Slides(2), Microsoft.Office.Interop.PowerPoint.Slide).Shapes(i).Table.Columns.Count <> 3 Then
                                ' This branch is reached only with exactly 4 rows. A 4 x 2 table
                                ' gets Html_Response_D with #1 replaced by 2.
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_D").Replace("#1", CType(Pres.Slides(2), Microsoft.Office.Interop.PowerPoint.Slide).Shapes(i).Table.Columns.Count.ToString())
                                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                            Else
                                '6) Notation
                                result.Score = 100
                                ' Full marks need one untagged table with exactly 4 rows and 3
                                ' columns, and execution then falls through to the final return.
                                result.Message = Resources.HtmlWellDone
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            ' As in the other phases, numbered exceptions pass through, and anything else below is
            ' wrapped as AU2x5408_Test_Error.
            Throw
        Catch ex As Exception
            Dim NEWEX As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            NEWEX.ErrorNumber = enuExceptionNumber.AU2x5408_Test_Error
            Trace.TraceError("Error : " & NEWEX.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw NEWEX
        Finally
            ' libération de la mémoire
            Pres = Nothing
            common = Nothing
            Nbtables = Nothing
        End Try

        ' Only the full-marks path reaches this point, because every failing verdict has already
        ' returned.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Unlike the other phases, Test builds its own Ok state instead of returning the base
        ' class result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cette méthode est appelée automatiquement par l'environnement d'accueil pour cloturer l'unité de programme.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim CurrentResult As Client.Plugin.Base.AssignedUnit.ReadyState

            '1) Tache commune
            CurrentResult = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks is not Ok, the rest of the cleanup is skipped and its state
            ' returned. In the None case the working folders are cleaned first, and only a failure
            ' of that cleanup replaces the returned state.
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If CurrentResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CurrentResult2 As Client.Plugin.Base.AssignedUnit.ReadyState
                    ' Same folder cleanup as step 4 below, from Paths(Resources) and the full
                    ' template path.
                    CurrentResult2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If CurrentResult2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return CurrentResult2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return CurrentResult
            End If

            'Restauration de parametrage de presentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermer le fichier actif
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer tout les fichier ouvert ainsi que l'application
            CurrentResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Presentation settings are restored before CloseWorkingFile closes the working copy,
            ' while application settings wait until CloseOtherFiles has succeeded. A non-Ok state
            ' here returns before RestoreParamApplication, the folder cleanup and FinalTasks.
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return CurrentResult
            End If

            '3) Restauration de parametrage de application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '4) Nettoyage des répertoires de travail
            CurrentResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The folders are cleaned only after the files are closed and the application settings
            ' restored.
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return CurrentResult
            End If

            '5) Tache Final commune
            CurrentResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' FinalTasks is the last step. A non-Ok state goes straight back; otherwise the base
            ' TestComplete result is returned.
            If CurrentResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return CurrentResult
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim NEWEX As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ' This phase has no Finally block, since it keeps no local references to clear.
            NEWEX.ErrorNumber = enuExceptionNumber.AU2x5408_TestComplete_Error
            Trace.TraceError("Error : " & NEWEX.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw NEWEX
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
