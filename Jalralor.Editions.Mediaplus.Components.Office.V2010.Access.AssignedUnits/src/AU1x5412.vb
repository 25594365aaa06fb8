' Drives one assigned unit against Microsoft Access through six overridden phases. PreInit checks
' the application and saves user parameters. Init copies a source database into the personal
' folder and opens the copy. InitComplete opens the configured report in design view and records
' the configured table's field names. PreTest runs an ordered chain of checks, Test compares the
' report header height with a resource value to fill the result, and TestComplete closes the
' working copy and restores the saved parameters. Every phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with a phase-specific error number.
Imports System
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Inherits the phase flow from AssignedUnitModel. On success, each override except Test ends by
''' returning the matching base method's result; Test builds its own ReadyState instead.
''' </summary>
Friend Class AU1x5412
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Holds the user parameters that SaveParamUser captures in PreInit and that TestComplete hands
    ''' back to RestoreParamUser. It stays Nothing when PreInit returns early because the
    ''' application check failed.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Field names of the Var_Table table, appended in InitComplete and passed to FieldTableOK in
    ''' PreTest. InitComplete must run before PreTest for the list to hold anything. The list is
    ''' never cleared, so a second InitComplete call appends the same names again.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' The default Guid of the class
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' One error number per phase. It is set on the WindowsApplicationException that wraps an
    ''' unexpected error, so the failing phase can be told from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5412_PreInit_Error = 2247308        ' ****** Exception number 1 ******
        AU1x5412_Init_Error = 2247309
        AU1x5412_InitComplete_Error = 2247310
        AU1x5412_PreTest_Error = 2247311
        AU1x5412_Test_Error = 2247312
        AU1x5412_TestComplete_Error = 2247313
    End Enum


    ''' <summary>
    ''' Shadows the base member to expose the Access-specific Paths type over the pioPaths field.
    ''' Init, PreTest and TestComplete all build the working file path from this same object.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' First function executed
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As ReadyState

            ' When the application check is not ok, this state is returned at once. The common
            ' tasks are skipped and the user parameters are not saved.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Runs after CommonTasks and before finalTasks, because finalTasks receives the
            ' parameters saved here.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            My.Component.PreInit.finalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exPI As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exPI.ErrorNumber = enuExceptionNumber.AU1x5412_PreInit_Error
            Trace.TraceError("Error : " & exPI.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exPI
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base class result becomes the phase result only when every step above succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialize targets, and other actions required
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos

        Try
            ' Copie fichier Access 
            oFolderInfos = New FolderInfos
            ' Copies File_SourceName_1 from the source folder into the personal folder as
            ' File_DestinationName_1, so the database opened below is the copy, not the source
            ' file.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Opens the copy non-exclusively, as the second argument is False. The path is
            ' Path.Combine of the destination folder and file name, made absolute: for a folder D
            ' and a name F this gives D\F, resolved against the current directory when D is
            ' relative. PreTest and TestComplete rebuild this path from the same resource key.
            ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False)

            ' order of final task.
            My.Component.Init.finalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exPI As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exPI.ErrorNumber = enuExceptionNumber.AU1x5412_Init_Error
            Trace.TraceError("Error : " & exPI.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exPI
        Finally
            ' Drops the copy descriptors whether or not the copy and open succeeded.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim oIndex As Integer
        Dim Db As Microsoft.Office.Interop.Access.Dao.Database

        Try
            ' Selects the report in the database window, then opens it in design view. Test later
            ' looks it up in the Reports collection, which in Access holds only open reports.
            ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)
            ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), AcView.acViewDesign)
            ' The For bound is evaluated once, so the field count is read a single time. Each
            ' iteration looks up the table definition by name again.
            Db = ApplicationManager.Application.CurrentDb

            For oIndex = 0 To Db.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(Db.TableDefs(Resources.GetStringValue("Var_Table")).Fields(oIndex).Name)
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exPI As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exPI.ErrorNumber = enuExceptionNumber.AU1x5412_InitComplete_Error
            Trace.TraceError("Error : " & exPI.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exPI
        Finally
            ' Releases the DAO database reference; the recorded names remain in tInitFieldTable.
            Db = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' DI: Deliverables identification.
    ''' Execute first line of code that must be able to recognize the solution.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As ReadyState

            ' Each check below returns its non-ok state at once, so later checks assume the
            ' earlier ones passed. The database must be open before objects are looked up, and the
            ' report must exist before it is tested for being open, activated or in the expected
            ' view.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Brings the Access application forward before its state is checked.
            ApplicationManager.Activate()


            ' Rebuilds the path that Init opened, so a change to File_DestinationName_1 or to the
            ' personal path affects both phases.
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Table exist ?
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Report exist ?
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Test open Report.
            oReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Table in creation mode.
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Report in design mode.
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Test table source of report.
            oReadyState = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Test Header
            oReadyState = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), AcSection.acHeader, Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Test Field 
            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exPI As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exPI.ErrorNumber = enuExceptionNumber.AU1x5412_PreTest_Error
            Trace.TraceError("Error : " & exPI.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exPI
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    '''  Test the AssignedUnit
    ''' </summary>
    ''' <param name="result">Result of the test. The score and a message can be affected.</param>
    ''' <returns>The ReadyState of the AssignedUnit see the class readyState</returns>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        '    ' ****************  Init Variable ****************
        Dim objReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim objSection As Microsoft.Office.Interop.Access.Section = Nothing
        Dim oCommon As New Tools.Common
        Dim oHeight As Single = 0

        ' A fresh Result replaces whatever the caller passed in, so the caller sees only values
        ' set by this method.
        result = New Result
        '    ' ****************  Test ****************
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Looking up the report by name in Reports needs it to be open, as InitComplete left
            ' it. Otherwise the access error is wrapped with the Test number.
            objReport = ApplicationManager.Application.Reports(Resources.GetStringValue("Var_Report"))
            objSection = objReport.Section(AcSection.acHeader)

            ' The expected height comes from Var_Height_Cm when the current region is metric and
            ' from Var_Height_Pouce otherwise. Either value passes through convertDecimalSeparator
            ' before being stored as a Single.
            If Globalization.RegionInfo.CurrentRegion.IsMetric Then
                oHeight = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_Height_Cm"))
            Else
                oHeight = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_Height_Pouce"))
            End If

            ' This is an exact Single comparison, so any difference counts as a mismatch. A
            ' mismatch still returns ok, because the state only says the test ran. The outcome is
            ' in result, which carries Html_Response_A, and no score is set on this path.
            If objSection.Height <> oHeight Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.ok)
            End If
            ' Only a matching height reaches this point and earns a score of 100 with the
            ' well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exPI As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exPI.ErrorNumber = enuExceptionNumber.AU1x5412_Test_Error
            Trace.TraceError("Error : " & exPI.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exPI
        Finally
            objReport = Nothing
            objSection = Nothing
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.enuReadyState.ok)
    End Function


    ''' <summary>
    ''' Tasks to do at the end of the assigned unit
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Order of TestComplete tasks
            Dim oReadyState As ReadyState

            ' When the common tasks are not ok, the method returns before the working file is
            ' closed or the user parameters are restored.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Closes the copy opened in Init. The path is combined the same way, but without
            ' GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Hands back the parameters saved in PreInit, after the working file has been closed.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Receives Paths and the destination file name, the same pair used to build the
            ' working file path.
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exPI As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exPI.ErrorNumber = enuExceptionNumber.AU1x5412_TestComplete_Error
            Trace.TraceError("Error : " & exPI.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exPI
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

End Class
