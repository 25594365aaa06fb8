' Runs an HTML-based assigned unit through its PreInit, Init, InitComplete, PreTest, Test and
' TestComplete phases, driving the HTML container held by My.Component.ApplicationManager. PreInit
' builds the container file URL from Paths.BaseAnimatedAusUri and two resource strings, checks
' that the file exists and initializes the container with the resource title. Init loads that same
' URL into the container, Test reads a variable from it to score 0 or 100, and TestComplete closes
' it, so the phases must run in order. Each phase brackets its work with DebutTrace/FinTrace,
' rethrows WindowsApplicationException unchanged and wraps any other exception with a
' phase-specific error number.
Imports System
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Friend Class AU2x588008
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per lifecycle phase, so a logged error
    ''' identifies which phase of this class failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588008_PreInit_Error = 2214790
        AU2x588008_Init_Error = 2214791
        AU2x588008_InitComplete_Error = 2214792
        AU2x588008_PreTest_Error = 2214793
        AU2x588008_Test_Error = 2214794
        AU2x588008_TestComplete_Error = 2214795
    End Enum

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' The parameterless constructor is used rather than Guid.NewGuid, so every call returns an
    ''' equal value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' The base field pioPaths is cast on every read; if it holds another type, CType throws
    ''' InvalidCastException, which the phase catch blocks wrap with their own error number.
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

        Dim lioCommon As New Tools.Common
        Dim lsFileName As String

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            ' Common unit setup runs first; a non-Ok state is returned as is and the HTML checks
            ' are skipped.
            Dim lioReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If (lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return lioReadyState
            End If

            ' The URL is the base URI combined with the reference and file name segments; Init
            ' rebuilds the identical expression, so both must change together.
            lsFileName = lioCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})

            ' If the file check fails, the container is never initialized and the base PreInit is
            ' not called.
            lioReadyState = My.Component.PreInit.IsHtmlFileExist(lsFileName, Resources)

            If (lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return lioReadyState
            End If

            ' Reached only when both readiness checks returned Ok.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim toEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            toEx.ErrorNumber = enuexceptionnumber.AU2x588008_PreInit_Error
            Trace.TraceError("Error : " & toEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw toEx
        End Try
        ' The base PreInit result is returned only after every step above succeeded.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim lioCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' The inner Try wraps errors, while the outer Finally releases lioCommon whether the
            ' path was set or an exception escaped.
            Try

                ' Depends on the HtmlContainer created in PreInit; the content path is recomputed
                ' here rather than stored from PreInit.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(lioCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim toEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                toEx.ErrorNumber = enuexceptionnumber.AU2x588008_Init_Error
                Trace.TraceError("Error : " & toEx.ToString)
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw toEx
            End Try
        Finally
            lioCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            ' testSave is cleared before FinalTasks runs, which receives the resources and the
            ' cast Paths.
            My.Component.InitComplete.testSave = False
            Dim lioReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            ' A non-Ok result from FinalTasks is returned directly, skipping the base
            ' InitComplete.
            If (lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return lioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, so only the error number tells the two phases
            ' apart.
            Dim toEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            toEx.ErrorNumber = enuexceptionnumber.AU2x588008_InitComplete_Error
            Trace.TraceError("Error : " & toEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw toEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        ' The Try block is empty; PreTest only traces and defers to the base PreTest.
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim toEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            toEx.ErrorNumber = enuexceptionnumber.AU2x588008_PreTest_Error
            Trace.TraceError("Error : " & toEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw toEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Because result is ByRef, the caller's variable is replaced here, before scoring,
            ' even if the member call below throws.
            result = New AssignedUnit.Result()
            ' The container's "flash" member is asked for the "Bravo" variable and the reply
            ' converted to Boolean: True gives a score of 100, False gives 0, and a reply that
            ' cannot convert throws and is wrapped as a Test error.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"}), [Boolean]), 100, 0)

            ' Score can only be 0 or 100 here, so the Else branch is the 100 case.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim toEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            toEx.ErrorNumber = enuexceptionnumber.AU2x588008_Test_Error
            Trace.TraceError("Error : " & toEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw toEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test does not call the base Test. It reports Ok whenever scoring completes
        ' without an exception.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Closes the container opened in PreInit, so this must run after Test has read its
            ' score.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim toEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            toEx.ErrorNumber = enuexceptionnumber.AU2x588008_TestComplete_Error
            Trace.TraceError("Error : " & toEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw toEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
