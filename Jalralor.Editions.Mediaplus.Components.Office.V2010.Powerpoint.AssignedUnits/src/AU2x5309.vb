' Runs one PowerPoint exercise through six phases, each a chain of helper calls where any ready
' state other than Ok ends the phase early and is returned as is. PreInit checks the environment
' and saves application settings. Init copies the exercise file into the working folder and opens
' it. InitComplete calls helpers on slide 2 and saves. PreTest validates the presentation and
' locates a shape on slide 2, Test grades that shape's outline, and TestComplete restores settings
' and closes files. Every phase rethrows WindowsApplicationException unchanged and wraps any other
' exception in one carrying that phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Forms

Class AU2x5309
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication, then handed to SaveParamPresentation and
    ''' FinalTasks in Init and to both restore calls in TestComplete, so PreInit must run before
    ''' those phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Shape state set by PreTest from CheckPresentationShape; Test reads its ShapeIndex, so Test
    ''' depends on PreTest having run on the same instance. Locals named oReturn in PreInit and
    ''' PreTest hide this field, which is why PreTest writes it as Me.oReturn.
    ''' </summary>
    Private oReturn As Tools.Tag.ShapeState
    ''' <summary>
    ''' Created once by the field initializer and set to Nothing in TestComplete's Finally block.
    ''' </summary>
    Private oTag As New Tools.Tag

