' Runs one HTML-based assigned unit through the plug-in lifecycle. Each step overrides the base
' model and calls the base version only when it finishes without an early return. PreInit checks
' the unit's resources and that the container page exists, then sets up the HTML container. Init
' copies and extracts the animation file and points the container at the page. Test reads
' variables from the embedded flash object to build a score and an HTML message, and TestComplete
' deletes the unit's files and closes the container. In each step, a WindowsApplicationException
' is rethrown unchanged and any other exception is wrapped with that step's enuExceptionNumber
' value.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports CompT = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports V1 = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' Resources and Paths supply every name and folder the steps use. The Var_MES_Reference value
''' names both the destination folder in Init and a segment of the page URL in PreInit and Init, so
''' the files land where the container looks for the page.
''' </summary>
Friend Class AU2x599003
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Backed by the pioPaths field, which is not declared in this class. PreInit reads
    ''' BaseAnimatedAusUri through it first, so if it is Nothing, the first step throws and the
    ''' error is wrapped as PreInit_Error.
    ''' </summary>
    Protected Property Paths() As Office.V2010.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Office.V2010.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommon As New AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim monInitAuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' Any state other than Ok stops the step here, before the page
            ' path is built.
            If monInitAuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return monInitAuReadyState
            End If

            ' Builds the page URL from the animated-units base URI, the reference folder name and
            ' the container file name. Init later builds the same URL, but reads the file name
            ' through GetBaseStringValue instead of GetStringValue.
            Dim strHtmlFile As String = objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), _
                                                             Me.Resources.GetStringValue("HtmlContainer_FileName_MES"))

            ' A missing page returns the helper's non-Ok state as is, so the container is never
            ' set up for a unit without its page.
            Dim monReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(strHtmlFile, Me.Resources)
            If monReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return monReadyState
            End If
            ' Reached only when both checks are Ok. Init, Test and TestComplete all work through
            ' the container set up here.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch expWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch expException As Exception
            ' Any other failure, including a null Paths or Resources, is wrapped with the PreInit
            ' number and the original exception as the inner one.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, expException)
            exp.ErrorNumber = enuExceptionNumber.AU2x599003_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        Finally
            objCommon = Nothing
        End Try

        ' The end trace and base PreInit run only when neither check returned early and nothing
        ' threw.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommon As New AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim objFolderInfos As CompT.FolderInfos
        Dim objFileInfoAnimAus1 As CompT.FileInfos
        Try
            objFolderInfos = New CompT.FolderInfos()

            ' For example, with SourceFilePath "C:\Src" and Var_MES_Reference "R1", the file is
            ' read from C:\Src\Anims and written to the R1 folder under the path that Paths
            ' returns for these resources.
            objFolderInfos.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            objFolderInfos.DestinationFolder = IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))
            ' Only one entry is listed, so exactly one file is copied, renamed from its source
            ' name to its destination name.
            objFileInfoAnimAus1 = New CompT.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            objFolderInfos.FileInfosList.Add(objFileInfoAnimAus1)

            CompT.FileSystem.FileCopy(objFolderInfos, False)

            ' Extraction reads the source file under Anims, not the renamed copy, and unpacks into
            ' the same destination folder that the page URL points into.
            CompT.FileSystem.ExtractFile(IO.Path.Combine(objFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), objFolderInfos.DestinationFolder, True)

            ' Points the container, set up in PreInit, at the page inside the folder just filled.
            ' The file name here comes from GetBaseStringValue.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))
        Catch expWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch expException As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, expException)
            exp.ErrorNumber = enuExceptionNumber.AU2x599003_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally
            ' The Finally block clears the locals on every exit path, including the rethrows.
            objFolderInfos = Nothing
            objFileInfoAnimAus1 = Nothing
            objCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' testSave is set to False on every call before FinalTasks, so FinalTasks always
            ' starts from a cleared flag.
            My.Component.InitComplete.testSave = False
            ' FinalTasks receives the same Resources and Paths as the earlier steps. A non-Ok
            ' result is returned with its own end trace and skips the base InitComplete.
            Dim monFinalTasksReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If monFinalTasksReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return monFinalTasksReadyState
            End If

        Catch expWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch expException As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, expException)
            exp.ErrorNumber = enuExceptionNumber.AU2x599003_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The Try block is empty, so this step only traces and returns the base PreTest.
        Try

        Catch expWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch expException As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, expException)
            exp.ErrorNumber = enuExceptionNumber.AU2x599003_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#Region "Test"
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' result is ByRef, so the caller gets this new Result while the return value carries
            ' only the ReadyState.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' Bravo goes through CBool: "true" gives Score 100 and "false" gives 0. A value that
            ' CBool cannot convert throws and is wrapped as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' NoCheck is read on every call but only matters when the score is 0.
            Dim isWithCheck As Boolean = CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
            If result.Score = 100 Then
                ' On success, the message lists ItemsChecked. Every item list is HTML-encoded
                ' before CreateMESItems puts it into the resource template.
                Dim itemsWellChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(itemsWellChecked))
            Else
                Dim itemsBadChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                ' The flag picks one of two failure templates, both filled with ItemsNotChecked.
                ' For example, NoCheck "true" gives Html_Response_A_MES, and "false" gives
                ' Html_Response_B_MES.
                If isWithCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(itemsBadChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(itemsBadChecked))
                End If
            End If
        Catch expWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch expException As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, expException)
            exp.ErrorNumber = enuExceptionNumber.AU2x599003_Test_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test always returns Ok when no exception occurs, whatever the
        ' score.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "TestComplete"
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The message box content is filled and returned only when the delete fails.
        Dim objMessageBoxContent As New V1.Forms.MessageBoxContent
        Dim objCommon As New AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When cleanup fails, this step returns ShowDialogAndWaitForManualAction with a warning box and skips
            ' the base TestComplete. The HTML container stays open, because it is closed only
            ' after a successful delete.
            If objCommon.DeleteComplete(Me.Paths(Me.Resources)) = False Then
                With objMessageBoxContent
                    .Message = Me.Resources.GetStringValue("General_Message_AO")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, objMessageBoxContent)
            Else
                ' The container is closed only after a successful delete, and the step then falls
                ' through to the base TestComplete.
                My.Component.ApplicationManager.CloseHtmlContainer()
            End If
        Catch expWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch expException As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, expException)
            exp.ErrorNumber = enuExceptionNumber.AU2x599003_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Enum"
    ''' <summary>
    ''' Holds one number per lifecycle step, with consecutive values. Each value is assigned only in
    ''' its step's generic Exception handler and never to a WindowsApplicationException that is
    ''' rethrown.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x599003_PreInit_Error = 2214874
        AU2x599003_Init_Error = 2214875
        AU2x599003_InitComplete_Error = 2214876
        AU2x599003_PreTest_Error = 2214877
        AU2x599003_Test_Error = 2214878
        AU2x599003_TestComplete_Error = 2214879
    End Enum
#End Region

End Class
