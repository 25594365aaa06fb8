' Grades one Access database exercise by running the host's lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, in that order. PreInit checks the application and
' saves the user's parameters. Init copies the exercise database into the personal folder and
' opens the copy. InitComplete opens the exercise form and records the name and size of each field
' of the starting table. Test grades the copy against that record, and TestComplete closes the
' copy and restores the saved parameters. Running the phases out of order leaves the shared fields
' empty.
Option Explicit On
Option Strict On

#Region "Import"

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports DAO = Microsoft.Office.Interop.Access.Dao

#End Region

Friend Class AU1x5103
    Inherits AssignedUnitModel

#Region "Private Enum"

    ''' <summary>
    ''' Error numbers, one per lifecycle phase, set on the WindowsApplicationException that a phase
    ''' throws when it wraps an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x5103_PreInit_Error = 2246954
        AU1x5103_Init_Error = 2246955
        AU1x5103_InitComplete_Error = 2246956
        AU1x5103_PreTest_Error = 2246957
        AU1x5103_Test_Error = 2246958
        AU1x5103_TestComplete_Error = 2246959

    End Enum

#End Region

#Region "Guid"
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get

    End Property
#End Region

#Region "Variables"

    ''' <summary>
    ''' Written by PreInit through SaveParamUser and handed back in TestComplete to
    ''' RestoreParamUser. It stays Nothing if PreInit returned early because the application was not
    ''' valid.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Name and Size pairs, one per field of the starting table, taken in InitComplete before the
    ''' user edits anything. Test compares the final table against this list. If InitComplete never
    ''' ran, the list is Nothing, Equals103 returns False and the user gets Html_Response_C.
    ''' </summary>
    Private tInitFieldTable As List(Of Object())

#End Region

