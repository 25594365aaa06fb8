Imports Jalralor.Editions.Common.Components
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.My

Friend Class AU1x5602
    Inherits AssignedUnitModel
    ' Variable permettant de recuperer les parametres utilisateurs de la component
    Private pioUserParameters As UserParameters
    ' Liste des noms des champs de la table clients
    Private tInitFieldTable As MyListOfString = New MyListOfString()
    ' Outils de manipulation des requetes
    Private pioQuery As MyQuery = New MyQuery()
    ''' <summary>
    ''' Error Number on 7 digits
    ''' ThematicCode identify the domain
    ''' ErrorNumber identify the row number of Html_MissionModuleId text
    ''' ThematicCode is 2247*1000
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each code is ThematicCode plus the row of the Html_MissionModuleId text, for example
        ''' 2247 * 1000 + 333 = 2247333 for PreInit; keep the six rows consecutive.
        ''' </summary>
        AU1x5602_PreInit_Error = 2247333
        AU1x5602_Init_Error = 2247334
        AU1x5602_InitComplete_Error = 2247335
        AU1x5602_PreTest_Error = 2247336
        AU1x5602_Test_Error = 2247337
        AU1x5602_TestComplete_Error = 2247338
    End Enum
    ''' <summary>
    ''' Retourne l'identifiant unique associé à l'unité compatible
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Shadows hides the base member of the same name, so code that calls Paths through a
    ''' base-class reference does not use this property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
    ''' <summary>
    '''   Cette méthode définit spécifiquement l'initialisation du contexte requis par l'unité conseillée.
    '''   Par exemple, lancement de l'application, ouverture d'un document, 
    '''   suppression du registre de windows.
    ''' </summary>
    ''' <remarks>Remplir cette méthode en fonction de l'unité conseillée</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When the application is not valid, this returns before CommonTasks and
            ' SaveParamUser, so pioUserParameters stays unset.
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' Do the common tasks of preinit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Save the user params of the module
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            ' Do the final tasks
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)
        Catch he As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is passed on unchanged,
            ' keeping its own ErrorNumber; any other exception is wrapped with this phase's
            ' number.
            Throw
        Catch ex As Exception
            ' create a standardized exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            ' adds more context information
            oException.ErrorNumber = enuExceptionNumber.AU1x5602_PreInit_Error

            ' output the error message
            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This is reached only when every step above succeeded; the base class supplies the final
        ' ready state.
        Return (MyBase.PreInit)
    End Function
    ''' <remarks>Remplir cette méthode en fonction de l'unité conseillée</remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Try
            oFolderInfos = New FolderInfos()
            ' build folder information object (the parameter is the rank of file to copy)
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' Rank 1 is the only file copied; its destination name is also used by
            ' OpenCurrentDatabase, PreTest.IsDatabaseOpened, CloseWorkingFile and finalTasks, so
            ' these must stay in sync.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must exist before OpenCurrentDatabase below, and the learner works on this
            ' copy in the personal folder rather than on the source file.
            FileSystem.FileCopy(oFolderInfos)

            ' Ouverture du fichier accdb
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Resources)
        Catch odie As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' create a standardized exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' adds more context information
            oException.ErrorNumber = enuExceptionNumber.AU1x5602_Init_Error
            ' output the error message
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oException
        Finally
            ' The locals are cleared on every exit path, including when a rethrow happens.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return (MyBase.Init)
    End Function
    ''' <summary>
    '''   Cette méthode est déclenchée à la fin du préparer. (InitComplete impacte l’interface).
    '''   Elle permet de modifier l’interface, c’est à dire le document, les images, les contrôles. 
    '''   Elle ne doit pas appliquer d’action. C’est à dire :
    '''   Quand il y possibilité d’agir via du VBA, seule une modification d’affichage est acceptée, 
    '''   pas une action (activation, ouverture, sélection).
    ''' </summary>
    ''' <remarks>Remplir cette méthode en fonction de l'unité conseillée</remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Ouverture requete clients 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryClients_Name"), True)

            ' The table's field names are captured here, before the query is shown, and PreTest
            ' compares the table against this list through FieldTableOK.
            Dim i As Integer
            ' Recuperation nom de chacun des champs de la table clients
            For i = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(i).Name)
            Next
            ' Affichage requete
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

        Catch odie As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' create a standardized exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' adds more context information
            oException.ErrorNumber = enuExceptionNumber.AU1x5602_InitComplete_Error
            ' output the error message
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return (MyBase.InitComplete)
    End Function
    ''' <summary>
    '''   Cette méthode vérifie les pré-conditions requises au test de l’unité conseillée.
    ''' </summary>
    ''' <remarks>Remplir cette méthode en fonction de l'unité conseillée</remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Do the common tasks of pretest
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Activate the window that is not minimised
            My.Component.ApplicationManager.Activate()
            ' be sure the ouput file exists and is open
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie l'existence de la table Clients
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie l'existence de la requete Clients
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie si la requete Clients est ouverte
            oReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie si la requete Clients a le focus
            oReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie si on est en Mode Edition
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie si la table Clients est ouverte en mode creation
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie si la requete Clients est ouverte en mode creation
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie si la requete Clients est de type sélection
            oReadyState = My.Component.PreTest.TypeQueryOK(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect, Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie si la table Clients est bien la source de la requete
            oReadyState = My.Component.PreTest.SourceQueryOK(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Verifie les champs de la table Clients
            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Me.Resources, "")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch odie As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' create a standardized exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ' adds more context information
            oException.ErrorNumber = enuExceptionNumber.AU1x5602_PreTest_Error
            ' output the error message
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return (MyBase.PreTest)
    End Function
    ''' <summary>
    ''' Cette méthode implémente les tests de l’unité conseillée.
    ''' </summary>
    ''' <param name="result">Résultat du test (score et message)</param>
    ''' <remarks>Remplir cette méthode en fonction de l'unité conseillée</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The result is assigned before the Try, so the caller's ByRef variable already holds a
        ' new Result even when the test throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            Dim oQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef
            oQueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryClients_Name"))
            Dim iFieldsCount As Integer = oQueryDef.Fields.Count
            ' Verifie si la requete essai de comprendre 5 champs
            If iFieldsCount <> 5 Then
                ' Le nombre de champs est different de 5
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", iFieldsCount.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' A wrong answer still ends the test normally: the ReadyState is Ok, the feedback
                ' goes in result.Message, and the score is left as the new Result holds it.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Verifie si le champs Adresse est present dans la requete Clients
            If pioQuery.findField(oQueryDef, Resources.GetStringValue("var_fieldAddress_Name")) = True Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is the only path that sets a score: exactly 5 fields and no address field.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch odie As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' create a standardized exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ' adds more context information
            oException.ErrorNumber = enuExceptionNumber.AU1x5602_Test_Error
            ' output the error message
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    '''   Cette méthode permet de définir les tâches à réaliser en fin d’un test.
    ''' </summary>
    ''' <remarks>Remplir cette méthode en fonction de l'unité conseillée</remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Do the commons tasks of TestComplete
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Close the working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Restore the user params of the module
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            ' Do the final tasks
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch odie As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' create a standardized exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ' adds more context information
            oException.ErrorNumber = enuExceptionNumber.AU1x5602_TestComplete_Error
            ' output the error message
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return (MyBase.TestComplete)
    End Function
End Class
