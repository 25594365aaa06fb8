''' <summary>
''' Sets up, checks and grades one Excel exercise through the base class lifecycle: PreInit, Init,
''' InitComplete, PreTest, Test and TestComplete. PreInit stores the user's parameters in
''' pioUserParameters and TestComplete restores them, so both phases must run on the same instance
''' in that order. Init copies the exercise workbook into the working folder, opens it and activates
''' it. InitComplete then adds comments, selected cells and a hidden defined name on G9:G10 and
''' saves the file. PreTest and Test read the active workbook, and each phase returns the first
''' non-Ok ready state a helper reports, otherwise the matching base method's result. A
''' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped with that
''' phase's own error number.
''' </summary>
Friend Class AU4x5206
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase sets its own member on the wrapped exception, and checkRangeName has one too, so
    ''' a logged error shows which step raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5206_PreInit_Error = &H214208
        AU4x5206_Init_Error = &H214209
        AU4x5206_InitComplete_Error = &H21420A
        AU4x5206_PreTest_Error = &H21420B
        AU4x5206_Test_Error = &H21420C
        AU4x5206_TestComplete_Error = &H21420D
        AU4x5206_checkRangeName_Error = &H21420E
    End Enum

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed to RestoreParamUser in TestComplete. It is the
    ''' only value this class carries from one phase to another, and it stays Nothing if PreInit
    ''' returned or threw before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Public override methods"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Exposes the base pioPaths field as the derived Component.Paths type. DirectCast throws
    ''' InvalidCastException if pioPaths holds any other type, and the setter writes back to the
    ''' same field, so both views share one object.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "PreInit"

    ''' <summary>
    ''' When the application check is not Ok, its state is returned at once, so neither the common
    ''' tasks nor the parameter save run, and pioUserParameters keeps its earlier value.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every DebutTrace in this class is paired with one FinTrace on each exit path, including
        ' early returns and both catch branches. A new return or throw must close the trace as
        ' well.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The order matters: validity is checked first, then the common tasks run, and the user
        ' parameters are saved from Paths.SourceFilePath only after both.
        Try


            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState


            'Controles si application valide
            oReadyState = My.Component.PreInit.IsValidApplication(resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Taches courantes: fermeture des processus de l'appli (winword.exe, msaccess.exe), ping serveur JALRALOR etc
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName)

            'Sauvegage du user parameters de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(resources, Paths.SourceFilePath)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException from a helper already has its own error number, so it
            ' is rethrown as it is, and only the trace is closed here.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oExecption As Exception
            ' Any other exception is wrapped with the class name and the PreInit number, logged
            ' once through Trace.TraceError, and thrown. The original exception stays reachable as
            ' the inner exception.
            Dim oNewWindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExecption)
            oNewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x5206_PreInit_Error
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oNewWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Once this class's own steps succeed, the base class PreInit decides the ready state the
        ' caller receives.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' The workbook opened here becomes the ActiveWorkbook that InitComplete and Test read later,
    ''' so nothing may activate another workbook between these phases.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Copy from Template Folder to Exercise Folder
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source is the template path and the destination is Paths(resources). PreTest
            ' rebuilds the expected file from Paths(resources) and File_DestinationName_1, so
            ' those two values must stay in step with this copy.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(resources)

            ' One FileInfos pairs the source name with the destination name taken from resources.
            ' It is the only entry added, so FileCopy copies a single file.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Init files to work with
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))), _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing, _
                                                                             System.Type.Missing)


            ' Activate makes this workbook the application's ActiveWorkbook, and the maximize step
            ' and the later phases all read it through the application object.
            oWorkbook.Activate()
            'Maximize file
            If oWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If


            'Taches finales: remove start and end tags in xls files,  set form protection
            My.Component.Init.FinalTasks(resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, resources.JalralorExerciseFolder)))

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExecption As Exception
            Dim oNewWindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExecption)
            oNewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x5206_Init_Error
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oNewWindowsApplicationException
        Finally

            'Fermeture instances des objets
            oWorkbook = Nothing
            ' The Finally block runs both on success and on the rethrows, so these locals are
            ' always cleared. Clearing them only drops references: the workbook stays open in
            ' Excel for the later phases.
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' After the copy, open and final tasks, the base Init supplies the returned state.
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' The comments, selected cells and defined name are written to the working workbook and then
    ''' saved, so the file on disk holds them before PreTest looks for them.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' This takes whichever workbook is active and assumes it is the one Init opened and
            ' activated. If another workbook became active in between, all of this setup is
            ' applied to that workbook instead.
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Add Comment
            Dim arrWithArgComment(,) As Object = New Object(,) {{1, "L9"}, {1, "L10"}, {2, "D11"}, {3, "D11"}, {4, "D11"}}
            ' Each row holds a sheet index and a cell address: L9 and L10 on sheet 1, and D11 on
            ' sheets 2, 3 and 4. PreTest calls IsCommentOK for exactly these five pairs, so adding
            ' or moving a row here needs the same change there.
            My.Component.InitComplete.CreateComment(resources, oWorkbook, arrWithArgComment)

            'Set ActiveCell
            Dim arrWithArgActiveCell(,) As Object = New Object(,) {{4, "A1"}, {3, "A1"}, {2, "A1"}, {1, "A1:B1"}}
            ' The rows go from sheet 4 down to sheet 1, with A1:B1 on sheet 1. Sheet 1 is passed
            ' last, and it is the sheet PreTest checks with IsSheetActive.
            My.Component.InitComplete.ActiveCell(resources, oWorkbook, arrWithArgActiveCell)

            'Assign Workbook And Sheet
            oSheet = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' The defined name first refers to sheet 1's G9:G10. Names.Add receives False as its
            ' Visible argument, so the name is hidden. Test fails the exercise if the name's
            ' reference contains $B$9:$B$10, and it compares G9 and G10 with B9 and B10.
            oRange = oSheet.Range("G9:G10")

            ' Add the Name
            My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", oRange, False)

            'Save workbook
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExecption As Exception
            Dim oNewWindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExecption)
            ' This branch uses the InitComplete error number, although its message text is the
            ' same as Init's. Only the number tells the two phases apart in the log.
            oNewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x5206_InitComplete_Error
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oNewWindowsApplicationException
        Finally

            'Fermeture instances des objets
            oSheet = Nothing
            oRange = Nothing
            oWorkbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' After the workbook is saved, the base InitComplete supplies the returned state.
        Return MyBase.InitComplete()

    End Function

#End Region


#Region "Pretest"

    ''' <summary>
    ''' The checks run in the order written, and PreTest returns at the first one that is not Ok.
    ''' Only when all of them pass does it reach the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim arrSheets() As System.Object = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' When the common tasks are not Ok, no workbook check runs at all.
            oReadyState = My.Component.PreTest.CommonTasks(resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'activate windows (to set focus in dialog boxes layer cases)
            My.Component.ApplicationManager.Activate()

            ' This comes before GetWorkBook, so a state other than Ok here stops PreTest before
            ' the workbook is looked up.
            oReadyState = My.Component.PreTest.IsInEditMode(resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The expected path is Paths(resources) combined with File_DestinationName_1, the same
            ' destination Init copied to. oWorkbook is Nothing on entry, and the later checks
            ' receive whatever this call leaves in it.
            oReadyState = My.Component.PreTest.GetWorkBook(resources, oWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(resources), resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Controls if workbook is not hide
            oReadyState = My.Component.PreTest.IsWorkBookHide(resources, resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Controls if workbook is active
            oReadyState = My.Component.PreTest.IsWorkBookActive(resources, oWorkbook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Controls if expected nb of sheet 
            oReadyState = My.Component.PreTest.IsSheetNumberOK(resources, oWorkbook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Controls if Sheets name = localized name specific data
            oReadyState = My.Component.PreTest.IsSheetsNameOK(resources, oWorkbook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Controls if sheet is active 
            oReadyState = My.Component.PreTest.IsSheetActive(resources, DirectCast(oWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet))
            ' The call above casts sheet 1 with DirectCast, so a non-worksheet in first position
            ' raises InvalidCastException. The generic catch then wraps it with the PreTest
            ' number.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Search comments in the code (students)
            oReadyState = My.Component.PreTest.IsCommentOK(resources, oWorkbook, 1, "L10")
            ' Here L10 is checked before L9, the reverse of InitComplete's order. Since each
            ' failure returns at once, the order only decides which missing comment is reported
            ' first.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Search comments in the code (students)
            oReadyState = My.Component.PreTest.IsCommentOK(resources, oWorkbook, 1, "L9")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Sheets 2, 3 and 4 are each checked at D11. IsSheetNumberOK ran earlier, so with the
            ' expected sheet count these indexes exist.
            oReadyState = My.Component.PreTest.IsCommentOK(resources, oWorkbook, 2, "D11")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(resources, oWorkbook, 3, "D11")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(resources, oWorkbook, 4, "D11")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oNewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x5206_PreTest_Error
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oNewWindowsApplicationException
        Finally

            'Fermeture instances des objets
            oWorkbook = Nothing
            arrSheets = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")


        ' When every check passes, the base PreTest supplies the returned state.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' result is replaced by a new Result before any check runs. Every graded outcome, whether pass
    ''' or fail, returns EnuReadyState.Ok, and the verdict is carried only by Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState


        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' The workbook graded is the active one, which PreTest's IsWorkBookActive check is meant
        ' to guarantee.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Checks run in a fixed order and the first failure decides the message: E for the
            ' name, then C for empty or unequal cells, then A for formulas, then D for format. A
            ' name called JALRALOR whose reference contains $B$9:$B$10 scores 0, even if the cells
            ' are right. Because the match is on a substring, a longer reference such as
            ' $B$9:$B$100 matches too.
            If checkRangeName(oWorkbook, "$B$9:$B$10", True) Then
                ' A failed check still returns Ok, because the test itself ran. The caller reads
                ' the 0 score and message E.
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only sheet 1 is graded. Sheets 2 to 4 are never read here.
            oSheet = DirectCast(oWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' An empty cell's Value comes back as Nothing, so a blank in any of these four cells
            ' gives C. This check must come first, because the next one calls ToString on each
            ' Value and would throw on Nothing. Or evaluates all four tests, which does no harm
            ' because Is Nothing cannot throw.
            If oSheet.Range("B9").Value Is Nothing Or oSheet.Range("B10").Value Is Nothing Or oSheet.Range("G9").Value Is Nothing Or oSheet.Range("G10").Value Is Nothing Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Controls if values are differents
            If oSheet.Range("G9").Value.ToString <> oSheet.Range("B9").Value.ToString Or oSheet.Range("G10").Value.ToString <> oSheet.Range("B10").Value.ToString Then
                ' This is reached when the text forms differ. For example, G9 holding the number
                ' 12 and B9 holding the text "12" both give "12" and pass, while "12" compared
                ' with "12.0" fails and gives C.
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' For a constant, Formula returns the typed value, so only a cell entered as a formula
            ' starts with "=". For example, B9 containing =G9 gets message A even when its value
            ' already matches G9.
            If oSheet.Range("B9").Formula.ToString.StartsWith("=") Or oSheet.Range("B10").Formula.ToString.StartsWith("=") Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check format by getting simple data in cell
            'General format is equal to "G/Standard" or "@" --> Text
            If oSheet.Range("B9").NumberFormat.ToString <> "@" Or oSheet.Range("B10").NumberFormat.ToString <> "@" Then
                ' This is reached when either B cell's NumberFormat is not "@", Excel's Text
                ' format. A cell left as General therefore scores 0 with D, even when its value
                ' and entry are right.
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A score of 100 is given only after all four checks pass. Because of the order, a
            ' cell with a wrong value and a wrong format reports C and never D.
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oException As Exception
            Dim oNewWindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, oException)
            oNewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x5206_Test_Error
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oNewWindowsApplicationException
        Finally
            oWorkbook = Nothing
            oSheet = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Like the failure branches, a pass returns Ok. The score is what separates the two
        ' outcomes.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Closes the working file and other open files, restores the user parameters, and closes files
    ''' in both exercise folders. The first state that is not Ok stops the rest.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyStatebis As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Taches courrantes : Fermeture de l'explorateur Windows des dossiers de exercices et templates Jalralor
            oReadyState = My.Component.TestComplete.CommonTasks(resources)
            ' A None state from CommonTasks leads to closing every file in the exercise and
            ' template folders first. A non-Ok result from that close is returned instead of None,
            ' otherwise None itself is returned. Any other non-Ok state is returned straight away,
            ' with no cleanup.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    oReadyStatebis = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
                    If oReadyStatebis.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStatebis
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Si le fichier de travail est déjà fermé (pb de sauvegarde)
            oReadyState = My.Component.PreTest.IsInEditMode(resources)
            ' A return here skips CloseWorkingFile, RestoreParamUser and the final folder close,
            ' so the user parameters are not restored on this path.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' No result is read from this call, and the flow goes straight on to CloseOtherFiles.
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' This hands back what PreInit saved in pioUserParameters. It runs only after the
            ' other files closed with an Ok state.
            My.Component.TestComplete.RestoreParamUser(resources, Paths.SourceFilePath, pioUserParameters)

            'Close all files in enifolders
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExecption As Exception
            Dim oNewWindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExecption)
            oNewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x5206_TestComplete_Error
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oNewWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' After all cleanup succeeds, the base TestComplete supplies the returned state.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#Region "Specific functions"

    ''' <summary>
    ''' Only a name whose Name is exactly "JALRALOR" is considered. With bIncludeRange True, this
    ''' returns True when its RefersTo contains sRangeValue. With False, it returns True when it
    ''' does not. If no such name exists, it returns False in both modes.
    ''' </summary>
    Private Overloads Function checkRangeName(ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook, ByVal sRangeValue As String, ByVal bIncludeRange As Boolean) As Boolean
        Dim oName As Microsoft.Office.Interop.Excel.Name = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "checkRangeName")

        Try

            ' The Count guard only skips the loop. An empty collection would return False either
            ' way.
            If oWorkbook.Names.Count > 0 Then
                For Each oName In oWorkbook.Names
                    ' Names are visited in collection order, and the first one that satisfies the
                    ' chosen mode returns True. A sheet-scoped name reports its Name with the
                    ' sheet prefix, so it never equals this plain text.
                    If oName.Name = "JALRALOR" Then
                        If bIncludeRange Then
                            ' InStr returns a 1-based position, or 0 when there is no match, and
                            ' any non-zero value counts as True. For example, "=Sheet1!$B$9:$B$10"
                            ' contains "$B$9:$B$10" at position 9, so the result is True.
                            If InStr(1, oName.RefersTo.ToString, sRangeValue) Then
                                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "True")
                                Return True
                            End If
                        Else
                            ' In exclusion mode a reference such as "=Sheet1!$G$9:$G$10" gives
                            ' InStr 0, so the result is True.
                            If InStr(1, oName.RefersTo.ToString, sRangeValue) = 0 Then
                                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "True")
                                Return True
                            End If
                        End If
                    End If
                Next
            End If

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName")
            Throw
        Catch oExecption As Exception
            Dim oNewWindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkRangeName de la classe : " & Me.GetType.ToString, oExecption)
            oNewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x5206_checkRangeName_Error
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName")
            Throw oNewWindowsApplicationException
        Finally
            oName = Nothing
        End Try

        ' This is reached when the name is missing, or when it exists but does not satisfy the
        ' chosen mode.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "False")

        Return False
    End Function

#End Region

End Class
