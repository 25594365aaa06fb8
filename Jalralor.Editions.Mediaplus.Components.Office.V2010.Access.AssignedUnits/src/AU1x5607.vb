' Runs one assigned unit through a fixed sequence of Access phases: validate the application, copy
' a working database into the personal folder and open it, then open the client query in design
' view. A chain of checks confirms the workspace is still as prepared before the query's sorts and
' conditions are graded into a response message and score, and a final phase closes the file.
' State is shared across phases, so the order matters: user parameters saved in PreInit are
' restored in TestComplete, and client-table field names captured in InitComplete are the baseline
' PreTest compares against. Every phase rethrows WindowsApplicationException unchanged and wraps
' any other exception in one carrying that phase's own error number.
Imports System.Collections.Generic
Imports acc = Microsoft.Office.Interop.Access
Imports dao = Microsoft.Office.Interop.Access.Dao

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access

Imports compPreInit = Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component.PreInit
Imports compInit = Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component.Init
Imports compInitComplete = Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component.InitComplete
Imports compPreTest = Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component.PreTest
Imports compTestComplete = Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component.TestComplete
Imports jalralorCommonExceptions = Jalralor.Editions.Common.Exceptions

''' <summary>
''' Each override runs its own steps first and calls the base implementation only on the success
''' path, so an early non-OK return or an exception skips the base phase entirely.
''' </summary>
Friend Class AU1x5607
    Inherits AssignedUnitModel

#Region "Members"

