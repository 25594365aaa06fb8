' Drives one HTML-based assigned unit through the base class's lifecycle hooks, from PreInit
' through TestComplete. PreInit checks that the container file exists under the animated-units
' base URI and opens the container, Init points the container at that same file, Test reads a flag
' from the loaded page to score 100 or 0, and TestComplete closes the container. Each hook
' brackets its work with start and end traces. Each hook lets a WindowsApplicationException pass
' unchanged and wraps any other exception with a phase-specific error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Class AU3x588012
    Inherits AssignedUnitModel
#Region "Declarations"
    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapping WindowsApplicationException so a
    ''' logged failure can be traced back to the hook that raised it.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU3x588012_PreInit_Error = 2204586
        AU3x588012_Init_Error = 2204587
        AU3x588012_InitComplete_Error = 2204588
        AU3x588012_PreTest_Error = 2204589
        AU3x588012_Test_Error = 2204590
        AU3x588012_TestComplete_Error = 2204591
    End Enum
#End Region

#Region " Attributes "
    ''' <summary>
    ''' Reports the unit kind to the base model as Html, matching the HTML container these hooks
    ''' open and drive.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim lGuid As System.Guid
            Return lGuid
        End Get
    End Property
#End Region

#Region " Properties "
    ''' <summary>
    ''' Shadows the base Paths with a typed view over the shared pioPaths field, so base code and
    ''' this class see the same object; CType raises InvalidCastException if that field holds some
    ''' other Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " Methods "
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lumCommon As New Assignedunits.Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Content URL is the base animated-units URI followed by two resource-supplied
            ' segments, a reference folder and the container file name, joined by CombineUrl.
            Dim lpsuriContentFileFullPath As String = lumCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                 New String() {Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                               Resources.GetStringValue("HtmlContainer_FileName")})
            ' Any state other than Ok is handed straight back to the caller, skipping container
            ' creation and the base PreInit.
            Dim lRsCheck As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(lpsuriContentFileFullPath, Resources)
            If lRsCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The end trace is written on every exit path, including this early return and
                ' each catch, so start and end traces stay paired.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lRsCheck
            End If

            ' Container is created only after the file check passes; Init and Test later use
            ' ApplicationManager.HtmlContainer, so PreInit must run before them.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch E As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other failure is wrapped with the PreInit number and logged through Trace before
            ' being thrown.
            Dim lExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lExc.ErrorNumber = enuexceptionnumber.AU3x588012_PreInit_Error
            Trace.TraceError("Error : " & lExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only reached when the file check is Ok and the container opened, so the base result
        ' decides the final state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lumCommon As New Assignedunits.Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try


            Try
                ' Rebuilds the URL exactly as PreInit does; the two must stay in step or the
                ' container would load a file other than the one checked.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(lumCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                              New String() {Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                            Resources.GetStringValue("HtmlContainer_FileName")}))

            Catch e As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As System.Exception
                Dim lExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                lExc.ErrorNumber = enuexceptionnumber.AU3x588012_Init_Error
                Trace.TraceError("Error : " & lExc.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw lExc
            End Try
        Finally
            ' Runs on success and on a thrown exception alike, releasing the helper before the
            ' trace and return below.
            lumCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Adds no work of its own: it only traces, keeps the shared error handling, and returns the
    ''' base InitComplete result.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch e As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim lExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lExc.ErrorNumber = enuexceptionnumber.AU3x588012_InitComplete_Error
            Trace.TraceError("Error : " & lExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Like InitComplete, only traces and defers to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch e As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim lExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lExc.ErrorNumber = enuexceptionnumber.AU3x588012_PreTest_Error
            Trace.TraceError("Error : " & lExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Replaces the caller's result object outright, so any value passed in through the ByRef
    ''' argument is discarded.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' Reads the page variable Bravo through the flash object; CBool turns a true value
            ' into 100 and false or Nothing into 0, while a string that is not a boolean raises
            ' InvalidCastException, which is wrapped as a Test error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' Message follows the score: 0 gets the response text, 100 the well-done text, both
            ' read from base resources.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch e As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim lExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lExc.ErrorNumber = enuexceptionnumber.AU3x588012_Test_Error
            Trace.TraceError("Error : " & lExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok directly instead of calling the base Test, so the score above is the only
        ' outcome this hook reports.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container opened in PreInit before the base TestComplete runs.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch e As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim lExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lExc.ErrorNumber = enuexceptionnumber.AU3x588012_TestComplete_Error
            Trace.TraceError("Error : " & lExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
