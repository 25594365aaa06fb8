' Runs one HTML-hosted assigned unit through the base class's lifecycle of PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks that the container page exists
' under the animated-units base URI and opens the shared HTML container, Init loads that same page
' into it, Test scores the attempt from a value read from the hosted content, and TestComplete
' closes the container. Init and Test use the container that PreInit opened, so they depend on
' that call order. Every phase writes begin and end trace entries, rethrows
' WindowsApplicationException as it is, and wraps any other exception with a phase-specific error
' number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Friend Class AU3x588008
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, running from 2204616 to 2204621, so a logged number tells which
    ''' phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU3x588008_PreInit_Error = 2204616
        AU3x588008_Init_Error = 2204617
        AU3x588008_InitComplete_Error = 2204618
        AU3x588008_PreTest_Error = 2204619
        AU3x588008_Test_Error = 2204620
        AU3x588008_TestComplete_Error = 2204621
    End Enum
#Region " Properties "

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to cast the inherited pioPaths field to Component.Paths, which
    ''' exposes BaseAnimatedAusUri. If the stored object is another type, CType throws
    ''' InvalidCastException. If nothing was set, Paths returns Nothing and the later member access
    ''' fails, which the callers wrap as their phase error.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region
#Region " Methods "
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim loCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The page URL joins three parts: the base URI, the resource folder reference and the
            ' container file name. Init rebuilds the same expression, so both must change
            ' together.
            Dim lsHtmlFilePath As String = loCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, MyBase.Resources.GetStringValue("Var_AnimComp_Reference"), MyBase.Resources.GetStringValue("HtmlContainer_FileName"))
            Dim lreReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(lsHtmlFilePath, MyBase.Resources)
            ' On any state other than Ok, that state is returned at once, skipping container
            ' creation and the base PreInit. The end trace is written here because the early
            ' return bypasses the one at the end of the method.
            If lreReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lreReadyState
            End If

            ' Opens the shared container under the unit's resource title; Init and Test reach it
            ' through ApplicationManager.HtmlContainer.
            My.Component.ApplicationManager.InitHtmlContainer(MyBase.Resources.Title)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the original as inner
            ' exception, logged through Trace.TraceError, then thrown.
            Dim lNEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lNEx.ErrorNumber = enuexceptionnumber.AU3x588008_PreInit_Error
            Trace.TraceError("Error : " & lNEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lNEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only on success, so the caller gets the base class's ready state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The inner Try holds the error handling, and the outer Finally releases the helper
            ' reference on both the success and the failure paths.
            Try

                My.Component.ApplicationManager.HtmlContainer.SetContentPath(loCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, MyBase.Resources.GetStringValue("Var_AnimComp_Reference"), MyBase.Resources.GetStringValue("HtmlContainer_FileName")))

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim lNEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                lNEx.ErrorNumber = enuexceptionnumber.AU3x588008_Init_Error
                Trace.TraceError("Error : " & lNEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw lNEx
            End Try
        Finally
            loCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lNEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lNEx.ErrorNumber = enuexceptionnumber.AU3x588008_InitComplete_Error
            Trace.TraceError("Error : " & lNEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lNEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' No work of its own, so the result is whatever the base InitComplete returns.
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lNEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lNEx.ErrorNumber = enuexceptionnumber.AU3x588008_PreTest_Error
            Trace.TraceError("Error : " & lNEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lNEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' As with InitComplete, the outcome comes entirely from the base PreTest.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The ByRef argument is always replaced with a fresh Result, whatever the caller
            ' passed in.
            result = New Result
            ' Asks the "flash" element for its "Bravo" variable through GetVariable and converts
            ' the answer with CBool. "True" gives 100 and "False" or Nothing gives 0. A value
            ' CBool cannot convert throws and is wrapped as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' Score can only be 0 or 100 here, so zero picks the response message and anything
            ' else picks the well-done message.
            If result.Score = 0 Then
                result.Message = MyBase.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = MyBase.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lNEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lNEx.ErrorNumber = enuexceptionnumber.AU3x588008_Test_Error
            Trace.TraceError("Error : " & lNEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lNEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok directly instead of calling the base Test, so a completed call always reports
        ' Ok whatever the score.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that PreInit opened. Any failure during closing is wrapped as
            ' TestComplete_Error, and the base TestComplete is not reached.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lNEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lNEx.ErrorNumber = enuexceptionnumber.AU3x588008_TestComplete_Error
            Trace.TraceError("Error : " & lNEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lNEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region
End Class
