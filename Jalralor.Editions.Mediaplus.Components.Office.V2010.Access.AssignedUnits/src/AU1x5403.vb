' Drives one Access-based unit through the lifecycle phases it overrides from AssignedUnitModel:
' pre-initialization, initialization, final initialization, pre-test and test completion. PreInit
' validates the Access application and saves the user's Access parameters into pioUserParameters.
' Init copies a working database from the source folder to the personal folder and opens it, and
' InitComplete opens the configured form in design view and records the table's field names in
' tInitFieldTable. PreTest checks that the copy, table and form are present and in the expected
' state, and TestComplete closes the copy and restores the saved parameters. Each phase returns
' the first non-Ok ReadyState from its helpers, otherwise the base result, and wraps unexpected
' exceptions in a WindowsApplicationException carrying a phase-specific error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component

''' <summary>
''' Every phase method has the same shape: open a trace, do its work inside Try, and close the trace
''' on each exit path, whether it returns early, rethrows or returns the base result.
''' </summary>
Class AU1x5403
    Inherits AssignedUnitModel

#Region "Declaration"

    ''' <summary>
    ''' Table paramètre de l'utilisateur
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Liste des champs initiaux de la table
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

    ''' <summary>
    ''' Type énuméré des exceptions
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' The numbers are consecutive, one per phase; each Catch block stores its own phase's
        ''' number in ErrorNumber, so a logged failure can be traced to this class and phase.
        ''' </summary>
        AU1x5403_PreInit_Error = 2247226
        AU1x5403_Init_Error = 2247227
        AU1x5403_InitComplete_Error = 2247228
        AU1x5403_PreTest_Error = 2247229
        AU1x5403_Test_Error = 2247230
        AU1x5403_TestComplete_Error = 2247231
    End Enum
#End Region

