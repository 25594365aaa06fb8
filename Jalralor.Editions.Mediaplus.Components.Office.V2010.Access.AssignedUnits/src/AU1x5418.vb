' Grades an Access exercise in which a conditional-format rule must be set on a text box in the
' detail section of a report, following the lifecycle phases of an assigned unit. PreInit
' validates the host and saves the user configuration in pioUserParameters, which TestComplete
' hands back for restoring. Init copies the resource database into the personal folder and opens
' it. InitComplete opens the report in design view and records the table's field names in
' tInitFieldTable, which PreTest compares against. PreTest checks that the expected objects are
' still in place, Test inspects the rule and fills the Result, and TestComplete closes the working
' file.
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.Access.Dao

'Regler 8/15 afficher une erreur si la propriété "Format" dans la mise en page cection corps pour le contrôle "Terrain" est <> "1000"

Friend Class AU1x5418
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each lifecycle phase has its own consecutive error number. It is set on the wrapper
    ''' exception only when some other exception type escapes that phase, so a
    ''' WindowsApplicationException keeps whatever number it already carries.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5418_PreInit_Error = 2247351
        AU1x5418_Init_Error = 2247352
        AU1x5418_InitComplete_Error = 2247353
        AU1x5418_PreTest_Error = 2247354
        AU1x5418_Test_Error = 2247355
        AU1x5418_TestComplete_Error = 2247356
    End Enum

    ''' <summary>
    ''' Filled by PreInit with the configuration saved before the exercise and passed back in
    ''' TestComplete so the original settings can be restored; it stays Nothing when PreInit returns
    ''' early on an invalid application.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Names of the table's fields as they stood right after the working copy was opened, collected
    ''' in InitComplete and passed to FieldTableOK in PreTest as the reference list.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes pioPaths, from which both the source folder of the resource file and the personal
    ''' working folder are derived in Init, PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"

