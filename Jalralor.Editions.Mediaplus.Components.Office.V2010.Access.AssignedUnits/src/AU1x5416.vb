' Runs one staged Access exercise inside the AssignedUnitModel lifecycle. PreInit validates the
' application and saves user parameters, Init copies the exercise database into the personal
' folder and opens it, and InitComplete opens the report in design view and records the table's
' field names. PreTest then runs a chain of readiness checks, Test grades the report header label,
' and TestComplete closes the working file and restores the saved parameters. pioUserParameters
' carries state from PreInit to TestComplete, and tInitFieldTable carries state from InitComplete
' to PreTest, so the phases must run in this order.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Friend Class AU1x5416
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Set by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returns early or throws before SaveParamUser runs.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled by InitComplete with the table's field names and later compared by FieldTableOK in
    ''' PreTest. InitComplete only appends to it and never clears it.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString()

    Public Overloads Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Supplies SourceFilePath for PreInit and Init, and FullPersonalPath for the working copy used
    ''' in Init, PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Enumerations"


    ''' <summary>
    ''' Holds one error number per lifecycle phase. Each value is assigned to ErrorNumber only when
    ''' that phase wraps an exception that is not already a WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5416_PreInit_Error = 2247339
        AU1x5416_Init_Error = 2247340
        AU1x5416_InitComplete_Error = 2247341
        AU1x5416_PreTest_Error = 2247342
        AU1x5416_Test_Error = 2247343
        AU1x5416_TestComplete_Error = 2247344

    End Enum
#End Region


#Region "Preinit"

    ''' <summary>
    ''' PreInit : Overrided method which is called in the preinit zone of assignedunit
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim ioReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' If the application is not valid, its non-Ok state is returned as is. No setup runs
            ' and MyBase.PreInit is not reached.
            ioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' The parameters are captured after CommonTasks and kept in the field so TestComplete
            ' can restore them. FinalTasks receives the same object.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch exWinApp As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' the error number set deeper down is kept. Only the closing trace is added.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and logged before it is
            ' rethrown. The original exception is kept as the inner exception.
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x5416_PreInit_Error
            Trace.TraceError("Error : " & exWinApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWinApp

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only after every step above has succeeded.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Init : Overrided method which is called in the Init zone of assignedunit
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim ioFolderInfos As Base.Component.FolderInfos
        Dim ioFileInfos As Base.Component.FileInfos
        Try


            ' Builds a one-file copy job from the source folder into the user's personal folder.
            ' The file is copied from the name under File_SourceName_1 to the name under
            ' File_DestinationName_1.
            ioFolderInfos = New Base.Component.FolderInfos
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)
            ioFileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ioFolderInfos.FileInfosList.Add(ioFileInfos)

            Base.Component.FileSystem.FileCopy(ioFolderInfos)

            ' Opens the copy just made, writable, with an empty password. Combine joins the
            ' destination folder and file name, and GetFullPath makes the result absolute. For
            ' example, folder "D:\Work" and name "base.accdb" give "D:\Work\base.accdb".
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), ReadOnlyPar:=False, CurrentDatabasePassword:="")

            ' FinalTasks runs only after the database is open.
            My.Component.Init.FinalTasks(Resources)

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw


        Catch ex As Exception
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x5416_Init_Error
            Trace.TraceError(String.Concat("Error : ", exWinApp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWinApp
        Finally
            ' The Finally block drops both references on success and on failure alike.
            ioFileInfos = Nothing
            ioFolderInfos = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region "Initcomplete"
    ''' <summary>
    ''' InitComplete : Overrided method which is called in the InitComplete zone of assignedunit
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim iodb As Microsoft.Office.Interop.Access.Dao.Database
        Try


            ' Selects the report in the database window, then opens it in design view. The report
            ' is therefore already open when PreTest checks whether it is opened and activated,
            ' and when Test reads it from the Reports collection.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, _
                      Resources.GetStringValue("Var_Report"), InDatabaseWindow:=True)

            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), _
                                   Microsoft.Office.Interop.Access.AcView.acViewDesign)


            ' The field list is read here, before PreTest, so it serves as the baseline that
            ' FieldTableOK compares against.
            iodb = My.Component.ApplicationManager.Application.CurrentDb()

            ' The loop runs from 0 to Count - 1, so a table with 3 fields adds the names at
            ' indexes 0, 1 and 2. The table is looked up by name again on each pass.
            For iCpt As Integer = 0 To iodb.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(iodb.TableDefs(Resources.GetStringValue("Var_Table")).Fields(iCpt).Name)
            Next

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x5416_InitComplete_Error
            Trace.TraceError("Error : " & exWinApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWinApp
        Finally

            ' Releases the Database reference whether the loop finished or threw.
            iodb = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region
    ''' <summary>
    ''' PreTest : Overrided method which is called in the PreTest zone of assignedunit
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim ioReadyState As ReadyState
        Try


            ' Each check returns its non-Ok state at once and stops the chain. The order matters:
            ' the database must be open before its objects are checked, an object must exist
            ' before its open and active state is checked, and the header section and label must
            ' exist before the label text is read.
            ioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Brings the Access application forward before the state checks run against it.
            My.Component.ApplicationManager.Activate()

            ' The path is built the same way as in Init, so the check targets the file Init
            ' opened.
            ioReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), _
                        Me.Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If


            'Verify if the object mode is ok
            ioReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Verify if the object mode is ok
            ioReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Verify the content of the report :
            ioReadyState = My.Component.PreTest.SourceReportOK(Me.Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acHeader, Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ' Looks for the label by name in the header section, which isReportSectionExist
            ' confirmed on the line before.
            ioReadyState = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acHeader, Resources.GetStringValue("Var_LabelName"), Microsoft.Office.Interop.Access.AcControlType.acLabel, Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.TextLabelOK(Resources.GetStringValue("Var_Report"), 1, Resources.GetStringValue("Var_LabelName"), Resources.GetStringValue("Var_LabelText"), Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Compares the current table against the names InitComplete recorded, so InitComplete
            ' must have run on this same instance.
            ioReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x5416_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", exWinApp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWinApp

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' The base PreTest is reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

#Region "Test"

    ''' <summary>
    ''' Test : Overrided method which is called in the Test zone of assignedunit
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Replaces the caller's Result on every call, including the early-return paths. Score is
        ' set only on the pass path.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim ioObjectReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim ioObjectSection As Microsoft.Office.Interop.Access.Section = Nothing
        Dim ioObjectLabel As Microsoft.Office.Interop.Access.Label = Nothing


        Try

            ' Reports finds only open reports, which InitComplete and the isObjectOpened check in
            ' PreTest provide for.
            ioObjectReport = My.Component.ApplicationManager.Application.Reports(Resources.GetStringValue("Var_Report"))
            ioObjectSection = ioObjectReport.Section(Microsoft.Office.Interop.Access.AcSection.acHeader)

            ioObjectLabel = ioObjectSection.Controls(Resources.GetStringValue("Var_LabelName"))

            ' A leading space is checked before alignment, so " Title" gives response A even when
            ' the alignment is correct. Every graded outcome returns Ok, and the Finally block
            ' still clears the references.
            If ioObjectLabel.Caption.StartsWith(" ") Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(enuReadyState.Ok)
            End If
            ' Any TextAlign other than 2 gives response B. For example, caption "Title" with
            ' TextAlign 1 reaches this branch.
            If ioObjectLabel.TextAlign <> 2 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(enuReadyState.Ok)
            End If

            ' Reached only when the caption has no leading space and TextAlign equals 2.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x5416_Test_Error
            Trace.TraceError(String.Concat("Error : ", exWinApp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWinApp

        Finally
            ioObjectReport = Nothing
            ioObjectSection = Nothing
            ioObjectLabel = Nothing
        End Try
        ' Traced with "Ok" only on the full-score path. The early returns trace their response key
        ' instead.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return (New ReadyState(enuReadyState.Ok))

    End Function

#End Region

#Region "Testcomplete"

    ''' <summary>
    ''' TestComplete : Overrided method which is called in the TestComplete zone of assignedunit
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim ioReadyState As ReadyState
        Try


            ' A non-Ok state here skips closing, restoring and the final tasks.
            ioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Closes the working copy at the personal path used by Init. Here the path is combined
            ' without GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), _
                                  Resources.GetStringValue("File_DestinationName_1")))

            ' Puts back the user parameters that PreInit saved. It must run after the working file
            ' is closed and before finalTasks.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            ' Receives the same destination file name that Init copied and opened.
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x5416_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", exWinApp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWinApp

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete is reached only after cleanup has succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region
End Class