#Region "Propriétés"

    ''' <summary>
    ''' L'ID unique de la classe.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Surcharge de la propriété Paths de AssignedUnitModel
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads and writes the pioPaths field directly; because of Shadows, code holding an
            ' AssignedUnitModel reference still reaches the base Paths, while code in this class
            ' uses this one.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Sub/Function"

    ''' <summary>
    ''' Première initialisation de la classe.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' The same procedure name goes to DebutTrace and to every FinTrace, so the entry trace and
        ' each exit trace of this phase carry the same label.
        Const cstrProcedureName As String = "PreInit"
        TraceHelp.DebutTrace(Me.GetType.ToString, cstrProcedureName)
        Try
            Dim AssignedUnitsCustomError As AssignedUnit.ReadyState

            ' Application Access valide ?
            AssignedUnitsCustomError = My.Component.PreInit.IsValidApplication(Resources)
            ' An invalid application stops the phase here, before CommonTasks and SaveParamUser
            ' run, so pioUserParameters stays unset; FinTrace is called by hand because the early
            ' Return skips the trace at the end.
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Bufferize le processManager et le packageManager
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Sauvegardes des paramètres utilisateur spécifiques à Access
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Tâches finales
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch myException As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged with Throw, keeping its error
            ' number and stack, so a helper's own failure is not rewrapped as a PreInit error.
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' whose message names the concrete class.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5403_PreInit_Error

            ' The wrapped error is logged before the trace is closed and the exception thrown, so
            ' the log holds the full exception chain.
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
        ' Reached only when every step succeeded; the phase's final state then comes from the base
        ' implementation, not from the Ok results of the helpers.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Initialisation de la classe.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Const cstrProcedureName As String = "Init"
        TraceHelp.DebutTrace(Me.GetType.ToString, cstrProcedureName)

        ' Declared outside the Try so that the Finally block can clear both references whatever
        ' the outcome.
        Dim fifFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim foiFolderInfos As Client.Plugin.Base.Component.FolderInfos

        Try
            'Initialisation des fichiers à copier
            foiFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source is the folder whose path PreInit passed to SaveParamUser, and the
            ' destination is the personal working folder, so the database opened below is the
            ' copy.
            foiFolderInfos.SourceFolder = Paths.SourceFilePath
            foiFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            'Fichier de test
            fifFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file pair is registered; the destination name comes from the
            ' File_DestinationName_1 resource, which PreTest and TestComplete read again to locate
            ' the same copy.
            foiFolderInfos.FileInfosList.Add(fifFileInfos)
            ' The copy must be complete before OpenCurrentDatabase, which opens the file by its
            ' combined destination path made absolute with GetFullPath.
            Client.Plugin.Base.Component.FileSystem.FileCopy(foiFolderInfos)

            'Ouverture du fichier Access
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(foiFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'Tâches final
            My.Component.Init.FinalTasks(Resources)

        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5403_Init_Error

            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw newException
        Finally
            'Libération de la mémoire
            fifFileInfos = Nothing
            foiFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
        ' As in PreInit, success hands the final ReadyState to the base implementation.
        Return MyBase.Init
    End Function

    ''' <summary>
    '''  Dernières initialisations de la classe
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Const cstrProcedureName As String = "InitComplete"
        TraceHelp.DebutTrace(Me.GetType.ToString, cstrProcedureName)

        ' Held outside the Try so Finally can drop the DAO database reference on success and on
        ' failure alike.
        Dim dbsAccess As Microsoft.Office.Interop.Access.Dao.Database

        Try
            'Ouverture du formulaire
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources.GetStringValue("Var_Form"), True)
            ' The form named by Var_Form is opened in design view, using its own data-mode
            ' settings, in a normal window; PreTest later checks this form with isObjectOpened,
            ' isObjectActivated and IsValidMode.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
            ' CurrentDb is read after Init opened the copied file with OpenCurrentDatabase, so the
            ' table definitions below come from that copy.
            dbsAccess = My.Component.ApplicationManager.Application.CurrentDb

            'Dernières initialisations
            For i As Integer = 0 To dbsAccess.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                ' Each pass looks the table up by name again and appends the field at index i; a
                ' table with three fields runs i = 0, 1, 2 and adds three names in definition
                ' order, and a table with no fields runs 0 To -1, adding nothing. The list is
                ' never cleared here, so a second call appends the names again.
                tInitFieldTable.Add(dbsAccess.TableDefs(Resources.GetStringValue("Var_Table")).Fields(i).Name)
            Next i

        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The message text is the same as Init's, so only this InitComplete error number tells
            ' the two failures apart.
            newException.ErrorNumber = enuExceptionNumber.AU1x5403_InitComplete_Error

            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw newException
        Finally
            ' Clearing the reference ends this method's hold on the DAO database object.
            dbsAccess = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Vérifie que toutes les conditions nécessaires sont remplies avant d'exécuter la classe.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Const cstrProcedureName As String = "PreTest"
        TraceHelp.DebutTrace(Me.GetType.ToString, cstrProcedureName)
        Try
            Dim AssignedUnitsCustomError As AssignedUnit.ReadyState
            ' The checks run in dependency order: common tasks, then the database, then object
            ' existence, then open and active state, then modes, then the data source and fields.
            ' The first result that is not Ok is returned at once and the later checks are
            ' skipped.
            AssignedUnitsCustomError = My.Component.PreTest.CommonTasks(Resources)
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Recupere la session Access existante et active
            My.Component.ApplicationManager.Activate()

            'Test que la PJ est ouverte
            AssignedUnitsCustomError = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path checked above is built the same way Init built the destination, with
            ' Combine and GetFullPath, so it matches the file Init opened.
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que la table existe
            AssignedUnitsCustomError = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que le formulaire existe
            AssignedUnitsCustomError = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            ' The form is checked after the table; both must exist before their open state or mode
            ' is examined below.
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que le formulaire est ouvert
            AssignedUnitsCustomError = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que le formulaire est activé
            AssignedUnitsCustomError = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            ' Being opened and being activated are checked as separate conditions, each with its
            ' own non-Ok result.
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que Access est en mode normal
            AssignedUnitsCustomError = My.Component.PreTest.IsInEditMode(Resources, False)
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que le formulaire est en mode normal
            AssignedUnitsCustomError = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que la table est en mode normal
            AssignedUnitsCustomError = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que l'information existe dans la source de données
            AssignedUnitsCustomError = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_Table"), CType(Resources, Client.Plugin.Base.V1.ResourceManager))
            ' CType throws InvalidCastException if Resources is not a V1 ResourceManager; the
            ' general Catch below then turns that into a PreTest error.
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Test que le champ de la table existe
            AssignedUnitsCustomError = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            ' FieldTableOK receives the field names recorded in InitComplete, so this check
            ' depends on InitComplete having run first; without it the list passed here is empty.
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ' Any unexpected failure among the chained checks is reported under the single PreTest
            ' error number.
            newException.ErrorNumber = enuExceptionNumber.AU1x5403_PreTest_Error

            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
        ' Returned only after all checks returned Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Libère toutes les ressources utilisées par la classe.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Const cstrProcedureName As String = "TestComplete"
        TraceHelp.DebutTrace(Me.GetType.ToString, cstrProcedureName)
        Try
            Dim AssignedUnitsCustomError As AssignedUnit.ReadyState
            ' A non-Ok result from the common tasks returns before the file is closed and before
            ' pioUserParameters is restored, leaving both as they are.
            AssignedUnitsCustomError = My.Component.TestComplete.CommonTasks(Resources)
            If Not AssignedUnitsCustomError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
                Return AssignedUnitsCustomError
            End If

            'Fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Tache finales
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch myException As WindowsApplicationException
            ' A failure in any step propagates from here, so the steps after it, such as restoring
            ' pioUserParameters, do not run.
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5403_TestComplete_Error

            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
            Throw newException
        End Try

        ' On this path the copy has been closed through the same destination path built in Init
        ' and PreTest, and finalTasks received the same destination file name.
        TraceHelp.FinTrace(Me.GetType.ToString, cstrProcedureName)
        Return MyBase.TestComplete
    End Function

#End Region

End Class
