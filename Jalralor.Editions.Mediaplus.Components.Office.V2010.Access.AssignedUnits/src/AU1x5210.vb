' Runs one Microsoft Access exercise through its lifecycle phases and grades it by the row count
' of a contacts table. PreInit checks the application and keeps the user's settings in
' pioUserParameters, which TestComplete later restores. Init copies two working files into the
' personal folder and opens the first as the current database. PreTest checks that this same file
' is open before Test reads it, and TestComplete closes that file. Every phase brackets its work
' with DebutTrace and FinTrace and wraps unexpected errors the same way.
#Region " Imports "
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
#End Region

Friend Class AU1x5210
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Liste des exceptions
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value is set as ErrorNumber on the exception that the phase of the same name
        ''' raises, so a logged number shows which step failed; the values run without gaps from
        ''' 2247159 to 2247164.
        ''' </summary>
        AU1x5210_PreInit_Error = 2247159
        AU1x5210_Init_Error = 2247160
        AU1x5210_InitComplete_Error = 2247161
        AU1x5210_PreTest_Error = 2247162
        AU1x5210_Test_Error = 2247163
        AU1x5210_TestComplete_Error = 2247164
    End Enum

    ''' <summary>
    ''' Liste des parametres Utilisateurs
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths directly; Init, PreTest and TestComplete all build their file
    ''' locations from it.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Shared Methodes "

#End Region

#Region " Public Methodes "

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim oeReadyState As ReadyState

            ' An invalid application returns its non-Ok state before any user settings are saved,
            ' so pioUserParameters stays unset on that path.
            oeReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            If oeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return oeReadyState
            End If

            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, Resources)

            ' The settings captured here are the ones TestComplete hands to RestoreParamUser, so
            ' they must be taken before anything else changes them.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, MyBase.Resources)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wobjEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wobjEx.ErrorNumber = enuExceptionNumber.AU1x5210_PreInit_Error
            Trace.TraceError("Error : " & wobjEx.ToString())
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw wobjEx
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "Init")
        Dim foFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim foFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            ' alimente la structure contenant les fichier du projet
            foFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Files come from the source folder and go to the personal folder; PreTest and
            ' TestComplete later rebuild the same destination path from FullPersonalPath and
            ' File_DestinationName_1.
            foFolderInfos.SourceFolder = Paths.SourceFilePath
            foFolderInfos.DestinationFolder = Paths.FullPersonalPath(MyBase.Resources)

            ' Two source and destination name pairs come from resources; only the first
            ' destination file is opened as the working database.
            foFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            foFolderInfos.FileInfosList.Add(foFileInfos)
            foFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_2"), MyBase.Resources.GetStringValue("File_DestinationName_2"))
            foFolderInfos.FileInfosList.Add(foFileInfos)

            ' copie des fichiers. Si le fichier existe deja il n'est pas copié
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foFolderInfos)

            ' Ouvre le fichier de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(foFolderInfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(MyBase.Resources)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wobjEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wobjEx.ErrorNumber = enuExceptionNumber.AU1x5210_Init_Error
            Trace.TraceError("Error : " & wobjEx.ToString())
            FinTrace(Me.GetType.ToString, "Init")
            Throw wobjEx
        Finally
            ' Both structures are released whether the copy and open succeed or fail.
            foFileInfos = Nothing
            foFolderInfos = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The table name is read with GetBaseStringValue rather than GetStringValue. The final
            ' True selects the table in the navigation pane instead of in an open window.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, MyBase.Resources.GetBaseStringValue("var_TableDefault"), True)
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wobjEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wobjEx.ErrorNumber = enuExceptionNumber.AU1x5210_InitComplete_Error
            Trace.TraceError("Error : " & wobjEx.ToString())
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wobjEx
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oeReadyState As ReadyState

            ' The checks run in a fixed order, and the first non-Ok state is returned at once.
            ' Only when all of them pass does control reach MyBase.PreTest.
            oeReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If oeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oeReadyState
            End If

            ' The Access window is activated before the checks that inspect the open database and
            ' its objects.
            My.Component.ApplicationManager.Activate()

            ' The path is built the same way as in Init. A different open file, or none, fails
            ' this check.
            oeReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            If oeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oeReadyState
            End If

            oeReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If oeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oeReadyState
            End If

            ' False is passed as the expected edit state, so the exercise is not marked ready
            ' while Access is in edit mode.
            oeReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If oeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oeReadyState
            End If

            ' Runs only after isObjectExist has confirmed the contacts table exists.
            oeReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If oeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oeReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim woEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5210_PreTest_Error
            Trace.TraceError("Error : " & woEx.ToString())
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw woEx
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ofDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim soRecordset As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        ' A fresh Result is assigned before any work, so the caller always receives a new object,
        ' even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The recordset is opened on the contacts table of the database that Init opened and
            ' PreTest checked.
            soRecordset = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(Resources.GetStringValue("var_tableContacts_Name"))

            ' Si le nombre d'enregistrement est différent 
            If soRecordset.RecordCount <> 63 Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns Ok, because ReadyState reports whether the check
                ' could run, not whether the answer was correct; the outcome is carried in result.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim woEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5210_Test_Error
            Trace.TraceError("Error : " & woEx.ToString())
            FinTrace(Me.GetType.ToString, "Test")
            Throw woEx
        Finally
            ' The recordset is closed on every exit, including the early wrong-answer return and
            ' thrown exceptions.
            If soRecordset IsNot Nothing Then soRecordset.Close()
            ofDB = Nothing
        End Try
        ' The third argument records which branch ended the test: "Ok" here, "Html_Response_A" on
        ' the wrong-count path.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oeReadyState As ReadyState

            ' A non-Ok state from the common checks stops the cleanup, so the working file stays
            ' open and the user settings are not restored.
            oeReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If oeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oeReadyState
            End If

            ' Unlike the path in PreTest, this one is not passed through GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), MyBase.Resources.GetStringValue("File_DestinationName_1")))

            ' Restores the settings saved during PreInit.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Receives Paths and the first destination file name, the same file that was copied in
            ' Init and has just been closed.
            My.Component.TestComplete.finalTasks(Paths, Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim woEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            woEx.ErrorNumber = enuExceptionNumber.AU1x5210_TestComplete_Error
            Trace.TraceError("Error : " & woEx.ToString())
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw woEx
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
