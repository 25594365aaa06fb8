' Implements the phase overrides of AssignedUnitModel for one Excel exercise. PreInit validates
' the application and saves the user's parameters; Init copies the source workbook into the
' destination folder and opens the copy; InitComplete places comments and active cells and saves;
' PreTest runs ordered checks on that workbook. Test scores the fill colours and font of the first
' worksheet, and TestComplete closes files and restores the saved parameters. The only state
' carried between phases is pioUserParameters, written in PreInit and read in TestComplete, so
' PreInit must run before TestComplete. Every phase brackets its work with DebutTrace and
' FinTrace, rethrows WindowsApplicationException unchanged and wraps any other exception with a
' phase-specific number from enuExceptionNumber.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports MedPlugin = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Reads the inherited Resources and pioPaths members; this class assigns pioPaths only through the
''' Paths setter and never changes Resources.
''' </summary>
Class AU4x5119

    Inherits AssignedUnitModel

#Region "----------- R è g l e s   m é t i e r s   : W i r e D i a g r a m -----------"

#Region "------- V a r i a b l e s   G l o b a l e s -------"

    ''' <summary>
    ''' Holds the value returned by SaveParamUser in PreInit, which TestComplete hands to
    ''' RestoreParamUser. It stays Nothing if PreInit returned early on a non-Ok IsValidApplication
    ''' result or threw before the save.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region

