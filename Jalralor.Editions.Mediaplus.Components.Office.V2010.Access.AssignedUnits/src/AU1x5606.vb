' Grades an Access exercise in which the learner must edit a saved query so that it filters one
' town and a date range. PreInit saves the user's settings, Init copies the exercise database into
' the learner's personal folder and opens the copy, and InitComplete records the client table's
' field names and opens the query in design view. PreTest checks the workspace before grading,
' Test inspects the query's WHERE clause and sets the result, and TestComplete closes the copy and
' restores the saved settings. Two fields carry state between phases: the user parameters go from
' PreInit to TestComplete, and the field-name list goes from InitComplete to PreTest, so the
' phases must run in that order.
Imports System.IO
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Each lifecycle override does its own work and then returns the matching base-class method's
''' result, but only when that work succeeds and is not cut short by a non-Ok state.
''' </summary>
Friend Class AU1x5606
    Inherits AssignedUnitModel

#Region " Attributes "

    ' Manages USER parameters and restores at the end of the process
    Private pioUserParameters As UserParameters

    ' Contains the list of the string that represent the clients table column name 
    Private tInitFieldTable As New MyListOfString
    ' Requests' toolbox
    Private pioQuery As New MyQuery
    ' Common tools
    Private piocommon As New Tools.Common

#End Region

