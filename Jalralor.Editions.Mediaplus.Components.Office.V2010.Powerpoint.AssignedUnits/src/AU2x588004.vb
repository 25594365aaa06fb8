' Implements an HTML-type assigned unit that runs a fixed lifecycle of PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each overriding the base model. PreInit checks
' resources and that the HTML file under the animated-units base URI exists, then prepares the
' HTML container. Init loads that same file into the container. Test reads a "Bravo" variable from
' the "flash" element and scores 100 or 0, and TestComplete closes the container.
' ApplicationManager.HtmlContainer is shared state, so Init and Test depend on PreInit having run
' first, and TestComplete must come last.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Friend Class AU2x588004 : Inherits AssignedUnitModel

#Region "Declaration of the enumeration of all the exceptions thrown !"
    ''' <summary>
    ''' The first member is fixed at 2214766 and each later member adds one in declaration order, so
    ''' PreInit_Error is 2214766, Test_Error is 2214770 and TestComplete_Error is 2214771; the
    ''' number on a thrown exception therefore identifies the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x588004_PreInit_Error = 2214766
        AU2x588004_Init_Error
        AU2x588004_InitComplete_Error
        AU2x588004_PreTest_Error
        AU2x588004_Test_Error
        AU2x588004_TestComplete_Error
    End Enum
#End Region

#Region "Methods / Functions"
    ''' <summary>
    ''' Assigned unit GUID readonly property;
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' In VB, Nothing for the Guid structure gives the structure's default value, not a
            ' null reference.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The assigned unit type (Html, ClassicWithSco, ClassicWithAicc, WebWithSco, WebWithAicc)
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            ' Html matches how every phase works: the unit is shown and scored through
            ' ApplicationManager's HTML container.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Allow to get the paths shared component where it's present all the functions and paths property;
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Wraps the inherited PioPaths field. If that field holds an object of another type,
            ' the cast fails, and inside a phase's Try that failure is wrapped like any unexpected
            ' error.
            Return CType(PioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            PioPaths = Value
        End Set
    End Property

#Region "Testability elements"
#Region "ReadyStates creation"
    ''' <summary>
    ''' Make the pre - initialization tasks of the assigned unit;
    ''' </summary>
    ''' <returns>ReadyState object for each way of the function</returns>
    Public Overrides Function PreInit() As ReadyState
        Dim PioTools As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Resources are validated first. A non-Ok result is returned as is, so the base
            ' PreInit is skipped and no container is prepared.
            Dim PioReadyState As ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If PioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PioReadyState
            End If
            ' The path joins three parts: the base animated-units URI, the Var_AnimComp_Reference
            ' resource and the HtmlContainer_FileName resource. Init rebuilds the identical path,
            ' so a change here must be made there too.
            Dim afile As String = PioTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
              Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
              Me.Resources.GetStringValue("HtmlContainer_FileName"))
            ' A missing file stops the unit here, with the same early return as the resource
            ' check.
            PioReadyState = My.Component.PreInit.IsHtmlFileExist(afile, Me.Resources)
            If PioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PioReadyState
            End If
            ' The container prepared here is the one Init fills, Test queries and TestComplete
            ' closes.
            ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged with its original stack.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase's number and kept as the inner
            ' exception. Each path closes its trace before leaving.
            Dim PioException As New WindowsApplicationException(String.Concat( _
               "Une erreur est survenue durant la phase de pré - initialisation de la classe : ", _
                Me.GetType.ToString), ex)
            PioException.ErrorNumber = enuExceptionNumber.AU2x588004_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", PioException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw PioException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after both checks pass and the container is prepared.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Make the initialization tasks of the assigned unit;
    ''' </summary>
    ''' <returns>ReadyState object for each way of the function</returns>
    Public Overrides Function Init() As ReadyState
        Dim PioTools As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                ' Relies on the container that PreInit prepared and points it at the same file
                ' PreInit checked.
                ApplicationManager.HtmlContainer.SetContentPath( _
                  PioTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                   Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
                   Me.Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim PioException As New WindowsApplicationException(String.Concat( _
                  "Une erreur est survenue durant la phase d'initialisation de la classe : ", _
                   Me.GetType.ToString), ex)
                PioException.ErrorNumber = enuExceptionNumber.AU2x588004_Init_Error
                Trace.TraceError(String.Concat("Error : ", PioException.ToString))
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw PioException
            End Try
        Finally
            ' The Finally runs after the inner handlers have wrapped or rethrown, so the reference
            ' is released on every path.
            PioTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' At last, this method make the final tasks of the assigned instance;
    ''' </summary>
    ''' <returns>ReadyState object for each way of the function</returns>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim PioReadyState As ReadyState
            ' testSave is reached through the type name, so it is shared. It is cleared on every
            ' InitComplete before FinalTasks is called rather than left from an earlier run.
            My.Component.InitComplete.testSave = False
            ' FinalTasks gets the same resources and typed Paths used elsewhere. A non-Ok result
            ' is returned instead of the base InitComplete.
            PioReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If PioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return PioReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim PioException As New WindowsApplicationException(String.Concat( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : ", _
                Me.GetType.ToString), ex)
            ' The message text matches Init's, so only this error number tells the two phases
            ' apart.
            PioException.ErrorNumber = enuExceptionNumber.AU2x588004_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", PioException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw PioException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Make the pre - test tasks of the assigned unit;
    ''' </summary>
    ''' <returns>ReadyState object for each way of the function</returns>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The Try has no body, so this phase only traces and returns the base PreTest result.
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim PioException As New WindowsApplicationException(String.Concat( _
           "Une erreur est survenue durant la phase de pré-test de la classe : ", _
            Me.GetType.ToString), ex)
            PioException.ErrorNumber = enuExceptionNumber.AU2x588004_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", PioException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw PioException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Execute test assigned unit;
    ''' </summary>
    ''' <param name="result">Result containing the Score and the answer message;</param>
    ''' <returns>ReadyState object for each way of the function</returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' result is ByRef, so the caller's variable is replaced with a new Result rather than
            ' an existing one being filled.
            result = New Result
            ' The container value is converted to Boolean. For example, a returned "True" gives a
            ' Score of 100 and a returned "False" gives 0. A value that cannot be converted raises
            ' an error that is wrapped with Test_Error.
            result.Score = If(CType(ApplicationManager.HtmlContainer.InvokeMember( _
                       "flash", "GetVariable", "Bravo"), Boolean), 100, 0)
            ' The message follows the score alone. Both texts come from GetBaseStringValue, not
            ' GetStringValue as in the other phases.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim PioException As New WindowsApplicationException(String.Concat( _
           "Une erreur est survenue durant la phase du test de la classe : ", _
            Me.GetType.ToString), ex)
            PioException.ErrorNumber = enuExceptionNumber.AU2x588004_Test_Error
            Trace.TraceError(String.Concat("Error : ", PioException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw PioException
        End Try
        ' Unlike the other phases, the success trace here adds "Ok", and a new Ok ReadyState is
        ' returned without calling the base Test.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Make the after - test tasks of the assigned unit;
    ''' </summary>
    ''' <returns>ReadyState object for each way of the function</returns>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the shared container. This is the last phase, so nothing may use
            ' ApplicationManager.HtmlContainer after it.
            ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim PioException As New WindowsApplicationException(String.Concat( _
          "Une erreur est survenue durant la phase du testcomplete de la classe : ", _
           Me.GetType.ToString), ex)
            PioException.ErrorNumber = enuExceptionNumber.AU2x588004_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", PioException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw PioException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region
End Class
