' Drives one graded Access exercise through six phases that share state through two fields.
' PreInit validates the application and saves the user's parameters into pioUserParameters. Init
' copies the exercise database into the personal folder and opens that copy. InitComplete records
' the field names of the table named by var_tableClients_Name into tInitFieldTable and opens the
' report named by var_ReportClientsDep_Name in design view. PreTest runs a chain of checks against
' that copy, including a comparison with the recorded field names; Test then reads the report's
' grouping levels through countGroupLevels and picks a feedback message or a full score, and
' TestComplete closes the copy and restores the saved parameters, so each phase relies on the
' earlier ones having run.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Common.Exceptions


''' <summary>
''' Each phase override returns a ReadyState. A non-Ok state produced by a helper check is passed
''' straight back to the caller rather than letting the phase continue, and unexpected errors are
''' rethrown as WindowsApplicationException tagged with the phase's member of enuExceptionNumber.
''' </summary>
Friend Class AU1x5504
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Members after the first take consecutive values, so PreInit is 2247208, Init 2247209, and so
    ''' on up to TestComplete at 2247213. Inserting or reordering a member shifts every later
    ''' number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5504_PreInit_Error = 2247208
        AU1x5504_Init_Error
        AU1x5504_InitComplete_Error
        AU1x5504_PreTest_Error
        AU1x5504_Test_Error
        AU1x5504_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete.
    ''' Nothing else in this class reads it, so a TestComplete without a prior PreInit passes
    ''' Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters
    ' List 
    Private tInitFieldTable As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.MyListOfString

#Region "AssignedUnit Guid"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Classes Path"
    ''' <summary>
    ''' Shadows hides the base member of the same name. The value is kept in the inherited pioPaths
    ''' field and cast back on every read, so CType throws InvalidCastException if pioPaths holds an
    ''' object that is not of this Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
        Get
            Return CType(Me.pioPaths, Paths)

        End Get
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    ''' PreInit Function of the assigned unit
    ''' </summary>
    ''' <returns>Return Readystate Object define the way to continue </returns>
    ''' <remarks>Pre-Init assigned unit can be executed only once<remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit below, including the early return and both catch blocks, writes FinTrace, so
        ' each DebutTrace is matched exactly once.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            Dim lReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok state from the application check is returned unchanged and the later steps
            ' are skipped, which leaves pioUserParameters unset for TestComplete.
            lReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return lReadyState
            End If

            'Task launched from the host environment
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' save the parameters changed by the user during the AU 
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            'Actions intended to prepare the task
            ' Set the parameters that are necessary for the current assigned unit 
            My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources) 'wrkPreInit


        Catch wae As WindowsApplicationException
            ' A WindowsApplicationException raised by the helpers is rethrown with a bare Throw,
            ' which keeps its own ErrorNumber and stack trace. Only other exceptions are wrapped
            ' below.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the PreInit number and logged through Trace.TraceError before it is
            ' thrown. The other phases repeat this pattern with their own enum member.
            Dim cwae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            cwae.ErrorNumber = enuExceptionNumber.AU1x5504_PreInit_Error
            Trace.TraceError("Error : " & cwae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw cwae
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when no step returned early. The base class supplies the final ReadyState.
        Return MyBase.PreInit
    End Function
#End Region


#Region "Init"
    ''' <summary>
    ''' Init Function of the assigned unit
    ''' </summary>
    ''' <returns>Return Readystate Object define the way to continue </returns>
    ''' <remarks>Pre-Init assigned unit can be executed only once<remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Works on a copy. The source database is copied into the user's personal folder and only
        ' that copy is opened, so later phases inspect and close the copy rather than the file
        ' under SourceFilePath.
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim lFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim lFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            'Copy of the access database that should be used during this assigned unit
            lFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            lFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            lFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' A single FileInfos pairs the source and destination file names taken from resources.
            ' File_DestinationName_1 is the same name PreTest and TestComplete use to rebuild the
            ' path of the copy.
            lFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
                                                                                          Me.Resources.GetStringValue("File_DestinationName_1"))
            lFolderInfos.FileInfosList.Add(lFileInfos)
            ' The copy has to finish before the open below, which reads the destination file.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lFolderInfos)
            ' The path is DestinationFolder combined with the destination name and normalised by
            ' GetFullPath. False is the Exclusive argument, so the database is opened shared, and
            ' the empty string is passed as the password argument.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(lFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Me.Resources)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim cwae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            cwae.ErrorNumber = enuExceptionNumber.AU1x5504_Init_Error
            Trace.TraceError("Error : " & cwae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw cwae
        Finally
            lFileInfos = Nothing
            lFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function


#End Region

#Region "InitComplete"
    ''' <summary>
    ''' InitComplete assigned unit function
    ''' </summary>
    ''' <returns>Return Readystate Object define the way to continue </returns>
    ''' <remarks> InitComplete assigned unit can be executed only once<remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Prepares the state Test will grade. The report is selected, the table's current field
        ' names are recorded, and then the report is opened in design view for the user to edit.
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            'select the report report_ClientsDept
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources.GetStringValue("var_ReportClientsDep_Name"), True)
            ' Construction of the list of fields in the table clients 
            For intI As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                ' Records each field name of the table in index order. This snapshot is what
                ' PreTest hands to FieldTableOK, so it is taken before the report is opened for
                ' editing. The TableDefs lookup is repeated on every pass, and the list is only
                ' ever appended to.
                Me.tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields(intI).Name)
            Next
            'Open the report in design view
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign)


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim cwae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            cwae.ErrorNumber = enuExceptionNumber.AU1x5504_InitComplete_Error
            Trace.TraceError("Error : " & cwae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw cwae
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' PreTest function of the assigned unit 
    ''' </summary>
    ''' <returns>Return Readystate Object define the way to continue </returns>
    ''' <remarks>PreTest assigned unit can be execute only one time after specify time<remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Gates Test with a fixed sequence of checks. Each check assigns lReadyState, and at the
        ' first non-Ok result FinTrace is written and that state is returned, so none of the later
        ' checks run.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim lReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            lReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If


            ' Activate the window of the application if necessary
            My.Component.ApplicationManager.Activate()
            ' Verify if the database opened is correct
            lReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path checked just above is built from FullPersonalPath and
            ' File_DestinationName_1, the same way Init built the path it opened. A change to
            ' either side has to be made on both.
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If
            'Verify the existence of the table "Clients"
            lReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            ' The existence of the table and then the report is confirmed before the checks for
            ' open, activated and valid mode are run against them.
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If
            'Verify the existence of the report " Report_ClientDept"
            lReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If

            ' the end user started working on the report
            lReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If
            ' isObjectActivated runs only after isObjectOpened has returned Ok for the same report
            ' name and object type.
            lReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If
            'Verify that the end user is in Microsoft Office Access design mode
            lReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If
            'Verify the status of the table and the report in the design mode 
            lReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            ' IsValidMode is applied to the table first and then to the report, using the same
            ' resource names as the existence checks.
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If
            lReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If
            'Verify the table integrity
            lReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), Me.tInitFieldTable, Me.Resources, "")
            ' Compares the table against tInitFieldTable, which InitComplete recorded. If
            ' InitComplete has not run on this instance, the list passed here is empty.
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If
            ' verify that the source of the report is the table client
            lReadyState = My.Component.PreTest.SourceReportOK(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Me.Resources.GetStringValue("var_tableClients_Name"), Me.Resources)
            ' This is the last check; SourceReportOK receives the report name and the table name.
            ' Only when it returns Ok does the method fall through to the base PreTest.
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim cwae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            cwae.ErrorNumber = enuExceptionNumber.AU1x5504_PreTest_Error
            Trace.TraceError("Error : " & cwae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw cwae
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test Function of the assigned unit 
    ''' </summary>
    ''' <returns>Return Readystate Object define the way to continue </returns>
    ''' <param name="result">Container of new result to return with test process</param>
    ''' <remarks>Test assigned unit can be execute only one time<remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oDbe As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        ' result structure initilisation
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' result is replaced before anything else, so the caller gets a fresh Result even when an
        ' exception follows. Every return below leaves ReadyState Ok and uses the message to grade
        ' the report; Score is set only on the fall-through path near the end.
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try

            ' The Reports collection holds only the reports currently open in Access. PreTest has
            ' already checked that this report is open under the same resource name.
            Dim oReport As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports.Item(Me.Resources.GetStringValue("var_ReportClientsDep_Name"))

            ' Count the groupLevels
            Dim iNumberGroupLevels As Integer = countGroupLevels(oReport)

            ' If there are no groupLevel
            If iNumberGroupLevels = 0 Then
                ' A report with no grouping at all gets G, the same message given when a single
                ' level groups on a field other than the expected one.
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
#If TRACE Then

                ' FinTrace on this return, and on every other message return, is compiled only
                ' when the TRACE constant is defined. Without it, these returns leave the
                ' DebutTrace unmatched.
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
#End If
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iNumberGroupLevels > 2 Then
                ' Three to ten levels all give F. countGroupLevels never returns more than ten or
                ' less than zero, so the four branches cover every count.
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
#If TRACE Then

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
#End If
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iNumberGroupLevels = 1 Then 'only first group
                ' The match is case-insensitive: both the level's ControlSource and the resource
                ' field name are lower-cased before they are compared.
                If oReport.GroupLevel(0).ControlSource.ToLower = Me.Resources.GetStringValue("var_reportFieldVille_Name").ToLower Then
                    ' One level on the expected field: no header and no footer gives A. Because
                    ' both properties are Boolean, the ElseIf below covers every other combination
                    ' with B, so one of the two always returns.
                    If ((oReport.GroupLevel(0).GroupFooter = False) And (oReport.GroupLevel(0).GroupHeader = False)) Then
                        result.Message = Me.Resources.GetStringValue("Html_Response_A")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf ((oReport.GroupLevel(0).GroupFooter = True) Or (oReport.GroupLevel(0).GroupHeader = True)) Then ' first group have a footer
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


                    End If

                Else
                    ' the end user has not achieved the required result yet
                    result.Message = Me.Resources.GetStringValue("Html_Response_G")
#If TRACE Then

                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
#End If
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            ElseIf iNumberGroupLevels = 2 Then
                ' GroupLevel(0) is the outer grouping and GroupLevel(1) is the grouping nested
                ' inside it.
                Dim glOne As Microsoft.Office.Interop.Access.GroupLevel = oReport.GroupLevel(0)
                Dim gLTwo As Microsoft.Office.Interop.Access.GroupLevel = oReport.GroupLevel(1)

                ' Check the existance of the footer or Header for a group level 
                If ((glOne.GroupFooter = False) And (glOne.GroupHeader = False) And (gLTwo.GroupFooter = False) And _
                         (gLTwo.GroupHeader = False)) Then
                    ' This is checked before any field names. With no header or footer on either
                    ' level, the answer is A whatever the levels group on.
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
#If TRACE Then

                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
#End If
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf glOne.ControlSource.ToLower = Me.Resources.GetStringValue("var_reportFieldVille_Name").ToLower Then
                    ' First level on the Ville field: the second level must group on the Dept
                    ' field, otherwise B. The branches that follow test the second level's
                    ' sections in turn. For example, a first level with no sections and a second
                    ' level with both header and footer passes B, C, D and E and ends at H.
                    If Not gLTwo.ControlSource.ToLower = Me.Resources.GetStringValue("var_reportFieldDept_Name").ToLower Then
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf (gLTwo.GroupFooter = False) And (gLTwo.GroupHeader = False) Then ' there is no footer and header for group two
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf (gLTwo.GroupFooter = True) And (gLTwo.GroupHeader = False) Then  ' the end user added a footer to group two
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf (gLTwo.GroupFooter = False) And (gLTwo.GroupHeader = True) Then ' the end user added a header for group two only 
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf (glOne.GroupFooter = True) Or (glOne.GroupHeader = True) Then ' the end user added a footer to group one or header 
                        result.Message = Me.Resources.GetStringValue("Html_Response_E")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else
                        result.Message = Me.Resources.GetStringValue("Html_Response_H")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_H")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                ElseIf glOne.ControlSource.ToLower = Me.Resources.GetStringValue("var_reportFieldDept_Name").ToLower Then
                    ' First level on the Dept field: here the first level's sections are tested
                    ' before the second level's field. A first level with only a footer gives C
                    ' and one with only a header gives D, whatever the second level groups on.
                    If (glOne.GroupFooter = False) And (glOne.GroupHeader = False) Then ' there is no footer and header for group one
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf glOne.GroupFooter = True And glOne.GroupHeader = False Then ' the end user added a footer to group one
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf glOne.GroupFooter = False And glOne.GroupHeader = True Then ' the end user added a header for group one only 
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf Not gLTwo.ControlSource.ToLower = Me.Resources.GetStringValue("var_reportFieldVille_Name").ToLower Then
                        result.Message = Me.Resources.GetStringValue("Html_Response_G")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf (gLTwo.GroupFooter = True) Or (gLTwo.GroupHeader = True) Then ' group2 have a footer / header
                        result.Message = Me.Resources.GetStringValue("Html_Response_E")
#If TRACE Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
#End If
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    End If
                Else
                    ' A first level on neither expected field gives B.
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
#If TRACE Then

                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
#End If
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
            ' the test is sucessful 
            result.Score = 100
            ' Only one layout reaches this point: two levels, the first on the Dept field with
            ' both header and footer and the second on the Ville field with neither. For example,
            ' Dept with header and footer followed by Ville with no sections scores 100 with the
            ' HtmlWellDone message.
            result.Message = Me.Resources.HtmlWellDone
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim cwae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            cwae.ErrorNumber = enuExceptionNumber.AU1x5504_Test_Error
            Trace.TraceError("Error : " & cwae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw cwae
        Finally
            oDbe = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete assigned unit function
    ''' </summary>
    ''' <returns>Return Readystate Object define the way to continue </returns>
    ''' <remarks> TestComplete assigned unit can be execute only one time process<remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Reverses the setup. After the common gate, the working copy opened in Init is closed,
        ' the parameters saved in PreInit are restored, and finalTasks receives the paths and the
        ' destination file name. The path given to CloseWorkingFile is combined like the one Init
        ' opened but is not passed through GetFullPath.
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim lReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok gate returns before the copy is closed or the parameters are restored.
            lReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If lReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return lReadyState
            End If
            'Tasks intended to update the destination folder of the project 
            'Closing the Access file working
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            ' restoring the user  parameters 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)
            'Actions intended to finalize the task
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim cwae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            cwae.ErrorNumber = enuExceptionNumber.AU1x5504_TestComplete_Error
            Trace.TraceError("Error : " & cwae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw cwae
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Private Function"

    ''' <summary>
    ''' Counts group levels by probing GroupLevel(0) through GroupLevel(9). Reading an index that
    ''' does not exist throws, and the catch returns the failing index, which equals the number of
    ''' levels that exist. With two levels, indices 0 and 1 succeed and index 2 throws, so 2 is
    ''' returned. Any exception at all is treated as the end of the list.
    ''' </summary>
    Private Function countGroupLevels(ByVal oReport As Microsoft.Office.Interop.Access.Report) As Integer

        TraceHelp.DebutTrace(Me.GetType().ToString, "countGroupLevels")
        Dim Index As Integer
        Try
            For Index = 0 To 9
                ' The local is never used afterwards; reading the level is the probe itself.
                Dim gl As Microsoft.Office.Interop.Access.GroupLevel = CType(oReport.GroupLevel(Index), Microsoft.Office.Interop.Access.GroupLevel)
            Next
            TraceHelp.FinTrace(Me.GetType().ToString, "countGroupLevels")
            ' When all ten reads succeed, Visual Basic leaves the loop counter one past the upper
            ' bound, so this returns 10.
            Return Index
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString, "countGroupLevels")
            Return Index
        End Try
    End Function

#End Region


End Class
