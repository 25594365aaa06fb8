' Runs one Access exercise step through the PreInit, Init, InitComplete, PreTest, Test and
' TestComplete phases of its base model and grades how the learner left a table's datasheet.
' PreInit checks the application and saves user settings into pioUserParameters, which
' TestComplete later restores. Init copies the source database into the learner's personal folder
' and opens that copy in Access. InitComplete opens the table named by the Var_Table resource and
' records its field names and record count, which PreTest compares against before Test runs. Test
' reads the active datasheet and the row under the selection to pick a response, and each phase
' wraps unexpected errors in a WindowsApplicationException carrying its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin

''' <summary>
''' The table, target record number, target date parts, file names and response texts all come from
''' resource keys read through GetStringValue, not from constants in this class.
''' </summary>
Friend Class AU1x5108
    Inherits Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.AssignedUnitModel

#Region " Codes erreurs spécifiques "
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Classe interne contenant les codes erreurs spécifiques
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each value is set as ErrorNumber by the matching method when it wraps an unexpected
        ''' exception, so a logged number identifies which phase failed.
        ''' </summary>
        AU1x5108_PreInit_Error = 2246985
        AU1x5108_Init_Error = 2246986
        AU1x5108_InitComplete_Error = 2246987
        AU1x5108_PreTest_Error = 2246988
        AU1x5108_Test_Error = 2246989
        AU1x5108_TestComplete_Error = 2246990
        AU1x5108_ModifDataSheet = 2246991
    End Enum
