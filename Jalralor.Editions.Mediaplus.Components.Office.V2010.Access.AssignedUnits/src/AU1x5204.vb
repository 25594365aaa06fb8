' Runs one graded Access exercise through a fixed sequence of phases. PreInit checks the
' application and saves the user's settings. Init copies the exercise database into the personal
' folder and opens it. InitComplete records the field names of the table named by
' var_tableCommandes_Name and opens that table in design view. PreTest checks Access, the
' database, the table and its fields, Test grades the field named by var_FieldNumCom_Name and the
' table's primary index, and TestComplete closes the working file and restores the settings saved
' in PreInit. Each phase rethrows WindowsApplicationException unchanged and wraps any other
' exception with its own error number.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports System.ComponentModel
Imports System.Threading
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Each override handles one phase. State passes between phases through the two fields below, the
''' base Paths and the Access session held by ApplicationManager.
''' </summary>
Friend Class AU1x5204
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Each phase has one error number, set on the wrapped exception in that phase's generic catch,
    ''' so a log entry shows where an exception of another type arose.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5204_PreInit_Error = 2247085
        AU1x5204_Init_Error = 2247086
        AU1x5204_InitComplete_Error = 2247087
        AU1x5204_PreTest_Error = 2247088
        AU1x5204_Test_Error = 2247089
        AU1x5204_TestComplete_Error = 2247090
    End Enum

    ''' <summary>
    ''' Holds the table's field names as read in InitComplete, in TableDefs order, and PreTest hands
    ''' the list to FieldTableOK. Nothing in this class clears it, so each InitComplete call on one
    ''' instance appends the names again.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returned early or failed before that step.
    ''' </summary>
    Private pioUserParameters As UserParameters

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Views the base field pioPaths as the Access component's Paths type. CType throws
    ''' InvalidCastException on read if the base holds another Paths type.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PréInit"
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below calls FinTrace with the same method name, so each DebutTrace has a
        ' matching end entry in the trace.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim vriReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Control VALID APPLICATION TO USE '-----------------------------------------

            vriReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' A non-Ok state is returned as is, which skips saving the user settings and skips the
            ' base PreInit.
            If (vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return vriReadyState
            End If


            'CONTROL SI UNE AUTRE UNITE A DEJA ETAIT REALISE '---------------------------------

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)


            'Sauvegarde des parametres Utilisteur '-------------------------------------------


            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


            'Updata INI '---------------------------------------------------------------------

            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)


        Catch ex As WindowsApplicationException

            ' Exceptions already of the plugin type are rethrown with a bare Throw, so their error
            ' number and stack trace stay as the helper raised them.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the original kept as the inner exception, tagged
            ' with the PreInit number, and logged before it is thrown.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5204_PreInit_Error

            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' On success the phase result comes from the base implementation, not from the helper
        ' calls above.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim vdlfiInfos1 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim vdliInfos As FolderInfos

        Try
            'Open Access '-------------------------------------------------------------

            'Construction du FileInfos

            vdliInfos = New FolderInfos
            ' The source folder is the same path PreInit passed to SaveParamUser. PreTest and
            ' TestComplete later combine the destination folder with File_DestinationName_1, so
            ' all three path builds must use the same keys.
            vdliInfos.SourceFolder = Paths.SourceFilePath
            vdliInfos.DestinationFolder = Paths.FullPersonalPath(Resources)


            ' Copie du fichier
            vdlfiInfos1 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file is queued. If File_SourceName_1 and File_DestinationName_1 differ, the
            ' copy gets the destination name.
            vdliInfos.FileInfosList.Add(vdlfiInfos1)    'Liste de fichiers

            ' The copy must finish before the open below, because the open targets the copied file
            ' and not the source.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(vdliInfos)


            ' GetFullPath turns the combined folder and name into an absolute path; for example,
            ' D:\Work and base.accdb give D:\Work\base.accdb. The False argument opens the
            ' database non-exclusively.
            ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(vdliInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception

            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5204_Init_Error

            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")


            Throw newException

        Finally

            ' Clearing these locals only drops the references; the copied file and the open
            ' database stay as they are.
            vdlfiInfos1 = Nothing
            vdliInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' This line is reached only when both the copy and the open succeeded.
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Dim vi As Integer

        Try

            ' Selects the table in the database window (last argument True) before its fields are
            ' read and it is opened in design view.
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetStringValue("var_tableCommandes_Name"), True)

            'Liste des champs de la table '-------------------------------------

            For vi = 0 To ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name")).Fields.Count - 1
                ' The For bound is evaluated once, before the loop starts. Each pass fetches
                ' CurrentDb again and appends the name at index vi, so fields A, B, C give the
                ' list A, B, C.
                tInitFieldTable.Add(ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name")).Fields(vi).Name)
            Next

            ' open the commandes table in design view

            ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            ' InitComplete uses the same message text as Init; only the error number tells the two
            ' phases apart.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5204_InitComplete_Error

            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim vriReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Controls Access has launched '------------------------------------

            vriReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in a fixed order and the first non-Ok state is returned, so each
            ' later check can assume the earlier ones passed. For example, a closed database
            ' returns its state before the table is looked up.
            If vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return vriReadyState
            End If

            ' Access is brought forward only after CommonTasks has confirmed it is running.
            ApplicationManager.Activate()

            'Controls Database is opened '------------------------------------------

            vriReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path rebuilt here must match the one Init opened: same folder, same resource key
            ' and the same GetFullPath.
            If (vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return vriReadyState
            End If

            'Controls Table exist '-----------------------------------------------

            vriReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If (vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return vriReadyState
            End If

            'Controls Table is opened '-----------------------------------------'

            vriReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If (vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return vriReadyState
            End If

            'Controls Table is activated ''''''''''''''''''''''''''''''''''''''''''''

            vriReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If (vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return vriReadyState
            End If

            'Controls application is in edit mode '--------------------------------- 

            vriReadyState = My.Component.PreTest.IsInEditMode(Resources, False)

            If (vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return vriReadyState
            End If


            'Controls that the right window is opened

            vriReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If (vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return vriReadyState
            End If

            '-------------------table

            vriReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableCommandes_Name"), tInitFieldTable, Resources, "")
            ' Passes the field-name list captured in InitComplete; if InitComplete did not run on
            ' this instance, that list is empty.
            If (vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return vriReadyState
            End If


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5204_PreTest_Error

            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim laiADOcon As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        ' result is replaced with a new Result before anything else, so the caller gets a fresh
        ' object even when a later step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Dim vriaicField As Field
        Dim vriTabDef As TableDef

        Try

            ' One Database reference serves both lookups. Looking up a table or field name that
            ' does not exist raises a DAO error, which the generic catch wraps with the Test
            ' number.
            laiADOcon = ApplicationManager.Application.CurrentDb
            vriTabDef = laiADOcon.TableDefs(Resources.GetStringValue("var_tableCommandes_Name"))
            ' The field is fetched before the index checks, so a missing field fails the whole
            ' phase with an exception instead of giving a response message.
            vriaicField = vriTabDef.Fields(Resources.GetStringValue("var_FieldNumCom_Name"))

            ' enumerate the indexes in order to pass the index to the predicate

            Dim vidxIndexFields As IndexFields
            Dim indexList As New List(Of Index)

            ' DAO's Indexes collection is copied into a List so that List.FindAll can apply
            ' findPrimaryIndex.
            For Each vbkcBookmarks As Index In vriTabDef.Indexes

                indexList.Add(vbkcBookmarks)

            Next

            ' Find index in list
            Dim vidxList As List(Of Index)

            vidxList = indexList.FindAll(AddressOf findPrimaryIndex)

            ' Zero primary indexes and several primary indexes both give response D. A Test that
            ' returns a response still reports Ok, so the outcome is carried by result.Message and
            ' not by the ReadyState.
            If vidxList.Count <> 1 Then

                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Else

                ' The primary index should have "Num Commande" as first field

                vidxIndexFields = vidxList(0).Fields

                ' OrElse protects the index access, so an index with no fields never reaches
                ' Fields(0). Names are compared lower-cased, so a field named NUMCOM matches a
                ' resource value of NumCom.
                If vidxIndexFields.Count = 0 OrElse CType(vidxIndexFields(0), Field).Name.ToLower <> Resources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            End If

            ' The checks run in the order index, type, validation rule, validation text. The first
            ' failing check decides the message, and Score is not set on those paths.
            If vriaicField.Type <> DataTypeEnum.dbLong Then

                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' An empty rule gives response A before the operator test below is reached.
            If vriaicField.ValidationRule = "" Then

                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            ElseIf vriaicField.ValidationRule = "<0" _
                Or vriaicField.ValidationRule = "<=0" _
                Or vriaicField.ValidationRule = ">=0" _
                Or vriaicField.ValidationRule <> ">0" _
                And vriaicField.ValidationRule <> ">=1" Then

                ' In VB, And binds tighter than Or, so the condition reads as three equality tests
                ' Or (rule <> ">0" And rule <> ">=1"). Every rule except exactly ">0" or ">=1"
                ' lands here, so ">0" skips this branch while ">= 1" with a space gives response
                ' B.
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Control field validation text '---------------------------------------------
            If vriaicField.ValidationText = "" Then
                ' Only a long field with an accepted rule and a non-empty validation text gets
                ' past this check to the scoring lines.
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            '-------------------well done

            result.Score = 100
            ' Score 100 is set only here, together with the well-done HTML taken from
            ' Resources.HtmlWellDone.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception

            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5204_Test_Error

            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw newException

        Finally

            ' Only the local reference is released; the database stays open for TestComplete to
            ' close.
            laiADOcon = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        ' Unlike the other phases, Test returns its own Ok state instead of the base result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            Dim vriReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Controls Access has launched
            '       et
            'Controls Database is opened '------------------------------------

            vriReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' On failure the early return leaves the working file open and the user settings
            ' unrestored.
            If vriReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return vriReadyState
            End If


            'Closes Working file '-----------------------------------------

            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Restore Params user '-----------------------------------------------

            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Final tasks '-------------------------------------------------------

            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception

            ' A failure in CloseWorkingFile or RestoreParamUser also skips the steps after it in
            ' TestComplete.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x5204_TestComplete_Error

            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region


    ''' <summary>
    ''' Predicate for List.FindAll that keeps only indexes whose DAO Primary flag is set.
    ''' </summary>
    Private Function findPrimaryIndex(ByVal index As Index) As Boolean
        Return index.Primary
    End Function

End Class
