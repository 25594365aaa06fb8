' Checks whether an Access database copied for the user has been edited to expected values, and
' scores the outcome, by running a fixed sequence of lifecycle phases through Access interop.
' PreInit validates the application and saves user settings, Init copies the database file to the
' user's personal folder and opens it, and InitComplete opens the configured form and records the
' control layout of it and two subforms. PreTest checks the environment and compares against that
' recorded layout, Test reads table values into a scored result, and TestComplete closes the file
' and restores the saved settings. The saved settings and control lists are fields shared between
' phases, so the phases must run in that order. Every name used, from files to forms, tables and
' fields, comes from a key looked up through Resources.
#Region " Imports "

Imports System.IO

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools


#End Region

''' <summary>
''' Each phase override ends on success by returning the base implementation's state, so the base
''' class's own phase logic still runs after this class's work.
''' </summary>
Friend Class AU1x5307
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete;
    ''' stays Nothing if PreInit returns or fails before the save.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Name/type entries for the main form's controls, one String array each, captured in
    ''' InitComplete and compared by ControlFormOK in PreTest. TestComplete sets all three lists to
    ''' Nothing, so InitComplete must run again before another PreTest.
    ''' </summary>
    Private tInitControlForm As List(Of String()) = New List(Of String())
    ''' <summary>
    ''' Same snapshot for the first subform, taken together with its source form.
    ''' </summary>
    Private tInitControlSubForm1 As List(Of String()) = New List(Of String())
    ''' <summary>
    ''' Same snapshot for the second subform, taken together with its source form.
    ''' </summary>
    Private tInitControlSubForm2 As List(Of String()) = New List(Of String())

