Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports clt = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My
Imports cltComp = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports cltTools = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x5524
Inherits AssignedUnitModel

''' <summary>
''' available exceptions number for resources (2x5524.....xyzz)
''' </summary>
Friend Enum enuExceptionNumber
    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number from this list. The values
    ''' are consecutive, one per member.
    ''' </summary>
    AU2x5524_PreInit_Error = 2214741
    AU2x5524_Init_Error = 2214742
    AU2x5524_InitComplete_Error = 2214743
    AU2x5524_PreTest_Error = 2214744
    AU2x5524_Test_Error = 2214745
    AU2x5524_TestComplete_Error = 2214746
    AU2x5524_CountNewShape_Error = 2214747
End Enum

#Region "Properties (Common)"
''' <summary>
''' </summary>
''' <value></value>
''' <returns></returns>
''' <remarks>
''' Guid associated with the current component, allowing to 
''' call it in TrainingPath.xml file
''' Note : Sub licence XX/XX/XX/X/X ("Guid" from fichier **Param.xml **ParamGuid")
''' </remarks>
Public Overrides ReadOnly Property Guid() As System.Guid
    Get
    End Get
End Property
#End Region

#Region "Properties (Specific)"

''' <summary>
''' Paths contained in Resource **ParamPath for path management functions
''' </summary>
Protected Shadows Property Paths() As cltComp.Paths
    Get
        ' This shadows the base Paths with the component's own type. Paths(Resources) gives
        ' the working folder, and Paths.SourceFilePath gives the source folder.
        Return Me.pioPaths
    End Get
    Set(ByVal value As cltComp.Paths)
        pioPaths = value
    End Set
End Property

#End Region

#Region "Member variables (Common and Specific)"
''' <summary>
''' Define objects for work in differents assigned units
''' </summary>
Private pioUserParameters As cltTools.UserParameters
#End Region

#Region "Methods (Common)"

''' <summary>
''' Tasks to be executed before copying the files
''' </summary>
''' <returns>Answer code and Answer message </returns>
''' <remarks>
''' All details of processing is not to be included in classes
''' summarized to functions described in the supplied unit modules
''' </remarks>
Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
        cltTools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
#End If

    Try

        ' Initialize task
        Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState = clt.Component.PreInit.initAU(Resources)
        ' This early return does not write the closing trace, unlike the other exits.
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return pioResult

        ' check if application powerpoint is installed on the workstation
        pioResult = clt.Component.PreInit.isApplicationInstalled(Resources)
        ' PowerPoint must be installed and no dialog box may be open before CommonTasks starts
        ' or reuses the application.
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
            Return pioResult
        End If

        ' check if dialog box is closed
        pioResult = clt.Component.PreInit.IsDialogBoxClosed(Resources)
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
            Return pioResult
        End If

        ' Initialise and start if not started the Application
        clt.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

        ' Save parameters Application
        pioUserParameters = clt.Component.PreInit.SaveParamApplication(Resources)
    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
        ' Errors that are already wrapped are rethrown as they are, keeping their error number
        ' and stack trace. Only other exceptions receive this phase's number.
        Throw
    Catch ex As Exception
        ' Any other exception is wrapped with this phase's number from enuExceptionNumber and
        ' logged before it is thrown.
        Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
        pioException.ErrorNumber = enuExceptionNumber.AU2x5524_PreInit_Error
        Trace.TraceError("Error : " & pioException.ToString)
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
        Throw pioException
    End Try

#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If

    ' The base PreInit is reached only when every check returned Ok.
    Return MyBase.PreInit()

End Function

''' <summary>
''' Tasks to be executed after copying the files
''' </summary>
''' <returns>Answer code and Answer message</returns>
''' <remarks>
''' All details of processing is not to be included in classes
''' summarized to functions described in the supplied unit modules
''' </remarks>
Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
        cltTools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
