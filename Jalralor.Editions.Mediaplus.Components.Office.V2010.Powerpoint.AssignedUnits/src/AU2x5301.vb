' Runs one PowerPoint exercise through the plugin lifecycle and scores whether the user has
' selected a single tagged isosceles triangle on slide 1. PreInit checks the application and saves
' the user's settings. Init copies and opens the working file, and InitComplete tags slide 1 and
' saves it. PreTest validates the presentation and records the shape state. Test scores the
' selection, and TestComplete restores settings and closes and cleans up files. pioUserParameters
' links PreInit to TestComplete, and oReturn, filled in PreTest, is read by
' IsFormDeletedOrModified and Test, so PreTest must run before Test. Each phase returns early with
' any non-Ok ReadyState, rethrows WindowsApplicationException unchanged and wraps any other
' exception with a phase-specific error number.
#Region " Imports "

Imports Jalralor.Editions.Common.Exceptions

Imports System.IO
Imports System.Runtime.InteropServices

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

#End Region

Friend Class AU2x5301 : Inherits AssignedUnitModel

#Region " Declarations "

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that wraps an unexpected failure, one
    ''' value per lifecycle phase; IsFormDeletedOrModified sets none of them.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5301_PreInit_Error = 2214124
        AU2x5301_Init_Error = 2214125
        AU2x5301_InitComplete_Error = 2214126
        AU2x5301_PreTest_Error = 2214128
        AU2x5301_Test_Error = 2214129
        AU2x5301_TestComplete_Error = 2214131
    End Enum

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, handed to SaveParamPresentation and FinalTasks in
    ''' Init, and restored in TestComplete, so PreInit must succeed before the other phases use it.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Set in PreTest and read afterwards: LessShape and ShapeIndex in IsFormDeletedOrModified,
    ''' ShapeLevel in Test; cleared in TestComplete.
    ''' </summary>
    Private oReturn As Tag.ShapeState                           'Contient la valeur de retour de la fonction CheckPresentationShape de oTag
    ''' <summary>
    ''' Tag helper shared with PreTest; Test declares its own local instance with the same name
    ''' instead.
    ''' </summary>
    Private oTag As New Tools.Tag

#End Region

