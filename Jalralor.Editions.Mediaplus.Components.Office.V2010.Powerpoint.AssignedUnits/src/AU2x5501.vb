' Runs one graded PowerPoint exercise through the phases of AssignedUnitModel: environment checks,
' copying a starting presentation into the user's personal folder, opening and preparing it,
' pre-grading checks, grading of slide backgrounds, then restoring settings and closing files.
' PreInit saves the user's application settings into pioUserParameters, and Init and TestComplete
' later use them, so PreInit must run first. Init and PreTest build the same working-file path
' from Paths.FullPersonalPath and File_DestinationName_1. Each phase returns the first non-OK
' ReadyState from a helper, or the base class result on success. Unexpected exceptions are wrapped
' with a phase-specific number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint.Slide
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Paths = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My
Imports PreInit = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component.PreInit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component

''' <summary>
''' Grading rule: slide 1 must end with a solid background whose RGB text equals Var_EndColor, and
''' every later slide must keep a solid Var_InitialColor background. The end color must not be
''' applied through the slide master or slide 1's layout.
''' </summary>
Friend Class AU2x5501
    Inherits AssignedUnitModel

    ''' <summary>
    ''' User parameters captured by PreInit before any option is changed. Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete restores presentation and application
    ''' settings from them, so they must be set before either phase runs.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Init reads the source folder from it, and Init, PreTest and TestComplete
    ''' derive the personal working folder from it, so it must be set before Init.
    ''' </summary>
    Protected Overloads Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks run in a fixed order: unit initialisation, application installed, then no blocking
    ''' dialog open. The first non-OK state is returned as is, and later steps are skipped. Only
    ''' when all three pass do the common tasks run and the user's application parameters get saved
    ''' into pioUserParameters.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")

        Try
            Dim loRetApplication As ReadyState
            Dim loRetPre As ReadyState
            Dim loRetPreDialogBox As ReadyState

            ' The initialisation result is checked first, so a failure here returns before the
            ' installation and dialog checks are attempted.
            loRetApplication = My.Component.PreInit.initAU(Me.Resources)

            If loRetApplication.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return loRetApplication
            End If

            ' Vérifie que le logiciel d'application est installé
            loRetPre = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If loRetPre.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return loRetPre
            End If

            ' Vérifie que qu'aucun dialogue (bloquant) de l'application n'est actif
            loRetPreDialogBox = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If loRetPreDialogBox.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return loRetPreDialogBox
            End If

            'Tache commune
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Tache local
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oEx As WindowsApplicationException

            ' An exception that already carries its own error number is passed up unchanged, so
            ' the caller sees the original number rather than the PreInit one.
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw  'On remonte l'exception telle quelle
        Catch ex As Exception

            ' Any other exception becomes a WindowsApplicationException that keeps the original as
            ' inner exception and carries this phase's number, which lets callers tell the failing
            ' phase apart.
            Dim oSubEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, ex)
            oSubEx.ErrorNumber = enuExceptionNumber.AU2x5501_PreInit_Error
            Trace.TraceError("Error : " & oSubEx.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw oSubEx
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        ' Success of every local step defers the final state to the base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the starting file, opens the copy in PowerPoint, then applies presentation options
    ''' from pioUserParameters and runs the final tasks. It depends on PreInit having filled
    ''' pioUserParameters.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim moFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim moFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim moPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")

        Try
            'COPIE DES FICHIERS DU CD VERS LE DISQUE
            moFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The source is the exercise's source path. The destination is the user's personal
            ' folder, which is where PreTest and TestComplete later look for the working file.
            moFolderInfos.SourceFolder = Paths.SourceFilePath
            moFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' The file is copied under a new name. File_DestinationName_1 is reused just below to
            ' open the copy and in PreTest to find it again, so both resource values must stay
            ' consistent.
            moFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            moFolderInfos.FileInfosList.Add(moFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(moFolderInfos, False)

            ' PowerPoint is brought to the front before opening, so the copied presentation
            ' appears in the active window that is maximised next.
            My.Component.ApplicationManager.Application.Activate()

            ' Ouvre la presentation copiee
            moPresentation = ApplicationManager.Application.Presentations.Open(FileName:=System.IO.Path.GetFullPath(Path.Combine(moFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The window is maximised only when Open returned a presentation. Otherwise the window
            ' state is left alone and the remaining steps still run.
            If moPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If


            'Activation des options de l'application et de la presentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Taches qui se repetent
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oSubEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            oSubEx.ErrorNumber = enuExceptionNumber.AU2x5501_Init_Error
            Trace.TraceError("Error : " & oSubEx.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw oSubEx
        Finally
            ' Runs on every exit path, including the rethrow paths, so the COM references held in
            ' these locals are dropped even when the copy or the open fails.
            moFolderInfos = Nothing
            moFileInfos = Nothing
            moPresentation = Nothing
        End Try


        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened working file for the user. It applies the common mask tasks, shows slide
    ''' 1 in normal view, saves the file, then runs the final tasks. The saved file is the one
    ''' PreTest reopens by path.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")

        Dim loRet As ReadyState

        Try
            Dim moPresentation As Presentation

            ' Uses whatever presentation is active, so this relies on Init having just opened and
            ' activated the copied file.
            moPresentation = ApplicationManager.Application.ActivePresentation

            'MAJ du masque
            My.Component.InitComplete.CommonTasks(moPresentation)

            ' Puts the window in normal view on slide 1, so the user starts on the slide whose
            ' background is graded.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            ' Enregistre le fichier
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Taches qui se repetent
            loRet = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-OK state from the final tasks is returned instead of the base class result.
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
                Return loRet
            End If
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oSubEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            oSubEx.ErrorNumber = enuExceptionNumber.AU2x5501_InitComplete_Error
            Trace.TraceError("Error : " & oSubEx.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw oSubEx
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Gate run before grading: common checks, then the working presentation is located, must be
    ''' active, must carry the expected tag and pass the slide-count check with 5. The mask is
    ''' checked last. The first non-OK state stops the sequence and is returned, for example
    ''' ShowDialogAndStartAgain when the end color was put on the master or layout.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oCommon As New Tools.Common
        Dim oPresentation As Presentation
        Dim oCustomLayout As CustomLayout
        oPresentation = Nothing

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        Try
            Dim loRet As ReadyState

            'Tache commune
            loRet = My.Component.PreTest.CommonTasks(resources:=Me.Resources)

            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return loRet
            End If

            ' Active l'application
            My.Component.ApplicationManager.Activate(My.Component.ApplicationManager.Application.Visible)

            ' Récupération de la presentation
            loRet = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' The path passed to GetPresentation is built exactly like the one Init opened:
            ' personal folder plus File_DestinationName_1, made absolute with GetFullPath. The
            ' later checks read oPresentation, which is Nothing before this call.
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return loRet
            End If

            'On vérifie que la presentation est active
            loRet = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return loRet
            End If

            'On verifie le tag
            loRet = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return loRet
            End If

            'Nombre de slides
            loRet = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            ' Slide count is validated before slide 1 is dereferenced below.
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return loRet
            End If

            ' Looks up the master custom layout with the same name as slide 1's layout (master
            ' index 1), so CheckMask can inspect the layout slide 1 actually uses as well as the
            ' slide master.
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(1).CustomLayout.Name, oPresentation, 1)

            ' Vérifie que le masque de diapositive n'a pas été modifié
            loRet = CheckMask(Me.Resources, oPresentation, oCustomLayout)
            ' CheckMask returns ShowDialogAndStartAgain with a warning message when the end color
            ' was applied to the master or the layout instead of the slide itself.
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return loRet
            End If

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oSubEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex)
            oSubEx.ErrorNumber = enuExceptionNumber.AU2x5501_PreTest_Error
            Trace.TraceError("Error : " & oSubEx.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw oSubEx
        Finally
            oCommon = Nothing
            oPresentation = Nothing
            oCustomLayout = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the active presentation. The result is always replaced with a new one, and every
    ''' graded outcome, pass or fail, returns OK; only exceptions signal failure. Trace: slide 1
    ''' solid with Var_EndColor, slides 2 to 5 solid with Var_InitialColor gives score 100. If slide
    ''' 2 were a gradient, the result would be Html_Response_A with score 0.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim moPresentation As Presentation = Nothing
        Dim i As Integer
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")

        result = New Result

        ' Read before the Try, so an exception raised here leaves the method without being wrapped
        ' into the Test error number.
        moPresentation = ApplicationManager.Application.ActivePresentation

        Try

            ' For a solid slide 1, an unchanged Var_InitialColor gives response D and any color
            ' other than Var_EndColor gives response C. Only a solid Var_EndColor falls through to
            ' the checks below.
            If moPresentation.Slides(1).Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillSolid Then
                ' Colors are compared as text. RGB is an integer, so its ToString output must
                ' match the resource value character for character, with no hexadecimal form and
                ' no padding.
                If moPresentation.Slides(1).Background.Fill.ForeColor.RGB.ToString = Resources.GetStringValue("Var_InitialColor") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.OK)
                ElseIf (moPresentation.Slides(1).Background.Fill.ForeColor.RGB.ToString <> Resources.GetStringValue("Var_EndColor")) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.OK)
                End If
            End If

            ' Reached either with a solid end-color slide 1 or with a non-solid one. This test
            ' separates the two and gives response B for any gradient, picture, pattern or other
            ' non-solid fill.
            If moPresentation.Slides(1).Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillSolid Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            ' Starts at slide 2 because slide 1 was graded above. Each other slide must still be
            ' solid and keep the initial color. A presentation with a single slide skips the loop
            ' and scores 100 if slide 1 passed.
            For i = 2 To moPresentation.Slides.Count
                If moPresentation.Slides(i).Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillSolid Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.OK)
                End If
                ' The same response A is used for a wrong fill type and a wrong color, so the
                ' message does not say which of the two rules failed on which slide.
                If moPresentation.Slides(i).Background.Fill.ForeColor.RGB.ToString <> Resources.GetStringValue("Var_InitialColor") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.OK)
                End If
            Next

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oSubEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, ex)
            oSubEx.ErrorNumber = enuExceptionNumber.AU2x5501_Test_Error
            Trace.TraceError("Error : " & oSubEx.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw oSubEx
        Finally
            moPresentation = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Cleanup runs in order. Presentation settings are restored while the working file is still
    ''' open. The working file then closes without saving, then other open presentations close, and
    ''' application settings are restored only after that. Leftover files in the personal and
    ''' template folders are closed last, before the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")

        Try
            'Tache commune
            Dim loRet As ReadyState
            loRet = My.Component.TestComplete.CommonTasks(Resources)
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                ' On None the files in the working folders are closed before returning. If
                ' that close fails, its state is returned instead of loRet.
                If loRet.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim loRetError As ReadyState
                    ' Covers both working folders, personal and template, from the same Paths
                    ' object used by Init and PreTest.
                    loRetError = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If loRetError.ReadyState <> ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return loRetError
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return loRet
            End If

            'Tache locale
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Ferme le fichier de travail sans l'enregistrer
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les autres presentations ouvertes sans les enregistrer
            loRet = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure to close the other presentations stops cleanup before application settings
            ' are restored.
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return loRet
            End If

            'Tache locale
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Tache commune
            loRet = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Runs after the targeted closes as a catch-all for anything still open from either
            ' working folder.
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return loRet
            End If

            'Taches qui se repetent
            loRet = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' Final tasks run only after every file has been closed successfully.
            If loRet.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return loRet
            End If

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim oSubEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, ex)
            oSubEx.ErrorNumber = enuExceptionNumber.AU2x5501_TestComplete_Error
            Trace.TraceError("Error : " & oSubEx.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw oSubEx
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function


    ''' <summary>
    ''' Detects the end color applied through the slide master or slide 1's layout rather than on
    ''' slide 1 itself. In that case it asks the user, through the warning message, to try again.
    ''' </summary>
    Private Function CheckMask(ByVal oResources As ResourceManager, ByVal oPresentation As Presentation, ByVal oCustomLayout As CustomLayout) As ReadyState
        Dim moMessageBoxContent As New Forms.MessageBoxContent
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "CheckMask")

        Try
            ' The warning content is built before the check and attached to both outcomes. Only
            ' ShowDialogAndStartAgain is expected to cause it to be shown.
            With moMessageBoxContent
                .Message = oResources.GetStringValue("General_Message_N")
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = Windows.Forms.MessageBoxButtons.OK
                .Icon = Windows.Forms.MessageBoxIcon.Warning
            End With

            'Si la couleur du fond du masque a été modifiée, on redemande à l'utilisateur de re-essayer
            If (oPresentation.SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillSolid AndAlso oPresentation.SlideMaster.Background.Fill.ForeColor.RGB.ToString = Resources.GetStringValue("Var_EndColor")) Or _
                (oCustomLayout.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillSolid AndAlso oCustomLayout.Background.Fill.ForeColor.RGB.ToString = Resources.GetStringValue("Var_EndColor")) Then
                ' Both sides of the condition are evaluated because Or does not short-circuit.
                ' Each side needs a solid fill and the Var_EndColor text. Example: master solid in
                ' the initial color but layout solid in the end color still gives
                ' ShowDialogAndStartAgain.
                TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckMask", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            Else
                TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckMask", "OK")
                Return New ReadyState(ReadyState.EnuReadyState.OK, moMessageBoxContent)
            End If
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckMask")
            Throw  'On remonte l'exception telle quelle
        Catch oEx As Exception
            ' Wraps unexpected errors with the CheckMask number, so a failure here is
            ' distinguishable from the PreTest number of the calling method.
            Dim oSubEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", oEx)
            oSubEx.ErrorNumber = enuExceptionNumber.AU2x5501_CheckMask_Error
            Trace.TraceError("Error : " & oSubEx.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckMask")
            Throw oSubEx
        End Try
    End Function

    ''' <summary>
    ''' Error numbers set on the wrapped exceptions, one per phase plus CheckMask. Callers may match
    ''' on them, so existing values should not be renumbered.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5501_PreInit_Error = 2214460
        AU2x5501_Init_Error = 2214461
        AU2x5501_InitComplete_Error = 2214462
        AU2x5501_PreTest_Error = 2214463
        AU2x5501_Test_Error = 2214464
        AU2x5501_TestComplete_Error = 2214465
        AU2x5501_CheckMask_Error = 2214860
    End Enum
End Class
