' Implements an assigned unit that presents an HTML container and scores the learner from a value
' read back from it. It follows a fixed sequence of phases (PreInit, Init, InitComplete, PreTest,
' Test, TestComplete), and each phase is wrapped the same way: a start trace, a try block, and an
' end trace on every exit path. PreInit checks that the container file exists and starts the
' shared container held by My.Component.ApplicationManager. Init points that container at the same
' file, Test reads a flag from its content, and TestComplete closes it.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools


''' <summary>
''' Objet correspondant à l'AU de type HTML
''' </summary>
''' <remarks>
''' Son Guid : 7x588005
''' </remarks>
Friend Class AU7x588005
    Inherits AssignedUnitModel

#Region "Attributes"

    ''' <summary>
    ''' Error numbers stamped on wrapped exceptions, one per phase, so a logged error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU7x588005_PreInit_Error = 2224614
        AU7x588005_Init_Error = 2224615
        AU7x588005_InitComplete_Error = 2224616
        AU7x588005_PreTest_Error = 2224617
        AU7x588005_Test_Error = 2224618
        AU7x588005_TestComplete_Error = 2224619
    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows re-exposes the inherited pioPaths field as Component.Paths through DirectCast, which
    ''' throws InvalidCastException if the field holds another type. The setter writes the same
    ''' field, so base-class code sees the new value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "methods"

#Region "Initialization"


    ''' <summary>
    ''' Returns the file check's result early when it is not OK, without starting the container.
    ''' Otherwise it starts the container and then defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        ' instanciation des outils standards
        Dim outil As New Tools.Common

        ' debut trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' The URL joins the animated-units base URI with two resource strings. Init rebuilds
            ' it from the same three parts, so a change here must be made there too.
            Dim htmlpath As String = outil.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            Dim result As ReadyState = My.Component.PreInit.IsHtmlFileExist(htmlpath, Resources)
            ' Any non-OK state skips both InitHtmlContainer and MyBase.PreInit. The end trace is
            ' written first because this Return bypasses the closing trace further down.
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            ' On lance EnsureHtmlContainerReady dès la préinit
            ' car cela permet de traiter globablement l'arrivée d'un mail depuis Notes ou Outlook
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch appex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, keeping its own error number.
            ' Other exceptions are wrapped below with AU7x588005_PreInit_Error and logged.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            appex.ErrorNumber = CInt(enuexceptionnumber.AU7x588005_PreInit_Error)
            Trace.TraceError("Error : " & appex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw appex
        End Try

        ' fin trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when the file check passed and the container started without throwing.
        Return MyBase.PreInit()

    End Function


    Public Overrides Function Init() As ReadyState

        ' instanciation des outils standards
        Dim outil As New Tools.Common
        ' debut trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' Uses the container that PreInit started and loads the same URL that PreInit checked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(outil.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                                          Resources.GetStringValue("HtmlContainer_FileName")))


        Catch appex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appex.ErrorNumber = CInt(enuexceptionnumber.AU7x588005_Init_Error)
            Trace.TraceError("Error : " & appex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw appex
        Finally
            ' Finally runs on success and on both catch paths, so the helper reference is cleared
            ' even when an exception is rethrown.
            outil = Nothing
        End Try

        ' fin trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Has no work of its own; the try block only keeps the phase's error handling consistent, and
    ''' the result comes from the base class.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        ' debut trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Rien à ce moment
        Catch appex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appex.ErrorNumber = CInt(enuexceptionnumber.AU7x588005_InitComplete_Error)
            Trace.TraceError("Error : " & appex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw appex
        End Try

        ' fin trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Test"


    ''' <summary>
    ''' Like InitComplete, adds nothing beyond tracing and returns the base PreTest result.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        ' debut trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Rien à ce moment
        Catch appex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            appex.ErrorNumber = CInt(enuexceptionnumber.AU7x588005_PreTest_Error)
            Trace.TraceError("Error : " & appex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw appex
        End Try

        ' fin trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' The ByRef result is replaced with a new object, so any value the caller passed in is
    ''' discarded.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' debut trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The value returned by InvokeMember is converted with CType. True gives a score of
            ' 100; False or Nothing gives 0. A value that cannot convert to Boolean throws
            ' InvalidCastException, which the generic catch wraps with AU7x588005_Test_Error.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), Boolean), 100, 0)

            ' Score can only be 0 or 100 here, so the check picks between exactly two
            ' base-resource messages.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If


        Catch appex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            appex.ErrorNumber = CInt(enuexceptionnumber.AU7x588005_Test_Error)
            Trace.TraceError("Error : " & appex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw appex
        End Try

        ' fin trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Unlike the other phases, Test returns a new OK state and does not call MyBase.Test.
        Return New ReadyState(ReadyState.EnuReadyState.OK)

    End Function


    Public Overrides Function TestComplete() As ReadyState
        ' debut trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' Closes the container that PreInit started. The base TestComplete runs only if the
            ' close does not throw.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch appex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim appex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            appex.ErrorNumber = CInt(enuexceptionnumber.AU7x588005_TestComplete_Error)
            Trace.TraceError("Error : " & appex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appex
        End Try

        ' fin trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
