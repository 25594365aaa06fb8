' Checks whether Word's AutoRecover interval (Options.SaveInterval) has been set to the value held
' in the Var_Time resource, and prepares and restores Word around that check. The lifecycle
' overrides share state across phases and rely on running in order. PreInit saves the user's
' application settings in pioUserParameters. Init opens a blank document and saves the document
' settings. InitComplete stores the current interval in iTime and leaves it at 0, Test scores the
' interval, and TestComplete puts everything back. Each phase pairs DebutTrace with a FinTrace on
' every exit, rethrows WindowsApplicationException unchanged and wraps any other exception with a
' phase-specific error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports [Interface] = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports MsWord = Microsoft.Office.Interop.Word

Friend Class AU3x5915

Inherits AssignedUnitModel

#Region "Declaration variables"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete; it stays Nothing if PreInit returns early.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Holds the blank document that Init adds; the PreTest and Test methods declare their own
    ''' local of the same name, which hides this field inside them.
    ''' </summary>
    Dim oDocument As MsWord.Document = Nothing

    ''' <summary>
    ''' The user's AutoRecover interval captured in InitComplete and written back in TestComplete;
    ''' if InitComplete never ran it keeps its default 0, and TestComplete writes 0.
    ''' </summary>
    Dim iTime As Integer

#End Region

#Region "Enumeration"

    ''' <summary>
    ''' One error number per lifecycle phase, assigned to the wrapping WindowsApplicationException
    ''' when a non-WindowsApplicationException escapes that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x5915_PreInit_Error = 2204377
        AU3x5915_Init_Error = 2204378
        AU3x5915_InitComplete_Error = 2204379
        AU3x5915_PreTest_Error = 2204380
        AU3x5915_Test_Error = 2204381
        AU3x5915_TestComplete_Error = 2204382
    End Enum

#End Region

#Region "Properties"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the class's Guid.
    ''' </summary>
    ''' <value>A System.Guid value containing the class's Guid.</value>
    ''' -----------------------------------------------------------------------------
    Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Exposes pioPaths as Component.Paths so the phases can reach SourceFilePath, FullPersonalPath
    ''' and FullTemplatePath; the getter's CType fails if pioPaths holds another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' A non-Ok state here returns at once, so the template folder is not emptied and no
            ' user parameters are saved.
            Dim oReadystate As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If oReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return oReadystate

            End If

            ' Empties the template folder before Word's settings are recorded, so the exercise
            ' starts without leftover templates.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Must run after CommonTasks and before Init, because Init and TestComplete read the
            ' parameters stored here.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw

        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)

            oEx.ErrorNumber = enuExceptionNumber.AU3x5915_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw oEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Only reached when every step succeeded; the base class decides the final ready state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Dim oFi As Client.Plugin.Base.Component.FileInfos
            Dim oFo As Client.Plugin.Base.Component.FolderInfos

            Try

                oFo = New Client.Plugin.Base.Component.FolderInfos()

                ' Copies the exercise's source files into the user's personal folder before Word
                ' opens a document.
                oFo.SourceFolder = Paths.SourceFilePath
                oFo.DestinationFolder = Paths.FullPersonalPath(Resources)

                Client.Plugin.Base.Component.FileSystem.FileCopy(oFo)

                oDocument = My.Component.ApplicationManager.Application.Documents.Add()
                oDocument.Activate()

                ' The window is maximised only when Documents.Add returned a document.
                If oDocument IsNot Nothing Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsWord.WdWindowState.wdWindowStateMaximize
                End If

                ' Records document-level settings now that a document exists; TestComplete undoes
                ' them through RestoreParamDocument.
                My.Component.Init.SaveParamDocument(pioUserParameters)

                My.Component.Init.FinalTasks(Resources, Paths)

            Catch ex As WindowsApplicationException

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw

            Catch ex As Exception

                Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)

                oEx.ErrorNumber = enuExceptionNumber.AU3x5915_Init_Error
                System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw oEx

            Finally
                oFo = Nothing
                oFi = Nothing
            End Try

        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Saves the user's interval first so TestComplete can restore it.
            iTime = My.Component.ApplicationManager.Application.Options.SaveInterval
            ' Writes 10 and then 0, so the interval ends at 0 and an untouched exercise falls into
            ' the Html_Response_A branch of Test.
            My.Component.ApplicationManager.Application.Options.SaveInterval = 10
            My.Component.ApplicationManager.Application.Options.SaveInterval = 0


        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x5915_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oDocument As MsWord.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Any non-Ok state from the shared pre-test tasks is handed straight back, and Word is
            ' not brought to the front.
            Dim oReadystate As ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If oReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If

            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            oEx.ErrorNumber = enuExceptionNumber.AU3x5915_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oEx

        Finally

            oDocument = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As [Interface].AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oDocument As MsWord.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result replaces whatever the caller passed by reference, so the score and
        ' message always come from this run.
        result = New [Interface].AssignedUnit.Result()

        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try

            ' Case A: AutoRecover is still off (0, as InitComplete left it), giving score 0 and
            ' the Html_Response_A message.
            If My.Component.ApplicationManager.Application.Options.SaveInterval = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Case B compares text, not numbers: with an interval of 15, ToString gives "15",
            ' which matches only if Var_Time holds exactly "15"; a mismatch gives score 0 and
            ' Html_Response_B.
            If My.Component.ApplicationManager.Application.Options.SaveInterval.ToString <> Resources.GetStringValue("Var_Time") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the interval is non-zero and equals Var_Time; every branch returns
            ' an Ok ready state, and the score alone reports the outcome.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            oEx.ErrorNumber = enuExceptionNumber.AU3x5915_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oEx

        Finally

            oDocument = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oReadystate As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' A None state from the shared tasks still triggers closing the files in the
                ' personal and template folders; a failure of that cleanup is returned instead of
                ' None. Other non-Ok states return with no cleanup.
                If oReadystate.ReadyState = ReadyState.EnuReadyState.None Then

                    Dim oReturnState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReturnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReturnState
                    End If


                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadystate

            End If

            ' Document settings are restored before the new and other files are closed; if
            ' CloseOtherFiles fails, the early return skips restoring the application settings and
            ' the saved interval.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            My.Component.TestComplete.CloseNewFiles()

            oReadystate = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadystate
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Puts back the interval captured in InitComplete, after the generic application
            ' settings are restored, so the final value is iTime.
            My.Component.ApplicationManager.Application.Options.SaveInterval = iTime

            ' Closes whatever is left open in the personal and template folders last, after all
            ' settings are back in place.
            oReadystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadystate
            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            oEx.ErrorNumber = enuExceptionNumber.AU3x5915_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

End Class
