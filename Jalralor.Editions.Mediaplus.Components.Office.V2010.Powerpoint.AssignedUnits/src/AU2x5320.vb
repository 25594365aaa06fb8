' Runs one PowerPoint exercise as an assigned unit whose six phase overrides run in order: PreInit
' checks the application and saves user settings, Init copies the exercise file and opens it,
' InitComplete tags slide 4 and saves, PreTest validates the working file and finds the tagged
' picture, Test scores that picture's transparency color, and TestComplete restores settings and
' closes files. The phases share state through fields: pioUserParameters goes from PreInit to Init
' and TestComplete, and oReturn goes from PreTest to Test. When a check fails, a phase returns the
' non-Ok ReadyState at once. A WindowsApplicationException is rethrown unchanged, and any other
' exception is wrapped with that phase's own error number. Every phase except Test ends by
' returning the base class result for the same phase.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' pioPaths and Resources are not declared here and come from the base type chain.
''' </summary>
Class AU2x5320
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each value is the base 2214300 plus 2 plus the phase offset, which gives 2214302 for PreInit
    ''' through 2214307 for TestComplete. Only the wrapping Catch blocks set these values, and only
    ''' on exceptions that are not already WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5320_PreInit_Error = 2214300 + 2 + 0
        AU2x5320_Init_Error = 2214300 + 2 + 1
        AU2x5320_InitComplete_Error = 2214300 + 2 + 2
        AU2x5320_PreTest_Error = 2214300 + 2 + 3
        AU2x5320_Test_Error = 2214300 + 2 + 4
        AU2x5320_TestComplete_Error = 2214300 + 2 + 5
    End Enum

#Region "Properties"

#Region "fields"

    ''' <summary>
    ''' PreInit fills this field through SaveParamApplication. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete restores from it. Those phases
    ''' therefore depend on PreInit having run first.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' PreTest sets this to the located tagged picture. Test reads its ShapeIndex, and the Finally
    ''' of TestComplete clears it.
    ''' </summary>
    Dim oReturn As Tools.Tag.ShapeState
    ''' <summary>
    ''' Created once with the instance and used by PreTest to look up the tagged shape on slide 4.
    ''' </summary>
    Dim oTag As New Tools.Tag

#End Region  'fields

#Region "Business"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base member by name and signature and exposes pioPaths as the
    ''' PowerPoint-specific Paths type. CType throws if pioPaths holds an incompatible object.
    ''' Callers index the result with Resources to get the destination folder.
    ''' </summary>
    Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region 'Business

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs four checks in order (initAU, isApplicationInstalled, IsDialogBoxClosed, then
    ''' CommonTasks), and returns the first ReadyState that is not Ok without running the later
    ''' steps. User parameters are saved only after every check has passed.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' s'assurer que l'application est initialisé avant d'ouvrir
            Dim state As ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            ' s'assurer que l'application est initialisé avant d'ouvrir
            state = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' tests communs
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            ' save des param utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As WindowsApplicationException
            ' The exception is rethrown as is, so an error number set deeper in the call chain is
            ' kept.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and error number 2214302, and the
            ' original exception is kept as the inner exception.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5320_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This point is reached only when every check returned Ok, so the final state comes from
        ' the base PreInit.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file into the destination folder and opens the copy in PowerPoint. It
    ''' then saves the presentation-level settings into pioUserParameters, so PreInit must have
    ''' filled that field first.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim activeWorkingFile As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' Indexing Paths with Resources gives the destination folder. PreTest and TestComplete
            ' use the same expression, so they all refer to the same copied file.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' A single FileInfos pairs the File_SourceName_1 and File_DestinationName_1 resource
            ' values, so FileCopy copies exactly one file from SourceFilePath into the destination
            ' folder.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)


            ' Activation de l'application
            My.Component.ApplicationManager.Application.Activate()

            ' Ouverture du fichier
            ' actif
            activeWorkingFile = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximise le fichier
            If (activeWorkingFile IsNot Nothing) Then
                ' The Open call passes msoFalse for ReadOnly and Untitled and msoTrue for
                ' WithWindow. The copy therefore opens editable, under its own name, in a visible
                ' window, and this line then maximizes that window through ActiveWindow.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' ------------------------------------------------------------
            ' Traitements propre à l'exercice
            ' ------------------------------------------------------------
            ' Sauvegarde des paramètres de présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Traitements de fin
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5320_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' Finally runs on every exit, including the rethrow paths, and drops the local
            ' references to the folder, file and presentation objects.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            activeWorkingFile = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only without an exception, so the returned state comes from the base Init.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the opened presentation for the exercise and saves it. A non-Ok state from
    ''' FinalTasks is returned in place of the base result.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim state As ReadyState

        Try
            ' Relies on the presentation opened by Init still being the active one.
            Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            ' After the common tasks, the following steps tag the shapes on slide 4, show that
            ' slide in normal view, and run the FileSave ribbon command. That command writes the
            ' tagged state to the file that PreTest later opens through GetPresentation.
            My.Component.InitComplete.CommonTasks(presentation)

            ' ajout des tags custom
            ' remplacer la valeur du slide en fonction de votre exercice
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            ' Affichage de la slide posé en 4
            ' remplacer la valeur de la slide en fonction de votre exercice
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            ' mise à jour de la slide posé en 4
            ' remplacer la valeur de la slide en fonction de votre exercice
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' traitements de fin
            state = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5320_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        Finally

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks, in order, the common state, the presentation at the destination path, whether it is
    ''' active, its tag, whether slide 4 exists, and the tagged picture. The first check that is not
    ''' Ok is returned. Along the way it stores the located picture in oReturn for Test.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim state As ReadyState
        Dim activeFile As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            '-------------------------------------------------------------------------------------
            ' Tests communs
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '-------------------------------------------------------------------------------------
            ' test de l'activité de l'application PowerPoint
            My.Component.ApplicationManager.Activate(False)

            '-------------------------------------------------------------------------------------
            ' test de l'activité du fichier utilisé
            state = My.Component.PreTest.GetPresentation(Me.Resources, activeFile, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' activeFile starts as Nothing and is handed to GetPresentation with the same full
            ' path Init opened. Every later check receives that same variable.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsPresentationActive(Me.Resources, activeFile)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Test du tag présence dans le fichier
            state = My.Component.PreTest.TagOk(Me.Resources, activeFile)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Test de l'existence de la slide
            state = My.Component.PreTest.SlidesOk(Me.Resources, activeFile, 4)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' -------------------------------------------------------------------------------
            ' Trace sur la form 1
            oReturn = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 4, Resources.GetStringValue("Var_TagPicture"), True)

            ' oReturn was just set from CheckPresentationShape on slide 4, using the tag name from
            ' Var_TagPicture. IsFormDeleted and IsFormGrouped both inspect that result before Test
            ' relies on its ShapeIndex.
            state = My.Component.PreTest.IsFormDeleted(Me.Resources, activeFile, 1, oReturn, CType(0, Microsoft.Office.Core.MsoAutoShapeType))
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Contrôle que la picture n'est pas groupée avec un autre objet
            state = My.Component.PreTest.IsFormGrouped(Me.Resources, activeFile, 1, oReturn)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5320_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        Finally
            ' Clears the local reference on every exit, including the early returns.
            activeFile = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the tagged picture on slide 4 from its TransparencyColor alone. Both failure branches
    ''' return Ok at once with a score of 0, and the success branch falls through to the final Ok
    ''' with a score of 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        Dim ActiveFile As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' A Single keeps 24 bits of precision, so this literal is stored as -2147483648. The
        ' comparison below converts TransparencyColor to Single, which means nearby Integer values
        ' compare equal too.
        Dim Trans As Single = -2147483644

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's result is replaced with a new instance, so nothing the caller passed in is
        ' kept.
        result = New AssignedUnit.Result

        ActiveFile = My.Component.ApplicationManager.Application.ActivePresentation

        ' ------------------------------------------------------------
        ' Traitements propre à l'exercice
        ' ------------------------------------------------------------

        ' Contrôle la couleur de la picture n°1
        Try
            ' This needs oReturn from PreTest. If PreTest did not run or did not locate the
            ' picture, the failure is wrapped with error number 2214306. The first branch catches
            ' the Trans value and answers with Html_Response_A.
            If ActiveFile.Slides(4).Shapes(oReturn.ShapeIndex).PictureFormat.TransparencyColor = Trans Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ActiveFile.Slides(4).Shapes(oReturn.ShapeIndex).PictureFormat.TransparencyColor = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Any other transparency color counts as success. Execution leaves the Try and
                ' reaches the trace and Ok return after End Try.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5320_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            ' Finally also runs on the two early Return statements above.
            ActiveFile = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user settings and closes files in a fixed order: presentation settings, the
    ''' working file, the other files, application settings, the files in the destination and
    ''' template folders, and finally FinalTasks. The first non-Ok state stops the sequence.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim state As ReadyState

        Try
            ' tests communs
            state = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state other than None is returned unchanged, and none of the restore or
            ' close steps run.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' gestion particulière de fermeture
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    ' State is overwritten by the close result, so a successful close makes
                    ' the method return Ok instead of None.
                    state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Resources), Me.Resources)
                    If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return state
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' restauration des param utilisateur
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' fermeture des fichiers
            ' actif
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' des autres fichiers
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' CloseWorkingFile's result is not checked, so only CloseOtherFiles can stop the
            ' sequence at this point.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' restauration des param utilisateur de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' fermeture de l'application
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Resources), Me.Resources)
            ' This call receives the destination folder (Paths indexed with Resources) and the
            ' full template path.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' traitements de fin
            state = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5320_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        Finally
            ' These run on every exit, including early returns and exceptions, so oTag and oReturn
            ' are always Nothing after TestComplete.
            oTag = Nothing
            oReturn = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
