' Grades an Access exercise on a table's date column: the column must stay visible and the
' datasheet must be sorted on it in descending order. The phases share state through the fields.
' PreInit saves the user's Access parameters. Init copies the exercise database into the personal
' folder and opens that copy. InitComplete opens the table and records its field names and record
' count. PreTest checks the database, table and view, compares them with that snapshot and refuses
' to grade while any date is Null; then Test reads the active datasheet, and TestComplete closes
' the copy and restores the saved parameters.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools


Friend Class AU1x5111
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Error numbers set on exceptions wrapped in each phase, so a caller reading ErrorNumber can
    ''' tell which phase failed; a WindowsApplicationException raised by a helper passes through
    ''' with its own number instead.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5111_PreInit_Error = 2247004
        AU1x5111_Init_Error = 2247005
        AU1x5111_InitComplete_Error = 2247006
        AU1x5111_PreTest_Error = 2247007
        AU1x5111_Test_Error = 2247008
        AU1x5111_TestComplete_Error = 2247009
        AU1x5111_DateEmpty = 2247025

    End Enum


    ''' <summary>
    ''' Set by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned before reaching that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    '========================================================
    ' Variables des champs de la table initiale
    '========================================================
    Private tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Record count of the table when InitComplete ran, used by PreTest's CountRecord check; it
    ''' stays 0 if InitComplete never reached its assignment.
    ''' </summary>
    Private iCountRecord As Integer = 0

#End Region

#Region "Methods"


