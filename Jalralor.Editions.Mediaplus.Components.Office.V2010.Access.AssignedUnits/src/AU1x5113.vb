' Grades one Microsoft Access exercise by running a fixed lifecycle of overrides on an
' AssignedUnitModel: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks
' the application and saves user parameters. Init copies the exercise database into the personal
' folder and opens the copy. InitComplete opens the configured table, records its field names and
' record count, and switches on the datasheet filter. PreTest then runs a chain of state checks,
' ending with a DAO count of matching town and title rows, and returns the first non-Ok
' ReadyState; Test reads the active datasheet's filter text to set the result, and TestComplete
' closes the copy and restores the parameters saved in PreInit.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.Access
Imports System.Threading
Imports Microsoft
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports System.Windows.Forms
Imports Microsoft.Office.Interop


Friend Class AU1x5113
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Set by PreInit from SaveParamUser and handed to RestoreParamUser in TestComplete. If PreInit
    ''' returns early after a failed application check, it is never assigned, yet TestComplete still
    ''' passes it on.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Field names of the configured table, appended by InitComplete in the TableDef's field order
    ''' and later handed to FieldTableOK in PreTest. Entries are only ever added, never cleared, so
    ''' a second InitComplete on the same instance appends every name again.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' Record count of the configured table, captured in InitComplete before the user edits
    ''' anything and passed to CountRecord in PreTest. It stays 0 if InitComplete has not run.
    ''' </summary>
    Private iCountRecord As Integer = 0

