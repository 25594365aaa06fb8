' Drives one HTML-based assigned unit through the host's lifecycle phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks that the container page under the
' animated units base URI exists and, if it does, asks the application manager to initialize the
' HTML container with the unit title. Init then points that container at the same page, Test reads
' a variable from the embedded "flash" element to score the user, and TestComplete closes the
' container. Each phase traces its start and end, and wraps unexpected exceptions in a
' WindowsApplicationException tagged with that phase's error number.
#Region " Imports "


Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.My


#End Region


Friend Class AU3x588010
    Inherits AssignedUnitModel
#Region "Enumérations"

    ''' <summary>
    ''' Each phase has its own error number here, so a wrapped exception shows which phase it came
    ''' from. A WindowsApplicationException that is rethrown unchanged keeps its own number.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer

        AU3x588010_PreInit_Error = 2204610
        AU3x588010_Init_Error = 2204611
        AU3x588010_InitComplete_Error = 2204612
        AU3x588010_PreTest_Error = 2204613
        AU3x588010_Test_Error = 2204614
        AU3x588010_TestComplete_Error = 2204615

    End Enum

#End Region

#Region " Public (ReadOnly) property "

    ''' <summary>Gets the unit's type</summary>
    ''' <value></value>
    ''' <returns>
    ''' <seealso cref="AssignedUnitModel.enuAuType"></seealso>
    ''' </returns>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            ' The host receives Html as this unit's kind, which matches the HTML container these
            ' phases open, fill and close.
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>Gets the unit's guid</summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

#End Region

#Region "Protected Property"


    Protected Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the stored object is not a Component.Paths. The
            ' phases read BaseAnimatedAusUri through this property.
            Return CType(Me.pioPaths, Component.Paths)

        End Get

        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value

        End Set

    End Property

#End Region

    ''' <summary>
    '''  Pre initialize the unit and check if all needed files exist
    ''' </summary>
    ''' <returns>if all needed files exist then return <see cref="Base.AssignedUnit.ReadyState.EnuReadyState.Ok"></see>
    ''' else return <seealso cref="Base.AssignedUnit.ReadyState.enuReadyState.enuMissingData"></seealso>
    ''' </returns>
    ''' <exception cref="WindowsApplicationException">A problem occurred during the preinitialization phase </exception>
    Public Overloads Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim Common As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim pagePath As String
            Dim readyState As Base.AssignedUnit.ReadyState
            ' The base URI is combined with two resource values in order: the reference segment,
            ' then the container file name. Init rebuilds this same URL, so both calls must keep
            ' the same segments in the same order.
            pagePath = Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")})
            readyState = My.Component.PreInit.IsHtmlFileExist(pagePath, Me.Resources)
            ' Any state other than Ok, such as missing data, goes back to the caller unchanged. In
            ' that case the container is not initialized and the base PreInit is not called.
            If Not (readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
            ' This runs only after the page check passes. Init relies on this container, and
            ' TestComplete closes it.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and error number instead of wrapping the
            ' exception a second time.
            Throw
        Catch ex As Exception
            ' Any other failure becomes the inner exception of a WindowsApplicationException. It
            ' is logged with Trace.TraceError before being thrown, so callers only ever see that
            ' exception type.
            Dim weaexception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            weaexception.ErrorNumber = enuexceptionnumber.AU3x588010_PreInit_Error
            Trace.TraceError("Error : " & weaexception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw weaexception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' When the page check succeeds, the phase's final state comes from the base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Includes animated flash file to the container html
    ''' </summary>
    ''' <returns> return <seealso cref="Base.AssignedUnit.ReadyState.enuReadyState.Ok"></seealso></returns>
    ''' <exception cref="WindowsApplicationException">A problem occurred during the initialization phase </exception>

    Public Overloads Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim Common As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                ' This is the same URL that PreInit checked, now loaded as the content of the
                ' container.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim weaexception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                weaexception.ErrorNumber = enuexceptionnumber.AU3x588010_Init_Error
                Trace.TraceError("Error : " & weaexception.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw weaexception
            End Try
        Finally
            ' The local helper reference is cleared in Finally, so it is released whether or not
            ' the inner block threw.
            Common = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Activates some components of the unit
    ''' </summary>
    ''' <returns>return <seealso cref="Base.AssignedUnit.ReadyState.enuReadyState.Ok"></seealso></returns>
    ''' <exception cref="WindowsApplicationException">A problem occurred during the initialisationcomplete phase </exception>

    Public Overloads Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim weaexception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            weaexception.ErrorNumber = enuexceptionnumber.AU3x588010_InitComplete_Error
            Trace.TraceError("Error : " & weaexception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw weaexception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' This phase adds only tracing and exception wrapping; the returned state comes from the
        ' base class.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Validating that the unit and the page's container are ready to test.
    ''' </summary>
    ''' <returns>return <seealso cref="Base.AssignedUnit.ReadyState.enuReadyState.Ok"></seealso></returns>
    ''' <exception cref="WindowsApplicationException">A problem occurred during the pre-test phase</exception>
    Public Overloads Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim weaexception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            weaexception.ErrorNumber = enuexceptionnumber.AU3x588010_PreTest_Error
            Trace.TraceError("Error : " & weaexception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw weaexception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' As in InitComplete, the readiness result is left to the base class.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Executes a user's score verification
    ''' </summary>
    ''' <returns>return <seealso cref="Base.AssignedUnit.ReadyState.enuReadyState.Ok"></seealso></returns>
    ''' <exception cref="WindowsApplicationException">A problem occurred during the test phase</exception>
    Public Overloads Overrides Function Test(ByRef result As Result) As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The ByRef parameter gets a new Result, so any object the caller passed in is
            ' replaced.
            result = New Result()
            ' The "Bravo" variable is fetched from the "flash" element and cast to Boolean. True
            ' gives a score of 100 and False gives 0. If the value cannot be converted, the
            ' InvalidCastException is wrapped with the Test error number.
            result.Score = IIf(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"}), Boolean), 100, 0)

            ' The message is chosen from the score: 0 gets the response text and 100 gets the
            ' well-done text, both read with GetBaseStringValue.
            If result.Score = 0 Then

                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim weaexception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            weaexception.ErrorNumber = enuexceptionnumber.AU3x588010_Test_Error
            Trace.TraceError("Error : " & weaexception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw weaexception
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns Ok directly instead of calling MyBase.Test, even
        ' when the score is 0. Pass or fail is carried only by result.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Making cleaning phase in the unit
    ''' </summary>
    ''' <returns>return <seealso cref="Base.AssignedUnit.ReadyState.enuReadyState.Ok"></seealso></returns>
    ''' <exception cref="WindowsApplicationException">A problem occurred during the testComplete phase</exception>

    Public Overloads Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' This closes the container opened in PreInit. If closing fails with an unexpected
            ' exception, it is wrapped with the TestComplete error number, and the base
            ' TestComplete is not reached.
            My.Component.ApplicationManager.CloseHtmlContainer()


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim weaexception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            weaexception.ErrorNumber = enuexceptionnumber.AU3x588010_TestComplete_Error
            Trace.TraceError("Error : " & weaexception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw weaexception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base class runs only after the container has been closed.
        Return MyBase.TestComplete()
    End Function

End Class
