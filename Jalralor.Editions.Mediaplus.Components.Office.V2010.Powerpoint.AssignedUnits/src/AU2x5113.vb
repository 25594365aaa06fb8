' Runs one graded PowerPoint task through the host's lifecycle: PreInit checks readiness and saves
' application settings, Init copies the task file into the user's working folder and opens it,
' InitComplete tags a notes shape on slide 3 and saves, PreTest checks the working presentation,
' Test scores it, and TestComplete restores settings and closes files. Each phase returns a
' ReadyState, and a non-Ok state goes back to the caller instead of letting the phase continue.
' Unexpected exceptions are wrapped with that phase's error number. The settings kept in
' pioUserParameters link PreInit to Init and TestComplete, so the phases must run in order on one
' instance. Test finds the shape to grade through the tag that InitComplete writes.
Imports Jalralor.Editions.Common.Exceptions

Imports _PreInit = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component.PreInit

Class AU2x5113
    Inherits AssignedUnitModel

#Region " Declarations "

    ''' <summary>
    ''' Error numbers, one per lifecycle method and consecutive in lifecycle order. Each is set on
    ''' the WindowsApplicationException that wraps any other exception escaping that method, so a
    ''' logged number shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5113_PreInit_Error = 2214042
        AU2x5113_Init_Error = 2214043
        AU2x5113_InitComplete_Error = 2214044
        AU2x5113_PreTest_Error = 2214045
        AU2x5113_Test_Error = 2214046
        AU2x5113_TestComplete_Error = 2214047
    End Enum

    ' Identifiant unique de l'unité
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Filled by SaveParamApplication at the end of a successful PreInit. Init hands it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands it to both restore calls. If
    ''' PreInit has not completed on this instance, those calls receive Nothing.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Accés aux informations sur les chemins que doit connaître l'assigned unit.
    ''' </summary>
    ''' <value>Informations sur les chemins que doit connaître l'assigned unit.</value>
    Protected Property Paths() As Component.Paths
        Get
            ' Reads and writes the base class field directly, so a value set here is the one the
            ' base class sees. Init, PreTest and TestComplete build their folder paths from it.
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "


    ''' <summary>
    ''' Runs three checks in a fixed order (initAU, installed application, open dialog boxes) and
    ''' stops at the first one that is not Ok. Only when all three pass does it run the common tasks
    ''' and capture the user's application settings. The final state then comes from the base
    ''' implementation.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            objReadyState = _PreInit.initAU(Me.Resources)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

            objReadyState = _PreInit.isApplicationInstalled(Me.Resources)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return objReadyState

            objReadyState = _PreInit.IsDialogBoxClosed(Me.Resources)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return objReadyState

            ' Runs only after the three readiness checks above have all returned Ok. A
            ' non-ready state is returned to the caller instead of throwing.
            _PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)
            pioUserParameters = _PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            Dim wae2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae2.ErrorNumber = enuExceptionNumber.AU2x5113_PreInit_Error
            Trace.TraceError("Error : " & wae2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wae2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check passed, so the state returned here comes from the base
        ' class rather than from the checks above.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the source file to the working folder under its destination name and opens that copy
    ''' in PowerPoint. It then records the presentation settings into the parameters saved by
    ''' PreInit. Any failure, including a failed copy or open, is thrown rather than returned as a
    ''' state.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            '----------------------------------------------
            '   Copie du ou des fichiers dans le dossier de travail de l'utilisateur
            '----------------------------------------------
            Dim objFolderInfos As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The same resource key, File_DestinationName_1, names the copy here and the file
            ' opened below. PreTest rebuilds the same path from FullPersonalPath, so these must
            ' keep resolving to the same location.
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            Dim objFileInfos As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos, False)

            ' Pour donner le focus à l'application
            My.Component.ApplicationManager.Application.Activate()

            ' Requis pour windows 8.0
            objPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(objFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Maximizing goes through ActiveWindow, which assumes the window just opened is the
            ' active one.
            If objPresentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5113_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wae
        Finally

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Works on whatever presentation is active, expected to be the one Init opened. It shows slide
    ''' 3 in normal view, tags a notes shape, and saves through the ribbon so the tag is stored in
    ''' the working file before FinalTasks runs.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(objPresentation)
            ' Slide indexes are 1-based, so 3 is the third slide. The working file needs at least
            ' three slides, or this call and the tagging below fail.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            ' Shape 2 of slide 3's notes page gets the tag "Identite" = "JALRALOR2". Test
            ' later finds the note by this tag value, not by its index, so the learner may
            ' reorder shapes without breaking grading. The working file must have at least two
            ' shapes on that notes page, or this line throws and the error is reported with
            ' the InitComplete number.
            CType(CType(My.Component.ApplicationManager.Application.ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(3), Microsoft.Office.Interop.PowerPoint._Slide).NotesPage.Shapes(2).Tags.Add("Identite", "JALRALOR2")

            ' The save comes after the tag is added, so the tag is part of the file that PreTest
            ' and Test later read.
            CType(My.Component.ApplicationManager.Application.CommandBars, Microsoft.Office.Core._CommandBars).ExecuteMso("FileSave")

            objReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' A non-Ok state from FinalTasks is returned to the caller. Only an Ok state reaches
            ' the base InitComplete.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") : Return objReadyState


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5113_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Checks the working presentation before grading, in this order: common tasks, application
    ''' activation, locating the presentation by its full working path, checking that it is active,
    ''' its tag, then its slides. The first non-Ok state is returned, and only when every check
    ''' passes does the base PreTest decide the result.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return objReadyState

            My.Component.ApplicationManager.Activate(False)

            ' The path is rebuilt from the same folder and resource key that Init used to write
            ' the copy. The same objPresentation variable is then passed to every later check.
            objReadyState = My.Component.PreTest.GetPresentation(Me.Resources, objPresentation, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return objReadyState

            objReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, objPresentation)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return objReadyState

            objReadyState = My.Component.PreTest.TagOk(Me.Resources, objPresentation)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return objReadyState

            objReadyState = My.Component.PreTest.SlidesOk(Me.Resources, objPresentation, 5)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return objReadyState

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5113_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wae
        Finally
            ' Runs on every exit path, including the early returns, and clears the local reference
            ' to the presentation.
            objPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Grades the working presentation. A failed rule sets Score to 0 with message A, B, C or
    ''' D, and 100 is given only when every rule passes. In both cases the method returns
    ''' Ok, so a low score is a result and not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The checks below form an ordered chain in which the first failing rule decides the
        ' message.
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim objShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim objTag As New Tools.Tag
        Dim i As Integer

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' This line runs before the Try block, so a failure reading ActivePresentation propagates
        ' without being wrapped with the Test error number.
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Rule A: any comment on slide 3 fails at once, before the notes are looked at.
            If CType(CType(objPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(3), Microsoft.Office.Interop.PowerPoint._Slide).Comments.Count <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Rule B: notes page shapes are scanned from 1 to Count, and Exit For keeps the first
            ' shape that CheckTag matches. If the notes page has no shapes, the loop body never
            ' runs, objShape stays Nothing, and response B is given.
            For i = 1 To CType(CType(objPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(3), Microsoft.Office.Interop.PowerPoint._Slide).NotesPage(1).Shapes.Count
                If objTag.CheckTag(CType(CType(objPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(3), Microsoft.Office.Interop.PowerPoint._Slide).NotesPage(1).Shapes(i), "JALRALOR2") Then
                    objShape = CType(CType(objPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(3), Microsoft.Office.Interop.PowerPoint._Slide).NotesPage(1).Shapes(i)
                    Exit For
                End If
            Next
            If objShape Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Rule C: the tagged shape exists but holds no text.
            If objShape.TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Rule D: the text fails if its first or last character is a space or a tab. For
            ' example, " Note" and "Note\t" both give D, while "Note" passes. Or evaluates all
            ' four comparisons. Rule C normally ensures the text is not empty, but an empty string
            ' here would make Substring throw, and that error would be reported with the Test
            ' number.
            If objShape.TextFrame.TextRange.Lines(1, -1).Text.Substring(0, 1) = " " Or objShape.TextFrame.TextRange.Lines(1, -1).Text.Substring(0, 1) = vbTab Or _
               objShape.TextFrame.TextRange.Lines(1, -1).Text.Substring(Len(objShape.TextFrame.TextRange.Lines(1, -1).Text) - 1, 1) = " " Or objShape.TextFrame.TextRange.Lines(1, -1).Text.Substring(Len(objShape.TextFrame.TextRange.Lines(1, -1).Text) - 1, 1) = vbTab Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when rules A to D all pass, which is the single path that gives 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5113_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wae
        Finally
            ' Runs on every exit, including the early returns for responses A to D, and clears the
            ' local references.
            objPresentation = Nothing
            objShape = Nothing
            objTag = Nothing
        End Try

        ' The trace label is "Ok" only on a full pass. Failed rules trace their response key
        ' instead.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Cleans up after grading. If CommonTasks reports None, only the files in the
    ''' member and template folders are closed, and that state is returned. Any other non-ready
    ''' state is returned with no cleanup.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' When CommonTasks returns None, the folder files are closed and the result of that close
        ' is returned. For example, if the close gives Ok, the caller receives Ok and not None.
        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return objReadyState
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' The presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' The state from this close is not checked. Only CloseOtherFiles can stop the sequence
            ' at this point.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return objReadyState

            ' The application settings saved in PreInit are restored only after the working file
            ' and other files have been closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The same folder close also runs in the None branch above, so both paths end with the
            ' files in the working and template folders closed.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return objReadyState

            objReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return objReadyState

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5113_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok, so the base TestComplete decides the
        ' final state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
