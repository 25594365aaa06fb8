' Runs one HTML-type assigned unit that shows an animated exercise in a shared HTML container,
' then scores it by reading variables from the page. PreInit checks that the page exists and
' creates the container. Init copies and extracts the animation files into the personal folder and
' points the container at the page. Test reads the page's "flash" variables to build the score and
' message. TestComplete deletes the personal folder and then closes the container. Each phase
' traces entry and exit, and on success hands back the base class result.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component

''' <summary>
''' The lifecycle overrides work the same way: a non-Ok state returned early skips the base method,
''' and only a run without errors falls through to the base result.
''' </summary>
Friend Class AU2x599001
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One code per phase, set on the wrapping exception so that a logged error shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x599001_PreInit_Error = 2214862
        AU2x599001_Init_Error = 2214863
        AU2x599001_InitComplete_Error = 2214864
        AU2x599001_PreTest_Error = 2214865
        AU2x599001_Test_Error = 2214866
        AU2x599001_TestComplete_Error = 2214867
    End Enum

#Region "Propriétés"

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows rather than overrides the base member, yet it reads and writes the base field
    ''' pioPaths directly, so the base class and this class always see the same Paths object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Init"

    ''' <summary>
    ''' Order matters: resources are checked first, then the page file, and the container is created
    ''' only once both return Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim pioCommon As New Tools.Common
        Dim psMESPath As String
        Dim result As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))
        Try
            result = My.Component.PreInit.initAU(Resources)

            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' The page address is the animated-units base URI, plus the reference folder name,
            ' plus the page file name; Init later builds the container path from the same base URI
            ' and reference folder.
            psMESPath = pioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetStringValue("HtmlContainer_FileName_MES"))
            result = My.Component.PreInit.IsHtmlFileExist(psMESPath, Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            ' Init and Test both use ApplicationManager.HtmlContainer, so they depend on this call
            ' having run.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw
        Catch ex As Exception
            Dim pio As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            pio.ErrorNumber = enuExceptionNumber.AU2x599001_PreInit_Error
            Trace.TraceError("Error : " & pio.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw pio
        Finally
            ' The Finally block also runs on the early returns above.
            pioCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pioFolderInfos As FolderInfos
        Dim pioFileInfos As FileInfos
        Dim pioCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Init))

        Try
            pioFolderInfos = New FolderInfos
            ' Files come from the "Anims" subfolder of the source path and go into a folder named
            ' by the reference value under the personal path, which TestComplete later deletes as
            ' a whole.
            pioFolderInfos.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
            pioFolderInfos.DestinationFolder = IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("Var_MES_Reference"))

            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                         Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            ' The file is copied and then extracted; the extraction reads the original in
            ' SourceFolder, not the copy just made.
            FileSystem.FileCopy(pioFolderInfos, False)
            FileSystem.ExtractFile(IO.Path.Combine(pioFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")),
                                   pioFolderInfos.DestinationFolder, True)

            ' This only works after PreInit's InitHtmlContainer, because the container must
            ' already exist to receive a content path.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(pioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw
        Catch ex As Exception
            Dim pio As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pio.ErrorNumber = enuExceptionNumber.AU2x599001_Init_Error
            Trace.TraceError("Error : " & pio.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw pio
        Finally
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim state As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(InitComplete))
        Try
            ' The shared flag is reset on every InitComplete, before FinalTasks runs with this
            ' unit's resources and paths.
            My.Component.InitComplete.testSave = False

            state = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is passed back as it is, so the base InitComplete
            ' does not run.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw
        Catch ex As Exception
            Dim pio As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pio.ErrorNumber = enuExceptionNumber.AU2x599001_InitComplete_Error
            Trace.TraceError("Error : " & pio.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw pio
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Adds no work of its own beyond tracing and returns the base PreTest state.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw
        Catch ex As Exception
            Dim pio As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            pio.ErrorNumber = enuExceptionNumber.AU2x599001_PreTest_Error
            Trace.TraceError("Error : " & pio.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw pio
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The outcome is carried in the ByRef result, which is replaced with a new object; the
    ''' returned state is Ok whenever no exception occurs, whether the learner passed or failed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim CheckNotDone As Boolean
        Dim ItemsNotChecked As String

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Test))

        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' The page variable is converted with CBool; for example "true" gives a score of 100
            ' and "false" gives 0. A value CBool cannot convert throws, and that error is wrapped
            ' with the Test code.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' NoCheck is only used on a fail, to choose between the two failure messages.
            CheckNotDone = CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            ' On a pass the "ItemsChecked" variable is listed. On a fail the "ItemsNotChecked"
            ' variable is listed. Both are HTML-encoded and stored in ItemsNotChecked.
            If result.Score = 100 Then
                ItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
            Else
                ItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString

                ' When NoCheck is true, response A is used; otherwise response B. Both list the
                ' same unchecked items.
                If CheckNotDone Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw
        Catch ex As Exception
            Dim pio As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            pio.ErrorNumber = enuExceptionNumber.AU2x599001_Test_Error
            Trace.TraceError("Error : " & pio.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw pio
        End Try

        ' Test does not call the base method and returns Ok directly.
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim pioMessageBoxContent As New MessageBoxContent
        Dim pioCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))

        Try
            ' If the personal folder cannot be fully deleted, the unit asks the host to show a
            ' warning and wait for manual action. The container stays open and the base
            ' TestComplete is skipped.
            If Not pioCommon.DeleteComplete(Paths.FullPersonalPath(Resources)) Then
                With pioMessageBoxContent
                    .Message = Resources.GetStringValue("General_Message_AO")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete), NameOf(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction))
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, pioMessageBoxContent)
            End If

            ' The container is closed only after the delete succeeds, so a failed delete leaves it
            ' available while the user acts.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw
        Catch ex As Exception
            Dim pio As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            pio.ErrorNumber = enuExceptionNumber.AU2x599001_TestComplete_Error
            Trace.TraceError("Error : " & pio.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw pio
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
