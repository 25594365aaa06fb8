' Scores one Access exercise on an articles table through a fixed lifecycle. PreInit validates the
' application and saves the user's settings. Init copies the exercise database into the personal
' folder and opens that copy, and InitComplete records the table's field names and opens the table
' in design view. PreTest checks the working state, Test inspects the table's primary key, and
' TestComplete closes the copy and restores the settings. pioUserParameters links PreInit to
' TestComplete and tInitFieldTable links InitComplete to PreTest, so those calls must come in that
' order; unexpected exceptions in each phase are wrapped with that phase's own error number.
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
''' <summary>
''' Each lifecycle override returns the matching base-class method's state once its own steps
''' succeed; an early non-Ok check returns that state instead and skips the base call.
''' </summary>
Friend Class AU1x5207
    Inherits AssignedUnitModel

#Region "Fields"

    ''' <summary>
    ''' Field names of the articles table as they stood when InitComplete ran; PreTest passes this
    ''' list to FieldTableOK for the code cat and code art checks, and names are only appended to it
    ''' here, never removed.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Settings captured by SaveParamUser in PreInit and handed back to RestoreParamUser in
    ''' TestComplete; it stays Nothing if PreInit returned early or threw before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Interfaces Properties"

    '''<summary>
    ''' Override la propriete Guid
    '''</summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get


        End Get

    End Property

#End Region

