' Runs one graded Access exercise through the host's phases. PreInit validates the application and
' saves the user's settings. Init copies the exercise database into the personal folder and opens
' that copy, and InitComplete opens the working table and records its field names and record count
' as a baseline. PreTest checks that the copy, table, view and mode are as expected and that the
' fields and record count still match the baseline; Test then searches the datasheet for the
' starting and ending texts to fill the result's message and score, and TestComplete closes the
' copy and restores the saved settings. Each phase rethrows a WindowsApplicationException
' unchanged and wraps any other error in one carrying that phase's number from the enum.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU1x5109
    Inherits AssignedUnitModel


#Region " Enums "
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a phase builds when it wraps an
    ''' unexpected exception: one per public phase, plus one for FindText.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5109_PreInit_Error = 2246992
        AU1x5109_Init_Error = 2246993
        AU1x5109_InitComplete_Error = 2246994
        AU1x5109_PreTest_Error = 2246995
        AU1x5109_Test_Error = 2246996
        AU1x5109_TestComplete_Error = 2246997
        AU1x5109_FindText_Error = 2247541
    End Enum
#End Region 'Enums
#Region " Variables "
    ''' <summary>
    ''' User settings captured in PreInit by SaveParamUser and handed back to RestoreParamUser in
    ''' TestComplete; it stays Nothing if PreInit returned early on a non-Ok state.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Field names of the working table read in InitComplete in TableDefs order; PreTest passes
    ''' this list to FieldTableOK to compare it with the table's current fields.
    ''' </summary>
    Private tInitFieldTable As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.MyListOfString
    ''' <summary>
    ''' Record count of the working table taken in InitComplete; PreTest passes it to CountRecord as
    ''' the expected count, and it stays 0 if InitComplete never ran.
    ''' </summary>
    Private iCountRecord As Integer = 0
    ''' <summary>
    ''' Set in PreTest when the Find and Replace dialog was open, so the dialog can be reopened
    ''' after being closed for the common tasks and activation.
    ''' </summary>
    Private bFindDialog As Boolean = False
    Private bBddOpen As Boolean = False
#End Region 'Variables
#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths; the DirectCast throws InvalidCastException if
    ''' pioPaths holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region 'Propriétés
#Region " Methodes Publiques "
    ''' <summary>
    ''' Returns the first non-Ok state from IsValidApplication before any setup, so no user settings
    ''' are saved in that case; otherwise it runs the common tasks, saves the user's settings for
    ''' the source file path and runs the final tasks, in that order.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)
        Catch eApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            eApp.ErrorNumber = enuExceptionNumber.AU1x5109_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the returned state comes from the base class implementation.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source exercise file into the personal folder under its destination name and
    ''' opens that copy, so the user works on the copy rather than on the file at SourceFilePath.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' Exactly one source/destination name pair is copied, with both names taken from the
            ' resources.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The open path is built from the same DestinationFolder and destination name used for
            ' the copy; PreTest and TestComplete rebuild it from FullPersonalPath and the same
            ' name.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Me.Resources)

        Catch eApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            eApp.ErrorNumber = enuExceptionNumber.AU1x5109_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eApp
        Finally
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Opens the working table in datasheet view in edit mode and snapshots its structure and size;
    ''' PreTest later compares the table against this snapshot to detect fields or rows added or
    ''' removed.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Try
            Dim iCount As Integer

            ' Passing True selects the table in the navigation pane before OpenTable opens it for
            ' editing.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            'Récup de la liste des champs de la table avant traitement
            db = My.Component.ApplicationManager.Application.CurrentDb()
            ' The loop runs from 0 to Count - 1, so a table with no fields adds nothing to the
            ' list.
            For iCount = 0 To db.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1
                Me.tInitFieldTable.Add(db.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(iCount).Name)
            Next
            ' The count is read from the TableDef in CurrentDb, not from the open datasheet.
            Me.iCountRecord = db.TableDefs(Me.Resources.GetStringValue("Var_Table")).RecordCount

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            eApp.ErrorNumber = enuExceptionNumber.AU1x5109_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eApp
        Finally
            db = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs readiness checks in a fixed order and returns the first non-Ok state, so each later
    ''' check assumes the earlier ones passed. The order is: common tasks, database open at the
    ''' personal copy's path, table exists, is open, is active, not in edit mode, valid mode,
    ''' datasheet view, same fields as the InitComplete snapshot, same record count.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDialogBox As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.DialogBox = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            oDialogBox = New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.DialogBox

            ' A Find and Replace dialog open on Access's main window is closed before the common
            ' tasks and activation, and bFindDialog remembers that it was open.
            Me.bFindDialog = oDialogBox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            If bFindDialog Then oDialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)


            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Reopens the dialog with the ReplaceDialog command before returning early, so the
                ' user's dialog comes back on the early path as well as on the normal one.
                If bFindDialog Then My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Reopened right after activation, before the remaining checks, so those checks run
            ' with the dialog open again.
            If bFindDialog Then My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")

            ' Same full path that Init opened: the personal folder combined with the destination
            ' file name.
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isTableViewOk(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Compares the table's fields with tInitFieldTable, so the comparison only has a
            ' baseline after InitComplete has run.
            oReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Me.Resources, "")
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.CountRecord(Me.Resources, Me.Resources.GetStringValue("Var_Table"), Me.iCountRecord)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            eApp.ErrorNumber = enuExceptionNumber.AU1x5109_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eApp
        Finally
            oDialogBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Returns an Ok state whenever it does not throw; the verdict is carried by result. Its
    ''' Message names the first failing condition, and its Score is set to 100 only when all pass.
    ''' The conditions, in order: the Var_FieldAdress column is visible, the initial text is no
    ''' longer found, the end text is found, and FindText accepts its spacing.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim sFindText As String = ""
        Dim sTextEnd As String = ""
        ' result is replaced at entry, so any Score or Message the caller passed in is discarded.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Looks up the control named by Var_FieldAdress in the active datasheet; if its column
            ' is hidden, the test stops with Html_Response_A.
            If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(Me.Resources.GetStringValue("Var_FieldAdress")), Microsoft.Office.Interop.Access.TextBox).ColumnHidden = True Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Searches every record and every field for the initial text anywhere in a field,
            ' ignoring case and matching formatted values; a match makes the record and field
            ' holding it current.
            My.Component.ApplicationManager.Application.DoCmd.FindRecord(Me.Resources.GetStringValue("Var_TextInit"), Microsoft.Office.Interop.Access.AcFindMatch.acAnywhere, False, Microsoft.Office.Interop.Access.AcSearchDirection.acSearchAll, True, Microsoft.Office.Interop.Access.AcFindField.acAll)

            ' The current control's value after the search is lowercased, so the check below tells
            ' whether the search actually landed on a cell holding the initial text.
            sFindText = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.ActiveControl, Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower
            If sFindText.IndexOf(Me.Resources.GetStringValue("Var_TextInit").ToLower) <> -1 Then
                ' Finding the initial text still present ends the test; #1 in Html_Response_B is
                ' replaced by SelTop, the row of the current selection in the datasheet.
                result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Same search for the end text; the check below reads whichever control is current
            ' afterwards, so a cell without the end text gives Html_Response_C.
            My.Component.ApplicationManager.Application.DoCmd.FindRecord(Me.Resources.GetStringValue("Var_TextEnd"), Microsoft.Office.Interop.Access.AcFindMatch.acAnywhere, False, Microsoft.Office.Interop.Access.AcSearchDirection.acSearchAll, True, Microsoft.Office.Interop.Access.AcFindField.acAll)

            sTextEnd = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.ActiveControl, Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower
            If sTextEnd.IndexOf(Me.Resources.GetStringValue("Var_TextEnd").ToLower) = -1 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The two resource flags are converted with CBool, so each must hold a value CBool
            ' accepts, such as True or False; any other value throws and is wrapped as a Test
            ' error.
            If FindText(sTextEnd, CBool(Me.Resources.GetStringValue("Var_bSpaceBefore")), CBool(Me.Resources.GetStringValue("Var_bSpaceAfter"))) = False Then
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all four checks pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            eApp.ErrorNumber = enuExceptionNumber.AU1x5109_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes any open Find and Replace dialog without reopening it. If the common tasks succeed,
    ''' it then closes the working copy, restores the user's settings saved in PreInit and runs the
    ''' final tasks with the destination name.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDialogBox As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.DialogBox
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try


            If oDialogBox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle) Then
                oDialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Closes the personal copy that Init opened before the user's settings are restored.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Receives the object saved in PreInit; it is Nothing if PreInit returned early.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            eApp.ErrorNumber = enuExceptionNumber.AU1x5109_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eApp
        Finally
            oDialogBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region 'Methodes Publiques 