#Region "Enums"
    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per phase plus FindTownTitle. Only the first
    ''' member has an explicit value and each later member is one higher, so Init_Error is 2247019
    ''' and FindTownTitle is 2247024.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5113_PreInit_Error = 2247018 'PreInit error 
        AU1x5113_Init_Error         'Init error
        AU1x5113_InitComplete_Error  'InitComplete error
        AU1x5113_PreTest_Error  'PreTest error
        AU1x5113_Test_Error  'Test error
        AU1x5113_TestComplete_Error  'TestComplete error
        AU1x5113_FindTownTitle
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths field. The getter casts with CType, so a pioPaths
    ''' holding another type makes every phase that reads Paths throw InvalidCastException, which
    ''' the phase's generic catch then wraps with its own error number.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' PreInit steps
    ''' </summary>
    Public Overrides Function [PreInit]() As AssignedUnit. _
        ReadyState
        ' Every exit path below calls FinTrace exactly once to pair with this DebutTrace: the
        ' early return, both catch blocks, and the normal end of the method.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' CommonTasks, SaveParamUser and FinalTasks run in this order, and only after the
        ' application check has passed. SaveParamUser receives the source folder, and its result
        ' is the state that TestComplete restores later.
        Try
            'Check valid application
            Dim current_ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is returned unchanged so the caller can act on it. In that case no
            ' user parameters are saved and no final tasks run.
            If (current_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                'Return the current value of the ReadyState
                Return current_ReadyState
            End If

            'Common Tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save user parameters
            pioUserParameters = My.Component.PreInit.SaveParamUser( _
                Resources, Paths.SourceFilePath)

            'Final Tasks
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)
        Catch ex As WindowsApplicationException
            ' Exceptions that are already of the plugin's type pass through with their own error
            ' number. The bare Throw keeps the original stack trace.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            'Throw exception
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped together with this phase's error number and the
            ' original exception, logged through Trace, and then thrown as the wrapper.
            Dim woEx As New WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)

            'Get ErrorPreInit
            woEx.ErrorNumber = enuExceptionNumber.AU1x5113_PreInit_Error
            Trace.TraceError("Error : " & woEx.ToString())

            'Terminate trace log
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw woEx
        End Try

        'Terminate trace log
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        'Return ok by default
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Init steps
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Copies the exercise database from the source folder to the personal folder and opens
        ' that copy, so the user works on the copy rather than on the source file.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Both locals are declared outside the Try so that the Finally block can clear them on
        ' every path.
        Dim FolderInfos As FolderInfos
        Dim FileInfos As FileInfos
        ' The path opened below is built from DestinationFolder and File_DestinationName_1.
        ' PreTest and TestComplete build the same combination themselves, so a change to the
        ' folder or the resource has to stay in step across all three.
        Try
            'Copy files
            FolderInfos = New FolderInfos
            ' SourceFilePath is used as a folder here; the file names come from two separate
            ' resources, so the copy can carry a different name from the source file.
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            FileInfos = New FileInfos( _
            Resources.GetStringValue("File_SourceName_1"), _
            Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source and destination pair is queued before the copy runs.
            FolderInfos.FileInfosList.Add(FileInfos)

            'Copy files
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            'Open database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath( _
                                                                                 System.IO.Path.Combine( _
                                                                                      FolderInfos.DestinationFolder, _
                                                                                      CType( _
                                                                                         Resources, _
                                                                                         Jalralor.Editions.Mediaplus. _
                                                                                             Client.Plugin. _
                                                                                             Base.V1. _
                                                                                             ResourceManager). _
                                                                                                GetStringValue( _
                                                                                                   "File_DestinationName_1"))))

            'Final Tasks
            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            'Throw exception.
            Throw
        Catch ex As Exception
            Dim woEx As New WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)

            'Get ErrorInit
            woEx.ErrorNumber = enuExceptionNumber.AU1x5113_Init_Error
            Trace.TraceError(String.Concat("Error : ", woEx.ToString()))

            'Terminate trace log
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw woEx
        Finally
            ' Clears the locals on success and on both exception paths. This runs before the
            ' closing trace at the end of the method.
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try

        'Terminate trace log
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        'Return ok by default
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' InitComplete steps
    ''' </summary>
    Public Overrides Function [InitComplete]() As AssignedUnit. _
        ReadyState
        ' Opens the configured table as an editable datasheet and captures the baseline that
        ' PreTest compares against: the table's field names and its record count.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        ' Holds CurrentDb so the field loop and the record count read from the same Database
        ' object. It is cleared in Finally on every path.
        Dim BDD As Microsoft.Office.Interop.Access.Dao.Database
        Dim i As Integer
        ' SelectObject with True selects the table in the database window. OpenTable then opens
        ' it, so that Screen.ActiveDatasheet further down refers to this table.
        Try
            'Open the table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                                                                           CType(Resources, _
                                                                                 Jalralor.Editions.Mediaplus.Client. _
                                                                                     Plugin.Base.V1. _
                                                                                     ResourceManager). _
                                                                                GetStringValue( _
                                                                                  "Var_Table"), True)

            ' acViewNormal opens the table as a datasheet and acEdit allows editing. Test later
            ' reads the filter from this datasheet.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(CType(Resources, _
                                                                              Jalralor.Editions.Mediaplus. _
                                                                                  Client.Plugin. _
                                                                                  Base.V1. _
                                                                                  ResourceManager). _
                                                                              GetStringValue( _
                                                                                 "Var_Table"), AcView.acViewNormal, AcOpenDataMode.acEdit)

            BDD = My.Component.ApplicationManager.Application.CurrentDb

            ' The upper bound is evaluated once when the For starts. A table with three fields
            ' gives i = 0, 1 and 2, and a table with no fields gives a bound of -1, which skips
            ' the loop. The TableDef is looked up by name again on each pass.
            For i = 0 To CType(BDD.TableDefs(CType(Resources, _
                                             Jalralor.Editions.Mediaplus.Client. _
                                                 Plugin.Base.V1. _
                                                 ResourceManager). _
                                                GetStringValue( _
                                                 "Var_Table")), Microsoft.Office.Interop.Access.Dao._TableDef).Fields.Count - 1
                ' Only field names are stored, in field order. This is the baseline later passed
                ' to FieldTableOK.
                tInitFieldTable.Add(CType(CType(BDD.TableDefs(CType(Resources, _
                                        Jalralor.Editions.Mediaplus.Client. _
                                        Plugin.Base.V1. _
                                        ResourceManager). _
                                       GetStringValue( _
                                        "Var_Table")), Microsoft.Office.Interop.Access.Dao._TableDef).Fields(i), Microsoft.Office.Interop.Access.Dao._Field).Name)
            Next

            ' TableDef.RecordCount gives the stored row count of a local table, and it is taken
            ' now, before the user can edit. The next step switches the filter on for the active
            ' datasheet, which needs the table opened above to still be the active one.
            iCountRecord = CType(BDD.TableDefs(CType(Resources, _
                                        Jalralor.Editions.Mediaplus.Client. _
                                        Plugin.Base.V1. _
                                        ResourceManager). _
                                       GetStringValue( _
                                        "Var_Table")), Microsoft.Office.Interop.Access.Dao._TableDef).RecordCount

            'active filter
            CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet, Microsoft.Office.Interop.Access._Form3).FilterOn = True
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            'Throw exception
            Throw
        Catch ex As Exception
            Dim woEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            'Get ErrorInitComplete
            woEx.ErrorNumber = enuExceptionNumber.AU1x5113_InitComplete_Error
            Trace.TraceError("Error : " & woEx.ToString())

            'Terminate trace log
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw woEx
        Finally
            ' BDD is released on every exit path, including both catch blocks.
            BDD = Nothing
        End Try

        'Terminate trace log
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        'Return ok by default
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest steps
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit. _
        ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' Holds the result of each check in turn. The checks run in a fixed order and the first
        ' non-Ok state is returned at once, so each later check can assume the earlier ones
        ' passed.
        Dim ReadyState As AssignedUnit.ReadyState

        Try
            'Common Tasks
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' When CommonTasks reports a problem, the application is not activated and none of the
            ' later checks run.
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                'Return the current value of the ReadyState
                Return ReadyState

            End If

            ' Activate the application
            My.Component.ApplicationManager.Activate()

            'Check if the database file is opened
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                Paths.FullPersonalPath(Resources), _
                CType(Resources, _
                Jalralor.Editions.Mediaplus.Client. _
                    Plugin.Base.V1. _
                    ResourceManager). _
                GetStringValue( _
                    "File_DestinationName_1"))))
            ' The database path checked here is built through GetFullPath from the personal folder
            ' and File_DestinationName_1, the same way Init opened it.
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                'Return the current value of the ReadyState
                Return ReadyState
            End If


            'Check if the table exist
            ReadyState = My.Component.PreTest.isObjectExist( _
                            CType(Resources, _
                                    Jalralor.Editions.Mediaplus.Client. _
                                        Plugin.Base.V1. _
                                        ResourceManager). _
                                    GetStringValue( _
                                        "Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                            Resources)
            ' Existence is checked before the open and active checks, so a missing table is
            ' reported on its own.
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                'Return the current value of the ReadyState
                Return ReadyState
            End If

            'Check if the table is opened
            ReadyState = My.Component.PreTest.isObjectOpened( _
                                 CType(Resources, _
                                         Jalralor.Editions.Mediaplus.Client. _
                                             Plugin.Base.V1. _
                                             ResourceManager). _
                                         GetStringValue( _
                                             "Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                                 Resources)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                'Return the current value of the ReadyState
                Return ReadyState
            End If

            'Check if the table is activated
            ReadyState = My.Component.PreTest.isObjectActivated( _
                                 CType(Resources, _
                                         Jalralor.Editions.Mediaplus.Client. _
                                             Plugin.Base.V1. _
                                             ResourceManager). _
                                         GetStringValue( _
                                             "Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                                 Resources)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                'Return the current value of the ReadyState
                Return ReadyState
            End If

            'Check the database is not in edit mode
            ReadyState = My.Component.PreTest.IsInEditMode( _
                     Resources, False)
            ' IsInEditMode is called with False. A non-Ok result here stops the chain before the
            ' table mode and view checks run.
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Return the current value of the ReadyState
                Return ReadyState
            End If

            'Check for the good table mode
            ReadyState = My.Component.PreTest.IsValidMode( _
                        CType(Resources, _
                                Jalralor.Editions.Mediaplus.Client. _
                                    Plugin.Base.V1. _
                                    ResourceManager). _
                                GetStringValue( _
                                    "Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                        Resources)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Return the current value of the ReadyState
                Return ReadyState
            End If

            'Check if the view of table is good
            ReadyState = My.Component.PreTest.isTableViewOk( _
                                        CType(Resources, _
                                                Jalralor.Editions.Mediaplus.Client. _
                                                    Plugin.Base.V1. _
                                                    ResourceManager). _
                                                GetStringValue( _
                                                    "Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, _
                                        Resources)
            ' acCurViewDatasheet is the view expected here. It matches the datasheet that Test
            ' later reads through Screen.ActiveDatasheet.
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Return the current value of the ReadyState
                Return ReadyState
            End If

            ' Compares against tInitFieldTable, captured in InitComplete. If InitComplete has not
            ' run, the list passed is empty.
            ReadyState = My.Component.PreTest.FieldTableOK( _
                                CType(Resources, _
                                        Jalralor.Editions.Mediaplus.Client. _
                                            Plugin.Base.V1. _
                                            ResourceManager). _
                                        GetStringValue( _
                                            "Var_Table"), tInitFieldTable, Resources, "")
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Return the current value of the ReadyState
                Return ReadyState
            End If


            ' iCountRecord from InitComplete is passed as the expected count. It is 0 if
            ' InitComplete has not run.
            ReadyState = My.Component.PreTest.CountRecord( _
                                    Resources, CType(Resources, _
                                                        Jalralor.Editions.Mediaplus.Client. _
                                                            Plugin.Base.V1. _
                                                            ResourceManager). _
                                                        GetStringValue( _
                                                            "Var_Table"), iCountRecord)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Return the current value of the ReadyState
                Return ReadyState
            End If

            ' FindTownTitle runs last. Its ShowDialogAndStartAgain state is returned to the caller
            ' like any other non-Ok result, and Resources is passed for both of its resource
            ' arguments.
            ReadyState = FindTownTitle(Resources, My.Component.ApplicationManager.Application)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Return the current value of the ReadyState
                Return ReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            'Throw exception
            Throw
        Catch ex As Exception
            Dim woEx As New WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), ex)

            'Get ErrorPreTest
            woEx.ErrorNumber = enuExceptionNumber.AU1x5113_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", woEx.ToString()))

            'Terminate trace log
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw woEx
        End Try

        'Terminate trace log
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        'Return ok by default
        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' Test steps
    ''' </summary>
    Public Overrides Function [Test]( _
        ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Will hold the two accepted forms of the complete filter text. Both are built only once
        ' the three coarser checks have passed.
        Dim filter As String = ""
        Dim filter2 As String = ""
        ' A new Result replaces the caller's object before any check, so every path, including the
        ' exception paths, leaves the caller a fresh object. Only the path where every check
        ' passes sets Score.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Checks go from coarse to fine and stop at the first failure; each returns Ok with a
            ' different message. Message A is chosen when the filter is off or does not mention
            ' the title field at all. Square brackets are removed first, so a filter written as
            ' [Tbl].[Name] matches the resource text Tbl.Name.
            If ((CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet, Microsoft.Office.Interop.Access._Form3).FilterOn = False) OrElse (CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet, Microsoft.Office.Interop.Access._Form3).Filter.Replace("[", "").Replace("]", "").IndexOf(Resources.GetStringValue("Var_FilterTitle")) = -1)) Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Message B: the title field appears, but not as FilterTitle, then =, then the value
            ' in double quotes, all as one substring. Spaces around the = or single quotes
            ' therefore fail this check.
            If (CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet, _
                Microsoft.Office.Interop.Access._Form3). _
            Filter.Replace("[", "").Replace("]", "").IndexOf(Resources.GetStringValue("Var_FilterTitle") & "=" & """" & Resources.GetStringValue("Var_Title") & """") = -1) Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Message C: the town condition is missing. Var_FilterVille is joined straight to the
            ' opening quote with no = added, so whatever stands between the field and the value
            ' has to come from that resource.
            If ((CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet, _
                Microsoft.Office.Interop.Access._Form3). _
            Filter.Replace("[", "").Replace("]", "").IndexOf(Resources.GetStringValue("Var_FilterVille") & """" & Resources.GetStringValue("Var_Ville") & """") = -1)) Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The whole filter must equal one of two strings, town first or title first. For
            ' example, with Var_FilterVille Town=, Var_Ville Lyon, Var_FilterTitle Title and
            ' Var_Title Boss, filter becomes (((Town="Lyon"))) AND (Title="Boss").
            filter = "(((" & CType(Resources, _
                                    Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1. _
                                   ResourceManager).GetStringValue("Var_FilterVille") & """" & CType(Resources, Jalralor.Editions.Mediaplus.Client. _
                                    Plugin.Base.V1. _
                                   ResourceManager).GetStringValue("Var_Ville") & """)))" & " AND" & " (" & Resources.GetStringValue("Var_FilterTitle") & "=" & """" & Resources.GetStringValue("Var_Title") & """" & ")"
            ' This is the same condition with the title first and the parentheses swapped. With
            ' the values above it becomes (((Title="Boss"))) AND (Town="Lyon").
            filter2 = "(((" & CType(Resources, _
                                    Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1. _
                                   ResourceManager).GetStringValue("Var_FilterTitle") & "=" & """" & CType(Resources, Jalralor.Editions.Mediaplus.Client. _
                                    Plugin.Base.V1. _
                                   ResourceManager).GetStringValue("Var_Title") & """)))" & " AND" & " (" & Resources.GetStringValue("Var_FilterVille") & """" & Resources.GetStringValue("Var_Ville") & """" & ")"
            ' Both sides are lowercased after brackets are removed, so case does not matter. Each
            ' half reads as (text = filter) = False, so message D is chosen only when the text
            ' equals neither filter nor filter2. And evaluates both halves.
            If (((CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet, Microsoft.Office.Interop.Access._Form3).Filter.Replace("[", "").Replace("]", "").ToLower = filter.ToLower() = False) And (CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet, Microsoft.Office.Interop.Access._Form3).Filter.Replace("[", "").Replace("]", "").ToLower = filter2.ToLower() = False))) Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four filter checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            'Throw exception
            Throw
        Catch ex As Exception
            Dim woEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            'Get ErrorTest
            woEx.ErrorNumber = enuExceptionNumber.AU1x5113_Test_Error
            Trace.TraceError("Error : " & woEx.ToString())
            'Terminate trace log
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw woEx
        End Try
        'Terminate trace log
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        'Return ok by default
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' TestComplete steps
    ''' </summary>
    Public Overrides Function [TestComplete]() As AssignedUnit. _
        ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        ' Runs in order: close the copied database, restore the user parameters saved in PreInit,
        ' then run the final tasks with the destination file name.
        Try
            'Common Tasks
            Dim current_ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete. _
                CommonTasks(Resources)
            ' When CommonTasks is not Ok, the working file stays open and the saved user
            ' parameters are not restored.
            If (current_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Terminate trace log
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                'Return the current value of the ReadyState
                Return current_ReadyState
            End If

            'Close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, _
                                                       System.IO.Path.Combine(Paths.FullPersonalPath(Resources), _
                                                                              CType(Resources, _
                                                                                    Jalralor.Editions.Mediaplus.Client. _
                                                                                        Plugin.Base.V1. _
                                                                                        ResourceManager). _
                                                                                  GetStringValue( _
                                                                                   "File_DestinationName_1")))


            'Restore user parameters
            My.Component.TestComplete.RestoreParamUser( _
                Resources, pioUserParameters)

            'Final tasks
            My.Component.TestComplete.finalTasks(Paths, Resources, _
                CType(Resources, _
                Jalralor.Editions.Mediaplus.Client. _
                    Plugin.Base.V1. _
                    ResourceManager). _
                GetStringValue( _
                    "File_DestinationName_1"))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            'Throw exception
            Throw
        Catch ex As Exception
            Dim woEx As New WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), ex)

            'Get ErrorTestComplete
            woEx.ErrorNumber = enuExceptionNumber.AU1x5113_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", woEx.ToString()))

            'Terminate trace log
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw woEx
        End Try

        'Terminate trace log
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        'Return ok by default
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Counts the rows whose town field equals Var_Ville and the rows whose title field equals
    ''' Var_Title. Each count is compared with the number held in Var_CountVille or Var_CountTitle,
    ''' and a mismatch in either one asks the caller to show a warning and start again.
    ''' </summary>
    Private Function FindTownTitle( _
                         ByVal oResources As ResourceManager, _
                         ByVal oApplication As Microsoft.Office.Interop.Access.Application) _
                     As AssignedUnit.ReadyState
        ' The local name shadows the Windows Forms MessageBox class within this method. It only
        ' holds dialog content, and is filled only when the counts mismatch.
        Dim MessageBox As New MessageBoxContent()
        ' Starts as Nothing so the Finally block can tell whether OpenRecordset succeeded before
        ' calling Close.
        Dim DAO_ As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim CountTown As Integer = 0
        Dim CountTitle As Integer = 0
        Dim Town As String = ""
        Dim Title As String = ""

        TraceHelp.DebutTrace(Me.GetType().ToString(), "FindTownTitle")
        Dim soEx As WindowsApplicationException
        Try
            ' A snapshot recordset is a read-only copy of the whole table, so counting cannot
            ' change any data. The counts reflect the rows as they were when the recordset opened.
            DAO_ = oApplication.CurrentDb.OpenRecordset(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            'Count the town
            Town = "[" & Resources.GetStringValue("Var_FieldVille") & "]='" & Resources.GetStringValue("Var_Ville") & "'"
            ' FindFirst moves to the first matching row and sets NoMatch when there is none. For
            ' example, three matching rows give CountTown 3, and the fourth FindNext sets NoMatch
            ' and ends the loop.
            DAO_.FindFirst(Town) 'find town
            Do Until DAO_.NoMatch
                CountTown = CountTown + 1
                DAO_.FindNext(Town)  'next search
            Loop

            ' The same recordset is reused for the title search. FindFirst searches from the start
            ' again, whatever row the town loop stopped on.
            Title = "[" & Resources.GetStringValue("Var_FieldTitle") & "]='" & Resources.GetStringValue("Var_Title") & "'"
            DAO_.FindFirst(Title)    'Find title
            Do Until DAO_.NoMatch
                CountTitle = CountTitle + 1
                DAO_.FindNext(Title)   'next search
            Loop

            ' CInt turns the expected counts from resource text into numbers; text that is not a
            ' number throws InvalidCastException, which the generic catch wraps with the
            ' FindTownTitle error number. Or evaluates both comparisons. For example, expected
            ' counts of 2 titles and 5 towns against actual counts of 2 and 4 give
            ' ShowDialogAndStartAgain.
            If (CountTitle <> CInt(Resources.GetStringValue("Var_CountTitle")) Or (CountTown <> CInt(Resources.GetStringValue("Var_CountVille")))) Then
                'Show a warning and start again with current file
                With MessageBox
                    ' The dialog text and title come from oResources, while the search criteria
                    ' above come from the class's own Resources.
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType().ToString(), "FindTownTitle", "ShowDialogAndStartAgain")
                ' The returned state carries the MessageBox content so the caller can display the
                ' warning.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageBox)
            End If

            'Terminate trace log
            TraceHelp.FinTrace(Me.GetType().ToString(), "FindTownTitle", "Ok")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "FindTownTitle")
            Throw
        Catch ex As Exception
            soEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de l'état actif du classeur de travail"), ex)
            'Get ErrorFindTownTitle
            soEx.ErrorNumber = enuExceptionNumber. _
                AU1x5113_FindTownTitle
            Trace.TraceError("Error : " & soEx.ToString())

            'Terminate trace log
            TraceHelp.FinTrace(Me.GetType().ToString(), "FindTownTitle")
            Throw soEx
        Finally
            ' Closed and cleared on every exit path, including the early return with ShowDialogAndStartAgain.
            If DAO_ IsNot Nothing Then DAO_.Close()
            DAO_ = Nothing
        End Try
    End Function
#End Region

End Class
