' Grades an Access exercise in which the learner must write a query that finds client rows sharing
' both name and address. Each lifecycle override does its own work and then, if nothing failed,
' calls the base implementation. PreInit saves the user's Access parameters, Init copies the
' exercise database into a personal folder and opens that copy, and InitComplete records the
' client table's field names. PreTest checks the working state against those names, Test filters
' the database's saved queries through four stages and writes the verdict into the result, and
' TestComplete closes the copy and restores the saved parameters. The hosting plugin framework
' must call the phases in that order, because PreTest reads what InitComplete stored and
' TestComplete reads what PreInit saved.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports System.IO
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop.Access
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component

''' <summary>
''' Assigned unit for the duplicate name-and-address exercise, built on AssignedUnitModel and
''' reaching Access through My.Component.
''' </summary>
Friend Class AU1x5614

    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase has its own error number for wrapped exceptions; the first is 2247453 and each
    ''' next member adds one, so TestComplete_Error is 2247458.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5614_PreInit_Error = 2247453
        AU1x5614_Init_Error
        AU1x5614_InitComplete_Error
        AU1x5614_PreTest_Error
        AU1x5614_Test_Error
        AU1x5614_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned early.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Field names of the client table in the opened copy, appended by InitComplete and compared
    ''' against the live table by FieldTableOK in PreTest.
    ''' </summary>
    Private tInitFieldClientsTable As New MyListOfString
    Private tInitFieldCommandesTable As New MyListOfString
    ''' <summary>
    ''' Parser for saved queries: Test uses it to read the having text, the group and having flags
    ''' and the formatted where condition.
    ''' </summary>
    Private pioQuery As New MyQuery
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with this component's Paths type, stored in pioPaths; its
    ''' SourceFilePath and FullPersonalPath locate the original file and the working copy.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Test de validation de l'application 
            lReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from application validation is returned as is, which skips
            ' CommonTasks, the parameter save and the base PreInit.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Kept in a field so that TestComplete can restore exactly these settings.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            ' Finaltask. d'enregistrement des informations
            My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)

        Catch ex As WindowsApplicationException

            ' Exceptions already of the component's own type are rethrown unchanged after the
            ' trace is closed; every other exception is wrapped with this phase's error number and
            ' logged. The same pattern repeats in each phase.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim envep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            envep.ErrorNumber = enuExceptionNumber.AU1x5614_PreInit_Error
            Trace.TraceError("Error : " & envep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw envep

        End Try

        ' The base PreInit runs only when every step above completed without returning or
        ' throwing.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' lancement de la méthode de base
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim foInfos As FileInfos
        Dim FoldersInfos As FolderInfos

        Try
            FoldersInfos = New FolderInfos
            FoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is the user's personal folder, so the exercise is worked on a copy
            ' and the source file stays untouched.
            FoldersInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' A single source-to-destination pair read from resources; after the copy, the file
            ' opened is the destination name inside the personal folder, opened non-exclusively
            ' with an empty password.
            foInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' PreTest and TestComplete rebuild this same path from FullPersonalPath and
            ' File_DestinationName_1, so all three phases must use the same resource key.
            FoldersInfos.FileInfosList.Add(foInfos)

            ' Copier les fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos)

            ' Ouvrir la bdd
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(FoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")
            ' finaltasks
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim envep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            envep.ErrorNumber = enuExceptionNumber.AU1x5614_Init_Error
            Trace.TraceError("Error : " & envep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw envep

        Finally

            ' Runs on success and on every exception path.
            foInfos = Nothing
            FoldersInfos = Nothing

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Selects the query named by var_QuerySelect in the database window, since the third
            ' argument is True.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, Me.Resources.GetStringValue("var_QuerySelect"), True)

            ' Walks the fields from index 0 to Count - 1 and appends each name. A second call
            ' would append the names again, because the list is never cleared.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                Me.tInitFieldClientsTable.Add(CType(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Item(i), Microsoft.Office.Interop.Access.Dao.Field).Name)
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim envep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            envep.ErrorNumber = enuExceptionNumber.AU1x5614_InitComplete_Error
            Trace.TraceError("Error : " + envep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw envep
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check returns its first non-Ok state directly with the trace closed; the base PreTest
    ''' runs only when all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' CommonTasks
            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            lReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Brings the Access application forward before the database and object checks run.
            My.Component.ApplicationManager.Activate()

            ' Tester si la bdd est ouverte
            lReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path checked is the personal copy that Init opened.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' Tester si la table existe
            lReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Me.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' tester si on n'est pas en mode Edition - ne cloture pas la session
            lReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' The client table must also be in a mode that IsValidMode accepts.
            lReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Needs tInitFieldClientsTable from InitComplete; comparing against the names recorded
            ' there is how changes to the table's fields are detected.
            lReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldClientsTable, Me.Resources, "")
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim envep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            envep.ErrorNumber = enuExceptionNumber.AU1x5614_PreTest_Error
            Trace.TraceError("Error : " & envep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw envep
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades in four narrowing stages. Each stage that leaves no candidate sets a resource message
    ''' and returns Ok, so Ok only means the test ran and the grade lives in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Survivors of stages one, two and three in turn; each later stage reads only the list
        ' before it.
        Dim alistQuery1 As New List(Of Dao.QueryDef)
        Dim alistQuery2 As New List(Of Dao.QueryDef)
        Dim alistQuery3 As New List(Of Dao.QueryDef)

        ' Whatever the caller passed in is replaced, so only values set below reach the caller.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Identifier les requêtes qui ont un having sur count(*) >1
            For Each loQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef In My.Component.ApplicationManager.Application.CurrentDb.QueryDefs
                ' Stage one is loose: "count" and ">1" must both appear somewhere in the
                ' lowercased having text, though not necessarily next to each other.
                If pioQuery.getHavings(loQueryDef, False).ToLower.Contains("count") And pioQuery.getHavings(loQueryDef, False).ToLower.Contains(">1") Then

                    alistQuery1.Add(loQueryDef)
                End If
            Next

            ' Score is not set on this or any other early return; only the final success path
            ' assigns it.
            If alistQuery1.Count = 0 Then

                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Identifier les requêtes qui contiennent group by et having count(*)>1
            For Each liste As Dao.QueryDef In alistQuery1

                ' Stage two requires both a group by and a having clause, plus the literal
                ' "count*>1" in the having text. A having clause with count and >1 far apart
                ' passes stage one but fails here.
                If pioQuery.hasGroup(liste) And pioQuery.hasHaving(liste) Then

                    If pioQuery.getHavings(liste, False).ToLower.Contains("count*>1") Then

                        ' Every query passing this check is kept, so a later candidate is still
                        ' graded when an earlier one fails the next stages.
                        alistQuery2.Add(liste)

                    End If
                End If
            Next

            ' The same B message is reused when stage four finds no matching subquery.
            If alistQuery2.Count = 0 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Identifier les critères qui ne portent sur aucun autre champ que le nom et l'adresse
            For Each liste As Dao.QueryDef In alistQuery2
                Dim laCriteres As String
                ' The where condition is formatted and lowercased before the substring tests
                ' below.
                laCriteres = pioQuery.formatSQLString(pioQuery.getSQLCondition(liste), False, False).ToLower()

                ' A candidate survives only if its criteria mention none of the seven other client
                ' fields. The test works on substrings, so a short field name such as "cp" would
                ' also reject criteria that contain those letters inside a longer word.
                If Not laCriteres.ToLower.Contains(Resources.GetStringValue("var_fieldCodeCli_Name").ToLower) And Not laCriteres.ToLower.Contains(Resources.GetStringValue("var_fieldTitre_Name").ToLower) And Not laCriteres.ToLower.Contains(Resources.GetStringValue("var_fieldCp_Name").ToLower) And Not laCriteres.ToLower.Contains(Resources.GetStringValue("var_fieldTown_Name").ToLower) And Not laCriteres.ToLower.Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower) And Not laCriteres.ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) And Not laCriteres.ToLower.Contains(Resources.GetStringValue("var_fieldObservations_Name").ToLower) Then
                    alistQuery3.Add(liste)
                End If

            Next
            If alistQuery3.Count = 0 Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifier si la clause where contient une sous requête qui sélectionne un nom et une adresse
            Dim ok As Boolean = False
            ' Stops at the first query whose criteria contain either accepted subquery form.
            For Each liste As Dao.QueryDef In alistQuery3
                ' Créer deux requêtes select : de selection de nom + adresse ; et une autre d'adresse + nom

                Dim laCriteres As String = pioQuery.formatSQLString(pioQuery.getSQLCondition(liste), False, False).ToLower().Replace(Resources.GetStringValue("var_tableClients_Name").ToLower + ".", "")
                Dim kwrite As String
                ' Name-first form: the outer filter is on the name, the subquery groups on name
                ' and address with count*>1, and the address is correlated. The form built next is
                ' the same with name and address swapped.
                kwrite = "where " & Resources.GetStringValue("var_fieldName_Name").ToLower & " in select " & Resources.GetStringValue("var_fieldName_Name").ToLower & " from " & Resources.GetStringValue("var_tableClients_Name").ToLower & " as tmp group by " & Resources.GetStringValue("var_fieldName_Name").ToLower & "," & Resources.GetStringValue("var_fieldAddress_Name").ToLower & " having count*>1 and " & Resources.GetStringValue("var_fieldAddress_Name").ToLower & " = " & Resources.GetStringValue("var_fieldAddress_Name").ToLower

                Dim ending As String
                ending = "where " & Resources.GetStringValue("var_fieldAddress_Name").ToLower & " in select " & Resources.GetStringValue("var_fieldAddress_Name").ToLower & " from " & Resources.GetStringValue("var_tableClients_Name").ToLower & " as tmp group by " & Resources.GetStringValue("var_fieldAddress_Name").ToLower & "," & Resources.GetStringValue("var_fieldName_Name").ToLower & " having count*>1  and " & Resources.GetStringValue("var_fieldName_Name").ToLower & " = " & Resources.GetStringValue("var_fieldName_Name").ToLower

                ' Spaces are stripped from both sides, so spacing, including the double space in
                ' the address-first pattern, never matters. If the name field were nom, the
                ' address adresse and the table clients, the criteria would need to contain
                ' "wherenominselectnomfromclientsastmpgroupbynom,adressehavingcount*>1andadresse=adresse".
                If (laCriteres.Replace(" ", "").Contains(kwrite.Replace(" ", ""))) Or (laCriteres.Replace(" ", "").Contains(ending.Replace(" ", ""))) Then
                    ok = True
                    Exit For
                End If
            Next

            ' Candidates that cleared stage three but lack either subquery form get the same
            ' message as stage two.
            If Not ok Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            ' Reached only when a query passed all four stages.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim envep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            envep.ErrorNumber = enuExceptionNumber.AU1x5614_Test_Error
            Trace.TraceError("Error : " + envep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw envep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the common checks, closes the working copy, restores the parameters saved in PreInit
    ''' and then hands the paths and file name to the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' CommonTasks
            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            lReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If
            ' Closes the same personal copy that Init opened, built from the same folder and
            ' resource key.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Uses pioUserParameters from PreInit, so PreInit must have reached SaveParamUser for
            ' there to be anything to restore.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim envep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            envep.ErrorNumber = enuExceptionNumber.AU1x5614_TestComplete_Error
            Trace.TraceError("Error : " & envep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw envep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

End Class