#Region " Properties "

    ''' <summary>
    ''' Guid Attribute to identify this class
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Property that expose the Component.Paths Class
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads and writes the inherited pioPaths field directly; elsewhere
            ' Me.Paths(Me.Resources) yields the working folder the exercise file is copied to and
            ' looked up in.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Overloaded Methods from ancestors "

    ''' <summary>
    ''' Overriden PreInit Method
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState

        ' The three readiness checks run in this order and the first non-Ok state is handed back
        ' at once, so later checks and the common tasks are skipped.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            oReadyState = My.Component.PreInit.initAU(Me.Resources)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return oReadyState

            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' Reached only after all three checks returned Ok.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Sauvegarde des paramètres de l’application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            ' An exception already of this type keeps its own number and is rethrown as is; any
            ' other type is wrapped below with the PreInit number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5301_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' The base implementation's ready state becomes the result only when every check passed
        ' and the settings were saved.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Overriden Init method
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFilesInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            ' The source folder comes from Paths.SourceFilePath and the destination is the working
            ' folder, the same folder PreTest later combines with File_DestinationName_1 to find
            ' the presentation.
            oFoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' A single source/destination file pair, both names read from resources; the
            ' destination name is reused when opening the file below and in PreTest.
            oFilesInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFilesInfos)

            'Copie du créamodule dans le dossier courant
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos, False)

            'Activation de l'application sur l'AU
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture de la présentation
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            'Fenêtre maximisée
            If Not oPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' Runs after the presentation was opened, using the settings captured in PreInit,
            ' before the common final tasks.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5301_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oEx
        Finally
            ' Runs on success and on failure, so the local references are dropped on every exit
            ' path.
            oFoldersInfos = Nothing
            oFilesInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Overriden InitComplet Method
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        ' Order matters: common tasks, then switch to slide 1 in normal view, tag the shapes on
        ' slide 1, save through the ribbon FileSave command, and only then the final tasks; saving
        ' after tagging keeps the tags in the file PreTest reopens by path.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            'Effectue les tâches communes à au plus 2 modèles
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            'On se met sur la diapositive active
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Apposition du tag
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'Sauvegarde de la presentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tâches finales communes
            oReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' A non-Ok result from the final tasks is returned in place of the base
            ' implementation's state.
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5301_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Overriden PreTest Method
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oTypeForm As Microsoft.Office.Core.MsoAutoShapeType
        ' Each check below must pass before the next runs. The presentation is fetched from the
        ' working-folder path and must be active, and its tag and slides must be correct. Then
        ' CheckPresentationShape is stored in oReturn before IsFormDeletedOrModified reads it.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Activation de l'application sur l'AU
            My.Component.ApplicationManager.Activate(False)

            'Récupération de la présentation
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Si le tag n'est pas correct à certaines planches on ne continue pas car toutes les formes ne pourraient pas être encore apposées et cela génèrerai des erreurs.
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 4)
            ' The literal 4 is passed to SlidesOk as given; a non-Ok state stops PreTest before
            ' the shape check.
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Permet de savoir si une forme a été supprimée ou s'il y en a trop par rapport à la planche Reponse. Opérations à réaliser avant d'appeler la fonction "SearchShapeIndex" (Sinon erreur)
            oReturn = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagTriangle"), True)

            'Numéro du type de la forme à verifier (Ici c'est le type Triangle isocèle)
            oTypeForm = Microsoft.Office.Core.MsoAutoShapeType.msoShapeIsoscelesTriangle

            ' Must follow the CheckPresentationShape call, because IsFormDeletedOrModified reads
            ' LessShape and ShapeIndex from oReturn; it inspects slide 1 against the isosceles
            ' triangle type chosen above.
            oReadyState = IsFormDeletedOrModified(resources:=Me.Resources, oPresentation:=oPresentation, iSlide:=1, oTypeForm:=oTypeForm)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            ' Ends the trace before passing the already-numbered exception on unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5301_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oEx
        Finally
            ' Clears the local presentation reference and shape type whether PreTest succeeded or
            ' threw.
            oPresentation = Nothing
            oTypeForm = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Overriden Test Method
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' This local oTag hides the field of the same name, so tag checks here use a fresh Tag
        ' rather than the one used in PreTest.
        Dim oTag As New Tools.Tag
        Dim oDocument As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' The caller's result is always replaced, so nothing from a previous attempt leaks into
        ' the score.
        result = New Result
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' Checks run in order and the first failure sets Score 0 with its message. The method
        ' still returns an Ok ready state, because the verdict travels in result, not in the
        ' ReadyState. Example: two shapes selected on a clean slide gives Score 0 with
        ' Html_Response_B.
        Try
            'Test si la planche est propre
            If oReturn.ShapeLevel > 0 Then
                ' A positive ShapeLevel recorded by PreTest ends the test with Html_Response_Z
                ' before the window or selection is looked at.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_Z")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_Z")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A window caption starting with the Var_CaptionModeLecture text is scored as a wrong
            ' answer with Html_Response_A.
            If My.Component.ApplicationManager.Application.Caption.StartsWith(Me.Resources.GetBaseStringValue("Var_CaptionModeLecture")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie qu’il y a une sélection dans la fenêtre Diapositive
            Try
                ' Reading ActiveWindow can raise a COMException, for example when no document
                ' window is available; that case is scored like a wrong selection rather than
                ' treated as an error.
                oDocument = My.Component.ApplicationManager.Application.ActiveWindow
            Catch e As COMException
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End Try
            ' Only a shape selection can pass; any other selection type gets Html_Response_A.
            If oDocument.Selection.Type <> Microsoft.Office.Interop.PowerPoint.PpSelectionType.ppSelectionShapes Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie qu’il n’y a qu’une forme sélectionnée
            If oDocument.Selection.ShapeRange.Count > 1 Then
                ' Selecting more than one shape is reported separately with Html_Response_B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que le tag de la forme correspond à celui recherché
            If (oTag.CheckTag(oDocument.Selection.ShapeRange(1), Me.Resources.GetStringValue("Var_TagTriangle"))) = False Then
                ' ShapeRange is 1-based, so this tests the only selected shape against the same
                ' Var_TagTriangle tag that PreTest checked.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when every earlier check passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5301_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oEx

        Finally
            ' Clears the local references on every path, including the early returns above.
            oPresentation = Nothing
            oDocument = Nothing
        End Try

        ' The success trace is tagged "Ok", matching the message key passed on the early returns.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Overriden TestComplete method
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' On success the steps run in this order: restore presentation settings, close working
            ' file 1, close other files, restore application settings, clean the working folders,
            ' then final tasks. Any non-Ok state stops the sequence and is returned.
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then

                ' A None state from the common tasks still triggers folder cleanup; if cleanup
                ' fails, its state is returned, otherwise the original None state is. This local
                ' oReturn hides the field of the same name.
                If (oReadyState.ReadyState = ReadyState.EnuReadyState.None) Then
                    Dim oReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oReturn
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture des autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Application settings are restored only after the other files closed successfully.
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres de PowerPoint
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)


            'Suppression des fichiers créés par le créamodule dans C:\Jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Cleans both the working folder and the full template path given by Paths.
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5301_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oEx

        Finally
            ' Clears the state shared with PreTest and Test on every exit path, whether
            ' TestComplete returned early, threw or succeeded.
            Me.oTag = Nothing
            Me.oReturn = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when every step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Permet de savoir si une forme a été supprimée ou s'il y en a une ou des nouvelles formes de trop
    ''' </summary>
    ''' <returns>ShowDialogAndStartAgain si une forme a été supprimée ou modifiée sur la slide, Ok sinon</returns>
    Private Function IsFormDeletedOrModified(ByVal resources As ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, ByVal oTypeForm As Microsoft.Office.Core.MsoAutoShapeType) As AssignedUnit.ReadyState
        ' Decides from oReturn whether slide iSlide was altered. A shape missing (LessShape)
        ' counts as modified. Otherwise the shape at ShapeIndex is checked: an AutoShapeType of -2
        ' counts as unmodified, and any other type must equal oTypeForm. Example: LessShape False
        ' and shape 3 is an isosceles triangle gives Ok. A rectangle there gives
        ' ShowDialogAndStartAgain.
        Dim oMessage As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim bIsModified As Boolean = False
        ' The trace is labelled with the calling phase "PreTest" rather than the class name.
        TraceHelp.DebutTrace("PreTest", "IsFormDeletedOrModified")
        Try
            'On arrete la fonction si une forme a été supprimée 
            If oReturn.LessShape Then
                bIsModified = True

                'Sinon, on vérifie que la dernière forme créée est bien la forme active qui a été copiée dans la slide
            Else : If oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType = -2 Then
                    bIsModified = False
                Else
                    If oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType <> oTypeForm Then
                        bIsModified = True
                    End If
                End If
            End If


            ' The warning content travels inside the returned state; this method builds it but
            ' does not display it.
            If bIsModified = True Then
                With oMessage
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace("PreTest", "IsFormDeletedOrModified", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
            Else
                TraceHelp.FinTrace("PreTest", "IsFormDeletedOrModified", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsFormDeletedOrModified")
            Throw
        Catch ex As Exception
            ' Unlike the phase methods, no ErrorNumber is assigned to this wrapper.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeletedOrModified", ex)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace("PreTest", "IsFormDeletedOrModified")
            Throw oEx
        End Try
    End Function

#End Region

End Class