#End If

    Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
    Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
    Dim pioPresentation As Presentation = Nothing
    Try

        'Initialise object used to copy the folders
        pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
        pioFolderInfos.SourceFolder = Paths.SourceFilePath
        ' Files are copied from the component source folder into the working folder resolved
        ' for these resources.
        pioFolderInfos.DestinationFolder = Paths(Resources)

        'Initialise object used to copy the file
        pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
        ' Only one file is copied, from "File_SourceName_1" to "File_DestinationName_1".
        pioFolderInfos.FileInfosList.Add(pioFileInfos)

        'copy the file
        Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos, False)

        'Open the file used by the user
        clt.Component.ApplicationManager.Application.Activate()
        ' The path is built from the same destination folder and "File_DestinationName_1" that
        ' PreTest uses in GetPresentation, so both resource values must stay in step.
        pioPresentation = clt.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
        ' The window is maximised only when Open returned a presentation, and it goes through
        ' ActiveWindow, so the new presentation is assumed to be the active one.
        If pioPresentation IsNot Nothing Then clt.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

        'saves the parameters of presentations and removes the usefull things
        clt.Component.Init.SaveParamPresentation(pioUserParameters)

        'deals with final
        clt.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End If
        Throw
    Catch ex As Exception
        Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        pioException.ErrorNumber = enuExceptionNumber.AU2x5524_Init_Error
        Trace.TraceError("Error : " & pioException.ToString)
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End If
        Throw pioException
    Finally
        ' This only drops local references. The presentation stays open for the learner and is
        ' closed in TestComplete.
        pioFolderInfos = Nothing
        pioFileInfos = Nothing
        pioPresentation = Nothing
    End Try

#If TRACE Then
    cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End If

    Return MyBase.Init()

End Function

''' <summary>
''' Tasks to be executed at the end of the initialization of the Assigned Unit
''' </summary>
''' <returns>Answer code and Answer message </returns>
''' <remarks>
''' All details of processing is not to be included in classes
''' summarized to functions described in the supplied unit modules
''' </remarks>
Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
        cltTools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
#End If

    Dim pioAWU As Presentation

    Try

        ' initialises the start of the application and open file source
        pioAWU = clt.Component.ApplicationManager.Application.ActivePresentation
        clt.Component.InitComplete.CommonTasks(pioAWU)


        ' Basic operations on first Slide (Selecting, Display Mode and Zoom)
        clt.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

        'shape cleaning all the slides
        clt.Component.InitComplete.TagShapes(clt.Component.ApplicationManager.Application.ActivePresentation, 2, False)

        ' This saves the active presentation after its shapes have been tagged and before the
        ' instructions are shown.
        clt.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

        ' display text and replay sound for instruction
        Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState = clt.Component.InitComplete.FinalTasks(Resources, Paths)

        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If
            Return pioResult
        End If


    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If
        Throw
    Catch ex As Exception
        Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        pioException.ErrorNumber = enuExceptionNumber.AU2x5524_InitComplete_Error
        Trace.TraceError("Error : " & pioException.ToString)
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If
        Throw pioException
    End Try
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If

    Return MyBase.InitComplete()

End Function

''' <summary>
''' Tasks to be executed before starting the test and check prerequisites
''' </summary>
''' <returns>Answer code and Answer message</returns>
''' <remarks>
''' All details of processing is not to be included in classes
''' summarized to functions described in the supplied unit modules
''' </remarks>
Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
        cltTools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
