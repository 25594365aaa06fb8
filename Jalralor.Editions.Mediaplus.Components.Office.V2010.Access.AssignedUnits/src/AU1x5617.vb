Option Strict On
Option Explicit On

Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

''' <summary>
''' Grades one exercise through the overridden phases of AssignedUnitModel. The phases share
''' state through fields: PreInit saves the learner's settings for TestComplete to restore, and
''' InitComplete records the table's field names for PreTest to compare against. They must
''' therefore run on the same instance and in order.
''' </summary>
Friend Class AU1x5617
    Inherits AssignedUnitModel

#Region "Globals"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' DirectCast throws InvalidCastException if the base field holds another type, and gives
    ''' Nothing if it is unset.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Set in PreInit and consumed by RestoreParamUser in TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled in InitComplete from the articles table's field names and read in PreTest.
    ''' </summary>
    Private tInitFieldArticlesTable As New MyListOfString
    ''' <summary>
    ''' Used only to normalise the query's SQL before it is compared in Test.
    ''' </summary>
    Private pioQuery As New MyQuery()

    ''' <summary>
    ''' Enumération pour la liste des erreurs du composant
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber

        ''' <summary>
        '''Erreur durant la pré-initialisation de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU1x5617_PreInit_Error = &H224B2F

        ''' <summary>
        '''Erreur durant l'initialisation de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU1x5617_Init_Error

        ''' <summary>
        '''Erreur durant le init complete de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU1x5617_InitComplete_Error

        ''' <summary>
        '''Erreur durant le pré-test de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU1x5617_PreTest_Error

        ''' <summary>
        '''Erreur durant le test de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU1x5617_Test_Error

        ''' <summary>
        '''Erreur durant le test complete de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU1x5617_TestComplete_Error
    End Enum

#End Region

#Region "PreInit"
    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Implémentation technique avant lancement des actions de copie du material et 
    ''' ouverture du pad par le hub
    '''</summary>
    '''<returns>Retourne un Enum indiquant la bonne ou mauvaise exécution de la phase de 
    ''' pré-initialisation : Réussite ou Erreur bloquante </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim lReadyState As AssignedUnit.ReadyState

            'Vérification que l'environnement d'exécution est correct
            lReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' On a non-OK state the base PreInit is not called, and none of the later
            ' preparation runs.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The learner's settings are saved before FinalTasks, which receives them.
            ' TestComplete restores them from this field. If an error occurs before this line,
            ' the field stays Nothing.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)


        Catch ex As Exceptions.WindowsApplicationException
            ' Exceptions of this type are rethrown untouched, so their existing error number
            ' is kept. Only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            'Erreur bloquante
            Dim NewEx As New Exceptions.WindowsApplicationException( _
            String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)

            ' Each phase uses its own enum member, so the error number identifies the failing
            ' phase. The members after the first take consecutive values.
            NewEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5617_PreInit_Error)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class's result is returned as is.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Implémentation technique de début d'action qui applique les modifications 
    ''' à apporter au Material 
    '''</summary>
    ''' '''<returns>Retourne un Enum indiquant la bonne ou mauvaise exécution de la phase ' 
    ''' d'initialisation : Réussite ou Erreur bloquante </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim lFileInfos As Base.Component.FileInfos
        Dim pioFolderInfos As Base.Component.FolderInfos

        'Copie du fichier de la MaterialList dans le dossier de l'utilisateur
        Try
            pioFolderInfos = New Base.Component.FolderInfos

            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The destination file name key is reused to open the file here, to locate it in
            ' PreTest, and to close and finalize it in TestComplete. All of these must keep
            ' reading the same resource key.
            lFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(lFileInfos)
            ' The copy must come before the database is opened, because the open call targets
            ' the copy in the learner's personal folder, never the source. The database is
            ' opened non-exclusively (second argument False).
            Base.Component.FileSystem.FileCopy(pioFolderInfos)

            ' Ouverture de la base de données qui se trouve dans le dossier de l'utilisatuer
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'Erreur bloquante
            Dim NewEx As New Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            NewEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5617_Init_Error)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NewEx
        Finally
            lFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Implémentation technique à mettre en oeuvre en fin du traitement d'intialisation 
    '''</summary>
    '''<returns>Retourne un Enum indiquant la bonne ou mauvaise exécution de la 
    ''' phase d'initialisation : Réussite ou Erreur bloquante</returns>
    ''' <remarks>
    '''</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Try

            ' ouverture de la requete Maj
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryMaj_Name"), True)


            ' The field names of the table are recorded here, before the query is opened in
            ' design view for the learner. PreTest passes this list to FieldTableOK to detect
            ' fields that were renamed, deleted or changed. The list reflects the database
            ' copied in Init, so this phase must run after Init.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields.Count - 1
                tInitFieldArticlesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields(i).Name)
            Next


            ' Ouverture de la requetes
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Erreur bloquante
            Dim NewEx As New Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            NewEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5617_InitComplete_Error)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' -----------------------------------------------------------------------------
    '''<summary>
    '''Implémentation technique de vérification des tests préalables à l’action du test
    '''</summary>
    '''<returns>Retourne un Enum indiquant la bonne ou mauvaise exécution de la phase 
    ''' de pré-test : Réussite ou Erreur  </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Checks run in a fixed order, and the first non-OK state is returned immediately.
        ' Later checks, and MyBase.PreTest, are then skipped.
        Try
            Dim lReadyState As AssignedUnit.ReadyState
            lReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Access is activated before any of the database and object checks below inspect
            ' it.
            My.Component.ApplicationManager.Activate()

            ' Controle que la base de données est ouverte 
            lReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Contrôle que les requêtes existent
            lReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Contrôle que la requêtes est jouvert
            lReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            ' The query must exist, be open, and be the active object before its mode is
            ' checked further down.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' controle que la requête est activée
            lReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If


            ' Controle que l'objet Articles n'est pas en cours d'édition
            lReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Controle que la table Articles n'est pas en mode Dessin
            lReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Controle que la requete n'est pas en mode Dessin
            lReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Controle que les champs de la table Articles n'ont pas été modifiées, renommés ou supprimées
            lReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableArticles_Name"), tInitFieldArticlesTable, Resources, "")
            ' Compares the current fields against the list recorded in InitComplete. If
            ' InitComplete did not run on this instance, that list is empty.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'Erreur bloquante
            Dim NewEx As New Exceptions.WindowsApplicationException( _
            String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)

            NewEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5617_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", NewEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Implémentation technique de contrôle de l’action par rapport à 
    ''' la réponse attendue
    '''</summary>
    '''<returns>Retourne un Enum indiquant la bonne ou mauvaise exécution de la phase ' 
    ''' de test: Réussite ou Erreur </returns>
    ''' <param name="result">Objet qui contiendra le résultat du test ainsi que le 
    ''' score obtenu par l'apprenant</param>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' déclaration des variables 
        Dim lQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef
        Dim lString As String = ""

        ' The Result is assigned before the Try. Because the parameter is ByRef, the caller's
        ' variable holds a new Result even when the test throws.
        result = New Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' controle si c'est une requete Mise à jour
            lQueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryMaj_Name"))
            ' The answer is checked in three stages, and the first failure picks the message:
            ' the query type (C), then the assigned field (A), then the expression (B). A
            ' wrong answer is not an error: it still returns OK, and only Message tells it
            ' apart. A query name missing from QueryDefs makes DAO throw, which ends up as
            ' AU1x5617_Test_Error.
            If lQueryDef.Type <> Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQUpdate Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' The SQL is lower-cased here, and each check below also strips spaces, so spacing
            ' and case in the learner's query do not matter. For example, with a field named
            ' prix, "UPDATE Articles SET Prix = Prix * 0.95" becomes
            ' "updatearticlessetprix=prix*0.95". That contains both "prix=" and
            ' "prix=prix*0.95", so it passes both checks.
            lString = (pioQuery.formatSQLString(lQueryDef.SQL, False, False)).ToLower

            ' Contrôle que le bon champ a été renseigné.
            If Not (lString.Replace(" ", "").Contains(Resources.GetStringValue("var_fieldPU_Name").ToLower & "=")) And Not (lString.Replace(" ", "").Contains(Resources.GetStringValue("var_tableArticles_Name").ToLower & "." & Resources.GetStringValue("var_fieldPU_Name").ToLower & "=")) Then
                ' The assigned field may be written bare or qualified with the table name.
                ' Both names come from resources, so renaming the field or table in the
                ' practice database requires the resource values to change with it.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Contrôle que la bonne opération a été réalisée 
            If Not (lString.Replace(" ", "").Contains(Resources.GetStringValue("var_fieldPU_Name").ToLower & "=" & Resources.GetStringValue("var_fieldPU_Name").ToLower & "*0.95")) And _
               Not (lString.Replace(" ", "").Contains(Resources.GetStringValue("var_fieldPU_Name").ToLower & "=" & Resources.GetStringValue("var_tableArticles_Name").ToLower & "." & Resources.GetStringValue("var_fieldPU_Name").ToLower & "*0.95")) And _
               Not (lString.Replace(" ", "").Contains(Resources.GetStringValue("var_fieldPU_Name").ToLower & "=0.95*" & Resources.GetStringValue("var_fieldPU_Name").ToLower)) And _
               Not (lString.Replace(" ", "").Contains(Resources.GetStringValue("var_fieldPU_Name").ToLower & "=0.95*" & Resources.GetStringValue("var_tableArticles_Name").ToLower & "." & Resources.GetStringValue("var_fieldPU_Name").ToLower)) Then
                ' Only four spellings pass: pu*0.95, table.pu*0.95, 0.95*pu and 0.95*table.pu,
                ' each after "pu=". An equivalent expression written another way, such as
                ' pu*95/100, gets Html_Response_B.
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' The score is set only here, so it reaches 100 only after all three checks have
            ' passed. Every earlier return leaves the score as the fresh Result holds it.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'Erreur bloquante
            Dim NewEx As New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            NewEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5617_Test_Error)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw NewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function
#End Region

#Region "TestComplete"

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Implémentation technique appliquée à la fin des tests
    '''</summary>
    '''<returns>Retourne un Enum indiquant la bonne ou mauvaise exécution de la phase 
    ''' de test complete  : Réussite ou Erreur </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim lReadyState As AssignedUnit.ReadyState
            lReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            ' The working file is closed before the settings are restored. finalTasks receives
            ' the same file name, so it runs last, after the file is no longer open.
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Restores the settings saved by SaveParamUser in PreInit.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Erreur bloquante
            Dim NewEx As New Exceptions.WindowsApplicationException( _
            String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)

            NewEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5617_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", NewEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
