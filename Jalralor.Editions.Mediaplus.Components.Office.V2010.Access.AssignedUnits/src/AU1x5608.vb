' Runs one graded exercise against an Access database as a fixed lifecycle: PreInit checks the
' application and saves the user's settings, Init copies a source database into the personal
' folder and opens the copy, InitComplete records the client table's field names and opens the
' query in design view, PreTest chains readiness checks, Test grades the query, and TestComplete
' closes the copy and restores the settings. The phases must run in that order because they share
' state: pioUserParameters passes from PreInit to TestComplete, and tInitFieldTable passes from
' InitComplete to PreTest. Every phase wraps unexpected errors in a WindowsApplicationException
' carrying its own number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO

Friend Class AU1x5608
   Inherits AssignedUnitModel

   ''' <summary>
   ''' Settings snapshot returned by SaveParamUser in PreInit and handed back to RestoreParamUser in
   ''' TestComplete; it stays Nothing if PreInit returns or fails before the save.
   ''' </summary>
   Private pioUserParameters As AssignedUnits.Tools.UserParameters
   ''' <summary>
   ''' Client table field names captured in InitComplete, before the user edits anything, and later
   ''' given to FieldTableOK in PreTest; entries are only appended, so each InitComplete call adds
   ''' the full set again.
   ''' </summary>
   Private tInitFieldTable As New MyListOfString
   ''' <summary>
   ''' Helper that Test uses to look for the days field in the query definition.
   ''' </summary>
   Private pioQuery As New Tools.MyQuery

#Region "Properties"

   Public Overrides ReadOnly Property Guid() As Guid
      Get

      End Get
   End Property

   Protected Property Paths() As Paths
      Get
         Return pioPaths
      End Get

      Set(ByVal value As Paths)
         pioPaths = value
      End Set
   End Property

#End Region

