Option Explicit On
Option Strict On
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports MsAccess = Microsoft.Office.Interop.Access

''' <summary>
''' Class AssignedUnit
''' </summary>
Friend Class AU1x5405
    Inherits AssignedUnitModel

    '---------------------------------------------------------------------------
    '    Attributes
    '
    '---------------------------------------------------------------------------
    ''' <summary>
    ''' The pioUserParameters contains the initial user parameters values for 
    ''' this assigned unit
    ''' </summary>

    Dim pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Filled by InitComplete with the table's field names before the learner edits anything,
    ''' then passed to FieldTableOK in PreTest. Items are only ever added, so running
    ''' InitComplete twice on one instance would list every name twice.
    ''' </summary>
    Dim tInitFieldTable As MyListOfString = New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.MyListOfString

    '---------------------------------------------------------------------------
    ' Enum to define all exceptions thrown by this class
    '
    ' Each exception should use a unique number.
    ' The purpose of this number is to identify exception precisely.
    '---------------------------------------------------------------------------
    ''' <summary>
    ''' Used in each throw clause in this class
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        '''<summary>
        ''' Unexpected error at PreInit step
        ''' </summary>
        AU1x5405_PreInit_Error = 2247256
        '''<summary>
        ''' Unexpected error at Init step
        ''' </summary>
        AU1x5405_Init_Error = 2247257
        '''<summary>
        ''' Unexpected error at InitComplete step
        ''' </summary>
        AU1x5405_InitComplete_Error = 2247258
        '''<summary>
        ''' Unexpected error at PreTest step
        ''' </summary>
        AU1x5405_PreTest_Error = 2247259
        '''<summary>
        ''' Unexpected error at Test step
        ''' </summary>
        AU1x5405_Test_Error = 2247260
        '''<summary>
        ''' Unexpected error at TestComplete step
        ''' </summary>
        AU1x5405_TestComplete_Error = 2247261
    End Enum

    '---------------------------------------------------------------------------
    '    Services
    '---------------------------------------------------------------------------
    ''' <summary>
    ''' Get the identifier of the class
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property


    ''' <summary>
    ''' Define paths instance
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            ' Shadows hides the base Paths, so code that reaches this object through the base
            ' type gets the base property, not this one.
            pioPaths = value
        End Set
        Get
            ' CType throws InvalidCastException if pioPaths holds anything other than a
            ' Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
    End Property

    ''' <summary>
    ''' Execute the PreInit step
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Begin of the method
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Checks if the application required is installed
            Dim lioReadyState As AssignedUnit.ReadyState

            ' When the application check is not Ok, that state is returned at once.
            ' CommonTasks, SaveParamUser and MyBase.PreInit are then skipped, and
            ' pioUserParameters stays Nothing.
            lioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If

            'Performs tasks that the PreInit step has to run Foreach assigned unit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save initial user parameters values
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Performs tasks that the PreInit step has to run
            '------------------------------------------------          
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Transmit exception to upper layer
            Throw

        Catch ex As Exception
            ' Any exception not already a WindowsApplicationException is wrapped here with
            ' this step's number. A WindowsApplicationException is rethrown as is, so it keeps
            ' the number set where it was raised.
            Dim lo2ndEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lo2ndEx.ErrorNumber = enuExceptionNumber.AU1x5405_PreInit_Error

            Trace.TraceError("Error : " & lo2ndEx.ToString)
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")


            'Transmit exception to upper layer
            Throw lo2ndEx
        End Try

        'End of this method
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only on the success path, because every early return skips the base step.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Execute the Init step
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Begin of the method
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim lioFileInfos As PluginComponent.FileInfos
        Dim lioFolders As PluginComponent.FolderInfos

        Try
            'Performs tasks that the Init step has to run
            '------------------------------------------------
            lioFolders = New PluginComponent.FolderInfos

            lioFolders.SourceFolder = Paths.SourceFilePath

            lioFolders.DestinationFolder = Paths.FullPersonalPath(Resources)


            ' The same File_DestinationName_1 key is read again when opening, checking and
            ' closing the copy. All these reads must name the same file.
            lioFileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            lioFolders.FileInfosList.Add(lioFileInfos)

            ' Copy source file to personal dir
            PluginComponent.FileSystem.FileCopy(lioFolders)

            ' The copy in the personal folder is opened, never the source, so the learner's
            ' edits do not touch the source file. GetFullPath turns a relative personal path
            ' into an absolute one.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(lioFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Transmit exception to upper layer
            Throw

        Catch ex As Exception
            Dim lo2ndEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lo2ndEx.ErrorNumber = enuExceptionNumber.AU1x5405_Init_Error

            Trace.TraceError("Error : " & lo2ndEx.ToString)
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'Transmit exception to upper layer
            Throw lo2ndEx
        Finally
            ' Finally also runs on success before MyBase.Init. It only drops the local
            ' references.
            lioFileInfos = Nothing
            lioFolders = Nothing
        End Try

        'End of this method
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Execute the InitComplete step
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Begin of the method
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim lioDb As MsAccess.Dao.Database
        Try
            'Performs tasks that the InitComplete step has to run
            '------------------------------------------------
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(MsAccess.AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)
            ' The report must stay open in design view. Application.Reports lists only open
            ' reports, and Test looks the report up there by name.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), MsAccess.AcView.acViewDesign)
            lioDb = My.Component.ApplicationManager.Application.CurrentDb

            ' This copies the table's field names as they are before the learner works, so
            ' PreTest can compare them with the current ones. A missing table raises here and
            ' is reported as an InitComplete error. The Count bound is read once, when the
            ' loop starts.
            For i As Integer = 0 To lioDb.TableDefs.Item(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(lioDb.TableDefs.Item(Resources.GetStringValue("Var_Table")).Fields.Item(i).Name)
            Next

        Catch ex As WindowsApplicationException
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Transmit exception to upper layer
            Throw

        Catch ex As Exception
            ' This uses the same wording as the Init step, so only ErrorNumber tells the two
            ' steps apart.
            Dim lo2ndEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lo2ndEx.ErrorNumber = enuExceptionNumber.AU1x5405_InitComplete_Error

            Trace.TraceError("Error : " & lo2ndEx.ToString)
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")


            'Transmit exception to upper layer
            Throw lo2ndEx
        Finally
            lioDb = Nothing
        End Try

        'End of this method
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Execute the PreTest step
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Begin of the method
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim lioReadyState As AssignedUnit.ReadyState

            ' Each check below returns its own non-Ok state unchanged, so the first failing
            ' check decides what is reported. The order matters: the open database is checked
            ' before its objects, and the objects are checked for existence before being
            ' checked as open or active.
            lioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'Performs tasks if necessary
            '------------------------------------------------
            My.Component.ApplicationManager.Activate()

            'Check if destination db is open
            lioReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'Check if db contain objects to work
            lioReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable, Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If


            lioReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'Check if objects open
            lioReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'Check if objects activate
            lioReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            lioReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If


            lioReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable, Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            lioReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            lioReadyState = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' The section count is passed as the literal 7.
            lioReadyState = My.Component.PreTest.countSectionsReportOK(Resources.GetStringValue("Var_Report"), 7, CType(Resources, V1.ResourceManager))
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            lioReadyState = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), MsAccess.AcSection.acFooter, Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' This depends on tInitFieldTable having been filled by InitComplete. If that step
            ' never ran, the list is empty.
            lioReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If


        Catch ex As WindowsApplicationException
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Transmit exception to upper layer
            Throw

        Catch ex As Exception
            Dim lo2ndEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lo2ndEx.ErrorNumber = enuExceptionNumber.AU1x5405_PreTest_Error

            Trace.TraceError("Error : " & lo2ndEx.ToString)
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")


            'Transmit exception to upper layer
            Throw lo2ndEx
        End Try
        ' This is reached only when every check above was Ok. Only then does the base PreTest
        ' run.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'End of this method
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Execute the current assigned unit testing
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState


        'Begin of the method
        Dim lioReport As MsAccess.Report = Nothing

        Dim lioCommonTools As Tools.Common = New Tools.Common

        Dim bPresenceText As Boolean = False
        Dim bPresenceButton As Boolean = False

        ' A new Result is assigned before the Try, so the caller always receives a fresh
        ' object, even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Performs tasks that the Test step has to run
            '------------------------------------------------

            lioReport = My.Component.ApplicationManager.Application.Reports.Item(Resources.GetStringValue("Var_Report"))

            ' If the header has no controls, the loop does not run and both flags stay False,
            ' which leads to Html_Response_A. If the report has no header section, Section
            ' raises an error, which is reported as a Test error.
            For iCountControls = 0 To lioReport.Section(MsAccess.AcSection.acHeader).Controls.Count - 1
                ' The cast to Label below runs only for controls where getControlType gives
                ' 100.
                If lioCommonTools.getControlType(CType(lioReport.Section(MsAccess.AcSection.acHeader).Controls.Item(iCountControls), MsAccess.Control)) = 100 Then
                    ' Both sides are lowercased, so the match ignores case. For example,
                    ' "Sales" matches "SALES". Spaces and punctuation must still be exactly
                    ' the same.
                    If CType(lioReport.Section(MsAccess.AcSection.acHeader).Controls.Item(iCountControls), MsAccess.Label).Caption.ToLower = Resources.GetStringValue("Var_Text").ToLower Then
                        bPresenceText = True
                    End If
                End If

                ' A single header control with type code 109 is enough to set the flag. It is
                ' tested for every control, independently of the label test above.
                If lioCommonTools.getControlType(CType(lioReport.Section(MsAccess.AcSection.acHeader).Controls.Item(iCountControls), MsAccess.Control)) = 109 Then
                    bPresenceButton = True
                End If
            Next


            'Result(s) of the current assigned unit testing
            '------------------------------------------------

            If bPresenceButton = True Then
                result.Message = Resources.GetStringValue("Html_Response_B")

                'Log End Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' A failed exercise still returns Ok. The outcome is carried only by
                ' result.Message, and Score is left as the new Result set it.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If bPresenceText = False Then
                result.Message = Resources.GetStringValue("Html_Response_A")

                'Log End Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' The score is set to 100 only when the expected text is present and no type-109
            ' control was found.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Log End Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Transmit exception to upper layer
            Throw
        Catch ex As Exception
            Dim lo2ndEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lo2ndEx.ErrorNumber = enuExceptionNumber.AU1x5405_Test_Error

            Trace.TraceError("Error : " & lo2ndEx.ToString)
            'Log End Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")


            'Transmit exception to upper layer
            Throw lo2ndEx
        Finally
            lioReport = Nothing
            lioCommonTools = Nothing
        End Try

        'End of this method
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Execute the TestComplete step
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Begin of the method
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Performs tasks that are common for all assigned units
            Dim lioReadyState As AssignedUnit.ReadyState

            ' When CommonTasks is not Ok, the working file is not closed and the user
            ' parameters are not restored.
            lioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log end Of The method
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If
            'Performs tasks that the TestComplete step has to run
            '------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            'Restore user parameters

            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Performs tasks that the TestComplete step has to run
            '------------------------------------------------          

            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Transmit exception to upper layer
            Throw

        Catch ex As Exception
            Dim lo2ndEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lo2ndEx.ErrorNumber = enuExceptionNumber.AU1x5405_TestComplete_Error

            Trace.TraceError("Error : " & lo2ndEx.ToString)
            'Log end Of The method
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


            'Transmit exception to upper layer
            Throw lo2ndEx
        End Try

        'End of this method
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
