' Drives one Access exercise through the plug-in's phases. PreInit validates the application and
' saves the user's settings. Init copies the exercise database into the personal folder and opens
' that copy. InitComplete opens the configured table and records its field names and row count,
' which PreTest uses as a baseline in a chain of checks that stops at the first state that is not
' OK. Test grades how the user arranged the datasheet columns, and TestComplete closes the working
' copy and restores the saved settings. Every phase pairs DebutTrace with a FinTrace on each exit
' path and wraps unexpected exceptions in a WindowsApplicationException numbered for that phase.
Option Explicit On
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component

''' <summary>
''' Keeps state between phases, so the calls must come in order: the fields below are filled in
''' PreInit and InitComplete and read back in PreTest and TestComplete.
''' </summary>
Friend Class AU1x5104

    Inherits AssignedUnitModel

#Region " Properties "

    ''' <summary>
    ''' Settings captured by SaveParamUser in PreInit and handed back to RestoreParamUser in
    ''' TestComplete; it stays Nothing if PreInit stopped before saving them.
    ''' </summary>
    Private pioUserParameters As UserParameters

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Field names of the table in index order, read in InitComplete and passed to FieldTableOK in
    ''' PreTest; items are only added here, never cleared.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' Row count of the table taken in InitComplete and checked by CountRecord in PreTest; it stays
    ''' 0 if InitComplete never ran.
    ''' </summary>
    Private iCountRecord As Integer = 0

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Numbers stamped on wrapped exceptions so a failure can be traced to this class and phase;
    ''' each phase's generic Catch uses its own member.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5104_PreInit_Error = 2246960
        AU1x5104_Init_Error = 2246961
        AU1x5104_InitComplete_Error = 2246962
        AU1x5104_PreTest_Error = 2246963

        AU1x5104_Test_Error = 2246965
        AU1x5104_TestComplete_Error = 2246966

    End Enum

#End Region

