' Grades an Access exercise on a report's grouping layout by running the assigned-unit lifecycle
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. Each phase traces its entry and
' exit, and turns any unexpected exception into a WindowsApplicationException carrying that
' phase's number from enuExceptionNumber. PreInit saves the user's Access settings, Init copies
' the exercise database into the personal folder and opens the copy, and InitComplete records the
' clients table's field names before opening the report in design view. PreTest then confirms the
' environment is still as expected, using that field snapshot, before Test inspects the report's
' group sections and sets the graded message. TestComplete closes the working copy and restores
' the settings saved in PreInit, so later phases depend on state left by earlier ones on the same
' instance.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Code associé à l'UA 1x5505
''' </summary>
Friend Class AU1x5505
    Inherits AssignedUnitModel

#Region "Déclaration des variables internes à la class"
    ''' <summary>
    ''' Settings returned by SaveParamUser in PreInit and handed back unchanged to RestoreParamUser
    ''' in TestComplete; it stays Nothing if PreInit returned early or failed before that call.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Field names of the clients table, captured in InitComplete before the learner edits
    ''' anything; PreTest passes this list to FieldTableOK as the baseline the current table is
    ''' compared against.
    ''' </summary>
    Dim tInitFieldTable As New Tools.MyListOfString
#End Region

#Region "GUID"
    ''' <summary>
    ''' Id unique permettant L'identification la classe dans la bibliothèque de composant Media +
    ''' </summary>
    ''' <returns>Id unique du composant</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Properties"
    ''' <summary>
    ''' Typed access to pioPaths: the getter converts with CType, so a stored value of another
    ''' reference type would raise InvalidCastException on read, while Nothing passes through as
    ''' Nothing.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Regions"
    Sub New()
        MyBase.New()
    End Sub
#End Region


#Region "Enumerations"
    ''' <summary>
    ''' Liste des erreurs fonctionelle du composant
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per lifecycle phase, consecutive from 2247220 to 2247225; each phase's
        ''' generic Catch sets its own value on the wrapped exception, so the ErrorNumber shows
        ''' which phase failed.
        ''' </summary>
        AU1x5505_PreInit_Error = 2247220
        AU1x5505_Init_Error = 2247221
        AU1x5505_InitComplete_Error = 2247222
        AU1x5505_PreTest_Error = 2247223
        AU1x5505_Test_Error = 2247224
        AU1x5505_TestComplete_Error = 2247225
    End Enum
#End Region

