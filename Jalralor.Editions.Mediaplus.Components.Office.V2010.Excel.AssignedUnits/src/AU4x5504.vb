' Runs one graded Excel exercise through its lifecycle: it checks the host application, copies and
' opens a working workbook, runs readiness checks, grades the outline built on the first sheet,
' then closes files and restores user settings. PreInit saves the user's settings into
' pioUserParameters and TestComplete later hands them back, so PreInit must have succeeded before
' TestComplete restores anything. Each phase returns a non-Ok ReadyState as soon as a helper
' reports one, and on success it returns the base class result. A WindowsApplicationException is
' rethrown unchanged; any other exception is wrapped with a phase-specific ErrorNumber from
' enuExceptionNumber.
Imports OFF = Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

''' <summary>
''' Each public override is one lifecycle phase, and each phase traces entry and exit with
''' DebutTrace and FinTrace on every return and throw path.
''' </summary>
Friend Class AU4x5504
    Inherits AssignedUnitModel
#Region "Réglages"

#Region "Propriétés"

#Region "public et protected"

    ''' <summary>
    ''' Always returns System.Guid.Empty, so this unit has no identifier of its own through this
    ''' property.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Overloads the base property as a typed view over the inherited pioPaths field; both the
    ''' getter and setter use that one field, so assigning here also changes what the methods that
    ''' read pioPaths directly see. The cast fails if pioPaths holds an object that is not a
    ''' Component.Paths.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region


#Region "private"

    ''' <summary>
    ''' Holds the user's settings as PreInit saved them, and TestComplete passes them back to
    ''' RestoreParamUser. It stays Nothing if PreInit returned early or threw before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters


#End Region

#Region "Enum"

    ''' <summary>
    ''' ErrorNumber values for the wrapped exceptions. Unassigned members count up from the first
    ''' one, so Init_Error is &amp;H214309, and so on up to hasNoOutline_Error at &amp;H21430E.
    ''' isOutlineCorrect_Error is pinned at &amp;H214316. Inserting or reordering members before it
    ''' renumbers every member that has no explicit value.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5504_PreInit_Error = &H214308
        AU4x5504_Init_Error
        AU4x5504_InitComplete_Error
        AU4x5504_PreTest_Error
        AU4x5504_Test_Error
        AU4x5504_TestComplete_Error
        AU4x5504_hasNoOutline_Error
        AU4x5504_isOutlineCorrect_Error = &H214316
    End Enum
#End Region

#End Region

#End Region

#Region "Méthodes"

