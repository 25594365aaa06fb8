' Grades a PowerPoint exercise in which the learner must save a particular theme file in the
' themes folder and base the presentation on a named template. The host drives it through PreInit,
' Init, InitComplete, PreTest, Test and TestComplete, in that order. PreInit checks the
' environment and captures window settings into pioUserParameters, which Init and TestComplete
' reuse to save and restore presentation and application state. Init copies the exercise file into
' the working folder and opens it, while InitComplete removes any existing theme file and saves,
' so the file can only exist at test time if the learner created it. Test loads that theme into a
' hidden presentation and passes its theme to Theme, which compares colours and fonts against
' fixed expected values; TestComplete then deletes the theme file again and tidies up.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports System.IO

Friend Class AU2x5503
    Inherits AssignedUnitModel

#Region "Enum"

    ''' <summary>
    ''' Enumération des numéros d'erreur associés aux exceptions
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase tags the exceptions it wraps with its own number from this list, so a logged
        ''' error shows which phase failed; exceptions that are already WindowsApplicationException
        ''' pass through with whatever number they carry.
        ''' </summary>
        AU2x5503_PreInit_Error = 2214504
        AU2x5503_Init_Error = 2214505
        AU2x5503_InitComplete_Error = 2214506
        AU2x5503_PreTest_Error = 2214507
        AU2x5503_Test_Error = 2214508
        AU2x5503_TestComplete_Error = 2214509
        AU2x5503_Theme_Error = 2214524
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Filled by PreInit and extended by SaveParamPresentation in Init, then restored in
    ''' TestComplete; PreInit must run first, or Init and TestComplete work with an unset field.
    ''' </summary>
    Private pioUserParameters As V2010.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Full path of the theme file, rebuilt the same way in InitComplete, Test and TestComplete
    ''' from the themes folder and the Var_ThemeFile resource, so all three phases act on the same
    ''' file.
    ''' </summary>
    Private sThemeFile As String

#End Region

