' Drives one graded Access exercise through six automation phases, each called on its own by the
' host. PreInit checks the application and saves the user's settings into pioUserParameters. Init
' copies a source database into the user's personal folder and opens the copy. InitComplete
' selects a table, PreTest confirms the working state, and Test scores whether one ribbon control
' is pressed. TestComplete closes the copy and restores the saved settings. The resource names
' File_DestinationName_1 and Var_Table link the phases, and each phase wraps unexpected errors in
' a WindowsApplicationException carrying its own number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports System.IO
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Friend Class AU1x5302
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Only the first value is set explicitly, so the others follow in order: PreInit 2247109, Init
    ''' 2247110, InitComplete 2247111, PreTest 2247112, Test 2247113 and TestComplete 2247114.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5302_PreInit_Error = 2247109
        AU1x5302_Init_Error
        AU1x5302_InitComplete_Error
        AU1x5302_PreTest_Error
        AU1x5302_Test_Error
        AU1x5302_TestComplete_Error
    End Enum

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

#Region "MEMBRES PRIVEES"
    ''' <summary>
    ''' Filled only when PreInit passes validation, then handed back in TestComplete so the user's
    ''' settings can be put back after the exercise.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

#End Region

#Region "PROPRIETES"
    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths. The getter uses CType, so reading
    ''' it throws InvalidCastException if the field holds an incompatible object, while the setter
    ''' stores the value without any check.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "ProcessComplete"

#Region "AUTOMATIONSTEPS"

    ''' <summary>
    ''' Stops early with a non-OK state if the application is invalid. In that case the settings are
    ''' not saved and MyBase.PreInit is never reached.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim enuReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                'Si le test n'est pas Ok alors on arrête tout 
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            ' Runs the shared preparation for the process named in the resources before the user's
            ' settings are captured.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The captured settings are kept in the field because TestComplete needs them later,
            ' after the exercise may have changed them.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch err As Exception

            Dim err2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), err)
            err2.ErrorNumber = enuExceptionNumber.AU1x5302_PreInit_Error
            Trace.TraceError("Error : " & err2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw err2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded, so the base class sees PreInit as finished only
        ' on success.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise database into the personal folder and opens the copy, so the user never
    ''' works on the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim oFolderInfosList As FolderInfos
        Dim oFileInfos As FileInfos

        Try

            oFolderInfosList = New FolderInfos

            oFolderInfosList.SourceFolder = Paths.SourceFilePath
            oFolderInfosList.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' Pairs the source file name with the name it will have after the copy; this list
            ' holds only that one file.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfosList.FileInfosList.Add(oFileInfos)

            ' The copy has to finish before the open below, because the open reads the file from
            ' the destination folder.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosList)

            ' Builds the path from the same destination folder and name used for the copy; the
            ' False argument asks Access not to open the database exclusively.
            ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(oFolderInfosList.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False)

            My.Component.Init.FinalTasks(Resources)

        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch err As Exception
            Dim err2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), err)
            err2.ErrorNumber = enuExceptionNumber.AU1x5302_Init_Error
            Trace.TraceError("Error : " & err2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw err2
        Finally
            ' Runs on success and on failure alike, clearing both locals before the method returns
            ' or rethrows.
            oFileInfos = Nothing
            oFolderInfosList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Selects the exercise table in the database window, so the user starts with that
            ' object already chosen.
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetStringValue("Var_Table"), True)
        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch err As Exception

            Dim err2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), err)
            err2.ErrorNumber = enuExceptionNumber.AU1x5302_InitComplete_Error
            Trace.TraceError("Error : " & err2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw err2
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first non-OK state it meets, so later checks run only
    ''' when earlier ones pass.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim enuReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                'Si le test n'est pas Ok alors on arrête tout 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState
            End If

            ' Brings Access forward before its state is checked.
            ApplicationManager.Activate()

            ' Rebuilds the same full path Init opened, so the check compares against the file that
            ' was actually copied.
            enuReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                'Si le test n'est pas Ok alors on arrête tout 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState
            End If

            ' Checks that the table selected in InitComplete still exists in the open database.
            enuReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)

            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                'Si le test n'est pas Ok alors on arrête tout 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.IsInEditMode(Resources, False)

            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                'Si le test n'est pas Ok alors on arrête tout 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState
            End If

        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch err As Exception
            Dim err2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, err)
            err2.ErrorNumber = enuExceptionNumber.AU1x5302_PreTest_Error
            Trace.TraceError("Error : " & err2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw err2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Assigns result before the Try, so the caller's reference already holds a new object even if
    ''' a later step throws.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' Asks the ribbon whether the DatabaseObjectDependencies toggle is pressed. When it is
            ' not, only the message is set, the score keeps its default and OK is still returned;
            ' a wrong answer is therefore shown through result, not through the ReadyState.
            If True <> ApplicationManager.Application.CommandBars.GetPressedMso("DatabaseObjectDependencies") Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            Else
                ' A pressed control earns the full score of 100 along with the success message.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch err As Exception
            Dim err2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, err)
            err2.ErrorNumber = enuExceptionNumber.AU1x5302_Test_Error
            Trace.TraceError("Error : " & err2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw err2
        End Try

        ' The final trace marks Ok, while the early branch above traces Html_Response_A instead.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.OK)

    End Function

    ''' <summary>
    ''' Cleans up after the exercise. If the shared tasks report a non-OK state, the working file
    ''' stays open and the settings are not restored.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim enuReadyState As ReadyState

            enuReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                'Si le test n'est pas Ok alors on arrête tout 
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return enuReadyState
            End If

            ' Closes the copied database by the same path Init opened before the settings are
            ' restored and the final tasks receive that file name.
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Puts back the settings saved in PreInit; this relies on PreInit having filled
            ' pioUserParameters.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch err As Exception
            Dim err2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, err)
            err2.ErrorNumber = enuExceptionNumber.AU1x5302_TestComplete_Error
            Trace.TraceError("Error : " & err2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw err2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
