' Drives one Access exercise through the phases of its base model. PreInit checks the application
' and saves the user settings. Init copies the exercise database into the personal folder and
' opens it. InitComplete opens the target table and records its field names and row count, which
' PreTest then checks along with other ordered gates. Test grades the active datasheet filter, and
' TestComplete closes the file and restores the saved settings. Each phase traces entry and exit,
' rethrows WindowsApplicationException as is, and wraps any other error with that phase's number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Phases share three pieces of state: the user parameters from PreInit, which TestComplete
''' restores, and the field list and record count from InitComplete, which PreTest compares against.
''' </summary>
Friend Class AU1x5112
    Inherits AssignedUnitModel

#Region " Constantes "

    ''' <summary>
    ''' Liste des n° d'exceptions pour l'Unité affectée. 
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One error number per lifecycle phase. Each catch block assigns it to ErrorNumber when it
        ''' wraps an unexpected exception, so a logged error shows which phase failed.
        ''' </summary>
        AU1x5112_PreInit_Error = 2247011
        AU1x5112_Init_Error = 2247012
        AU1x5112_InitComplete_Error = 2247013
        AU1x5112_PreTest_Error = 2247014
        AU1x5112_Test_Error = 2247015
        AU1x5112_TestComplete_Error = 2247016
        ''' <summary>
        ''' Used by the FindTown helper rather than by a lifecycle override.
        ''' </summary>
        AU1x5112_FindTown = 2247017
    End Enum

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' gere la valeur de pioUserParameters
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' gère la valeur de pioPaths
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base member, so only code that goes through this class's type reaches
            ' this accessor and its pioPaths backing value.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled in InitComplete with the target table's field names, in TableDefs order. PreTest
    ''' passes it to FieldTableOK to compare against the table's current fields.
    ''' </summary>
    Dim tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Row count of the target table taken in InitComplete. PreTest hands it to CountRecord as the
    ''' expected count.
    ''' </summary>
    Dim iCountRecord As Integer = 0
#End Region

#Region " Methodes "

#Region " PreInit() "
    ''' <summary>
    ''' Effectue les taches de pré initilisation.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' <para>Quand : Avant l'appel à la classe d'implémentation.</para>
    ''' <para>Effectuer les taches nécessaires à la préinitialisation (avant copie des fichiers)</para>
    ''' <para>Valide les précysites à l'initialisation du poste</para>
    ''' </remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Each exit path below closes this trace with a matching FinTrace before it returns or
        ' throws.
        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim oReadyState As ReadyState
            oReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources)

            ' Any state other than 1 is passed straight back to the caller. None of the later
            ' preparation runs, and pioUserParameters stays unset.
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            Call My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)

            ' The saved parameters are kept in a field because TestComplete restores them.
            ' TestComplete therefore depends on this call having succeeded.
            pioUserParameters = My.Component.PreInit.SaveParamUser(MyBase.Resources, Paths.SourceFilePath)

            Call My.Component.PreInit.FinalTasks(pioUserParameters, MyBase.Resources)

        Catch oWEx As WindowsApplicationException
            ' Exceptions already of the application type are rethrown unchanged, so an error
            ' number set deeper down is kept.
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and logged before it is
            ' thrown. The original exception stays as the inner exception.
            Dim oWEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWEx.ErrorNumber = enuExceptionNumber.AU1x5112_PreInit_Error
            Trace.TraceError("Error : " & oWEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw (oWEx)

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' On success the base model's own PreInit result is returned, not the state from the
        ' checks above.
        Return MyBase.PreInit

    End Function

#End Region

#Region " Init() "
    ''' <summary>
    ''' Effectue les taches d'initialisation de l'exerice.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' <para>Quand : Appeler à la classe d'implémentation.</para>
    ''' <para>Copie les fichiers nécessaire à l'exercice</para>
    ''' <para>Création des raccourcis nécessaire à l'exercice</para>
    ''' </remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos

        Try
            ' 1 - Copier le fichier de travail dans le répertoire personnel.
            ' Raccourcis : non
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The working file goes from the exercise source folder to the user's personal folder.
            ' The same personal path is rebuilt later in PreTest and TestComplete to find the
            ' file.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(MyBase.Resources)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Call Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The copy must finish before this call, because Access opens the destination copy.
            ' GetFullPath normalises the combined folder and file name into an absolute path.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))

            Call My.Component.Init.FinalTasks(MyBase.Resources)

        Catch oWEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim oWEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWEx.ErrorNumber = enuExceptionNumber.AU1x5112_Init_Error
            Trace.TraceError("Error : " & oWEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw (oWEx)

        Finally
            ' Clearing both references runs whether the copy succeeds or throws.
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function

#End Region

#Region " InitComplete() "
    ''' <summary>
    ''' Effectue les taches de fin d'initialisation de l'exerice
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' <para>Quand : Après l'appel à la classe d'implémentation.</para>
    ''' <para>Emplacement de sauvegardes de fin d'initialisation du V2010.Access</para>
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Dim oDb As Microsoft.Office.Interop.Access.Dao.Database

        Try
            ' The table is selected in the database window and then opened as a datasheet in edit
            ' mode. PreTest later checks that the table is open, active and in datasheet view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, Resources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("Var_Table"), AcView.acViewNormal, AcOpenDataMode.acEdit)
            oDb = My.Component.ApplicationManager.Application.CurrentDb
            ' Walks every field of the table definition, so the saved list has one entry per field
            ' at the moment the exercise starts.
            For iCont As Integer = 0 To oDb.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(oDb.TableDefs(Resources.GetStringValue("Var_Table")).Fields(iCont).Name)
            Next
            ' The TableDef's RecordCount is stored as the baseline. If the user adds or deletes
            ' rows, PreTest's CountRecord check sees the difference.
            iCountRecord = oDb.TableDefs(Resources.GetStringValue("Var_Table")).RecordCount

        Catch oWEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim oWEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWEx.ErrorNumber = enuExceptionNumber.AU1x5112_InitComplete_Error
            Trace.TraceError("Error : " & oWEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw (oWEx)

        Finally
            ' Only the local DAO reference is released. The table stays open in Access for the
            ' user.
            oDb = Nothing

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region " PreTest() "
    ''' <summary>
    ''' Effectue les taches de pré test de l'exerice.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' <para>Quand : Avant l'appel à la classe d'implémentation.</para>
    ''' <para>Effectuer les taches de pré-test de l'exercice</para>
    ''' </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The gates run in a fixed order, and the first state other than 1 is returned as is.
            ' Later checks can assume the earlier ones passed, for example that the table is open
            ' before its view mode or fields are checked.
            oReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Access is brought to the foreground before the database and objects are inspected.
            My.Component.ApplicationManager.Activate()
            ' Checks that the open database is the copy Init placed in the personal folder, using
            ' the same path built there.
            oReadyState = My.Component.PreTest.IsDatabaseOpened(MyBase.Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Requires datasheet view. Test reads Screen.ActiveDatasheet, so it needs a datasheet
            ' to be the active object.
            oReadyState = My.Component.PreTest.isTableViewOk(Resources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet, Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Compares the live fields with the names captured in InitComplete.
            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Compares the live row count with the count captured in InitComplete.
            oReadyState = My.Component.PreTest.CountRecord(Resources, Resources.GetStringValue("Var_Table"), iCountRecord)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' The last gate counts rows holding the expected town. A count other than
            ' Var_CountVille stops the test with a warning dialog.
            oReadyState = FindTown(Resources, My.Component.ApplicationManager.Application)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oWEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim oWEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWEx.ErrorNumber = enuExceptionNumber.AU1x5112_PreTest_Error
            Trace.TraceError("Error : " & oWEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw (oWEx)

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#Region " Test() "

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim szTmp As String = ""
        Dim sPlainValue As String = ""
        ' A new Result is assigned first, so the caller gets an object on every return path. Score
        ' is set only on full success.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' Prefix the filter must contain, with no closing bracket yet. For table T and field F
            ' it is "(T.F".
            szTmp = "(" & Resources.GetStringValue("Var_Table") & "." & Resources.GetStringValue("Var_FieldVille")


            ' Access writes filter names in square brackets. Stripping the brackets turns
            ' "([T].[F]=\"V\")" into "(T.F=\"V\")", which can then be compared with plain strings.
            sPlainValue = My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "")

            ' Response A covers two cases: no filter is applied, or the filter text never mentions
            ' the expected table and field.
            If Not My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn OrElse sPlainValue.IndexOf(szTmp) = -1 Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Response B means the field is filtered but not to the expected double-quoted town. A
            ' filter such as (T.F="W") lands here.
            If sPlainValue.IndexOf(szTmp & "=" & """" & Resources.GetStringValue("Var_Ville") & """") = -1 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Response C means the expected condition is present but the string is not exactly
            ' that one condition. Extra criteria joined with AND or OR fail here.
            If sPlainValue.ToString <> szTmp & "=" & """" & Resources.GetStringValue("Var_Ville") & """" & ")" Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Only the exact string "(T.F=\"V\")" reaches this point. Every earlier outcome still
            ' returns Ok, so a wrong answer is reported through the message and not as an error
            ' state.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oWEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim oWEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWEx.ErrorNumber = enuExceptionNumber.AU1x5112_Test_Error
            Trace.TraceError("Error : " & oWEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw (oWEx)

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


#End Region

#Region " TestComplete() "
    ''' <summary>
    ''' Effectue les taches de fin de test de l'exerice
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' <para>Quand : Après l'appel à la classe d'implémentation.</para>
    ''' <para>Fermer Access</para>
    ''' <para>Sauvegarder le fichier de travail dans le répertoire personnel.</para>
    ''' <para>Suppression du répertoire temporaire</para>
    ''' </remarks>
    Public Overrides Function TestComplete() As ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' If the common tasks return a state other than 1, TestComplete ends early and the
            ' file is neither closed nor cleaned up.
            oReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If Not oReadyState.ReadyState = 1 Then
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' The path matches the one Init opened and PreTest verified.
            Call My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, IO.Path.Combine(Paths.FullPersonalPath(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1")))

            ' Restores the settings that PreInit saved in pioUserParameters.
            Call My.Component.TestComplete.RestoreParamUser(MyBase.Resources, pioUserParameters)

            ' Runs last, after the working file is closed and the user settings are restored.
            Call My.Component.TestComplete.finalTasks(Paths, MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))

        Catch oWEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim oWEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWEx.ErrorNumber = enuExceptionNumber.AU1x5112_TestComplete_Error
            Trace.TraceError("Error : " & oWEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw (oWEx)
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

    ''' <summary>
    ''' Counts the rows of the target table whose town field equals Var_Ville. The table name and
    ''' values come from the class's Resources, while the dialog text comes from oResources.
    ''' </summary>
    Private Function FindTown(ByVal oResources As Client.Plugin.Base.V1.ResourceManager, ByVal oApplication As Microsoft.Office.Interop.Access.Application) As ReadyState
        Dim oMessageBoxContent As New MessageBoxContent
        Dim oRecordSet As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim szTmp As String = ""
        Dim iCpt As Integer = 0
        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "FindTown")

        Try
            ' A snapshot recordset is a read-only copy, so counting cannot change the table the
            ' user is editing.
            oRecordSet = oApplication.CurrentDb.OpenRecordset(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            ' Builds DAO criteria with a single-quoted value. For field F and value V it is
            ' "[F]='V'".
            szTmp = "[" & Resources.GetStringValue("Var_FieldVille") & "]='" & Resources.GetStringValue("Var_Ville") & "'"
            oRecordSet.FindFirst(szTmp)

            ' FindFirst puts the cursor on the first match, and each FindNext moves on until
            ' NoMatch turns true. Three matching rows leave iCpt at 3, and no match leaves it at
            ' 0.
            While Not oRecordSet.NoMatch
                iCpt += 1
                oRecordSet.FindNext(szTmp)
            End While

            ' The resource string is converted to a number for this comparison. With
            ' Var_CountVille "3" and three matches the check passes. A value that cannot be
            ' converted throws, and the exception is wrapped under the FindTown error number.
            If iCpt <> Resources.GetStringValue("Var_CountVille") Then
                With oMessageBoxContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "FindTown", "ShowDialogAndStartAgain")
                ' On a count mismatch, the warning content goes back with
                ' ShowDialogAndWaitForManualAction rather than an error, so PreTest returns it to
                ' the caller.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
            Else
                Call TraceHelp.FinTrace(Me.GetType.ToString(), "FindTown", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

        Catch oWEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "FindTown")
            Throw
        Catch ex As Exception
            Dim oWEx As WindowsApplicationException
            oWEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'état actif du classeur de travail", ex)
            oWEx.ErrorNumber = enuExceptionNumber.AU1x5112_FindTown
            Trace.TraceError("Error : " & oWEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString(), "FindTown")
            Throw (oWEx)

        Finally
            ' The recordset is closed on every path, including the early returns above. The check
            ' avoids calling Close when OpenRecordset itself failed.
            If oRecordSet IsNot Nothing Then oRecordSet.Close()
            oRecordSet = Nothing

        End Try

    End Function

#End Region

End Class