#Region "---- P a t h s  -----"

    ''' <summary>
    ''' Shadows the base Paths so that code in this class sees pioPaths typed as Component.Paths;
    ''' callers holding a base-typed reference still get the base member.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The cast runs on every read, so if pioPaths holds an object that is not a
            ' Component.Paths, CType throws InvalidCastException here.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "-------  Automate State --------"

    ''' <summary>
    ''' Validates the application first and returns its ReadyState unchanged when it is not Ok.
    ''' Otherwise it runs the shared PreInit tasks for the application process, stores the user
    ''' parameters in pioUserParameters and returns MyBase.PreInit().
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim oReadyState As AssignedUnit.ReadyState

            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok result skips CommonTasks, the parameter save and MyBase.PreInit, so
            ' pioUserParameters is left unset on this path.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState

            End If

            ' Réalise les tâches communes à toutes les Unités assignées dans la
            ' phase de PréInit.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Sauvegarde les paramétres utilisateur.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Throw without an argument rethrows the same exception with its error number and
            ' stack trace intact; only the trace bracket is closed first.
            Throw

        Catch ex As Exception
            ' Any other failure reaches the caller as a WindowsApplicationException that carries
            ' this class name and keeps the original exception as its inner exception.
            Dim exp As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                     & Me.GetType.ToString(), ex)
            ' Each phase sets its own enuExceptionNumber member, so the number identifies which
            ' phase failed.
            exp.ErrorNumber = enuExceptionNumber.AU4x5119_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exp

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only after validation was Ok and the parameters were saved; the final ReadyState
        ' comes from the base class.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source folder into the destination
    ''' folder under File_DestinationName_1. It then opens that copy in the managed Excel instance,
    ''' maximises its window and runs FinalTasks against the personal exercise folder. PreTest later
    ''' looks the workbook up by the same folder and destination name, so both resource keys must
    ''' stay in step.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFolderInfos As BaseComponent.FolderInfos
        Dim oFileInfo As BaseComponent.FileInfos
        Dim oWorkBook As Workbook = Nothing

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            oFolderInfos = New BaseComponent.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The default indexed member of Paths, called with Resources, supplies the destination
            ' folder; PreTest and TestComplete call it the same way, so all three phases address
            ' the same folder.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            oFileInfo = New BaseComponent.FileInfos( _
                    Me.Resources.GetStringValue("File_SourceName_1"), _
                    Me.Resources.GetStringValue("File_DestinationName_1"))

            ' A single source/destination pair is queued, and FileCopy receives the folder pair
            ' together with this one-entry list.
            oFolderInfos.FileInfosList.Add(oFileInfo)

            BaseComponent.FileSystem.FileCopy(oFolderInfos)

            ' The path is rebuilt from the destination folder and the destination name, so Excel
            ' opens the copy and not the source file; GetFullPath normalises any relative
            ' segments.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                        Path.GetFullPath(Path.Combine( _
                        oFolderInfos.DestinationFolder, _
                        Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' Activation makes this workbook the ActiveWorkbook that InitComplete and Test later
            ' read without looking it up by name.
            oWorkBook.Activate()

            ' Redimensionne la fenêtre.
            If Not (oWorkBook Is Nothing) Then

                ' After Activate, ActiveWindow is the window of the workbook just opened, so this
                ' maximises that window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = _
                    Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            End If

            ' Réalise les tâches communes à toutes les Unités assignées dans la
            ' phase d'Init.
            My.Component.Init.FinalTasks( _
                          Me.Resources, _
                          Me.Paths.SourceFilePath, _
                          Path.GetFullPath( _
                             Path.Combine(Me.Paths.PersonalFolder, _
                                          Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                     & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU4x5119_Init_Error
            Trace.TraceError("Error : " & exp.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exp


        Finally

            ' Only the local references are cleared; the workbook itself stays open in Excel for
            ' the following phases.
            oWorkBook = Nothing
            oFileInfo = Nothing
            oFolderInfos = Nothing

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Works on the active workbook left by Init. It passes two tables of integer/address rows to
    ''' CreateComment and ActiveCell, then saves the workbook so that these changes are in the file
    ''' on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oWorkBook As Workbook = Nothing

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each row pairs an integer with a cell address: 1 and 2, both with D11. PreTest
            ' checks the same two pairs with IsCommentOK, so a change here needs the matching
            ' change there.
            Dim oArrayCom(,) As Object = {{1, "D11"}, {2, "D11"}}
            My.Component.InitComplete.CreateComment(Me.Resources, oWorkBook, oArrayCom)

            ' Same row shape: 2 with A1, then 1 with F4. The row for 1 comes last, and PreTest
            ' later requires the first sheet of the workbook to be active.
            Dim oArrayDio(,) As Object = {{2, "A1"}, {1, "F4"}}
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkBook, oArrayDio)

            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                     & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU4x5119_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exp

        Finally

            oWorkBook = Nothing

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "---------  P H A S E   D E   P R E - T E S T  -----------"

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first non-Ok ReadyState. Later checks may
    ''' therefore assume that earlier ones passed; for example, the sheet-count check runs before
    ''' Sheets.Item(1) is read for IsSheetActive. MyBase.PreTest() is returned only when every check
    ''' is Ok.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oReadyState As AssignedUnit.ReadyState
        Dim oWorkBook As Workbook = Nothing

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            ' Réalise les tâches communes à toutes les Unités assignées dans la
            ' phase de PréTest.
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' CommonTasks runs before Excel is re-activated, so a non-Ok result here returns
            ' without touching the application.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Redonne le focus à Excel.
            My.Component.ApplicationManager.Activate()

            ' Vérifie si on est en Mode Edition.
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Récupère le Classeur de Travail.
            oReadyState = My.Component.PreTest.GetWorkBook( _
                               Me.Resources, _
                               oWorkBook, _
                               Path.GetFullPath( _
                                 Path.Combine( _
                                   Me.Paths(Me.Resources), _
                                   Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' No other line in this method assigns oWorkBook, so every later check uses whatever
            ' GetWorkBook leaves in it; returning on non-Ok keeps those checks from running.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            ' Vérifie que le classeur de travail est masqué.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' IsWorkBookHide receives the destination file name from the resources rather than the
            ' workbook object.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que le Classeur de travail est Actif.
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que l'on a le bon nombre de feuilles dans le classeur.
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            ' The count check comes before the name checks and before Sheets.Item(1) is cast to
            ' Worksheet below.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que le nom des feuilles est correct.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que la feuille 1 est bien active.
            oReadyState = My.Component.PreTest.IsSheetActive( _
                                  Me.Resources, _
                                  CType(oWorkBook.Sheets.Item(1), Worksheet))

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que le commentaire est bien présent.
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "D11")
            ' The integer/address pairs checked here match the rows InitComplete passed to
            ' CreateComment.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que le commentaire est bien présent.
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 2, "D11")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que le thème M+ est bien utilisé.
            oReadyState = My.Component.PreTest.isMedianTheme(Me.Resources, oWorkBook.Theme)
            ' The theme check runs last and reads oWorkBook.Theme only after the sheet and comment
            ' checks have passed.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException( _
                  "Une erreur est survenue durant la phase de pré-test de la classe : " _
                   & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU4x5119_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exp

        Finally

            oWorkBook = Nothing

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "---------  P H A S E   D E   T E S T  -----------"

    ''' <summary>
    ''' Scores the first worksheet of the active workbook. The outcome is carried in result.Score
    ''' and result.Message, while every path that does not throw returns a ReadyState built with 1,
    ''' whether the answer passed or failed. The first failing check decides the message:
    ''' Html_Response_A, then Html_Response_B, then Html_Response_C; only when all checks pass is
    ''' the score 100 with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As MedPlugin.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oWorkBook As Workbook = Nothing
        Dim oWorkSheet As Worksheet = Nothing
        ' Counts the cells in A1:C1 whose ColorIndex, rendered as text, equals the Var_ColorIndex
        ' resource.
        Dim iCcheck As Integer = 0

        ' result is replaced before anything is read, so a value the caller passed in never
        ' survives, even when an exception is thrown later.
        result = New MedPlugin.AssignedUnit.Result()

        ' The active workbook is taken as is; Init activates the copied workbook and PreTest
        ' checks that it is active.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' Worksheets(1) selects the first worksheet by position, not by name.
            oWorkSheet = CType(oWorkBook.Worksheets(1), Worksheet)

            ' Vérifie la couleur de remplissage
            For col = Asc(CType("A", Char)) To Asc(CType("C", Char))
                ' The loop walks the character codes from A to C, building the addresses A1, B1
                ' and C1. -4142 is the ColorIndex Excel reports for a cell with no fill, so an
                ' unfilled cell ends the test at once before the remaining cells are counted.
                If CInt(oWorkSheet.Range(Chr(col) & "1").Interior.ColorIndex) = -4142 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(1)
                ElseIf oWorkSheet.Range(Chr(col) & "1").Interior.ColorIndex.ToString = Me.Resources.GetStringValue("Var_ColorIndex") Then
                    iCcheck = iCcheck + 1
                End If
            Next col

            ' VB Or does not short-circuit, so all three cells are read; a fill on any of B2, C2
            ' or D1 gives Html_Response_B. Example: A1:C1 are all filled in the expected colour
            ' and D1 is also filled, so the score is still 0.
            If Not (CInt(oWorkSheet.Range("B2").Interior.ColorIndex) = -4142) Or _
                  Not (CInt(oWorkSheet.Range("C2").Interior.ColorIndex) = -4142) Or _
                  Not (CInt(oWorkSheet.Range("D1").Interior.ColorIndex) = -4142) Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(1)

            Else

                ' Reached only when B2, C2 and D1 are unfilled; an A1 font that differs from
                ' Var_FontA1 reuses the same Html_Response_B message.
                If oWorkSheet.Range("A1").Font.Name.ToString <> Me.Resources.GetStringValue("Var_FontA1") Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(1)

                Else

                    ' Every cell in A1:C1 is filled by this point, so a count below 3 means at
                    ' least one uses another colour. Example: A1 and B1 match Var_ColorIndex but
                    ' C1 has a different fill, so iCcheck is 2 and the message is Html_Response_C.
                    If (iCcheck) <> 3 Then

                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(1)

                    Else

                        ' Success does not return here; control passes through Finally to the
                        ' trailing FinTrace tagged Ok.
                        result.Score = 100
                        result.Message = Me.Resources.HtmlWellDone

                    End If

                End If

            End If

        Catch ex As WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase du test de la classe : " _
                    & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU4x5119_Test_Error
            Trace.TraceError("Error : " & exp.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exp

        Finally

            oWorkBook = Nothing
            oWorkSheet = Nothing

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' The same ReadyState value is returned for pass and fail, so callers must read result to
        ' learn the score.
        Return New AssignedUnit.ReadyState(1)

    End Function

#End Region

#Region "----------  P H A S E   D E   T E S T  C O M P L E T E  -----------"

    ''' <summary>
    ''' Starts with CommonTasks. If that result is not Ok, it is returned at once, except that a
    ''' None result first triggers CloseAllFilesInJalralorFolders, and a failing close is returned
    ''' instead of None. Otherwise the method checks edit mode, closes the working file, closes the
    ''' other files, restores the parameters saved in PreInit and sweeps the folders again. It
    ''' returns the first non-Ok result it meets and defers to MyBase.TestComplete when all are Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim oReadyState As AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ' Réalise les tâches communes à toutes les Unités assignées dans 
            ' la phase de TestComplete.
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only None triggers the folder sweep; any other non-Ok state is returned without
                ' closing anything.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Ferme tous les fichiers déposés dans les dossiers JALRALOR.
                    Dim oReadyStateCAF As AssignedUnit.ReadyState = _
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                                                            Me.Paths(Me.Resources), _
                                                            Me.Paths.TemplateFolder(Me.Resources), _
                                                            Me.Resources)
                    If oReadyStateCAF.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        ' A failing sweep takes precedence over the None result from CommonTasks.
                        Return oReadyStateCAF
                    End If
                End If

                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState

            End If

            ' Vérifie si on est en Mode Edition.
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' A non-Ok result here returns before any file is closed or any parameter is restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Ferme le Classeur de Solution.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Ferme tous les autres fichiers ouverts sauf ceux de la Track
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The result of CloseWorkingFile is not captured, so only CloseOtherFiles can stop the
            ' sequence at this point; returning here also skips RestoreParamUser and the final
            ' sweep.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Restaure les paramétres utilisateur.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Ferme tous les fichiers déposés dans les dossiers.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                                                       Me.Paths(Me.Resources), _
                                                       Me.Paths.TemplateFolder(Me.Resources), _
                                                       Me.Resources)
            ' This sweep runs after RestoreParamUser; on the path where CommonTasks returned None,
            ' the same sweep ran without the restore.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                 & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU4x5119_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exp

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every checked step returned Ok.
        Return MyBase.TestComplete()

    End Function


#End Region

#Region "--------------------------- M o t s   c l é s   ---------------------------"

    ''' <summary>
    ''' Each read builds a new System.Guid with the parameterless constructor; no value is stored in
    ''' this class.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#End Region

#Region "----------------------------- Gestion des Exceptions -----------------------------"

    ''' <summary>
    ''' Ensemble des exceptions pouvant êtres levées par cette classe.
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber

        ' Phase de PréInit.
        AU4x5119_PreInit_Error = 2179474

        ' Phase d'Init.
        AU4x5119_Init_Error = 2179475

        ' Phase d'InitComplete.
        AU4x5119_InitComplete_Error = 2179476

        ' Phase de PréTest.
        AU4x5119_PreTest_Error = 2179477

        ' Phase de Test.
        AU4x5119_Test_Error = 2179478

        ' Phase de TestComplete.
        AU4x5119_TestComplete_Error = 2179479

    End Enum

#End Region

End Class
