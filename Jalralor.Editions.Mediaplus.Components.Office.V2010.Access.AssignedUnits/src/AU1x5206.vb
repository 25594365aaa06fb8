' Runs one Access exercise through the life-cycle overrides of AssignedUnitModel. PreInit saves
' the user's parameters, Init copies the source database into the personal folder and opens the
' copy, and InitComplete records the exercise table's field names and opens that table in design
' view. PreTest gates grading with ordered readiness checks that reuse the recorded field list.
' Test inspects the lookup properties of one field in the copied table and writes the verdict into
' the result, and TestComplete closes the copy and restores the parameters saved in PreInit. Each
' of the six phase overrides rethrows a WindowsApplicationException unchanged and wraps any other
' exception with its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop.Access

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools


''' <summary>
''' State is shared across calls: tInitFieldTable is filled in InitComplete and read in PreTest, and
''' pioUserParameters is set in PreInit and consumed in TestComplete, so the phases must run in that
''' order on the same instance.
''' </summary>
Friend Class AU1x5206
    Inherits AssignedUnitModel


#Region "Enums"

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase. Only the first member has an
    ''' explicit value and each later member is one more, so Init_Error is &amp;H2249BA and
    ''' TestComplete_Error is &amp;H2249BE.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5206_PreInit_Error = &H2249B9
        AU1x5206_Init_Error
        AU1x5206_InitComplete_Error
        AU1x5206_PreTest_Error
        AU1x5206_Test_Error
        AU1x5206_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Field names of the exercise table as they stood right after the copy was opened;
    ''' InitComplete appends them and PreTest passes them to FieldTableOK as the baseline.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' Parameters returned by SaveParamUser in PreInit and handed back to RestoreParamUser in
    ''' TestComplete; it stays unset when PreInit returns early.
    ''' </summary>
    Private pioUserParameters As UserParameters
    Private piocommon As New Tools.Common

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths field: the getter casts it to Component.Paths and the
    ''' setter writes the same field, so both names share one value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set

    End Property


#End Region

#Region "Cycle Of Life"

    ''' <summary>
    ''' The application is validated first, and its state is returned unchanged when it is not Ok,
    ''' which skips the common tasks and the saving of user parameters.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim Rstate As ReadyState

        Try
            Rstate = My.Component.PreInit.IsValidApplication(Resources)
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Rstate
            End If

            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' User parameters are saved before FinalTasks runs and kept for TestComplete to
            ' restore.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            Call My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch exApp As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with Throw so its own error number and
            ' stack trace are kept; only other exceptions are wrapped below.
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the class name in the message, given
            ' PreInit_Error, traced and thrown; FinTrace runs on every exit path before the method
            ' leaves.
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU1x5206_PreInit_Error)
            Trace.TraceError("Error : " & exApp.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exApp

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit state is returned only when every step above succeeded.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' The trainee works on a copy: the file is copied from Paths.SourceFilePath to the personal
    ''' folder under the destination name from resources, and that copy is opened in Access.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim sourceFileName As FileInfos
        Dim FolderInfos As FolderInfos

        Try

            'Copy Of the working file
            FolderInfos = New FolderInfos
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            sourceFileName = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                            Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(sourceFileName)
            ' The copy must exist before it is opened on the next line, which rebuilds the full
            ' path from the same destination folder and name and opens it non-exclusively with an
            ' empty password. PreTest and TestComplete rebuild this path the same way.
            FileSystem.FileCopy(FolderInfos)

            'Open File for Trainee
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")
            Call My.Component.Init.FinalTasks(Resources)

        Catch exApp As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU1x5206_Init_Error)
            Trace.TraceError("Error : " & exApp.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exApp

        Finally
            sourceFileName = Nothing
            FolderInfos = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' The table is selected in the navigation pane, its field names are recorded by index into
    ''' tInitFieldTable, and then it is opened in design view. The names are captured before the
    ''' trainee can edit the design, so PreTest compares against the table as it was copied.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Open Table or query

            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, Resources.GetStringValue("var_tableArticles_Name"), True)

            ' Indexes run from 0 to Fields.Count - 1; with no fields the body never runs and the
            ' list stays empty. The TableDefs lookup is repeated on each pass.
            For i As Integer = 0 To (My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields.Count - 1) Step 1
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields(i).Name)
            Next

            'Open query Or Table
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("var_tableArticles_Name"), AcView.acViewDesign)

        Catch exApp As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU1x5206_InitComplete_Error)
            Trace.TraceError("Error : " & exApp.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exApp

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


    Public Overrides Function PreTest() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim Rstate As ReadyState

        Try
            ' The checks run in a fixed order and the first state that is not Ok is
            ' returned. This order decides which condition the trainee is told about.
            Rstate = My.Component.PreTest.CommonTasks(Resources)
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Rstate
            End If

            ' Access is brought to the foreground after the common checks and before the database
            ' and object checks.
            My.Component.ApplicationManager.Activate()

            ' The expected path matches the one used to open the copy in Init.
            Rstate = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Rstate
            End If

            Rstate = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Resources)
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Rstate
            End If

            Rstate = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Resources)
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Rstate
            End If

            Rstate = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Resources)
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Rstate
            End If

            Rstate = My.Component.PreTest.IsInEditMode(Resources)
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Rstate
            End If


            Rstate = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Resources)
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Rstate
            End If

            ' FieldTableOK receives the baseline names recorded in InitComplete and the name of
            ' the field the exercise changes.
            Rstate = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableArticles_Name"), tInitFieldTable, Resources, Resources.GetStringValue("var_FieldCodeCat_Name"))
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Rstate
            End If

        Catch exApp As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & GetType(AU1x5206).ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU1x5206_PreTest_Error)
            Trace.TraceError("Error : " & exApp.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exApp

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest runs only when all eight checks returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' result is replaced with a fresh Result before anything else, so the caller never sees an
    ''' earlier score or message, even when an exception is thrown.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        Dim userculture As MyCultureInfo = Nothing
        Dim CurrentDatabase As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim fldColl As Microsoft.Office.Interop.Access.Dao.Field
        Dim TableDefs As Microsoft.Office.Interop.Access.Dao.TableDef
        Dim commonTools As New Tools.Common
        result = New AssignedUnit.Result()

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'recuperation du field sur la table 
            CurrentDatabase = My.Component.ApplicationManager.Application.CurrentDb
            ' A missing table or field raises an error here, which the catch wraps with the Test
            ' error number.
            TableDefs = CurrentDatabase.TableDefs(Resources.GetStringValue("var_tableArticles_Name"))
            fldColl = TableDefs.Fields(Resources.GetStringValue("var_FieldCodeCat_Name"))

            ' Properties are scanned by index and compared in lower case because DAO raises an
            ' error when a missing property is read by name. Afterwards a True flag or a non-empty
            ' string means the property exists, and an empty string means it was absent.
            Dim bNeedRowSourceTypeProperty As Boolean = False
            Dim bNeedRowSourceProperty As Boolean = False
            Dim sColumnHeadsPropertyValue As String = ""
            Dim sColumnCountPropertyValue As String = ""
            For i As Integer = 0 To fldColl.Properties.Count - 1 Step 1
                If fldColl.Properties.Item(i).Name.ToLower() = "rowsourcetype" Then
                    bNeedRowSourceTypeProperty = True
                End If

                If fldColl.Properties.Item(i).Name.ToLower() = "rowsource" Then
                    bNeedRowSourceProperty = True
                End If

                If fldColl.Properties.Item(i).Name.ToLower() = "columnheads" Then
                    sColumnHeadsPropertyValue = fldColl.Properties.Item(i).Value.ToString
                End If

                If fldColl.Properties.Item(i).Name.ToLower() = "columncount" Then
                    sColumnCountPropertyValue = fldColl.Properties.Item(i).Value.ToString
                End If
            Next

            ' Each failed check still returns Ok and leaves Score unset. The outcome
            ' lives only in result.Message: A means no value list, B means a missing or wrong
            ' row source, and C means a wrong column count or visible column heads. The first
            ' failing check sets the message.
            If bNeedRowSourceTypeProperty = False Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when rowsourcetype exists; its value must equal "value list" ignoring
            ' case, otherwise message A is set.
            If fldColl.Properties.Item("rowsourcetype").Value.ToString.ToLower <> "value list" Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If bNeedRowSourceProperty = False Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The five expected entries, lowercased. Only the count and membership of the row
            ' source entries are checked, not their order.
            Dim ListeValueTrainee As New List(Of String)

            ListeValueTrainee.Add(Resources.GetStringValue("var_listValue1").ToLower)
            ListeValueTrainee.Add(Resources.GetStringValue("var_listValue2").ToLower)
            ListeValueTrainee.Add(Resources.GetStringValue("var_listValue3").ToLower)
            ListeValueTrainee.Add(Resources.GetStringValue("var_listValue4").ToLower)
            ListeValueTrainee.Add(Resources.GetStringValue("var_listValue5").ToLower)



            If commonTools.getUserLocaleLCID() <> CInt(Resources.GetBaseStringValue("Var_Language_Code")) Then
                userculture = New MyCultureInfo(commonTools.getUserLocaleLCID)
            Else
                userculture = New MyCultureInfo(CInt(Resources.GetBaseStringValue("Var_Language_Code")))
            End If

            Dim ListeValueParam As New List(Of String)

            Dim sListSeparator As String
            ' The first semicolon or comma found outside quotes in the row source is taken as
            ' the list separator, whatever the length or quoting of the entries.
            sListSeparator = FindListSeparator(fldColl.Properties.Item("rowsource").Value.ToString)
            ' The split uses the detected separator and keeps any quotes, so "A";"B";"C";"D";"E"
            ' gives five quoted entries; any other count gives message B.
            ListeValueParam.AddRange(fldColl.Properties.Item("rowsource").Value.ToString.Split(CChar(sListSeparator)))

            If ListeValueParam.Count <> ListeValueTrainee.Count Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                Dim IncludAllPropertyExist As Boolean = True
                For Each item As String In ListeValueParam
                    ' Each entry is lowercased and compared twice, once with all double quotes
                    ' removed and once with all single quotes removed, so "A" and 'a' both match
                    ' a. The first entry matching neither ends the loop.
                    If Not ListeValueTrainee.Contains(item.ToLower.Replace(Chr(34), "")) And Not ListeValueTrainee.Contains(item.ToLower.Replace(Chr(39), "")) Then
                        IncludAllPropertyExist = False
                        Exit For
                    End If
                Next

                If Not IncludAllPropertyExist Then
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' An absent ColumnCount passes; a present one must be exactly "1", so "2" gives
            ' message C.
            If sColumnCountPropertyValue.ToLower <> "" Then
                If sColumnCountPropertyValue <> "1" Then
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' ColumnHeads fails only when its value reads "true" in lower case, since a Boolean
            ' True converts to "True"; an absent or False value passes.
            If sColumnHeadsPropertyValue <> "" Then
                If sColumnHeadsPropertyValue.ToLower = "true" Then
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If


            ' Score 100 and the well-done message are set only after every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exApp As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU1x5206_Test_Error)
            Trace.TraceError("Error : " & exApp.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exApp

        Finally
            ' These locals are cleared on every exit path, including the early returns with
            ' messages A, B and C.
            CurrentDatabase = Nothing
            userculture = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' The quote character currently open is tracked while walking the row source, and inside
    ''' quotes every character except the matching closing quote is ignored. For 'a,b';c the comma
    ''' inside the quotes is skipped and ';' is returned. When no separator appears outside quotes,
    ''' including after an unclosed quote, ';' is the default, so a single entry such as A splits
    ''' into one item.
    ''' </summary>
    Private Function FindListSeparator(ByVal rowSource As String) As Char
        ' ChrW(0) means that no quote is open.
        Dim quote As Char = ChrW(0)
        For Each c As Char In rowSource
            If quote <> ChrW(0) Then
                If c = quote Then quote = ChrW(0)
            ElseIf c = Chr(34) OrElse c = Chr(39) Then
                quote = c
            ElseIf c = ";"c OrElse c = ","c Then
                Return c
            End If
        Next
        Return ";"c
    End Function

    ''' <summary>
    ''' When CommonTasks is not Ok its state is returned unchanged and the cleanup is skipped.
    ''' Otherwise the copy opened in Init is closed, the parameters saved in PreInit are restored,
    ''' and finalTasks receives the paths and the destination name.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim Rstate As ReadyState

        Try
            Rstate = My.Component.TestComplete.CommonTasks(Resources)
            If Rstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Rstate
            End If

            'Close File Workiing
            Call My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            Call My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            Call My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch exApp As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU1x5206_TestComplete_Error)
            Trace.TraceError("Error : " & exApp.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exApp
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function


#End Region

End Class
