Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU1x5618
    Inherits AssignedUnitModel

#Region "Fields"

    ''' <summary>
    ''' This is set in PreInit and handed back to RestoreParamUser in TestComplete. If PreInit
    ''' returns early, before SaveParamUser, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' This holds the field names of the Commandes table as found in InitComplete. PreTest passes
    ''' them to FieldTableOK to check the table still has its fields.
    ''' </summary>
    Private tInitFieldCommandesTable As New Tools.MyListOfString
    ''' <summary>
    ''' This holds the field names of the Contacts table as found in InitComplete, for the same
    ''' FieldTableOK check in PreTest.
    ''' </summary>
    Private tInitFieldContactsTable As New Tools.MyListOfString
    Private pioQuery As New Tools.MyQuery
    ''' <summary>
    ''' This holds the SQL of the reference query, captured in InitComplete before the learner
    ''' works. PreTest hands it to SQLQueryOK to detect changes to that query.
    ''' </summary>
    Private sSQLInitString As String

    'Code d'erreur spécifique
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own number, set on the wrapping exception so the caller can tell
        ''' which phase failed.
        ''' </summary>
        AU1x5618_PreInit_Error = 2247477
        AU1x5618_Init_Error = 2247478
        AU1x5618_InitComplete_Error = 2247479
        AU1x5618_PreTest_Error = 2247480
        AU1x5618_Test_Error = 2247481
        AU1x5618_TestComplete_Error = 2247482
    End Enum

#End Region

#Region " GDU "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Pré-initialisation de la DU
    ''' </summary>
    ''' <returns>
    ''' Retourne Ready avec un cycle de vie valide dans 
    ''' le cas où tout est OK sinon false
    ''' </returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try
            'Vérification que l?application courante(Access) est correct 
            Dim tResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ready result returns before CommonTasks and SaveParamUser. In that case no
            ' user settings are saved, and pioUserParameters stays Nothing.
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            'Tâches communes de pré-initialisation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Enregistement des paramètres de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Fin de la phase de pré-initialisation
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            ' A WindowsApplicationException is rethrown unchanged so that its own ErrorNumber
            ' survives. Only other exceptions are wrapped with this class's number.
            Throw
        Catch ex As Exception
            Dim enEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                 ex)
            enEx.ErrorNumber = enuExceptionNumber.AU1x5618_PreInit_Error
            Trace.TraceError(("Error : " & enEx.ToString))

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw enEx
        End Try
        ' TraceHelp
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        ' The base result is returned only after every local step has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la DU
    ''' </summary>
    ''' <returns>
    ''' Retourne Ready avec un cycle de vie valide dans 
    ''' le cas où tout est OK sinon false
    ''' </returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Dim tFiles As FileInfos
        Dim tFoldInfo As FolderInfos

        Try
            'Copie du fichier à travailler dans le PersonalPath
            tFoldInfo = New FolderInfos
            tFoldInfo.SourceFolder = Paths.SourceFilePath
            tFoldInfo.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The destination name used here must match the one used in OpenCurrentDatabase,
            ' IsDatabaseOpened, CloseWorkingFile and finalTasks. All of them read
            ' File_DestinationName_1.
            tFiles = New FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))

            tFoldInfo.FileInfosList.Add(tFiles)

            ' The copy must run before the open, because the database opened below is the copy in
            ' the personal path, not the file under SourceFilePath.
            FileSystem.FileCopy(tFoldInfo)


            'Ouverture du fichier à travailler
            My.Component.ApplicationManager.Application.OpenCurrentDatabase( _
                           System.IO.Path.GetFullPath(System.IO.Path.Combine(tFoldInfo.DestinationFolder, _
                                                                             Resources.GetStringValue("File_DestinationName_1"))), _
                           False)

            'Fin de la phase d'initialisation
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim enEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                 ex)
            enEx.ErrorNumber = enuExceptionNumber.AU1x5618_Init_Error
            Trace.TraceError(("Error : " & enEx.ToString))

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw enEx
        Finally
            tFiles = Nothing
            tFoldInfo = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete de la DU
    ''' </summary>
    ''' <returns>
    ''' Retourne Ready avec un cycle de vie valide dans 
    ''' le cas où tout est OK sinon false
    ''' </returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try
            ' The third argument True selects the query in the Navigation Pane rather than in an
            ' open window.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_QuerySelect"), True)
            ' Récupérer tous les champs de la table commandes
            Dim iI As Integer
            ' Field names are recorded after the database is opened and before the learner edits
            ' it. A table with no fields gives a count of zero, so the loop body never runs.
            For iI = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableCommandes_Name")).Fields.Count - 1
                tInitFieldCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableCommandes_Name")).Fields(iI).Name)
            Next iI

            ' Récupérer tous les champs de la table contacts
            Dim iO As Integer

            For iO = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableContacts_Name")).Fields.Count - 1
                tInitFieldContactsTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableContacts_Name")).Fields(iO).Name)
            Next iO

            ' Sauvegarder la requête AR071_30
            sSQLInitString = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(Resources.GetStringValue("var_queryCommandes_Name")).SQL

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim enEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                 ex)
            enEx.ErrorNumber = enuExceptionNumber.AU1x5618_InitComplete_Error
            Trace.TraceError(("Error : " & enEx.ToString))

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw enEx
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest de la DU
    ''' </summary>
    ''' <returns>
    ''' Retourne Ready avec un cycle de vie valide dans 
    ''' le cas où tout est OK sinon false
    ''' </returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        ' The checks run in a fixed order and the first non-Ready result is returned as is. The
        ' open-database check must stay ahead of the object checks, because those read the current
        ' database.
        Try
            ' Tâches communes de pré-test
            Dim tResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If
            ' Access is brought to the front only after the common tasks pass, so the checks below
            ' run against the active application.
            My.Component.ApplicationManager.Activate()

            ' Vérifier si une base de données est ouverte
            tResult = My.Component.PreTest.IsDatabaseOpened(Resources, _
                        System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), _
                                                    Resources.GetStringValue("File_DestinationName_1"))))
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérifier si un objet QueryDef existe
            tResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérifier si un objet table existe (table Commandes)
            tResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérifier si un objet table existe (table Contacts)
            tResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérifier que l'utlisateur n'est pas en mode édition
            tResult = My.Component.PreTest.IsInEditMode(Resources, False)
            ' The False argument is passed through to IsInEditMode. The step returns as soon as
            ' the result is not Ready.
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérification que l'élément à sauvegarder  est un objet de type Requete
            tResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryCommandes_Name"), _
                                                       Microsoft.Office.Interop.Access.AcObjectType.acQuery, _
                                                       Resources)
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérification que l'élément "Commandes" est un objet de type Table
            tResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableCommandes_Name"), _
                                                       Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                                                       Resources)
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérification que l'élément "Contacts" est un objet de type Table
            tResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableContacts_Name"), _
                                                       Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                                                       Resources)
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérifier si la table Commandes a tous ses champs requis
            tResult = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableCommandes_Name"), _
                                                        tInitFieldCommandesTable, _
                                                        Resources, _
                                                        "")
            ' The field list used here is the one recorded in InitComplete, so InitComplete must
            ' have run on the same instance first.
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérifier si la table Contacts a tous ses champs requis
            tResult = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableContacts_Name"), _
                                                        tInitFieldContactsTable, _
                                                        Resources, _
                                                        "")
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            ' Vérifier si l'utilisateur a fait des changements sur la requête AR071_30
            tResult = My.Component.PreTest.SQLQueryOK(Resources.GetStringValue("var_queryCommandes_Name"), _
                                                      sSQLInitString, _
                                                      Resources)
            ' The query SQL is compared against the snapshot taken in InitComplete, so edits made
            ' by the learner before this step show up here.
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim enEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                 ex)
            enEx.ErrorNumber = enuExceptionNumber.AU1x5618_PreTest_Error
            Trace.TraceError(("Error : " & enEx.ToString))
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw enEx
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test de la DU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim tAllSQLQueries As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        Dim tAllCrosstabQueries As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        Dim tAllCommandesQueries As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)

        ' The caller's result object is replaced on entry. Every exit, including a thrown
        ' exception, leaves the caller holding this new object.
        result = New AssignedUnit.Result

        ' Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try

            ' Récupérer toutes les requêtes Analyse croisée
            For Each oQuery As Microsoft.Office.Interop.Access.Dao.QueryDef In My.Component.ApplicationManager.Application.CurrentDb.QueryDefs
                ' Only dbQCrosstab queries enter this list. Select, action and
                ' other query types are ignored from here on.
                If oQuery.Type = Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQCrosstab Then
                    tAllCrosstabQueries.Add(oQuery)
                End If
            Next

            ' Est-ce que l'utilisateur a des requêtes Analyse croisée ?
            If tAllCrosstabQueries.Count = 0 Then

                ' Message (HTML)
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' Trace
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_A")

                ' On ne retourne pas une erreur (Case A)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Récupérer toutes les requêtes qui font référence seulement à la
            ' table Commandes (référence simple)
            For Each oQuery As Microsoft.Office.Interop.Access.Dao.QueryDef In tAllCrosstabQueries
                ' Only crosstab queries that read from exactly one source are kept. A crosstab
                ' that joins Commandes with Contacts is dropped here.
                If pioQuery.getTables(oQuery).Count = 1 Then
                    If pioQuery.getTables(oQuery).Item(0).ToLower = Resources.GetStringValue("var_queryCommandes_Name").ToLower Then
                        tAllCommandesQueries.Add(oQuery)
                    End If
                End If
            Next

            ' Est-ce que l'utilisateur a utilisé la table Commandes pour les requêtes ?
            If tAllCommandesQueries.Count = 0 Then

                ' Message (HTML)
                result.Message = Resources.GetStringValue("Html_Response_B")

                ' Trace
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_B")

                ' On ne retourne pas une erreur (Case A)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Récupérer toutes les requêtes groupées par vendeur
            For Each oQuery As Microsoft.Office.Interop.Access.Dao.QueryDef In tAllCommandesQueries
                ' A query qualifies only if it has exactly one group-by column, and that column is
                ' the seller field written either bare or qualified with the source name
                ' ("source.field"). The comparison is case-insensitive because both sides are
                ' lowered.
                If pioQuery.getGroups(oQuery).Count = 1 _
                    AndAlso (pioQuery.getGroups(oQuery).Item(0).ToLower = Resources.GetStringValue("var_fieldVendeur_Name").ToLower _
                    Or pioQuery.getGroups(oQuery).Item(0).ToLower = (Resources.GetStringValue("var_queryCommandes_Name").ToLower) + "." + (Resources.GetStringValue("var_fieldVendeur_Name").ToLower)) Then
                    tAllSQLQueries.Add(oQuery)
                End If
            Next

            ' Est-ce que l'utilisateur a groupé la requête par vendeur ?
            If tAllSQLQueries.Count = 0 Then

                ' Message (HTML)
                result.Message = Resources.GetStringValue("Html_Response_C")

                ' Trace
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_C")

                ' On ne retourne pas une erreur (Case A)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            Dim bValue1 As Boolean = False
            Dim bValue2 As Boolean = False

            ' The two flags accumulate across every candidate query and are never reset inside the
            ' loop, so the pivot test and the count test may each be met by a different query and
            ' still give full marks.
            For Each oQuery As Microsoft.Office.Interop.Access.Dao.QueryDef In tAllSQLQueries
                ' Est-ce que l'utilisateur a tabulé dans la requête croisée la ligne "Mois" par date ?
                If pioQuery.formatSQLString(oQuery.SQL, False, False).ToLower.Contains("pivot " + Resources.GetStringValue("var_fieldMois_Name").ToLower) _
                    Or (pioQuery.formatSQLString(oQuery.SQL, False, False).ToLower.Contains("pivot " + Resources.GetStringValue("var_queryCommandes_Name").ToLower + "." + (Resources.GetStringValue("var_fieldMois_Name").ToLower))) _
                    Then
                    bValue1 = True
                End If

                ' Est-ce que l'utilisateur a tabulé dans la requête croisée la colonne "Nombre de commandes" par nombre ?
                If pioQuery.formatSQLString(oQuery.SQL, False, False).ToLower.Contains("transform count" + Resources.GetStringValue("var_fieldNumCom_Name").ToLower) _
                   Or (pioQuery.formatSQLString(oQuery.SQL, False, False).ToLower.Contains("transform count" + (Resources.GetStringValue("var_queryCommandes_Name").ToLower) + "." + (Resources.GetStringValue("var_fieldNumCom_Name").ToLower))) _
                   Then
                    bValue2 = True
                End If
            Next

            ' The pivot check comes before the count check, so a query missing both gets
            ' Html_Response_D, never E.
            If bValue1 = False Then

                ' Message de réponse
                result.Message = Resources.GetStringValue("Html_Response_D")

                ' Trace
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_D")

                ' On ne retourne pas une erreur (Case A)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If bValue2 = False Then

                ' Message de réponse
                result.Message = Resources.GetStringValue("Html_Response_E")

                ' Trace
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_E")

                ' On ne retourne pas une erreur (Case A)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Score is set only here, once every check has passed. Each earlier return reports
            ' Ready with just a message and leaves Score untouched.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw

        Catch ex As Exception
            Dim enEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _
                 ex)
            enEx.ErrorNumber = enuExceptionNumber.AU1x5618_Test_Error
            Trace.TraceError(("Error : " & enEx.ToString))
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw enEx
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
        ' This is reached only after the try block finishes without an early return, that is,
        ' after Score was set to 100.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' The working file is closed before the user settings are restored. finalTasks runs last and
    ''' receives the same destination file name that was opened in Init.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try
            'Tâches communes de fin de test
            Dim tResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ready result from the common tasks skips closing the file and restoring the
            ' user settings.
            If tResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tResult
            End If

            'Fermeture de l?application de travail / sauvegarde automatique des travaux si l?utilisateur l?a autorisé
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Fin de la phase de TestComplete
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw

        Catch ex As Exception
            Dim enEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                 ex)
            enEx.ErrorNumber = enuExceptionNumber.AU1x5618_TestComplete_Error
            Trace.TraceError(("Error : " & enEx.ToString))
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw enEx
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Return MyBase.TestComplete()
    End Function
End Class
