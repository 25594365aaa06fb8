' Grades a PowerPoint exercise in six phases that share state through the pioUserParameters field.
' PreInit checks the application and saves its settings, Init copies the exercise file into the
' working folder and opens it, InitComplete tags and saves that copy, PreTest confirms the copy is
' still usable, Test scores it, and TestComplete restores the saved settings and closes files.
' Inside each phase's Try block, a WindowsApplicationException is rethrown unchanged, and any
' other exception is wrapped in a new one carrying that phase's number from enuExceptionNumber.
' PreInit must run before Init and TestComplete, because both hand on the parameters it saves.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.TagTools

''' <summary>
''' This assigned unit checks that the learner has opened handout master view and that the
''' handout master holds the tagged shapes JALRALOR1 to JALRALOR3 but not JALRALOR4. The
''' framework runs the phases in lifecycle order: PreInit, Init, InitComplete, PreTest, Test,
''' TestComplete.
''' </summary>
Friend Class AU2x5510
    Inherits AssignedUnitModel

#Region "Enum Exception"
    ''' <summary>
    ''' There is one error number per phase, set as ErrorNumber on the exception a phase throws when
    ''' it wraps an unexpected failure; the values run consecutively from PreInit to TestComplete,
    ''' so a logged number identifies the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5510_PreInit_Error = 2214586
        'Vous pouvez éventuellement insérer les exceptions d'autres méthodes qui sont appelées dans cette unité assignée
        AU2x5510_Init_Error = 2214587
        AU2x5510_InitComplete_Error = 2214588
        AU2x5510_PreTest_Error = 2214589
        AU2x5510_Test_Error = 2214590
        AU2x5510_TestComplete_Error = 2214591
    End Enum
#End Region
#Region "déclaration des variables"

    'Pour l'OO
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Méthodes"

