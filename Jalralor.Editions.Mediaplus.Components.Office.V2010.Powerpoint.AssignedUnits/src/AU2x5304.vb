' Drives one PowerPoint exercise through the AssignedUnitModel phases. PreInit runs shared
' readiness checks and saves user parameters. Init copies the exercise presentation into the
' personal folder and opens it, and InitComplete tags slide 1, its layout and the slide master,
' then saves. PreTest confirms that copied file is open and passes the shared precondition checks,
' Test grades the slide 1 shapes counted by NewShapeOK, and TestComplete restores the saved
' parameters and closes the files. Because pioUserParameters carries state from PreInit to
' TestComplete, the phases must run in order on one instance, and each phase wraps unexpected
' exceptions with its own error number.
Option Explicit On
Option Strict On
Option Infer Off

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin

Friend Class AU2x5304
    Inherits AssignedUnitModel

#Region "Declaration des variables globales"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, extended by SaveParamPresentation in Init, and
    ''' read back by both restore calls in TestComplete, so it is Nothing if PreInit has not
    ''' completed.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Receives the value TagDesignSM returns during InitComplete.
    ''' </summary>
    Private iShapeCount As Integer = 0
#End Region

#Region "Déclaration des exceptions"
    ''' <summary>
    ''' Error numbers stamped on the wrapper exception that each phase builds for an unexpected
    ''' exception; a WindowsApplicationException coming from a helper keeps its own number because
    ''' it is rethrown unchanged.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5304_PreInit_Error = &H21C90D
        AU2x5304_Init_Error = &H21C90E
        AU2x5304_InitComplete_Error = &H21C90F
        AU2x5304_PreTest_Error = &H21C910
        AU2x5304_Test_Error = &H21C911
        AU2x5304_TestComplete_Error = &H21C912
        AU2x5304_NewShapeOK_Error = &H21C914
    End Enum
#End Region

#Region "Déclaration des structures"
    ''' <summary>
    ''' Result of NewShapeOK, built only from the slide 1 shapes that pass CheckTag; Test reads its
    ''' fields in a fixed order to choose the message.
    ''' </summary>
    Private Structure NewShape
        Public GroupShape As Boolean
        Public OrganigrammShape As Boolean
        ''' <summary>
        ''' Number of slide 1 shapes that passed CheckTag; any value above 1 fails the exercise
        ''' before the other flags are looked at.
        ''' </summary>
        Public CountNewShape As Integer
        Public RectangleShape As Boolean
    End Structure
#End Region

#Region "GUID"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
#End Region

#Region "Properties"

#Region "Paths"
    ''' <summary>
    ''' Shadows the base Paths so the stored pioPaths is exposed as Component.Paths; DirectCast
    ''' throws if the stored object is of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#End Region