#End If

    Dim pioPresentation As Presentation = Nothing

    Try

        ' check parameters for the current training unit
        Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState = clt.Component.PreTest.CommonTasks(Resources)
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
            Return pioResult
        End If

        'initialize the application 
        clt.Component.ApplicationManager.Activate(False)


        ' check if file used by the user is good
        pioResult = clt.Component.PreTest.GetPresentation(Resources, pioPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
            Return pioResult
        End If
        pioResult = clt.Component.PreTest.IsPresentationActive(Resources, pioPresentation)
        ' Each failed check returns its own ReadyState to the caller instead of throwing, so
        ' the learner can be told what to correct.
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
            Return pioResult
        End If

        'check if the tag is initialized in the file
        pioResult = clt.Component.PreTest.TagOk(Resources, pioPresentation)
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
            Return pioResult
        End If

        'check the slides of the presentation
        pioResult = clt.Component.PreTest.SlidesOk(Resources, pioPresentation, 8)
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
            Return pioResult
        End If

    Catch ex As Exceptions.WindowsApplicationException
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
        Throw
    Catch ex As Exception
        Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
        pioException.ErrorNumber = enuExceptionNumber.AU2x5524_PreTest_Error
        Trace.TraceError("Error : " & pioException.ToString)
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
        Throw pioException
    Finally
        ' This only drops the reference. The presentation itself stays open for Test.
        pioPresentation = Nothing
    End Try

#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If

    Return MyBase.PreTest()

End Function

''' <summary>
''' Tasks to be executed to test
''' </summary>
''' <param name="result"></param>
''' <returns>Answer code and Answer message</returns>
''' <remarks>
''' All details of processing is not to be included in classes
''' summarized to functions described in the supplied unit modules
''' </remarks>
Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

    Dim pioPresentation As Presentation = Nothing
    Dim pioShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
    Dim intCount As Integer = 0

#If TRACE Then
        cltTools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
#End If
    ' The caller's result is always replaced, so nothing it held before the call survives.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result()

    ' This runs before the Try, so a failure to read the active presentation leaves Test
    ' without being wrapped and without the closing trace.
    pioPresentation = clt.Component.ApplicationManager.Application.ActivePresentation

    Try
        'Check the color of the pen used in the slide show
        If Not ((pioPresentation.SlideShowSettings.PointerColor.SchemeColor = 0) AndAlso (pioPresentation.SlideShowSettings.PointerColor.RGB = CInt(Resources.GetStringValue("Var_PointerColor")))) Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_C")
#If TRACE Then
                cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
#End If
            ' This early return skips the final "Ok" trace, but the Finally block still runs.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Else
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        End If

    Catch ex As Exceptions.WindowsApplicationException
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
#End If
        Throw
    Catch ex As Exception
        Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
        pioException.ErrorNumber = enuExceptionNumber.AU2x5524_Test_Error
        Trace.TraceError("Error : " & pioException.ToString)
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
#End If
        Throw pioException
    Finally
        ' This clears the local references whether Test returns, succeeds or throws.
        pioPresentation = Nothing
        pioShape = Nothing
    End Try

#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
#End If

    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

End Function

''' <summary>
''' Tasks to be executed on completion of the test
''' </summary>
''' <returns>Answer code and Answer message</returns>
''' <remarks>
''' All details of processing is not to be included in classes
''' summarized to functions described in the supplied unit modules
''' </remarks>
Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
        cltTools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
#End If

    Try

        ' close only file if already open
        Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState = clt.Component.TestComplete.CommonTasks(Resources)
        ' Every non-OK result from CommonTasks ends TestComplete here, before any cleanup
        ' below runs.
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            ' When CommonTasks asks for the application to be killed, every file in the
            ' working and template folders is closed first. If that close fails, its result
            ' replaces the original one. In every non-OK case, the saved presentation and
            ' application settings are not restored.
            If pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                Dim pioResultClose As Client.Plugin.Base.AssignedUnit.ReadyState = clt.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                If pioResultClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
                    Return pioResultClose
                End If
            End If

#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
            Return pioResult

        End If

        'restore params presentations that were saved at Init
        clt.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

        'close the presentation opened by the student
        clt.Component.TestComplete.CloseWorkingFile(Resources, 1)

        'close all other files passed
        pioResult = clt.Component.TestComplete.CloseOtherFiles(Resources)
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
            Return pioResult
        End If

        ' Restores application settings saved at Initial
        clt.Component.TestComplete.RestoreParamApplication(pioUserParameters)

        ' This closes everything left in the working and template folders, including files the
        ' learner may have opened there, before FinalTasks runs.
        pioResult = clt.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
            Return pioResult
        End If

        ' FinalTasks runs only after every close above returned Ok.
        pioResult = clt.Component.TestComplete.FinalTasks(Resources, Paths)
        If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
#If TRACE Then
            cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
            Return pioResult
        End If

    Catch ex As Exceptions.WindowsApplicationException
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
        Throw
    Catch ex As Exception
        Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
        pioException.ErrorNumber = enuExceptionNumber.AU2x5524_TestComplete_Error
        Trace.TraceError("Error : " & pioException.ToString)
#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
        Throw pioException
    End Try

#If TRACE Then
        cltTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If

    ' The base TestComplete is reached only after all restore and close steps succeeded.
    Return MyBase.TestComplete()

End Function

#End Region

#Region "Methods (Specific)"


#End Region

End Class