#Region "Private enumerations"
    ''' <summary>
    ''' Only the first member has an explicit value, so the rest count up by one: PreInit 2247405,
    ''' Init 2247406, InitComplete 2247407, PreTest 2247408, Test 2247409 and TestComplete 2247410.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5607_PreInit_Error = 2247405
        AU1x5607_Init_Error
        AU1x5607_InitComplete_Error
        AU1x5607_PreTest_Error
        AU1x5607_Test_Error
        AU1x5607_TestComplete_Error
    End Enum
#End Region

#Region "Private attributes"

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete; if
    ''' PreInit returns early because the application is invalid, it is never assigned.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Receives the client table's field names, in table order, during InitComplete, and serves as
    ''' the reference list FieldTableOK checks the table against in PreTest.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString()
    ''' <summary>
    ''' Helper used only by Test to read whether the query has sorts or a condition and to list its
    ''' sorts.
    ''' </summary>
    Private pioQuery As New MyQuery()
#End Region

#Region "Public properties"
#Region "Overriden properties"
    ''' <summary>
    ''' Retourne l'identifiant unique de l'unité 
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Emplacement pour ajouter le Guid de l'unité affectée, obtenu grâce à l'assetant

        End Get
    End Property
#End Region

    ''' <summary>
    ''' Chemins de l'unité affectée
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            ' Narrows the base class's pioPaths to the Access-specific Paths type; CType raises
            ' InvalidCastException if the stored object is of an incompatible type.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#End Region


#Region "AssignedUnitModel methods"

#Region "Overriden Methods"
    ''' <summary>
    ''' Ajout : tâches communes de pré-initialisation
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit from this method, whether returning or throwing, calls FinTrace once to close
        ' this opening trace.
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' pré-initialisation de l'application
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = compPreInit.IsValidApplication(Resources)
            ' An invalid application stops the phase before CommonTasks or SaveParamUser run, so
            ' no user parameters are captured for TestComplete to restore.
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If
            ' CommonTasks runs first, then the user parameters are saved, then FinalTasks receives
            ' those just-saved parameters, so these three calls must keep this order.
            compPreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            pioUserParameters = compPreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            compPreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As jalralorCommonExceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other failure is wrapped with the original as inner exception and tagged with
            ' the PreInit error number, 2247405.
            Dim stMessage As String = "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString()
            Dim exc As New jalralorCommonExceptions.WindowsApplicationException(stMessage, ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5607_PreInit_Error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when all of the work above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Ajout : initialisation de l'unité affectée
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can reach them on every path.
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            ' Copie du fichier de travail
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the unit's source folder into the user's personal folder, which
            ' is resolved from Resources.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' File_DestinationName_1 names the copied file; the same key is used to open it here,
            ' to check it in PreTest and to close it in TestComplete, so all of these locations
            ' must agree.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before the database is opened from the destination folder.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
            ' Ouverture du fichier de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' Runs only after the working database has been opened successfully.
            compInit.FinalTasks(Resources)
        Catch ex As jalralorCommonExceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim stMessage As String = "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString()
            Dim exc As New jalralorCommonExceptions.WindowsApplicationException(stMessage, ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5607_Init_Error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exc
        Finally
            ' Runs after success and after either rethrow, releasing both references in every
            ' case.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Ajout : tâches communes de complémentaires d'initialisation
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        ' Counter for the field loop below.
        Dim ctr As Integer
        Try
            ' L'utilisateur voulait ... / tableau de résultats /On lui fournit les données nécessaires pour répondre à sa demande / trié rapidement par ordre décroissant de date
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(acc.AcObjectType.acQuery, Resources.GetStringValue("var_queryClients_Name"), True)
            ' The upper bound is evaluated once; with three fields, ctr runs 0 to 2 and three
            ' names are appended, and with zero fields the loop body never runs and the list stays
            ' empty.
            For ctr = 0 To My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                ' CurrentDb() and the TableDefs lookup are evaluated again on every pass.
                Me.tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(ctr).Name)
            Next
            'affichage de la requete
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryClients_Name"), acc.AcView.acViewDesign, acc.AcOpenDataMode.acEdit)

        Catch ex As jalralorCommonExceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            ' The text matches the Init phase, but the error number 2247407 tells the two phases
            ' apart.
            Dim stMessage As String = "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString()
            Dim exc As New jalralorCommonExceptions.WindowsApplicationException(stMessage, ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5607_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        ' Base InitComplete is reached only after the query has been opened in design view.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Ajout : Amorce le test
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The checks below run in a fixed order and the first non-OK state is returned at once,
        ' skipping every later check and the base PreTest.
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Test du type d'objet actif
            ReadyState = compPreTest.CommonTasks(Resources)
            ' General application checks must pass before the application is brought to the
            ' foreground and the file is examined.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            ' ramène à l'appli
            My.Component.ApplicationManager.Activate()
            ' Test de l'ouverture du fichier
            ReadyState = compPreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The database must be open at the same full path that Init built from the personal
            ' folder and the destination file name.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Existence checks for the table and query come before the opened, activated and mode
            ' checks, which assume those objects exist.
            ReadyState = compPreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), acc.AcObjectType.acTable, Resources) 'Test de l'existance de la table
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = compPreTest.isObjectExist(Resources.GetStringValue("var_queryClients_Name"), acc.AcObjectType.acQuery, Resources) 'Test de l'existance de la requete
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The query must be open and then the active object; both conditions are checked
            ' separately, in that order.
            ReadyState = compPreTest.isObjectOpened(Resources.GetStringValue("var_queryClients_Name"), acc.AcObjectType.acQuery, Resources) 'Test de l'ouverture de la requete
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = compPreTest.isObjectActivated(Resources.GetStringValue("var_queryClients_Name"), acc.AcObjectType.acQuery, Resources) 'Test de l'activation de la requete
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Each check hands back its own ReadyState, and that state is exactly what the caller
            ' receives on failure.
            ReadyState = compPreTest.IsInEditMode(Resources, False) 'Test du mode édition
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The table's mode is checked before the query's mode, so a table problem is reported
            ' first.
            ReadyState = compPreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), acc.AcObjectType.acTable, Resources) 'Test du mode de la table
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = compPreTest.IsValidMode(Resources.GetStringValue("var_queryClients_Name"), acc.AcObjectType.acQuery, Resources) 'Test du mode de la requete
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The query must be a DAO select query; any other query type fails here.
            ReadyState = compPreTest.TypeQueryOK(Resources.GetStringValue("var_queryClients_Name"), dao.QueryDefTypeEnum.dbQSelect, Resources) 'Test du type de requete

            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The query must draw its data from the client table named in Resources.
            ReadyState = compPreTest.SourceQueryOK(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources) 'Test de la source de la requete
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The query must contain the date field, which Test later looks for among the sorts.
            ReadyState = compPreTest.hasQueryField(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_fieldDate_Name"), Resources)

            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState

            End If

            'Test que la table n'ait pas changé de structure
            ReadyState = compPreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), Me.tInitFieldTable, Resources, "")
            ' FieldTableOK compares the table with the names captured in InitComplete, so the
            ' table's field structure must be unchanged since then; if InitComplete never ran, the
            ' reference list is empty.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

        Catch ex As jalralorCommonExceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim stMessage As String = "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString()
            Dim exc As New jalralorCommonExceptions.WindowsApplicationException(stMessage, ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5607_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Only a run in which every check above returned OK gets here.
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Effectue les tests sur la vue
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' The ByRef result is replaced before anything else, so every early return below leaves
        ' the caller a new Result whose Score was not set here.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Dim qdf As dao.QueryDef
        Try
            ' Looking up a query name that is not present throws, and that exception is wrapped
            ' with the Test error number, 2247409.
            qdf = My.Component.ApplicationManager.Application.CurrentDb().QueryDefs(Resources.GetStringValue("var_queryClients_Name"))
            ' Analyse de la condition

            'Rappel de la demande du User 
            'Consultation des données des fiches clients sous Access. 
            'L'utilisateur voulait pouvoir : 
            'identifier les compagnies de ses clients 
            'Savoir ou les trouver 
            'Les contacter

            'Rappel de la tâche de l'utilisateur
            'Grâce à la MàJ y relative, l'utilisateur pourra mieux connaître  ses contacts et prendre des nouvelles 
            'plus fréquemment. 
            'Temoins de succes
            'missions 1et 2 pas de champ date 
            'pas de condition 
            'tri par ordre décroissant de date 
            'Tableau des résultats 
            'On lui fournit les données nécessaires pour répondre à sa 
            'demande

            'Analyse de la vue
            'mission 1: pas de champ date
            'mission 2:pas de champ date

            'Toutes les mision
            If Not Me.pioQuery.hasSort(qdf) Then
                ' A query with no sort at all gets response A and an OK state; an OK state here
                ' only means grading finished, not that the answer was right.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' On récupère les tris de la requete
            Dim lst As List(Of String()) = Me.pioQuery.getSorts(qdf)
            Dim stSortQuery As String()
            ' List.Find returns the first matching entry, or Nothing when no sort involves the
            ' date field.
            stSortQuery = lst.Find(AddressOf Me.findDateContactSort)

            ' mission 1 
            If stSortQuery Is Nothing Then
                ' Sorts that exist but none on the date field also give response A.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' mission 1
            If stSortQuery(1).ToLower = "asc" Then
                ' ToLower makes the direction test case-insensitive, so both "ASC" and "asc" give
                ' response B; any other direction value falls through to the next check.
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' mission2
            If lst.Count > 1 Then
                ' The date sort must be the only sort: with a non-ascending date sort plus one
                ' other sort, Count is 2 and the answer gets response C.
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Any filter condition on the query gives response D, even when the sort is otherwise
            ' correct.
            If Me.pioQuery.hasCondition(qdf) Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Only a query with exactly one non-ascending sort on the date field and no condition
            ' reaches this full score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As jalralorCommonExceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim stMessage As String = "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString()
            Dim exc As New jalralorCommonExceptions.WindowsApplicationException(stMessage, ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5607_Test_Error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc
        End Try
        ' The success trace carries "Ok" in the same slot where the early returns put the response
        ' key.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Ajout : tâches communes complémentaires du TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' If CommonTasks reports non-OK, the working file is not closed and the user
            ' parameters are not restored.
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = compTestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Fermeture du fichier de travail
            compTestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Hands back the parameters captured in PreInit; this must follow closing the working
            ' file.
            compTestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Runs last, receiving the unit's paths and the same destination file name used
            ' throughout.
            compTestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch ex As jalralorCommonExceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim stMessage As String = "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString()
            Dim exc As New jalralorCommonExceptions.WindowsApplicationException(stMessage, ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5607_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after closing, restoring and the final tasks have all succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region


#Region "Private functions"

#Region "Fils connecteurs"
    ''' <summary>
    ''' Predicate for List.Find in Test: true when element 0 of a sort entry contains the date field
    ''' name from Resources; only that name is lowercased, so Contains, being case-sensitive,
    ''' matches only when element 0 holds it in lowercase.
    ''' </summary>
    Private Function findDateContactSort(ByVal item As String()) As Boolean
        If (item(0).Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower)) Then
            Return True
        End If
        Return False
    End Function
#End Region

#End Region

End Class