#Region "1-Initialize"

    ''' <summary>
    ''' Validates the host application, runs the shared setup and snapshots the user configuration;
    ''' a non-Ok state from the validity check is returned at once, so the later steps, including
    ''' the snapshot, are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Every exit path, normal or exceptional, calls FinTrace once to match the DebutTrace
        ' above, which keeps the trace balanced.
        Try

            ' ... Etape 1.1 : Vérification de la validité de l'application tierce
            Dim tReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is returned to the caller as-is rather than raised as an exception.
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tReadyState
            End If

            'Etape 1.2 : Les taches communes à toutes les phases
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' ... Etape 1.3 : Sauvegarde les paramétres de configuration du logiciel        
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            ' ... Etape 1.5 : Les taches finales de la phase Pre-Init 
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' An unexpected failure is wrapped with this phase's error number and logged before it
            ' is thrown; the preceding catch rethrows WindowsApplicationException instances
            ' untouched.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5418_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")


        ' The base class supplies the final ready state once all local steps have succeeded.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the resource database from the source folder into the personal folder under its
    ''' destination name, then opens that copy in Access, so the exercise runs on a fresh copy and
    ''' not on the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        '========================================================================
        ' Déclaration des variables :
        '------------------------------------------------------------------------
        Dim tFileInfos As FileInfos = Nothing
        Dim tFolderInfos As FolderInfos = Nothing

        Try

            '========================================================================
            ' Initialisation des variables :
            '------------------------------------------------------------------------
            tFolderInfos = New FolderInfos
            ' Only one file pair is registered in FileInfosList, so FileCopy moves exactly that
            ' one file from SourceFolder to DestinationFolder.
            tFolderInfos.SourceFolder = Paths.SourceFilePath
            tFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The destination key File_DestinationName_1 is reused later to open this copy, to
            ' check in PreTest that it is the open database, and to close it in TestComplete.
            tFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            tFolderInfos.FileInfosList.Add(tFileInfos)

            '========================================================================
            ' Copie des fichiers ressources :
            '------------------------------------------------------------------------
            FileSystem.FileCopy(tFolderInfos)
            ' GetFullPath normalizes the combined path; PreTest builds the same normalized path
            ' when it checks which database is open.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(tFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5418_Init_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newException

        Finally
            tFileInfos = Nothing
            tFolderInfos = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Puts the report into design view and records the table's current field names for the later
    ''' integrity check in PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim tIntF As Integer
        Dim tDataBase As Database = Nothing

        Try

            ' The inner Try wraps failures with the InitComplete number, while the outer Finally
            ' drops the database reference whether or not an exception escaped.
            Try
                ' The report is selected in the database window before it is opened in design
                ' view; PreTest later requires this report to be open and active.
                My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)
                My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)


                tDataBase = My.Component.ApplicationManager.Application.CurrentDb()

                ' The table is looked up by name on every pass. For a table with three fields, the
                ' loop runs for indices 0 to 2 and appends three names in table order.
                For tIntF = 0 To tDataBase.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                    tInitFieldTable.Add(tDataBase.TableDefs(Resources.GetStringValue("Var_Table")).Fields(tIntF).Name)
                Next

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw

            Catch ex As Exception
                Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                newException.ErrorNumber = enuExceptionNumber.AU1x5418_InitComplete_Error
                Trace.TraceError("Error : " & newException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw newException
            End Try

        Finally
            ' ... On libère la mémoire des objets : 
            tDataBase = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region "2-Test"

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-Ok state, so each check can assume
    ''' the earlier ones passed. The application is activated first, then the open database is
    ''' matched against the copied file, and then the table and report are checked before their
    ''' open, active and edit states.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' ... Etape 2.1 : Les taches communes à toutes les phases
            Dim tReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' ... Etape 2.2 : On active l'application   
            My.Component.ApplicationManager.Activate()

            ' ... Etape 2.3 : On vérifie que la base ouverte est bien celle livrée   
            tReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' ... Etape 2.4 : On vérifie que la Table éxiste toujours   
            tReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            ' The table is confirmed to exist before any check that names it, such as IsValidMode
            ' and SourceReportOK.
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' ... Etape 2.4 : On vérifie que l'état éxiste toujours   
            tReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' ... Etape 2.5 : On vérifie que l'état est toujours ouvert 
            tReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' ... Etape 2.5 : On vérifie que l'état est toujours activé 
            tReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' ... Etape 2.6 : On vérifie que le mode "Modification" est désactivé
            tReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' ... Etape 2.7 : On vérifie que le Couple table/Etat possede un état de type rapport à mailing   
            tReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            tReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' SourceReportOK receives both the report and table names, so it runs only after both
            ' objects have been confirmed to exist and to be in a valid mode.
            tReadyState = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' The detail section must exist before the control lookup, which searches that same
            ' section for a text box named by Var_ControlName; Test later reads exactly this
            ' control.
            tReadyState = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acDetail, Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            tReadyState = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acDetail, Resources.GetStringValue("Var_ControlName"), Microsoft.Office.Interop.Access.AcControlType.acTextBox, Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

            ' Runs last, against the field names stored by InitComplete, with an empty string as
            ' the final argument.
            tReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5418_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base class supplies the ready state once every check has returned Ok.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades the conditional formatting of the detail-section text box. result is replaced by a
    ''' new Result before any lookup, so the caller receives a fresh object even when an exception
    ''' follows.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        '========================================================================
        ' Déclaration des variables :
        '------------------------------------------------------------------------
        Dim tReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim tSection As Microsoft.Office.Interop.Access.Section = Nothing
        Dim tControl As Microsoft.Office.Interop.Access.TextBox = Nothing
        Dim tCondFormat As Microsoft.Office.Interop.Access.FormatConditions = Nothing

        '========================================================================
        ' Initialisation des variables :
        '------------------------------------------------------------------------
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        '========================================================================
        ' Contrôle de la valeur saisie :
        '------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The report is taken from the Reports collection of open reports, which is why
            ' PreTest insists that it is open; the section and text box are reached by the same
            ' keys PreTest verified.
            tReport = My.Component.ApplicationManager.Application.Reports(Resources.GetStringValue("Var_Report"))
            tSection = tReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail)
            tControl = tSection.Controls(Resources.GetStringValue("Var_ControlName"))
            tCondFormat = tControl.FormatConditions

            ' Every branch returns Ok, and the outcome travels in result.Message and result.Score
            ' instead. No rule and more than one rule each get their own message and leave Score
            ' untouched.
            If tCondFormat.Count = 0 Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            ElseIf tCondFormat.Count > 1 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            ElseIf tCondFormat.Item(0).Operator <> Microsoft.Office.Interop.Access.AcFormatConditionOperator.acGreaterThanOrEqual Or _
            tCondFormat.Item(0).Expression1 <> "1000" Or tCondFormat.Item(0).ForeColor <> CInt(Resources.GetStringValue("Var_ConditionColor")) Then
                ' Reached when exactly one rule exists but its operator is not
                ' greater-than-or-equal, its first expression is not the literal 1000, or its fore
                ' color differs from the integer read from Var_ConditionColor. VB's Or evaluates
                ' all three parts, so a non-numeric color resource throws even when the operator
                ' already failed. A rule of ">= 500" lands here, while ">= 1000" with the right
                ' color falls through.
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '========================================================================
            ' Chaque élement de condition est valide :
            '------------------------------------------------------------------------
            result.Score = 100
            ' Only a single rule that matches operator, value and color reaches this point and
            ' earns the full score of 100.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            ' A failure such as a missing control, or a color resource that CInt cannot convert,
            ' is wrapped with the Test error number.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5418_Test_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newException

        Finally
            ' ... Libérer la mémoire des objets : 
            tReport = Nothing
            ' Only the references are dropped here; the report itself stays open in Access.
            tSection = Nothing
            tControl = Nothing
            tCondFormat = Nothing

        End Try
        ' The "Ok" trace tag on the success path distinguishes a full score from the three
        ' response tags logged in the branches above.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the setup after the common checks. It closes the working copy opened in Init,
    ''' restores the configuration saved by PreInit in pioUserParameters, and then runs the final
    ''' tasks for the destination file. A non-Ok state from the common tasks skips all of these
    ''' steps.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' ... Etape 3.1 : Les taches communes à toutes les phases
            Dim tReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (tReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tReadyState
            End If

            ' ... Etape 3.2 : Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' ... Etape 3.3 : Restaure les paramètress de configuration d'origine
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' ... Etape 3.4 : Effectuer les tâches courantes de fin
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            ' Wrapped and logged like the other phases, with the TestComplete number; a failure
            ' here leaves later steps undone, including the restore of the saved configuration if
            ' it had not yet run.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5418_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base class supplies the final ready state once the working file is closed and the
        ' configuration restored.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
