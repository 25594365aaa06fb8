' Runs one graded Access exercise through the lifecycle phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, which must be called in that order. PreInit checks the Access
' application and saves the user parameters into pioUserParameters, and TestComplete restores
' them. Init copies the source database into the personal folder and opens it. InitComplete
' records the field names of the clients table in tInitFieldTable so that PreTest can check the
' table against them. Test grades the query the user has open and writes the verdict into the
' Result it is given.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions


Friend Class AU1x5601
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Filled in PreInit and handed back in TestComplete, so TestComplete must not run unless
    ''' PreInit has succeeded.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Names of the clients table's fields in index order, appended in InitComplete and compared in
    ''' PreTest to catch edits to the table's structure.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Query inspection helper that Test uses to read the tables, fields, criteria, sorting and
    ''' grouping of the open QueryDef.
    ''' </summary>
    Private pioQuery As New Tools.MyQuery

    Public Sub New()

    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Gives the base class's pioPaths storage a typed view; DirectCast throws InvalidCastException
    ''' if the base field holds any other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal oNewValue As Component.Paths)
            MyBase.pioPaths = oNewValue
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Goes on to the common start-up tasks only once the application check reports Ok. The saved
    ''' user parameters come from the source file path.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim pioReadyState As AssignedUnit.ReadyState

            ' Vérifie que Access est démarré et créé un objet Application si nécessaire

            pioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state is handed straight back to the caller and skips the rest of PreInit,
            ' so nothing is saved and pioUserParameters stays as it was.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pioReadyState
            End If

            ' Initialisation commune à toutes les unités
            ' Ferme le fichier actif s'il existe, et si c'est le même, ferme également l'application
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauve les Parametres utilisateurs qui doivent etre modifies pour passer l'exo
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Every other error is wrapped with this phase's own number from enuExceptionNumber
            ' and traced, so the caller always gets a WindowsApplicationException. One that is
            ' already a WindowsApplicationException is rethrown untouched.
            Dim exi As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            exi.ErrorNumber = CInt(enuExceptionNumber.AU1x5601_PreInit_Error)
            Trace.TraceError("Error : " & exi.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exi
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when no exception was raised, so the base class's own PreInit runs after
        ' this unit's set-up.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise database under its destination name and opens that copy in Access, so
    ''' the user works on the copy and the source file is left alone.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim pioFileInfos As Base.Component.FileInfos
        Dim pioFolderInfos As Base.Component.FolderInfos
        Try
            ' Copie de fichiers
            pioFolderInfos = New Base.Component.FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            pioFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            Base.Component.FileSystem.FileCopy(pioFolderInfos)
            ' The path is built from the same destination folder and file name as the copy, and
            ' GetFullPath makes it absolute before Access opens it; False opens the database
            ' without exclusive access.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exi As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exi.ErrorNumber = CInt(enuExceptionNumber.AU1x5601_Init_Error)
            Trace.TraceError("Error : " & exi.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exi
        Finally
            ' Drops the local references on success and failure alike.
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Selects the default table in the database window, then records the current field list of the
    ''' clients table as the reference for PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetBaseStringValue("var_TableDefault"), True)

            ' The TableDefs entry is looked up again on each pass; a table with no fields gives an
            ' upper bound of -1, so nothing is added.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count() - 1
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(i).Name)
            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exi As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exi.ErrorNumber = CInt(enuExceptionNumber.AU1x5601_InitComplete_Error)
            Trace.TraceError("Error : " & exi.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exi
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks in a fixed order, each returning its non-Ok state at once: common conditions,
    ''' database open, clients table exists, not in edit mode, valid view mode, any open query in a
    ''' valid mode, and the table fields unchanged since InitComplete.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim pioReadyState As AssignedUnit.ReadyState

            ' Vérifie les conditions communes à chaque unité
            pioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Returns before the application is activated, so a failed common check leaves the
            ' window focus unchanged.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            ' L'application doit être active
            My.Component.ApplicationManager.Activate()

            ' Vérifie que le document est ouvert
            pioReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            ' On vérifie que la table client existe
            pioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            ' On vérifie que la table n'est pas en mode modification
            pioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            ' On vérifie qu'elle est en mode visualisation
            pioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            ' The extra mode check applies only when the active object is a query; while a table
            ' or another object is active, it is skipped.
            If My.Component.ApplicationManager.Application.CurrentObjectType = Microsoft.Office.Interop.Access.AcObjectType.acQuery Then
                ' On vérifie que la Requete n'est pas en mode modification
                pioReadyState = My.Component.PreTest.IsValidMode(My.Component.ApplicationManager.Application.CurrentObjectName, My.Component.ApplicationManager.Application.CurrentObjectType, Resources)
                If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return pioReadyState
                End If
            End If

            ' On vérifie que les champs de la table ne sont pas modifiés
            pioReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Me.Resources, "")
            ' Compares against tInitFieldTable, so a clients table whose fields were changed after
            ' InitComplete stops the test here.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exi As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            exi.ErrorNumber = CInt(enuExceptionNumber.AU1x5601_PreTest_Error)
            Trace.TraceError("Error : " & exi.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exi
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the active object through a chain of checks and stops at the first failure, setting
    ''' only a message. Each outcome returns ReadyState Ok, and Score is set to 100 only when every
    ''' check passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' A new Result is assigned before any check, so the caller never gets back the object it
        ' passed in.
        result = New Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Dim pioDAO As Microsoft.Office.Interop.Access.Dao.QueryDef

        Try

            If My.Component.ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acQuery Then
                ' L'utilisateur n'a pas ouvert les bons objets
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' For the named object, SysCmd's object-state query gives 0 when it is not open, which
            ' is graded the same as having no query active.
            If CInt(My.Component.ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, My.Component.ApplicationManager.Application.CurrentObjectType, My.Component.ApplicationManager.Application.CurrentObjectName)) = 0 Then
                ' La requete n'est pas ouverte
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The query must be shown in Design view; Datasheet or SQL view gives Html_Response_A
            ' even when the query itself is right.
            If My.Component.ApplicationManager.Application.CurrentData.AllQueries(My.Component.ApplicationManager.Application.CurrentObjectName).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDesign Then
                ' ce n'est pas une vue conception
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reads the saved definition through DAO by the name of the active object, which the
            ' checks above have already shown to be an open query.
            pioDAO = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.ApplicationManager.Application.CurrentObjectName)
            ' Only a select query goes on. Action, crosstab and other query types get
            ' Html_Response_H.
            If pioDAO.Type <> Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect Then
                result.Message = Resources.GetStringValue("Html_Response_H")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A query with no source table gets B, and anything but exactly one source table gets
            ' C. For example, sources "Clients" and "Orders" give a count of 2, hence C.
            Dim tablesRequete As List(Of String) = pioQuery.getTables(pioDAO)
            If tablesRequete.Count() = 0 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The name match ignores case through ToLower, so "CLIENTS" passes when the resource
            ' name is "Clients".
            If Not ((tablesRequete.Count() = 1) AndAlso (tablesRequete(0).ToLower() = Resources.GetStringValue("var_tableClients_Name").ToLower())) Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim compteContact As List(Of String) = pioQuery.getFields(pioDAO)
            ' The count must be exactly six, the size of the expected list below; five or seven
            ' fields both give Html_Response_D before any names are compared.
            If compteContact.Count <> 6 Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The six expected field names come from the resources, so the grading follows the
            ' language of the exercise database.
            Dim champsAttendus As New List(Of String)
            champsAttendus.Add(Resources.GetStringValue("var_fieldCodeCli_Name"))
            champsAttendus.Add(Resources.GetStringValue("var_fieldTitle_Name"))
            champsAttendus.Add(Resources.GetStringValue("var_fieldName_Name"))
            champsAttendus.Add(Resources.GetStringValue("var_fieldAddress_Name"))
            champsAttendus.Add(Resources.GetStringValue("var_fieldTown_Name"))
            champsAttendus.Add(Resources.GetStringValue("var_fieldDateContact_Name"))

            ' An empty result means no expected field is missing; otherwise the returned text
            ' replaces the "#1" placeholder in Html_Response_E.
            Dim champManquant As String = pioQuery.compareFieldsList(compteContact, champsAttendus)

            If champManquant <> "" Then
                result.Message = Resources.GetStringValue("Html_Response_E").Replace("#1", champManquant)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Or rather than OrElse, so all three helpers run; criteria, sorting or grouping each
            ' give Html_Response_F.
            If (pioQuery.hasCondition(pioDAO) Or pioQuery.hasSort(pioDAO) Or pioQuery.hasGroup(pioDAO)) Then
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exi As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            exi.ErrorNumber = CInt(enuExceptionNumber.AU1x5601_Test_Error)
            Trace.TraceError("Error : " & exi.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exi
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the common checks first and returns a non-Ok state before touching anything. It then
    ''' closes the working copy, restores the user parameters saved in PreInit and runs the final
    ''' tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim pioReadyState As AssignedUnit.ReadyState

            pioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioReadyState
            End If

            ' The working copy is closed before the parameters are restored and before the final
            ' tasks that receive the same destination file name.
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exi As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            exi.ErrorNumber = CInt(enuExceptionNumber.AU1x5601_TestComplete_Error)
            Trace.TraceError("Error : " & exi.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exi
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' One distinct error number per lifecycle phase, put on the wrapped exception so that the
    ''' failing phase can be told apart.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5601_PreInit_Error = 2247302
        AU1x5601_Init_Error = 2247303
        AU1x5601_InitComplete_Error = 2247304
        AU1x5601_PreTest_Error = 2247305
        AU1x5601_Test_Error = 2247306
        AU1x5601_TestComplete_Error = 2247307
    End Enum

#End Region

End Class