#Region " Methodes Privées "
    ''' <summary>
    ''' Checks whether the lowercased cell text has the spacing the resources ask for around the end
    ''' text E, by looking for the substrings " E" and "E ". Both flags need both substrings;
    ''' bSpaceBefore alone needs " E" and ignores "E "; bSpaceAfter alone rejects " E" and needs "E
    ''' "; with neither flag, either substring rejects. Example with E = abc: with neither flag,
    ''' "xabcy" gives True and "x abc" gives False; with both flags, "x abc y" gives True.
    ''' </summary>
    Private Function FindText(ByVal sTextEnd As String, ByVal bSpaceBefore As Boolean, ByVal bSpaceAfter As Boolean) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "FindText")
        Try
            'Recherche avec ou sans blanc
            If bSpaceBefore = True And bSpaceAfter = True Then
                ' The two substrings may come from different occurrences: "abc x abc" holds both
                ' "abc " and " abc", so it passes.
                If sTextEnd.IndexOf((Me.Resources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 And sTextEnd.IndexOf((" " & Me.Resources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                    Return True
                End If
                Return False
            ElseIf bSpaceBefore = True Then
                ' With bSpaceBefore alone, finding " E" returns True at once; without it, control
                ' falls through the Else branch below and ends at the final False.
                If sTextEnd.IndexOf((" " & Me.Resources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                    Return True
                End If
            Else
                ' Without bSpaceBefore, a space before E is rejected outright, whatever
                ' bSpaceAfter says.
                If sTextEnd.IndexOf((" " & Me.Resources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                    Return False
                End If
            End If
            If bSpaceAfter = True Then
                If sTextEnd.IndexOf((Me.Resources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                    Return True
                End If
            Else
                ' Reached when bSpaceAfter is false: a space after E is rejected here.
                If sTextEnd.IndexOf((Me.Resources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                    Return False
                End If
                ' Reached only when E has no space on either side and neither flag is set, so the
                ' text is accepted.
                If bSpaceBefore = False Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                    Return True
                End If
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "False")
            Return False
        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
            Throw
        Catch ex As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'état actif du classeur de travail", ex)
            eApp.ErrorNumber = enuExceptionNumber.AU1x5109_FindText_Error
            System.Diagnostics.Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
            Throw eApp
        End Try
    End Function
#End Region 'Methodes Privées

End Class
