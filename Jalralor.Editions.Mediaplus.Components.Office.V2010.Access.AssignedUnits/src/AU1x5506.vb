' Grades an Access exercise in which a report must be filtered by one of three configured fields.
' PreInit saves the user's parameters. Init copies a source database into the personal folder and
' opens the copy. InitComplete records the articles table's field names and opens the report in
' design view. PreTest checks the working state against those names, and Test inspects the
' report's filter settings. TestComplete closes the copy and restores the saved parameters. Each
' phase rethrows a WindowsApplicationException unchanged and wraps any other exception with that
' phase's error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Friend Class AU1x5506
    Inherits AssignedUnitModel

#Region "Constantes"

    ''' <summary>
    ''' The values are consecutive from the first one, so Init_Error is 2247233 and
    ''' TestComplete_Error is 2247237; inserting a member shifts every number after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5506_PreInit_Error = 2247232
        AU1x5506_Init_Error
        AU1x5506_InitComplete_Error
        AU1x5506_PreTest_Error
        AU1x5506_Test_Error
        AU1x5506_TestComplete_Error
    End Enum

#End Region

#Region "variables propres"

    ''' <summary>
    ''' Set by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete; stays
    ''' Nothing if PreInit returned early or threw before saving.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Filled in InitComplete and passed to FieldTableOK in PreTest as the reference field list, so
    ''' InitComplete must run first. Names are only added, never removed, so a second InitComplete
    ''' on the same instance appends them again.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString

#End Region

