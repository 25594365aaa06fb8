Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag

''' <summary>
''' Assessment unit driven through its phases in order: PreInit, Init, InitComplete, PreTest,
''' Test, TestComplete. Each phase traces its start and end and returns the base result only on
''' success.
''' </summary>
Friend Class AU2x5315
    Inherits AssignedUnitModel

#Region "Exceptions"
    ''' <summary>
    ''' One error number per phase, set only on exceptions that this class wraps. An exception
    ''' that is already a WindowsApplicationException keeps its own number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5315_PreInit_Error = 2214234
        AU2x5315_Init_Error = 2214235
        AU2x5315_InitComplete_Error = 2214236
        AU2x5315_PreTest_Error = 2214237
        AU2x5315_Test_Error = 2214238
        AU2x5315_TestComplete_Error = 2214239
    End Enum
#End Region

#Region "Propriétés"
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Shape state written by PreTest and read by Test. TestComplete clears it on every exit
    ''' path, so Test needs a fresh PreTest after TestComplete.
    ''' </summary>
    Private oReturn As ShapeState
    ''' <summary>
    ''' Created when the instance is built. The Finally in TestComplete sets it to Nothing,
    ''' and PreTest creates it again when it is Nothing.
    ''' </summary>
    Private oTag As New Tag
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Shadows hides the base member only for calls made through this type. Paths(Resources)
    ''' gives the working folder used by Init, PreTest and TestComplete.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    'Permet l'initialisation globale du composant
#Region "PreInit"
    Public Overrides Function [PreInit]() As AssignedUnit.ReadyState
        'Trace Debut
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Initialisation (Ouverture de Powerpoint) 
            Dim oOpenReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If oOpenReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oOpenReadyState
            End If

            'Contrôle que Powerpoint est bien installé sur le poste utilisateur
            Dim oAppInstallReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oAppInstallReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oAppInstallReadyState
            End If

            'Verifie que la boite de dialogue est bien fermée
            Dim oDlgBoxReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oDlgBoxReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oDlgBoxReadyState
            End If

            'Effectue les affectations sur fichier source commun à la pre init
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Me.Paths)

            'Sauvegarde du paramétrage de Powerpoint
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch oJalralorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Already enriched, so it is rethrown as it is and keeps its error number and
            ' stack.
            Throw

        Catch oException As Exception
            'Creation de l'exception enrichi 
            Dim oJalralorException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString()), oException)
            oJalralorException.ErrorNumber = enuExceptionNumber.AU2x5315_PreInit_Error

            'Ajout de l'enregistrement de l'erreur dans la trace 
            Trace.TraceError("Error : " & oJalralorException.ToString())

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Any other exception is wrapped once, with the error number of this phase. The
            ' same pattern repeats in every phase.
            Throw oJalralorException
        End Try

        'Trace de Fin 
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base class is only reached when every step of this phase succeeded. The same
        ' holds in each phase.
        Return MyBase.PreInit()
    End Function
#End Region

    'Permet l'initialisation globale du composant
#Region "Init"
    Public Overrides Function [Init]() As AssignedUnit.ReadyState

        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFileinfos As Base.Component.FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Trace Debut
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            'Instanciation des variables
            oFolderInfos = New Base.Component.FolderInfos()
            'On fixe le dossier source, celui où se trouve les fichiers avant l'initialisation
            oFolderInfos.SourceFolder = Paths.SourceFilePath

            'puis le dossier destination.
            oFolderInfos.DestinationFolder = Paths(Resources)

            'Création de l'objet File qui indique le nom du fichier de départ puis son nom de destination
            oFileinfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            'Et enfin on ajoute dans la collection le fichier créé juste avant
            oFolderInfos.FileInfosList.Add(oFileinfos)

            'On lance ensuite la copie des fichiers
            Call Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Redonner le focus à l'application cliente
            'Sinon poserprobleme quand on utilise un raccourci pour fermer toutes les applications
            ApplicationManager.Application.Activate()

            ' The PowerPoint Open arguments are ReadOnly = msoFalse, Untitled = msoFalse and
            ' WithWindow = msoTrue. A window is requested so that ActiveWindow below refers to
            ' this presentation.
            oPresentation = ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            If oPresentation IsNot Nothing Then
                'maximise la fenetre powerpoint
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde du paramétrage de la présentation
            Call My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Réalisation des tâches finales
            Call My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch oJalralorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch oException As Exception
            'Creation de l'exception enrichi 
            Dim oJalralorException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString()), oException)
            oJalralorException.ErrorNumber = enuExceptionNumber.AU2x5315_Init_Error

            'Ajout de l'enregistrement de l'erreur dans la trace 
            Trace.TraceError("Error : " & oJalralorException.ToString())

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oJalralorException
        Finally
            'Libération des variables
            oFolderInfos = Nothing
            oFileinfos = Nothing
            ' Only the references are dropped. The presentation stays open, and InitComplete
            ' reaches it through ActivePresentation.
            oPresentation = Nothing
        End Try

        'Trace de Fin 
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

    'Permet l'initialisation globale du composant
#Region "InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Trace Debut
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            'Tâches communes
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Normal view on slide 1, the slide that is tagged and later graded.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Tags the shapes of slide 1 before the save below, so the tags are written to the
            ' file that PreTest later checks.
            My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, 1, False)

            'On enregistre la présentation 
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Réalisation des tâches finales
            Dim oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return oReadyState
            End If
        Catch oJalralorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch oException As Exception
            'Creation de l'exception enrichi 
            Dim oJalralorException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString()), oException)
            oJalralorException.ErrorNumber = enuExceptionNumber.AU2x5315_InitComplete_Error

            'Ajout de l'enregistrement de l'erreur dans la trace 
            Trace.TraceError("Error : " & oJalralorException.ToString())

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oJalralorException
        End Try

        'Trace de Fin 
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

    'Permet d'établir les pre-requis avant le test du candidat
#Region "PreTest"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Trace Debut
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Choix de l'affichage de la diapositive = Affichage normal
            My.Component.PreTest.CommonTasks(Resources)

            'permet de donner le focus à l'application
            ApplicationManager.Activate(False)

            'Vérifie que la présentation sur laquelle va travailler le candidat est bien affichée et définit oPresentation
            Dim oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The presentation is looked up by its full destination path, the same path Init
            ' opened.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Verifie que la presentation est bien active (la premiere de la collection)
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Verifie que le tag Fun1 existe. Rend Fun1 visible s'il ne l'est pas
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'verifie qu'il y a un nombre de slides identique au nombre voulu
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Check la présence de la forme tagué et son activation
            If oTag Is Nothing Then oTag = New Tag
            oReturn = oTag.CheckPresentationShape(ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagWordArt"))

            'Vérifie que la forme créée par le candidat existe toujours
            oReadyState = My.Component.PreTest.IsFormDeleted(Resources, oPresentation, 1, oReturn)
            ' The order of the checks matters: a deleted shape is reported before the grouping
            ' check, which would otherwise run against a missing shape.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Verifie si la forme créée par le candidat est groupée avec une autre forme. S'il ne l'est pas ou moins de deux formes, retourne une erreur
            oReadyState = My.Component.PreTest.IsFormGrouped(Resources, oPresentation, 1, oReturn)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oJalralorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch oException As Exception
            'Creation de l'exception enrichie 
            Dim oJalralorException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString()), oException)
            oJalralorException.ErrorNumber = enuExceptionNumber.AU2x5315_PreTest_Error

            'Ajout de l'enregistrement de l'erreur dans la trace 
            Trace.TraceError("Error : " & oJalralorException.ToString())

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oJalralorException
        Finally
            'Libération des variables de travail 
            oPresentation = Nothing
        End Try

        'Trace de Fin
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region
    'Permet de réaliser le test du candidat
#Region "Test"
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iShapeIndex As Integer = 0

        'Trace Debut
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        'Creation et initialisation de l'objet renvoyé qui détient le résultat de la méthode test  
        result = New Interfaces.AssignedUnit.Result
        'Initialisation de l'objet représentant la présentation à tester
        oPresentation = ApplicationManager.Application.ActivePresentation

        Try

            ' Index into the shapes of slide 1, 1-based, as recorded by CheckPresentationShape
            ' in PreTest. Test assumes PreTest ran on this instance and that slide 1 has not
            ' been reordered since. If oReturn is Nothing, the read fails and the error is
            ' wrapped with AU2x5315_Test_Error.
            iShapeIndex = oReturn.ShapeIndex

            'On test si les valeurs de rotation de la forme sont différentes de 0
            If ((oPresentation.Slides(1).Shapes(iShapeIndex).ThreeD.RotationX() <> 0) Or _
                 (oPresentation.Slides(1).Shapes(iShapeIndex).ThreeD.RotationY() <> 0) Or _
                 (oPresentation.Slides(1).Shapes(iShapeIndex).ThreeD.RotationZ() <> 0) Or _
                 (oPresentation.Slides(1).Shapes(iShapeIndex).TextFrame2.ThreeD.RotationX() <> 0) Or _
                 (oPresentation.Slides(1).Shapes(iShapeIndex).TextFrame2.ThreeD.RotationY() <> 0) Or _
                 (oPresentation.Slides(1).Shapes(iShapeIndex).TextFrame2.ThreeD.RotationZ() <> 0) _
               ) Then

                ' Reached when any of the six 3D angles, on the shape or on its text, is
                ' non-zero. This check runs before the 2D rotation, so a shape at exactly 15
                ' degrees still scores 0 if it also carries 3D rotation. Or does not
                ' short-circuit, so all six values are read every time.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")

                ' A wrong answer is a normal outcome, not an error, so it is still reported as
                ' Ok. The Finally block runs before this Return completes.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Select Case True takes the first case that is True, so the order of the cases is
            ' the grading rule. 0 gives response B, any other value except 15 gives response
            ' C, and exactly 15 gives full marks. The comparison is exact on the Single value,
            ' so 15.5 falls into response C.
            Select Case True
                Case oPresentation.Slides(1).Shapes(iShapeIndex).Rotation = 0 'L'exercice n'a pas été validée
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")

                    'Trace Fin
                    Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                Case oPresentation.Slides(1).Shapes(iShapeIndex).Rotation <> 15 'L'exercice n'a pas été validé, mais la forme a bien été pivotée
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")

                    'Trace Fin
                    Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                ' No Return here, unlike the other cases. Execution falls through to the trace
                ' "Ok" after Finally, and the method returns Ok with score 100.
                Case Else 'L'exercice a été réussie
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone
            End Select

        Catch oJalralorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch oException As Exception
            'Creation de l'exception enrichi 
            Dim oJalralorException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString()), oException)
            oJalralorException.ErrorNumber = enuExceptionNumber.AU2x5315_Test_Error

            'Ajout de l'enregistrement de l'erreur dans la trace 
            Trace.TraceError("Error : " & oJalralorException.ToString())

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oJalralorException
        Finally
            'Libération des variables
            oPresentation = Nothing
        End Try

        'Trace de Fin 
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        'Renvoye le rapport de test
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

    'Permet de restaurer l'état du composant
#Region "TestComplete"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState

        'Trace Debut
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' Common tasks decide whether the normal restore sequence below can run.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks report Ko, only the files in the Jalralor folders are
                ' closed before Ko is returned. The presentation and application settings are
                ' then not restored. Any other non-Ok state is returned with no cleanup at
                ' all.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme uniquement les fichiers JalralorFolders
                    Dim oCloseAllFilesInJalralorFoldersReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseAllFilesInJalralorFoldersReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace Fin
                        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseAllFilesInJalralorFoldersReadyState
                    End If
                End If

                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restore le paramétrage de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'On ferme toutes les présentations serveurs
            My.Component.TestComplete.CloseWorkingFile(Resources)

            'Ferme toutes les présentations diverses
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' If other files cannot be closed, the method returns before the application
            ' settings are restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restore le paramétrage de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme uniquement les fichiers JalralorFolders
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Tâches finales
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Fin
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch oJalralorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch oException As Exception
            'Creation de l'exception enrichi 
            Dim oJalralorException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString()), oException)
            oJalralorException.ErrorNumber = enuExceptionNumber.AU2x5315_TestComplete_Error

            'Ajout de l'enregistrement de l'erreur dans la trace 
            Trace.TraceError("Error : " & oJalralorException.ToString())

            'Trace de Fin 
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oJalralorException
        Finally
            'On libère les variables
            oReturn = Nothing
            oTag = Nothing
        End Try

        'Trace Fin
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every restore and close step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
