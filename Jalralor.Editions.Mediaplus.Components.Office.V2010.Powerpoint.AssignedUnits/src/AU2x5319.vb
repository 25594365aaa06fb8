' Runs one graded PowerPoint exercise as a series of phases. PreInit checks the environment and
' saves the user's settings, Init copies two exercise files and opens the first, and InitComplete
' marks slide 4's master and layout and saves. PreTest checks the reopened presentation, Test
' scores the picture on slide 4, and TestComplete restores settings and closes files. A non-Ok
' ready state from any helper is returned at once and skips the rest of that phase. PreInit must
' run first, because it fills pioUserParameters, which Init and TestComplete read.
Imports Jalralor.Editions.Mediaplus.Components
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Each phase override follows the same frame: open a trace, do the work, close the trace on every
''' exit path, then hand over to the base implementation only on full success.
''' </summary>
Friend Class AU2x5319
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase and one per private helper, so a
    ''' logged failure points to the step that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5319_PreInit_Error = 2214287
        AU2x5319_Init_Error = 2214288
        AU2x5319_InitComplete_Error = 2214289
        AU2x5319_PreTest_Error = 2214290
        AU2x5319_Test_Error = 2214291
        AU2x5319_TestComplete_Error = 2214292
        ''' <summary>
        ''' The two helper codes stand apart from the consecutive phase codes above.
        ''' </summary>
        AU2x5319_iCountPicture_Error = 2214300
        AU2x5319_isJALRALORPicture_Error = 2214301
    End Enum
    ''' <summary>
    ''' Application settings captured in PreInit; Init passes them on when saving presentation
    ''' settings, and TestComplete uses them to restore both presentation and application settings.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Receives the value returned by TagDesignSM in InitComplete.
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' Cleared in TestComplete's Finally block.
    ''' </summary>
    Private oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so this class reads and writes pioPaths directly; every phase builds
    ''' its file and folder paths through it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the environment checks in order and stops at the first one that is not Ok, so later
    ''' checks assume the earlier ones passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Init du fichier XML des erreurs
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' Unlike the later checks, this early return does not close the trace opened above.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Vérification que l'application est installé sur le poste   
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Test si une boite de dialogue est ouverte
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Runs only after all three checks returned Ok, so shared preparation never happens
            ' while a dialog box is open or the application is missing.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Stored in a field rather than a local because Init and TestComplete run later and
            ' need the same saved settings.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with Throw to keep its stack and number unchanged.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5319_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Both files are copied from the source folder into the user's personal folder; entry
            ' 1 is the presentation opened below.
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before Open, which reads the destination copy of file 1 rather
            ' than the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            My.Component.ApplicationManager.Application.Activate()

            ' The arguments are ReadOnly false, Untitled false and WithWindow true, so the learner
            ' edits the real copied file in a visible window.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximised only when Open returned a presentation.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Presentation settings are saved after the file is open, using the same settings
            ' object PreInit filled.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oExeption As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExeption.ErrorNumber = enuExceptionNumber.AU2x5319_Init_Error
            Trace.TraceError("Error : " & oExeption.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExeption
        Finally
            ' Local references are cleared on every exit path.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTag = New Tools.Tag
        Dim oCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on whatever presentation is active, which after Init is the copy of file 1
            ' opened there.
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Shows slide 4 in normal view; slide 4 is the slide that PreTest and Test check
            ' later.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            ' The 0 passed here matches the last argument of NewShapeInMask in PreTest.
            iShapeCount = oTag.TagDesignSM(oPresentation, 0)

            ' Looks up the custom layout on master 1 whose name matches slide 4's layout and tags
            ' it, so changes made in that layout can be detected later.
            oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides(4).CustomLayout.Name, oPresentation, 1))

            ' Saves through the ribbon command so the tags written above are in the file on disk
            ' that PreTest later reopens by path.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' A non-Ok result from the final tasks is returned without calling the base
            ' InitComplete.
            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oExeption As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExeption.ErrorNumber = enuExceptionNumber.AU2x5319_InitComplete_Error
            Trace.TraceError("Error : " & oExeption.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExeption
        Finally
            oPresentation = Nothing
            oCommon = Nothing
            oTag = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in a fixed order, and each later check uses the presentation obtained
            ' by the earlier ones.
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The application is brought forward before the working presentation is looked up.
            My.Component.ApplicationManager.Activate(False)

            ' oPresentation is filled by this call, so it must succeed before the tag, slide and
            ' shape checks that use it.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Confirms that the tags written in InitComplete are still present.
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Slide 4 is the same slide index used in InitComplete and Test.
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Checks for a new shape in the master for slide 4, passing the same 0 used by
            ' TagDesignSM in InitComplete.
            oReadyState = My.Component.PreTest.NewShapeInMask(Resources, 1, oPresentation, 4, 0, 0)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oExeption As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oExeption.ErrorNumber = enuExceptionNumber.AU2x5319_PreTest_Error
            Trace.TraceError("Error : " & oExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExeption
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Returns Ok whenever grading finishes; pass or fail is carried in result, Score 0 with a
    ''' specific message or Score 100 with the success message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iCount As Integer = 0
        Dim oShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is recreated on every call, so nothing from an earlier Test call remains in it.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' The presentation is fetched before the Try, so a failure here is not wrapped with the
        ' Test error number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' An empty slide 4 gets response A, the same as a slide that has shapes but no
            ' picture.
            If oPresentation.Slides(4).Shapes.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification qu'il n'y a pas d'objet OLE incorporé ou lié
            For i = 1 To oPresentation.Slides(4).Shapes.Count
                ' Any embedded or linked OLE object gives response C, and this check runs before
                ' pictures are counted. For example, a slide with a picture and an embedded object
                ' scores 0 with C, not B or D.
                If oPresentation.Slides(4).Shapes(i).Type = Core.MsoShapeType.msoEmbeddedOLEObject Or oPresentation.Slides(4).Shapes(i).Type = Core.MsoShapeType.msoLinkedOLEObject Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' oShape is passed by reference and receives the last picture found, which is the only
            ' picture once the count is known to be 1.
            iCount = iCountPicture(oPresentation, oShape)
            'Test si il y a une image
            If iCount = 0 Then
                ' Shapes exist on slide 4 but none is a picture or linked picture.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test si il y a une seule image
            If iCount > 1 Then
                ' More than one picture fails even if one of them has the expected size.
                result.Score = 0
                result.Message = (Resources.GetStringValue("Html_Response_B"))
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test de la taille de l'image
            If Not isJALRALORPicture(oShape) Then
                ' The size check runs only when exactly one picture exists, so oShape is never
                ' Nothing here.
                result.Score = 0
                result.Message = (Resources.GetStringValue("Html_Response_D"))
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four checks above pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oExeption As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oExeption.ErrorNumber = enuExceptionNumber.AU2x5319_Test_Error
            Trace.TraceError("Error : " & oExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExeption
        Finally
            oPresentation = Nothing
            oShape = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A None state from the common tasks still triggers closing the working folders before
            ' returning; any other non-Ok state is returned without that step.
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If closing succeeds, the original None state, not this Ok, is what gets
                    ' returned below.
                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Settings are restored in a fixed order: presentation settings first, while the
            ' working file is still open, then the file is closed, then application settings are
            ' restored.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Closes working file number 1, the presentation opened in Init.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Application settings are put back only after other files closed successfully; an
            ' earlier non-Ok return leaves them as the exercise set them.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes anything still open from the personal and template folders before the final
            ' tasks run.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oExeption As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oExeption.ErrorNumber = enuExceptionNumber.AU2x5319_TestComplete_Error
            Trace.TraceError("Error : " & oExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExeption
        Finally
            oCustomlayout = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
    ''' <summary>
    ''' Counts pictures and linked pictures on slide 4 and returns the last match through oShape.
    ''' For example, shapes text, picture, picture give 2 with oShape set to shape 3; with no match,
    ''' oShape keeps the value the caller passed in.
    ''' </summary>
    Private Function iCountPicture(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef oShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer
        Dim oShapeTemplate As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        ' The function name acts as the running counter and is also the value returned.
        iCountPicture = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "iCountPicture")
        Try
            'Comptage du nombre d'image insérer
            For i = 1 To oPresentation.Slides(4).Shapes.Count
                oShapeTemplate = oPresentation.Slides(4).Shapes(i)
                ' Only picture and linked-picture types count; placeholders and OLE objects are
                ' not counted here.
                If oShapeTemplate.Type = Core.MsoShapeType.msoPicture Or oShapeTemplate.Type = Core.MsoShapeType.msoLinkedPicture Then
                    oShape = oPresentation.Slides(4).Shapes(i)
                    iCountPicture = iCountPicture + 1
                End If
            Next i

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "iCountPicture")
            Throw
        Catch ex As Exception
            Dim oExeption As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString, ex)
            oExeption.ErrorNumber = enuExceptionNumber.AU2x5319_iCountPicture_Error
            Trace.TraceError("Error : " & oExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "iCountPicture")
            Throw oExeption
        Finally
            oShapeTemplate = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "iCountPicture", iCountPicture.ToString)
    End Function
    ''' <summary>
    ''' Checks whether the picture's original size matches the expected width and height stored in
    ''' the resources, and puts the shape's displayed size back before returning.
    ''' </summary>
    Private Function isJALRALORPicture(ByVal oShape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        Dim oCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "isJALRALORPicture")
        Try
            isJALRALORPicture = False
            ' The displayed size is saved first, because the scaling below resizes the shape on
            ' the slide.
            Dim iHeight As Single = oShape.Height
            Dim iWidth As Single = oShape.Width
            ' Scaling by 1.0 relative to the original size shows the picture at 100 percent, and
            ' anchoring at the top left keeps its top-left corner in place. Restoring width and
            ' height later therefore returns the shape to its earlier box.
            oShape.ScaleWidth(1.0, Core.MsoTriState.msoTrue, Core.MsoScaleFrom.msoScaleFromTopLeft)
            oShape.ScaleHeight(1.0, Core.MsoTriState.msoTrue, Core.MsoScaleFrom.msoScaleFromTopLeft)
            ' Both dimensions are rounded to one decimal and compared with resource values after
            ' converting their decimal separator. For example, widths of 120.04 and 119.96 both
            ' round to 120.0 and match a stored 120.0.
            Try
                'Test la taille de l'image collé par rapport à l'originale
                If Math.Round(CDbl(oShape.PictureFormat.Crop.PictureWidth), 1) = CDbl(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_PictureWidth"))) And _
                   Math.Round(CDbl(oShape.PictureFormat.Crop.PictureHeight), 1) = CDbl(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_PictureHeight"))) Then
                    isJALRALORPicture = True
                End If
            Catch ex As ArgumentException
                ' An ArgumentException from reading or converting the sizes counts as a mismatch,
                ' not an error, so the shape's size is still restored below.
                isJALRALORPicture = False
            End Try
            ' Restored after the inner Try so the slide looks the same whatever the comparison
            ' found.
            oShape.Width = iWidth
            oShape.Height = iHeight

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw
        Catch ex As Exception
            ' Any other failure, including one during scaling, skips the restore and is raised
            ' with the isJALRALORPicture number.
            Dim oExeption As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString, ex)
            oExeption.ErrorNumber = enuExceptionNumber.AU2x5319_isJALRALORPicture_Error
            Trace.TraceError("Error : " & oExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw oExeption
        Finally
            oCommon = Nothing
        End Try

        ' The result is written to the trace as well as returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture", isJALRALORPicture.ToString)
    End Function

End Class