#Region "Protected Properties"

    '''<summary>
    ''' Proprietes du Path Office
    '''</summary>
    Protected Shadows Property Paths() As Paths
        Get
            ' Hides the inherited Paths member and reads and writes pioPaths, which supplies
            ' SourceFilePath and FullPersonalPath to every phase below.
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methods"

    '''<summary>
    ''' Override la methode PreInit
    '''</summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Every exit path in this method, including the early return and both catch branches,
        ' calls FinTrace to close the trace opened here.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim readyState As Base.AssignedUnit.ReadyState
            ' A non-Ok state from IsValidApplication is returned as is, before CommonTasks runs
            ' and before any user settings are saved.
            readyState = My.Component.PreInit.IsValidApplication(resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState
            End If
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources)
            ' SaveParamUser receives the source file path, and its result must be kept for
            ' TestComplete to restore.
            pioUserParameters = My.Component.PreInit.SaveParamUser(resources, Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU1x5207_PreInit_Error
            Trace.TraceError("Error : " & wap.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wap
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step above succeeded; the base class decides the final state.
        Return MyBase.PreInit()
    End Function

    '''<summary>
    ''' Override la methode Init
    '''</summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim newFile As FileInfos
        Dim foldersList As FolderInfos
        Try

            ' The file is copied from SourceFilePath into the user's personal folder, so the
            ' database opened below is the copy, not the source file.
            foldersList = New FolderInfos()
            foldersList.SourceFolder = Paths.SourceFilePath
            foldersList.DestinationFolder = Paths.FullPersonalPath(resources)

            ' Both file names come from resources; File_DestinationName_1 is also the name PreTest
            ' and TestComplete rebuild the working path from, so all three must agree.
            newFile = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            foldersList.FileInfosList.Add(newFile)

            ' FileCopy receives the folder pair with its single file entry; a failure surfaces as
            ' an exception caught below and wrapped with 2247122.
            FileSystem.FileCopy(foldersList)

            ' Opens the copy by its full path, not exclusively and with an empty password;
            ' PreTest's IsDatabaseOpened later checks against the same GetFullPath(Combine(...))
            ' value.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(foldersList.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU1x5207_Init_Error
            Trace.TraceError("Error : " & wap.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wap
        Finally
            'libération de la mémoire
            newFile = Nothing
            foldersList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    '''<summary>
    ''' Override la methode InitComplete
    '''</summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            '-----------------------
            'Ouvrir la table article :
            '-----------------------
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, resources.GetStringValue("var_tableArticles_Name"), True)
            '-----------------------
            'Récupérer les noms des champs de la table articles
            '-----------------------
            For iField As Integer = 0 To CType(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(resources.GetStringValue("var_tableArticles_Name")), Dao.TableDef).Fields.Count - 1
                ' The TableDef is fetched again through CurrentDb() for each field, and the loop
                ' runs from 0 to Fields.Count - 1, so a table with four fields appends four names
                ' in collection order.
                tInitFieldTable.Add(CType(CType(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(resources.GetStringValue("var_tableArticles_Name")), Dao.TableDef).Fields.Item(iField), Dao.Field).Name)
            Next

            ' Leaves the table open in design view for editing, the state that PreTest's
            ' isObjectOpened and IsValidMode checks look at.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(resources.GetStringValue("var_tableArticles_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, so this phase is told apart only by ErrorNumber
            ' 2247123.
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU1x5207_InitComplete_Error
            Trace.TraceError("Error : " & wap.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wap
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '''<summary>
    ''' Override la methode PreTest
    '''</summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            '----------------------
            'Common Test 
            '----------------------
            Dim readyState As Base.AssignedUnit.ReadyState
            ' Each check returns the first state that is not Ok. The order matters:
            ' the database must be the working copy before the table is looked up, and the
            ' table must exist before the open, active and mode checks mean anything.
            readyState = My.Component.PreTest.CommonTasks(resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            '----------------------
            'Vérifier si l'application utilisée est le bon fichier.
            '----------------------
            My.Component.ApplicationManager.Activate()
            ' Checks that the open database is the copy made by Init, rebuilding its path exactly
            ' as Init did.
            readyState = My.Component.PreTest.IsDatabaseOpened(resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(resources), resources.GetStringValue("File_DestinationName_1"))))
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            '----------------------
            'Vérifier si la table : var_tableArticles_Name existe.
            '----------------------
            readyState = My.Component.PreTest.isObjectExist(resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            '----------------------
            'Vérifier si la table : var_tableArticles_Name est ouverte.
            '----------------------
            readyState = My.Component.PreTest.isObjectOpened(resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            '----------------------
            'Vérifier si la table : var_tableArticles_Name est activée.
            '----------------------
            readyState = My.Component.PreTest.isObjectActivated(resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            '----------------------
            'Vérifier si l'application n'est pas en mode edition.
            '----------------------
            readyState = My.Component.PreTest.IsInEditMode(resources, False)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            '----------------------
            'Vérifier si la table var_tableArticles_Name est ouverte en mode:design .
            '----------------------
            readyState = My.Component.PreTest.IsValidMode(resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            '----------------------
            'Vérifier si le champ code cat existe.  
            '----------------------
            readyState = My.Component.PreTest.FieldTableOK(resources.GetStringValue("var_tableArticles_Name"), tInitFieldTable, resources, resources.GetStringValue("var_FieldCodeCat_Name"))
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            '----------------------
            'Vérifier si le champ code art existe.  
            '----------------------
            readyState = My.Component.PreTest.FieldTableOK(resources.GetStringValue("var_tableArticles_Name"), tInitFieldTable, resources, resources.GetStringValue("var_FieldCodeArt_Name"))
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU1x5207_PreTest_Error
            Trace.TraceError("Error : " & wap.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wap
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' All checks returned Ok; the base class supplies the final state.
        Return MyBase.PreTest
    End Function

    '''<summary>
    ''' Override la methode Test
    '''</summary>
    Public Overrides Function Test(ByRef result As Result) As Base.AssignedUnit.ReadyState
        ' result is replaced at entry, so any object the caller passed in is discarded.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Dim workingDatabase As Dao.Database = Nothing
        Try
            '---------------------------------------
            'Vérifier si Il y a 2 clefs: code cat + code article dans l'index secondaire
            '---------------------------------------                
            Dim tabArticles As TableDef = My.Component.ApplicationManager.Application.CurrentDb().TableDefs(resources.GetStringValue("var_tableArticles_Name"))
            ' Copies the DAO Indexes collection into a List so FindAll and Exists can run with the
            ' predicate functions below.
            Dim listOfIndex As New List(Of Dao.Index)
            For Each index As Dao.Index In tabArticles.Indexes
                listOfIndex.Add(index)
            Next

            ' Collects every index whose Primary flag is set. Any count other than one (no primary key at
            ' all, for instance) returns Html_Response_A without touching Score.
            Dim ListOfPrimaryIndex As List(Of Dao.Index) = listOfIndex.FindAll(AddressOf findPrimaryIndex)
            ' These failing branches still return Ok: the state reports that the check ran, while
            ' the verdict travels in result.Message.
            If ListOfPrimaryIndex.Count <> 1 Then
                result.Message = resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                '---------------------------------------
                'le traitement s'est effectué correctement
                '---------------------------------------
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With exactly one primary index, both predicates inspect that single index; its
            ' fields must include both the code cat and code art names, compared ignoring case. Or
            ' evaluates both sides, and either name missing gives Html_Response_A.
            If ListOfPrimaryIndex.Exists(AddressOf findCodeCatInIndex) = False Or ListOfPrimaryIndex.Exists(AddressOf findCodeArtInIndex) = False Then
                result.Message = resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                '---------------------------------------
                'le traitement s'est effectué correctement
                '---------------------------------------
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A primary key holding both required fields plus one more has three fields and gets
            ' Html_Response_B; exactly two fields falls through to success, the only path that
            ' sets Score, to 100.
            If CType(ListOfPrimaryIndex(0).Fields, Dao.IndexFields).Count > 2 Then
                result.Message = resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                '---------------------------------------
                'le traitement s'est effectué correctement
                '---------------------------------------
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '---------------------------------------
            'le test est passer avec succès
            '---------------------------------------
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU1x5207_Test_Error
            Trace.TraceError("Error : " & wap.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wap
        Finally
            workingDatabase = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '''<summary>
    ''' Override la methode TestComplete
    '''</summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            '-------------------------
            'Common TestComplete
            '-------------------------
            Dim readyState As Base.AssignedUnit.ReadyState
            ' A non-Ok state returns before the working file is closed and before the saved
            ' settings are restored.
            readyState = My.Component.TestComplete.CommonTasks(resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            ' Closes the copy opened by Init, located by the same personal folder and destination
            ' file name.
            My.Component.TestComplete.CloseWorkingFile(resources, Path.Combine(Paths.FullPersonalPath(resources), resources.GetStringValue("File_DestinationName_1")))
            ' Puts back the settings saved in PreInit through pioUserParameters.
            My.Component.TestComplete.RestoreParamUser(resources, pioUserParameters)
            ' Runs only after the common tasks have returned Ok.
            My.Component.TestComplete.finalTasks(Paths, resources, resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wap As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wap.ErrorNumber = enuExceptionNumber.AU1x5207_TestComplete_Error
            Trace.TraceError("Error : " & wap.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wap
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' All steps succeeded; the base class supplies the final state.
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Predicate for FindAll in Test: keeps only indexes whose Primary flag is set.
    ''' </summary>
    Private Function findPrimaryIndex(ByVal index As Dao.Index) As Boolean
        Return index.Primary
    End Function

    ''' <summary>
    ''' Predicate for Exists in Test: true as soon as one field of the index matches
    ''' var_FieldCodeCat_Name ignoring case, and false for an index with no fields.
    ''' </summary>
    Private Function findCodeCatInIndex(ByVal oIndex As Dao.Index) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "findCodeCatInIndex")
        Dim listOfColumns As Dao.IndexFields = oIndex.Fields
        For Each col As Dao.Field In listOfColumns
            If col.Name.ToLower().ToString() = resources.GetStringValue("var_FieldCodeCat_Name").ToLower() Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString(), "findCodeCatInIndex")
        Return False
    End Function

    ''' <summary>
    ''' Same search as findCodeCatInIndex, for the var_FieldCodeArt_Name field.
    ''' </summary>
    Private Function findCodeArtInIndex(ByVal oIndex As Dao.Index) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "findCodeArtInIndex")
        Dim listOfColumns As Dao.IndexFields = oIndex.Fields
        For Each col As Dao.Field In listOfColumns
            If col.Name.ToLower().ToString() = resources.GetStringValue("var_FieldCodeArt_Name").ToLower() Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString(), "findCodeArtInIndex")
        Return False
    End Function
#End Region

#Region "Enum"

    ''' <summary>
    ''' Error numbers set on the wrapping exception, one per phase, consecutive from 2247121 for
    ''' PreInit to 2247126 for TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5207_PreInit_Error = 2247121
        AU1x5207_Init_Error = 2247122
        AU1x5207_InitComplete_Error = 2247123
        AU1x5207_PreTest_Error = 2247124
        AU1x5207_Test_Error = 2247125
        AU1x5207_TestComplete_Error = 2247126
    End Enum

#End Region

End Class
