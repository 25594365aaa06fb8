' Copies an Access working database into the user's personal folder, opens it, and grades whether
' the user has built an orders table of the expected shape. The lifecycle overrides are meant to
' run in the order PreInit, Init, InitComplete, PreTest, Test, TestComplete. Each one traces its
' start and end, rethrows a WindowsApplicationException unchanged, and wraps any other exception
' with this class's error number for that phase. PreInit stores the user parameters in a field
' that TestComplete later hands back for restoring, so PreInit has to run first. Test stops at the
' first failed check and sets that check's resource message; it sets Score to 100 only when every
' check passes.
Imports name = Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.TraceHelp

Imports Microsoft.Office.Interop.Access.Dao
Imports pio = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions




Friend Class AU1x5201
    Inherits AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' Filled by PreInit, and only after the application check passes. TestComplete passes it to
    ''' RestoreParamUser, so it stays Nothing if PreInit returned early or threw before
    ''' SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
#Region "Accessors"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths behind the Access component Paths type by casting the inherited
    ''' pioPaths field. The DirectCast throws InvalidCastException if that field holds any other
    ''' Paths type.
    ''' </summary>
    Protected Overloads Property Paths() As Components.Office.V2010.Access.Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Access.Component.Paths)
        End Get
        Set(ByVal value As Access.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region
#Region "Constructor"

#End Region
#Region "Methods"
#Region "Init"
    ''' <summary>
    ''' Gates the rest of setup on the application check. A non-Ok state is returned at once, which
    ''' skips the common tasks, the parameter save and the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        name.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim pioTmpReadyProgramState As Client.Plugin.Base.AssignedUnit.ReadyState
            'Check if the current application is supported by the assigned unit 
            pioTmpReadyProgramState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If pioTmpReadyProgramState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                name.FinTrace(Me.GetType().ToString, "PreInit")
                Return pioTmpReadyProgramState
            End If
            ' The order matters: the common tasks come first, then the user parameters are saved
            ' against the source file path, and FinalTasks receives the parameters just saved.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)
        Catch exp As WindowsApplicationException
            name.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch exp As Exception
            Dim pioTmpAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, exp)
            pioTmpAppException.ErrorNumber = enuExceptionNumber.AU1x5201_PreInit_Error
            Trace.TraceError("Error : " & pioTmpAppException.ToString())
            name.FinTrace(Me.GetType().ToString, "PreInit")
            Throw pioTmpAppException
        End Try
        name.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies exactly one file, named by File_SourceName_1, from the source folder to the personal
    ''' folder under File_DestinationName_1. It then opens that copy as the current Access database.
    ''' PreTest and TestComplete rebuild the same personal-folder path from the same resource key,
    ''' so all three must agree on it.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        name.DebutTrace(Me.GetType().ToString, "Init")
        Try
            Dim params As New Client.Plugin.Base.Component.FolderInfos
            params.SourceFolder = Me.Paths.SourceFilePath()
            params.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            Dim FileInfo As New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            params.FileInfosList.Add(FileInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(params)

            ' The full path is built from the copy's destination folder and name, so Access opens
            ' the copy and never the source file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(params.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            My.Component.Init.FinalTasks(Me.Resources)

        Catch exp As WindowsApplicationException
            name.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch exp As Exception
            Dim pioTmpAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
            pioTmpAppException.ErrorNumber = enuExceptionNumber.AU1x5201_Init_Error
            Trace.TraceError("Error : " & pioTmpAppException.ToString())
            name.FinTrace(Me.GetType().ToString, "Init")
            Throw pioTmpAppException
        End Try
        name.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Selects the default table named by the base resource var_TableDefault. The True argument
    ''' selects it in the database window so the user starts from that object.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        name.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetBaseStringValue("var_TableDefault"), True)

        Catch exp As WindowsApplicationException
            name.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim pioTmpAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
            pioTmpAppException.ErrorNumber = enuExceptionNumber.AU1x5201_InitComplete_Error
            Trace.TraceError("Error : " & pioTmpAppException.ToString())
            name.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw pioTmpAppException
        End Try
        name.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region
