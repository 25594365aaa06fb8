' Grades one Access exercise: check that the group-level-1 header section of a report holds
' exactly one line control, and that the line has zero height. The class overrides the lifecycle
' phases PreInit, Init, InitComplete, PreTest, Test and TestComplete. Some phases leave state that
' a later phase reads. PreInit saves user parameters that TestComplete restores. Init copies and
' opens the working database that InitComplete and PreTest inspect. InitComplete records the
' table's field names, which PreTest compares against. In every phase a
' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped with a
' phase-specific error number and logged.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.Data
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component


Imports office = Microsoft.Office.Core
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports SolutionTraining = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Each overridden phase that completes normally ends by returning the base implementation's
''' result, except Test, which builds its own ReadyState.
''' </summary>
Friend Class AU1x5413
    Inherits AssignedUnitModel


#Region "Attributs"

    ''' <summary>
    ''' Filled by PreInit before the exercise starts and handed back in TestComplete, so PreInit
    ''' must have run on the same instance first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Snapshot of the table's field names taken in InitComplete and passed to FieldTableOK in
    ''' PreTest. It is only appended to here and never cleared.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

#End Region '  Fin "Attributs"

#Region "Enumeration des erreurs"

    ''' <summary>
    ''' Liste des constantes utilisées comme numéró d'erreur.
    ''' </summary>
    ''' <remarks>Chaque constante est rattachée au numéro de l'erreur dans la langue cible.</remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's generic catch block tags its wrapped exception with the member for that
        ''' phase, so a logged number identifies which phase failed.
        ''' </summary>
        AU1x5413_PreInit_Error = 2247314
        AU1x5413_Init_Error = 2247315
        AU1x5413_InitComplete_Error = 2247316
        AU1x5413_PreTest_Error = 2247317
        AU1x5413_Test_Error = 2247318
        AU1x5413_TestComplete_Error = 2247319
    End Enum

#End Region '  Fin "Enumeration des erreurs"

#Region "Propriètés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base class's Paths member, so code that holds this object through a
    ''' base-typed reference does not reach this property. It reads and writes pioPaths, which is
    ''' not declared in this class and is therefore inherited.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region '  Fin "Propriètés"