#Region " AssignedUnit Interface "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim tmpGuid As New System.Guid

            Return tmpGuid
        End Get
    End Property

    ''' <summary>
    ''' Exposes the pioPaths field. It must hold a value before PreInit, which reads SourceFilePath
    ''' from it; Init, PreTest and TestComplete use it to locate the personal folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Validates the application, runs the shared pre-initialisation tasks and keeps the user's
    ''' parameters for restoration at TestComplete.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Initialisation de la fonction
        ' --------------------------------------------------------------------

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' Any failure below other than WindowsApplicationException is wrapped with this phase's
        ' error number.
        Try

            'Contrôle automatisé de l'application
            ' --------------------------------------------------------------------
            Dim isReady As AssignedUnit.ReadyState
            ' When the application check is not Ok, its state goes straight back to the caller and
            ' the remaining steps, including saving user parameters, are skipped.
            isReady = My.Component.PreInit.IsValidApplication(Resources)
            If isReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return isReady
            End If

            'Tache commune pré initialisation
            ' --------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramètres utilisateurs
            '--------------------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Finalisation de la phase de pré-initialisation
            ' --------------------------------------------------------------------
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            ' FinTrace is called on every exit path, so each DebutTrace gets its matching end
            ' trace.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Throw with no argument rethrows the same exception, keeping its stack trace and its
            ' own ErrorNumber.
            Throw
        Catch ex As Exception
            ' Other exceptions become a WindowsApplicationException that carries the original as
            ' inner exception, and it is logged through Trace.TraceError before being thrown.
            Dim result As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            result.ErrorNumber = enuExceptionNumber.AU1x5307_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & result.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw result
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source database into the user's personal folder and opens that copy, so the
    ''' user's work never touches the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fiFileInfosTmp As FileInfos
        Dim foFolderInfos As FolderInfos
        Try
            ' A one-entry copy list: File_SourceName_1 in the source folder is copied as
            ' File_DestinationName_1 in the personal folder.
            foFolderInfos = New FolderInfos
            foFolderInfos.SourceFolder = Paths.SourceFilePath
            foFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            fiFileInfosTmp = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foFolderInfos.FileInfosList.Add(fiFileInfosTmp)
            FileSystem.FileCopy(foFolderInfos)

            ' The path is rebuilt from the same destination folder and File_DestinationName_1 used
            ' for the copy, so the opened database is exactly the copied file; GetFullPath turns
            ' it into an absolute path.
            ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(foFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim result As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            result.ErrorNumber = enuExceptionNumber.AU1x5307_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & result.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw result
        Finally
            ' Runs whether or not the copy or open succeeded.
            fiFileInfosTmp = Nothing
            foFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Opens the form under test and records the control layout of the form and both subforms for
    ''' PreTest to compare later.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Déclaration des variables
        ' --------------------------------------------------------------------
        Dim lo_Form As Microsoft.Office.Interop.Access.Form = Nothing
        Dim lo_Ctrl As Microsoft.Office.Interop.Access.Control = Nothing
        Dim lo_TmpForm As New MyForm
        Dim dbMyDb As Microsoft.Office.Interop.Access.Dao.Database

        'Initialisation de la fonction
        ' --------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' With True, the form is selected in the database window before it is opened.
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources.GetStringValue("Var_Form"), True)

            ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"))

            ' The returned Database is not read afterwards in this method.
            dbMyDb = ApplicationManager.Application.CurrentDb

            ' The one-argument overload reads the main form; the three-argument overloads below
            ' read the controls of the given subform control inside it, paired with that subform's
            ' source form name.
            tInitControlForm = lo_TmpForm.GetControlNameType(Resources.GetStringValue("Var_Form"))
            tInitControlSubForm1 = lo_TmpForm.GetControlNameType(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SubForm1"), Resources.GetStringValue("Var_SourceSubForm1"))
            tInitControlSubForm2 = lo_TmpForm.GetControlNameType(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SubForm2"), Resources.GetStringValue("Var_SourceSubForm2"))


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim result As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            result.ErrorNumber = enuExceptionNumber.AU1x5307_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & result.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw result
        Finally
            dbMyDb = Nothing
            lo_Form = Nothing
            lo_Ctrl = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of environment checks, and the first one not Ok is returned unchanged so the
    ''' caller sees which check failed. Later checks depend on earlier ones, so their order matters:
    ''' the database must be open before object checks, and the form must be open and active before
    ''' its mode and controls are checked.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'Initialisation de la fonction
        ' --------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            'Tache commune pré test
            ' --------------------------------------------------------------------
            Dim boTmpState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below follows this pattern: trace end, then hand back the failing state.
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            ' Brings the Access application forward before the checks that look at its UI state.
            ApplicationManager.Activate()

            ' The expected path matches the one Init opened: personal folder combined with
            ' File_DestinationName_1.
            boTmpState = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            ' Existence checks for the two tables and the three source forms the test relies on.
            boTmpState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_TableCommandes"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_TableClients"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_SourceForm"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_SourceSubForm1"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_SourceSubForm2"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            ' The main form must be both open and the active object.
            boTmpState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.IsInEditMode(Resources, True)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            ' Confirms the main form and each subform still use their configured source forms.
            boTmpState = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SourceForm"), Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SubForm1"), Resources.GetStringValue("Var_SourceSubForm1"), Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SubForm2"), Resources.GetStringValue("Var_SourceSubForm2"), Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            ' Compares current controls against the snapshots from InitComplete; those lists are
            ' Nothing if TestComplete already ran without a new InitComplete.
            boTmpState = My.Component.PreTest.ControlFormOK(Resources.GetStringValue("Var_Form"), tInitControlForm, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.ControlFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SubForm1"), Resources.GetStringValue("Var_SourceSubForm1"), tInitControlSubForm1, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

            boTmpState = My.Component.PreTest.ControlFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SubForm2"), Resources.GetStringValue("Var_SourceSubForm2"), tInitControlSubForm2, Resources)
            If boTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return boTmpState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim result As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            result.ErrorNumber = enuExceptionNumber.AU1x5307_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & result.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw result
        End Try
        ' --------------------------------------------------------------------

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the work: any missing or mismatched value gives the Html_Response_A message, while a
    ''' full match gives Score 100 and the well-done message. Both outcomes return the Ok state;
    ''' only exceptions signal a failure of the phase itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        'Déclaration des variables
        ' --------------------------------------------------------------------

        Dim rs1 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        ' Declared outside the Try so the Finally block can close whichever recordsets were
        ' opened.
        Dim rs2 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        'Initialisation de la fonction
        ' --------------------------------------------------------------------
        result = New AssignedUnit.Result

        ' result was just replaced by a new Result, so nothing from a caller's earlier result
        ' object survives.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            'Ouvertures des tables dans rs1 et rs2
            rs1 = ApplicationManager.Application.CurrentDb.OpenRecordset(Resources.GetStringValue("Var_TableCommandes"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)
            ' Both are table-type recordsets, and only the record each one is positioned on after
            ' opening is inspected, not the whole table.
            rs2 = ApplicationManager.Application.CurrentDb.OpenRecordset(Resources.GetStringValue("Var_TableLignesCommandes"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)
            'Si aucun enregistrement n'est entré dans l'une des tables
            If rs1.RecordCount = 0 Or rs2.RecordCount = 0 Then
                ' Either table having no records ends the test with Html_Response_A; Score is not
                ' assigned on this path.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Parcours tous les champs des tables commandes
            For i As Integer = 1 To 4
                'Si l'un des champs est vide
                If IsDBNull(rs1.Fields(Resources.GetStringValue("Var_Field" & i & "_Name")).Value) Then
                    ' Keys are built from the loop index, so i = 3 looks up Var_Field3_Name;
                    ' fields 1 to 4 belong to the orders recordset and any DBNull among them fails
                    ' the test.
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            'Parcours tous les champs des tables commandesLignes
            For i As Integer = 5 To 7
                'Si l'un des champs est vide
                If IsDBNull(rs2.Fields(Resources.GetStringValue("Var_Field" & i & "_Name")).Value) Then
                    ' Fields 5 to 7 are read from the order-lines recordset the same way.
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            'Vérifie les champs qui doivent avoir une valeur précise
            If rs1.Fields(Resources.GetStringValue("Var_Field1_Name")).Value.ToString.ToLower <> Resources.GetStringValue("Var_Field1_Value").ToLower Or _
                DirectCast(rs1.Fields(Resources.GetStringValue("Var_Field2_Name")).Value, Date).Day.ToString <> Resources.GetStringValue("Var_Field2_ValueDay") Or _
                DirectCast(rs1.Fields(Resources.GetStringValue("Var_Field2_Name")).Value, Date).Month.ToString <> Resources.GetStringValue("Var_Field2_ValueMonth") Or _
                DirectCast(rs1.Fields(Resources.GetStringValue("Var_Field2_Name")).Value, Date).Year.ToString <> Resources.GetStringValue("Var_Field2_ValueYear") Or _
                rs1.Fields(Resources.GetStringValue("Var_Field3_Name")).Value.ToString.ToLower <> Resources.GetStringValue("Var_Field3_Value").ToLower Or _
                rs1.Fields(Resources.GetStringValue("Var_Field4_Name")).Value.ToString.ToLower <> Resources.GetStringValue("Var_Field4_Value").ToLower Or _
                rs2.Fields(Resources.GetStringValue("Var_Field5_Name")).Value.ToString.ToLower <> Resources.GetStringValue("Var_Field5_Value").ToLower Or _
                rs2.Fields(Resources.GetStringValue("Var_Field6_Name")).Value.ToString.ToLower <> Resources.GetStringValue("Var_Field6_Value").ToLower Or _
                rs2.Fields(Resources.GetStringValue("Var_Field7_Name")).Value.ToString.ToLower <> Resources.GetStringValue("Var_Field7_Value").ToLower Then

                ' Reached when any value differs. Or does not short-circuit, so every field is
                ' read and converted even after a mismatch, and the DBNull loops above must stay
                ' first because DirectCast of a DBNull to Date throws. Text is compared
                ' case-insensitively through ToLower. The date is compared part by part as
                ' unpadded numbers: day 5 of month 3 gives "5" and "3", so the resources must hold
                ' "5", not "05".
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Set only when every check passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim resultex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            resultex.ErrorNumber = enuExceptionNumber.AU1x5307_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & resultex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw resultex
        Finally
            ' Finally runs on every path, including the early Returns above; rs2 is still Nothing
            ' if opening rs1 threw, hence the separate checks.
            If rs1 IsNot Nothing Then rs1.Close()
            If rs2 IsNot Nothing Then rs2.Close()
            rs1 = Nothing
            rs2 = Nothing
        End Try

        ' Success path: the trace records "Ok" in place of the response key.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the working copy, restores the user parameters saved in PreInit and runs the final
    ''' shared tasks, in that order.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Tache commune de la phase TestComplete
            ' --------------------------------------------------------------------
            Dim BoTmpState As AssignedUnit.ReadyState
            ' A non-Ok state here returns early, skipping the file close, the parameter restore
            ' and the final tasks.
            BoTmpState = My.Component.TestComplete.CommonTasks(Resources)
            If BoTmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return BoTmpState
            End If

            ' Closes the same personal-folder file that Init opened.
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Passes back the object SaveParamUser returned in PreInit.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim result As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            result.ErrorNumber = enuExceptionNumber.AU1x5307_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & result.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw result
        Finally
            ' Finally runs even on the early Return, so the control snapshots are always released
            ' and must be rebuilt by InitComplete before a later PreTest.
            tInitControlForm = Nothing
            tInitControlSubForm1 = Nothing
            tInitControlSubForm2 = Nothing
        End Try
        ' --------------------------------------------------------------------

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' One distinct code per lifecycle phase, set as ErrorNumber on the exceptions each phase wraps
    ''' so a logged error identifies both this class and the phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5307_PreInit_Error = 2247177
        AU1x5307_Init_Error = 2247178
        AU1x5307_InitComplete_Error = 2247179
        AU1x5307_PreTest_Error = 2247180
        AU1x5307_Test_Error = 2247181
        AU1x5307_TestComplete_Error = 2247182
    End Enum

#End Region

End Class
