' Runs an Access exercise through its assessment phases, each of which traces its start and end
' and returns a ReadyState. PreInit checks the application and saves user parameters, Init copies
' the source files into the personal folder, PreTest checks the running application, Test opens
' the learner's working database and grades it by object counts, and TestComplete closes that file
' and restores the saved parameters. The field pioUserParameters is the only state carried between
' phases, so PreInit must succeed before TestComplete can restore it. Every phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Friend Class AU1x5115
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers, one per phase, assigned to the WindowsApplicationException that wraps an
    ''' unexpected exception in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5115_PreInit_Error = &H224978 'Maintained
        AU1x5115_Init_Error = &H224979 'Maintained
        AU1x5115_InitComplete_Error = &H22497A 'Maintained
        AU1x5115_PreTest_Error = &H22497B 'Maintained
        AU1x5115_Test_Error = &H22497C 'Maintained
        AU1x5115_TestComplete_Error = &H22497D 'Maintained
    End Enum 'x 6 


#Region "Class members"

    ''' <summary>
    ''' Filled by PreInit through SaveParamUser and handed back to RestoreParamUser in TestComplete;
    ''' it stays Nothing if PreInit returned early or failed before that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region ' Class members

#Region " Component implementation "

    ''' <summary>
    ''' Return the AU Guid.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As Global.System.Guid
        Get
            ' Méthode non implémentée
        End Get
    End Property

#End Region

#Region "Component method"

    ''' <summary>
    ''' Shadows the base member with the Access-specific Paths type while reading and writing the
    ''' base field pioPaths, so this class and the base class share one stored value.
    ''' </summary>
    Protected Shadows Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property 'Paths

#Region " Phase "

