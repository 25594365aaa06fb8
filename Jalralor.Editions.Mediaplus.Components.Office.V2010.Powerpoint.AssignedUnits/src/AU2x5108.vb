' Runs one PowerPoint exercise through the plugin's assigned-unit phases: it prepares PowerPoint,
' copies a source presentation into the working folder, opens it maximized, and then scores
' whether the user saved that file. The phases share two fields. The settings snapshot taken in
' PreInit is added to in Init and put back in TestComplete, and the time stamped in InitComplete
' is what Test compares the file's time against. The code therefore relies on the order PreInit,
' Init, InitComplete, PreTest, Test, TestComplete. Each phase returns at once with any non-Ok
' ReadyState from a helper, rethrows WindowsApplicationException unchanged, and wraps any other
' exception with that phase's own error number.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager

Imports System.IO
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ApplicationManager
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU2x5108 : Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds the application settings captured in PreInit. Init adds the presentation settings to
    ''' it, and TestComplete uses it to restore both, so it must be filled before Init runs.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set in InitComplete when the user's attempt begins and read by Test. If Test ran without
    ''' InitComplete, it would still hold Date.MinValue, and any file time would then count as
    ''' later.
    ''' </summary>
    Private dOpenDate As Date

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' One error number per phase, placed on the WindowsApplicationException built in that phase's
    ''' catch block. This lets a caller tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        'AU2x5108 Exceptions
        AU2x5108_PreInit_Error = 2213996
        AU2x5108_Init_Error = 2213997
        AU2x5108_InitComplete_Error = 2213998
        AU2x5108_PreTest_Error = 2213999
        AU2x5108_Test_Error = 2214000
        AU2x5108_TestComplete_Error = 2214001
        AU2x5108_PresentationSaveOk_Error = 2214002
    End Enum

    ''' <summary>
    ''' Shadows the base Paths with the PowerPoint component's Paths type, stored in pioPaths.
    ''' Calling it with Resources gives the working folder that Init copies into and Test reads
    ''' from.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Each check below runs only if the previous one returned Ok. The Office objects are
            ' set up first, then PowerPoint's installation is checked, then open dialog boxes. The
            ' first non-Ok state is handed back to the caller as is.
            Dim retState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'INITIALISE LES OBJETS OFFICE ET ERSPECTIVE
            retState = My.Component.PreInit.initAU(Resources)
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retState
            End If

            'vérifie la présence du programme
            retState = My.Component.PreInit.isApplicationInstalled(Resources)
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retState
            End If


            retState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retState
            End If

            ' Runs only after all three checks pass, so the shared setup never starts against a
            ' missing or blocked PowerPoint instance.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Captures the user's PowerPoint settings before the exercise changes anything.
            ' TestComplete later restores them from this snapshot.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch LocalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException already carries an error number from deeper code, so
            ' it is rethrown untouched instead of being wrapped again.
            Throw
        Catch ex As Exception
            Dim LocalException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            LocalException.ErrorNumber = enuExceptionNumber.AU2x5108_PreInit_Error
            Trace.TraceError("Error : " & LocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw LocalException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success, the base class's PreInit state is returned rather than a fixed Ok.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oPPT As PPT.Presentation = Nothing
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Try

            ' Describes a one-file copy from the component's source folder into the working
            ' folder. The file's names come from the File_SourceName_1 and File_DestinationName_1
            ' resources.
            oFolderInfos = New FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileCopy(oFolderInfos, False)

            'lancement du programme 
            My.Component.ApplicationManager.Application.Activate()

            ' Rebuilds the destination path from the same folder and resource name used for the
            ' copy, and makes it absolute before passing it to PowerPoint. Test rebuilds this
            ' exact path, so both must keep resolving to the same file.
            oPPT = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The window is maximized only when Open returned a presentation.
            If Not oPPT Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            ' Adds the opened presentation's settings to the snapshot taken in PreInit. They are
            ' restored in TestComplete while the working file is still open.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch LocalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim LocalException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            LocalException.ErrorNumber = enuExceptionNumber.AU2x5108_Init_Error
            Trace.TraceError("Error : " & LocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw LocalException
        Finally
            ' Clearing these references in Finally drops them whether Init succeeds or throws.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPPT = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim pptCurPresentation As PPT.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' Works on whatever presentation is active, which after Init is the copied working
            ' file.
            My.Component.InitComplete.CommonTasks(pptCurPresentation)
            ' Asks for normal view with 2 as the slide argument, so the user starts from the same
            ' spot on every run.
            My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 2, True)

            ' Resets the shared testSave flag on the InitComplete component before the attempt
            ' starts.
            My.Component.InitComplete.testSave = False

            ' Stamped after the file was copied and opened, so a file the user has not touched
            ' should not have a later time. Test relies on this ordering.
            dOpenDate = Now

            Dim retState As ReadyState
            retState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return retState
            End If

        Catch LocalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim LocalException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            LocalException.ErrorNumber = enuExceptionNumber.AU2x5108_InitComplete_Error
            Trace.TraceError("Error : " & LocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw LocalException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    'The overriden method is called just before Test method call and evaluation
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oPPT As PPT.Presentation = Nothing
        Try
            Dim retState As ReadyState
            ' Any non-Ok state from the shared pre-test checks stops the phase before PowerPoint
            ' is activated.
            retState = My.Component.PreTest.CommonTasks(Resources)
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If

            My.Component.ApplicationManager.Activate(False)

        Catch LocalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim LocalException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            LocalException.ErrorNumber = enuExceptionNumber.AU2x5108_PreTest_Error
            Trace.TraceError("Error : " & LocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw LocalException
        Finally
            oPPT = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New AssignedUnit.Result()

        Try
            'Pour savoir si le fichier a été sauvegardé comparer les dates
            Dim dpptDtCreation As Date = FileDateTime(System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' Worked example: copy at t=0 s, dOpenDate stamped at t=5 s, user saves at t=90 s.
            ' Then 90 > 5 and the score is 100. If the user never saves, the file time stays at or
            ' before t=5 s, and the score is 0. A save in the same clock tick as dOpenDate also
            ' scores 0, because the test uses <=.
            If (dpptDtCreation <= dOpenDate) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' The Ok state returned here only says the evaluation ran. The outcome is carried
                ' by Score and Message, and the trace gets a different end label from a success.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch LocalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim LocalException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            LocalException.ErrorNumber = enuExceptionNumber.AU2x5108_Test_Error
            Trace.TraceError("Error : " & LocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw LocalException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only after a score of 100, with the Html well-done message set.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function


    ' The overriden method is called just after the call to Test and the evaluation completion
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim retState As ReadyState

            'suppression de tous les fichiers utilisateur
            retState = My.Component.TestComplete.CommonTasks(Resources)

            ' A Ko result still triggers a cleanup of the user files in the Jalralor folders
            ' before returning. Any other non-Ok state returns with no cleanup. In both cases
            ' the saved settings are not restored.
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only the None state also runs the folder cleanup before returning. A failing
                ' cleanup result replaces the original state as the return value.
                If retState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Suppression dans le dossier JalralorTraces des fichiers utilisateur. 
                    Dim res As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return res
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retState
            End If

            ' Presentation settings are put back before the working file is closed. Application
            ' settings are restored only after the other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Closes the working file with index 1, then closes any other open files. A non-Ok
            ' result from that second step stops the phase before the application settings are
            ' restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            retState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'suppression de tous les fichiers utilisateur
            retState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retState
            End If

            ' Runs last, after cleanup has succeeded. Its non-Ok state is returned instead of the
            ' base class result.
            retState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If retState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retState
            End If

        Catch LocalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim LocalException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            LocalException.ErrorNumber = enuExceptionNumber.AU2x5108_TestComplete_Error
            Trace.TraceError("Error : " & LocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw LocalException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


End Class
