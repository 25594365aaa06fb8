' Runs one HTML-based assigned unit through its lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit prepares the resources, checks that the HTML container
' file exists and creates the container. Init loads that same URL into the container, Test scores
' the learner from a value read inside the page, and TestComplete closes the container. The phases
' share Resources, Paths and the application manager's HtmlContainer, so the container must be
' created before Init or Test use it. Each phase passes existing WindowsApplicationException
' errors on unchanged and wraps any other exception with that phase's own error number.
Option Explicit On
Option Strict On

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Common.Exceptions.WindowsApplicationException
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


Friend Class AU2x588003
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Holds one error number per lifecycle phase, each assigned to ErrorNumber only when a phase
    ''' wraps an exception that is not already a WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x588003_PreInit_Error = 2214760
        AU2x588003_Init_Error = 2214761
        AU2x588003_InitComplete_Error = 2214762
        AU2x588003_PreTest_Error = 2214763
        AU2x588003_Test_Error = 2214764
        AU2x588003_TestComplete_Error = 2214765
    End Enum

    Public Overrides ReadOnly Property Type As enuAuType
        Get
            ' Reports this unit to its callers as an HTML unit.
            Return enuAuType.Html
        End Get
    End Property


    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    'Paths object. No path considering the fact that the editor design is to load each AU independantly from the KSource
    ' so it does not manage any Path object neither...
    Protected Shadows Property Paths As Component.Paths
        Get
            ' Because the property is declared Shadows, only calls made through this class see the
            ' Component.Paths typed view. The DirectCast throws InvalidCastException if the
            ' inherited pioPaths field holds some other Paths type, while Nothing passes through
            ' unchanged.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' This tools instance is used only to build the container URL with CombineUrl.
        Dim _objTools As New AssignedUnits.Tools.Common()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim _myReadyState As ReadyState

            ' Resource setup comes first. Any state other than Ok is returned to the caller as it
            ' is, and the file check and container creation are skipped.
            _myReadyState = My.Component.PreInit.initAU(Resources)

            If _myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return _myReadyState
            End If

            'check that htmlFile exists***********************************************************
            Dim _htmlContainerPath = _objTools.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                  Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                  Resources.GetStringValue("HtmlContainer_FileName"))

            ' The URL joins the animated-units base URI, the component reference and the container
            ' file name. Init builds exactly the same three parts, so a change here must also be
            ' made there.
            _myReadyState = My.Component.PreInit.IsHtmlFileExist(_htmlContainerPath, Resources)

            If (_myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return _myReadyState
            End If

            ' The container is created only once the file check has returned Ok. Init and Test
            ' both use the HtmlContainer that this call sets up.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch _WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            ' A plain Throw re-raises the exception with its original stack, so errors that are
            ' already typed are not wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch _exception As Exception
            ' The original exception is kept as the inner exception. The French message names the
            ' phase and the concrete class name.
            Dim _newWindowsApplicationException = New Common.Exceptions.WindowsApplicationException( _
                                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                Me.GetType.ToString, _exception)
            _newWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x588003_PreInit_Error)
            Trace.TraceError("Error : " & _newWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw _newWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The unit's own checks have passed at this point, so the base class's PreInit decides the
        ' final state.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim _objTools As New AssignedUnits.Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' Loads the container page into the container that PreInit created, using the same
            ' combined URL that PreInit checked exists.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(_objTools.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                                 Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                                 Resources.GetStringValue("HtmlContainer_FileName")))
        Catch _WindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch _exception As Exception
            Dim _newWindowsApplicationException = New Common.Exceptions.WindowsApplicationException( _
                                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                Me.GetType.ToString, _exception)
            _newWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x588003_Init_Error)
            Trace.TraceError("Error : " & _newWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw _newWindowsApplicationException
        Finally
            ' Finally runs on both the normal path and the error path, so the tools reference is
            ' released either way.
            _objTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            'No need to save the ksc because no view object are loaded by the AU

            My.Component.InitComplete.testSave = False

            ' The save flag is cleared just before FinalTasks runs. Any non-Ok result is returned
            ' directly and the base InitComplete is not called.
            Dim _result As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If _result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return _result
            End If

        Catch _WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch _exception As Exception
            Dim _newWindowsApplicationException = New Common.Exceptions.WindowsApplicationException( _
                                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                Me.GetType.ToString, _exception)
            _newWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x588003_InitComplete_Error)
            Trace.TraceError("Error : " & _newWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw _newWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' Nothing in this phase can throw on its own. PreTest adds only tracing around the base
        ' PreTest call.
        Try

        Catch _WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch _exception As Exception
            Dim _newWindowsApplicationException = New Common.Exceptions.WindowsApplicationException( _
                     "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                      Me.GetType.ToString, _exception)
            _newWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x588003_PreTest_Error)
            Trace.TraceError("Error : " & _newWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw _newWindowsApplicationException

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Asks the page element named "flash" to run GetVariable with "Bravo" and converts the
            ' answer to Boolean. If it converts to True the score is 100, and if False the score
            ' is 0. An answer that cannot be converted raises an exception, which is wrapped with
            ' the Test error number.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"}), Boolean), 100, 0)
            ' The message depends only on a score of zero. The scoring line gives only 0 or 100,
            ' so 100 always gets the well-done text.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch _WindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch _exception As Exception
            Dim _newWindowsApplicationException = New Common.Exceptions.WindowsApplicationException( _
                            "Une erreur est survenue durant la phase du test de la classe : " & _
                             Me.GetType.ToString, _exception)
            _newWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x588003_Test_Error)
            Trace.TraceError("Error : " & _newWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw _newWindowsApplicationException

        End Try
        ' The Ok tag is written only on the success path, because both catch branches have already
        ' ended the trace and thrown.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' This phase returns a fresh Ok state and does not call the base Test. The caller's ByRef
        ' result has already been replaced by the new Result object.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' The container is closed here, after the score has been read from it in Test. Any
            ' HtmlContainer use after this phase would have no page to read from.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch _WindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch _exception As Exception
            Dim _newWindowsApplicationException = New Common.Exceptions.WindowsApplicationException( _
                                "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                 Me.GetType.ToString, _exception)
            _newWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x588003_TestComplete_Error)
            Trace.TraceError("Error : " & _newWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw _newWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Once the container has closed without an error, the base TestComplete supplies the state
        ' that is returned.
        Return MyBase.TestComplete()
    End Function
End Class