#Region "Accesseurs"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Autres Accesseur"

    ''' <summary>
    ''' Reads the inherited pioPaths through DirectCast, which throws InvalidCastException if that
    ''' field holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
    End Property

#End Region

#Region "constructeur"
#End Region

#Region "Destructeurs"
#End Region

#Region "methodes propres a la classe "

    ''' <summary>
    ''' Returns how many section indices, counting up from 0, resolve on the report. The first index
    ''' whose lookup throws ends the loop through the Catch, and that index is returned. With
    ''' sections 0 to 4 present and 5 missing, it returns 5. If all of 0 to 8 resolve, the loop
    ''' exits with i = 9. If the report lookup itself fails, it returns 0.
    ''' </summary>
    Private Function countSections(ByVal sNameReport As String) As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "countSections")
        Dim i As Integer
        Try
            Dim oRep As Microsoft.Office.Interop.Access.Report
            Dim oSection As Microsoft.Office.Interop.Access.Section
            oRep = ApplicationManager.Application.Reports(sNameReport)
            For i = 0 To 8
                oSection = oRep.Section(i)
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "countSections")
            Return i
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countSections")
            Return i
        End Try
    End Function

#End Region

#Region "Methodes Surchargees"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lrs As AssignedUnit.ReadyState
            ' A non-Ok result returns at once, before the user parameters are saved, so a later
            ' TestComplete restores Nothing.
            lrs = My.Component.PreInit.IsValidApplication(Resources) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return lrs

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The saved parameters must survive until TestComplete, which is why they go into a
            ' field rather than a local.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already wrapped by the component helpers keep their own error number;
            ' only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw
        Catch ex As Exception
            Dim OuterEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            OuterEx.ErrorNumber = enuExceptionNumber.AU1x5506_PreInit_Error
            Trace.TraceError("Error : " & OuterEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw OuterEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Try
            ' Builds a one-file copy job from File_SourceName_1 in the source folder to
            ' File_DestinationName_1 in the personal folder.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Opens the copy, not the source file, non-exclusively. PreTest and TestComplete
            ' rebuild this same path from the same resource names, so the destination name must
            ' stay consistent across the phases.
            ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw
        Catch ex As Exception
            Dim OuterEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            OuterEx.ErrorNumber = enuExceptionNumber.AU1x5506_Init_Error
            Trace.TraceError("Error : " & OuterEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw OuterEx
        Finally
            ' Runs on success and on failure, dropping the references whether or not the copy
            ' succeeded.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim i As Integer
        Try
            ' The final True selects the report in the Database window.
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources.GetStringValue("var_ReportArticles_Name"), True)

            ' Takes each field of the articles table by index from 0 to Count - 1; a table with no
            ' fields leaves the list empty. CurrentDb() is called again on each use.
            For i = 0 To ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields.Count - 1
                tInitFieldTable.Add(ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields(i).Name)
            Next

            ' Design view lets the user edit the report's filter properties; Missing.Value fills
            ' the optional arguments that are not supplied.
            ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("var_ReportArticles_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, System.Reflection.Missing.Value, System.Reflection.Missing.Value, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal, System.Reflection.Missing.Value)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw
        Catch ex As Exception
            Dim OuterEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            OuterEx.ErrorNumber = enuExceptionNumber.AU1x5506_InitComplete_Error
            Trace.TraceError("Error : " & OuterEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw OuterEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lrs As AssignedUnit.ReadyState
            ' Each check returns its own non-Ok state at once, so later checks run only when all
            ' earlier ones passed.
            lrs = My.Component.PreTest.CommonTasks(Resources) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs

            ApplicationManager.Activate()

            ' Confirms the database open in Access is the working copy Init opened, using the same
            ' full path.
            lrs = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs

            lrs = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs
            lrs = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_ReportArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs
            lrs = My.Component.PreTest.IsInEditMode(Resources, False) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs
            lrs = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs
            lrs = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_ReportArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs
            ' Compares the table's current fields with the snapshot taken in InitComplete.
            lrs = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableArticles_Name"), tInitFieldTable, Resources, "") : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs

            ' Receives both the report name and the table name.
            lrs = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("var_ReportArticles_Name"), Resources.GetStringValue("var_tableArticles_Name"), Resources)
            If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return lrs

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw
        Catch ex As Exception
            Dim OuterEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            OuterEx.ErrorNumber = enuExceptionNumber.AU1x5506_PreTest_Error
            Trace.TraceError("Error : " & OuterEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw OuterEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Assigned before the Try, so the caller gets a fresh result even when the test throws.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Access reports an object state of 0 when the object is not open, so a closed report
            ' yields response C without inspecting its filter.
            If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources.GetStringValue("var_ReportArticles_Name"))) = 0 Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim oReport As Microsoft.Office.Interop.Access.Report
            oReport = ApplicationManager.Application.Reports(Resources.GetStringValue("var_ReportArticles_Name"))

            ' Trims, strips square brackets and lowercases the filter, so "[InStock]=True" becomes
            ' "instock=true". Inner spaces are kept, so "instock = true" matches none of the forms
            ' below.
            Dim sFilter As String = oReport.Filter.Trim.Replace("[", "").Replace("]", "").ToLower
            ' For each of the three configured filter names, the accepted forms are the bare name,
            ' name=true and name=-1, compared in lowercase. And binds tighter than Or, so response
            ' A is chosen when no form matches or when FilterOnLoad is off.
            If sFilter <> Resources.GetStringValue("var_filter1_Name").ToLower And
                sFilter <> Resources.GetStringValue("var_filter1_Name").ToLower & "=true" And
                sFilter <> Resources.GetStringValue("var_filter1_Name").ToLower & "=-1" And
                sFilter <> Resources.GetStringValue("var_filter2_Name").ToLower And
                sFilter <> Resources.GetStringValue("var_filter2_Name").ToLower & "=true" And
                sFilter <> Resources.GetStringValue("var_filter2_Name").ToLower & "=-1" And
                sFilter <> Resources.GetStringValue("var_filter3_Name").ToLower And
                sFilter <> Resources.GetStringValue("var_filter3_Name").ToLower & "=true" And
                sFilter <> Resources.GetStringValue("var_filter3_Name").ToLower & "=-1" Or
                Not oReport.FilterOnLoad Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only with an accepted filter that loads with the report; the filter must
            ' also be currently applied.
            If (oReport.FilterOn = False) Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score is set only on this path. Every other message returns Ok with the
            ' fresh result's default score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' As in the other phases, an already wrapped exception passes through with its own
            ' error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw
        Catch ex As Exception
            Dim OuterEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            OuterEx.ErrorNumber = enuExceptionNumber.AU1x5506_Test_Error
            Trace.TraceError("Error : " & OuterEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw OuterEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every non-throwing path ends in Ok; only the message and score tell the outcomes apart.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim lrs As AssignedUnit.ReadyState
            ' A non-Ok result returns before the working file is closed or the parameters are
            ' restored.
            lrs = My.Component.TestComplete.CommonTasks(Resources) : If lrs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return lrs

            ' Closes the same copy Init opened, built from the personal folder and
            ' File_DestinationName_1.
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Puts back the parameters captured in PreInit.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw
        Catch ex As Exception
            Dim OuterEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            OuterEx.ErrorNumber = enuExceptionNumber.AU1x5506_TestComplete_Error
            Trace.TraceError("Error : " & OuterEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw OuterEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