#Region "AssignedUnit Model"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Récupères les répertoires utilisées dans le déroulement
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As V2010.Powerpoint.Component.Paths
        Get
            ' Casts the inherited pioPaths field to the PowerPoint-specific Paths type so that
            ' SourceFilePath, FullThemesPath and FullTemplatePath are reachable.
            Return CType(pioPaths, V2010.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Pré-initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        'Méthode d'entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Each check returns its ReadyState as soon as it is not Ok, so CommonTasks and
        ' SaveParamApplication run only after the application is found installed and no dialog box
        ' is open.
        Try

            'Initialisation de la classe
            Dim result As ReadyState = My.Component.[PreInit].initAU(Resources)

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Vérifie si l'application est installé
            result = My.Component.[PreInit].isApplicationInstalled(Resources)

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'Vérifie que toutes les boites de dialogues ont été fermé 
            result = My.Component.[PreInit].IsDialogBoxClosed(Resources)

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'Initialisation de l'exercice
            My.Component.[PreInit].CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Sauvegarde des paramètres de la fenêtre
            pioUserParameters = My.Component.[PreInit].SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            'On a déjà logué l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown unchanged so the error number already set by the lower layer is kept.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number and logged once here before
            ' being thrown.
            Dim objError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU2x5503_PreInit_Error
            Trace.TraceError("Error : " & objError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objError

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check was Ok; the base class decides the final ReadyState.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        'Déclaration des objets
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim presentation As Presentation = Nothing

        'Méthode d'entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The folder pair carries the exercise file from the source folder into the working
            ' folder that PreTest and TestComplete later resolve through Paths(Resources).
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            'Récupération des chemins des fichiers
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest locates the file with the same destination expression, so both must keep
            ' agreeing.
            oFolderInfos.DestinationFolder = Paths(Resources)

            'Définitions des fichiers à copier
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' The destination name must match the one used to open the file below and in PreTest,
            ' otherwise the opened path points to no copied file.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copie des fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            'Activation de l'application
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Presentations.Open is called with ReadOnly and Untitled off and WithWindow on, so
            ' the copy opens as an editable, named document in its own window, which is maximised
            ' only when the open returned a presentation.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are saved after the file is open, into the same object that
            ' PreInit filled, so TestComplete can restore both kinds of setting from it.
            My.Component.[Init].SaveParamPresentation(pioUserParameters)
            My.Component.[Init].FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5503_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            'Libération des objets
            oFolderInfos = Nothing
            ' Clearing the locals only drops the managed references; the opened presentation stays
            ' open in PowerPoint for the learner.
            oFileInfos = Nothing
            presentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Exécute les actions de la post-initialisation 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        'Méthode d'entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


            'Initialisation de l'exercice
            Dim presentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' Works on whichever presentation is active, which at this point is expected to be the
            ' one Init just opened.
            My.Component.InitComplete.CommonTasks(presentation)

            'Active l'affichage normal sur la première diapositive
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            'Vérifie s'il le fichier thème est présent
            sThemeFile = Paths.FullThemesPath(Resources) & "\" & Resources.GetStringValue("Var_ThemeFile")
            ' Any earlier copy of the theme file is removed, with attributes reset to Normal first
            ' so a read-only file can still be deleted; Test then only finds the file if it was
            ' created during the exercise.
            If System.IO.File.Exists(sThemeFile) Then
                System.IO.File.SetAttributes(sThemeFile, FileAttributes.Normal)
                System.IO.File.Delete(sThemeFile)
            End If

            ' Runs the ribbon's FileSave command on the active presentation so the prepared state
            ' is written to disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Taches de fin
            Dim result As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            ' A non-Ok result from FinalTasks is returned as is, and the base InitComplete is
            ' skipped.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5503_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Manipulations à effectuer avant l'examen pour conditionner le fichier à tester
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim presentation As Presentation = Nothing

        'Méthode d'entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim result As ReadyState

            'Vérifie si le fichier a été modifié si contrainte 1
            result = My.Component.PreTest.CommonTasks(Resources)
            ' Every check below returns its ReadyState at the first non-Ok result, so later checks
            ' can rely on the presentation having been found and being active.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Tentative d'activation de l'application
            My.Component.ApplicationManager.Activate(False)

            'Tentative de récupèration de la présentation active
            result = My.Component.PreTest.GetPresentation(Resources, presentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' GetPresentation fills the presentation variable by reference from the working-file
            ' path; a non-Ok result leaves nothing usable for the checks that follow.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérification de la si la présentation est active
            result = My.Component.PreTest.IsPresentationActive(Resources, presentation)

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérification si toutes les images et rubans sont conformes
            result = My.Component.PreTest.TagOk(Resources, presentation)

            ' TagOk and SlidesOk both inspect the presentation found above; the value 5 is passed
            ' to SlidesOk unchanged.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérification si toutes les images et rubans sont conformes
            result = My.Component.PreTest.SlidesOk(Resources, presentation, 5)

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5503_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        Finally
            'Libération des objets
            presentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks passed; the base class supplies the returned ReadyState.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Examine le travail
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        'Récupère l'application active
        Dim presentationElève As Presentation = Nothing
        Dim presentationComparaison As Presentation = Nothing

        'Déclaration des variables
        Dim resSousTitreTheme As Boolean = False
        Dim resPoliceStyleSousTitre As Boolean = False

        'Méthode d'entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before anything else, so the caller always receives a new
        ' object through the ByRef parameter, even if an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Récupération de la présentation de l'élève
        presentationElève = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Vérifie si le thème "Média+" est installé
            sThemeFile = Paths.FullThemesPath(Resources) & "\" & Resources.GetStringValue("Var_ThemeFile")
            ' The grade is reported only through result.Score and result.Message. Every finished
            ' path, pass or fail, returns an Ok ReadyState, and only an exception signals a
            ' failure of the phase itself.
            If Not System.IO.File.Exists(sThemeFile) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'La présentation doit avoir un modèle DIP pour réussir
            If presentationElève.TemplateName.ToLower() <> Resources.GetStringValue("Var_Template").ToLower() Then
                ' Reached when the active presentation's TemplateName differs from the
                ' Var_Template resource after both are lower-cased, so a template named Report
                ' would still match a resource value of REPORT.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Crée une nouvelle présentation
            presentationComparaison = My.Component.ApplicationManager.Application.Presentations.Add(MsoTriState.msoFalse)

            '  Chargement du thème à partir du fichier de thème Office
            presentationComparaison.ApplyTheme(sThemeFile)

            'Vérifie que tous les font et couleurs du thème sont respectés
            Theme(presentationComparaison.SlideMaster.Theme, resSousTitreTheme, resPoliceStyleSousTitre)

            'Vérifie les couleurs du thème
            If Not resSousTitreTheme Then
                ' Reached when any of the twelve theme colours differs. The colours and fonts
                ' checked belong to a presentation created without a window and given the saved
                ' theme file, not to the learner's presentation.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' Closing and clearing the variable here keeps the Finally block from trying to
                ' close the same presentation a second time.
                presentationComparaison.Close()
                presentationComparaison = Nothing
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie les polices 
            If Not resPoliceStyleSousTitre Then
                ' Reached when all colours matched but a heading or body font did not;
                ' resPoliceStyleSousTitre starts False, and Theme sets it only after the colour
                ' check has passed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                presentationComparaison.Close()
                presentationComparaison = Nothing
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Fermeture du document en mémoire
            presentationComparaison.Close()
            presentationComparaison = Nothing

            ' Full marks require four things: the theme file exists, the template matches, and
            ' Theme reported both colours and fonts as matching.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5503_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        Finally
            'Libération des objets
            presentationElève = Nothing
            ' The variable is still set here only if an exception was raised after the comparison
            ' presentation was created. A failure while closing it is logged and swallowed so it
            ' cannot replace the exception already in flight.
            If Not presentationComparaison Is Nothing Then
                Try
                    presentationComparaison.Close()
                Catch exClose As Exception
                    Trace.TraceError("Error : " & exClose.ToString)
                End Try
            End If
            presentationComparaison = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Exécute les actions nécessaires à la fin de chaque test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState

        'Méthode d'entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Taches communes
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None result from CommonTasks still triggers cleanup of the working and
                ' template folders before returning; any other non-Ok result is returned straight
                ' away.
                If result.ReadyState = ReadyState.EnuReadyState.None Then

                    ' If that cleanup also fails, its result is returned instead of the original
                    ' one.
                    Dim result2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If result2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result2
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Efface le fichier thème créé dans le dossier des thèmes
            sThemeFile = Paths.FullThemesPath(Resources) & "\" & Resources.GetStringValue("Var_ThemeFile")
            ' The theme file is deleted again, with attributes reset first, so the next run does
            ' not start with the learner's file already in place.
            If System.IO.File.Exists(sThemeFile) Then
                System.IO.File.SetAttributes(sThemeFile, FileAttributes.Normal)
                System.IO.File.Delete(sThemeFile)
            End If

            'Restaure les paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les fichiers éventuels de l'élève
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Files left open by the learner are closed after the working file; a non-Ok result
            ' here returns before the window settings are restored.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Restaure les paramètres de la fenêtre
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Supprime les fichiers du dossier jalralor des documents
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            ' Cleans the working and template folders only after the steps above have closed the
            ' presentations; a non-Ok result stops before FinalTasks.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Taches de fin
            result = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' FinalTasks runs last; its non-Ok result is returned, and the base TestComplete is
            ' skipped.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5503_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Vérifie si c'est le thème média+ a été utilisé
    ''' </summary>
    ''' <param name="oTheme"></param>
    ''' <remarks></remarks>
    Public Sub Theme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme, ByRef bColorScheme As Boolean, ByRef bThemeFontScheme As Boolean)

        'Déclaration des variables
        Dim NumColor As Integer
        ' Expected colour values, compared position by position: entry 0 against scheme slot 1, up
        ' through entry 11 against slot 12, each as the RGB integer Office reports.
        Dim lColorCode() As Integer = New Integer(11) {&H0, &HFFFFFF, &H303B4E, &HC9EEFB, &H2EA2F0, &H4E64A5, &H808BB5, &H6D98C3, &H7495A1, &H2975C1, &H1F1FAD, &H2FC4FF}
        ' Expected names for the heading fonts (MajorFont) in language slots 1 to 3; lAsianCode
        ' holds the expected names for the body fonts (MinorFont).
        Dim lLatinCode() As String = New String(2) {"Century Gothic", "", ""}
        Dim lAsianCode() As String = New String(2) {"Century Gothic", "", ""}
        Dim NumFont As Integer
        Dim NumFontAsian As Integer

        'Méthode d'entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "Theme")

        Try

            'Vérifie les couleurs du thème
            For NumColor = 0 To 11
                ' The loop stops at the first mismatch, sets bColorScheme to False and leaves
                ' bThemeFontScheme untouched, so in that case the caller's own initial value
                ' decides the font flag.
                If oTheme.ThemeColorScheme.Colors(CType(NumColor + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB <> lColorCode(NumColor) Then
                    bColorScheme = False
                    TraceHelp.FinTrace(Me.GetType.ToString, "Theme", "Couleurs Thème : false")
                    Exit Sub
                End If
            Next NumColor

            ' The colour flag is set before fonts are checked, so a later font mismatch still
            ' reports the colours as matching.
            bColorScheme = True

            'Vérifie les polices de titre 
            For NumFont = 0 To 2
                ' MsoFontLanguageIndex values 1, 2 and 3 select the Latin, complex-script and East
                ' Asian fonts of the heading font set; each name is compared with the entry at the
                ' same position.
                If oTheme.ThemeFontScheme.MajorFont.Item(CType(NumFont + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> lLatinCode(NumFont) Then
                    bThemeFontScheme = False
                    TraceHelp.FinTrace(Me.GetType.ToString, "Theme", "Polices Thème : false")
                    Exit Sub
                End If
            Next NumFont

            'Vérifie les polices de style
            For NumFontAsian = 0 To 2
                ' Checks the same three slots for the body font set; either loop sets
                ' bThemeFontScheme to False at its first mismatch and exits.
                If oTheme.ThemeFontScheme.MinorFont.Item(CType(NumFontAsian + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> lAsianCode(NumFontAsian) Then
                    bThemeFontScheme = False
                    TraceHelp.FinTrace(Me.GetType.ToString, "Theme", "Polices Thème : false")
                    Exit Sub
                End If
            Next NumFontAsian

            ' Reached only when all twelve colours and all six font names matched.
            bThemeFontScheme = True

            TraceHelp.FinTrace(Me.GetType.ToString, "Theme", "Ok")

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Theme")
            Throw
        Catch ex As Exception
            ' Unexpected errors while reading the theme are wrapped with the Theme number and
            ' logged before being thrown to Test, which rethrows a WindowsApplicationException
            ' unchanged.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isMedianTheme de la classe Tools", ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5503_Theme_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Theme")
            Throw ex2
        End Try

    End Sub

#End Region

End Class