#Region "Properties"

    ''' <summary>
    ''' Shadows the base Paths so that SourceFilePath and FullPersonalPath(Resources) of the Access
    ''' component are reachable. The getter casts the shared pioPaths, so it throws
    ''' InvalidCastException if pioPaths holds any other Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"
    ''' <summary>
    ''' Stops at the first non-Ok state from IsValidApplication. Otherwise it runs the common tasks,
    ''' saves the user's parameters for TestComplete and finishes with FinalTasks. On success the
    ''' caller gets the base class's state, not tReadyState.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        '****************************************************************************
        ' Traces Debug / Fin
        '****************************************************************************
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Dim tReadyState As AssignedUnit.ReadyState

        Try
            '****************************************************************************
            ' Tests avant initialisation de la classe
            '****************************************************************************
            tReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Returning here skips SaveParamUser, so pioUserParameters is not set for this run.
            If tReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return tReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '****************************************************************************
            ' Actions à réaliser AVANT initialisation de la classe
            '****************************************************************************
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch tWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch tException As Exception
            Dim tWindowsApplicationException2 As WindowsApplicationException

            '****************************************************************************
            ' Gestion des exceptions
            '****************************************************************************
            tWindowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), tException)
            tWindowsApplicationException2.ErrorNumber = AU1x5103.enuExceptionNumber.AU1x5103_PreInit_Error

            Trace.TraceError("Error : " & tWindowsApplicationException2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw tWindowsApplicationException2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the source database file into the personal folder under its destination name. Init
    ''' then opens that copy, so every later phase works on the copy and never on the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        '****************************************************************************
        ' Traces Debug / Fin
        '****************************************************************************
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim tFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim tFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            '****************************************************************************
            ' Copie du fichier de B.D.D.
            '****************************************************************************
            tFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            tFolderInfos.SourceFolder = Paths.SourceFilePath
            tFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The list holds this single file, so FileCopy copies only this pair of names.
            tFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            tFolderInfos.FileInfosList.Add(tFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(tFolderInfos)

            ' The path is rebuilt from the same folder and destination name passed to FileCopy.
            ' PreTest and TestComplete rebuild it the same way, so the three paths must stay in
            ' step. The False argument asks Access not to open the database exclusively.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(tFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            ' Runs only after the database opened. If OpenCurrentDatabase fails, the failure is
            ' wrapped with the Init number instead.
            My.Component.Init.FinalTasks(Resources)
        Catch tWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch tException As Exception
            Dim tWindowsApplicationException2 As WindowsApplicationException

            '****************************************************************************
            ' Gestion des exceptions
            '****************************************************************************
            tWindowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), tException)
            tWindowsApplicationException2.ErrorNumber = AU1x5103.enuExceptionNumber.AU1x5103_Init_Error

            Trace.TraceError("Error : " & tWindowsApplicationException2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw tWindowsApplicationException2

        Finally
            ' Runs on both success and failure, dropping the references before the method returns
            ' or rethrows.
            tFileInfos = Nothing
            tFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Brings the exercise form forward, then snapshots the structure of the starting table into
    ''' tInitFieldTable. The snapshot must happen before the user can change that table, because
    ''' Test reads it later.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        '****************************************************************************
        ' Traces Debug / Fin
        '****************************************************************************
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Dim tDb As DAO.Database

        Try
            ' The form is selected in the database window, then opened in normal view. Its data
            ' mode comes from the form's own property settings.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acNormal, System.Reflection.Missing.Value, System.Reflection.Missing.Value, Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal, System.Reflection.Missing.Value)

            tDb = My.Component.ApplicationManager.Application.CurrentDb

            tInitFieldTable = New List(Of Object())

            ' Each pass looks the table up again by name. Fields are stored in index order as
            ' {Name, Size}, the same shape Test builds. For example, fields A of size 4 and B of
            ' size 50 give [{"A", 4}, {"B", 50}].
            For i As Integer = 0 To tDb.TableDefs.Item(Resources.GetStringValue("Var_NameInitTable")).Fields.Count - 1
                tInitFieldTable.Add(New Object() {tDb.TableDefs.Item(Resources.GetStringValue("Var_NameInitTable")).Fields.Item(i).Name, tDb.TableDefs.Item(Resources.GetStringValue("Var_NameInitTable")).Fields.Item(i).Size})
            Next

        Catch tWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch tException As Exception
            Dim tWindowsApplicationException2 As WindowsApplicationException

            '****************************************************************************
            ' Gestion des exceptions
            '****************************************************************************
            tWindowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), tException)
            tWindowsApplicationException2.ErrorNumber = AU1x5103.enuExceptionNumber.AU1x5103_InitComplete_Error

            Trace.TraceError("Error : " & tWindowsApplicationException2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw tWindowsApplicationException2
        Finally
            tDb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state unchanged. A later check
    ''' never runs once an earlier one has failed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        '****************************************************************************
        ' Traces Debug / Fin
        '****************************************************************************
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim tReadyState As AssignedUnit.ReadyState

        Try
            '****************************************************************************
            ' Actions à réaliser AVANT de lancer la méthode de Test de la classe
            '****************************************************************************
            tReadyState = My.Component.PreTest.CommonTasks(Resources)

            If tReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tReadyState
            End If

            ' Access is activated after the common tasks and before the checks that read its
            ' state.
            My.Component.ApplicationManager.Activate()

            ' Checks that the open database is the copy that Init created. The path is built the
            ' same way as in Init.
            tReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If tReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tReadyState
            End If

            tReadyState = My.Component.PreTest.IsInEditMode(Resources, False)

            If tReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tReadyState
            End If

            ' Both tables that Test reads are passed to IsValidMode as table objects, the starting
            ' table first and the final table second.
            tReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_NameInitTable"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)

            If tReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tReadyState
            End If

            tReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_NameEndTable"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)

            If tReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tReadyState
            End If

        Catch tWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch tException As Exception
            Dim tWindowsApplicationException2 As WindowsApplicationException

            '****************************************************************************
            ' Gestion des exceptions
            '****************************************************************************
            tWindowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), tException)
            tWindowsApplicationException2.ErrorNumber = AU1x5103.enuExceptionNumber.AU1x5103_PreTest_Error

            Trace.TraceError("Error : " & tWindowsApplicationException2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw tWindowsApplicationException2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades the work by its outcome in result. The returned state is Ok on every graded path,
    ''' including each failing verdict, so callers must read result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim tDb As DAO.Database = Nothing
        Dim tTable As DAO.TableDef = Nothing
        Dim tList As List(Of Object())

        ' result is always replaced, so nothing the caller passed in survives. On verdicts B, C
        ' and D the Score keeps whatever a new Result holds.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            tDb = My.Component.ApplicationManager.Application.CurrentDb

            ' Table names are compared without regard to case. If the starting table still exists,
            ' the user gets verdict A at once with a score of 0, whether or not the final table
            ' was already seen.
            For i As Integer = 0 To tDb.TableDefs.Count - 1
                If tDb.TableDefs.Item(i).Name.ToLower() = Resources.GetStringValue("Var_NameInitTable").ToLower() Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                If tDb.TableDefs.Item(i).Name.ToLower() = Resources.GetStringValue("Var_NameEndTable").ToLower() Then
                    ' The loop does not stop here, so a starting table listed later can still end
                    ' the test with verdict A.
                    tTable = tDb.TableDefs.Item(i)
                End If
            Next

            ' Verdict B: no table matches the final table's name.
            If tTable Is Nothing Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            tList = New List(Of Object())

            ' Builds the final table's {Name, Size} list in the same shape and order as
            ' tInitFieldTable, because Equals103 pairs the two lists row by row.
            For i As Integer = 0 To tTable.Fields.Count - 1
                tList.Add(New Object() {tTable.Fields.Item(i).Name, tTable.Fields.Item(i).Size})
            Next

            If Not Equals103(tInitFieldTable, tList) Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The structure matched. Verdict D is given when the final table still holds records.
            If tTable.RecordCount <> 0 Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the starting table is gone and the final table has the snapshot's
            ' structure with no records.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch tWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch tException As Exception
            Dim tWindowsApplicationException2 As WindowsApplicationException

            '****************************************************************************
            ' Gestion des exceptions
            '****************************************************************************
            tWindowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), tException)
            tWindowsApplicationException2.ErrorNumber = AU1x5103.enuExceptionNumber.AU1x5103_Test_Error

            Trace.TraceError("Error : " & tWindowsApplicationException2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw tWindowsApplicationException2
        Finally
            ' The Finally block also runs on each early Return above, so the references are
            ' dropped on every path.
            tDb = Nothing
            tTable = Nothing
            tList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Closes the working copy and then gives back the parameters saved by PreInit. The copy is
    ''' closed before finalTasks, which receives the same file name.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        '****************************************************************************
        ' Traces Debug / Fin
        '****************************************************************************
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Dim tReadyState As AssignedUnit.ReadyState

        Try
            '****************************************************************************
            ' Actions à réaliser AVANT de lancer la méthode de TestComplete de la classe
            '****************************************************************************
            tReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If tReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return tReadyState
            End If

            ' The path matches the one opened in Init and checked in PreTest.
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch tWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch tException As Exception
            Dim tWindowsApplicationException2 As WindowsApplicationException

            '****************************************************************************
            ' Gestion des exceptions
            '****************************************************************************
            tWindowsApplicationException2 = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), tException)
            tWindowsApplicationException2.ErrorNumber = AU1x5103.enuExceptionNumber.AU1x5103_TestComplete_Error

            Trace.TraceError("Error : " & tWindowsApplicationException2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw tWindowsApplicationException2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Equals"
    ''' <summary>
    ''' Returns False if either argument is Nothing, is not a List(Of Object()), or the two lists
    ''' differ in row count. For each element j of row i in obj1, it scans row i of obj2 and counts
    ''' one hit for the first element whose ToString is equal. Rows are paired by position, so field
    ''' order matters, and a name can match a size in the other row.
    ''' </summary>
    Public Function Equals103(obj1 As Object, obj2 As Object) As Boolean
        If obj1 Is Nothing OrElse Not TypeOf obj1 Is List(Of Object()) Then
            Return False
        End If

        Dim tobj1 As List(Of Object()) = CType(obj1, List(Of Object()))

        If obj2 Is Nothing OrElse Not TypeOf obj2 Is List(Of Object()) Then
            Return False
        End If

        Dim tobj2 As List(Of Object()) = CType(obj2, List(Of Object()))

        Dim tIteratorResult As Integer = 0

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Equals103")

        If tobj1.Count <> tobj2.Count Then
            Return False
        End If

        For i As Integer = 0 To tobj1.Count - 1
            For j As Integer = 0 To tobj1(i).Length - 1
                For k As Integer = 0 To tobj2(i).Length - 1
                    ' Exit For leaves only the k loop, so each element of obj1 adds at most one
                    ' hit.
                    If tobj1(i)(j).ToString() = tobj2(i)(k).ToString() Then
                        tIteratorResult = tIteratorResult + 1
                        Exit For
                    End If
                Next
            Next
        Next

        ' Equality needs exactly 6 hits, not one hit per element. Three fully matching two-element
        ' rows give 3 × 2 = 6, which returns True. Two matching rows give 4, and four matching
        ' rows give 8, and both return False.
        If tIteratorResult <> 6 Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "Equals103", "False")
            Return False
        End If

        TraceHelp.FinTrace(Me.GetType().ToString(), "Equals103", "True")
        Return True

    End Function
#End Region

End Class