#Region "Test"

    ''' <summary>
    ''' A chain of gates, each returning the first non-Ok state it meets. The order is: common
    ''' pre-test tasks, activating the Access process, checking that the copied database is the one
    ''' open, checking edit mode, then the mode check on the orders table.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        name.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim pioTmpReadyProgramState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Do all common prétest tasks
            pioTmpReadyProgramState = My.Component.PreTest.CommonTasks(Me.Resources)

            If pioTmpReadyProgramState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                name.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioTmpReadyProgramState
            End If

            'Activate the current application process
            My.Component.ApplicationManager.Activate()

            'Check if the database is opened
            pioTmpReadyProgramState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If pioTmpReadyProgramState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                name.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioTmpReadyProgramState
            End If

            'Check if we are in Edit mode
            pioTmpReadyProgramState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If pioTmpReadyProgramState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                name.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioTmpReadyProgramState
            End If

            ' The mode check runs only when the orders table already exists. A missing table does
            ' not block the test here, because Test reports it as response A.
            If (My.Component.ApplicationManager.getObjectInCurrentDb(Me.Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable) IsNot Nothing) Then
                'Check if the orders table exists and if we are in the right mode 
                pioTmpReadyProgramState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
                If pioTmpReadyProgramState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    name.FinTrace(Me.GetType().ToString, "PreTest")
                    Return pioTmpReadyProgramState
                End If
            End If

        Catch exp As WindowsApplicationException
            name.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim pioTmpAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, exp)
            pioTmpAppException.ErrorNumber = enuExceptionNumber.AU1x5201_PreTest_Error
            Trace.TraceError("Error : " & pioTmpAppException.ToString())
            'Rethrow to calling function 
            name.FinTrace(Me.GetType().ToString, "PreTest")
            Throw pioTmpAppException
        End Try
        name.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' The ByRef result is replaced before anything else, so the caller always holds a fresh
    ''' Result, even when an exception is thrown. Every grading outcome, pass or fail, returns Ok;
    ''' the caller tells them apart by Message and Score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        name.DebutTrace(Me.GetType().ToString, "Test")
        Try

            Dim pioTMPDb As Database = Nothing

            ' With no orders table in the current database, grading ends with response A.
            If (My.Component.ApplicationManager.getObjectInCurrentDb(Me.Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable) Is Nothing) Then

                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                name.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            Dim pioTmpTableDef As TableDef
            pioTMPDb = My.Component.ApplicationManager.Application.CurrentDb
            pioTmpTableDef = pioTMPDb.TableDefs(Me.Resources.GetStringValue("var_tableCommandes_Name"))

            ' The table must have exactly two fields. For example, a table with three fields ends
            ' with response B even if both expected fields are present.
            If pioTmpTableDef.Fields.Count() <> 2 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                name.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Field names are lowercased so the checks ignore case. For example, a field named
            ' NumCom matches a resource name of numcom.
            Dim pioTmpLstFieldName As New List(Of String)
            Dim pioTmpField As Field
            For Each pioTmpField In pioTmpTableDef.Fields()
                pioTmpLstFieldName.Add(pioTmpField.Name.ToLower)
            Next
            ' Plain Or evaluates both Contains calls; if either required field is missing, the
            ' result is response C.
            If Not pioTmpLstFieldName.Contains(Me.Resources.GetStringValue("var_FieldNumCom_Name").ToLower) Or Not pioTmpLstFieldName.Contains(Me.Resources.GetStringValue("var_FieldDateCom_Name").ToLower) Then
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                name.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim pioTmpFieldNumCom As Field
            pioTmpFieldNumCom = pioTmpTableDef.Fields(Me.Resources.GetStringValue("var_FieldNumCom_Name"))
            Dim pioTmpFieldDateCom As Field
            pioTmpFieldDateCom = pioTmpTableDef.Fields(Me.Resources.GetStringValue("var_FieldDateCom_Name"))

            ' The number field may be Integer, Long, Byte, Double, Single, Decimal or GUID, and
            ' the date field must be dbDate. For example, a Text number field or a Currency number
            ' field gives response D, as does a Text date field.
            If Not ((pioTmpFieldNumCom.Type = DataTypeEnum.dbInteger) Or (pioTmpFieldNumCom.Type = DataTypeEnum.dbLong) Or (pioTmpFieldNumCom.Type = DataTypeEnum.dbByte) Or (pioTmpFieldNumCom.Type = DataTypeEnum.dbDouble) Or (pioTmpFieldNumCom.Type = DataTypeEnum.dbSingle) Or (pioTmpFieldNumCom.Type = DataTypeEnum.dbDecimal) Or (pioTmpFieldNumCom.Type = DataTypeEnum.dbGUID)) Or (pioTmpFieldDateCom.Type <> DataTypeEnum.dbDate) Then

                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                name.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The DAO Indexes collection is copied into a List so that FindAll can filter it with
            ' the findPrimaryIndex predicate.
            Dim pioTmpLstIndex As New List(Of Index)
            Dim pioTmpIndex As Index
            For Each pioTmpIndex In pioTmpTableDef.Indexes()
                pioTmpLstIndex.Add(pioTmpIndex)
            Next

            Dim pioTmpLstIndexPrimary As List(Of Index)
            pioTmpLstIndexPrimary = pioTmpLstIndex.FindAll(AddressOf Me.findPrimaryIndex)

            ' No primary index, or more than one primary index, both give response E.
            If pioTmpLstIndexPrimary.Count <> 1 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                name.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim fieldsList As IndexFields = DirectCast(pioTmpLstIndexPrimary(0).Fields, IndexFields)

            ' OrElse keeps Item(0) from being read on an empty field list. Only the first field of
            ' the key is compared, so a composite key (NumCom, DateCom) passes, while (DateCom,
            ' NumCom) gives response E.
            If fieldsList.Count = 0 OrElse DirectCast(fieldsList.Item(0), Field).Name.ToLower <> Me.Resources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                name.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every earlier check has passed; this is the only place Score is
            ' set.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            name.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch exp As Exception
            Dim pioTmpAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, exp)
            pioTmpAppException.ErrorNumber = enuExceptionNumber.AU1x5201_Test_Error
            Trace.TraceError("Error : " & pioTmpAppException.ToString())
            'Rethrow to calling function 
            name.FinTrace(Me.GetType().ToString, "Test")
            Throw pioTmpAppException
        End Try

        name.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Teardown mirrors setup. A non-Ok state from the common tasks is returned before anything is
    ''' closed or restored. Otherwise the copied file is closed, the parameters saved in PreInit are
    ''' restored, and the final tasks run with the component paths and the destination file name.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        name.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            Dim pioTmpReadyProgramState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Do all common testcomplete tasks
            pioTmpReadyProgramState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If pioTmpReadyProgramState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                name.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioTmpReadyProgramState
            End If


            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            'Restore previous user parameters
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

            'Do all final testcomplete tasks
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))


        Catch exp As WindowsApplicationException
            name.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim pioTmpAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, exp)
            pioTmpAppException.ErrorNumber = enuExceptionNumber.AU1x5201_TestComplete_Error
            Trace.TraceError("Error : " & pioTmpAppException.ToString())
            name.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw pioTmpAppException
        End Try
        name.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Predicate for List.FindAll that keeps only the indexes DAO flags as the table's primary key.
    ''' </summary>
    Private Function findPrimaryIndex(ByVal index As Index) As Boolean
        Return index.Primary()
    End Function

#End Region
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Code number for the module
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each lifecycle phase has its own code, numbered consecutively. The code is attached to
        ''' the wrapped exception, so a logged error shows which phase of this class failed.
        ''' </summary>
        AU1x5201_PreInit_Error = 2247060
        AU1x5201_Init_Error = 2247061
        AU1x5201_InitComplete_Error = 2247062
        AU1x5201_PreTest_Error = 2247063
        AU1x5201_Test_Error = 2247064
        AU1x5201_TestComplete_Error = 2247065
    End Enum

#End Region
End Class
