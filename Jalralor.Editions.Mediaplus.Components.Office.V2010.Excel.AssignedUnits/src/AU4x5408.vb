' Runs one Excel exercise through the host's phases. PreInit checks the application and saves the
' user's settings. Init copies the exercise workbook into the working folder and opens it, and
' InitComplete records four cells on the first sheet, adds a comment and saves. PreTest runs a
' chain of checks that stops at the first state that is not Ok, Test scores the first chart's
' primary value axis, and TestComplete closes files and restores the saved settings. The saved
' user parameters and the four initial cell strings are the state shared across phases, so PreInit
' must come before TestComplete and InitComplete before PreTest.
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Friend Class AU4x5408
    Inherits AssignedUnitModel

#Region "Structures - Enumeration"

    ''' <summary>
    ''' One error number for each phase and one for LabelOK. Each method's general Catch sets its
    ''' own number on the exception it builds, so a logged failure shows which step raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5408_PreInit_Error = 2179807
        AU4x5408_Init_Error = 2179808
        AU4x5408_InitComplete_Error = 2179809
        AU4x5408_PreTest_Error = 2179810
        AU4x5408_Test_Error = 2179811
        AU4x5408_TestComplete_Error = 2179812
        AU4x5408_LabelOK_Error = 2179813
    End Enum

#End Region

#Region "Propriétés publiques"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Propriétés protegées"

    ''' <summary>
    ''' Shadows the base Paths with a property stored in pioPaths. It is also indexed with Resources
    ''' to get the working destination folder, and it supplies SourceFilePath, PersonalFolder and
    ''' TemplateFolder to the phases below.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Variables privées"

    ''' <summary>
    ''' Set by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returned early or was never called.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' These four fields hold the text of H8, I8, J8 and K8 on the first sheet as read in
    ''' InitComplete. PreTest passes them back, paired with their cell names, to ModifCells.
    ''' </summary>
    Private sInitH8 As String
    Private sInitI8 As String
    Private sInitJ8 As String
    Private sInitK8 As String

#End Region

#Region "Accès Base"

    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' When the application check is not Ok, that state is returned before any settings are
            ' saved, so the caller sees the reason and nothing needs restoring.
            Dim PreInitReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If PreInitReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return PreInitReadyState
            End If

            'Sauvegarde les parametres utilisateurs
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Saving is tied to the source path. The same path and the returned object are given
            ' to RestoreParamUser in TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch appException As Common.Exceptions.WindowsApplicationException
            ' Errors already of the application type keep their own number and message. Only the
            ' trace is closed before they are rethrown unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw

        Catch ex As Exception
            ' Any other error is wrapped with this class's type name and the PreInit number,
            ' logged through Trace, and then thrown.
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x5408_PreInit_Error

            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit gives the final ready state, but only after every local step has
        ' succeeded.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        Dim fileInfo As Plugin.Base.Component.FileInfos
        Dim FolderInfos As Plugin.Base.Component.FolderInfos
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' --- Copie des fichiers 
            FolderInfos = New Plugin.Base.Component.FolderInfos

            ' A single file is copied from the source folder into the folder returned by
            ' Paths(Resources). Its source and destination names come from separate resource keys,
            ' so the copy may carry a different name.
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths(Resources)

            fileInfo = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(fileInfo)

            ' The copy must finish before the open below, which reads the destination folder
            ' joined with the destination name. PreTest rebuilds this same full path for
            ' GetWorkBook.
            Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            ' --- Ouverture des fichiers 
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWb.Activate()

            ' After Activate, the active window is the newly opened workbook, so this maximizes
            ' the exercise window.
            If oWb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path and the full path of the exercise folder under
            ' the user's personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch appException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x5408_Init_Error

            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw appEx
        Finally
            ' Only the local references are dropped, on success and on failure alike. The workbook
            ' itself stays open in Excel for the user to work in.
            oWb = Nothing
            fileInfo = Nothing
            FolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Works on whichever workbook is active, so it relies on Init having opened and
            ' activated the copied exercise.
            oWb = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each of the four reads below calls ToString on the cell's Value. An empty cell,
            ' whose Value is Nothing, therefore ends in the general Catch with the InitComplete
            ' error number.
            Dim oCells As Object(,)

            'From pretest
            sInitH8 = CType(oWb.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("H8", System.Type.Missing).Value.ToString
            sInitI8 = CType(oWb.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("I8", System.Type.Missing).Value.ToString
            sInitJ8 = CType(oWb.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("J8", System.Type.Missing).Value.ToString
            sInitK8 = CType(oWb.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("K8", System.Type.Missing).Value.ToString

            ' Helper arguments use a one-row, two-column array: column 0 is the sheet index and
            ' column 1 is the cell address. Here it names K9 on sheet 1, the cell that PreTest
            ' later checks with IsCommentOK.
            oCells = New Object(0, 1) {}
            oCells(0, 0) = 1
            oCells(0, 1) = "K9"

            My.Component.InitComplete.CreateComment(Resources, oWb, oCells)

            ' A fresh array of the same shape names G2 on sheet 1 as the cell to make active.
            oCells = New Object(0, 1) {}
            oCells(0, 0) = 1
            oCells(0, 1) = "G2"

            My.Component.InitComplete.ActiveCell(Resources, oWb, oCells)

            ' Saving writes the new comment and the active-cell choice into the file the user
            ' starts from.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch appException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x5408_InitComplete_Error

            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw appEx
        Finally
            oWb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oCellsID As Object() = Nothing
        Dim oCellsValue As Object() = Nothing

        Try
            ' Every check below returns a ready state, and the first one that is not Ok is
            ' returned at once. Later checks therefore assume the earlier ones passed; for
            ' example, the sheet and chart checks use the oWb that GetWorkBook filled.
            Dim PreTestReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            'Init.Application
            My.Component.ApplicationManager.Activate()

            'Check if Exercise file open in edit mode
            PreTestReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            ' GetWorkBook fills oWb by reference from the same full path that Init opened.
            PreTestReadyState = My.Component.PreTest.GetWorkBook(Resources, oWb, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            ' Looks the workbook up by its destination file name rather than through oWb.
            PreTestReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            PreTestReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWb)

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            PreTestReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWb)

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            PreTestReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWb)

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            ' Checks the same sheet and cell, sheet 1 and K9, where InitComplete created the
            ' comment.
            PreTestReadyState = My.Component.PreTest.IsCommentOK(Resources, oWb, 1, "K9")

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            'vérifie existance graphe
            PreTestReadyState = My.Component.PreTest.IsChartOK(Resources, oWb, 1)

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            ' Receives sheet 1, the same sheet given to IsChartOK.
            PreTestReadyState = My.Component.PreTest.SeriesNb4OK(Resources, oWb, 1)

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

            ' The two arrays are parallel: position 0 pairs H8 with sInitH8, and so on through K8.
            ' Reordering one without the other would pair a cell with the wrong saved value.
            oCellsID = New Object() {"H8", "I8", "J8", "K8"}
            oCellsValue = New Object() {sInitH8, sInitI8, sInitJ8, sInitK8}

            ' Unlike the other checks, this one is given the first sheet object itself rather than
            ' a sheet number.
            PreTestReadyState = My.Component.PreTest.ModifCells(Resources, oWb.Sheets(1), oCellsID, oCellsValue)

            If PreTestReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestReadyState
            End If

        Catch appException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x5408_PreTest_Error

            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw appEx
        Finally
            oWb = Nothing
            oCellsID = Nothing
            oCellsValue = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oCharts As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
        Dim oChart As Microsoft.Office.Interop.Excel.Chart = Nothing
        Dim oAxis As Microsoft.Office.Interop.Excel.Axis = Nothing

        ' A new Result is put in the ByRef argument before any Excel access, so the caller always
        ' holds a fresh object, even when an error is thrown later.
        result = New Plugin.Interfaces.AssignedUnit.Result

        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            oWs = oWb.Sheets(1)
            oCharts = oWs.ChartObjects()
            ' Only the first chart object on the first sheet is graded.
            oChart = CType(oCharts.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart

            ' Grading uses only the primary value axis. Missing or misplaced tick labels give
            ' Html_Response_C. Otherwise, a major unit other than 100 gives Html_Response_A if
            ' Excel still sets the unit automatically, or Html_Response_B if it is fixed. Labels
            ' plus a major unit of exactly 100 score 100.
            oAxis = oChart.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary)

            'Vérifie si le label est présent
            If LabelOK(oAxis) = False Then
                ' Each failing branch scores 0 but still returns Ok. The ready state only reports
                ' that grading ran, while the score and the message carry the result.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie si l'unité principale est bien fixée à 100 par l'utilisateur
            If oAxis.MajorUnit <> 100 Then
                ' The wrong unit is split by MajorUnitIsAuto. A user who never changed the unit
                ' gets a different message from one who set a value other than 100.
                If oAxis.MajorUnitIsAuto = True Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    ' The #1 placeholder receives the axis's current unit. For example, a fixed
                    ' unit of 50 puts "50" into the message.
                    result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", oAxis.MajorUnit.ToString)

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only when the labels check passed and MajorUnit equals 100, whether or not
            ' that unit is automatic.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x5408_Test_Error

            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw appEx
        Finally
            ' Drops the local references to the Excel objects on every exit path, including the
            ' early Returns inside the Try.
            oWb = Nothing
            oWs = Nothing
            oCharts = Nothing
            oChart = Nothing
            oAxis = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' If CommonTasks is not Ok and its state is None, files in the working and template
            ' folders are closed first. A failure there is returned instead of None. Any other
            ' non-Ok state is returned without closing anything.
            Dim TestCompleteReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If TestCompleteReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If TestCompleteReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseFilesReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If CloseFilesReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return CloseFilesReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return TestCompleteReadyState
            End If

            'Check if Exercise file open in edit mode
            TestCompleteReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If TestCompleteReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return TestCompleteReadyState
            End If

            ' The working file on sheet index 1 is closed before the other files. The user
            ' parameters are restored only after CloseOtherFiles succeeds.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            TestCompleteReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If TestCompleteReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return TestCompleteReadyState
            End If

            ' Restores settings from the object SaveParamUser returned in PreInit, using the same
            ' source path.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' A final sweep closes any file still open in the working and template folders before
            ' the base TestComplete runs.
            TestCompleteReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If TestCompleteReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return TestCompleteReadyState
            End If

        Catch appException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x5408_TestComplete_Error

            Trace.TraceError("Error : " & appEx.ToString)

            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Accès Fonctions"

    ''' <summary>
    ''' Returns False when the axis tick labels cannot be read, or when they are not next to the
    ''' axis. Returns True otherwise. Other errors are wrapped with the LabelOK number.
    ''' </summary>
    Private Function LabelOK(ByVal oAxis As Microsoft.Office.Interop.Excel.Axis) As Boolean

        Dim oLabels As Microsoft.Office.Interop.Excel.TickLabels = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "LabelOK")

        Try
            Try

                ' The inner Catch turns any error while reading TickLabels into False instead of
                ' an exception, so a labels object that cannot be reached counts as absent.
                oLabels = oAxis.TickLabels

            Catch ex As Exception

                'Objet introuvable
                TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "False")
                Return False

            End Try

            ' Every position other than next to the axis counts as labels not present, whether it
            ' is none, high or low.
            If oAxis.TickLabelPosition <> Microsoft.Office.Interop.Excel.XlTickLabelPosition.xlTickLabelPositionNextToAxis Then
                TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "False")
                Return False
            End If

        Catch appException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK") : Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x5408_LabelOK_Error

            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK") : Throw appEx
        Finally
            ' Drops the TickLabels reference on each path out of the method, including the early
            ' False returns.
            oLabels = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "True")
        Return True

    End Function

#End Region


End Class
