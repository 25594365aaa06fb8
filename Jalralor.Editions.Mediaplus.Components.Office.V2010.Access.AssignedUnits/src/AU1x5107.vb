Imports Jalralor.Editions.Common.Exceptions
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Office.Interop.Access
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Class AU1x5107
    Inherits AssignedUnitModel

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Constantes"

    Private Enum enuExceptionNumber
        ''' <summary>
        ''' The error codes run consecutively from 2246979, one per phase in declaration order.
        ''' Inserting or reordering members changes the codes that get reported.
        ''' </summary>
        AU1x5107_PreInit_Error = 2246979 'Next
        AU1x5107_Init_Error 'Next
        AU1x5107_InitComplete_Error 'Next
        AU1x5107_PreTest_Error 'Next
        AU1x5107_Test_Error 'Next
        AU1x5107_TestComplete_Error 'Next
    End Enum

#End Region

#Region "Guid"
   
    ''' <summary>
    ''' GUID : identifiant unique et permanent de la classe
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Propriétés privées"

    Protected Shadows Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
        Get
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Set in PreInit and handed back in TestComplete. If PreInit returns early on the version
    ''' check, this stays Nothing.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' PreInit : Effectuer toutes les opérations nécessaires avant le changement de l'environnement utilisateur, 
    ''' toutes les vérifications nécessaires seront aussi effectuées à ce niveau, 
    ''' et après chaque changement important de l'environnement utilisateur
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifier que la version d'Access installée est la version de l'exercice
            Dim stateResult As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An unsupported Access version returns before any user settings are saved or changed.
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return stateResult
            End If

            'Traitements communs
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Changer les paramètres de la machine
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch pobjWindowsException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch pobjexcept As Exception
            Dim pobjWindowsException As New WindowsApplicationException(
                   "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pobjexcept)
            pobjWindowsException.ErrorNumber = enuExceptionNumber.AU1x5107_PreInit_Error
            Trace.TraceError("Error : " & pobjWindowsException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pobjWindowsException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Lancer l'application et initialisation des composants
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFiles As Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileSet As Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            'Copie des fichiers de l'exercice dans le répertoire de travail de l'apprenant
            oFiles = New Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFiles.SourceFolder = Paths.SourceFilePath
            oFiles.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' File_DestinationName_1 names the working copy when it is opened, checked in PreTest
            ' and closed in TestComplete. All of those uses must refer to the same resource key.
            oFileSet = New Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFiles.FileInfosList.Add(oFileSet)
            Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFiles)

            'Ouverture du fichier Access
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(
                                                                                    Path.GetFullPath(
                                                                                        Path.Combine(oFiles.DestinationFolder,
                                                                                        Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Resources)
        Catch pobjWindowsException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch pobjexcept As Exception
            Dim pobjWindowsException As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pobjexcept)
            pobjWindowsException.ErrorNumber = enuExceptionNumber.AU1x5107_Init_Error
            Trace.TraceError("Error : " & pobjWindowsException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pobjWindowsException
        Finally
            ' Runs on both success and failure. It only drops the local references.
            oFileSet = Nothing
            oFiles = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' This list is filled in InitComplete and read in PreTest and Test. It is never cleared, so a
    ''' second InitComplete call on the same instance appends another copy of the names.
    ''' </summary>
    Dim tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' This is the record count taken just after the table was opened. PreTest passes it to
    ''' CountRecord as the baseline.
    ''' </summary>
    Dim iCountRecord As Integer = 0
    ''' <summary>
    ''' InitComplete : afficher la structure pédagogique, créer les composants supplémentaires ... 
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim db As Dao.Database
        Try
            'Ouverture de la requete pour simuler la sélection de la table dans l'interface.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            'Récupération des noms de champs de la table
            db = My.Component.ApplicationManager.Application.CurrentDb
            Dim count As Integer
            ' Field names are stored in table column order. Test reads Var_OrderAdress and
            ' Var_OrderObs as positions in this list, so reordering the columns in the exercise
            ' database shifts which field they pick.
            For count = 0 To db.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(db.TableDefs(Resources.GetStringValue("Var_Table")).Fields(count).Name)
            Next

            'Compte le nombre d'élèments dans la table accueillements
            iCountRecord = db.TableDefs(Resources.GetStringValue("Var_Table")).RecordCount

            'définition du premier enregistrement à partir duquel sera éffectuée la Comparaison
            My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop = CInt(Resources.GetStringValue("Var_Number"))

        Catch pobjWindowsException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pobjexcept As Exception
            Dim pobjWindowsException As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pobjexcept)
            pobjWindowsException.ErrorNumber = enuExceptionNumber.AU1x5107_InitComplete_Error
            Trace.TraceError("Error : " & pobjWindowsException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pobjWindowsException
        Finally
            db = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Pretest"
    ''' <summary>
    ''' PreTest : Phase de vérification avant le démarage du test personnalisé.
    ''' Le bouton de démarrage du test de la plateforme est réactivé lorsque cette phase aboutit avec succès.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Vérifications communes :
            '	. Le fichier de travail se trouve dans le répertoire de travail
            '	. L’application est lancée.
            '   . La fenêtre d’interface principale de l’application est au premier plan.
            Dim stateResult As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

            ' The application is activated after the common checks pass and before the
            ' database-open check.
            My.Component.ApplicationManager.Activate()
            'Vérifier que la base de données est bien ouverte
            stateResult = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(
                        Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

            'Vérifier que la vue existe bien 
            stateResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

            'Vérifier que la vue est fermée 
            stateResult = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

            'Vérifier que la vue est activé 
            stateResult = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

            'Verifier que l'étudiant est dans un mode qui autorise la modification,   ajout, suppression  de la table
            stateResult = My.Component.PreTest.IsInEditMode(Resources, False)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

            'Verifier qu'il est en mode réservé pour modifier table
            stateResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If


            'Verifier que nous sommes en présence de la fenêtre d'insertion d'enregistrement suivant la vue 
            stateResult = My.Component.PreTest.isTableViewOk(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, Resources)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

            'Verifier que nous sommes en présence des bons champs
            stateResult = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

            'Verifier le nombre des eneristrement
            stateResult = My.Component.PreTest.CountRecord(Resources, Resources.GetStringValue("Var_Table"), iCountRecord)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateResult
            End If

        Catch pobjWindowsException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch pobjexcept As Exception
            Dim pobjWindowsException As New WindowsApplicationException(
                                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pobjexcept)
            pobjWindowsException.ErrorNumber = enuExceptionNumber.AU1x5107_PreTest_Error
            Trace.TraceError("Error : " & pobjWindowsException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pobjWindowsException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Test : Vérifier que la table a été convenablement remplie
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        ' Result is replaced on entry, so any score or message the caller passed in is discarded.
        result = New Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim db As Dao.Database = Nothing
        Dim rs As Dao.Recordset = Nothing
        Try

            db = My.Component.ApplicationManager.Application.CurrentDb
            rs = db.OpenRecordset(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

            '==> Verifier si l'élève renseigne bien l'accueil
            rs.Index = "PrimaryKey"
            rs.Seek("=", Resources.GetStringValue("Var_Code"))
            ' A missing record returns an Ok state with message A. Ok here means grading ran, not
            ' that the learner passed, and the score is left at the fresh Result's default.
            If rs.NoMatch Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '==> Vérifier si l'élève renseigne l'adresse d'accueil
            If IsDBNull(rs.Fields(tInitFieldTable.Item(CInt(Resources.GetStringValue("Var_OrderAdress")))).Value) OrElse
                rs.Fields(tInitFieldTable.Item(CInt(Resources.GetStringValue("Var_OrderAdress")))).Value.ToString.ToLower <> Resources.GetStringValue("Var_Adress").ToLower Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '==> Vérifier si le champ observation est vide
            If IsDBNull(rs.Fields(tInitFieldTable.Item(CInt(Resources.GetStringValue("Var_OrderObs")))).Value) Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '==> Vérifier si l'élève renseigne le champ observation
            If rs.Fields(tInitFieldTable.Item(CInt(Resources.GetStringValue("Var_OrderObs")))).Value.ToString.ToLower = Resources.GetStringValue("Var_Obs").ToLower Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '==> Pas d'erreurs, on valide :
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch pobjWindowsException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pobjexcept As Exception
            Dim pobjWindowsException As New WindowsApplicationException(
                                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pobjexcept)
            pobjWindowsException.ErrorNumber = enuExceptionNumber.AU1x5107_Test_Error
            Trace.TraceError("Error : " & pobjWindowsException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pobjWindowsException
        Finally
            If rs IsNot Nothing Then rs.Close()
            db = Nothing
            rs = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every path that does not throw returns Ok. Pass or fail is carried only by result.Score
        ' and result.Message.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete : Fermeture de l'appplication 
    ''' la sauvegarde et la fermeture seront faites au nveau de lapplication client
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Traitement communs : 
            '   . Fermeture/Sauvegarde du fichier de travail
            '   . Manipulations relatives à la gestion des répertoires (Copie du fichier sauvegarde dans le répertoire de résultat ...)
            Dim stateResult As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not stateResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateResult
            End If

            'Fermer le document
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Remttre les parametres de l'application tels qu'ils étaient
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Traitement finaux 
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch pobjWindowsException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pobjexcept As Exception
            Dim pobjWindowsException As New WindowsApplicationException(
                            "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pobjexcept)
            pobjWindowsException.ErrorNumber = enuExceptionNumber.AU1x5107_TestComplete_Error
            Trace.TraceError("Error : " & pobjWindowsException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pobjWindowsException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