#Region "public et protected"

    ''' <summary>
    ''' Validates the application first, then runs the shared setup and saves the user's settings. A
    ''' non-Ok validation result is returned as is, before any setup runs or any settings are saved.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim objApplicationGuess As Client.Plugin.Base.AssignedUnit.ReadyState
            objApplicationGuess = My.Component.PreInit.IsValidApplication(Resources)
            If (objApplicationGuess.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objApplicationGuess
            End If

            ' Premier commonTasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Sauvegarde des réglages utilisateurs & modification des parametres
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            ' The exception already carries its own ErrorNumber, so a bare Throw passes it on with
            ' its original stack instead of wrapping it again.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other failure is wrapped with the original as the inner exception and tagged
            ' PreInit_Error, so callers only ever receive the one exception type.
            Dim oExceptionToThrow As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
            (String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            oExceptionToThrow.ErrorNumber = enuExceptionNumber.AU4x5504_PreInit_Error
            Trace.TraceError("Error : " & oExceptionToThrow.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExceptionToThrow

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above completed, so the base class decides the final state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens it in Excel, brings it to the front
    ''' and runs the final shared tasks. Failures are handled the same way as in PreInit, tagged
    ''' Init_Error.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can release the reference on every
        ' path.
        Dim wb As OFF.Excel.Workbook = Nothing
        Try
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The source folder comes from the raw pioPaths field. The destination is the folder
            ' that PreTest and TestComplete later search for the working file, so changing it here
            ' desynchronises those phases.
            oFolderInfos.SourceFolder = pioPaths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' Copy des fichiers sources vers les dossier de travail
            Dim ofileinfos As New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source/destination name pair is queued, so exactly one file is copied. Its
            ' destination name is the same File_DestinationName_1 that PreTest looks up.
            oFolderInfos.FileInfosList.Add(ofileinfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Open wb de l'utilisateur
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The opened workbook is activated so that the later phases, which work on
            ' ActiveWorkbook and ActiveWindow, act on the copy that was just opened.
            CType(wb, OFF.Excel._Workbook).Activate()
            If Not wb Is Nothing Then
                ' Maximizes the application's active window, which the Activate call above made
                ' the opened workbook's window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = OFF.Excel.XlWindowState.xlMaximized
            End If

            ' Derniers CommonTasks
            My.Component.Init.FinalTasks(Resources, pioPaths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(pioPaths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim oExceptionToThrow As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExceptionToThrow.ErrorNumber = enuExceptionNumber.AU4x5504_Init_Error
            Trace.TraceError("Error : " & oExceptionToThrow.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExceptionToThrow
        Finally
            ' Only drops this method's reference to the COM object; the workbook itself stays open
            ' in Excel for the next phases.
            wb = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Places the active cell on the active workbook and saves it, so the saved file starts from a
    ''' known selection. The inner Try turns failures into InitComplete_Error, and the outer Finally
    ''' releases the workbook reference whatever happens.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim workbook As OFF.Excel.Workbook = Nothing
        Try

            Try

                workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
                ' A one-row, two-column array: column 0 holds the value 1 and column 1 holds the
                ' address "A1". It is the parameter table passed to ActiveCell.
                Dim tabParam(0, 1) As Object
                tabParam(0, 0) = 1
                tabParam(0, 1) = "A1"
                My.Component.InitComplete.ActiveCell(Resources, workbook, tabParam)
                ' Saves through ActiveWorkbook again rather than through the local reference, so
                ' whichever workbook is active at this moment is the one that gets saved.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw

            Catch ex As Exception

                Dim oExceptionToThrow As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                oExceptionToThrow.ErrorNumber = enuExceptionNumber.AU4x5504_InitComplete_Error
                Trace.TraceError("Error : " & oExceptionToThrow.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw oExceptionToThrow

            End Try

        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first state that is not Ok, so
    ''' later checks never run on a failed precondition. The order matters: the edit-mode check
    ''' follows activation, and the workbook must be located before the checks that take
    ''' objWorkbook.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As OFF.Excel.Workbook = Nothing

        Try


            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Activation du classeur source
            My.Component.ApplicationManager.Activate()

            ' Vérifie si est en mode édition
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Récupère le classeur
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Teste si le classeur est masqué
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Teste si le Classeur est actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Checks the number of sheets in the located workbook, after the hidden and active
            ' checks.
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Test le nom des feuilles
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim oExceptionToThrow As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oExceptionToThrow.ErrorNumber = enuExceptionNumber.AU4x5504_PreTest_Error
            Trace.TraceError("Error : " & oExceptionToThrow.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExceptionToThrow

        Finally
            ' Clears the local reference only; the workbook stays open for Test.
            objWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the first sheet of the active workbook, and the verdict travels only in result. Every
    ''' graded case returns Ok, so a score of 0 still means the test itself ran.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As OFF.Excel.Workbook = Nothing
        Dim oSheet As OFF.Excel.Worksheet = Nothing
        ' result is ByRef and is replaced with a fresh Result before anything else, so a caller
        ' never sees values from an earlier call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' These two lines run before the Try and before DebutTrace, so an error here, such as
        ' there being no active workbook, reaches the caller as the raw exception without the
        ' Test_Error tag.
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        oSheet = CType(objWorkbook.Sheets(1), OFF.Excel.Worksheet)


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The no-outline case is checked first and gets its own message, A. isOutlineCorrect
            ' is therefore reached only when some row 3–22 or column A–T has been grouped. For
            ' example, a sheet that groups only columns passes this check and then fails in
            ' isOutlineCorrect at row 4.
            If hasNoOutline(oSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Returning from inside the Try skips the final "Ok" trace, but the Finally block
                ' still releases the references.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            If Not isOutlineCorrect(oSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when both checks pass; there is no partial score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim oExceptionToThrow As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oExceptionToThrow.ErrorNumber = enuExceptionNumber.AU4x5504_Test_Error
            Trace.TraceError("Error : " & oExceptionToThrow.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExceptionToThrow

        Finally
            objWorkbook = Nothing
            oSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tidies up after grading: shared tasks, edit-mode check, closing the working file and
    ''' unrelated files, restoring the user settings saved by PreInit, then closing the remaining
    ''' files in the exercise folders. Each state-returning step stops the sequence on a non-Ok
    ''' result.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' With None, the files in the exercise folders are closed first. If
                ' that close is not Ready, its state is returned in place of the original one.
                If (oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    ' The folders passed here are the working folder and the template folder, the
                    ' same ones used by the final close step further down.
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Teste si est en mode édition
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Its return value is not checked, so the sequence continues to CloseOtherFiles
            ' whatever this call does.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Ferme tous les fichiers non relatifs au point
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restauration des préférences utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, pioPaths.SourceFilePath, pioUserParameters)

            ' Ferme les Excel indésirable. (Ayant comme nom de fichier "Book")
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim oExceptionToThrow As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oExceptionToThrow.ErrorNumber = enuExceptionNumber.AU4x5504_TestComplete_Error
            Trace.TraceError("Error : " & oExceptionToThrow.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExceptionToThrow

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after the settings were restored and every close step reported Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Private"
    ''' <summary>
    ''' Returns True only when rows 3 to 22 and columns 1 to 20 (A to T) are all at outline level 1,
    ''' the level of ungrouped cells. It stops at the first row or column with any other level.
    ''' OutlineLevel is converted to a string and compared with "1".
    ''' </summary>
    Private Function hasNoOutline(ByVal oSheet As OFF.Excel.Worksheet) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasNoOutline")

        Dim sRowLevel As String = ""
        Dim sColumnLevel As String = ""
        Try
            ' Each pass checks one row and one column: at j = 3 it checks row 3 and column 1 (A),
            ' and at j = 22 it checks row 22 and column 20 (T). Row checks therefore interleave
            ' with column checks instead of all rows being checked first.
            For j As Integer = 3 To 22
                sRowLevel = CType(CType(oSheet.Rows(j, System.Type.Missing), OFF.Excel.Range).OutlineLevel, String)

                If Not (sRowLevel = "1") Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "hasNoOutline", "False")
                    Return False
                End If
                sColumnLevel = CType(CType(oSheet.Columns(j - 2, System.Type.Missing), OFF.Excel.Range).OutlineLevel, String)
                If Not (sColumnLevel = "1") Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "hasNoOutline", "False")
                    Return False
                End If

            Next

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "hasNoOutline")
            Throw

        Catch ex As Exception

            Dim oExceptionToThrow As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la vérification de la fonction hasNoOutline du point : " & Me.GetType.ToString, ex)
            oExceptionToThrow.ErrorNumber = enuExceptionNumber.AU4x5504_hasNoOutline_Error
            Trace.TraceError("Error : " & oExceptionToThrow.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "hasNoOutline")
            Throw oExceptionToThrow

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "hasNoOutline", "True")
        Return True
    End Function

    ''' <summary>
    ''' Checks only rows 3 to 22 against a fixed level table; columns are not examined here. The
    ''' first row whose level differs makes it return False.
    ''' </summary>
    Private Function isOutlineCorrect(ByVal osheet As OFF.Excel.Worksheet) As Boolean
        Dim outlinelevel As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "isOutlineCorrect")
        Try
            ' The level checks run only when the sheet puts summary rows below their detail;
            ' any other summary position is a wrong outline.
            ' Changing the ranges or the level table here changes the expected answer.
            If osheet.Outline.SummaryRow = OFF.Excel.XlSummaryRow.xlSummaryBelow Then
                ' Expected levels: rows 3 and 22 at level 1; rows 9, 15 and 21 at level 2; every
                ' other row at level 3, which means rows 4–8, 10–14 and 16–20. For example, row 10
                ' falls to the final branch and must be at level 3, while row 15 must be at level
                ' 2. The result is three blocks of five detail rows, each followed by its level-2
                ' summary row.
                For j As Integer = 3 To 22
                    outlinelevel = CType(CType(osheet.Rows(j, System.Type.Missing), OFF.Excel.Range).OutlineLevel, String)
                    ' Rows 3 and 22 are the outer bounds and must be at level 1, so a group that
                    ' spans the whole range 3 to 22 fails here.
                    If (j = 3 Or j = 22) Then
                        If Not (outlinelevel = "1") Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineCorrect", "False")
                            Return False
                        End If
                    ElseIf (j = 9 Or j = 15 Or j = 21) Then
                        If Not (outlinelevel = "2") Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineCorrect", "False")
                            Return False
                        End If
                    Else
                        If Not (outlinelevel = "3") Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineCorrect", "False")
                            Return False
                        End If
                    End If
                Next
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineCorrect", "False")
                Return False
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineCorrect")
            Throw

        Catch ex As Exception

            Dim oExceptionToThrow As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la vérification de la fonction isOutlineCorrect du point : " & Me.GetType.ToString, ex)
            oExceptionToThrow.ErrorNumber = enuExceptionNumber.AU4x5504_isOutlineCorrect_Error
            Trace.TraceError("Error : " & oExceptionToThrow.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineCorrect")
            Throw oExceptionToThrow

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineCorrect", "True")
        Return True
    End Function

#End Region

#End Region

End Class
