Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x5116
    Inherits AssignedUnitModel

#Region "Overrides"

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds an object of another
            ' type.
            Return DirectCast(CObj(pioPaths), Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Phases"

#Region "PreInit"

    ''' <summary>
    ''' Start the application and build the Paths object.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>If the return value of the readystate is EnuReadyState.Ok then the Init step is run ; else
    ''' the ReadyState object is sent to the client that can manage as it wants.</remarks>
    ''' <exception cref="WindowsApplicationException"></exception>
    ''' <exception cref="System.Exception">Each method called in the try catch has its own exception handler that
    ''' throw a WindowsApplicationException that is catched here.
    ''' this catch is used to catch the exceptions coming from methods not coded by the application team (ex : directory file manipulation etc..)</exception>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim initState As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            initState = My.Component.PreInit.initAU(Resources)
            ' Each check returns its non-Ok state to the client, which decides how to go on,
            ' and the later steps are skipped.
            If initState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return initState
            End If
            readyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
            readyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            ' Application settings are saved only after every check has passed. TestComplete
            ' restores them.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x5116_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function
#End Region

#Region "Init"

    ''' <summary>
    ''' Initialize the file, modify it with the MS API and save it.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>If the return value of the readystate is EnuReadyState.Ok then the InitComplete step is run ; else
    ''' the ReadyState object is sent to the client that can manage as it wants.</remarks>
    ''' <exception cref="WindowsApplicationException"></exception>
    ''' <exception cref="System.Exception">Each method called in the try catch has its own exception handler that
    ''' throw a WindowsApplicationException that is catched here.
    ''' this catch is used to catch the exceptions coming from methods not coded by the application team (ex : directory file manipulation etc..)</exception>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The learner works on a copy, and the source file is never opened.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            My.Component.ApplicationManager.Application.Activate()
            ' The Presentations.Open arguments open the file not read-only, not untitled and
            ' with a window. PreTest rebuilds this same path.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Maximising uses the window that Open created, so it is skipped when no
            ' presentation came back.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are saved once the file is open. TestComplete restores
            ' them before it closes the working file.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x5116_Init_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exc
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function
#End Region

#Region "InitComplete"

    ''' <summary>
    ''' After the init process the shapes of each slide are tagged and the file is saved.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>If the returned value of the readystate is Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok then the process 
    ''' is complete and the student can do the TestComplete step ; else the ReadyState object is returned
    ''' to the workflow client that can manage as it wants.</remarks>
    ''' <exception cref="WindowsApplicationException"></exception>
    ''' <exception cref="System.Exception">Each method called in the try catch has its own exception handler that
    ''' throw a WindowsApplicationException that is catched here.
    ''' this catch is used to catch the exceptions coming from methods not coded by the application team (ex : directory file manipulation etc..)</exception>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDialogBox As New Tools.DialogBox
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPresentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
            ' The shapes of every slide are tagged here. PreTest later checks these tags, so
            ' the tagging must come before the save below.
            For iIndexSlide = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, iIndexSlide, False)
            Next iIndexSlide
            My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal
            ' The save writes the tags into the working file, where PreTest reads them back.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            readyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x5116_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"

    ''' <summary>
    ''' Verify if the file status permit to make the test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>If the returned value of the readystate is Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok then the process 
    ''' is ok and the student can see the Test() ; else the ReadyState object is returned
    ''' to the workflow client that can manage as it wants.</remarks>
    ''' <exception cref="WindowsApplicationException"></exception>
    ''' <exception cref="System.Exception">Each method called in the try catch has its own exception handler that
    ''' throw a WindowsApplicationException that is catched here.
    ''' this catch is used to catch the exceptions coming from methods not coded by the application team (ex : directory file manipulation etc..)</exception>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDialogBox As Tools.DialogBox = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            oDialogBox = New Tools.DialogBox
            ' An open Find/Replace dialog is closed before the checks. Its state is kept in
            ' bFindDialog so it can be reopened once the application is active again.
            bFindDialog = oDialogBox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            If bFindDialog Then
                oDialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If
            readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            My.Component.ApplicationManager.Activate(False)
            If bFindDialog Then
                ' The dialog is reopened only if it was open on entry.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")
            End If
            ' This path must match the file that Init copied and opened: Paths(Resources)
            ' combined with File_DestinationName_1.
            readyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            readyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            readyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            ' The checks run in this order, and the first non-Ok state is returned. TagOk and
            ' ShapesOk read the tags that InitComplete saved into the file.
            readyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            readyState = ShapesOk(oPresentation)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            readyState = My.Component.PreTest.AllParagraphsCorrect(Resources, oPresentation)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x5116_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc
        Finally
            oPresentation = Nothing
            oDialogBox = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Verify the work of the student. The test is made on the presentation with the specific object model of PowerPoint.
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks>If the returned value of the readystate is Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok then the process 
    ''' is ok and the student can see the TestComplete() ; else the ReadyState object is returned
    ''' to the workflow client that can manage as it wants.</remarks>
    ''' <exception cref="WindowsApplicationException"></exception>
    ''' <exception cref="System.Exception">Each method called in the try catch has its own exception handler that
    ''' throw a WindowsApplicationException that is catched here.
    ''' this catch is used to catch the exceptions coming from methods not coded by the application team (ex : directory file manipulation etc..)</exception>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oCommon As New Tools.Common
        Dim iNumberSearchResults As Integer = 0
        Dim iNumberReplacementResults As Integer = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' Counts are summed over every shape on every slide. Shapes whose HasTextFrame is
            ' not msoTrue are skipped, so any text they hold is never counted.
            For iIndexSlide = 1 To oPresentation.Slides.Count
                For iSecondIndex = 1 To oPresentation.Slides(iIndexSlide).Shapes.Count
                    If oPresentation.Slides(iIndexSlide).Shapes(iSecondIndex).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then
                        ' The original word must be gone from the whole presentation. The
                        ' third argument here is always False, while the replacement search
                        ' below takes it from Var_SeveralWords.
                        iNumberSearchResults += oCommon.FindText(oPresentation.Slides(iIndexSlide).Shapes(iSecondIndex).TextFrame.TextRange, Resources.GetStringValue("Var_WordToReplace"), False)
                        ' CBool here and CInt below throw on resource text they cannot
                        ' convert. That error reaches the general catch and is raised as
                        ' AU2x5116_Test_Error.
                        iNumberReplacementResults += oCommon.FindText(oPresentation.Slides(iIndexSlide).Shapes(iSecondIndex).TextFrame.TextRange, Resources.GetStringValue("Var_WordReplacement"), CBool(Resources.GetStringValue("Var_SeveralWords")))
                    End If
                Next iSecondIndex
            Next iIndexSlide
            ' The order of the checks decides the feedback. Any remaining original word gives
            ' Response A, even when the replacement count is right. A count of zero gives B
            ' before the exact count is compared. These early returns still report Ok, because
            ' a wrong answer is a scored result and not a workflow error.
            If iNumberSearchResults > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iNumberReplacementResults = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iNumberReplacementResults <> CInt(Resources.GetStringValue("Var_ReplacementCount")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", iNumberReplacementResults.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' This is the only branch that falls through to the final trace and return
                ' after the Try block.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x5116_Test_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exc
        Finally
            oPresentation = Nothing
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Restore the file. Close all opened files in the Jalralor directories.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>If the returned value of the readystate is Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok then the process 
    ''' is ok ; else the ReadyState object is returned to the workflow client that can manage as it wants.</remarks>
    ''' <exception cref="WindowsApplicationException"></exception>
    ''' <exception cref="System.Exception">Each method called in the try catch has its own exception handler that
    ''' throw a WindowsApplicationException that is catched here.
    ''' this catch is used to catch the exceptions coming from methods not coded by the application team (ex : directory file manipulation etc..)</exception>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDialogBox As New Tools.DialogBox
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' The dialog is closed first so it does not stay open during the closing steps.
            If oDialogBox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle) Then
                oDialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If
            readyState = My.Component.TestComplete.CommonTasks(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a Failure state triggers closing all files in the Jalralor folders.
                ' Other non-Ok states are returned with the files left as they are. If that
                ' cleanup also fails, its state is returned instead of the original one.
                If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If readyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If
            ' Presentation settings are restored while the working file is still open, and
            ' then the file is closed. Application settings are restored only after the other
            ' files are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If
            readyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x5116_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc
        Finally
            oDialogBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function
#End Region

#End Region

#End Region

#Region "Private specific functions"
    ''' <summary>
    ''' Every slide must hold exactly two shapes, the first tagged JALRALOR1 and the second
    ''' JALRALOR2. The learner may edit the text but not add, delete or change the order of
    ''' shapes. Any mismatch returns ShowDialogAndStartAgain with the warning built below.
    ''' </summary>
    Private Function ShapesOk(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Client.Plugin.Base.AssignedUnit.ReadyState
        '-- varibles pour tag
        Dim oMsgBox As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oTag As New Tag

        TraceHelp.DebutTrace(Me.GetType.ToString, "ShapesOk")

        Try
            '-- message box
            With oMsgBox
                ' One message box serves every failure return, including the one in the
                ' general catch.
                .Message = Resources.GetStringValue("General_Message_D")
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With
            '-- fin message box
            For iIndexSlides As Integer = 1 To oPresentation.Slides.Count
                ' The count is tested first, so Shapes(1) and Shapes(2) are known to exist
                ' when their tags are read.
                If oPresentation.Slides(iIndexSlides).Shapes.Count <> 2 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)
                End If

                ' Or, not OrElse, is used here, so both tags are read on every slide even when
                ' the first check already fails.
                If Not oTag.CheckTag(oPresentation.Slides(iIndexSlides).Shapes(1), "JALRALOR1") Or Not oTag.CheckTag(oPresentation.Slides(iIndexSlides).Shapes(2), "JALRALOR2") Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)
                End If


            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk")
            Throw

        Catch ex As Exception
            ' Unlike the phase methods, this catch does not throw. The wrapped error is only
            ' traced, and the caller gets ShowDialogAndStartAgain, so the learner sees the
            ' same shape warning as for a real mismatch.
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction SlidesOk", ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x5116_ShapesOk_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)
        Finally
            oTag = Nothing
        End Try

    End Function
#End Region

#Region "Members"
    ''' <summary>
    ''' This field is filled in PreInit and Init and read in TestComplete, so all phases must
    ''' run on the same instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' This flag is set and read only inside PreTest, where it records whether the dialog was
    ''' open on entry.
    ''' </summary>
    Private bFindDialog As Boolean
    Dim bBddOpen As Boolean = False
    ''' <summary>
    ''' There is one error number per phase for wrapped exceptions. AU2x5116_ShapesOk_Error only
    ''' reaches the trace, because ShapesOk returns instead of throwing.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5116_PreInit_Error = 2214060
        AU2x5116_Init_Error = 2214061
        AU2x5116_InitComplete_Error = 2214062
        AU2x5116_PreTest_Error = 2214063
        AU2x5116_Test_Error = 2214064
        AU2x5116_TestComplete_Error = 2214065
        AU2x5116_ShapesOk_Error = 2214075
    End Enum
#End Region

End Class