#Region " Specific code "

    ''' <summary>
    ''' One error number per lifecycle phase, in consecutive values. It is stamped on the wrapper
    ''' exception that a phase builds when it catches an unexpected error, so the log shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5606_PreInit_Error = &H224AE7
        AU1x5606_Init_Error = &H224AE8
        AU1x5606_InitComplete_Error = &H224AE9
        AU1x5606_PreTest_Error = &H224AEA
        AU1x5606_Test_Error = &H224AEB
        AU1x5606_TestComplete_Error = &H224AEC
    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member but reads and writes the same base field, so this class and the base
    ''' share one set of paths. A caller holding a base-typed reference reaches the base property
    ''' instead of this one.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns early, without saving settings, when the application check is not Ok. In that case
    ''' pioUserParameters stays Nothing for the rest of the run.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' appel du componant Commun...
            Dim intReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any non-Ok state is handed back to the caller unchanged, and the base PreInit is
            ' skipped.
            If intReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return intReadyState
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Sauvegarde des parametres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)
        Catch tmpFunctionalException As Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown as they are,
            ' which keeps their own error number. Only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch tmpException As Exception
            ' Wraps the unexpected error, keeping it as the inner exception, tags it with this
            ' phase's number, and logs it before throwing.
            Dim tmpNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU1x5606_PreInit_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw tmpNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise database from the source path into the learner's personal folder under
    ''' its destination name, then opens that copy in Access. Working on the copy leaves the source
    ''' file untouched.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim tmpLocalFileInfo As Client.Plugin.Base.Component.FileInfos
        Dim tmpLocalFolderInfo As Client.Plugin.Base.Component.FolderInfos
        Try
            ' Copie du fichier de la base
            tmpLocalFolderInfo = New Client.Plugin.Base.Component.FolderInfos

            tmpLocalFolderInfo.SourceFolder = Me.Paths.SourceFilePath
            tmpLocalFolderInfo.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' One file entry pairs the source name with the destination name, so the copy may be
            ' renamed on the way.
            tmpLocalFileInfo = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            tmpLocalFolderInfo.FileInfosList.Add(tmpLocalFileInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(tmpLocalFolderInfo)

            ' Ouverture de la base
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(tmpLocalFolderInfo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            My.Component.Init.FinalTasks(Me.Resources)
        Catch tmpFunctionalException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU1x5606_Init_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw tmpNewException
        Finally
            tmpLocalFileInfo = Nothing
            tmpLocalFolderInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Needs the database opened by Init, because it reads CurrentDb and acts on the query inside
    ''' it.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' sélectionne la requete dans le panel gauche
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, Me.Resources.GetStringValue("var_queryClients_Name"), True)

            ' Boucle sur les champs pour initialiser la liste de nom des champs
            Dim i As Integer
            ' Stores the client table's field names in their stored order, for example index 0
            ' through Count-1, as the reference list that PreTest passes to FieldTableOK. The list
            ' is never cleared, so a second call would append the same names again.
            For i = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields(i).Name)
            Next

            ' ouverture de la requete en mode création
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Me.Resources.GetStringValue("var_queryClients_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

        Catch tmpFunctionalException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU1x5606_InitComplete_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw tmpNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in sequence and returns the first state that is not Ok, together with its
    ''' message from the shared component. The order matters: the database must be open before
    ''' objects can be looked up, and a query must exist before its mode, type, source and fields
    ''' can be read.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim tmpReadyState As ReadyState
            ' appel du componant Commun...
            tmpReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' On s'assure dans un premier temps que l'application est sous les yeux de l'apprenant
            My.Component.ApplicationManager.Activate()

            ' Verifie que la base est ouverte
            tmpReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' On vérifie que la table est présente
            tmpReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' On vérifie que la query est présente
            tmpReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery, Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Vérifie que la requete est ouverte 
            tmpReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery, Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Vérifie que la requete est active 
            tmpReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery, Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Verifie qu'elle n'est pas en mode d'édition 
            tmpReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Verifie qu'on ne vient par d'un mode Création ou Modification
            tmpReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Verifie qu'on ne vient par d'un mode Création ou Modification
            tmpReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery, Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Vérifie que la requete est de type Select
            tmpReadyState = My.Component.PreTest.TypeQueryOK(Me.Resources.GetStringValue("var_queryClients_Name"), QueryDefTypeEnum.dbQSelect, Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Vérifie que la source de la requete est la table
            tmpReadyState = My.Component.PreTest.SourceQueryOK(Me.Resources.GetStringValue("var_queryClients_Name"), Me.Resources.GetStringValue("var_tableClients_Name"), Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Vérifie que la requete contient 'FIELD NAME'  
            tmpReadyState = My.Component.PreTest.hasQueryField(Me.Resources.GetStringValue("var_queryClients_Name"), Me.Resources.GetStringValue("var_fieldDate_Name"), Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Vérifie que la requete contient 'FIELD NAME'  
            tmpReadyState = My.Component.PreTest.hasQueryField(Me.Resources.GetStringValue("var_queryClients_Name"), Me.Resources.GetStringValue("var_fieldTown_Name"), Me.Resources)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Compares the current table against the names captured in InitComplete, which catches
            ' structural changes made to the table during the exercise. The empty last argument is
            ' passed unchanged to FieldTableOK.
            tmpReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Me.Resources, "")
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch tmpFunctionalException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU1x5606_PreTest_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw tmpNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Every grading outcome returns ReadyState Ok. The grade travels in result: the early exits
    ''' set only Message, with Html_Response_A, B or C, and only the full match sets Score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' The caller's Result is replaced at once, so nothing the caller put in it survives.
        result = New Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Récupère la condition Where de la query
            Dim tQuerySQLCondition As QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Me.Resources.GetStringValue("var_queryClients_Name"))
            ' Reads the saved definition of the query and normalizes its condition. The exact
            ' comparisons below expect operators with no surrounding spaces and single-spaced "
            ' and ", so they depend on formatSQLString producing that form.
            Dim strQuerySQLCondition As String = pioQuery.formatSQLString(pioQuery.getSQLCondition(tQuerySQLCondition), False, False)
            ' The resource is read as day/month/year: split on "/", part 2 is the year, part 1 the
            ' month and part 0 the day, and VB converts the strings to integers for the Date
            ' constructor. A badly formed value throws here and is wrapped below with the Test
            ' error number.
            Dim dateCriteria As New Date(Me.Resources.GetStringValue("var_dateCriteria").Split("/")(2), Me.Resources.GetStringValue("var_dateCriteria").Split("/")(1), Me.Resources.GetStringValue("var_dateCriteria").Split("/")(0))
            ' Access date literals are month/day/year with no zero padding, so parts "05" and "03"
            ' give "#3/5/<year>#". These strings must match how the formatted condition writes
            ' dates.
            Dim sqlStrCriteria As String = "#" & dateCriteria.Month & "/" & dateCriteria.Day & "/" & dateCriteria.Year & "#"
            ' The day before the start date is built for the "date > start-1" form. On the first
            ' day of a month it rolls back to the previous month's last day.
            dateCriteria = dateCriteria.AddDays(-1)
            Dim sqlStrCriteriaMoins1 As String = "#" & dateCriteria.Month & "/" & dateCriteria.Day & "/" & dateCriteria.Year & "#"

            Dim dateFinalCriteria As New Date(Me.Resources.GetStringValue("var_dateFinalCriteria").Split("/")(2), Me.Resources.GetStringValue("var_dateFinalCriteria").Split("/")(1), Me.Resources.GetStringValue("var_dateFinalCriteria").Split("/")(0))
            Dim sqlStrFinalCriteria As String = "#" & dateFinalCriteria.Month & "/" & dateFinalCriteria.Day & "/" & dateFinalCriteria.Year & "#"
            ' This literal holds the day after the final date, for the "date < final+1" form. That
            ' form is the same range as "<= final" for whole dates.
            dateFinalCriteria = dateFinalCriteria.AddDays(+1)
            Dim sqlStrFinalCriteriaMoins1 As String = "#" & dateFinalCriteria.Month & "/" & dateFinalCriteria.Day & "/" & dateFinalCriteria.Year & "#"

            Dim tClauseWhere As List(Of String())
            Dim tmpCriteria As String()
            Dim tmpFieldTown As String()

            ' The condition must contain the exact lowercased text town="value", with no spaces
            ' around "=". A substring search is used, so a table prefix before the field name
            ' still matches. If it is missing, the learner gets response A.
            If Not (strQuerySQLCondition.ToLower.IndexOf(Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """") <> -1) Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Contient la clause WHERE décomposée dans une liste ( 'or' 'and' or 'xxx>1' )
            tClauseWhere = pioQuery.getCriteriasInCondition(strQuerySQLCondition)

            ' On teste si uniquement les champs ville contiennent le string de la ville...
            For Each tmpCriteria In tClauseWhere
                ' Any criterion that mentions one of the seven other client fields gets response
                ' B. The test is a case-insensitive Contains on the criterion text.
                If ((tmpCriteria(1).ToLower.Contains(Me.Resources.GetStringValue("var_fieldCodeCli_Name").ToLower)) Or (tmpCriteria(1).ToLower.Contains(Me.Resources.GetStringValue("var_fieldTitre_Name").ToLower)) _
                Or (tmpCriteria(1).ToLower.Contains(Me.Resources.GetStringValue("var_fieldName_Name").ToLower)) Or (tmpCriteria(1).ToLower.Contains(Me.Resources.GetStringValue("var_fieldAddress_Name").ToLower)) _
                Or (tmpCriteria(1).ToLower.Contains(Me.Resources.GetStringValue("var_fieldCp_Name").ToLower)) Or (tmpCriteria(1).ToLower.Contains(Me.Resources.GetStringValue("var_fieldDepartement_Name").ToLower)) _
                Or (tmpCriteria(1).ToLower.Contains(Me.Resources.GetStringValue("var_fieldObservations_Name").ToLower))) Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            'vérifie qu'il n'y a qu'une seule ville 
            Dim intNombreDeTownCriteria As Long = 0
            ' Counts the criteria whose text mentions the town field. More than one, for example a
            ' town filter written twice, gets response A.
            For Each tmpFieldTown In tClauseWhere
                If tmpFieldTown(1).ToLower.Contains(Me.Resources.GetStringValue("var_fieldTown_Name").ToLower) Then intNombreDeTownCriteria += 1
            Next
            If intNombreDeTownCriteria > 1 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie qu'il n'y a pas de 'or' dans la liste des critères
            For Each tmpCriteria In tClauseWhere
                ' Any "or" connector gets response C, before the count and order checks.
                If tmpCriteria(0).ToLower = "or" Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Vérifie qu'il y a bien 3 critères dans la condition de la query
            If tClauseWhere.Count <> 3 Then
                ' Reached when the clause does not split into exactly three criteria: one town
                ' criterion and two date bounds. A single Between criterion would give two entries
                ' and so ends here with response C.
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '  Vérifie que c'est des 'and' entre les conditions
            If tClauseWhere(1)(0).ToLower <> "and" Or tClauseWhere(2)(0).ToLower <> "and" Then
                ' Reached when the second or third connector is not "and". The first entry's
                ' connector is not examined.
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Coupe le nom de la table dans la condition où de la query
            ' enleve le mot clé Where
            strQuerySQLCondition = strQuerySQLCondition.ToLower.Replace(Me.Resources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where ", "")

            'vérifie que la requete condition where est du type : 
            ' VIL="Paris" AND DATED >= Datedebut AND DATED <= DateFin  ou DATED >= Datedebut AND DATED <= DateFin AND VIL="Paris"
            ' ou VIL="Paris" AND DATED <= DateFin AND DATED >= Datedebut
            ' ou DATED >= Datedebut AND DATED <= DateFin AND VIL="Paris"  ...

            Dim blnCriteriaInclusive As Boolean = strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sqlStrCriteria & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & sqlStrFinalCriteria _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & sqlStrFinalCriteria & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sqlStrCriteria _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sqlStrCriteria & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & sqlStrFinalCriteria & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """" _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & sqlStrFinalCriteria & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sqlStrCriteria & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """"
            ' Same four layouts as the inclusive set, but the upper bound is written as "< day
            ' after final". For example, with a final part of 31/03 it compares against
            ' "<#4/1/<year>#". Like every pattern here, it is an exact string comparison against
            ' the condition after the table prefix and "where " have been removed.
            Dim blnCriteriaFinalExclusive As Boolean = strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sqlStrCriteria & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<" & sqlStrFinalCriteriaMoins1 _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<" & sqlStrFinalCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sqlStrCriteria _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sqlStrCriteria & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<" & sqlStrFinalCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """" _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<" & sqlStrFinalCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & sqlStrCriteria & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """"
            ' Lower bound written as "> day before start", with the upper bound inclusive. Again,
            ' only town-first or town-last orders are matched.
            Dim blnCriteriaStartExclusive As Boolean = strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">" & sqlStrCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & sqlStrFinalCriteria _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & sqlStrFinalCriteria & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">" & sqlStrCriteriaMoins1 _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">" & sqlStrCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & sqlStrFinalCriteria & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """" _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & sqlStrFinalCriteria & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">" & sqlStrCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """"
            ' Both bounds exclusive: "> day before start" and "< day after final". These describe
            ' the same whole-day range as the inclusive form.
            Dim blnCriteriaExclusive As Boolean = strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">" & sqlStrCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<" & sqlStrFinalCriteriaMoins1 _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<" & sqlStrFinalCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">" & sqlStrCriteriaMoins1 _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">" & sqlStrCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<" & sqlStrFinalCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """" _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & "<" & sqlStrFinalCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & ">" & sqlStrCriteriaMoins1 & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """"
            ' Between accepts the two dates in either order. Because the earlier count check
            ' requires three criteria, this form can only match if getCriteriasInCondition splits
            ' a Between into separate entries.
            Dim blnCriteriaBetween As Boolean = strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & " between " & sqlStrCriteria & " and " & sqlStrFinalCriteria _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """ and " & Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & " between " & sqlStrFinalCriteria & " and " & sqlStrCriteria _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & " between " & sqlStrCriteria & " and " & sqlStrFinalCriteria & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """" _
                    Or strQuerySQLCondition.ToLower = Me.Resources.GetStringValue("var_fieldDate_Name").ToLower & " between " & sqlStrFinalCriteria & " and " & sqlStrCriteria & " and " & Me.Resources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & Me.Resources.GetStringValue("var_townCriteria").ToLower & """"

            ' A condition matching none of the twenty layouts, such as the town criterion placed
            ' between the two date bounds or extra spaces, gets response C.
            If Not blnCriteriaInclusive And Not blnCriteriaFinalExclusive And Not blnCriteriaStartExclusive And Not blnCriteriaExclusive And Not blnCriteriaBetween Then
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch tmpFunctionalException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU1x5606_Test_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw tmpNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the shared end-of-test tasks, closes the working copy opened by Init, restores the
    ''' settings saved in PreInit, and then runs the final cleanup on the copied file.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' appel du componant Commun...
            Dim intReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state returns early, and the file stays open and the settings unrestored.
            If intReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return intReadyState
            End If
            ' A failed close raises a plain Exception, which the general catch below wraps with
            ' the TestComplete error number.
            If My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))) = False Then Throw New Exception
            ' Uses the parameters captured in PreInit. They are Nothing if PreInit returned early
            ' before saving them.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)
            ' Gets the same destination file name that Init copied and opened, so the cleanup acts
            ' on that copy.
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
        Catch tmpFunctionalException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU1x5606_TestComplete_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw tmpNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