#Region "PreInit"

   Public Overrides Function PreInit() As ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

      Try
         ' IsValidApplication
         Dim Ready As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
         ' A non-Ok state is returned as is, so the common tasks never run and no user settings
         ' are saved for TestComplete to restore.
         If Ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Return Ready
         End If

         My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

         ' The settings are saved against the source file path, the same folder Init later copies
         ' from.
         pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

         ' FinalTasks
         My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

      Catch objEx As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         ' Exceptions that are already wrapped are rethrown unchanged, keeping the error number
         ' set by the inner code.
         Throw
      Catch objEx As Exception
         ' Any other failure is wrapped with this phase's error number, logged, and rethrown, so
         ' callers only ever see WindowsApplicationException.
         Dim AppErr As New WindowsApplicationException( _
         "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
         Me.GetType.ToString, objEx)
         AppErr.ErrorNumber = enuExceptionNumber.AU1x5608_PreInit_Error
         Trace.TraceError("Error : " & AppErr.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw AppErr
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      ' The base result is reached only when every task above has succeeded.
      Return MyBase.PreInit
   End Function

#End Region

#Region "Init"

   Public Overrides Function Init() As ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

      Dim objFileInfos As FileInfos
      Dim objFolderInfos As FolderInfos

      Try

         objFolderInfos = New FolderInfos

         ' The source is the shared source folder and the destination is the user's personal
         ' folder; one file pair, read from resources, is copied.
         objFolderInfos.SourceFolder = Paths.SourceFilePath
         objFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

         objFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

         objFolderInfos.FileInfosList.Add(objFileInfos)

         ' The copy must finish before the open below, because the database is opened from the
         ' destination folder, not from the source.
         Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)
         'Ouverture de la base
         My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(objFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
         ' FinalTasks
         My.Component.Init.FinalTasks(Me.Resources)

      Catch objEx As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         Throw
      Catch objEx As Exception
         Dim AppErr As New WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
               Me.GetType.ToString, objEx)
         AppErr.ErrorNumber = enuExceptionNumber.AU1x5608_Init_Error
         Trace.TraceError("Error : " & AppErr.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         Throw AppErr
      Finally
         ' Clearing the locals in Finally runs on both the success path and the error paths.
         objFileInfos = Nothing
         objFolderInfos = Nothing
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Return MyBase.Init
   End Function

#End Region

#Region "InitComplete"

   Public Overrides Function InitComplete() As ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

      Try
         'ouverture de la query
         My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, Resources.GetStringValue("var_queryJoursContact_Name"), True)
         'recuperation des champs de la table tblClients
         For intIndexField As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
            ' TableDefs is looked up again on each pass, and names are stored in field order.
            tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(intIndexField).Name)
         Next
         'reouverture de query
         My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryJoursContact_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)
      Catch objEx As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw
      Catch objEx As Exception
         Dim AppErr As New WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
               Me.GetType.ToString, objEx)
         AppErr.ErrorNumber = enuExceptionNumber.AU1x5608_InitComplete_Error
         Trace.TraceError("Error : " & AppErr.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw AppErr
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete
   End Function

#End Region

#Region "pretest"

   Public Overrides Function PreTest() As ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

      Try

         ' Checks run in a fixed order and the first non-Ok state is returned at once, so later
         ' checks are skipped; an Ok state here only means the environment is ready, not that the
         ' answer is right.
         Dim ready As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Return ready
         End If

         ' Access is activated before the open and active object checks that follow.
         My.Component.ApplicationManager.Activate()

         ' The path is rebuilt the same way as in Init, so the check applies to the copy opened
         ' there.
         ready = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ready = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ready = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery, Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If


         ready = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery, Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ready = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery, Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ' False is passed as the expected edit mode state.
         ready = My.Component.PreTest.IsInEditMode(Me.Resources, False)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ready = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ready = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery, Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ' The query must still be a select query built on the client table and must still expose
         ' the date field, which isQueryOk reads.
         ready = My.Component.PreTest.TypeQueryOK(Me.Resources.GetStringValue("var_queryJoursContact_Name"), Dao.QueryDefTypeEnum.dbQSelect, Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ready = My.Component.PreTest.SourceQueryOK(Me.Resources.GetStringValue("var_queryJoursContact_Name"), Me.Resources.GetStringValue("var_tableClients_Name"), Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ready = My.Component.PreTest.hasQueryField(Me.Resources.GetStringValue("var_queryJoursContact_Name"), Me.Resources.GetStringValue("var_fieldDate_Name"), Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

         ' The current table fields are compared with the names captured in InitComplete, so
         ' changes made to the table are reported as a readiness problem rather than graded.
         ready = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Me.Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ready
         End If

      Catch objEx As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw
      Catch objEx As Exception
         Dim AppErr As New WindowsApplicationException( _
         "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objEx)
         AppErr.ErrorNumber = enuExceptionNumber.AU1x5608_PreTest_Error
         Trace.TraceError("Error : " & AppErr.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw AppErr
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Return MyBase.PreTest
   End Function

#End Region

#Region "Test"

   ''' <summary>
   ''' Lancer le test
   ''' </summary>
   Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
      ' The result object is replaced on entry, so anything the caller passed in is discarded and
      ' Score keeps its default unless both checks pass.
      result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
      TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

      Try
         Dim oQuery As QueryDef
         oQuery = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryJoursContact_Name"))
         'test champs Jours
         If Not pioQuery.findField(oQuery, Resources.GetStringValue("var_fieldJours_Name")) Then
            result.Message = Resources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If
         'test query 
         If Not isQueryOk(oQuery) Then
            result.Message = Resources.GetStringValue("Html_Response_B")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         ' Full marks need both checks to pass; there is no partial score.
         result.Score = 100
         result.Message = Resources.HtmlWellDone
      Catch objEx As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         Throw
      Catch objEx As Exception
         Dim AppErr As New WindowsApplicationException( _
         "Une erreur est survenue durant la phase du test de la classe : " & _
         Me.GetType.ToString, objEx)
         AppErr.ErrorNumber = enuExceptionNumber.AU1x5608_Test_Error
         Trace.TraceError("Error : " & AppErr.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         Throw AppErr
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
      Return New ReadyState(ReadyState.EnuReadyState.Ok)
   End Function

#End Region

#Region "TestComplete"

   Public Overrides Function TestComplete() As ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

      Try
         ' A non-Ok state from the common tasks stops here, before the working file is closed or
         ' the settings restored.
         Dim ready As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
         If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Return ready
         End If

         My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

         ' This restores the snapshot saved in PreInit.
         My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

         ' The file name passed here is the same destination name used in Init.
         My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
      Catch objEx As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch objEx As Exception
         Dim AppErr As New WindowsApplicationException( _
         "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objEx)
         AppErr.ErrorNumber = enuExceptionNumber.AU1x5608_TestComplete_Error
         Trace.TraceError("Error : " & AppErr.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw AppErr
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return MyBase.TestComplete
   End Function

   ''' <summary>
   ''' Runs the query's own SQL and checks only the current record after opening: its days value
   ''' must equal the whole-day distance from its date value to now. Any exception, such as an empty
   ''' recordset, a Null or unconvertible date, or a missing field, is caught and yields False
   ''' rather than an error.
   ''' </summary>
   Private Function isQueryOk(ByVal oQuery As QueryDef) As Boolean
      Dim oRecordset As Recordset = Nothing
      TraceHelp.DebutTrace(Me.GetType.ToString, "isQueryOk")
      Try

         oRecordset = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(oQuery.SQL)
         ' DateDiff with a day interval counts the calendar midnights crossed, so a date of
         ' yesterday at 23:00 checked at 01:00 today gives 1 and a stored days value of 1 passes;
         ' both sides are converted to Long before the comparison.
         If CType(oRecordset.Fields(Resources.GetStringValue("var_fieldJours_Name")).Value, Long) <> CType(DateDiff(Microsoft.VisualBasic.DateInterval.Day, CDate(oRecordset.Fields(Resources.GetStringValue("var_fieldDate_Name")).Value), Microsoft.VisualBasic.Now), Long) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "False")
            Return False
         End If

         TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "True")
         Return True

      Catch ex As Exception
         TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "False")
         Return False
      Finally
         ' The recordset is closed on every path where it was opened, including a False result
         ' from a caught exception.
         If Not oRecordset Is Nothing Then
            oRecordset.Close()
         End If
      End Try
   End Function

#End Region

   ''' <summary>
   ''' One error number per lifecycle phase, attached to wrapped exceptions so a logged error names
   ''' the phase that failed.
   ''' </summary>
   Private Enum enuExceptionNumber

      AU1x5608_PreInit_Error = 2247411
      AU1x5608_Init_Error = 2247412
      AU1x5608_InitComplete_Error = 2247413
      AU1x5608_PreTest_Error = 2247414
      AU1x5608_Test_Error = 2247415
      AU1x5608_TestComplete_Error = 2247416
   End Enum

End Class
