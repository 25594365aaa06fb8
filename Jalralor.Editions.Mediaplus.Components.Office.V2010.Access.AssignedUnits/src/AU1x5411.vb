' Runs one Access exercise through its lifecycle phases, each reached through the overridden
' methods and each traced on entry and on every exit. PreInit checks the application and saves the
' user's parameters into pioUserParameters. Init copies the exercise database into the personal
' folder and opens it. InitComplete opens the configured form in design view and records the
' table's field names in tInitFieldTable. PreTest chains checks that stop at the first state other
' than 1, Test scores whether the combo box and its label share the same Top, and TestComplete
' closes the working file and restores the saved parameters, so the phases must run in that order.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Base = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports asc = Microsoft.Office.Interop.Access.AcControlType
Imports aot = Microsoft.Office.Interop.Access.AcObjectType
Imports am = Microsoft.Office.Interop.Access.AcFormOpenDataMode
Imports amd = Microsoft.Office.Interop.Access.AcWindowMode
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports acView = Microsoft.Office.Interop.Access.AcFormView
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.MyListOfString
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters
Imports System.IO
Imports System.Windows.Forms


Friend Class AU1x5411
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase; members after the first take
    ''' consecutive values, so inserting a member shifts every later number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5411_PreInit_Error = &H224A80
        AU1x5411_Init_Error
        AU1x5411_InitComplete_Error
        AU1x5411_PreTest_Error
        AU1x5411_Test_Error
        AU1x5411_TestComplete_Error
    End Enum

#End Region

#Region " Properties "

    ''' <summary>
    ''' Filled by PreInit and handed back by TestComplete to restore the user's settings, so both
    ''' phases must run on the same instance.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Names of the table's fields as captured by InitComplete; PreTest compares the current table
    ''' against it to detect added, removed or renamed fields.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so code in this class reads and writes pioPaths as a
    ''' Component.Paths; a caller holding a base-typed reference still reaches the base member
    ''' instead.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

#Region " PreInit "

    ''' <summary>
    ''' Validates the host application, runs the shared setup and saves the user's parameters before
    ''' anything is copied or opened.
    ''' </summary>
    Public Overrides Function [PreInit]() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Verifie que l'application est valide
            Dim tReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' The code treats 1 as ready; any other state is returned unchanged so the caller sees
            ' the validation result, and FinTrace is called first to close the trace.
            If tReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return tReadyState
            End If

            'Taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde les paramétres existants
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Supprime et sauvegarde certains paramétre utilisateur (Macro, Paramétre habituel)
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type pass through unwrapped, keeping the error number set
            ' by whichever helper raised them.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the phase's number and logged once here, so
            ' callers only ever receive WindowsApplicationException from this phase.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5411_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class decides the final ready state.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the exercise file from the source folder to the personal folder and opens the copy as
    ''' the current Access database.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can release them on both success and
        ' failure.
        Dim tFolderInfos As Base.Component.FolderInfos
        Dim tFileInfos As Base.Component.FileInfos

        Try

            '***************************************
            'Création du folder et FileInfos
            '***************************************
            'Création du folder
            tFolderInfos = New Base.Component.FolderInfos()
            tFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder combined with File_DestinationName_1 is the same path that
            ' PreTest checks as opened and TestComplete closes, so all three must stay built from
            ' the same resources.
            tFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            'Creation du fichier
            tFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' A single file entry is registered; FileCopy then copies every entry of the list from
            ' SourceFolder to DestinationFolder before the copy is opened non-exclusively.
            tFolderInfos.FileInfosList.Add(tFileInfos)

            'Copie du fichier
            Base.Component.FileSystem.FileCopy(tFolderInfos)

            'Ouverture de la base courante
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(tFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            'Taches finales
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5411_Init_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exc

        Finally
            ' Dropping the references here runs on success and on error alike.
            tFileInfos = Nothing
            tFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Puts the form into design view and snapshots the table's field names for the later PreTest
    ''' comparison.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Dim tDatabase As DAO.Database

        Try

            'Ouverture du formulaire
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(aot.acForm, Resources.GetStringValue("Var_Form"), True)
            ' Selecting then opening in acDesign leaves the form open and active in design view,
            ' which PreTest later requires through its opened, activated and mode checks.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"), acView.acDesign, , , am.acFormPropertySettings, amd.acWindowNormal)

            'Initialisation des variables
            tDatabase = My.Component.ApplicationManager.Application.CurrentDb()

            'Initialisation des champs de la table
            For FieldsIndex As Integer = 0 To tDatabase.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                ' One name per field in index order; for a table of three fields the indices 0, 1
                ' and 2 add three names, and an empty table adds none. The TableDefs lookup is
                ' repeated on each pass.
                tInitFieldTable.Add(tDatabase.TableDefs(Resources.GetStringValue("Var_Table")).Fields(FieldsIndex).Name)
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5411_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exc

        Finally
            tDatabase = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Each check runs only if the previous one returned 1, so the first failing check decides the
    ''' returned state and the order sets which message the user sees.
    ''' </summary>
    Public Overrides Function [PreTest]() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Taches communes
            Dim tAssignedUnit As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Mise en Avant de l'application
            My.Component.ApplicationManager.Activate()

            'Verifie si la base de données du exercice est ouverte
            tAssignedUnit = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The database path is rebuilt exactly as Init built it, so the check compares against
            ' the file that was copied and opened.
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie que l'objet n'existe pas dans la base d'origine
            tAssignedUnit = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), aot.acTable, Resources)
            ' Table and form existence are checked before any check that opens, activates or
            ' inspects them.
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie que le formulaire de nom parametre existe dans la base de l'exercice
            tAssignedUnit = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Form"), aot.acForm, Resources)
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie si le formulair est ouvert
            tAssignedUnit = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Form"), aot.acForm, Resources)
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie si le formulaire est l'objet actif 
            tAssignedUnit = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Form"), aot.acForm, Resources)
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'V2 Verification que l'utilisateur n'est pas en Edit Mod
            'Verifie que l'utilisateur n'est pas en edit mod avec le  Form ou la table
            tAssignedUnit = My.Component.PreTest.IsInEditMode(Resources, False)
            ' The False argument is passed as is to the helper; edit mode is ruled out before the
            ' view modes of the table and form are inspected.
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie si l'utilisateur est en mode Design ou Datasheet
            tAssignedUnit = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), aot.acTable, Resources)
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie si l'utilisateur est en mode Design 
            tAssignedUnit = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Form"), aot.acForm, Resources)
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie si le formulaire a bien la source souhaitée
            tAssignedUnit = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_Table"), Resources)
            ' The form must be bound to the configured table before its controls are examined.
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie que le controle existe
            tAssignedUnit = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_ComboBoxName"), asc.acComboBox, Resources)
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie que le controle existe
            tAssignedUnit = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_LabelName"), asc.acLabel, Resources)
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

            'Verifie que les champs de la table n'ont pas change
            tAssignedUnit = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            ' Relies on tInitFieldTable from InitComplete; if that phase never ran, the list is
            ' empty and the comparison is against no fields. The empty string is forwarded
            ' unchanged.
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return tAssignedUnit
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5411_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' All checks passed, so the base class supplies the final state.
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Grades the exercise by comparing the vertical position of the combo box and its label on the
    ''' open form.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim myForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim tactContol As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim tacLabel As Microsoft.Office.Interop.Access.Label = Nothing
        ' A fresh Result is assigned before anything else, so the caller never reads a result left
        ' over from an earlier call.
        result = New AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            'Verifie si hauteur du contrôle est identique à celle du label contenue la combobox
            myForm = My.Component.ApplicationManager.Application.Forms(Resources.GetStringValue("Var_Form"))
            ' Controls are fetched by name and assigned to typed variables; PreTest has already
            ' confirmed both exist with the expected control types.
            tactContol = myForm.Controls(Resources.GetStringValue("Var_ComboBoxName"))
            tacLabel = myForm.Controls(Resources.GetStringValue("Var_LabelName"))

            'Si Top du label est différent du top du combo
            If tactContol.Top <> tacLabel.Top Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A mismatch is still a completed test: it returns 1 with the failure message and
                ' leaves Score as the new Result set it. For a combo Top of 1440 and a label Top
                ' of 1500 this branch is taken.
                Return New AssignedUnit.ReadyState(1)
            End If

            ' Full marks only when the two Top values are exactly equal, for example 1440 and
            ' 1440; there is no tolerance.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5411_Test_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc

        Finally
            myForm = Nothing
            tactContol = Nothing
            tacLabel = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(1)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Undoes what PreInit and Init set up once grading is done.
    ''' </summary>
    Public Overrides Function [TestComplete]() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Taches Communes
            Dim tAssignedUnit As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' If the shared tasks report anything other than 1, closing and restoring are skipped
            ' and that state is returned.
            If tAssignedUnit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return tAssignedUnit
            End If

            'Ferme le fichier de travail créé à l'initialisation 
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Restoration parametre 
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Taches finales
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5411_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exc

        End Try

        ' The working file is closed before the user parameters are restored and the final tasks
        ' receive the file name; this path is reached only when all three succeeded.
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
