' Runs one graded Access exercise on a client query, in phases. Init copies a database file into
' the personal folder and opens the copy in Access. InitComplete records the client table's field
' names and opens the client query for editing. PreTest checks that the working state is still
' usable before Test inspects the query's SQL condition and grades it. TestComplete closes the
' copy and restores the user's settings. State passes between phases through fields, so the phases
' rely on running in the order PreInit, Init, InitComplete, PreTest, Test, TestComplete.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports System.Runtime.InteropServices
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Class AU1x5605
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Filled by PreInit and given back to RestoreParamUser in TestComplete, so TestComplete
    ''' depends on PreInit having run on the same instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the client table's field names as they were when InitComplete ran, and PreTest passes
    ''' this list to FieldTableOK. It is created once and only added to, so a second InitComplete
    ''' call on the same instance would append every name again.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' Used only in Test to turn the client query's SQL into a condition string and split it into
    ''' criteria.
    ''' </summary>
    Private pioQuery As New MyQuery
    Private piocommon As New Tools.Common


#Region "Enum exceptions"
    ''' <summary>
    ''' One error number per phase, consecutive values, put into ErrorNumber on the wrapping
    ''' exception so a logged failure shows which phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5605_PreInit_Error = 2247387
        AU1x5605_Init_Error = 2247388
        AU1x5605_InitComplete_Error = 2247389
        AU1x5605_PreTest_Error = 2247390
        AU1x5605_Test_Error = 2247391
        AU1x5605_TestComplete_Error = 2247392
    End Enum
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member of the same name and reads and writes pioPaths, which is declared
    ''' outside this class; every phase builds its file paths from this value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "PreInit"
    ''' <summary>
    ''' Returns early with the validation state if the application is not valid, before any setup is
    ''' done. The remaining steps run only when validation gives Ok, and then the base PreInit
    ''' result is returned.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Every phase uses the same error pattern. A WindowsApplicationException is re-thrown
        ' unchanged with Throw, which keeps its stack trace. Any other exception is wrapped with
        ' this phase's error number and logged. The trace is closed on every exit path.
        Try
            Dim ReadyState As AssignedUnit.ReadyState

            ' Valide l'application
            ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            ' liste des taches communes aux unites
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde les parametres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            ' Taches finales
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5605_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"

    ''' <summary>
    ''' The exercise file is copied from the source folder to the personal folder under its
    ''' destination name, and only the copy is opened. The source file is not opened by this method.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioFileInfos As FileInfos
        Dim piosfis As FolderInfos

        Try

            ' Création de l'objet qui contiendra toutes les informations
            piosfis = New FolderInfos
            piosfis.SourceFolder = Paths.SourceFilePath
            ' FullPersonalPath takes Resources, and PreTest and TestComplete call it again with
            ' the same resources. The path this method opens must match the one those phases check
            ' and close.
            piosfis.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The source name and destination name come from two resource keys, so the copy can
            ' have a different file name from the original.
            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            piosfis.FileInfosList.Add(pioFileInfos)

            ' Copie du fichier dans le dossier perso de PAP
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(piosfis)

            ' Ouvre la bd dans PAP
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(piosfis.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' Taches finales
            My.Component.Init.FinalTasks(Resources)

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5605_Init_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            ' These only clear local references once the copy and open are done. Nothing outside
            ' this method keeps these objects.
            pioFileInfos = Nothing
            piosfis = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' The table's field names are read before the query is opened for editing. This gives PreTest
    ''' a snapshot of the table structure to compare against.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim i As Integer
            ' Ouvre la requete
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryClients_Name"), True)

            ' Loops from 0 to Fields.Count - 1, so a table with no fields runs no iterations and
            ' leaves the snapshot empty.
            For i = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableClients_Name")).Fields(i).Name)
            Next

            ' Opens the client query in normal view with edit data mode. PreTest later requires
            ' this query to be open and active.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5605_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first state that is not Ok. The base PreTest
    ''' runs only when every check passes. The order goes from general to specific: application,
    ''' focus, open database, table and query existence, open and active query, edit mode, view
    ''' modes, query type and source, required query fields, then the table structure.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim ReadyState As AssignedUnit.ReadyState
            ' Liste des tâches communes des unités
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Place le focus sur l'application
            My.Component.ApplicationManager.Activate()

            ' Vérifie que la bd est ouverte
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Vérifie que l'objet existe bien
            ReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Vérifie que l'objet existe bien
            ReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The False argument is passed as-is to IsInEditMode; the Ok result is the condition
            ' for going on.
            ReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The query must still be a DAO select query (dbQSelect) whose source is the client
            ' table.
            ReadyState = My.Component.PreTest.TypeQueryOK(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.SourceQueryOK(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The date field and the town field must both still be in the query, because Test
            ' looks for both names in the query's condition.
            ReadyState = My.Component.PreTest.hasQueryField(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_fieldDate_Name"), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.hasQueryField(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_fieldTown_Name"), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Compares the client table against the field names recorded in InitComplete, so this
            ' check depends on InitComplete having filled tInitFieldTable.
            ReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Resources, "")
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5605_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Grades the query's WHERE condition. Each rejected case stores a message from a resource key
    ''' in unitResult and still returns Ok, because the unit ran and the grade is in unitResult.
    ''' Only the full pass sets Score, to 100. The checks run in this order: the date criterion, the
    ''' criterion count, both criteria on the date field, no town criterion, an OR connector, and
    ''' the exact town and date pair.
    ''' </summary>
    Public Overrides Function Test(ByRef unitResult As Result) As AssignedUnit.ReadyState
        unitResult = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Déclaration des objets
            Dim strSQLCond As String
            Dim criteriaNumber As Integer
            Dim pioQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef

            pioQueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(Resources.GetStringValue("var_queryClients_Name"))
            ' The condition is taken from the saved QueryDef, not from the open datasheet. Every
            ' later check matches lower-cased text literally against this formatted string.
            strSQLCond = pioQuery.formatSQLString(pioQuery.getSQLCondition(pioQueryDef), False, False)

            ' Déclaration des variables
            Dim dateCriteria As New DateTime(Resources.GetStringValue("var_dateCriteria").Split("/"c)(2), Resources.GetStringValue("var_dateCriteria").Split("/"c)(1), Resources.GetStringValue("var_dateCriteria").Split("/"c)(0))
            ' Access SQL date literals are month/day/year between # signs. Neither part is
            ' zero-padded, so 15 March 2010 becomes #3/15/2010#, and the match below only works if
            ' the condition uses the same unpadded form.
            Dim dateCriteriaSQL As String = "#" & dateCriteria.Month & "/" & dateCriteria.Day & "/" & dateCriteria.Year & "#"

            ' The whole condition must contain datefield>=#m/d/yyyy# with no spaces around >=. If
            ' it does not, the result is response A, before the criteria are counted.
            If strSQLCond.ToLower.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & dateCriteriaSQL) = -1 Then
                unitResult.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only a count of exactly 1 continues. A count of 0 gives response C and a count above
            ' 1 gives response F.
            criteriaNumber = pioQuery.countCriterias(strSQLCond)
            If criteriaNumber = 0 Then
                unitResult.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf criteriaNumber > 1 Then
                unitResult.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim criterias As List(Of String())
            ' Each entry is a string array. Element 0 is compared with "or" as the connector, and
            ' element 1 holds the criterion text. The code reads entries 0 and 1, so a list
            ' shorter than two throws, and that exception is wrapped as Test_Error.
            criterias = pioQuery.getCriteriasInCondition(strSQLCond)

            ' The And operators here are VB's non-short-circuit And, so both sides are always
            ' evaluated. If both criteria mention the date field, no criterion is left for the
            ' town, so the result is response B.
            If criterias(0)(1).ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) And criterias(1)(1).ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) Then
                unitResult.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' If neither criterion mentions the town field, the result is response C. This is the
            ' same message as for zero criteria.
            If Not criterias(0)(1).ToLower.Contains(Resources.GetStringValue("var_fieldTown_Name").ToLower) And Not criterias(1)(1).ToLower.Contains(Resources.GetStringValue("var_fieldTown_Name").ToLower) Then
                unitResult.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only the connector stored with the second criterion is checked. If it is "or", the
            ' result is response E, because the two conditions must both hold.
            If criterias(1)(0).ToLower = "or" Then
                unitResult.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Accepts the two criteria in either order. One must match the town as town="value" or
            ' town like "value", and the other must hold the same date>= text checked above. For
            ' example, with town Paris, the first criterion containing town="paris" and the second
            ' containing the date literal passes, and swapping them also passes. Any other pair
            ' gives response D.
            If Not ((criterias(0)(1).ToString.ToLower.Contains(Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Resources.GetStringValue("var_townCriteria").ToLower & """") And criterias(1)(1).ToString.ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & dateCriteriaSQL)) _
            Or (criterias(1)(1).ToString.ToLower.Contains(Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Resources.GetStringValue("var_townCriteria").ToLower & """") And criterias(0)(1).ToString.ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & dateCriteriaSQL)) _
            Or (criterias(0)(1).ToString.ToLower.Contains(Resources.GetStringValue("var_fieldTown_Name").ToLower & " like """ & Resources.GetStringValue("var_townCriteria").ToLower & """") And criterias(1)(1).ToString.ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & dateCriteriaSQL)) _
            Or (criterias(1)(1).ToString.ToLower.Contains(Resources.GetStringValue("var_fieldTown_Name").ToLower & " like """ & Resources.GetStringValue("var_townCriteria").ToLower & """") And criterias(0)(1).ToString.ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & dateCriteriaSQL))) Then
                unitResult.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every rejection above was skipped. This is the only path that sets
            ' a score.
            unitResult.Score = 100
            unitResult.Message = Resources.HtmlWellDone

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5605_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Closes the copy and restores the user's settings only after CommonTasks returns Ok. On a
    ''' non-Ok state, both are skipped and that state is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ReadyState As AssignedUnit.ReadyState
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Ferme le fichier utilisé
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Restore les parametres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Taches finales
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5605_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region


End Class
