' Implements one Excel exercise as an AssignedUnitModel: it copies a workbook into a working
' folder, opens it for the user, grades the user's changes and then closes files and restores
' settings. The overrides PreInit, Init, InitComplete, PreTest, Test and TestComplete each do
' their own work first and, on success, return the base implementation's state. PreInit stores
' user parameters in pioUserParameters and TestComplete hands them back, so both must run on the
' same instance. Init opens the destination copy that PreTest later finds again by the same path,
' and Test grades whatever workbook is active. Each phase rethrows WindowsApplicationException
' unchanged and wraps any other error with a phase-specific number from enuExceptionNumber.
Imports Jalralor.Editions
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Besides Paths, the only state carried between phases is pioUserParameters; everything else is
''' read fresh from Resources and the running Excel application on each call.
''' </summary>
Friend Class AU4x5607
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set by PreInit from SaveParamUser and passed to RestoreParamUser in TestComplete; it stays
    ''' Nothing if PreInit returned or threw before that call.
    ''' </summary>
    Private pioUserParameters As UserParameters


#Region "propriétés"

    ''' <summary>
    ''' Guid de l'unité assigné
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Callers use it both for named folders (SourceFilePath, PersonalFolder,
    ''' TemplateFolder) and as Paths(Me.Resources), which goes to the default indexed member of
    ''' Component.Paths and serves as the destination folder for the working copy.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value

        End Set
    End Property

#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Prétraitement de l'unité assignée
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité assignée</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit from this phase pairs this DebutTrace with a FinTrace, including the early
        ' return and both catch branches.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' A non-Ok state from this validation ends the phase at once, before CommonTasks or
            ' SaveParamUser run, so pioUserParameters stays unset.
            Dim rsReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rsReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            ' The snapshot taken here is the one TestComplete restores; nothing else in the class
            ' reads it.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            'Renvoi de l'exception vers l'appelant
            Throw
        Catch ex As Exception
            ' Wrapping keeps the original as the inner exception and tags it with
            ' AU4x5607_PreInit_Error, so callers can tell which phase failed.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5607_PreInit_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the final state then comes from the base
        ' implementation.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de l'unité assignée
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité assignée</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim objFileInformation As FileInfos = Nothing
        Dim objFolderInformation As FolderInfos = Nothing
        Dim book As Workbook = Nothing
        Try
            ' Describes a single copy job: one FileInfos pair built from the resource keys
            ' File_SourceName_1 and File_DestinationName_1, copied from the source folder into the
            ' folder that Paths(Me.Resources) returns.
            objFolderInformation = New FolderInfos()
            objFolderInformation.SourceFolder = Paths.SourceFilePath
            objFolderInformation.DestinationFolder = Paths(Me.Resources)

            objFileInformation = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInformation.FileInfosList.Add(objFileInformation)

            ' The copy has to finish before Open below, which opens the destination copy, so the
            ' user works on the copy rather than on the source file.
            FileSystem.FileCopy(objFolderInformation)

            ' The path is built the same way PreTest rebuilds it for GetWorkBook: destination
            ' folder plus File_DestinationName_1, normalised with GetFullPath.
            book = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(IO.Path.Combine(objFolderInformation.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            book.Activate()

            If Not book Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source folder and the full path of the exercise folder,
            ' combined from PersonalFolder and JalralorExerciseFolder.
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))


        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            'Renvoi de l'exception vers l'appelant
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5607_Init_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw ex2
        Finally
            ' Only local references are dropped; the workbook itself stays open in Excel for the
            ' later phases, which reach it through the application object.
            book = Nothing
            objFileInformation = Nothing
            objFolderInformation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Initialise les conditions pour faire démarrer unité  (l'interface Html est affiché à la fin de cette méthode)
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité assignée</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim book As Workbook = Nothing

        ' The outer Try only guarantees that the book reference is cleared; errors are handled by
        ' the inner Try.
        Try
            Dim values(,) As Object = Nothing

            Try

                book = My.Component.ApplicationManager.Application.ActiveWorkbook
                ' After ReDim values(0, 1) the array has one row and two columns: element (0,0)
                ' holds 1 and (0,1) holds the address A1, and it is passed as is to ActiveCell
                ' together with the active workbook.
                ReDim values(0, 1)

                values(0, 0) = 1
                values(0, 1) = "A1"

                My.Component.InitComplete.ActiveCell(Resources, book, values)

                ' The active workbook is saved only after ActiveCell has run, so whatever that
                ' call changed is written to disk.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex1 As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                'Renvoi de l'exception vers l'appelant
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
                ex2.ErrorNumber = enuExceptionNumber.AU4x5607_InitComplete_Error
                Trace.TraceError("Error : " + ex2.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Throw ex2
            End Try


        Finally
            book = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Pretraitement du test
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité assignée</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Dim rsReadyState As AssignedUnit.ReadyState
        Dim book As Workbook = Nothing

        Try
            ' The checks form a chain of gates: the first non-Ok state is returned unchanged and
            ' the rest are skipped, so their order decides which state gets reported.
            rsReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If

            My.Component.ApplicationManager.Activate()

            rsReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If

            ' book starts as Nothing and is passed here with the full path of the destination
            ' copy; every later check and book.Sheets(1) use it after this call.
            rsReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, book, System.IO.Path.GetFullPath(IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If

            rsReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If

            rsReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, book)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If

            rsReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, book)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If

            rsReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, book)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If

            ' Both the list-object check and the filter check run on the first sheet, the same
            ' sheet that Test grades, whichever sheet is active.
            rsReadyState = My.Component.PreTest.IsListObjectsNumberOk(Me.Resources, book.Sheets(1))
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If

            rsReadyState = My.Component.PreTest.CountFilterOk(Me.Resources, book.Sheets(1), 4)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsReadyState
            End If
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            'Renvoi de l'exception vers l'appelant
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5607_PreTest_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw ex2
        Finally
            ' As in Init, only the local reference is cleared; the workbook stays open for Test.
            book = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Vérification si la réponse de l'élève est juste ou fausse
    ''' par rapport à la matrice de réponse
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité assignée</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Grades the first list object on sheet 1 of the active workbook. The checks run in a
        ' fixed order, and the first one that fails sets Score 0 with message A, B or C; Score 100
        ' with HtmlWellDone is set only when all of them pass. Pass and fail both return an Ok
        ' state, and an error while grading surfaces as an exception.
        Dim book As Workbook = Nothing
        Dim sheet As Worksheet = Nothing
        Dim objActiveSheet As Worksheet = Nothing
        Dim strActiveCellAdress As String = ""
        Dim objListObjectInListObjects As ListObject = Nothing

        ' result is always replaced before any check, so nothing from the caller's earlier Result
        ' carries over.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' These lookups run before the Try and before DebutTrace, so an exception here, such as
        ' ListObjects(1) failing on a sheet with no list object, reaches the caller unwrapped and
        ' without a trace pair.
        book = My.Component.ApplicationManager.Application.ActiveWorkbook
        sheet = book.Sheets(1)
        objActiveSheet = My.Component.ApplicationManager.Application.ActiveSheet
        ' The active cell address is captured before A1 is selected so that most failing branches
        ' can put the selection back where the user left it.
        strActiveCellAdress = My.Component.ApplicationManager.Application.ActiveCell.Address
        sheet.Range("A1").Select()
        objListObjectInListObjects = sheet.ListObjects(1)


        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try

            ' A list object with no AutoFilter gives response A; on this return the selection
            ' stays on A1.
            If objListObjectInListObjects.AutoFilter Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Response A also applies when the active sheet is in filter mode with a filter on any
            ' of columns 1 to 4. AndAlso skips the filter reads when FilterMode is False, but Or
            ' does not short-circuit, so once the reads start all four Filters entries are read.
            ' This check looks at the active sheet, which need not be sheet 1.
            If objActiveSheet.FilterMode = True AndAlso (objActiveSheet.AutoFilter.Filters(1).On Or objActiveSheet.AutoFilter.Filters(2).On _
            Or objActiveSheet.AutoFilter.Filters(3).On Or objActiveSheet.AutoFilter.Filters(4).On) Then

                sheet.Range(strActiveCellAdress).Select()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Any sort field still defined on the list object also yields response A.
            If objListObjectInListObjects.Sort.SortFields.Count <> 0 Then

                sheet.Range(strActiveCellAdress).Select()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A list object without a totals row gives response C; the selection is not restored
            ' on this return.
            If objListObjectInListObjects.ShowTotals = False Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Selecting the data body lets the next tests read its address through
            ' Application.Selection.
            objListObjectInListObjects.DataBodyRange.Select()
            ' Substring(8) yields the end row when the address has the form $A$n:$D$m with a
            ' one-digit n. For $A$2:$D$95 it gives 95, which is above 90, so response B;
            ' $A$2:$D$90 is B by exact match. Any other address except $A$2:$D$87, for example
            ' $A$2:$D$88, gives C. Or evaluates both sides, so CInt runs even after an exact
            ' match, and a tail that is not a number makes it throw into the generic catch.
            If CType(My.Component.ApplicationManager.Application.Selection, Range).Address = "$A$2:$D$90" _
            Or CInt(CType(My.Component.ApplicationManager.Application.Selection, Range).Address.Substring(8)) > 90 Then
                sheet.Range(strActiveCellAdress).Select()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf CType(My.Component.ApplicationManager.Application.Selection, Range).Address <> "$A$2:$D$87" Then
                sheet.Range(strActiveCellAdress).Select()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf sheet.Range("A87").Text.ToString.ToLower() <> Resources.GetStringValue("Var_CellA87Value").ToLower() _
            Or sheet.Range("A86").Text.ToString.ToLower() <> Resources.GetStringValue("Var_CellA86Value").ToLower() _
            Or sheet.Range("A85").Text.ToString.ToLower() <> Resources.GetStringValue("Var_CellA85Value").ToLower() _
            Or sheet.Range("A84").Text.ToString.ToLower() <> Resources.GetStringValue("Var_CellA84Value").ToLower() _
            Or sheet.Range("A83").Text.ToString.ToLower() <> Resources.GetStringValue("Var_CellA83Value").ToLower() Then

                ' Reached when the body is exactly $A$2:$D$87 but the text in any of A83 to A87
                ' differs, ignoring case, from its Var_CellA8nValue resource. All five cells are
                ' read because Or does not short-circuit.
                sheet.Range(strActiveCellAdress).Select()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' All checks passed; the selection stays on the data body range selected above and is
            ' not restored.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            'Renvoi de l'exception vers l'appelant
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5607_Test_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw ex2
        Finally
            ' Clearing these locals does not affect the workbook; it stays open for TestComplete.
            book = Nothing
            sheet = Nothing
            objActiveSheet = Nothing
            objListObjectInListObjects = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' The grade travels only in result; the returned state is Ok whether the answer passed or
        ' failed.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Vérifie si la fermeture se fait sans probléme
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité assignée</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            Dim rsReadyState As AssignedUnit.ReadyState

            rsReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Only None triggers the attempt to close every file in the exercise folders. If
            ' that attempt fails, its state is returned; otherwise the original None state is
            ' returned. Other non-Ready states return at once.
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If rsReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rsReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If rsReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return rsReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsReadyState
            End If

            ' The edit-mode check reuses the PreTest helper; a non-Ok state here returns before
            ' any file is closed.
            rsReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsReadyState
            End If

            ' Nothing here inspects a result from CloseWorkingFile, so unless it throws the phase
            ' always goes on to CloseOtherFiles.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            rsReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsReadyState
            End If

            ' User parameters saved in PreInit are restored only on this path, after the working
            ' file and the other files are closed; every early return above, including the None
            ' path, skips this call.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, Me.pioUserParameters)

            ' Files in the exercise and template folders are closed last, after the user
            ' parameters are restored.
            rsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsReadyState
            End If

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            'Renvoi de l'exception vers l'appelant
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5607_TestComplete_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region




    ''' <summary>
    ''' Only the first member is given a value, so the values start at 2179970 and rise by one per
    ''' member in phase order; inserting a member shifts every number after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        ' L'unité assignée 4x5607  renvoie le numéro d'erreur 2179970  lorsque elle n'a pas aboutie à la phase de pré-initialisation .
        AU4x5607_PreInit_Error = 2179970
        ' L'unité assignée 4x5607 renvoie le numéro d'erreur 2179971 lorsque elle n'a pas aboutie à la phase d'initialisation .
        AU4x5607_Init_Error
        ' L'unité assignée 4x5607 renvoie le numéro d'erreur 2179972 lorsque elle n'a pas aboutie à la phase d'initialisation complete.
        AU4x5607_InitComplete_Error
        ' L'unité assignée 4x5607 renvoie le numéro d'erreur 2179973 lorsque elle n'a pas aboutie à la phase de pretest .
        AU4x5607_PreTest_Error
        ' L'unité assignée 4x5607 renvoie le numéro d'erreur 2179974 lorsque elle n'a pas aboutie à la phase de test.
        AU4x5607_Test_Error
        ' L'unité assignée 4x5607 renvoie le numéro d'erreur 2179975 lorsque elle n'a pas aboutie à la phase de testcomplete .
        AU4x5607_TestComplete_Error
    End Enum
End Class
