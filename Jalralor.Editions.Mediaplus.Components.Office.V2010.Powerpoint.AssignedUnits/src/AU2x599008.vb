' Runs one HTML-type assigned unit through the lifecycle PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, with the HTML container in ApplicationManager as the shared state.
' PreInit checks the resources and the HTML file's URL, then initialises the container. Init
' copies and extracts the unit's files into the personal folder and points the container at them.
' Test reads variables from the hosted "flash" element to score the answer and build the message,
' and TestComplete removes the personal folder and closes the container. Each phase passes
' WindowsApplicationException through unchanged and wraps any other error with its own error
' number.
Imports System.IO
Imports System.IO.Path

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component




Friend Class AU2x599008
    Inherits AssignedUnitModel


#Region "Champs privés"

    ''' <summary>
    ''' The first value is set explicitly and each later one adds one, so Init_Error is 2214905 and
    ''' TestComplete_Error is 2214909; the number on a wrapped exception therefore tells which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x599008_PreInit_Error = 2214904
        AU2x599008_Init_Error
        AU2x599008_InitComplete_Error
        AU2x599008_PreTest_Error
        AU2x599008_Test_Error
        AU2x599008_TestComplete_Error
    End Enum

#End Region


#Region "Propriétés"

    ''' <summary>
    ''' Reports Html, matching the HTML container that PreInit and Init prepare.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Declared Shadows, so Me.Paths inside this class uses this accessor over the pioPaths field,
    ''' while code holding the object as AssignedUnitModel reaches the base member instead.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes cycle de la classe"

    ''' <summary>
    ''' Returns the first non-Ok state from the resource check or the file existence check; only
    ''' when both are Ok does it initialise the container and return the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim local As New AssignedUnits.Tools.Common
        Dim vioResourceCheck As AssignedUnit.ReadyState, vstrResourceFile As String, pioResourceInit As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Le fichier du Flash déclarée dans le .manifest est absent du mediaPlus
            vioResourceCheck = My.Component.PreInit.initAU(Me.Resources)
            If vioResourceCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return vioResourceCheck

            ' The URL joins the base animated-unit URI, the Var_MES_Reference folder and the HTML
            ' file name; Init builds the same three-part URL for SetContentPath.
            vstrResourceFile = local.CombineUrl(DirectCast(Me.Paths, Component.Paths).BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName_MES"))
            pioResourceInit = My.Component.PreInit.IsHtmlFileExist(vstrResourceFile, Me.Resources)

            If pioResourceInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return pioResourceInit

            'Pre initialisation de l'HtmlContainer.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as is, so an error number set deeper down
            ' is not replaced by this phase's number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            'Durant la phase de pré - initialisation de la classe
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)

            ' Only non-application exceptions reach here, wrapped with the original as inner
            ' exception and tagged with the PreInit number.
            ex2.ErrorNumber = enuExceptionNumber.AU2x599008_PreInit_Error
            Trace.TraceError("Error : " + ex2.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        Finally
            ' Finally also runs on the early returns above, not only on success or error.
            local = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Uses the HtmlContainer that PreInit initialised, so PreInit must have succeeded first.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim local As New AssignedUnits.Tools.Common
        Dim fold As FolderInfos, file As FileInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            fold = New FolderInfos()
            ' Path.Combine adds the fixed subfolder, e.g. a SourceFilePath of C:\src gives
            ' C:\src\Anims.
            fold.SourceFolder = Combine(Me.Paths.SourceFilePath, "Anims")
            fold.DestinationFolder = Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ' Only one source and destination name pair is queued, read from the _1 resource keys.
            file = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fold.FileInfosList.Add(file)

            FileSystem.FileCopy(fold, False)
            ' The extract reads the same File_SourceName_1 file from the source folder that the
            ' copy above used and writes into the same destination folder.
            FileSystem.ExtractFile(IO.Path.Combine(fold.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), fold.DestinationFolder, True)

            'Initialisation de l'HTML Container
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(local.CombineUrl(DirectCast(Me.Paths, Component.Paths).BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'Durant la phase d'initialisation de la classe.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)

            ex2.ErrorNumber = enuExceptionNumber.AU2x599008_Init_Error
            Trace.TraceError("Error : " + ex2.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            fold = Nothing
            file = Nothing
            local = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim vioResultInit As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' testSave is reset before FinalTasks runs, so FinalTasks always sees it as False
            ' here.
            My.Component.InitComplete.testSave = False
            vioResultInit = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' On a single-line If the colon keeps both statements inside the If, so the trace end
            ' and the early return happen only for a non-Ok state.
            If vioResultInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Return vioResultInit

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Durant la phase d'initialisation de la classe.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)

            ex2.ErrorNumber = enuExceptionNumber.AU2x599008_InitComplete_Error
            Trace.TraceError("Error : " + ex2.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' The Try body is empty, so neither catch can fire and the method always returns the base
    ''' PreTest result.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'Durant la phase de pré-test
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x599008_PreTest_Error
            Trace.TraceError("Error : " + ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Score and message come only from variables read off the "flash" element, with no local
    ''' checking of the answer.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim blnNoCheck As Boolean, strItemsProperties As String

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Because result is ByRef, the caller's variable holds this new object even if a later
            ' read throws.
            result = New Result()

            ' CBool turns the returned value into the score, e.g. "true" gives 100 and "false"
            ' gives 0; a value CBool cannot convert throws and is reported as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' NoCheck is read on every call but only affects the message when the score is 0.
            blnNoCheck = CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))

            If result.Score = 100 Then
                ' A null return makes ToString throw, which is reported as Test_Error; like
                ' the other branches, this string is passed through HtmlEncode.
                strItemsProperties = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(strItemsProperties))
            Else
                ' On a score of 0, ItemsNotChecked is listed, and NoCheck chooses between the A
                ' and B response texts.
                strItemsProperties = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString
                If blnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strItemsProperties))
                Else

                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strItemsProperties))

                End If
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'Durant la phase du test.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)

            ex2.ErrorNumber = enuExceptionNumber.AU2x599008_Test_Error
            Trace.TraceError("Error : " + ex2.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        End Try

        ' Success returns a fresh Ok state rather than the base Test result.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' If the personal folder cannot be fully deleted, the method asks for manual action with a
    ''' warning box and leaves the container open; otherwise it closes the container and returns the
    ''' base result.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' The message box is built up front but is only filled and returned when the deletion
        ' fails.
        Dim local As AssignedUnits.Tools.Common, pioFileExist As Boolean, MessBox As New MessageBoxContent

        local = New AssignedUnits.Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Supression des fichier sources
            pioFileExist = local.DeleteComplete(Me.Paths.FullPersonalPath(Me.Resources))

            ' A False from DeleteComplete is treated as files still present under the personal
            ' path.
            If pioFileExist = False Then

                With MessBox
                    .Message = Me.Resources.GetStringValue("General_Message_AO")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning

                End With

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' This state carries the message box so the caller can show it and wait, and the
                ' CloseHtmlContainer call below is skipped on this path.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, MessBox)

            End If

            ' The container is closed only after the personal folder was removed.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Durant la phase du testcomplete.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)

            ex2.ErrorNumber = enuExceptionNumber.AU2x599008_TestComplete_Error
            Trace.TraceError("Error : " + ex2.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