#Region "Substitutes"
    ''' <summary>
    ''' Runs three readiness checks in order and stops at the first result that is not Ok, so later
    ''' checks and the parameter save are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim oReturn As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            oReturn = My.Component.PreInit.initAU(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReturn
            End If

            oReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            oReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            ' Runs only after all three checks have returned Ok.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Saves the user parameters that TestComplete restores at the end of the run.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown as is so an error number set by a helper is not overwritten by this phase's
            ' number.
            Throw
        Catch ex As Exception
            Dim oException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5304_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " + oException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class supplies the final ready state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source presentation to the personal folder, opens the copy in PowerPoint and
    ''' maximizes its window.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oFileInfosList As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oAppli As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFolderInfos = New Base.Component.FolderInfos()
            ' Source and destination come from Paths; the destination built here must match the
            ' path PreTest rebuilds to find the presentation.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            oFileInfosList = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfosList)

            ' The copied file is what gets opened and graded; the source file is never opened.
            Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' GetFullPath turns the combined folder and file name into an absolute path before it
            ' is passed to PowerPoint.
            oAppli = My.Component.ApplicationManager.Application.Presentations.Open( _
                System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                    oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The window is maximized only when Open returned a presentation.
            If oAppli IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the presentation is open, so the presentation-level parameters are stored
            ' in the same object PreInit filled.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5304_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " + oException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oException
        Finally
            ' Releases the local references to the COM presentation and helper objects on every
            ' exit path.
            oFolderInfos = Nothing
            oFileInfosList = Nothing
            oAppli = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened presentation for grading by tagging slide 1 and its layout, then saves
    ''' it.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim oReturn As Base.AssignedUnit.ReadyState
        Dim oPr As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTools As New Tools.Tag
        Dim ocommun As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Controle du document
            oPr = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPr)

            'Activer l'affichage diapo en mode normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Tags shapes using the same slide index 1 that NewShapeOK later scans with CheckTag,
            ' so this step must come before any edits are graded.
            My.Component.InitComplete.TagShapes(oPr, 1, False)

            ' The second argument 0 is passed as is; the returned count is kept in iShapeCount.
            iShapeCount = oTools.TagDesignSM(oPr, 0)
            ' Finds the master custom layout whose name matches the layout of slide 1 and tags it.
            oTools.TagSlideMasterLayout(ocommun.GetMasterCustomLayout(oPr.Slides(1).CustomLayout.Name, oPr, 1))

            ' Runs PowerPoint's own FileSave command so the tags are written into the copied file
            ' on disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A result other than Ok is passed back to the caller instead of calling the base
            ' InitComplete.
            oReturn = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReturn
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5304_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + oException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        Finally
            oPr = Nothing
            oTools = Nothing
            ocommun = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Substitutes"
    ''' <summary>
    ''' Checks, in order, that the exercise presentation is open, active, tagged, has the expected
    ''' slides and satisfies the mask check; the first result that is not Ok is returned and the
    ''' later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim oPr As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReturn As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If
            'Activation du document si inactif
            My.Component.ApplicationManager.Activate(False)

            ' Rebuilds the same absolute path Init used for the copy, and GetPresentation fills
            ' oPr with the matching open presentation.
            oReturn = My.Component.PreTest.GetPresentation(Resources, oPr, _
                    System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                        Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' Each of the following checks uses the oPr filled by GetPresentation.
            oReturn = My.Component.PreTest.IsPresentationActive(Resources, oPr)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.TagOk(Resources, oPr)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' The slide check is given the value 4.
            oReturn = My.Component.PreTest.SlidesOk(Resources, oPr, 4)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' The mask check receives slide index 1, the same slide Test grades.
            oReturn = My.Component.PreTest.NewShapeInMask(Resources, 1, oPr, 1, 0, 0)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5304_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + oException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        Finally
            oPr = Nothing
        End Try
        'Test OK
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades slide 1 through NewShapeOK. Every graded outcome, pass or fail, returns Ok and
    ''' reports through result.Score and result.Message; only exceptions leave the method another
    ''' way.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim oPr As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oNewShape As NewShape

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced for every call, so nothing from a previous attempt carries over.
        result = New Interfaces.AssignedUnit.Result

        oPr = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' The checks below run in order and the first one that matches decides the message, so
            ' a case is reported only when none before it applied.
            oNewShape = NewShapeOK(oPr)

            ' More than one counted shape fails with message A whatever their types; for example 2
            ' counted rectangles still give A.
            If oNewShape.CountNewShape > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A counted shape that is a group gives message D; with exactly one counted shape this
            ' is that shape.
            If oNewShape.GroupShape = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With no counted shape every flag stays False, so this branch is the one taken for
            ' message B.
            If oNewShape.CountNewShape = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The single counted shape is one of the four flowchart autoshape types checked in
            ' NewShapeOK.
            If oNewShape.OrganigrammShape = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The single counted shape is not a rectangle, or is a rectangle without a preset
            ' shape style.
            If oNewShape.RectangleShape = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'test réussi
            result.Score = 100
            ' Reached only for exactly one counted shape that is a rectangle with a preset style,
            ' which earns score 100.
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " _
                & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5304_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " + oException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException
        Finally
            oPr = Nothing
            oNewShape = Nothing
        End Try
        'Appeler à la fin seulement si le test est OK
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returned after the success message has been set.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the saved parameters and closes the working and other files. If the shared checks
    ''' report None, the files in the personal and template folders are closed before that None
    ''' result is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim oReturn As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' A result that is not Ok ends the phase here, so nothing is restored.
            oReturn = My.Component.TestComplete.CommonTasks(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers the folder cleanup; any other state is returned
                ' without closing files.
                If oReturn.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReturn
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            ' Runs while the working file is still open, before CloseWorkingFile.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            'Fermeture des fichiers
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Any result that is not Ok ends the phase before the application parameters are
            ' restored.
            oReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            ' Runs after the working and other files have been closed, before the folder cleanup.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            'Fermetures des fichiers ouverts lors des tests
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Any file still open in the personal or template folder produces a result that is not
            ' Ok, which is returned as is.
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            ' Final shared step; only after it returns Ok is the base TestComplete called.
            oReturn = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                & Me.GetType.ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5304_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + oException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Implantation des méthodes"
    'NewShape
    Private Function NewShapeOK(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As NewShape
        ' Scans slide 1 once and summarizes the shapes that pass CheckTag: how many there are,
        ' whether any is a group, whether any is a flowchart autoshape, and whether a rectangle
        ' has a preset style.
        Dim oNewShape As NewShape
        Dim oShape As Microsoft.Office.Interop.PowerPoint.Shape
        Dim oTools As New Tools.Tag

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "NewShapeOK")
        Try
            ' Every flag is reset explicitly, so an empty slide returns a count of 0 and all flags
            ' False.
            oNewShape.CountNewShape = 0
            oNewShape.GroupShape = False
            oNewShape.OrganigrammShape = False
            oNewShape.RectangleShape = False
            ' PowerPoint shape collections are 1-based, so the loop runs from 1 through Count;
            ' with no shapes the body never runs.
            For i As Integer = 1 To oPresentation.Slides(1).Shapes.Count
                ' Shapes that fail CheckTag are ignored entirely and affect neither the count nor
                ' any flag.
                If oTools.CheckTag(oPresentation.Slides(1).Shapes(i), "") Then
                    ' A group sets the flag but is still counted.
                    If oPresentation.Slides(1).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        oNewShape.GroupShape = True
                    End If
                    ' The count includes every shape that passed CheckTag, of any type.
                    oNewShape.CountNewShape += 1
                    ' AutoShapeType is read only for autoshapes, so groups and other shape types
                    ' never set the flowchart or rectangle flags.
                    If oPresentation.Slides(1).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape Then
                        oShape = oPresentation.Slides(1).Shapes(i)
                        ' Each of the four flowchart shape types sets the flag; VB's Or evaluates
                        ' all four comparisons.
                        If oShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartProcess Or oShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartAlternateProcess Or oShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartPredefinedProcess Or oShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartInternalStorage Then
                            oNewShape.OrganigrammShape = True
                        End If
                        ' Each rectangle overwrites the flag, so with several counted rectangles
                        ' the last one in the collection decides it; Test only uses this value
                        ' when the count is 1.
                        If oShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then
                            ' A rectangle whose ShapeStyle is msoShapeStyleNotAPreset leaves the
                            ' flag False, for example one whose formatting matches no preset
                            ' style, while any preset style sets it True.
                            If oShape.ShapeStyle = Microsoft.Office.Core.MsoShapeStyleIndex.msoShapeStyleNotAPreset Then
                                oNewShape.RectangleShape = False
                            Else
                                oNewShape.RectangleShape = True
                            End If
                        End If
                    End If
                End If
            Next i
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK", "oReturn")
            Return oNewShape

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Throw
        Catch ex As Exception
            Dim oException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la vérification de la fonction NewShapeOK du point : " _
                & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5304_NewShapeOK_Error
            System.Diagnostics.Trace.TraceError("Error : " + oException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Throw oException
        Finally
            oTools = Nothing
        End Try
    End Function
#End Region

End Class
