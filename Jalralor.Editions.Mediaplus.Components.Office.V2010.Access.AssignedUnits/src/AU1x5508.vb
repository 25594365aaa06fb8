' Grades the design of an Access label report in a copied working database, as a staged unit whose
' overrides run PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit validates the
' application and saves the user's settings; Init copies the source database into the personal
' folder and opens it; InitComplete records the clients table's field names; PreTest checks the
' database, that table, its fields and the label reports. Test inspects one label report: its
' record source, its four text boxes and their expressions, its grouping and its sort. It writes
' the outcome into the result. TestComplete closes the working file, restores the saved settings
' and runs final tasks. State crosses stages through two fields, so PreInit must run before
' TestComplete and InitComplete before PreTest on the same instance, and all six stages share one
' pattern of tracing, rethrowing and wrapping exceptions.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports System
Imports System.IO
Imports Microsoft.Office.Interop

''' <summary>
''' Each early exit of Test returns a ReadyState of Ok and only sets result.Message from a resource
''' key; result.Score is set, to 100, only on the path where every check passes, so a failed check
''' is told apart by its message and the unset score, not by the ReadyState.
''' </summary>
Class AU1x5508
    Inherits AssignedUnitModel

#Region "Declarations"
    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and read again by RestoreParamUser in TestComplete, so
    ''' both stages must run on the same instance; if PreInit returned early on an invalid
    ''' application it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Created empty with the instance; InitComplete appends the clients table's field names in
    ''' TableDefs order, and PreTest hands this list to FieldTableOK as the reference for that
    ''' table's fields.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths field through CType, so a value of another type
    ''' there fails with InvalidCastException on the first read; every stage except InitComplete and
    ''' Test reaches the source or personal folder through it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region


#Region "Methods"

#Region "Stage Pre Init"
    ''' <summary>
    ''' Pre-initialize stage
    ''' </summary>
    ''' <returns>A readyState object that contains the readyState and an informative message </returns>
    ''' <remarks>
    ''' Test if the application is valid, execute common tasks, save user parameters 
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path, including each early return and both catch blocks, calls FinTrace once
        ' to pair with this DebutTrace, so any new return added here needs its own FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' Determine if the application is valid
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A failed validation returns its ReadyState as is, skipping the common tasks, the
            ' saving of user parameters and MyBase.PreInit, so pioUserParameters is left Nothing.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Execute common Preinit tasks
            Call My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Saves the user's parameters
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            ' Execute End Preinit tasks
            Call My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type come from the helper steps and are rethrown
            ' unchanged so their own error number is kept; only other exceptions are wrapped
            ' below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, tagged with
            ' this stage's number from enuExceptionNumber, and logged through Trace.TraceError
            ' before it is thrown.
            Dim wApplicationException As Common.Exceptions.WindowsApplicationException
            wApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            wApplicationException.ErrorNumber = enuExceptionNumber.AU1x5508_PreInit_Error
            Trace.TraceError("Error : " & wApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when validation passed and no step threw; the base class then supplies the
        ' stage result.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Stage Init"
    ''' <summary>
    ''' Initialize stage
    ''' </summary>
    ''' <returns>A readyState object that contains the readyState and an informative message </returns>
    ''' <remarks>
    ''' Copy files to the personal working-folder, open the database
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear them on success and on failure
        ' alike.
        Dim fiSourceFile As FileInfos
        Dim FoldiersInfos As FolderInfos

        Try
            ' Prepare to the copy of necessary files
            FoldiersInfos = New FolderInfos
            ' The destination is the personal folder; PreTest and TestComplete rebuild the same
            ' path from FullPersonalPath plus File_DestinationName_1, so the three stages must
            ' agree on that resource key.
            FoldiersInfos.SourceFolder = Me.Paths.SourceFilePath
            FoldiersInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' A single pair, with separate source and destination names taken from resources, is
            ' the only file queued for copying.
            fiSourceFile = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                          Me.Resources.GetStringValue("File_DestinationName_1"))
            FoldiersInfos.FileInfosList.Add(fiSourceFile)

            ' Copy necessary files
            FileSystem.FileCopy(FoldiersInfos)

            ' Open Documents
            ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine _
                (FoldiersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' Execute final initialize tasks 
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wApplicationException As Common.Exceptions.WindowsApplicationException
            wApplicationException = New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString _
                , ex)
            wApplicationException.ErrorNumber = enuExceptionNumber.AU1x5508_Init_Error
            Trace.TraceError("Error : " & wApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wApplicationException
        Finally
            ' Only the local references are dropped; the copied file and the opened database stay
            ' in place whatever the outcome.
            fiSourceFile = Nothing
            FoldiersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Success path: the base Init result is returned once the copy, the open and the final
        ' tasks have all completed.
        Return MyBase.Init()
    End Function
#End Region

#Region "Stage InitComplete"
    ''' <summary>
    ''' InitComplete stage
    ''' </summary>
    ''' <returns>A readyState object that contains the readyState and an informative message </returns>
    ''' <remarks>Initialize local variables for the test stage</remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' The default table is selected in the database window first; then the clients table's
        ' field names are captured while the working copy is still as it was copied, giving
        ' PreTest its reference list.
        Try
            'Ouvre la table par défaut
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable _
                                                        , Me.Resources.GetBaseStringValue("var_TableDefault") _
                                                        , True)

            'Stocke les champs de la table clients
            For i As Integer = 0 To ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                ' The TableDefs lookup is repeated on each pass; for a table of five fields,
                ' indexes 0 to 4 are read and five names are appended in that order. A missing
                ' table name makes the lookup throw, which surfaces as the InitComplete error.
                Me.tInitFieldTable.Add(ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields(i).Name)
            Next


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wApplicationException As Common.Exceptions.WindowsApplicationException
            wApplicationException = New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString _
                , ex)
            wApplicationException.ErrorNumber = enuExceptionNumber.AU1x5508_InitComplete_Error
            Trace.TraceError("Error : " & wApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Stage Pre Test"
    ''' <summary>
    ''' Pre-Test stage
    ''' </summary>
    ''' <returns>A readyState object that contains the readyState and an informative message </returns>
    ''' <remarks>Verify the presence of a working-file, the presence of the tables clients and labels,  
    ''' check the integrity of the table clients and the funthionnality of the reports</remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' The checks run in a fixed order and the first ReadyState that is not Ok is returned, so
        ' later checks can assume the earlier ones held, for example that the database is open
        ' before its tables are queried.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oReadyState As AssignedUnit.ReadyState

        Try
            ' Execute common pre-Test tasks
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Activate current instance of the application
            ApplicationManager.Activate()

            ' Check if working-database exist
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine _
                (Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The expected path is the one Init opened: the personal folder combined with
            ' File_DestinationName_1, made absolute with GetFullPath.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check if the table clients is existing
            oReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), _
                                                Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                                                Me.Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check if database is in edit mode
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            ' IsInEditMode receives False as its second argument; like every other step here, a
            ' non-Ok result stops the remaining checks.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check the current mode
            oReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), _
                                                Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                                                Me.Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check if objets (fields) of the table clients are rights 
            oReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), _
                                                Me.tInitFieldTable, _
                                                Me.Resources, _
                                                "")
            ' The list captured in InitComplete is the reference the current fields are compared
            ' with, so PreTest depends on InitComplete having run on this instance; the last
            ' argument is passed as an empty string.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check if reports exist
            oReadyState = My.Component.PreTest.isLabelReportOK(Me.Resources.GetStringValue("var_reportLabel1_Name"), _
                                                  Me.Resources.GetStringValue("var_reportLabel2_Name"), _
                                                  Me.Resources)
            ' Both label report names are handed over together; Test later accepts whichever of
            ' the two it finds.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wApplicationException As Common.Exceptions.WindowsApplicationException
            wApplicationException = New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString _
                , ex)
            wApplicationException.ErrorNumber = enuExceptionNumber.AU1x5508_PreTest_Error
            Trace.TraceError("Error : " & wApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only when all checks returned Ok does the base PreTest supply the final state.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Stage Test"
    ''' <summary>
    ''' Test stage
    ''' </summary>
    ''' <returns>A readyState object that contains the readyState and an informative message </returns>
    ''' <remarks>Labels reports interrogation</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Declared outside the Try because the Finally block reads it to decide whether to close
        ' the report.
        Dim bReportOpen As Boolean
        Dim bReportBp As Boolean = False
        Dim oReport As Microsoft.Office.Interop.Access.Report
        ' Stays empty until a matching report is found; the Finally block treats an empty name as
        ' nothing opened and closes nothing.
        Dim sReportName As String = ""
        Dim sControlName1 As String = ""
        ' The ByRef result is replaced at once, so every return path, including the failing ones,
        ' reports through this fresh object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Vérif existence des Reports
            Dim bReportExist, bControl1, bControl5 As Boolean
            Dim s1, s2, s3, s4, s5 As String
            bReportExist = False
            ' The Reports container lists saved reports whether open or not. Names are compared in
            ' lower case and the loop does not stop at a match, so if both label reports exist,
            ' the one enumerated last is tested; its name is kept lowercased.
            For Each oContainer As Microsoft.Office.Interop.Access.Dao.Document In ApplicationManager.Application.CurrentDb.Containers("Reports").Documents
                If (oContainer.Name.ToLower = Me.Resources.GetStringValue("var_reportLabel1_Name").ToLower) Or (oContainer.Name.ToLower = Me.Resources.GetStringValue("var_reportLabel2_Name").ToLower) Then
                    bReportExist = True
                    sReportName = oContainer.Name.ToLower
                End If
            Next
            ' No matching report: the Html_Response_A message is set and the method returns
            ' without opening anything.
            If Not bReportExist Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérif si le report est déjà ouvert
            bReportOpen = False
            ' Application.Reports holds only open reports, so this records whether the user
            ' already had the report open; that decides below whether it is opened here, and in
            ' Finally whether it is closed here.
            For Each oReport In ApplicationManager.Application.Reports
                If oReport.Name.ToLower = sReportName.ToLower Then
                    bReportOpen = True
                    Exit For
                End If
            Next
            If Not bReportOpen Then
                ' Ouverture du report afin de tester les propriétés
                ApplicationManager.Application.DoCmd.OpenReport(sReportName, Microsoft.Office.Interop.Access.AcView.acViewDesign)
            End If
            ' Whether opened just now in design view or already open, the report is fetched by
            ' name for the property checks.
            oReport = ApplicationManager.Application.Reports(sReportName)

            '#1 vérif RecordSource
            If Not oReport.RecordSource.ToLower = Me.Resources.GetStringValue("var_tableClients_Name").ToLower Then
                ' RecordSource must name the clients table exactly, ignoring case; a query or SQL
                ' statement there fails with Html_Response_B.
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '#2 Compte les controles ds la section1
            If oReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Count <> 4 Then
                ' The placeholder #1 in the message is replaced by the actual count: a detail
                ' section with six controls yields the message with 6 in place of #1.
                result.Message = Me.Resources.GetStringValue("Html_Response_D").Replace("#1", oReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Count.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '#3 Compte les controles ds le report
            If oReport.Controls.Count <> 4 Then
                ' With four controls already in the detail section, a report total other than four
                ' means some other section holds controls; five controls overall, for instance,
                ' gives Html_Response_C.
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '#4 vérif des propriétés Name des controles ds Styles
            bReportBp = True
            ' Each detail control must be a TextBox whose name starts with the
            ' var_startControlText prefix, compared in lower case; the first control that breaks a
            ' rule stops the loop and leads to Html_Response_F.
            For Each oControl As Object In oReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls
                If Not TypeOf oControl Is Microsoft.Office.Interop.Access.TextBox Then
                    bReportBp = False
                    Exit For
                End If
                sControlName1 = CType(oControl, Microsoft.Office.Interop.Access.TextBox).Name
                If Not sControlName1.ToLower.StartsWith(Me.Resources.GetStringValue("var_startControlText").ToLower) Then
                    bReportBp = False
                    Exit For
                End If
                ' Replace strips every occurrence of the prefix, not only the leading one, and the
                ' remainder must be 2, 3, 4 or 5. With a prefix P, P3 leaves 3 and passes, while
                ' P6 leaves 6 and fails.
                If Not (sControlName1.ToLower.Replace(Me.Resources.GetStringValue("var_startControlText").ToLower, "") = "2") And Not (sControlName1.ToLower.Replace(Me.Resources.GetStringValue("var_startControlText").ToLower, "") = "3") And Not (sControlName1.ToLower.Replace(Me.Resources.GetStringValue("var_startControlText").ToLower, "") = "4") And Not (sControlName1.ToLower.Replace(Me.Resources.GetStringValue("var_startControlText").ToLower, "") = "5") Then
                    bReportBp = False
                    Exit For
                End If
            Next
            If Not bReportBp Then
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '#5 Vérif ControlSource
            ' variable tempon pour vérifier la source des champs
            Dim control1 As Object = oReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls(2)
            ' Controls(2) is the third control by position in the detail section, which need not
            ' be the one whose name ends in 4. Its ControlSource must equal = " " character for
            ' character, so =" " without the space fails here with Html_Response_E.
            If Not CType(control1, Microsoft.Office.Interop.Access.TextBox).ControlSource = "= "" """ Then
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                '#6 Vérif recordSource 
                s1 = CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "2"), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")
                ' s1, read just above, s2 and s4 have every space removed, so spacing does not
                ' matter in this first pass, while s3 is kept exactly as typed.
                s2 = CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "3"), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")
                s3 = CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "4"), Microsoft.Office.Interop.Access.TextBox).ControlSource
                s4 = CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "5"), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")

                ' Check 
                bControl1 = Not s1.ToLower = "=trim(" & Me.Resources.GetStringValue("var_fieldTitle_Name").ToLower & "&""""&" & Me.Resources.GetStringValue("var_fieldName_Name").ToLower & ")"
                ' This first pass accepts three forms for the suffix-2 control. With title
                ' resource [A] and name resource [B], =Trim([A] & " " & [B]) loses its spaces to
                ' =trim([a]&""&[b]) and matches the first form; =Trim([A]&[B]) matches the second;
                ' =" "&[A]&" "&[B] matches the third. Anything else gives Html_Response_J.
                If bControl1 And _
                    Not s1.ToLower = "=trim(" & Me.Resources.GetStringValue("var_fieldTitle_Name").ToLower & "&" & Me.Resources.GetStringValue("var_fieldName_Name").ToLower & ")" And _
                    Not s1.ToLower = "=""""&" & Me.Resources.GetStringValue("var_fieldTitle_Name").ToLower & "&""""&" & Me.Resources.GetStringValue("var_fieldName_Name").ToLower Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_J")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' The suffix-3 control must hold the address resource as is, or ="" then & then
                ' that name in brackets. Spaces were removed from s2, so with address resource X,
                ' =" " & [X] becomes =""&[x] and matches the second form.
                If Not s2.ToLower = Me.Resources.GetStringValue("var_fieldAddress_Name").ToLower And _
                    Not s2.ToLower = "=""""&" & "[" & Me.Resources.GetStringValue("var_fieldAddress_Name").ToLower & "]" Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_J")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


                ' s3 kept its spaces, so only the exact strings =" " and = " " pass; lower-casing
                ' changes nothing here because neither string contains letters.
                If s3.ToLower <> "="" """ And s3.ToLower <> "= "" """ Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_J")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' CBool on the resource string picks the expected order for the suffix-5 control:
                ' False expects the var_fieldTown_Name field before the var_fieldCp_Name field,
                ' True the reverse. Text that CBool cannot convert throws and ends as the Test
                ' error.
                If Not CBool(Me.Resources.GetStringValue("var_bOrder_CpTown")) Then
                    ' The same three accepted forms as for s1, with the Town field first.
                    bControl5 = Not s4.ToLower = "=trim(" & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "&""""&" & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower & ")"
                    If bControl5 And _
                        Not s4.ToLower = "=trim(" & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & _
                                         "&" & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower & ")" And _
                        Not s4.ToLower = "=""""&" & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "&""""&" & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower Then
                        result.Message = Me.Resources.GetStringValue("Html_Response_J")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    ' The same three accepted forms, with the Cp field first.
                    bControl5 = Not s4.ToLower = "=trim(" & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower & "&""""&" & _
                        Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & ")"
                    If bControl5 And _
                        Not s4.ToLower = "=trim(" & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower & "&" & _
                        Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & ")" And _
                        Not s4.ToLower = "=""""&" & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower & "&""""&" & _
                        Me.Resources.GetStringValue("var_fieldTown_Name").ToLower Then
                        result.Message = Me.Resources.GetStringValue("Html_Response_J")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If

                ' Second pass: the same two controls are now compared with their spacing kept,
                ' against an exact expression or an expected ending, so a source accepted above
                ' can still fail here with Html_Response_I.
                Dim sCompare1, sCompare2, sCompare3 As String

                ' With title [a] and name [b] this builds =trim([a] & " " & [b]), with single
                ' spaces around each &.
                sCompare1 = "=trim(" & Me.Resources.GetStringValue("var_fieldTitle_Name").ToLower & " & "" "" & " & Me.Resources.GetStringValue("var_fieldName_Name").ToLower & ")"

                If Not CBool(Me.Resources.GetStringValue("var_bOrder_CpTown")) Then
                    sCompare3 = "=trim(" & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & " & "" "" & " & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower & ")"
                Else
                    sCompare3 = "=trim(" & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower & " & "" "" & " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & ")"
                End If

                ' sCompare2 and s5 are expected endings, such as  & [a] & " " & [b]; whatever
                ' comes before them is accepted, for example a leading =" " term.
                sCompare2 = " & " & Me.Resources.GetStringValue("var_fieldTitle_Name").ToLower & " & "" "" & " & Me.Resources.GetStringValue("var_fieldName_Name").ToLower

                If Not CBool(Me.Resources.GetStringValue("var_bOrder_CpTown")) Then
                    s5 = " & " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & " & "" "" & " & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower
                Else
                    s5 = " & " & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower & " & "" "" & " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower
                End If


                ' s1 is read again with spaces kept and lowercased; it then loses the space before
                ' the title field and the space after =, so = Trim( [a] & " " & [b]) becomes
                ' =trim([a] & " " & [b]) and equals sCompare1.
                s1 = CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "2"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower
                s1 = s1.Replace(" " & Me.Resources.GetStringValue("var_fieldTitle_Name").ToLower, Me.Resources.GetStringValue("var_fieldTitle_Name").ToLower)
                s1 = s1.Replace("= ", "=")
                If Not CBool(Me.Resources.GetStringValue("var_bOrder_CpTown")) Then
                    ' s4 gets the same treatment, losing the space before whichever field the
                    ' order flag puts first.
                    s4 = CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "5"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower
                    s4 = s4.Replace(" " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower, Me.Resources.GetStringValue("var_fieldTown_Name").ToLower)
                    s4 = s4.Replace("= ", "=")
                Else
                    s4 = CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "5"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower
                    s4 = s4.Replace(" " & Me.Resources.GetStringValue("var_fieldCp_Name").ToLower, Me.Resources.GetStringValue("var_fieldCp_Name").ToLower)
                    s4 = s4.Replace("= ", "=")
                End If

                ' A control fails when it matches neither its exact expression nor, on its raw
                ' ControlSource, its expected ending. =Trim([A]&[B]) passed the first pass, but
                ' here it neither equals =trim([a] & " " & [b]) nor ends with  & [a] & " " & [b],
                ' so it gives Html_Response_I.
                If (Not s1.ToLower = sCompare1.ToLower And _
                    Not Microsoft.VisualBasic.Right(CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "2"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower, sCompare2.Length) = (sCompare2.ToLower)) Or _
                    (Not s4.ToLower = sCompare3.ToLower And _
                    Not Microsoft.VisualBasic.Right(CType(oReport.Controls(Me.Resources.GetStringValue("var_startControlText") & "5"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.ToLower, s5.Length) = (s5.ToLower)) Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_I")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            '#7 Vérif nombre de groupes
            Dim iCountGroup As Integer = Me.countGroupLevels(oReport)
            ' No group level gives Html_Response_G and two or more give Html_Response_H. A single
            ' level still fails with Html_Response_H when OrderByOn is set and OrderBy lists more
            ' than one field, detected by a comma.
            If iCountGroup = 0 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iCountGroup > 1 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' s'il y a 1 group level  vérif qu'il n'y a pas un tri sur des champs d'adresse (si tri alors group pas possible)
                If oReport.OrderBy.Contains(",") And oReport.OrderByOn Then
                    ' alors on ne verra pas la liste trion
                    result.Message = Me.Resources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            '#8 Vérif si sort sur un group level
            Dim bGroupLevel As Boolean = Me.hasControlSource(oReport.GroupLevel(0))
            If bGroupLevel Then
                ' Not binds tighter than And, and And tighter than Or, so this reads (group not on
                ' Cp And OrderBy not Cp) Or (group not on Cp And OrderBy <= Cp And OrderByOn off).
                ' Traced through: a group on the Cp field always passes; otherwise the report
                ' passes only when OrderBy equals the Cp field and OrderByOn is True. Here Cp
                ' means the resource lowercased with [ and ] removed.
                If Not (oReport.GroupLevel(0).ControlSource.ToLower = Me.Resources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "")) And Not (oReport.OrderBy.ToLower = Me.Resources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "")) Or Not (oReport.GroupLevel(0).ControlSource.ToLower = Me.Resources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "")) And (oReport.OrderBy.ToLower <= Me.Resources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "")) And Not (oReport.OrderByOn) Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                ' Without a readable group source, the sort alone must be on the Cp field and
                ' switched on.
                If Not (oReport.OrderBy.ToLower = Me.Resources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "")) Or oReport.OrderByOn = False Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only after every check above passed; this is the sole place Score is set.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wApplicationException As Common.Exceptions.WindowsApplicationException
            wApplicationException = New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString _
                , ex)
            wApplicationException.ErrorNumber = enuExceptionNumber.AU1x5508_Test_Error
            Trace.TraceError("Error : " & wApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wApplicationException
        Finally
            ' FIN : on ferme le report si besoin
            If Not sReportName = "" And Not bReportOpen Then
                ' Closes the report only when this method opened it: a name was found and the
                ' report was not open beforehand. acSaveYes saves any design changes, and because
                ' this sits in Finally it runs on every return and exception path.
                ApplicationManager.Application.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, sReportName, Microsoft.Office.Interop.Access.AcCloseSave.acSaveYes)
            End If
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other stages, this returns its own Ok state rather than the base Test result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Stage TestComplete"
    ''' <summary>
    ''' TestComplete stage
    ''' </summary>
    ''' <returns>A readyState object that contains the readyState and an informative message </returns>
    ''' <remarks>Restore user parameters, close the application, delete the working file</remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Closes the working database, restores the parameters PreInit saved in pioUserParameters,
        ' and then runs final tasks on the working folder; a non-Ok result from the common tasks
        ' stops before any of these.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Close the current application
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(CType(Me.Paths.FullPersonalPath(Me.Resources), String) _
                , Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Restore the user's parameters
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

            ' Copy files to MyReports folder and delete working folder
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wApplicationException As Common.Exceptions.WindowsApplicationException
            wApplicationException = New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString _
            , ex)
            wApplicationException.ErrorNumber = enuExceptionNumber.AU1x5508_TestComplete_Error
            Trace.TraceError("Error : " & wApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only after closing, restoring and the final
        ' tasks succeed.
        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Private"
    ''' <summary>
    ''' Compte les niveaux de groupe
    ''' </summary>
    Private Function countGroupLevels(ByVal oReport As Microsoft.Office.Interop.Access.Report) As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "countGroupLevels")
        Dim i As Integer
        Try
            i = 0

            ' Probes GroupLevel(0) to GroupLevel(9) in turn; reading a missing level throws, and
            ' the catch returns the index reached, which is the count. A report with one group
            ' reads level 0, sets i to 1, fails on level 1 and returns 1; if all ten reads
            ' succeed, the loop ends with i at 10.
            Do
                Dim oGroupLevel As Microsoft.Office.Interop.Access.GroupLevel = oReport.GroupLevel(i)
                i = i + 1
            Loop Until i > 9
            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            Return i
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            Return i
        End Try
    End Function

    ''' <summary>
    ''' Vérifie si un groupe a un control source
    ''' </summary>
    Private Function hasControlSource(ByVal ogroup As Microsoft.Office.Interop.Access.GroupLevel) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasControlSource")
        Try
            ' The value read is discarded. True means that reading ControlSource did not throw,
            ' and any exception, whatever its cause, is reported as False.
            Dim sControlSource As String = ogroup.ControlSource
            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlSource", "True")
            Return True
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlSource", "False")
            Return False
        End Try
    End Function
#End Region


#End Region

#Region "Enum"
    ''' <summary>
    ''' Exception numbers enum.
    ''' </summary>
    ''' <remarks>
    ''' for this class the numbers go from 2247244 to 2247249
    ''' </remarks>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each stage's general catch tags its wrapped exception with the matching member here, so
        ''' a logged number identifies the stage that failed.
        ''' </summary>
        AU1x5508_PreInit_Error = 2247244
        AU1x5508_Init_Error = 2247245
        AU1x5508_InitComplete_Error = 2247246
        AU1x5508_PreTest_Error = 2247247
        AU1x5508_Test_Error = 2247248
        AU1x5508_TestComplete_Error = 2247249
    End Enum
#End Region

End Class