#Region "Override"
    ''' <summary>
    ''' Returns the validation state unchanged when the host application is not valid, before any
    ''' settings are saved; otherwise it runs the shared tasks, saves the user parameters for the
    ''' source path and finishes, and only then defers to the base PreInit for the final state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim loReturn As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' The same error pattern is used in every phase: a WindowsApplicationException from a
        ' helper is rethrown with Throw so its own number and stack are kept, while any other
        ' exception is wrapped, given this phase's number, logged through Trace.TraceError and
        ' thrown; each exit ends the trace first.
        Try
            ' Vérifie que l'application qui exécute ce module est valide
            loReturn = My.Component.PreInit.IsValidApplication(Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return loReturn
            End If

            'Tâches communes aux PreInit de toutes les UAS
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Démarrer l'application AccessOffice sur le bon document
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            ' FinalTasks receives the parameters saved on the line above, so it has to come after
            ' SaveParamUser.
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch wEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wEx.ErrorNumber = enuExceptionNumber.AU1x5505_PreInit_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' On success the returned state comes from the base class, not from loReturn, which only
        ' decides the early exit.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies one file, named by File_SourceName_1 in Paths.SourceFilePath, to
    ''' File_DestinationName_1 in the personal folder, then opens that copy as the current database,
    ''' so the learner works on the copy and the source file is left as it was.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim FocInfsDossier As FolderInfos
        Dim FicInfsSource As FileInfos

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            FocInfsDossier = New FolderInfos

            ' copy du fichier 
            FocInfsDossier.SourceFolder = Paths.SourceFilePath
            FocInfsDossier.DestinationFolder = Paths.FullPersonalPath(Resources)

            FicInfsSource = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FocInfsDossier.FileInfosList.Add(FicInfsSource)

            ' The copy has to finish before the open below, which targets the destination file
            ' rather than the source.
            FileSystem.FileCopy(FocInfsDossier)

            ' Ouvrir la base de données
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(FocInfsDossier.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' SYnchronisation et autres tâches communes à tous les composants
            My.Component.Init.FinalTasks(Resources)

        Catch wEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wEx.ErrorNumber = enuExceptionNumber.AU1x5505_Init_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wEx
        Finally
            ' Runs after the normal path and after both Catch blocks, so the locals are cleared
            ' however Init leaves the Try.
            FicInfsSource = Nothing
            FocInfsDossier = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Selects the report, reads the clients table's field names by index from 0 to Count - 1 into
    ''' tInitFieldTable, then opens the report in design view; a table with no fields gives 0 To -1,
    ''' so the loop does nothing and the snapshot stays empty.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            'Ouverture du rapport 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, Resources.GetStringValue("var_ReportClientsDep_Name"), True)
            'Lecture des champs de la table: table
            For picnt As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                ' The table definition is looked up by name again for each field, so the names are
                ' read from the database as it stands before the learner makes any change.
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(picnt).Name)
            Next
            ' Design view is what PreTest later requires through IsValidMode for the report.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("var_ReportClientsDep_Name"), AcView.acViewDesign)
        Catch wEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wEx.ErrorNumber = enuExceptionNumber.AU1x5505_InitComplete_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state as soon as it appears,
    ''' so only one problem is reported and each later check can assume the earlier ones passed
    ''' (isObjectOpened, for instance, only runs once the report is known to exist); the base
    ''' PreTest decides the state only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim loReturn As AssignedUnit.ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' Faire tâches communes de PreTest
            loReturn = My.Component.PreTest.CommonTasks(Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Ramène en premier plan la fenêtre active de l'application
            My.Component.ApplicationManager.Activate()

            ' Vérifier si la base de données est ouverte
            loReturn = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The database path checked here is built the same way Init built the file it opened:
            ' personal folder plus File_DestinationName_1, made absolute with GetFullPath.
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Valider la présence de la table clients
            loReturn = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Valider la présence du rapport 
            loReturn = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport, Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Vérifie si le rapport est ouvert
            loReturn = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport, Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Vérifie si le rapport est activé
            loReturn = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport, Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Vérifie si tout est fermé (une fenêtre dans Access toujours ouverte)
            loReturn = My.Component.PreTest.IsInEditMode(Resources, False)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Vérifier si les objets sont bien en mode de création
            loReturn = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Vérifier si les objets sont bien en mode de création
            loReturn = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport, Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Vérifier la source du rapport 
            loReturn = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("var_ReportClientsDep_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            'Tests sur les champs
            loReturn = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Resources, "")
            ' The baseline is the list filled in InitComplete; if that phase did not run on this
            ' instance, FieldTableOK receives an empty list.
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

            ' Vérifier le nombre de sections
            loReturn = My.Component.PreTest.countSectionsReportOK(countSections(Resources.GetStringValue("var_ReportClientsDep_Name")), Resources)
            ' countSections is the same helper Test uses for its first check, so PreTest and Test
            ' count the report's sections identically.
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReturn
            End If

        Catch wEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wEx.ErrorNumber = enuExceptionNumber.AU1x5505_PreTest_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is ByRef and is replaced with a new Result before any check, so whatever the caller
    ''' passed in is discarded; a check that throws, rather than failing, is not graded but surfaces
    ''' as AU1x5505_Test_Error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim loDb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim loReportTarget As Microsoft.Office.Interop.Access.Report
        Dim loSectionTarget As Microsoft.Office.Interop.Access.Section
        Dim loSectionTarget2 As Microsoft.Office.Interop.Access.Section
        Dim licnt As Integer

        ' Each failing check returns Ok with only a message set, so a wrong answer is a
        ' graded result, not an error. The checks run in order F, A, B, C, D, E, and the first
        ' failure decides the message. The score is set to 100 only when every check passes.
        result = New AssignedUnit.Result
        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' --- Vérifier le style du rapport
            loReportTarget = My.Component.ApplicationManager.Application.Reports(Resources.GetStringValue("var_ReportClientsDep_Name"))

            '-1- Vérifier le nombre de sections dans le rapport
            licnt = countSections(Resources.GetStringValue("var_ReportClientsDep_Name"))

            ' countSections gives a value from 0 to 9, one per section index that resolves; 8 or 9
            ' selects message F, so if eight of the nine indices resolve, 8 > 7 and Test stops
            ' here, while 7 goes on to the next checks.
            If licnt > 7 Then
                result.Message = Resources.GetStringValue("Html_Response_F")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' If the report has no group-level-1 header this lookup throws, which ends in the
            ' generic Catch rather than a graded message. Check A then passes only when the header
            ' holds exactly one control, that control is a TextBox, and its name equals
            ' var_controlEnTeteGrp_Name ignoring case through ToLower; AndAlso skips Item(0) when
            ' the count is not 1, so an empty header gives message A instead of an exception.
            loSectionTarget = loReportTarget.Section(AcSection.acGroupLevel1Header)

            ' 3- Vérifier le contenu de l'entête
            If Not (loSectionTarget.Controls.Count = 1 AndAlso TypeOf loSectionTarget.Controls.Item(0) Is Microsoft.Office.Interop.Access.TextBox AndAlso CType(loSectionTarget.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = Resources.GetStringValue("var_controlEnTeteGrp_Name").ToLower) Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Vérifier le contenu du pied
            loSectionTarget2 = loReportTarget.Section(AcSection.acGroupLevel1Footer)

            ' The footer lookup above throws the same way as the header lookup when the section is
            ' missing; with the footer present, any control count other than exactly three gives
            ' message B straight away.
            If loSectionTarget2.Controls.Count <> 3 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Starts true and is cleared by the first control that breaks a rule, with Exit For
            ' ending the scan there. Indices 0 to 2 are safe because the count was just checked to
            ' be 3. Each control must be a TextBox or a Label; a Label must be named
            ' var_control3PiedGrp_Name, and a TextBox must be named var_control1PiedGrp_Name or
            ' var_control2PiedGrp_Name, ignoring case. For example TextBox control1, TextBox
            ' control2 and Label control3 pass, while a check box at index 1 fails the first test.
            Dim PiedValide As Boolean = True
            For licnt2 As Integer = 0 To 2
                If Not (TypeOf loSectionTarget2.Controls.Item(licnt2) Is Microsoft.Office.Interop.Access.TextBox) And Not (TypeOf loSectionTarget2.Controls.Item(licnt2) Is Microsoft.Office.Interop.Access.Label) Then
                    PiedValide = False
                    Exit For
                End If

                If TypeOf loSectionTarget2.Controls.Item(licnt2) Is Microsoft.Office.Interop.Access.Label Then
                    If CType(loSectionTarget2.Controls.Item(licnt2), Microsoft.Office.Interop.Access.Label).Name.ToLower <> Resources.GetStringValue("var_control3PiedGrp_Name").ToLower Then
                        PiedValide = False
                        Exit For
                    End If
                End If

                If TypeOf loSectionTarget2.Controls.Item(licnt2) Is Microsoft.Office.Interop.Access.TextBox Then
                    ' A TextBox fails only when its name matches neither accepted name; each
                    ' control is judged on its own, and the loop does not count how many of each
                    ' name appear.
                    If CType(loSectionTarget2.Controls.Item(licnt2), Microsoft.Office.Interop.Access.TextBox).Name.ToLower <> Resources.GetStringValue("var_control2PiedGrp_Name").ToLower And _
                    CType(loSectionTarget2.Controls.Item(licnt2), Microsoft.Office.Interop.Access.TextBox).Name.ToLower <> Resources.GetStringValue("var_control1PiedGrp_Name").ToLower Then
                        PiedValide = False
                        Exit For
                    End If
                End If
            Next

            ' A bad control here gives the same message B as a wrong control count, so the learner
            ' sees one message for both footer problems.
            If PiedValide = False Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-2-1 Vérifier que le pied ou l'entête sont sur une page seul
            If loSectionTarget.ForceNewPage = 0 And loSectionTarget2.ForceNewPage = 0 Then
                ' Message C is chosen when the header and footer both have ForceNewPage 0; at
                ' least one of the two must be nonzero to go on.
                result.Message = Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-2-2 Vérifier que  l'entête ne soit pas sur une page séparée
            If loSectionTarget.ForceNewPage = 2 Or loSectionTarget.ForceNewPage = 3 Then
                ' Message D is chosen when the header's ForceNewPage is 2 or 3, so from here on
                ' the header can only be 0 or 1.
                result.Message = Resources.GetStringValue("Html_Response_D")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-2-2 Vérifier que  le pied ne soit pas sur une page séparée
            If loSectionTarget2.ForceNewPage = 1 Or loSectionTarget2.ForceNewPage = 3 Then
                ' Message E is chosen when the footer's ForceNewPage is 1 or 3. Together with C
                ' and D, a pass needs a header of 0 or 1, a footer of 0 or 2, and not both 0:
                ' header 1 with footer 0, header 0 with footer 2, and header 1 with footer 2 all
                ' pass, while header 3 stops at D.
                result.Message = Resources.GetStringValue("Html_Response_E")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The success message comes from Resources.HtmlWellDone rather than from a keyed
            ' string like the failure responses.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wEx.ErrorNumber = enuExceptionNumber.AU1x5505_Test_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wEx
        Finally
            loDb = Nothing
        End Try
        ' Only the full pass reaches this trace, tagged "Ok"; each early return traced its
        ' response key instead.
        Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Returns the shared tasks' state unchanged if it is not Ok; otherwise it closes the working
    ''' copy in the personal folder, restores the settings saved in PreInit from pioUserParameters,
    ''' runs the final shared tasks with Paths and the destination file name, and only then defers
    ''' to the base TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim loReturn As AssignedUnit.ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            loReturn = My.Component.TestComplete.CommonTasks(Resources)
            If loReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loReturn
            End If

            ' Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Restaure les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Tâches communes de Testcomplete
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch wEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wEx.ErrorNumber = enuExceptionNumber.AU1x5505_TestComplete_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Comptage des sections dans un rapport
    ''' </summary>
    Private Function countSections(ByVal sNameReport As String) As Integer
        ' Counts sections by trying indices 0 to 8, cast to AcSection, through isSectionExist and
        ' adding one for each that resolves, so the result lies between 0 and 9; the function-name
        ' variable holds the running total and is returned at the end.
        Dim licnt As Integer

        countSections = 0

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "countSections")
        'Nommer le rapport 
        Dim rptTarget As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports(sNameReport)
        'Boucle sur les sections 
        For licnt = 0 To 8
            ' For example, if the lookups for indices 7 and 8 throw and the other seven succeed,
            ' the function returns 7.
            If isSectionExist(sNameReport, CType(licnt, AcSection)) Then countSections += 1
        Next
        Call TraceHelp.FinTrace(Me.GetType.ToString(), "countSections")
    End Function

    ''' <summary>
    ''' Verifie l'existance de la section dans le raport spécifié
    ''' </summary>
    Private Function isSectionExist(ByVal snameReport As String, ByVal ltypesection As AcSection) As Boolean
        ' A section counts as present exactly when reading it does not throw; any exception at all
        ' gives False, so a failure that has nothing to do with the section also reads as absent.
        Dim locSection As Microsoft.Office.Interop.Access.Section

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "isSectionExist")

        'Essaye 
        Try
            ' The report is looked up by name again on every call, so one countSections run
            ' performs nine separate report lookups.
            locSection = My.Component.ApplicationManager.Application.Reports(snameReport).Section(ltypesection)
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "isSectionExist", Boolean.TrueString)
            Return True
            'Sortie avec erreur 
        Catch ex As Exception
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "isSectionExist", Boolean.FalseString)
            Return False
        End Try
    End Function
End Class
