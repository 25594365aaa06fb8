' Runs one Access exercise through the assigned-unit phases, each of which logs entry and exit and
' wraps unexpected errors with a phase-specific number. PreInit checks the application and saves
' the user's settings, Init copies the exercise database into the personal folder and opens that
' copy, and InitComplete opens the report in design view and records the table's field names.
' PreTest runs a chain of checks and returns the first one that is not Ok; Test then grades which
' labels of the report's first group header are selected. TestComplete closes the working copy and
' restores the settings saved in PreInit. The phases must run in this order, because
' pioUserParameters flows from PreInit to TestComplete and tInitFieldTable flows from InitComplete
' to PreTest.
Imports System.Reflection
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.EnumManagement
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports MsAccess = Microsoft.Office.Interop.Access
Imports Dao = Microsoft.Office.Interop.Access.Dao


Class AU1x5420 : Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, stored on the WindowsApplicationException built in that phase's
    ''' generic Catch so a failure can be traced to its phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5420_PreInit_Error = 2247369
        AU1x5420_Init_Error = 2247370
        AU1x5420_InitComplete_Error = 2247371
        AU1x5420_PreTest_Error = 2247372
        AU1x5420_Test_Error = 2247373
        AU1x5420_TestComplete_Error = 2247374
    End Enum

#Region "Attributes"

    ''' <summary>
    ''' Assigned in PreInit only after the application check passes, and handed back to
    ''' RestoreParamUser in TestComplete; if PreInit returned early or threw, it is still Nothing at
    ''' that point.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Field names of the exercise table in TableDefs order, appended in InitComplete and compared
    ''' by FieldTableOK in PreTest to detect fields that were added, removed or renamed.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString

#End Region

#Region "Propriétés"

#Region "Interfaces contracts"

