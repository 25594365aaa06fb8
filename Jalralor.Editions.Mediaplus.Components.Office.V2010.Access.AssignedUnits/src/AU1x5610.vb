Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>Gestion de l'unité assignée 1.5.6.10 : Editeur de requêtes (Introduction)</summary>
Friend Class AU1x5610
    Inherits AssignedUnitModel


#Region "Définition des propriétés"

    ''' <summary>Représente le guid de la classe (Unité assignée)</summary>
    Public Overrides ReadOnly Property Guid As Guid
        Get


        End Get
    End Property

    ''' <summary>Chemins et noms de fichiers pour cette unité</summary>
    Protected Property Paths As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Définition des types énumérés "

    ''' <summary>Définition des numéros d'erreurs propres à l'unité assignée</summary>
    Private Enum enuExceptionNumber
        ''' <summary>Erreur levée durant la phase PréInit</summary>
        AU1x5610_PreInit_Error = 2247423
        ''' <summary>Erreur levée durant la phase Init</summary>
        AU1x5610_Init_Error = 2247424
        ''' <summary>Erreur levée durant la phase InitComplete</summary>
        AU1x5610_InitComplete_Error = 2247425
        ''' <summary>Erreur levée durant la phase PréTest</summary>
        AU1x5610_PreTest_Error = 2247426
        ''' <summary>Erreur levée durant la phase Test</summary>
        AU1x5610_Test_Error = 2247427
        ''' <summary>Erreur levée durant la phase TestComplete</summary>
        AU1x5610_TestComplete_Error = 2247428
    End Enum

#End Region


#Region "Contrôles unités assignées"

    ''' <summary>Gestion des paramètres utilisateur du poste</summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>Gestion des champs de la table clients</summary>
    Private tInitFieldTable As New Tools.MyListOfString()

    ''' <summary>Gestion de requetes</summary>
    Private pioQuery As New Tools.MyQuery()

#End Region

#Region "Phases d'exécution de l'unité assignée - Configuration"

#Region " PHASE : PréInit"

    ''' <summary>
    ''' Phase de préinitialisation
    ''' </summary>
    ''' <returns>Etat de l'exécution</returns>
    Public Overrides Function PreInit() As ReadyState
        ' Every phase follows the same pattern: each exit path, including early returns and
        ' both catch blocks, calls FinTrace so that each DebutTrace has a matching end trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))

        Try

            'Controle de version logiciel
            Dim result As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' If the version check fails, nothing else runs: Access processes are left alone
            ' and the user's settings are neither saved nor changed.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return result
            End If

            ' On ferme toutes les instances d'access / Arret de tous les process
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des parametres acces de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            ' Paramétrage des option acces
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)


        Catch exp As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown
            ' unchanged, so it keeps the error number set where it was raised.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number, so the caller can
            ' tell which phase failed.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5610_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw exp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
        ' The base PreInit is only reached when every step of this class has succeeded.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " PHASE : Init"

    ''' <summary>
    ''' Phase d'initialisation
    ''' </summary>
    ''' <returns>Etat de l'exécution</returns>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos
        Try

            ' Copie du fichier à traiter dans le répertoire de travail
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' The same destination name is used again in PreTest, Test and TestComplete to
            ' locate the working copy.
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            ' The copy must be in place before the open below, because the database opened is
            ' the copy in the personal folder, not the source file.
            FileSystem.FileCopy(folderInfo)

            ' On ouvre le fichier access pour l'utilisateur
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(folderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' On effectue les taches eventuelles communes
            My.Component.Init.FinalTasks(Resources)

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5610_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally
            ' Both references are released on every path, including when the copy or the open
            ' throws.
            fileInfo = Nothing
            folderInfo = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " PHASE : InitComplete"

    ''' <summary>
    ''' Phase d'initialisation complémentaire
    ''' </summary>
    ''' <returns>Etat de l'exécution</returns>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim indice As Integer

        Try
            ' Action à réaliser dans la phase d'InitComplete

            ' 1 - Apres avoir fait un clique droit sur la requete 'CompteDepa' --> Mode création
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryCompteDept_Name"), True)

            ' 2 - Tables et champs de TB_CLIENTS
            For indice = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                ' The field names of the clients table are captured before the learner edits
                ' anything; PreTest compares the table against this list with FieldTableOK.
                Me.tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(indice).Name)
            Next

            ' 3, bis - Sélection de la table Clients : clic droit -- > ouvrir la requete
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)


        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5610_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PHASE : PréTest"

    ''' <summary>
    ''' Phase du pretest
    ''' </summary>
    ''' <returns>Etat de l'exécution</returns>
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))
        Dim result As ReadyState

        Try
            ' On teste la valeur du return de tous les PreTest du component MyComponent
            result = My.Component.PreTest.CommonTasks(Resources)
            ' The common checks run first; the first check that is not Ok is returned as is,
            ' and the checks after it are skipped.
            If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' Si ce n'est pas 'Ok', on retourne la valeur du return et on traite plus rien

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If
            ' Code complémentaire à la classe mère
            ' Focus sur l'application
            My.Component.ApplicationManager.Activate()

            ' Attendre que la base soit ouverte avant le lancement du test
            ' C'est à dire que le .laccdb est présent
            result = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not (result.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result

            End If

            ' 1 - La table "TB_CLIENTS" existe
            result = My.Component.PreTest.ISObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not (result.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

            ' La requete 'compte_Depa' existe
            result = My.Component.PreTest.ISObjectExist(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If Not (result.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

            ' 2 - requete ouverte
            result = My.Component.PreTest.ISObjectOpened(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

            ' 3 - Requete activée
            result = My.Component.PreTest.ISObjectActivated(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If Not (result.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

            ' 4 - MOde creation
            result = My.Component.PreTest.IsInEditMode(Resources, False)
            If Not (result.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

            ' 5 - Mode création
            result = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not (result.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If
            result = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If Not (result.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

            ' 5 - Test requete
            result = My.Component.PreTest.TypeQueryOK(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect, Resources)
            If Not (result.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

            ' 6 - requete selectionnant les champs de la table 'TB_Clients'
            result = My.Component.PreTest.SourceQueryOK(Resources.GetStringValue("var_queryCompteDept_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)
            If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

            ' 7 - Test nombre de champs
            result = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), Me.tInitFieldTable, Resources, "")
            If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return result
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5610_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw exp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
        Return MyBase.PreTest
    End Function

#End Region

#End Region

#Region " Phase d'exécution de l'unité assignée - Test"

    ''' <summary>
    ''' Phase de test
    ''' </summary>
    ''' <param name="result">Résultat du test à remonter à web bac à sable : result.score et result.message</param>
    ''' <returns>Etat de l'exécution</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        ' The caller's result is replaced before anything else, so it is never Nothing, even
        ' when an exception is thrown below.
        result = New Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Test))

        Dim reg_Query As Microsoft.Office.Interop.Access.Dao.QueryDef
        Dim resultat As List(Of String)
        Dim _queryText As String
        Dim fi As String

        Try

            ' This looks up the query by name in DAO; a missing query raises an error, which
            ' is wrapped as a Test error.
            reg_Query = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryCompteDept_Name"))

            ' 0 - Vérifier que la requete contient des champs
            resultat = Me.pioQuery.getFields(reg_Query)
            ' A wrong answer still returns an Ok state: a grading failure is not an execution
            ' failure. Score keeps its default and only the message changes.
            If resultat.Count = 0 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Récupération de la requete formater : 
            _queryText = Me.pioQuery.formatSQLString(reg_Query.SQL, False, False).ToLower()

            ' 1 - Requete contient une requete regroupement : 

            If Not (_queryText.Contains("count" & Resources.GetStringValue("var_tableClients_Name").ToLower & "." &
                    Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ")) And
                   Not (Me.pioQuery.formatSQLString(reg_Query.SQL, False, False).ToLower.Contains(
                       "count" & Resources.GetStringValue("var_fieldCodeCli_Name").ToLower() & " as ")) Then  ' Attention : on regarde le champ code_client (car c'est la clé primaire)

                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' 2 - Tous les champs sélectionnés sont regroupés : 
            For Each fi In resultat

                ' This is a substring match on each selected field: any field whose text
                ' contains one of these client columns means the learner selected more than
                ' the department and the count.
                If fi.ToLower.Contains(Resources.GetStringValue("var_fieldTitre_Name").ToLower) Or
                        fi.ToLower.Contains(Resources.GetStringValue("var_fieldName_Name").ToLower) Or
                        fi.ToLower.Contains(Resources.GetStringValue("var_fieldAddress_Name").ToLower) Or
                        fi.ToLower.Contains(Resources.GetStringValue("var_fieldCp_Name").ToLower) Or
                        fi.ToLower.Contains(Resources.GetStringValue("var_fieldTown_Name").ToLower) Or
                        fi.ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) Or
                        fi.ToLower.Contains(Resources.GetStringValue("var_fieldObservations_Name").ToLower) Then
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Next

            ' 3 - Clause condition et having :

            If (Me.pioQuery.hasCondition(reg_Query) Or Me.pioQuery.hasHaving(reg_Query)) Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' 4 - Clause group by
            If Not (Me.pioQuery.hasGroup(reg_Query)) Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Verification du champ departement est bien regroupé
            ' Préfixé ou non par le nom de la table
            If Not (Me.pioQuery.getGroups(reg_Query).Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." &
                                                         Resources.GetStringValue("var_fieldDepartement_Name").ToLower)) And
                Not (Me.pioQuery.getGroups(reg_Query).Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower)) Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' 5 - Le champ departement fait partie des champs de la requete
            If Not resultat.Contains(Resources.GetStringValue("var_fieldDepartement_Name")) Then
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Traitement du résultat
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5610_Test_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw exp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " Phase d'exécution de l'unité assignée - Finalisation"

#Region "Phase TestComplete"

    ''' <summary>
    ''' Phase testcomplete
    ''' </summary>
    ''' <returns>Etat de l'exécution</returns>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))

        Try
            Dim result As ReadyState
            ' On teste la valeur du return de tous les test complete du component MyComponent
            result = My.Component.TestComplete.CommonTasks(Resources)
            ' If the common checks fail, the working file stays open and the user's settings
            ' are not restored.
            If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' Si ce n'est pas 'Ok', on retourne la valeur du return et on traite plus rien
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return result
            End If

            ' On ferme le fichier access associé à l'unité assignée
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Remise en état des paramètres utilisateur de session
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Supprssion des fichiers de travail (sauvegarde, image, ... )
            My.Component.TestComplete.FinalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x5610_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw exp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