#Region "Guid Assigned Unit et ExceptionNumber"
    ''' <remarks>Attente de la création du Guid de l'unité actuelle</remarks>
    Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Every instance reports the empty Guid as its identifier.
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Liste contenant les numéros d'erreur de chaque fonction de l'Assigned Unit
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each value becomes the ErrorNumber of the exception that wraps an unexpected error in
        ''' the matching phase; the numbers run consecutively from PreInit to TestComplete.
        ''' </summary>
        AU2x5309_PreInit_Error = 2214189
        AU2x5309_Init_Error = 2214190
        AU2x5309_InitComplete_Error = 2214191
        AU2x5309_PreTest_Error = 2214192
        AU2x5309_Test_Error = 2214193
        AU2x5309_TestComplete_Error = 2214194
    End Enum
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Shadows hides the base member, so code reaching Paths through a base-class reference gets
    ''' the base member instead of this one, which reads and writes pioPaths directly.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    ''' Runs initAU, isApplicationInstalled and IsDialogBoxClosed in that order and stops at the
    ''' first whose ready state is not Ok; the common tasks and the saving of application parameters
    ''' run only after all three pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' This local hides the oReturn field for the rest of the Try block.
            Dim oReturn As AssignedUnit.ReadyState

            'Initilisation des Paths et test d'existence du template
            oReturn = My.Component.PreInit.initAU(Me.Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReturn
            oReturn = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            oReturn = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            'Tache Communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Paths)

            'Tache Spécifiques
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex_win As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is already the type callers receive, so it is rethrown
            ' with its own error number kept.
            Throw

        Catch ex As Exception

            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the PreInit number, and it is logged before being thrown.
            Dim ex_win_new As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex_win_new.ErrorNumber = enuExceptionNumber.AU2x5309_PreInit_Error
            Trace.TraceError("Error : " & ex_win_new.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex_win_new

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check passed; the base class's PreInit result becomes the return
        ' value.
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim moFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim moFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim moPresentation As Presentation = Nothing

        Try
            'Attribution des valeurs au paramètre - Fonction InitDefaultFolderInfos - Partage de la méthode pour tous les exercices
            moFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            moFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination is Paths indexed by Resources, the same folder PreTest and
            ' TestComplete use to find the copy.
            moFolderInfos.DestinationFolder = Paths(Resources)

            'Chargement du fichier d'exercice
            moFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            moFolderInfos.FileInfosList.Add(moFileInfos)
            ' The copy must exist before the Open call below, which opens it from the destination
            ' folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(moFolderInfos, False)

            'Ouverture du fichier d'exercice
            My.Component.ApplicationManager.Application.Activate()
            ' The path joins the destination folder and destination name used for the copy. The
            ' three MsoTriState arguments map in order to Presentations.Open's ReadOnly, Untitled
            ' and WithWindow, so the copy opens editable, keeps its file name and gets a window.
            moPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(moFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation.
            If moPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

#Region "Individuel"
            'Sauvegarde des paramètres de présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)
#End Region

            'Tache Communes
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex_win As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex_win_new As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex_win_new.ErrorNumber = enuExceptionNumber.AU2x5309_Init_Error
            Trace.TraceError("Error : " & ex_win_new.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex_win_new
        Finally
            ' References are dropped on every exit path, including thrown exceptions.
            moFolderInfos = Nothing
            moFileInfos = Nothing
            moPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim oRetour As AssignedUnit.ReadyState
            Dim appPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(appPresentation)

            'traitement individuel

            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 2, True)
            ' Slide 2 is also the slide PreTest inspects and Test grades.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)
            ' Executing FileSave after these calls writes the presentation's current state to the
            ' copy on disk before FinalTasks runs.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok result here is returned directly; otherwise the base InitComplete result is
            ' returned.
            oRetour = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oRetour
            End If

        Catch ex_win As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex_win_new As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex_win_new.ErrorNumber = enuExceptionNumber.AU2x5309_InitComplete_Error
            Trace.TraceError("Error : " & ex_win_new.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex_win_new
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Each check runs only if the previous one returned Ok, and the first failure is returned:
    ''' common tasks, finding the copy by its full path, whether it is active, tags, the slide count
    ''' 4 passed to SlidesOk, then the two shape checks on slide 2.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim moPresentation As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Controles commmuns
            Dim oReturn As AssignedUnit.ReadyState

            oReturn = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If
            My.Component.ApplicationManager.Activate(False)
            ' Every later check uses moPresentation after this call, which receives it together
            ' with the full path of the copy Init made.
            oReturn = My.Component.PreTest.GetPresentation(Me.Resources, moPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If Not oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.IsPresentationActive(Me.Resources, moPresentation)
            If Not oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.TagOk(Me.Resources, moPresentation)
            If Not oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.SlidesOk(Me.Resources, moPresentation, 4)
            If Not oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' The result goes to the field, not the local, because Test reads its ShapeIndex
            ' later; it stays stored even when the following checks fail.
            Me.oReturn = oTag.CheckPresentationShape(moPresentation, 2, Me.Resources.GetStringValue("Var_TagLine"), True)
            ' The shape type argument is the value 0 cast to MsoAutoShapeType.
            oReturn = My.Component.PreTest.IsFormDeleted(Me.Resources, moPresentation, 2, Me.oReturn, CType(0, MsoAutoShapeType))
            If Not oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.IsFormGrouped(Me.Resources, moPresentation, 2, Me.oReturn)
            If Not oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

        Catch ex_win As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex_win_new As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex_win_new.ErrorNumber = enuExceptionNumber.AU2x5309_PreTest_Error
            Trace.TraceError("Error : " & ex_win_new.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex_win_new
        Finally
            ' Clears the local reference only; Me.oReturn stays set for Test.
            moPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Checks three outline properties of one shape on slide 2 in a fixed order and stops at the
    ''' first mismatch with score 0 and that check's message; if all match the score is 100. The
    ''' ready state is Ok on every normal return, so the grade is carried only by result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim iNumShape As Integer = 0
        Dim oPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before any check, so the caller never keeps a previous result object.
        result = New AssignedUnit.Result
        ' This line sits outside the Try, so an error here propagates without the Test error
        ' number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            'Coupure étoile
            iNumShape = Me.oReturn.ShapeIndex
            ' A transparency of 1 is a fully transparent outline and is checked first: an outline
            ' with transparency 1 and weight 3 still gets response A.
            If oPresentation.Slides.Item(2).Shapes.Item(iNumShape).Line.Transparency = 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Epaisseur de la ligne
            If oPresentation.Slides.Item(2).Shapes.Item(iNumShape).Line.Weight <> 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Type de ligne
            If oPresentation.Slides.Item(2).Shapes.Item(iNumShape).Line.DashStyle <> MsoLineDashStyle.msoLineSysDash Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three checks passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex_win As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex_win_new As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex_win_new.ErrorNumber = enuExceptionNumber.AU2x5309_Test_Error
            Trace.TraceError("Error : " & ex_win_new.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex_win_new
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Restores and closes in a fixed order: presentation parameters, working file 1, other files,
    ''' application parameters, every file in the exercise folders, then the final tasks; the first
    ''' non-Ok result among the closing and final steps stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oRetour As AssignedUnit.ReadyState

            oRetour = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not oRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When the common tasks report None rather than another non-Ok state, the files in
                ' the exercise folders are closed first; a failed close is returned instead, and a
                ' successful one still returns the None result.
                If oRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oRetourClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                    If Not oRetourClose.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oRetourClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRetour
            End If

            'traitements individuels

            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' The result of closing the working file is not checked before the other files are
            ' closed.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oRetour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not oRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRetour
            End If

            ' Application parameters are restored only after the working and other files are
            ' closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            oRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            If Not oRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRetour
            End If

            oRetour = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not oRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRetour
            End If

        Catch ex_win As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex_win_new As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex_win_new.ErrorNumber = enuExceptionNumber.AU2x5309_TestComplete_Error
            Trace.TraceError("Error : " & ex_win_new.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex_win_new
        Finally
            ' Both fields are cleared on every exit, including early returns and exceptions; oTag
            ' is created only by its field initializer, so nothing in this class recreates it.
            Me.oReturn = Nothing
            Me.oTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step returned Ok; the base class's TestComplete result becomes
        ' the return value.
        Return MyBase.TestComplete
    End Function
#End Region

End Class