#End Region

    ''' <summary>
    ''' Stays Nothing until PreInit reaches SaveParamUser; TestComplete hands it back to
    ''' RestoreParamUser.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Field names of the Var_Table table in TableDef order, captured in InitComplete; PreTest
    ''' checks the structure against it and ModifDataSheet indexes it with the Var_OrderDate number
    ''' to get the date column's name.
    ''' </summary>
    Private tInitFieldTable As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.MyListOfString
    ''' <summary>
    ''' Record count of the table taken in InitComplete; it stays 0 until then, and PreTest's
    ''' CountRecord check is given this value.
    ''' </summary>
    Private iCountRecord As Integer = 0

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Rendre accessible le Guid dans les composants (propriété MustOverride dans AssignedUnitModel)
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Déclaration de la propriété Paths qui sera utilisée dans les composants
    ''' </summary>
    ''' <remarks>
    '''     Déclaration de la propriété Paths qui sera utilisée dans les composants
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            ' Reads and writes the pioPaths field directly; because of Shadows, code holding a
            ' base-typed reference reaches the base Paths member, not this one.
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     PREINIT :	Préinitialisation avant l'affichage du sujet
    '''                             - vérification des intégration
    '''                             - application des contraintes fonctionnelles
    '''                             - vérification de la compatibilité entre les unités référencées
    '''                             - initialisation des comportements (modes exercices et tests)
    ''' </summary>
    ''' <remarks>
    '''     1. Vérifier l'existence des objets nécessaires à la réalisation de l'exercice
    ''' </remarks>
    ''' <returns>
    '''     ReadyState	: Object contenant un code (OK, KO ou UNDEFINED) et éventuellement
    '''                   les messages utilisateur correspondants
    ''' </returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Every exit path, including early returns and both catch blocks, calls FinTrace, so each
        ' DebutTrace is paired.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '***********************************************************************************
            '* Vérification de la compatibilité de l'application avec l'unité de travail
            '***********************************************************************************
            Dim oResult As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Stops at the first non-OK state, so no connection settings are applied and no user
            ' settings are saved for an incompatible application; the returned state carries the
            ' user messages.
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            '***********************************************************************************
            '* Définition des éléments de connexion à l'application
            '***********************************************************************************
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            '**************************
            '* Sauvegarde de l'environnement
            '**************************
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            ' FinalTasks receives the settings just saved, so it must follow SaveParamUser, which
            ' is given the source folder from Paths.
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)
        Catch woEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the project's type are rethrown unchanged with Throw, keeping
            ' their own ErrorNumber and stack trace; only other exceptions are wrapped below.
            Throw
        Catch ex As Exception
            Dim woEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
             ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' Tags the wrapper so the logged error identifies this phase; the original exception
            ' stays reachable as the inner exception.
            woEx.ErrorNumber = enuExceptionNumber.AU1x5108_PreInit_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw woEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only reached when every step succeeded; the final state then comes from the base model.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise database into the learner's personal folder and opens that copy, so the
    ''' learner works on the copy rather than the source file.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Try
            '***********************************************************************************
            '* Duplication du fichier source dans la zone personnelle de l'utilisateur
            '***********************************************************************************
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' SourceFolder and DestinationFolder are folders only; the file names come separately
            ' through FileInfos, so the copy is renamed from File_SourceName_1 to
            ' File_DestinationName_1.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos _
               (Me.Resources.GetStringValue("File_SourceName_1"), _
             Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before Access opens the destination path built from the same
            ' folder and File_DestinationName_1; OpenCurrentDatabase is then called with Exclusive
            ' set to False.
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            '* Demarrage du Access avec le fichier à traiter
            CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Access._Application).OpenCurrentDatabase _
                (System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False)

            '*************************************
            '* Application des tâches finales
            '*************************************
            My.Component.Init.FinalTasks(Me.Resources)
        Catch woEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim woEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
             ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5108_Init_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw woEx
        Finally
            ' Clears the locals on every path, including when an exception propagates.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Runs after Init has opened the copy, brings the table up for editing and records the
    ''' baseline that PreTest compares against.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim oDb As Microsoft.Office.Interop.Access.Dao.Database
        Try
            With My.Component.ApplicationManager.Application
                ' SelectObject with True selects the table in the database window before OpenTable
                ' opens it in normal (datasheet) view with editing allowed.
                .DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources.GetStringValue("Var_Table"), True)
                .DoCmd.OpenTable(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
                oDb = .CurrentDb()
                Dim Cpt As Integer
                ' Reads each field name by index from 0 to Count - 1, so entry n of
                ' tInitFieldTable is the nth field; with fields Id, Name, OrderDate, a
                ' Var_OrderDate of 2 later resolves to OrderDate. The RecordCount read afterwards
                ' is kept in iCountRecord.
                For Cpt = 0 To oDb.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1
                    Me.tInitFieldTable.Add(oDb.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(Cpt).Name)
                Next
                'Compter le nombre d'enregistrements de la table
                Me.iCountRecord = oDb.TableDefs(Me.Resources.GetStringValue("Var_Table")).RecordCount
            End With

        Catch woEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim woEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
             ("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5108_InitComplete_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw woEx
        Finally
            oDb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs ordered checks and returns the first non-OK state unchanged; only when all pass does it
    ''' defer to the base model, and each later check is reached only if the earlier ones returned
    ''' OK.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oResult As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' Brings Access to the front before checking that the personal copy, built from the
            ' same folder and File_DestinationName_1 as in Init, is the database open.
            My.Component.ApplicationManager.Activate()

            '**************************
            '* Vérification de la non corruption du fichier personnel de l'utilisateur
            '**************************
            oResult = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '**************************
            '* Vérification de l'existence de la table
            '**************************
            oResult = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            ' Existence, opening, activation, edit mode, table mode and datasheet view of
            ' Var_Table are checked in that order; Test later reads Screen.ActiveDatasheet
            ' directly.
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '**************************
            '* Vérification de l'ouverture de la table
            '**************************
            oResult = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '**************************
            '* Vérification de l'activation de la table
            '**************************
            oResult = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '**************************
            '* Vérification du Mode Edition
            '**************************
            oResult = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            ' IsInEditMode is called with False; a non-OK result stops the sequence before the
            ' table mode and view checks.
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '**************************
            '* Vérification du Mode de la Table
            '**************************
            oResult = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '**************************
            '* Vérification de l'ouverture de la table
            '**************************
            oResult = My.Component.PreTest.isTableViewOk(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, Me.Resources)
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '**************************
            '* Vérification que rien n'a été ajouté sauf JalralorTestUnite
            '**************************
            oResult = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Me.Resources, "")

            ' Compares the current fields with the names captured in InitComplete, passing an
            ' empty string as the last argument.
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            '**************************
            '* Vérification de ne pas avoir ajouter de nouvelle ligne
            '**************************
            oResult = My.Component.PreTest.CountRecord(Me.Resources, Me.Resources.GetStringValue("Var_Table"), Me.iCountRecord)

            ' Compares against iCountRecord from InitComplete, so this check relies on
            ' InitComplete having run first.
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

        Catch woEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim woEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
                    ("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5108_PreTest_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw woEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades in a fixed priority: a hidden Var_FieldDate column gives Html_Response_A, a change
    ''' found by ModifDataSheet gives Html_Response_C, a current record other than Var_Number gives
    ''' Html_Response_B, and only otherwise is Score set to 100. Each outcome returns an OK state,
    ''' so the message, not the state, carries the verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        ' result is ByRef and replaced on every call; the early returns leave Score at the new
        ' object's default.
        result = New Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The Var_FieldDate control is cast to an Access TextBox to read ColumnHidden; a
            ' control of another type raises and is wrapped as a Test error.
            If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(Me.Resources.GetStringValue("Var_FieldDate")), Microsoft.Office.Interop.Access.TextBox).ColumnHidden Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Together with the next check: the Var_Number row holding the target date reaches the
            ' score, the Var_Number row with another date gives C, another row with the target
            ' date gives C, and another row with another date gives B.
            If ModifDataSheet(My.Component.ApplicationManager.Application) Then

                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If
            ' Var_Number is converted with CInt; a non-numeric resource raises and is wrapped as a
            ' Test error.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.CurrentRecord <> CInt(Me.Resources.GetStringValue("Var_Number")) Then
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch woEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim woEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
                                        ("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5108_Test_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw woEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function


    ''' <summary>
    ''' Tears down in a fixed order: common tasks, closing the learner's copy, restoring the
    ''' settings saved in PreInit, then final tasks given the same destination file name.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A non-OK state from CommonTasks returns before the working file is closed or user
            ' settings restored; the close path combines the personal folder with
            ' File_DestinationName_1 as Init does, without GetFullPath.
            Dim oResult As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (oResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            '*************************************
            '* Fermeture des classeurs
            '*************************************
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            '*************************************
            '* Restauration de l'utilisateur
            '*************************************
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            '***********************************************************************************
            '* Finalisation
            '***********************************************************************************
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch woEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim woEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
              ("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5108_TestComplete_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw woEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
    ''' <summary>
    ''' Returns True when the datasheet shows a change the exercise rejects: sorting or filtering
    ''' on, an empty date in the selected row, or a date that does not fit that row's position;
    ''' False means none was found.
    ''' </summary>
    Private Function ModifDataSheet(ByVal oApplication As Microsoft.Office.Interop.Access.Application) As Boolean
        Dim oRecordset As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim dCurrentDate As DateTime = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ModifDataSheet")
        Try
            ' Or evaluates both properties and either one is enough. After this, a table-type
            ' recordset starts at its first row and Move(SelTop - 1) lands on the selected row, so
            ' SelTop 4 moves three rows to the fourth record; this relies on the datasheet keeping
            ' table order, which the sort and filter test above covers. The date column is then
            ' found by name through tInitFieldTable at the Var_OrderDate index.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.OrderByOn Or My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                Return True
            End If
            'Affectation de la date contenue dans l'enregistrement sélectionné lors de la création de l'utilisateur
            oRecordset = oApplication.CurrentDb.OpenRecordset(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)
            'Se déplace sur l'enregistrement sélectionné
            oRecordset.Move(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop - 1)
            'Verification si la valeur est vide
            If Not IsDBNull(oRecordset.Fields(Me.tInitFieldTable.Item(CInt(Me.Resources.GetStringValue("Var_OrderDate")))).Value) Then
                ' A DBNull value returns True before any comparison; otherwise the value must
                ' already be a Date for DirectCast to succeed.
                dCurrentDate = DirectCast(oRecordset.Fields(Me.tInitFieldTable.Item(CInt(Me.Resources.GetStringValue("Var_OrderDate")))).Value, Date)
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                Return True
            End If
            'Verification si numéro d'enregistrement à été modifié
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.CurrentRecord <> CInt(Me.Resources.GetStringValue("Var_Number")) Then
                'Comparaison de la valeur saisie par l'utilisateur avec celle verifié 
                If dCurrentDate.Day = CInt(Me.Resources.GetStringValue("Var_DateDay")) And dCurrentDate.Month = CInt(Me.Resources.GetStringValue("Var_DateMonth")) And dCurrentDate.Year = CInt(Me.Resources.GetStringValue("Var_DateYear")) Then
                    ' On a row other than Var_Number, a date whose day, month and year all equal
                    ' Var_DateDay, Var_DateMonth and Var_DateYear counts as a change; with a
                    ' target of day 12 month 3, record 5 holding that date while Var_Number is 2
                    ' returns True.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                    Return True
                End If
            Else
                ' On the expected row, any difference in day, month or year returns True; And
                ' evaluates all three comparisons without short-circuiting, and the time of day is
                ' ignored.
                If Not (dCurrentDate.Day = CInt(Me.Resources.GetStringValue("Var_DateDay")) And dCurrentDate.Month = CInt(Me.Resources.GetStringValue("Var_DateMonth")) And dCurrentDate.Year = CInt(Me.Resources.GetStringValue("Var_DateYear"))) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                    Return True
                End If
            End If
            ' False covers two cases, the expected row with the target date or another row with a
            ' different date; Test tells them apart by CurrentRecord.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "False")
            Return False

        Catch woEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet")
            Throw
        Catch ex As Exception
            Dim woEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la vérification de l'état actif du classeur de travail", ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5108_ModifDataSheet
            Trace.TraceError("Error : " & woEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet")
            Throw woEx
        Finally
            ' Closes the recordset on every path, including the returns inside Try, since Finally
            ' runs after Return; on the first early return it was never opened and is still
            ' Nothing.
            If oRecordset IsNot Nothing Then oRecordset.Close()
            oRecordset = Nothing
            dCurrentDate = Nothing
        End Try

    End Function
End Class
