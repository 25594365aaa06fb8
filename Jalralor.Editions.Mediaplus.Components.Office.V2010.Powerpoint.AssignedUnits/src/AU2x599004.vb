' Runs an HTML-based assigned unit through its lifecycle phases and scores the answer the user
' gives in the page. PreInit checks the resources and the expected HTML file, then creates the
' shared ApplicationManager HTML container. Init copies and extracts the page into the unit's
' folder and loads it into that container. Test reads variables back from the page's "flash"
' member to build a score and message, and TestComplete deletes the unit's folder before closing
' the container. Each phase stops at the first non-Ok ReadyState; otherwise it returns the base
' class's result.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop

Class AU2x599004
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' Each phase's catch block puts its own value into ErrorNumber, so a logged error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x599004_PreInit_Error = 2214880
        AU2x599004_Init_Error = 2214881
        AU2x599004_InitComplete_Error = 2214882
        AU2x599004_PreTest_Error = 2214883
        AU2x599004_Test_Error = 2214884
        AU2x599004_TestComplete_Error = 2214885
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Type As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property


    ''' <summary>
    ''' Typed view over the inherited pioPaths field, so this class and the base class share one
    ''' paths object; CType throws InvalidCastException if pioPaths holds an incompatible type.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Methods"


    Public Overrides Function PreInit() As ReadyState

        ' Used only to build the URL below; released in Finally on both success and failure.
        Dim moCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As ReadyState
            ' A non-Ok state from initAU is returned at once, which skips the file check, the
            ' container creation and the base PreInit.
            oReadyState = My.Component.PreInit.initAU(Me.Resources)

            ' Check or not the next PreInit process
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If


            ' The URL joins BaseAnimatedAusUri, the Var_MES_Reference folder and the page file
            ' name, the same location Init later loads into the container.
            Dim MessagesEsUri As String = moCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName_MES"))
            oReadyState = My.Component.PreInit.IsHtmlFileExist(MessagesEsUri, Me.Resources)

            ' Check or not the next PreInit process
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Creates the messages container for Waiting Ok messages
            ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch weEx As WindowsApplicationException

            ' A WindowsApplicationException already carries its error number, so it is rethrown
            ' with Throw, which keeps its stack trace; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the class name and the PreInit number, logged,
            ' and thrown; the Finally block still runs first.
            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                                                    & Me.GetType.ToString, ex)
            moEx.ErrorNumber = CInt(enuExceptionNumber.AU2x599004_PreInit_Error)
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw moEx

        Finally

            moCommon = Nothing

        End Try

        ' Reached only when every check returned Ok, so the base PreInit gets the last word on the
        ' ready state.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState

        Dim moCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos

        Try
            oFolderInfos = New FolderInfos
            ' The source is the "Anims" folder under SourceFilePath; the destination is the
            ' Var_MES_Reference subfolder under the unit path that Paths returns for these
            ' resources.
            oFolderInfos.SourceFolder = System.IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            oFolderInfos.DestinationFolder = System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))
            ' Only one source and destination file pair is registered, and both names come from
            ' resources.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' After the copy, the extraction reads the zip from the source folder, not from the
            ' copy, and writes into the destination folder. The container then points at the page
            ' under the same URL that PreInit checked.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copy the zip file into the AU questions/reponses folder
            FileSystem.FileCopy(oFolderInfos, False)

            ' Extract the html file from the zip file
            FileSystem.ExtractFile(System.IO.Path.Combine(oFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), oFolderInfos.DestinationFolder, True)

            ' Load the global messages into the html container
            ApplicationManager.HtmlContainer.SetContentPath(moCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                              Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            moEx.ErrorNumber = CInt(enuExceptionNumber.AU2x599004_Init_Error)
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw moEx

        Finally

            ' Clears the locals whether or not the copy or the extraction threw.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            moCommon = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' testSave is set before FinalTasks runs, so FinalTasks sees False on every
            ' InitComplete call.
            My.Component.InitComplete.testSave = False
            Dim oReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Check or not the next InitComplete process
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' This early return skips the trailing FinTrace, so it closes the trace itself.
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            moEx.ErrorNumber = CInt(enuExceptionNumber.AU2x599004_InitComplete_Error)
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw moEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Adds no checks of its own; the outcome is whatever the base PreTest returns.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


        Catch weEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                                                                    & Me.GetType.ToString, ex)
            moEx.ErrorNumber = CInt(enuExceptionNumber.AU2x599004_PreTest_Error)
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw moEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' result is ByRef and replaced on entry, so the caller's earlier object is dropped
            ' even if a later read from the page throws.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The Bravo variable is converted with CBool, so the score is all or nothing. For
            ' example, "true" gives 100 and "false" gives 0. A value CBool cannot convert throws
            ' and is wrapped as a Test error.
            result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' NoCheck is read on every call but only picks the message when the score is 0.
            Dim bIsResponseInverse As Boolean = CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            ' For example, if Bravo is false and NoCheck is true, the ItemsNotChecked list is
            ' encoded and combined with Html_Response_A_MES. If NoCheck is false,
            ' Html_Response_B_MES is used instead.
            If result.Score = 100 Then
                ' The item list is HTML-encoded before CreateMESItems inserts it, so item text
                ' cannot change the message markup. A Nothing value from the page makes ToString
                ' throw, and that error is wrapped as a Test error.
                Dim sListItems As String = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(sListItems))
            Else
                Dim sListItems As String = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                If bIsResponseInverse Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sListItems))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sListItems))
                End If
            End If
        Catch weEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                & Me.GetType.ToString, ex)
            moEx.ErrorNumber = CInt(enuExceptionNumber.AU2x599004_Test_Error)
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw moEx

        End Try

        ' Without an exception, Test always reports Ok and does not call the base Test; the
        ' outcome travels only in result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'The folders cannot be deleted unless the AU isn't completed
            Dim moCommon As New Tools.Common
            ' If DeleteComplete returns False, the method returns ShowDialogAndWaitForManualAction
            ' carrying the warning box contents. The base TestComplete is not called on that path,
            ' and the HTML container is left open.
            If moCommon.DeleteComplete(Me.Paths(Me.Resources)) = False Then

                Dim moMessageBox As New MessageBoxContent
                ' Display msgbox to warn user to reopen AU file
                With moMessageBox

                    .Message = Me.Resources.GetStringValue("General_Message_AO")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, moMessageBox)
            Else
                ' The container is closed only after the unit folder has been deleted.
                ApplicationManager.CloseHtmlContainer()
            End If

        Catch weEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                & Me.GetType.ToString, ex)
            moEx.ErrorNumber = CInt(enuExceptionNumber.AU2x599004_TestComplete_Error)
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw moEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after a successful delete and close.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
