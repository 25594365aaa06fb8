''' <summary>
''' Sets up, grades and tears down an Access exercise in which the user must create a database with
''' an expected file name, in an expected folder, holding an expected number of tables. The host
''' calls the phases in turn: PreInit checks the application and saves the user's settings into
''' pioUserParameters, Init copies the source file into the personal folder, PreTest activates the
''' application and checks its mode, Test grades, and TestComplete closes the working file and
''' restores the saved settings. Because pioUserParameters is only filled in PreInit, that phase
''' must run before TestComplete. Every phase rethrows WindowsApplicationException unchanged, wraps
''' any other exception with its own error number, and defers to the base implementation on success.
''' </summary>
Friend Class AU1x5101
    Inherits AssignedUnitModel

#Region "Declaration de variables"

    ''' <summary>
    ''' Set only by PreInit, after the application check has passed, and handed back to
    ''' RestoreParamUser in TestComplete; if PreInit returned early or failed before that step, it
    ''' stays Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Gives a typed view of the base field pioPaths, so the base class and this class share one
    ''' object; the getter's DirectCast throws InvalidCastException if the base field holds an
    ''' object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property


#End Region

#Region "Méthodes"

#Region "Constructeur"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Override"

#Region "Guid"
    Public Overloads Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#End Region

#Region "Etapes amont"

#Region "PreInit"

    ''' <summary>
    ''' Only the first value is set; each later member is one more, so Init_Error is 2246943 and
    ''' TestComplete_Error is 2246947.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5101_PreInit_Error = 2246942
        AU1x5101_Init_Error
        AU1x5101_InitComplete_Error
        AU1x5101_PreTest_Error
        AU1x5101_Test_Error
        AU1x5101_TestComplete_Error
    End Enum

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim oResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            oResult = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than 1 ends the phase at once and returns the check's own result, so
            ' no settings are saved; FinTrace is called before each return so every DebutTrace
            ' gets a matching end trace.
            If oResult.ReadyState <> 1 Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oResult
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The saved settings are kept in the field so TestComplete can restore them after
            ' grading.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch oExpWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch oExp As Exception
            Dim oExpWinAppNew As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, oExp)
            oExpWinAppNew.ErrorNumber = enuExceptionNumber.AU1x5101_PreInit_Error
            Trace.TraceError("Error : " & oExpWinAppNew.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oExpWinAppNew
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when every step above passed, so the base result is what the caller sees on
        ' success.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' Describes a one-file copy: File_SourceName_1 in the source folder becomes
            ' File_DestinationName_1 in the personal folder, the same name and folder that Test
            ' and TestComplete later use.
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            My.Component.Init.FinalTasks(Resources)

        Catch oExpWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch oExp As Exception
            Dim oExpWinAppNew As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oExp)
            oExpWinAppNew.ErrorNumber = enuExceptionNumber.AU1x5101_Init_Error
            Trace.TraceError("Error : " & oExpWinAppNew.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw oExpWinAppNew
        Finally
            ' Runs on every exit path, including rethrows, and clears the local references.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try


        Catch oExpWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch oExp As Exception
            Dim oExpWinAppNew As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oExp)
            oExpWinAppNew.ErrorNumber = enuExceptionNumber.AU1x5101_InitComplete_Error
            Trace.TraceError("Error : " & oExpWinAppNew.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw oExpWinAppNew
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        ' Only traces before deferring to the base implementation.
        Return MyBase.InitComplete()

    End Function

#End Region

#End Region

#Region "Etapes avals"

#Region "PreTest"

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim oResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            oResult = My.Component.PreTest.CommonTasks(Resources)
            ' Same early-return rule as PreInit: a state other than 1 stops the phase before the
            ' application is activated.
            If oResult.ReadyState <> 1 Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            ' Activation happens only after CommonTasks returned state 1, and before the mode
            ' check below.
            My.Component.ApplicationManager.Activate()

            oResult = My.Component.PreTest.IsInEditMode(Resources, False)
            If oResult.ReadyState <> 1 Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

        Catch oExpWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch oExp As Exception
            Dim oExpWinAppNew As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, oExp)
            oExpWinAppNew.ErrorNumber = enuExceptionNumber.AU1x5101_PreTest_Error
            Trace.TraceError("Error : " & oExpWinAppNew.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oExpWinAppNew
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDatabase As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim sName As String = ""
        ' The Result is created before anything else, so the caller's ByRef argument holds a fresh
        ' object even on the early returns or if an exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            '---------------------------------------------------------------------------------------------------------
            'AU1x5101 - Créer une base de donnees vierge contenant une table
            '---------------------------------------------------------------------------------------------------------
            ' On verifie qu'une base soit ouverte
            If My.Component.ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Count = 0 Then
                ' A failed check is reported through the score and message, while the returned
                ' state is still Ok, so a wrong answer does not count as a failed phase.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On verifie que la base de donnees nomme est bien ouverte
            oDatabase = My.Component.ApplicationManager.Application.CurrentDb()
            ' Compares only the end of the lowercased database name with the lowercased expected
            ' name; for an expected name of 10 characters and a Name of C:\Work\Base.accdb, Right
            ' takes base.accdb and matches, so the folder is not checked here.
            If Right(oDatabase.Name.ToLower, Resources.GetStringValue("File_DestinationName_1").Length) <> Resources.GetStringValue("File_DestinationName_1").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On verifie que la base de donnees soit bien au bon emplacement
            sName = System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Full paths are compared without regard to case after GetFullPath normalises the
            ' combined path, so a correctly named file in another folder gets response B rather
            ' than A.
            If oDatabase.Name.ToLower <> sName.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On verifie qu'il y ait une table dans cette base de donnees.

            If oDatabase.TableDefs.Count <> CInt(Resources.GetStringValue("Var_CountObject")) Then
                ' The table count must equal Var_CountObject exactly; DAO's TableDefs also lists
                ' hidden system tables, so the configured value is compared with that full count,
                ' and CInt throws on a non-numeric value, which becomes the Test error below.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '---------------------------------------------------------------------------------------------------------
            'APPLICATION DES SCORES
            '---------------------------------------------------------------------------------------------------------

            'OK
            result.Score = 100
            ' Reached only when all four checks pass.
            result.Message = Resources.HtmlWellDone
        Catch oExpWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch oExp As Exception
            Dim oExpWinAppNew As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, oExp)
            oExpWinAppNew.ErrorNumber = enuExceptionNumber.AU1x5101_Test_Error
            Trace.TraceError("Error : " & oExpWinAppNew.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw oExpWinAppNew
        Finally
            ' Runs on every path, including the early returns, and releases the database
            ' reference.
            oDatabase = Nothing
        End Try

        ' The Ok trace marks full success; the early returns trace their response key instead.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            '---------------------------------------------------------------------------------------------------------
            'TESTS AVALS COMMUNS
            '---------------------------------------------------------------------------------------------------------

            Dim oResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            oResult = My.Component.TestComplete.CommonTasks(Resources)
            ' A state other than 1 returns before the working file is closed or the settings are
            ' restored.
            If oResult.ReadyState <> 1 Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If

            ' Closes the file at the same combined path Init copied to, built here without
            ' GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Hands back the settings saved in PreInit.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            My.Component.TestComplete.finalTasks(Paths, Resources, "")

        Catch oExpWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch oExp As Exception
            Dim oExpWinAppNew As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, oExp)
            oExpWinAppNew.ErrorNumber = enuExceptionNumber.AU1x5101_TestComplete_Error
            Trace.TraceError("Error : " & oExpWinAppNew.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw oExpWinAppNew
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' Reached only after cleanup succeeded.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#End Region

End Class