#Region "MEV35012"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the base class's pioPaths field as Component.Paths; the CType cast raises an error
    ''' at run time if that field holds an incompatible type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Validates the Access application first and returns its status unchanged if it is not Ok,
    ''' before anything else runs; otherwise it runs the shared preparation, saves the user's
    ''' parameters for the source path and returns the base status.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' A WindowsApplicationException is rethrown as is; any other exception is logged and
        ' wrapped with AU1x5111_PreInit_Error. Every exit closes the trace opened above.
        Try

            Dim ReadyStatus As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyStatus
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '========================================================
            ' Sauvegardes des paramètres de sécurité de MS Access
            '========================================================
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            ' FinalTasks receives the parameters saved just before it, so the save must stay ahead
            ' of this call.
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)


        Catch appExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5111_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded, so the final status comes from the base
        ' implementation.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the source database into the personal folder and opens the copy, so the learner's
    ''' edits go to that copy. Errors follow the same pattern as PreInit, with AU1x5111_Init_Error;
    ''' the empty Finally does nothing.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' One copy job: the file named by File_SourceName_1 in the source folder goes into the
            ' personal folder under the name File_DestinationName_1.
            Dim SourceFolderInfos As New Base.Component.FolderInfos
            SourceFolderInfos.SourceFolder = Paths.SourceFilePath
            SourceFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The destination name is read again to open the copy, and PreTest and TestComplete
            ' rebuild the same path from FullPersonalPath, so these resources must stay consistent
            ' across all phases.
            Dim oFileInfos As New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            SourceFolderInfos.FileInfosList.Add(oFileInfos)

            '========================================================
            ' Copie des fichiers
            '========================================================
            Base.Component.FileSystem.FileCopy(SourceFolderInfos)


            '===============================================================================
            ' Application ouverte : False = Non exclusif , "" = Pas de mot de passe
            '===============================================================================
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(SourceFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Resources)
        Catch appExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5111_Init_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Enregistre en mémoire le nombre d'enregistrements de la table principale ainsi que la liste des champs de la table principale
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Declared outside the Try so that Finally can drop the reference on every path.
        Dim oApp As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try

#Region "Enregistrement du nombre d'enregistrements dans la table principale"
            '==================================================================
            ' Ouverture de la base de données
            '==================================================================
            Dim iIndice As Integer

            '==================================================================
            ' Sélection de la table
            '==================================================================
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetStringValue("Var_Table"), True)

            '==================================================================
            ' Ouverture de la table
            '==================================================================
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' The snapshot is taken after the table has been opened in datasheet view in edit
            ' mode; that open table is what PreTest checks as opened and active and what Test
            ' reads through Screen.ActiveDatasheet.
            oApp = My.Component.ApplicationManager.Application.CurrentDb()

            ' Names are appended in TableDefs order, so a name's position in the list matches its
            ' field index; for example, fields Id, Name and Date give entries 0, 1 and 2. The list
            ' is never cleared, so it holds one entry per field only if InitComplete runs once on
            ' this instance.
            For iIndice = 0 To oApp.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                '==================================================================
                ' Ajoute le nom du champ à la fin de la liste
                '==================================================================
                tInitFieldTable.Add(oApp.TableDefs(Resources.GetStringValue("Var_Table")).Fields(iIndice).Name)
            Next

            ' The TableDefs RecordCount becomes the baseline that PreTest passes to CountRecord.
            iCountRecord = oApp.TableDefs(Resources.GetStringValue("Var_Table")).RecordCount

#End Region

        Catch appExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5111_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        Finally
            'Close the object from memory
            oApp = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok status is returned unchanged. Later
    ''' checks may therefore assume the earlier ones passed: database open, table present, open,
    ''' active and in datasheet view. The empty-date scan runs last, after the field list and record
    ''' count have been compared with the values taken in InitComplete.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")


        Try

            ' The shared checks run before Access is brought to the front; a non-Ok result stops
            ' PreTest here.
            Dim ReadyStatus As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            My.Component.ApplicationManager.Activate()

            '================================================================
            ' Recherche du fichier traité
            '================================================================
            ReadyStatus = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ReadyStatus = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ReadyStatus = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ReadyStatus = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ReadyStatus = My.Component.PreTest.IsInEditMode(Resources, False)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ReadyStatus = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ReadyStatus = My.Component.PreTest.isTableViewOk(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, Resources)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ' The field list and record count captured by InitComplete are the reference values
            ' for this check and the next one, so InitComplete must have run first.
            ReadyStatus = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ReadyStatus = My.Component.PreTest.CountRecord(Resources, Resources.GetStringValue("Var_Table"), iCountRecord)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

            ' Receives the running Access application, whose CurrentDb DateEmpty reads afresh; it
            ' does not use the reference that InitComplete released.
            ReadyStatus = DateEmpty(Resources, My.Component.ApplicationManager.Application)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyStatus
            End If

        Catch appExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5111_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Only when every check returned Ok does the base PreTest decide the final status. Errors
        ' are handled as in the other phases, with AU1x5111_PreTest_Error.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Grades the active datasheet. A hidden date column gives Html_Response_A, a missing
    ''' descending date sort gives B, and a sort with anything besides it gives C. Otherwise the
    ''' score is 100. Every graded outcome returns Ok, and the score is set explicitly only on
    ''' success.
    ''' </summary>
    Public Overrides Function [Test](ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim sFormat As String = ""
        ' The result is replaced on entry. For the A, B and C outcomes, Score keeps whatever value
        ' a new Result holds.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Expected sort clause; for example, Var_Table "Orders" and Var_FieldDate "Date" give
            ' "[Orders].[Date] DESC".
            sFormat = "[" & Resources.GetStringValue("Var_Table") & "].[" & Resources.GetStringValue("Var_FieldDate") & "] DESC"

            ' The date column is found by name among the active datasheet's controls and cast to
            ' TextBox; a missing control or one of another type raises an error that ends as
            ' AU1x5111_Test_Error. This check runs first, so a hidden column yields A even when
            ' the sort is correct.
            If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(Resources.GetStringValue("Var_FieldDate")), Microsoft.Office.Interop.Access.TextBox).ColumnHidden Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' IndexOf returns -1 when the expected clause appears nowhere in OrderBy. For example,
            ' "[Orders].[Name]" or an empty OrderBy gives B.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.OrderBy.IndexOf(sFormat) = -1 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the clause is present, so inequality means there is extra text.
            ' For example, "[Orders].[Date] DESC, [Orders].[Name]" gives C, while exactly
            ' "[Orders].[Date] DESC" falls through to the full score.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.OrderBy <> sFormat Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5111_Test_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' All four outcomes return Ok; the grade is carried only by result.Message and
        ' result.Score.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region


    ''' <summary>
    ''' Walks the table and stops at the first record whose date column is Null. In that case it
    ''' returns ShowDialogAndStartAgain with a warning box, so the learner must fill the dates
    ''' before grading. Otherwise it returns Ok. It depends on InitComplete having filled
    ''' tInitFieldTable.
    ''' </summary>
    Private Function DateEmpty(ByVal oResources As Base.V1.ResourceManager, ByVal oApplication As Microsoft.Office.Interop.Access.Application) As Base.AssignedUnit.ReadyState

        '==================================================================
        ' Déclaration des variables
        '==================================================================
        Dim result As New Base.V1.Forms.MessageBoxContent()
        ' Declared outside the Try so that Finally can close whatever recordset was opened.
        Dim rDatabase As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim boEmpty As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "DateEmpty")


        Try

            '==================================================================
            ' Ouverture de la table
            '==================================================================
            rDatabase = oApplication.CurrentDb.OpenRecordset(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

            '==================================================================
            ' Positionnement sur le premier enregistrement
            '==================================================================
            rDatabase.MoveFirst()

            ' The loop runs RecordCount times from the first record and moves after each check, so
            ' it visits each record once unless it exits early. On an empty table, DAO's MoveFirst
            ' above raises a no-current-record error, which is wrapped as AU1x5111_DateEmpty.
            Dim iI As Integer = Nothing
            For iI = 0 To rDatabase.RecordCount - 1
                '==================================================================
                ' Si le champ date est vide alors on sort
                '==================================================================
                If IsDBNull(rDatabase.Fields(tInitFieldTable(CInt((Resources.GetStringValue("Var_OrderDate"))))).Value) Then
                    boEmpty = True
                    Exit For
                End If
                rDatabase.MoveNext()
            Next

            ' Only whether a Null was found matters. The message box content is returned inside
            ' the ReadyState for the caller to show; nothing is displayed here.
            If boEmpty Then
                With result
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "DateEmpty", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, result)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "DateEmpty", "Ok")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch appExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "DateEmpty")
            Throw
        Catch ex As Exception
            ' The wrapped error gets AU1x5111_DateEmpty, but its message text is generic and does
            ' not name this class.
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de l'état actif du classeur de travail"), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5111_DateEmpty
            Trace.TraceError("Error : " & ex2.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "DateEmpty")
            Throw ex2

        Finally
            ' Finally runs after both Return statements above, so the recordset is closed on every
            ' path, including errors.
            If rDatabase IsNot Nothing Then rDatabase.Close()
            rDatabase = Nothing
        End Try

    End Function

#Region "TestComplete"

    ''' <summary>
    ''' After the shared checks pass, it closes the working copy, restores the parameters saved by
    ''' PreInit and runs the final cleanup, in that order. Other errors are wrapped with
    ''' AU1x5111_TestComplete_Error.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' A non-Ok status here skips closing, restoring and cleanup altogether.
            Dim ReadyStatus As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not ReadyStatus.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyStatus
            End If

            ' The copy is closed first so that it is no longer in use when finalTasks removes the
            ' working folder that holds it.
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Uses the parameters captured by PreInit on this same instance.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            '========================================================
            '  Suppression du dossier de travail
            '========================================================
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch appExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5111_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only after all three steps succeed; the base implementation supplies the final
        ' status.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
