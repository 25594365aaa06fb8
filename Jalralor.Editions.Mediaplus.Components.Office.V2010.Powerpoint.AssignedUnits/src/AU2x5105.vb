' Runs one PowerPoint exercise through the lifecycle the host calls in order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks that the application is ready,
' restarts it and stores the user's settings in pioUserParameters. Init and TestComplete then use
' that field to adjust the settings and later restore them, so PreInit must run first on the same
' instance. Init copies a source presentation into the personal folder and opens it, InitComplete
' prepares and saves it, and PreTest checks it before Test grades the window layout and
' TestComplete closes everything. Each phase rethrows a WindowsApplicationException unchanged and
' wraps any other exception with that phase's code from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.PowerPoint

Friend Class AU2x5105
    Inherits AssignedUnitModel


#Region "Declaration"
    ''' <summary>
    ''' Revision Classe AU2x5105
    ''' </summary>
#End Region


#Region " Private Variables "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, passed to SaveParamPresentation and FinalTasks in
    ''' Init, and handed back to the two Restore methods in TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Public Functions "

    ''' <summary>
    '''     Retourner l'identifiant de la classe
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member, so code using this class's Paths reads and writes pioPaths, a field
    ''' not declared here; code that goes through a base-class reference gets the base member
    ''' instead.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

#End Region


#Region " Public Functions "

    ''' <summary>
    ''' Pré initialisation de de l'UA2x5105
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The checks run in a fixed order and stop at the first state that is not Ok,
            ' returning it instead of the base result; the restart and the settings capture happen
            ' only after all three checks pass.
            Dim riReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return riReadyState

            '--- Vérifier que l'application est installé
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            ' Vérifier si toutes les fenêtres bloquants sont fermées 
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            '--- Fermer l’application puis la rouvrir
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Sauvegarde des parametres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException from a helper keeps its own error number by being
            ' rethrown as is; only other exceptions get the PreInit code below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is passed to the wrapper, which is logged with
            ' Trace.TraceError before being thrown.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5105_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and nothing threw; the final state then comes
        ' from the base implementation.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    '''     Initialisation de l'UA2x5105
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFolderInfos As FolderInfos = Nothing
        Dim oFileInfos As FileInfos = Nothing
        Dim oPresentation As Presentation = Nothing
        ' Every exit from Init, normal or through either catch, calls FinTrace once to match this
        ' DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Builds a one-file copy job: File_SourceName_1 in the source folder is copied to the
            ' personal folder under the name File_DestinationName_1.
            oFolderInfos = New FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy just made, building its path from the same destination folder and
            ' name used for the copy and making it absolute with GetFullPath.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The window is maximized only when Open returned a presentation; if it returned
            ' Nothing, the parameter steps still run.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Reinitialiser les parametres de la presentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Reinitialiser les parametres de l'application
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5105_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Runs on success and on every exception path, dropping the local references,
            ' including the COM Presentation object.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    '''     InitComplete de l'UA2x5105
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on whatever presentation is active, which is the copy Init opened and
            ' maximized.
            Dim oPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            ' preparer la presentation privee de proprietes pptSelect...
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Passer en mode normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Enregistrer la Presentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Taches finales : gestion des photos et tags
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned as is; otherwise the base InitComplete
            ' result is returned.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5105_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    '''     Pre-test de de l'UA2x5105
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check runs only if the previous one returned Ok, and the first state that is
            ' not Ok goes back to the caller.
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The path is built exactly as in Init, personal folder plus File_DestinationName_1,
            ' and oPresentation is passed on to each of the later checks.
            ReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Verifier que la presentation est bien active
            ReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Verifier que la presentation a bien le tag
            ReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Verifier que la presentation à bien le nombre de vues attendu
            ReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 3)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5105_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    '''     Test de l'UA2x5105
    ''' </summary>
    ''' <param name="result"></param>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Becomes True once any pane of the window reports ppViewSlide; if it stays False, the
        ' slide pane is not shown.
        Dim ImportWindow As Boolean = False
        Dim oDocumentWindow As DocumentWindow = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Initialisation du Result.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            Try
                oDocumentWindow = My.Component.ApplicationManager.Application.ActiveWindow
            Catch comEx As System.Runtime.InteropServices.COMException
                ' A graded failure still returns an Ok ready state: a score of 0 is a valid
                ' outcome, and the caller reads the verdict from result, not from the state.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try
            ' Vérifier l'affichage en mode Normal de l'application PowerPoint
            If My.Component.ApplicationManager.Application.Caption.StartsWith(Resources.GetBaseStringValue("Var_CaptionModeLecture")) OrElse Not (oDocumentWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Vérifier si le volet diapositive est visible
                For i As Integer = 1 To oDocumentWindow.Panes.Count
                    If oDocumentWindow.Panes(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlide Then
                        ImportWindow = True
                        Exit For
                    End If
                Next

                If ImportWindow = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                Try
                    ' Vérifier si la deuxième diapositive est active 
                    If Not oDocumentWindow.Selection.SlideRange Is Nothing AndAlso Not oDocumentWindow.Selection.SlideRange.Name = Resources.GetStringValue("Var_Slide2Name") Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Catch comEx As System.Runtime.InteropServices.COMException
                    ' A COMException while reading the selection or its slide range is graded the
                    ' same way as selecting the wrong slide.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End Try
            End If

            ' Renvoyer le score et le message de réussite
            result.Score = 100
            ' Reached only after every check passes, so a score of 100 is paired with the
            ' HtmlWellDone message.
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5105_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            oDocumentWindow = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Ok here means only that grading ran to the end; the pass or fail verdict is held in
        ' result.Score and result.Message.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    '''     TestComplete de l'UA2x5105
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When CommonTasks returns None, every file in the personal and template folders is
            ' closed first. If that close fails, its state is returned. If it succeeds, its Ok
            ' state is returned and all restore steps below are skipped. Any other non-Ok state
            ' from CommonTasks is returned unchanged.
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Remettre les parametres de PowerPoint à leur valeur initiale + supprimer l'affichage en miniature des diapositives
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Fermer la présentation
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer le(s) fichier(s) portant le bookmark Fin de TestComplete
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Remettre les parametres de l'ppli à leur valeur initiale
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The same folder sweep as in the None branch, run here after both kinds of settings
            ' are restored.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' FinalTasks is the last step; the base TestComplete result is returned only when it
            ' gives Ok.
            ReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5105_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' Exception que peut générer le composant
    ''' Num Exceptions Personnalisées "2213978" à "2213999"
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Six of the reserved codes are used, one per lifecycle phase, each set on the wrapper
        ''' exception in that phase's catch block.
        ''' </summary>
        AU2x5105_PreInit_Error = 2213978
        AU2x5105_Init_Error = 2213979
        AU2x5105_InitComplete_Error = 2213980
        AU2x5105_PreTest_Error = 2213981
        AU2x5105_Test_Error = 2213982
        AU2x5105_TestComplete_Error = 2213983
    End Enum

End Class