#Region "Graphic Interface"
    ''' <summary>
    ''' Builds a Guid with the parameterless constructor on every call instead of reading a stored
    ''' value, so each call yields the same value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim valueGuid As New System.Guid
            Return valueGuid
        End Get
    End Property
#End Region

#End Region

#Region "Protected"
    ''' <summary>
    ''' Wraps pioPaths; SourceFilePath locates the original exercise files and
    ''' FullPersonalPath(Resources) the folder holding the working copy used by Init, PreTest and
    ''' TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#End Region

#Region "Méthodes"

#Region "Interfaces contracts"

#Region "Assigned Unit"

#Region "Phases"

#Region "PreInit"
    ''' <summary>
    ''' Returns early with the non-Ok state when the application is not valid, so CommonTasks,
    ''' SaveParamUser and FinalTasks only run against a valid application.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            'Check if the application is valid.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' Runs before SaveParamUser, so the saved parameters reflect the application after the
            ' common preparation.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save the Parameters of the user
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

            ' Receives the parameters just saved, so it must stay after SaveParamUser.
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch exp As WindowsApplicationException
            ' Exceptions already of this type are rethrown with Throw, which keeps their stack and
            ' error number; only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The wrapped exception keeps the original as InnerException, and the full text is
            ' written to the trace log before it is thrown.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5420_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exp
        End Try

        ' Only reached when every step succeeded; the base class then supplies the returned state.
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise database from the source folder into the personal folder and opens the
    ''' copy, so the user never works on the original file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos

        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            ' Source and destination file names both come from resources, so the copy may be
            ' renamed; the same destination key is reused in PreTest and TestComplete to rebuild
            ' the path.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the open below, since the database that is opened is the
            ' one in the destination folder.
            Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' GetFullPath turns the combined folder and file name into an absolute path; False
            ' opens the database in shared mode and the empty string is the password argument.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Resources)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5420_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exp
        Finally
            ' Releases the helper objects whether or not the copy and open succeeded.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Puts the report named by Var_Report into design view and captures the table's field list as
    ''' the reference for later checks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Dim oDB As Dao.Database

        Try
            ' True makes Access select the report in the database window before it is opened.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(MsAccess.AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)

            ' Opening in design view places the report in the Application.Reports collection,
            ' which only holds open reports and is where Test reads the controls' selection state.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), MsAccess.AcView.acViewDesign)

            ' For a table with three fields, indices 0 to 2 run and the three names are added in
            ' that order.
            oDB = My.Component.ApplicationManager.Application.CurrentDb
            For i As Integer = 0 To oDB.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                ' The TableDefs lookup by name is repeated for each field; a missing table raises
                ' an error that is wrapped as the InitComplete error.
                tInitFieldTable.Add(oDB.TableDefs(Resources.GetStringValue("Var_Table")).Fields(i).Name)
            Next

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5420_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exp
        Finally
            oDB = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Each check returns its state at once when it is not Ok, so later checks assume the earlier
    ''' ones passed: the database is the working copy, the report exists and is open and active, and
    ''' nothing is being edited.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            'Renvoyer le paramètrage de l'utilisateur par défaut 
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Brings Access to the front before the state checks are made on the open database.
            My.Component.ApplicationManager.Activate()

            'Check if the target is correcting opened
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check if it exists a Table in the Source DataBase
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check if it exists a Report in the Target DataBase
            'et si ouvert en mode ND
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            ' The report must still be open, since Test reads it through the Reports collection.
            oReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            ' Requires the report to be the active object, which is where the user's selection is
            ' made.
            oReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Control if the current database is not in edit mode
            oReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' On vérifie que la Table et le Report peuvent être en mode Design

            'Check Mode of the Table in the Destination DataBase
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            'Check Mode of the Report in the Destination DataBase
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Compares the report with the table by name, so it runs only after both objects were
            ' found and their mode was checked.
            oReadyState = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check if it exists a Section in the Report
            oReadyState = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check if it exists a "Label1" in the group header of the Report
            oReadyState = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, Resources.GetStringValue("Var_Label1Name"), MsAccess.AcControlType.acLabel, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check if it exists a "Label2" in the group header of the Report
            oReadyState = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, Resources.GetStringValue("Var_Label2Name"), MsAccess.AcControlType.acLabel, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check if it exists a "Label3" in the group header of the Report
            oReadyState = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, Resources.GetStringValue("Var_Label3Name"), MsAccess.AcControlType.acLabel, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check if it exists a "Label4" in the group header of the Report
            oReadyState = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, Resources.GetStringValue("Var_Label4Name"), MsAccess.AcControlType.acLabel, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check if it exists the same fields in the Table
            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5420_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' The returned ReadyState is Ok on every graded path; the answer itself is carried in
    ''' result.Message and result.Score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oReport As MsAccess.Report = Nothing
        Dim oSection As MsAccess.Section = Nothing
        Dim oLabel As MsAccess.Label = Nothing
        Dim i As Integer = 0
        Dim boxLabel1_OK As Boolean = False
        Dim boxLabel2_OK As Boolean = False
        Dim boxLabel3_OK As Boolean = False
        Dim boxLabel4_OK As Boolean = False

        ' A fresh Result replaces whatever the caller passed in, so Score keeps its default unless
        ' the answer is correct.
        result = New Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Indexing Reports by name raises an error if the report is no longer open, which is
            ' wrapped as the Test error.
            oReport = My.Component.ApplicationManager.Application.Reports(Resources.GetStringValue("Var_Report"))

            oSection = oReport.Section(MsAccess.AcSection.acGroupLevel1Header)

            ' Indexing Controls by name raises an error if the first label is missing from the
            ' group header.
            oLabel = oSection.Controls(Resources.GetStringValue("Var_Label1Name"))

            ' i counts every selected control in the section, labels or not, while each flag is
            ' set only when a selected label's name matches, ignoring case. Example: the four
            ' labels plus one text box selected gives four True flags and i = 5.
            For j As Integer = 0 To oSection.Controls.Count - 1
                If Me.isControlSelected(oSection.Controls(j)) Then
                    If TypeOf oSection.Controls(j) Is MsAccess.Label Then
                        If CType(oSection.Controls(j), MsAccess.Label).Name.ToLower = Resources.GetStringValue("Var_Label1Name").ToLower Then
                            boxLabel1_OK = True
                        End If
                        If CType(oSection.Controls(j), MsAccess.Label).Name.ToLower = Resources.GetStringValue("Var_Label2Name").ToLower Then
                            boxLabel2_OK = True
                        End If
                        If CType(oSection.Controls(j), MsAccess.Label).Name.ToLower = Resources.GetStringValue("Var_Label3Name").ToLower Then
                            boxLabel3_OK = True
                        End If
                        If CType(oSection.Controls(j), MsAccess.Label).Name.ToLower = Resources.GetStringValue("Var_Label4Name").ToLower Then
                            boxLabel4_OK = True
                        End If
                    End If
                    i = i + 1
                End If
            Next


            'Check if the controls are selected in the group header of the report
            If boxLabel1_OK = False Or boxLabel2_OK = False Or boxLabel3_OK = False Or boxLabel4_OK = False Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf i <> 4 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Exactly the four labels and nothing else are selected, the only case that sets a
                ' score.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5420_Test_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exp
        Finally
            oReport = Nothing
            oSection = Nothing
            oLabel = Nothing
        End Try

        ' Reached only from the full-score branch, since the other two branches return earlier.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Runs the common tasks, closes the working copy and restores the user's settings, returning
    ''' early if the common tasks do not report Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' Renvoyer le paramètrage de l'utilisateur par défaut
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' The path is rebuilt from the personal folder and destination name used in Init,
            ' without GetFullPath here.
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Uses the parameters saved in PreInit; nothing else in this class assigns them.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Gets the paths and the destination file name so it can act on the same working copy.
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5420_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#End Region

#End Region

#End Region

#Region "Privées"

#Region "Méthodes"

    ''' <summary>
    ''' Reads the control's InSelection property by late binding through reflection, converts the
    ''' value to text and then to Boolean, so "True" becomes True.
    ''' </summary>
    Private Function isControlSelected(ByVal oControl As Object) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isControlSelected")
        Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "isControlSelected", "True")
            ' The trace above records "True" before the value is read, so the log does not show
            ' the actual result.
            Return CBool(oControl.GetType.InvokeMember("InSelection", BindingFlags.GetProperty, Nothing, oControl, New Object() {}).ToString)
        Catch ex As Exception
            ' Any failure, such as an object without InSelection or text that does not convert to
            ' Boolean, counts as not selected.
            TraceHelp.FinTrace(Me.GetType.ToString(), "isControlSelected", "False")
            Return False
        End Try
    End Function

#End Region


#End Region

#End Region
End Class
