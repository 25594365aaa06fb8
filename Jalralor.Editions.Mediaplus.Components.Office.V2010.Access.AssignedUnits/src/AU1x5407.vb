' Runs one Access exercise step by step, driven by the host through PreInit, Init, InitComplete,
' PreTest, Test and TestComplete in that order. PreInit checks the environment and saves the
' user's settings into pioUserParameters, which TestComplete later restores. Init copies the
' exercise database into the personal folder and opens that copy, and InitComplete records the
' table's field names into tInitFieldTable. PreTest then checks the user's state against that
' list, Test grades one text box in the report's first group footer, and TestComplete closes the
' copy and hands it on. Every phase wraps unexpected errors with its own number from
' enuExceptionNumber.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports Dao = Microsoft.Office.Interop.Access.Dao

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

''' <summary>
''' Classe qui implémente les UA
''' </summary>
''' <remarks></remarks>
Friend Class AU1x5407
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Identifiant unique de l'UA
    ''' </summary>
    ''' <value>Retourne le Guid de la classe</value>
    ''' <returns>Guid</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

#Region "Variables privées"
    ' Variables privées
#End Region

#Region "Variables protégées"
    ' Variables protégées
    Protected Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            ' Every phase takes its file locations from this value: SourceFilePath is the copy
            ' source in PreInit and Init, and FullPersonalPath is where the working database lives
            ' from Init to TestComplete.
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property
#End Region

#Region "Méthodes d'interface AssignedUnit"

#Region "Preinit"
    ''' <summary>
    ''' Set in PreInit step 4 and passed back in TestComplete to restore the user's environment; if
    ''' PreInit stopped before step 4, TestComplete passes Nothing here.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Avant l'initialisation permet :
    ''' - de préparer l'accès aux feuilles de style
    ''' - de copier le fichier de base dans le répertoire du participant
    ''' - de copier le fichier exécutable dans un nouveau répertoire en local (utile pour les ua qui modifient celui ci)
    ''' </summary>
    ''' <returns>enuReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each DebutTrace is paired with a FinTrace on every exit path, including each early
        ' return and each catch, so a phase's trace is always closed before it returns or throws.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Etape 1 : déclaration
            Dim oReadyState As AssignedUnit.ReadyState

            'Etape 2 : Contrôle de la configuration de l'environnement de traavail
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the environment check is handed straight back to the host, so
            ' CommonTasks, the saving of user settings and FinalTasks are skipped and
            ' pioUserParameters is left unset.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Etape 3 : Tâches Communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Etape 4 : Sauvegarde des paramètres Utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Etape 5 : Tâches de fin de PreInit
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch eExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged, so
            ' an error number set deeper down is kept and not replaced with this phase's number.
            Throw
        Catch eExcept As Exception
            ' Any other failure is wrapped with this class's type name and the PreInit error
            ' number, with the original as its inner exception, and logged before it is thrown.
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, eExcept)
            oExcept.ErrorNumber = enuExceptionNumber.AU1x5407_PreInit_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExcept
        End Try

        'Etape 4 : Fin du Preinit
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class's PreInit result is returned only when every step above has succeeded.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"

    ''' <summary>
    ''' Init permet :
    '''   - de copier l'exécutable dans le counsel de travail
    '''   - puis de le démarrer
    ''' </summary>
    ''' <returns>enuReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Copies the exercise database into the personal folder and opens that copy in Access, so
        ' the user never edits the source file.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos

        Try
            'Etape 1 : Copie des fichiers
            oFolderInfos = New FolderInfos()

            ' The source is the shared source folder and the destination is the personal folder
            ' worked out from Resources; the single FileInfos entry maps resource
            ' File_SourceName_1 to File_DestinationName_1.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy has to finish before the open below, which opens the destination path, not
            ' the source path.
            FileSystem.FileCopy(oFolderInfos)

            'Etape 2 : Ouverture du fichier en mode Edition
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            'Etape3 : Exécution des tâches standard de l'étape Init()
            My.Component.Init.FinalTasks(Resources)

        Catch eExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch eExcept As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, eExcept)
            oExcept.ErrorNumber = enuExceptionNumber.AU1x5407_Init_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExcept
        Finally
            ' The locals are cleared in Finally, so they are released on the success path and on
            ' both error paths alike.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        'Etape 5 : Fin de la phase Init
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when the copy, the open and FinalTasks have all succeeded.
        Return MyBase.Init()

    End Function

#End Region

#Region "Initcomplete"
    ''' <summary>
    ''' Initcomplete permet :
    '''   - de préparer l'environnement Utilisateur
    ''' </summary>
    ''' <returns>enuReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Needs the database opened by Init; it prepares the report in design view and records the
        ' reference field list that PreTest checks later.
        Dim oDatabase As Dao.Database
        Dim oReport As AccessInterop.Report = Nothing
        Dim oSection As AccessInterop.Section = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim iLoop As Integer

            ' Ouverture du rapport
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)
            ' The report is opened in design view, which is the state the later checks and the
            ' text box selection rely on.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), AccessInterop.AcView.acViewDesign)
            oDatabase = My.Component.ApplicationManager.Application.CurrentDb
            ' Every field name of the Var_Table table is appended in index order, for example a
            ' three-field table adds indexes 0, 1 and 2; a table with no fields adds nothing
            ' because the loop runs from 0 to -1.
            For iLoop = 0 To oDatabase.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1 Step 1
                tInitFieldTable.Add(oDatabase.TableDefs(Resources.GetStringValue("Var_Table")).Fields(iLoop).Name)
            Next

            ' The text box named Var_ControlName in the first group-level footer is selected;
            ' CType throws if that control is not a TextBox, and the general catch turns this into
            ' the InitComplete error.
            oReport = My.Component.ApplicationManager.Application.Reports(Resources.GetStringValue("Var_Report"))
            oSection = oReport.Section(AccessInterop.AcSection.acGroupLevel1Footer)
            CType(oSection.Controls(Resources.GetStringValue("Var_ControlName")), AccessInterop.TextBox).InSelection = True

            ' Retour à la fenêtre de la base de données (Réinitialisation du contexte du plugin)
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)
        Catch eExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch eExcept As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, eExcept)
            oExcept.ErrorNumber = enuExceptionNumber.AU1x5407_InitComplete_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExcept
        Finally
            ' The COM references are released in Finally on every exit path.
            oDatabase = Nothing
            oReport = Nothing
            oSection = Nothing
        End Try

        'Etape 5 : Fin de la phase InitComplete
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "Pretest"
    ''' <summary>
    ''' The field names captured in InitComplete, which PreTest passes to FieldTableOK as the
    ''' reference list; Add appends, so each InitComplete run adds the names again.
    ''' </summary>
    Dim tInitFieldTable As New Tools.MyListOfString

    ''' <summary>
    ''' PreTest permet :
    '''   - de lancer la vérification de la sauvegarde
    '''   - de remettre en forme l'environnement utilisateur avant la recherche du résultat
    '''   - de Placer en mode création le dossier personnel du participant
    ''' </summary>
    ''' <returns>enuReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Runs a fixed chain of checks and returns the first non-Ok ReadyState, so the order
        ' matters: each later check assumes the ones before it passed, starting with the database
        ' being open before any object inside it is inspected.
        Dim oReadyState As AssignedUnit.ReadyState

        'Etape 2 : Renvoi du ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' The common checks run first, and a non-Ok result stops PreTest before Access is
            ' brought to the front.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Etape 3 : Test n°1 : Environnement utilisateur = bonne version et ouverture
            '                     + mise en édition du rapport contact
            My.Component.ApplicationManager.Activate()

            ' The expected database is the same personal copy that Init opened, rebuilt from
            ' FullPersonalPath and File_DestinationName_1.
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The table and the report must both exist before the report is checked for being
            ' opened and active.
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The edit-mode check comes before the per-object mode checks on the table and the
            ' report.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' These structural checks on the report, its record source, its section count and its
            ' footer section, come before the control lookup that Test depends on.
            oReadyState = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.countSectionsReportOK(Resources.GetStringValue("Var_Report"), 7, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), AccessInterop.AcSection.acFooter, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' This confirms that the Var_ControlName text box is in the first group footer, which
            ' Test reads without checking it again.
            oReadyState = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Report"), AccessInterop.AcSection.acGroupLevel1Footer, Resources.GetStringValue("Var_ControlName"), AccessInterop.AcControlType.acTextBox, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The table's current fields are compared with tInitFieldTable, so the InitComplete
            ' snapshot has to exist before PreTest runs.
            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch eExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch eExcept As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, eExcept)
            oExcept.ErrorNumber = enuExceptionNumber.AU1x5407_PreTest_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExcept
        End Try

        'Etape 4 : Fin de la phase PreTest
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Vérifie :
    '''   - la qualité de rédaction du rapport
    ''' </summary>
    ''' <param name="result">Objet Result permettant de fournir le score de la phase test</param>
    ''' <returns>enuReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim oReport As AccessInterop.Report = Nothing
        Dim oSection As AccessInterop.Section = Nothing
        Dim oTextBox As AccessInterop.TextBox = Nothing

        ' The caller always receives a new Result, even if an exception is thrown later.
        result = New Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' The report, section and control are looked up by the same names used in InitComplete
            ' and PreTest, so PreTest is expected to have confirmed that they exist.
            oReport = My.Component.ApplicationManager.Application.Reports(Resources.GetStringValue("Var_Report"))
            oSection = oReport.Section(AccessInterop.AcSection.acGroupLevel1Footer)
            oTextBox = oSection.Controls(Resources.GetStringValue("Var_ControlName"))

            ' mode création souhaité
            If oTextBox.ControlSource.ToLower.IndexOf(Resources.GetStringValue("Var_Function").ToLower) = -1 Then
                ' This branch is taken when the lowercased ControlSource does not contain
                ' Var_Function at all; Score is left at whatever the Result constructor gives it,
                ' and the state is still Ok. If ControlSource were Nothing, ToLower would throw
                ' and the general catch would report it as the Test error.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf (oTextBox.ControlSource.ToLower <> Resources.GetStringValue("Var_ControlSource1").ToLower) _
                And oTextBox.ControlSource.ToLower <> Resources.GetStringValue("Var_ControlSource2").ToLower Then
                ' This branch is taken when the function name is present but the whole expression,
                ' compared case-insensitively, matches neither Var_ControlSource1 nor
                ' Var_ControlSource2; for example "=X(a)" against accepted "=x(a)" passes, while
                ' "=x(a)+1" lands here.
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'Si Arrive ici alors tout est ok => Gestion de la note Globale et du message
                result.Score = 100
                ' Full marks are given only when the expression matches one of the two accepted
                ' forms exactly, ignoring case.
                result.Message = Resources.HtmlWellDone
            End If

        Catch eExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch eExcept As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, eExcept)
            oExcept.ErrorNumber = enuExceptionNumber.AU1x5407_Test_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExcept
        Finally
            oReport = Nothing
            oSection = Nothing
            oTextBox = Nothing
        End Try

        'Etape 10 : Retour des résultats
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, a successful Test returns its own Ok state and does not defer
        ' to the base class.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Testcomplete"
    ''' <summary>
    ''' Testcomplete permet de contrôler si le fichier a été correctement enregistré
    ''' et de sauvegarder le fichier solution dans un répertoire qui sera inspecter par le superviseur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Closes the personal copy, restores the settings saved in PreInit, and then runs the
        ' final packaging step with that same file name.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Etape 1 : Déclaration
            Dim oReadyState As AssignedUnit.ReadyState

            ' A non-Ok result from the common checks returns before the file is closed or the
            ' settings are restored.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Etape3 : Fermeture du document en cours
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Etape 5: Restauration environnement utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Etape 6 : Contrôle des traces et préparation du package (Assurez vous d'arrêter les traces juste avant ce module pour ne ps alourdir la trace)
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch eExcept As WindowsApplicationException
            ' Errors that are already typed pass through without being wrapped, exactly as in the
            ' other phases.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch eExcept As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, eExcept)
            oExcept.ErrorNumber = enuExceptionNumber.AU1x5407_TestComplete_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExcept
        End Try

        'Etape 5 : Fin du TestComplete
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#Region "Code de retour des exceptions"
    ''' <summary>
    ''' There is one consecutive code per phase, set on the wrapped exception so that the failing
    ''' phase can be told apart from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5407_PreInit_Error = 2247269
        AU1x5407_Init_Error = 2247270
        AU1x5407_InitComplete_Error = 2247271
        AU1x5407_PreTest_Error = 2247272
        AU1x5407_Test_Error = 2247273
        AU1x5407_TestComplete_Error = 2247274
    End Enum
#End Region


End Class
