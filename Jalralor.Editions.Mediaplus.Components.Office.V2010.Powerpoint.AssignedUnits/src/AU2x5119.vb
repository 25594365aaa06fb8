Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Graded exercise: copies and opens the practice file, checks that the learner has it in print
''' preview with all slides and two-slide handouts, scores 0 or 100, then restores the saved
''' settings. Later phases rely on fields set by earlier ones: PreInit saves the settings and
''' InitComplete stores the file names.
''' </summary>
Friend Class AU2x5119
    Inherits AssignedUnitModel


#Region "Variables Propres à la classe"

    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in InitComplete from the active presentation and read by CheckPreviewMode to
    ''' recognise that file's windows.
    ''' </summary>
    Private sPresentationName, sPresentationNameWithoutExt As String

#End Region

#Region "Propriétés propres à la classe"

    Protected Property Paths() As Component.Paths
        Get
            ' The base field is cast on each read. Assigning another type of paths object to
            ' it makes this getter throw InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Each phase has its own number so a logged failure shows where it happened. The values
    ''' must stay distinct from one another.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5119_PreInit_Error = 2214082    'Erreur lors du pré-init
        AU2x5119_Init_Error = 2214083       'Erreur lors de l'init
        AU2x5119_InitComplete_Error = 2214084       'Erreur lors du initcomplete
        AU2x5119_PreTest_Error = 2214085       'Erreur lors du pré-test
        AU2x5119_Test_Error = 2214086       'Erreur lors du test
        AU2x5119_TestComplete_Error = 2214087       'Erreur lors du testcomplete
        AU2x5119_CheckPreviewMode_Error = 2214088       'Erreur lors du checkPreviewMode
    End Enum

#Region "Override du modèle"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ' ----------------------------------------------------------------------------------------------------------------
    '                       Préinitialisation de la classe
    ' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        'Variables
        Dim oReadyState, oReadyStateGlobal As ReadyState

        With Resources
            'Trace de début 
            TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

            Try
                'Préinitialisation de la classe
                oReadyStateGlobal = My.Component.PreInit.InitAU(Resources)
                'Si erreur ou preinit pas prêt
                If oReadyStateGlobal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Return oReadyStateGlobal
                End If

                'Vérifie que l'application est installée
                oReadyState = My.Component.PreInit.IsApplicationInstalled(Resources)
                'Si erreur ou l'application n'est pas installée
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    'retourne l'état 
                    Return oReadyState
                End If

                'Vérifie qu'aucune boite de dialogue n'est ouverte
                oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
                'Si une boite de dialogue est ouverte
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    'retourne l'état 
                    Return oReadyState
                End If

                'Tâches communes à toutes les Upp
                My.Component.PreInit.CommonTasks(.ApplicationProcessName, Resources, Paths)

                ' This settings object is shared by Init, which adds the presentation settings
                ' to it, and TestComplete, which restores from it. If PreInit returns early,
                ' this line is never reached and the field stays Nothing.
                pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

            Catch ex As WindowsApplicationException
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                'Renvoyer l'exception
                Throw
            Catch ex As System.Exception
                'A pré -initialisation de la classe
                Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
                ' Only unexpected exceptions are wrapped with this phase's number. A
                ' WindowsApplicationException is rethrown above unchanged, so it keeps the
                ' number it was raised with.
                oEx.ErrorNumber = enuExceptionNumber.AU2x5119_PreInit_Error
                Trace.TraceError("Error : " & oEx.ToString)
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                'renvoyer l'exception bouclée
                Throw oEx
            End Try
        End With
        'Trace de Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'Retour standart
        Return MyBase.PreInit()
    End Function

    ' ----------------------------------------------------------------------------------------------------------------
    '                       Initialisation de la classe
    ' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState

        With Resources
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
            'Trace de début
            TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
            'initialisation d'objet (INFOS)
            Dim oFolderInfos As PluginComponent.FolderInfos
            Dim oFileInfos As PluginComponent.FileInfos

            Try
                'Copie les fichiers du cédérom vers le disque local
                '-----------------------------------
                oFolderInfos = New PluginComponent.FolderInfos
                'proprietes 
                oFolderInfos.SourceFolder = Paths.SourceFilePath 'dossier source
                ' PreTest rebuilds the same working path with File_DestinationName_1 to find
                ' the copy, so both places must use the same folder and resource key.
                oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources) 'dossier destination
                'initialisation de collection de fichiers sources et destination
                oFileInfos = New PluginComponent.FileInfos(.GetStringValue("File_SourceName_1"), .GetStringValue("File_DestinationName_1"))
                oFolderInfos.FileInfosList.Add(oFileInfos)
                ' The learner works on this copy in the working folder, never on the source
                ' file.
                PluginComponent.FileSystem.FileCopy(oFolderInfos, False)

                'activate application
                My.Component.ApplicationManager.Application.Activate()

                ' Presentations.Open takes ReadOnly, Untitled and WithWindow in that order.
                ' The copy is opened editable and keeps its file name, so the later FileSave
                ' writes back to it and the window caption carries the name CheckPreviewMode
                ' searches for. It also gets a visible window.
                oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, .GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                ' Maximises the active window only when Open returned a presentation.
                If Not (oPresentation Is Nothing) Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
                End If

                ' Stores the presentation settings into the object filled in PreInit.
                ' TestComplete restores them before closing the working file.
                My.Component.Init.SaveParamPresentation(pioUserParameters)

                My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

            Catch ex As WindowsApplicationException
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                'Renvoyer l'exception
                Throw
            Catch ex As System.Exception
                Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                oEx.ErrorNumber = enuExceptionNumber.AU2x5119_Init_Error
                Trace.TraceError("Error : " & oEx.ToString)
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                'renvoyer l'exception bouclée
                Throw oEx
            Finally
                'libération des objets
                oFolderInfos = Nothing
                oFileInfos = Nothing
                oPresentation = Nothing

            End Try
        End With
        'Trace de Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'Valeur de retour
        Return MyBase.Init()
    End Function

    ' ----------------------------------------------------------------------------------------------------------------
    '                       initalisation complete de la classe
    ' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        'Trace de début
        Dim oReadyState As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        With Resources
            'Tentative
            Try
                'Active la slide 3 en vue normale
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
                'Tâches communes à toutes les Upp
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                'En cas du pptx
                sPresentationName = My.Component.ApplicationManager.Application.ActivePresentation.Name
                ' Replace is case-sensitive and removes ".pptx" wherever it appears, e.g.
                ' "Practice.pptx" gives "Practice". A name ending in ".PPTX" or another
                ' extension is left unchanged, and then both caption searches look for the
                ' same text.
                sPresentationNameWithoutExt = sPresentationName.Replace(".pptx", "")

                'Sauvegarde le fichier
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
                'tâches finales communes à toutes les Upp 
                oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
                'si erreur ou initcomplete pas prêt
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    'Trace de Fin
                    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                    'retourne l'état
                    Return oReadyState
                End If

            Catch ex As WindowsApplicationException
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                oEx.ErrorNumber = enuExceptionNumber.AU2x5119_InitComplete_Error
                Trace.TraceError("Error : " & oEx.ToString)
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                'renvoyer l'exception bouclée
                Throw oEx
            End Try

        End With
        'Trace de Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ' ----------------------------------------------------------------------------------------------------------------
    '                       Pré-test de la classe
    ' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Dim oReadyState As ReadyState
        ' Filled by reference in GetPresentation and used by the checks that follow on the
        ' opened file.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Trace de début
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        'Tentative
        Try
            'Tâches communes à toutes les Upp
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            'Si erreur ou pre test pas près (ciblage IE ou nom de machine pas bon) 
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'retourne l'état
                Return oReadyState
            End If

            'Active l'application
            My.Component.ApplicationManager.Activate(False)
            'Ouvre la présentation 
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            'Si erreur ou pre test pas près (ciblage IE ou nom de machine pas bon) 
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'retourne l'état
                Return oReadyState
            End If

            'Vérifie que la présentation à tester est active
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            'Si erreur ou pre test pas près (ciblage IE ou nom de machine pas bon) 
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'retourne l'état
                Return oReadyState
            End If

            'Vérifie que la présentation à tester possède le tag     
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            'Si erreur ou pre test pas près (ciblage IE ou nom de machine pas bon) 
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'retourne l'état
                Return oReadyState
            End If

            'Vérifie que la présentation à tester n'a pas été modifiée
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            'Si erreur ou pre test pas près (ciblage IE ou nom de machine pas bon)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'retourne l'état
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            'Trace de Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'renvoyer l'exception
            Throw
        Catch ex As System.Exception
            'A pré test de la classe 
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5119_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            'Trace de Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'renvoyer l'exception bouclée
            Throw oEx
        Finally
            oPresentation = Nothing

        End Try
        'Trace de Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'Valeur de retour OK
        Return MyBase.PreTest
    End Function

    ' ----------------------------------------------------------------------------------------------------------------
    '                       Test de la classe
    ' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oApplication As Microsoft.Office.Interop.PowerPoint.Application = Nothing
        Dim oWindowPreview As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing

        'trace de début
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new result is created before any check, so the caller's reference is replaced even
        ' when the test later throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        'renvoyer le Score et le message d'echec personnalise s'il ya
        oApplication = My.Component.ApplicationManager.Application

        Try
            ' Fills oWindowPreview by reference with the print preview window of the practice
            ' file, if there is one.
            CheckPreviewMode(oWindowPreview)

            ' The checks run in a fixed order and the first failing one decides the message:
            ' no preview window gives A, a wrong print range gives B, a wrong output type
            ' gives C. A failed check is a grade, not an error, so the state returned is still
            ' Ok.
            If oWindowPreview Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ppPrintAll means the whole presentation is selected for printing, not the
            ' current slide or a custom range.
            If oWindowPreview.View.PrintOptions.RangeType <> Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Two slides per handout page is the required output.
            If oWindowPreview.View.PrintOptions.OutputType <> Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputTwoSlideHandouts Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when the preview window exists, prints all slides and uses
            ' two-slide handouts. There is no partial score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Trace de Fin
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Renvoyer l'exception
            Throw
        Catch ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5119_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            'Trace de Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'renvoyer l'exception bouclée
            Throw oEx
        Finally
            ' Clearing these locals only drops this method's references. It does not close the
            ' window or the presentation.
            oApplication = Nothing
            oWindowPreview = Nothing

        End Try
        'Trace de Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        'valeur de retour
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ' ----------------------------------------------------------------------------------------------------------------
    '                       Sous test de la classe
    ' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        Dim oReadyState As ReadyState

        'Trace de début
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        'Tentative
        Try
            'Tâches communes à toutes les Upp

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            'Si Erreur ou testcomplete pas prêt
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                'si La TestComplete est partiellement prêt a etre invalidé
                '(application fermée par Exemple)
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'fermeture de tout fichier resté ouvert dans les dossiers JALRALOR
                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                        'Trace de Fin
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        'retourne l'état 
                        Return oReadyState
                    End If
                End If

                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState
            End If
            'Restaure les paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            'Fermeture fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermeture des autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            'Si erreur ou testcomplete pas prêt

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Application settings are restored only after the working file and the other
            ' files have closed successfully. Any early return above leaves them unrestored.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'fermeture de tout fichier resté ouvert dans les dossiers JALRALOR
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Final tasks run only after the files are closed and both groups of settings are
            ' restored.
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace de Fin
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            'Trace de Fin
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Renvoyer l'exception
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5119_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            'Trace de Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'renvoyer l'exception bouclée
            Throw oEx
        End Try

        'Trace de Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'valeur de retour
        Return MyBase.TestComplete
    End Function

#End Region

    'Récupére la fenetre de l'aperçu 
    Private Sub CheckPreviewMode(ByRef oWindowPreview As Microsoft.Office.Interop.PowerPoint.DocumentWindow)
        'l'objet application 
        Dim oApplication As Microsoft.Office.Interop.PowerPoint.Application = Nothing
        'variables 
        Dim i As Integer

        'trace de début
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckPreviewMode")
        Try
            oApplication = My.Component.ApplicationManager.Application

            ' The Windows collection is indexed from 1.
            For i = 1 To oApplication.Windows.Count
                ' A window belongs to the practice file when its caption contains the saved
                ' name, with or without the ".pptx" ending, compared in lower case. Both names
                ' are set in InitComplete, so that phase must run first. If they are still
                ' Nothing, the call on them throws and is reported with the CheckPreviewMode
                ' error number.
                If oApplication.Windows(i).Caption.ToLower.IndexOf(sPresentationName.ToLower) <> -1 Or oApplication.Windows(i).Caption.ToLower.IndexOf(sPresentationNameWithoutExt.ToLower) <> -1 Then
                    If oApplication.Windows(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewPrintPreview Then
                        ' The loop does not stop at a match, so when several matching windows
                        ' are in print preview, the last one in the collection is kept. When
                        ' none matches, the argument keeps the value it came in with, which
                        ' Test passes as Nothing.
                        oWindowPreview = oApplication.Windows.Item(i)
                    End If
                End If

            Next i

        Catch ex As WindowsApplicationException
            'Trace de Fin
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewMode")
            'renvoyer l'exception
            Throw
        Catch ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckPreview", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5119_CheckPreviewMode_Error
            Trace.TraceError("Error : " & oEx.ToString)
            'Trace de Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewMode")
            'renvoyer l'exception bouclée
            Throw oEx
        Finally
            oApplication = Nothing
        End Try
        'Trace de Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewMode")

    End Sub

#End Region

End Class
