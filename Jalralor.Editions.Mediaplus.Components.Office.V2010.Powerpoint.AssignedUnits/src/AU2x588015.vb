' Runs an animated unit hosted in an HTML container through the lifecycle phases of the base
' model, in the order PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks
' the unit's resources, checks that the container file exists at a URL built from the animated
' base URI, a reference resource and a file name, and then creates the container. Init points that
' container at the same URL, Test reads a variable from the loaded content to score the learner,
' and TestComplete closes the container. The container held by My.Component.ApplicationManager is
' shared state, so PreInit must have created it before the later phases use it. Every phase
' rethrows a WindowsApplicationException unchanged and wraps any other exception with its own
' error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Diagnostics
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x588015
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers, one per phase. Only the first value is set, and each later member is one
    ''' higher, so Init_Error is 2214839 and TestComplete_Error is 2214843.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588015_PreInit_Error = 2214838
        AU2x588015_Init_Error
        AU2x588015_InitComplete_Error
        AU2x588015_PreTest_Error
        AU2x588015_Test_Error
        AU2x588015_TestComplete_Error
    End Enum

#Region " Properties "

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Reports this unit as the HTML kind, which matches the HTML container that the
            ' lifecycle methods drive.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives the base paths object the type Component.Paths so that BaseAnimatedAusUri can be
    ''' reached. CType throws InvalidCastException if the base holds an object of another type, and
    ''' it passes Nothing through unchanged.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lpioCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The resource check runs first. A state other than Ok goes back to the caller
            ' unchanged, which skips both the file check and the creation of the container.
            Dim lpioState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(MyBase.Resources)
            If lpioState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return lpioState
            End If
            ' The URL is built from three parts. Init rebuilds the same combination, so the two
            ' must stay in step, or the file that was checked here will not be the one that is
            ' loaded.
            Dim lpioFullPath As String = lpioCommon.CombineUrl _
                (Me.Paths.BaseAnimatedAusUri, MyBase.Resources.GetStringValue("Var_AnimComp_Reference"), _
                MyBase.Resources.GetStringValue("HtmlContainer_FileName"))
            lpioState = My.Component.PreInit.IsHtmlFileExist _
                (lpioFullPath, MyBase.Resources)
            If lpioState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lpioState
            End If
            ' Creates the container and titles it from the resources. Init, Test and TestComplete
            ' all act on this instance.
            My.Component.ApplicationManager.InitHtmlContainer(MyBase.Resources.Title)
        Catch lpiExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace. An exception that was already wrapped
            ' therefore passes up once, without a second layer.
            Throw
        Catch ex As System.Exception
            ' Any other failure is wrapped with the original as its inner exception and tagged
            ' with this phase's number before it is logged.
            Dim lpioExc As New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lpioExc.ErrorNumber = enuexceptionnumber.AU2x588015_PreInit_Error
            Trace.TraceError("Error : " & lpioExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lpioExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after both checks have passed and the container exists.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lpioCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The inner Try does the wrapping. The outer Finally drops the helper reference
            ' whether or not an exception escapes.
            Try
                ' Loads the same URL whose file PreInit checked for.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath _
                (lpioCommon.CombineUrl _
                (Me.Paths.BaseAnimatedAusUri, MyBase.Resources.GetStringValue("Var_AnimComp_Reference"), _
                MyBase.Resources.GetStringValue("HtmlContainer_FileName")))
            Catch lpiExc As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As System.Exception
                Dim lpioExc As New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                lpioExc.ErrorNumber = enuexceptionnumber.AU2x588015_Init_Error
                Trace.TraceError("Error : " & lpioExc.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw lpioExc
            End Try
        Finally
            lpioCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The flag is cleared before FinalTasks runs, and FinalTasks then receives the
            ' resources and the typed paths.
            My.Component.InitComplete.testSave = False
            Dim lpioState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks _
                (MyBase.Resources, Me.Paths)
            ' A state other than Ok from FinalTasks is returned directly, which skips the base
            ' InitComplete.
            If lpioState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lpioState
            End If
        Catch lpiExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim lpioExc As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lpioExc.ErrorNumber = enuexceptionnumber.AU2x588015_InitComplete_Error
            Trace.TraceError("Error : " & lpioExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lpioExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch lpiExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim lpioExc As New Common.Exceptions.WindowsApplicationException _
               ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lpioExc.ErrorNumber = enuexceptionnumber.AU2x588015_PreTest_Error
            Trace.TraceError("Error : " & lpioExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lpioExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Because result is ByRef, the new object replaces whatever the caller passed in. The
            ' caller gets the score through this argument, while the return value carries only the
            ' state.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Calls GetVariable on the "flash" element with "Bravo" and converts the answer with
            ' CBool. True gives 100 and False gives 0, with nothing in between. A value that CBool
            ' cannot convert throws, and the generic catch wraps it with Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' A score of 0 selects the response message, and 100 selects the well-done message.
            ' Both come from the base resources.
            If result.Score = 0 Then
                result.Message = MyBase.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = MyBase.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch lpiExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim lpioExc As New Common.Exceptions.WindowsApplicationException _
               ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lpioExc.ErrorNumber = enuexceptionnumber.AU2x588015_Test_Error
            Trace.TraceError("Error : " & lpioExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lpioExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns a new Ok state rather than the base Test result, so any failure in this phase
        ' reaches the caller only as an exception.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState _
                (Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container opened in PreInit. After this, Test can no longer read from the
            ' content.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch lpiExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim lpioExc As New Common.Exceptions.WindowsApplicationException _
               ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lpioExc.ErrorNumber = enuexceptionnumber.AU2x588015_TestComplete_Error
            Trace.TraceError("Error : " & lpioExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lpioExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

End Class