#Region "Methodes"

    ''' <summary>
    ''' Checks the application and saves the user's settings before any file is touched. The saved
    ''' settings go into pioUserParameters for TestComplete to restore.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'rechercher si l'application est lancée
            Dim oReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state is returned as it is and the base PreInit is skipped, so the caller
            ' sees exactly why the application check failed.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'tache génériques
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)

            'sauvegarde des paramètres utilisateurs (CG et autres )
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            'tache finale
            Call My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)
        Catch pexException As WindowsApplicationException
            ' The trace is closed on every exit path so each DebutTrace is paired with a FinTrace.
            ' The bare Throw keeps the original exception and stack.
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch generatedExceptionName As Exception
            ' Unexpected exceptions are wrapped with the class name in the message and the
            ' original as inner exception, then logged before being thrown.
            Dim newApplicationExcption As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, generatedExceptionName)
            newApplicationExcption.ErrorNumber = enuExceptionNumber.AU1x5413_PreInit_Error
            Trace.TraceError("Error : " & newApplicationExcption.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newApplicationExcption

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the exercise database into the user's personal folder and opens the copy, never the
    ''' source. The resulting path is rebuilt identically in PreTest and TestComplete from
    ''' File_DestinationName_1.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim SourceFileInfos As FileInfos
        Dim SourceFoldersInfos As FolderInfos

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            SourceFoldersInfos = New FolderInfos

            ' Source comes from the component paths; destination is the personal folder computed
            ' from resources. FileCopy works from this pair plus the file list.
            SourceFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            SourceFoldersInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            'precription du fichier source
            SourceFileInfos = New FileInfos( _
                Me.Resources.GetStringValue("File_SourceName_1") _
                , Me.Resources.GetStringValue("File_DestinationName_1"))
            ' One entry maps File_SourceName_1 in the source folder to File_DestinationName_1 in
            ' the destination folder, so the copy is renamed on the way.
            SourceFoldersInfos.FileInfosList.Add(SourceFileInfos)



            'copier le fichier Source   => Le fichier se trouve maintenant dans C:\MonPrenom\
            Call FileSystem.FileCopy(SourceFoldersInfos)
            'ouvrir une base de donnée
            Call My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath( _
                System.IO.Path.Combine(SourceFoldersInfos.DestinationFolder _
                , Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            'tache finales de Init
            Call My.Component.Init.FinalTasks(Me.Resources)


        Catch pexException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch generatedExceptionName As Exception
            Dim newApplicationExcption As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, generatedExceptionName)
            newApplicationExcption.ErrorNumber = enuExceptionNumber.AU1x5413_Init_Error
            Trace.TraceError("Error : " & newApplicationExcption.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newApplicationExcption
        Finally
            ' Locals are released whether Init succeeded or threw; on the success path they are no
            ' longer needed after the database is open.
            SourceFileInfos = Nothing
            SourceFoldersInfos = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Puts the report named by Var_Report into design view and snapshots the field names of the
    ''' Var_Table table. This relies on Init having opened the database.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The third argument True selects the report in the database window before it is
            ' opened in design view on the next line.
            Call My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)
            'Ouverture du rapport
            Call My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), AccessInterop.AcView.acViewDesign)

            ' CurrentDb gives a DAO view of the database opened in Init, which is what exposes
            ' TableDefs and their Fields.
            db = My.Component.ApplicationManager.Application.CurrentDb()

            ' The table is looked up by name again on each pass; names are appended in field index
            ' order, so a table with fields A, B, C yields the list A, B, C.
            For index As Integer = 0 To db.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(db.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Item(index).Name)
            Next

        Catch pexException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch generatedExceptionName As Exception
            Dim newApplicationExcption As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, generatedExceptionName)
            newApplicationExcption.ErrorNumber = enuExceptionNumber.AU1x5413_InitComplete_Error
            Trace.TraceError("Error : " & newApplicationExcption.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newApplicationExcption
        Finally
            db = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Runs validations in a fixed order and returns the first non-Ok state it meets, so each later
    ''' check can assume the earlier ones passed. The base PreTest runs only if all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'verif du répertoire
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Every guard below follows the same pattern: close the trace, then return the failing
            ' state unchanged.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The application is brought forward before the open-database check and the
            ' object-state checks that follow.
            Call My.Component.ApplicationManager.Activate()

            'verifier si une des bases de données est ouverte
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath( _
                System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources) _
                , Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path checked is the copy made in Init: the personal folder combined with
            ' File_DestinationName_1, made absolute with GetFullPath.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si la table existe
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si le report existe
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport, Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si le report est ouvert
            oReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport, Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'verifier si le report est actif
            oReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport, Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si le mode création est active (tous report, tables sont fermé ?) 
            oReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'Verifier si la table est en mode cretion
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si le report  est en mode cretion
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport, Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'Cette methode verifie si le design report est identique au referenciel  .
            oReadyState = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Verifier si la section existe
            oReadyState = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, Me.Resources)
            ' Test reads the acGroupLevel1Header section of the report directly, so this check has
            ' to pass before Test can grade it.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si les champs de la table sont conformes
            oReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Me.Resources, "")
            ' Compares the table's current fields against the names captured in InitComplete, so
            ' an empty snapshot would be compared as an empty list.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch pexException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch generatedExceptionName As Exception
            Dim newApplicationExcption As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, generatedExceptionName)
            newApplicationExcption.ErrorNumber = enuExceptionNumber.AU1x5413_PreTest_Error
            Trace.TraceError("Error : " & newApplicationExcption.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newApplicationExcption

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


    ' Test de la classe, étape à effectuer :
    '   * verifier si la section possede un controle ligne


    Public Overrides Function Test(ByRef result As SolutionTraining.Result) As ReadyState

        ' Interop references are held in locals so the Finally block can release them on every
        ' path.
        Dim oReport As AccessInterop.Report = Nothing
        Dim oSection As AccessInterop.Section = Nothing
        Dim oLine As AccessInterop.Line = Nothing
        Dim iCountLine As Integer = 0

        ' The caller's result is replaced by a fresh object before any work, so it is new even
        ' when an exception follows.
        result = New SolutionTraining.Result
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'déclaration du report
            oReport = My.Component.ApplicationManager.Application.Reports(Me.Resources.GetStringValue("Var_Report"))
            'déclaration de la section
            oSection = oReport.Section(AccessInterop.AcSection.acGroupLevel1Header)

            'compter le nombre de ligne

            iCountLine = Me.countLine(oSection, oLine)

            ' Grading reads the count and the last line found. A count of 0 gives response A and
            ' more than 1 gives response B. A count of exactly 1 gives response C if that line's
            ' Height is non-zero, otherwise full marks. For example, a section holding a label and
            ' one line of height 0 gives count 1 and height 0, so the score is 100. Because the
            ' height test is reached only when the count is 1, oLine is always set there.
            If iCountLine = 0 Then
                'Setp 1
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf iCountLine > 1 Then
                'Setp 2
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf oLine.Height <> 0 Then
                'Setp 3
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Score is set only in this success branch; the A, B and C branches set only the
                ' message, and all four return Ok.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If


        Catch pexException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch generatedExceptionName As Exception
            Dim newApplicationExcption As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, generatedExceptionName)
            newApplicationExcption.ErrorNumber = enuExceptionNumber.AU1x5413_Test_Error
            Trace.TraceError("Error : " & newApplicationExcption.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newApplicationExcption
        Finally

            oReport = Nothing
            oSection = Nothing
            oLine = Nothing
        End Try


        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Only the full-marks branch reaches this return; the other grading branches return early
        ' with their own trace detail.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes the working copy, restores the settings saved in PreInit, then runs the final tasks.
    ''' The order matters: the file is closed before the final tasks receive the same destination
    ''' file name.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from the common tasks stops cleanup here, before the working file is
            ' closed or the settings restored.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'fermet le fichiers de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources) _
                       , Me.Resources.GetStringValue("File_DestinationName_1")))

            'rétablir les paramètre de l'utilisateur (CG et autres)
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)
            'toches génériques
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch pexException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch generatedExceptionName As Exception
            Dim newApplicationExcption As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, generatedExceptionName)
            newApplicationExcption.ErrorNumber = enuExceptionNumber.AU1x5413_TestComplete_Error
            Trace.TraceError("Error : " & newApplicationExcption.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newApplicationExcption
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Counts the line controls in the section and hands back, through oLine, the last one found in
    ''' index order. If no control is a line, oLine keeps whatever the caller passed in, which is
    ''' Nothing from Test.
    ''' </summary>
    Public Function countLine(ByVal oSection As AccessInterop.Section, ByRef oLine As AccessInterop.Line) As Integer

        Dim iCountLine As Integer = 0
        Dim oCommon As New Tools.Common


        Try
            Call TraceHelp.DebutTrace(Me.GetType.ToString, "countLine")

            ' Controls are walked by zero-based index. Their type is read through
            ' Tools.Common.getControlType and compared with acLine.
            For index As Integer = 0 To oSection.Controls.Count - 1
                If oCommon.getControlType(oSection.Controls.Item(index)) = AccessInterop.AcControlType.acLine Then
                    ' Each match overwrites oLine. With controls label, line, textbox, line, the
                    ' method returns 2 and oLine ends as the control at index 3.
                    oLine = oSection.Controls.Item(index)
                    iCountLine += 1
                End If
            Next

        Catch generatedExceptionName As Exception
            ' Any error while walking the controls is passed on to Test, which raises
            ' AU1x5413_Test_Error. oLine may already be set by then, but Test does not grade it.
            Call TraceHelp.FinTrace(Me.GetType.ToString, "countLine")
            Throw
        Finally
            oCommon = Nothing
        End Try
        ' The count is written into the closing trace so the grading input can be seen in the log.
        Call TraceHelp.FinTrace(Me.GetType.ToString, "countLine", iCountLine.ToString)
        Return iCountLine

    End Function


#End Region '  Fin "Methodes"

End Class '  Fin AU1x5413