#Region " === PreInit === "

    ''' <summary>
    ''' Checks the application first and stops with its non-Ok state; only on success does it run
    ''' the common tasks, save the user parameters and run the final tasks, then return the base
    ''' PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim prioReadyState As ReadyState

            ' Vérifie si l'application utilise une application valide
            prioReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' If something do not work well in the previous step, return the current state point 
            If prioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Each early return closes the trace itself, so every DebutTrace keeps a matching
                ' FinTrace.
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return prioReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The saved parameters are taken relative to the source file path and must survive
            ' until TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch epiException As WindowsApplicationException
            ' An exception already of this type carries its own error number, so a bare Throw
            ' passes it on with its stack intact instead of wrapping it again.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch epiException As Exception
            ' Any other exception is wrapped so callers see a single exception type, with the
            ' original kept as the inner exception and logged before rethrowing.
            Dim prioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), epiException)
            prioException.ErrorNumber = enuExceptionNumber.AU1x5115_PreInit_Error
            Trace.TraceError("Error : " & prioException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw prioException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when no early return or exception occurred, so the base phase runs last.
        Return MyBase.PreInit()

    End Function

#End Region ' PreInit

#Region " === Init === "

    ''' <summary>
    ''' Copies the exercise files from the source folder into the learner's personal folder, runs
    ''' the Init final tasks and returns the base Init result.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim poFilesInfos As FolderInfos

        Try

            poFilesInfos = New FolderInfos
            'On définit les fichiers à copier
            poFilesInfos.SourceFolder = Paths.SourceFilePath
            ' The personal path is resolved through Resources, which is the same folder Test and
            ' TestComplete later combine with File_DestinationName_1.
            poFilesInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(poFilesInfos)

            My.Component.Init.FinalTasks(Resources)

        Catch epiException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch epiException As Exception
            Dim prioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), epiException)
            prioException.ErrorNumber = enuExceptionNumber.AU1x5115_Init_Error
            Trace.TraceError("Error : " & prioException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw prioException
        Finally
            ' The Finally runs on success and on both rethrow paths, so the folder description is
            ' released whichever way the method leaves.
            poFilesInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region ' Init

#Region " === InitComplete === "

    ''' <summary>
    ''' The Try block is empty, so this phase only traces and returns the base InitComplete result;
    ''' the catch blocks are kept in the same form as the other phases.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

        Catch epiException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch epiException As Exception
            Dim prioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), epiException)
            prioException.ErrorNumber = enuExceptionNumber.AU1x5115_InitComplete_Error
            Trace.TraceError("Error : " & prioException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw prioException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region ' InitComplete

#Region " === PreTest === "

    ''' <summary>
    ''' Runs two checks in order and returns the first non-Ok state it meets; only when both pass
    ''' does it fall through to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim prioReadyState As ReadyState

            prioReadyState = My.Component.PreTest.CommonTasks(Resources)

            ' If something do not work well in the previous step, return the current state point 
            If prioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prioReadyState
            End If

            ' The application is activated before the edit-mode check, so that check runs against
            ' the activated application.
            ApplicationManager.Activate()
            prioReadyState = My.Component.PreTest.IsInEditMode(Resources, False)


            ' If something do not work well in the previous step, return the current state point 
            If prioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prioReadyState
            End If

        Catch epiException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch epiException As Exception
            Dim prioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), epiException)
            prioException.ErrorNumber = enuExceptionNumber.AU1x5115_PreTest_Error
            Trace.TraceError("Error : " & prioException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw prioException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region ' PreTest

#Region " === Test === "

    ''' <summary>
    ''' Grades the working database: a missing file or wrong object counts give a message with no
    ''' score, and exact counts give a score of 100. Any database the learner had open is closed for
    ''' the check and reopened afterwards.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result _
                                   ) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        ' Stays True unless the DBEngine has no open database, in which case the working database
        ' is opened here and must be closed in Finally.
        Dim bOpen As Boolean = True
        ' Set to False only when another database was open; its path is then kept so Finally can
        ' reopen it.
        Dim blnPreviousDbOpenInOneInstance As Boolean = True
        Dim pstrFullyQualifiedPathDatabaseWork As String = ""
        Dim pstrFullyQualifiedPathDatabaseUser As String = ""

        ' A new Result is created before any check, so every early return hands back a fresh
        ' object rather than the caller's previous one.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' GetFullPath normalizes the path so it can be compared with CurrentDb.Name below.
            pstrFullyQualifiedPathDatabaseWork = System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Le fichier source n'existe pas
            If File.Exists(pstrFullyQualifiedPathDatabaseWork) = False Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' A missing working file is reported as a result message, not as a failed phase,
                ' so the state is still Ok; Finally runs but both flags are still True, so nothing
                ' is closed.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'On vérifie que la base stagiaire n'est pas déjà ouverte dans une autre instance d'access
            If ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Count = 0 Then    'il n'y a pas de db ouverte dans l'objet DBEngine
                bOpen = False

            Else
                ' The names are compared after ToLower, so a difference in letter case alone does
                ' not count as another database; on a match both flags stay True and the open
                ' database is graded as is.
                If ApplicationManager.Application.CurrentDb.Name.ToLower = pstrFullyQualifiedPathDatabaseWork.ToLower Then
                    'Access s'est ouvert sur une base lambda avant d'être lancé depuis le programme 
                    'ou il y a déjà été ouvert sur la base stagiaire et fermé sans passer bLauchOnce à false
                    'on reste à la première ligne de cette condition
                Else
                    ' Saved in lower case before closing, and reopened with that path in Finally.
                    pstrFullyQualifiedPathDatabaseUser = ApplicationManager.Application.CurrentDb.Name.ToLower
                    ApplicationManager.Application.DoCmd.Save()
                    ApplicationManager.Application.UserControl = False
                    ApplicationManager.Application.DoCmd.CloseDatabase()
                    blnPreviousDbOpenInOneInstance = False
                End If
            End If

            ' The two flags are set in exclusive branches, so the working database is opened
            ' exactly when nothing was open or another database was just closed.
            If bOpen = False Or blnPreviousDbOpenInOneInstance = False Then
                ApplicationManager.Application.OpenCurrentDatabase(pstrFullyQualifiedPathDatabaseWork)
            End If

            mDB = ApplicationManager.Application.CurrentDb()

            'si le nombre de tables n'est pas 11
            If mDB.TableDefs.Count <> 11 Or _
               mDB.QueryDefs.Count <> 0 Or _
               mDB.Relations.Count <> 2 Then

                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The score is set only here, after every check has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch epiException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch epiException As Exception
            Dim prioException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), epiException)
            prioException.ErrorNumber = enuExceptionNumber.AU1x5115_Test_Error
            Trace.TraceError("Error : " & prioException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw prioException
        Finally
            ' Finally also runs after the Html_Response_B return, so the database opened for the
            ' check is closed on that path too.
            If bOpen = False Then
                ApplicationManager.Application.UserControl = False
                ApplicationManager.Application.DoCmd.CloseDatabase()
            End If

            If blnPreviousDbOpenInOneInstance = False Then
                ' The working database is closed before the learner's own database is reopened,
                ' leaving Access as it was before Test.
                ApplicationManager.Application.DoCmd.CloseDatabase()
                ApplicationManager.Application.OpenCurrentDatabase(pstrFullyQualifiedPathDatabaseUser)
            End If

            mDB = Nothing
        End Try

        ' Reached only on success; the early returns close the trace with their own response key.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' The state is Ok whatever the score, so the grade is carried in result and not in the
        ' ReadyState.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region ' Test

#Region " === TestComplete === "

    ''' <summary>
    ''' Stops on a non-Ok state from the common tasks; otherwise it closes the working file,
    ''' restores the parameters saved in PreInit and runs the final tasks before returning the base
    ''' TestComplete result.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim prioReadyState As ReadyState

            prioReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' If something do not work well in the previous step, return the current state point 
            If prioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return prioReadyState
            End If

            ' The path is built the same way as in Test, from the personal folder and
            ' File_DestinationName_1, so the same working file is closed.
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Depends on PreInit having stored pioUserParameters earlier in the same instance.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            My.Component.TestComplete.finalTasks(Paths, Resources, "")

        Catch epiException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch epiException As Exception
            Dim prioException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), epiException)
            prioException.ErrorNumber = enuExceptionNumber.AU1x5115_TestComplete_Error
            Trace.TraceError("Error : " & prioException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw prioException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region ' TestComplete

#End Region ' Phase

#End Region ' Component method


End Class