#Region "Overrides"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths. Indexed with Me.Resources, the Paths value yields the working
    ''' folder; Init, PreTest and TestComplete all build the exercise file's location from it, so
    ''' they only agree while they keep using the same expression.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the readiness checks in order and stops at the first one that is not Ok, returning its
    ''' state to the framework; only when all three pass does it run the common tasks, save the
    ''' application parameters and defer to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Traitement spécifique à l'unite assignée
            Dim targetReady As AssignedUnit.ReadyState

            targetReady = My.Component.PreInit.initAU(Me.Resources)

            If targetReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return targetReady

            targetReady = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If targetReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return targetReady
            End If

            targetReady = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If targetReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return targetReady
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            ' The saved parameters stay in pioUserParameters for the life of the unit: Init passes
            ' them on and TestComplete restores from them, so skipping PreInit would hand Nothing
            ' to both.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ExpWinApp As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as is rather than wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Exp As Exception
            Dim ExpWinAppli As WindowsApplicationException = New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                    Me.GetType.ToString, Exp)
            ' The wrapping exception gets the PreInit number and is logged before being thrown;
            ' every later phase repeats this with its own enum value.
            ExpWinAppli.ErrorNumber = enuExceptionNumber.AU2x5510_PreInit_Error
            Trace.TraceError("Error : " & ExpWinAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ExpWinAppli
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source exercise file into the working folder under its destination name, opens
    ''' that copy, then passes the saved parameters to the Init helpers; the name from
    ''' File_DestinationName_1 is also what PreTest uses to find the same file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim e_IFileInfos As FileInfos
        Dim o_IFolderInfos As FolderInfos

        Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try

            o_IFolderInfos = New FolderInfos()
            o_IFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            o_IFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            e_IFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                                        Me.Resources.GetStringValue("File_DestinationName_1"))

            o_IFolderInfos.FileInfosList.Add(e_IFileInfos)

            FileSystem.FileCopy(o_IFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Presentations.Open is called with ReadOnly false, Untitled false and WithWindow
            ' true, so the copy opens editable, keeps its file name for the later save, and gets a
            ' window that can be maximized.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(o_IFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            If presentation IsNot Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            End If


            'traitement spécifique
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ExpWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Exp As Exception
            Dim ExpWinAppli As WindowsApplicationException = _
                    New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                    & Me.GetType.ToString, Exp)
            ExpWinAppli.ErrorNumber = enuExceptionNumber.AU2x5510_Init_Error
            Trace.TraceError("Error : " & ExpWinAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ExpWinAppli
        Finally
            ' Clearing these locals only drops the references; the presentation stays open for the
            ' learner.
            o_IFolderInfos = Nothing
            e_IFileInfos = Nothing
            presentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened copy for the learner: common tasks, tagging of the handout master, a
    ''' switch back to normal view and a save, in that order, before FinalTasks decides whether the
    ''' phase succeeded.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim o_Tag As New Tag()

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim LeReadyState As AssignedUnit.ReadyState

            Try

                'Traitement spécifique à l'unite assignée

                Dim Pres As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                My.Component.InitComplete.CommonTasks(Pres)

                ' Tagging runs on the open copy before the save below, so whatever
                ' TagHandoutMaster writes is part of the file on disk when the learner starts.
                o_Tag.TagHandoutMaster(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Returning to normal view on slide 1 puts the learner outside handout master
                ' view, which Test requires them to open themselves.
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

                ' ExecuteMso runs PowerPoint's own FileSave command, saving the active
                ' presentation in place.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

                ' A non-Ok state from FinalTasks is returned without calling the base
                ' InitComplete.
                LeReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

                If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                    Return LeReadyState
                End If

            Catch ExpWinApp As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch Exp As Exception
                Dim ExpWinAppli As WindowsApplicationException = _
                        New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                        & Me.GetType.ToString, Exp)
                ExpWinAppli.ErrorNumber = enuExceptionNumber.AU2x5510_InitComplete_Error
                Trace.TraceError("Error : " & ExpWinAppli.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw ExpWinAppli
            End Try
        Finally
            ' o_Tag is created before the outer Try, so this Finally can clear it whether the
            ' phase returns early, succeeds or throws.
            o_Tag = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Before grading, checks that the working copy is found at its path, is the active
    ''' presentation, and passes TagOk and SlidesOk; each step returns the first non-Ok state, so
    ''' Test is only reached when every check passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim LeReadyState As AssignedUnit.ReadyState


            LeReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return LeReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The path is rebuilt exactly as Init built it, from the working folder and
            ' File_DestinationName_1, so a change in either place must be made in both;
            ' presentation goes in as Nothing, and the later checks use whatever it holds after
            ' this call.
            LeReadyState = My.Component.PreTest.GetPresentation(Me.Resources, presentation, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return LeReadyState
            End If

            LeReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return LeReadyState
            End If

            LeReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)

            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return LeReadyState
            End If

            LeReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)

            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return LeReadyState
            End If

        Catch ExpWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Exp As Exception
            Dim ExpWinAppli As WindowsApplicationException = _
                    New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                    & Me.GetType.ToString, Exp)
            ExpWinAppli.ErrorNumber = enuExceptionNumber.AU2x5510_PreTest_Error
            Trace.TraceError("Error : " & ExpWinAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ExpWinAppli
        Finally
            presentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Reached only when all five checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades by inspecting the active window and the handout master of the active presentation.
    ''' Every graded outcome, pass or fail, returns an Ok state; only the score and message differ.
    ''' The view is checked first, so a learner who placed the right shapes but left handout master
    ''' view still gets response A.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim fenetre As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing

        Dim trouvé1 As Boolean = False
        Dim trouvé2 As Boolean = False
        Dim trouvé3 As Boolean = False
        Dim trouvé4 As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before any check, so each early return hands the caller a fresh
        ' Result rather than one from an earlier run.
        result = New Interfaces.AssignedUnit.Result

        ' Test reads the active presentation itself rather than the one PreTest located, and this
        ' read sits outside the Try, so an exception here is not wrapped with the Test error
        ' number.
        presentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            Try
                ' A COMException here, such as when there is no window to return, is graded as
                ' response A, the same as being in the wrong view, rather than treated as an
                ' error.
                fenetre = My.Component.ApplicationManager.Application.ActiveWindow
            Catch ex As COMException
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' Any view other than handout master, including slide master or notes master, gives
            ' response A with score 0.
            If Not fenetre.ViewType = PpViewType.ppViewHandoutMaster Then
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Shapes is 1-based, hence the loop from 1 to Count. Each shape's Identite tag sets
            ' the matching flag, and a duplicate tag just sets it again. Example: shapes tagged
            ' JALRALOR1 and JALRALOR3 leave trouvé2 false, giving response C; adding one tagged
            ' JALRALOR4 turns that into response B.
            For i = 1 To presentation.HandoutMaster.Shapes.Count
                Try
                    ' A shape that raises ArgumentOutOfRangeException while its tag is read is
                    ' skipped, and the loop moves on; a tag value matching none of the four cases
                    ' is ignored.
                    Select Case presentation.HandoutMaster.Shapes(i).Tags("Identite")

                        Case "JALRALOR1"
                            trouvé1 = True

                        Case "JALRALOR2"
                            trouvé2 = True

                        Case "JALRALOR3"
                            trouvé3 = True

                        Case "JALRALOR4"
                            trouvé4 = True
                    End Select
                Catch ex As ArgumentOutOfRangeException


                End Try
            Next

            ' JALRALOR4 is checked before the three required tags, so its presence gives
            ' response B even when JALRALOR1 to JALRALOR3 are all there. Keep this order if
            ' other outcomes are added.
            If trouvé4 Then
                ' Il ne faut pas placer le JALRALOR_4
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' All three of JALRALOR1, JALRALOR2 and JALRALOR3 are required. Missing any one
            ' gives response C.
            If (Not trouvé1) Or (Not trouvé2) Or (Not trouvé3) Then
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'si on arrive ici c'est bon !!!
            result.Score = 100
            ' Only reached when the view is handout master, JALRALOR4 is absent and all three
            ' required tags were found; the message comes from Resources.HtmlWellDone rather than
            ' an Html_Response_ key.
            result.Message = Resources.HtmlWellDone

        Catch ExpWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Exp As Exception
            Dim ExpWinAppli As WindowsApplicationException = _
                    New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                    & Me.GetType.ToString, Exp)
            ExpWinAppli.ErrorNumber = enuExceptionNumber.AU2x5510_Test_Error
            Trace.TraceError("Error : " & ExpWinAppli.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ExpWinAppli
        Finally
            ' This Finally also runs on each early return inside the Try, clearing the window and
            ' presentation references without closing either.
            presentation = Nothing
            fenetre = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores presentation settings while the working file is still open, then closes it and any
    ''' other files, restores application settings, closes what remains in the working and template
    ''' folders, and runs the final tasks. Each step that returns a state stops the phase at the
    ''' first non-Ok one.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim LeReadyState As AssignedUnit.ReadyState

            LeReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Any non-Ready state ends the phase here without restoring settings. For
            ' None, the files in the working folders are closed first, and the state of
            ' that call is returned instead.
            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Si le fichier source est en cours d'utilisation
                If LeReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' FullTemplatePath gives the template folder, searched alongside the working
                    ' folder from Paths(Me.Resources).
                    LeReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return LeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return LeReadyState
            End If

            'Traitement spécifique à l'unite assignée
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            LeReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return LeReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            ' This runs after both restore calls, so the folder sweep happens only once the saved
            ' settings are back in place.
            LeReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return LeReadyState
            End If

            LeReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            If LeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return LeReadyState
            End If


        Catch ExpWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Exp As Exception
            Dim ExpWinAppli As WindowsApplicationException = _
                    New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                    & Me.GetType.ToString, Exp)
            ExpWinAppli.ErrorNumber = enuExceptionNumber.AU2x5510_TestComplete_Error
            Trace.TraceError("Error : " & ExpWinAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ExpWinAppli
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()


    End Function

#End Region

#End Region

End Class