#Region " Methods "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so this class reads and writes pioPaths; a call made through a
    ''' base-typed reference reaches the base member instead.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim state As ReadyState
            ' The validity check runs first, so an invalid application returns its state before
            ' any user setting is saved or changed.
            state = My.Component.PreInit.IsValidApplication(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            ' Appel aux méthodes globales du composant
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' --- Sauvegarde des parametres de l'utilisateur courant ---
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

            ' --- Appel aux taches de fin 
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)
        Catch winappexp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A bare Throw keeps the original exception and its stack trace, so errors already
            ' numbered by the component helpers keep their number.
            Throw
        Catch exp As Exception
            ' Any other failure is wrapped with this phase's number and logged before being
            ' rethrown, and FinTrace still runs on this path.
            Dim winexp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            winexp.ErrorNumber = enuExceptionNumber.AU1x5104_PreInit_Error
            Trace.TraceError("Error : " & winexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw winexp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim sourceFile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            ' Builds a one-file copy job from the source folder to the user's personal folder,
            ' then opens the copy rather than the original. PreTest and TestComplete rebuild the
            ' same path from File_DestinationName_1, so the three must use the same resource key.
            folderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)
            sourceFile = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(sourceFile)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' Ouverture d'une base de données existante
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(folderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Resources)
        Catch winappexp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch exp As Exception
            Dim winexp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            winexp.ErrorNumber = enuExceptionNumber.AU1x5104_Init_Error
            Trace.TraceError("Error : " & winexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw winexp
        Finally
            ' This only drops the local references; nothing is closed here.
            sourceFile = Nothing
            folderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim cdb As Microsoft.Office.Interop.Access.Dao.Database

        Try
            ' Selects the table in the database window and opens it in editable datasheet view, so
            ' the user starts on it and PreTest can check that it is open, active and in datasheet
            ' view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                                                                            Resources.GetStringValue("Var_Table"), True)

            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("Var_Table"), _
                                                                Microsoft.Office.Interop.Access.AcView.acViewNormal, _
                                                                Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            cdb = My.Component.ApplicationManager.Application.CurrentDb()
            ' récupération de tous les champs d'un vue table
            For lLoop As Integer = 0 To cdb.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(cdb.TableDefs(Resources.GetStringValue("Var_Table")).Fields(lLoop).Name)
            Next

            ' This is the starting row count; a table that opens with 12 rows stores 12, which
            ' CountRecord later checks against.
            iCountRecord = cdb.TableDefs(Resources.GetStringValue("Var_Table")).RecordCount

        Catch winappexp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim winexp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            winexp.ErrorNumber = enuExceptionNumber.AU1x5104_InitComplete_Error
            Trace.TraceError("Error : " & winexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw winexp
        Finally
            cdb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim state As ReadyState
            ' Each check returns a state, and the first one that is not OK is returned at once.
            ' Later checks can therefore assume the earlier ones passed: the database is open
            ' before the table is looked up, and the table is open before its view is checked.
            state = My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            ' S'assurer que les programmes soient visibles ...
            My.Component.ApplicationManager.Activate()

            ' L'utilisateur a t il ouvert une bdd portant le nom attendu ?
            state = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state

            End If

            state = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state

            End If
            state = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state

            End If
            state = My.Component.PreTest.IsInEditMode(Resources, False)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isTableViewOk(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            ' contrôle le nombre de champ sur la table

            state = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Resources, "")
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            ' contrôle le nombre de record sur la table
            state = My.Component.PreTest.CountRecord(Resources, Resources.GetStringValue("Var_Table"), iCountRecord)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

        Catch winappexp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim winexp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            winexp.ErrorNumber = enuExceptionNumber.AU1x5104_PreTest_Error
            Trace.TraceError("Error : " & winexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw winexp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim lFieldPosOfDate As Integer = 0
        Dim lFieldPosOfAddress As Integer = 0
        ' result is replaced before anything else, so the caller always gets a fresh Result. Every
        ' graded outcome returns OK, and only Score and Message tell a pass from a fail.
        result = New Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            ' La feuille active a - t - elle des champs caches ?
            For iLoop As Integer = 0 To CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet, Microsoft.Office.Interop.Access._Form3).Count - 1
                If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(iLoop), Microsoft.Office.Interop.Access._Textbox).ColumnHidden() = True Then
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                End If
            Next

            ' ColumnOrder gives each column's position in the datasheet as the user arranged it.
            lFieldPosOfDate = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(Resources.GetStringValue("Var_FieldDate")), Microsoft.Office.Interop.Access._Textbox).ColumnOrder
            lFieldPosOfAddress = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(Resources.GetStringValue("Var_FieldAdress")), Microsoft.Office.Interop.Access._Textbox).ColumnOrder

            ' Date is placed after address: for example, date 5 and address 4 gives 5 > 4, so
            ' Html_Response_A.
            If lFieldPosOfDate > lFieldPosOfAddress Then

                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            End If
            ' Date must sit directly before address. Date 2 and address 5 gives 2 <> 4, so
            ' Html_Response_C; date 3 and address 4 gives 3 = 3 and falls through to the pass.
            If lFieldPosOfDate <> lFieldPosOfAddress - 1 Then

                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Score is set only here; every other outcome leaves it at whatever a new Result
            ' starts with.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch winapp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch exp As Exception
            Dim winexp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            winexp.ErrorNumber = enuExceptionNumber.AU1x5104_Test_Error
            Trace.TraceError("Error : " & winexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw winexp

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim state As ReadyState

            ' Lancement des tests généraux

            state = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If


            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' --- Restore des parametres de l'utilisateur  ---
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' --- Appel aux taches de fin 
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch winappexp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim winexp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            winexp.ErrorNumber = enuExceptionNumber.AU1x5104_TestComplete_Error
            Trace.TraceError("Error : " & winexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw winexp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
