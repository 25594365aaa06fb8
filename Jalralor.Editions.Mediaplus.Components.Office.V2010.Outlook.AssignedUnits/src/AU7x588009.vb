' Drives one HTML-based assigned unit through the plugin lifecycle phases. PreInit builds the
' content URL from the animated-units base URI and two resource values, checks that the file
' exists, and asks the application manager to open the HTML container. Init points that container
' at the same URL, and Test reads a variable from the loaded content to score the unit 100 or 0.
' TestComplete closes the container again. Every phase traces its start and end, lets
' WindowsApplicationException pass through unchanged, and wraps any other exception with its own
' error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Diagnostics
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component

Friend Class AU7x588009
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase's catch-all puts one of these numbers on the wrapped exception, so a logged error
    ''' shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU7x588009_PreInit_Error = 2224638
        AU7x588009_Init_Error = 2224639
        AU7x588009_InitComplete_Error = 2224640
        AU7x588009_PreTest_Error = 2224641
        AU7x588009_Test_Error = 2224642
        AU7x588009_TestComplete_Error = 2224643
    End Enum

#Region "Public properties"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Nothing on a Guid structure yields its default value, so callers get a value and never a
    ''' null reference.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Reads and writes the inherited pioPaths field; the getter's CType throws
    ''' InvalidCastException if that field holds a different Paths type.
    ''' </summary>
    Protected Property Paths() As Outlook.Component.Paths
        Get
            Return CType(pioPaths, Outlook.Component.Paths)
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Public methods"

    ''' <summary>
    ''' If the existence check fails, its non-Ok state is returned at once. The container is then
    ''' never opened and MyBase.PreInit is never reached.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim loobjTool As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Init builds this same URL for SetContentPath, so the two expressions must stay
            ' identical or the content loaded will not be the file checked here.
            Dim FlashPath As String = loobjTool.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")})

            Dim Result As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(FlashPath, Me.Resources)

            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The end trace is written before the early return, because the trace line after
                ' the Try block is skipped on this path.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Result
            Else
                ' Opens the container, titled from the resources, that Init, Test and TestComplete
                ' later use through ApplicationManager.
                My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the exception and keeps its original stack trace.
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x588009_PreInit_Error
            Trace.TraceError("Error : " + wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (wex)
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the check returned Ok and the container was opened.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim loobjTool As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(loobjTool.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
                wex.ErrorNumber = enuExceptionNumber.AU7x588009_Init_Error
                Trace.TraceError("Error : " + wex.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw (wex)
            End Try
        Finally
            ' Runs whether SetContentPath succeeds or throws, so the helper reference is dropped
            ' on both paths.
            loobjTool = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Rien à faire pour l'instant

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x588009_InitComplete_Error
            Trace.TraceError("Error : " + wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (wex)
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' There is no work of its own yet, so the result comes entirely from the base class.
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Rien pour l'instant

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x588009_PreTest_Error
            Trace.TraceError("Error : " + wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (wex)
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Like InitComplete, the ready state is taken unchanged from the base class.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The caller's result argument is always replaced with a fresh Result, so any values
            ' it held before are discarded.
            result = New AssignedUnit.Result
            ' The value returned from the embedded content goes through CBool. A value that
            ' converts to True, such as the string "true", scores 100. A value that converts to
            ' False, including Nothing, scores 0.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' The message depends only on the score, and there are just two possible scores: 0
            ' gets the response hint and 100 gets the well-done text.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x588009_Test_Error
            Trace.TraceError("Error : " + wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (wex)
        End Try
        ' Test returns Ok whatever the score, because a wrong answer shows up in result.Score and
        ' not in the ready state. MyBase.Test is not called.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that PreInit opened, before the base class finishes the phase.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x588009_TestComplete_Error
            Trace.TraceError("Error : " + wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (wex)
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
