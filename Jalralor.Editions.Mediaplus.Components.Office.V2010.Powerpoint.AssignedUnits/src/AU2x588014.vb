' An HTML-based assigned unit whose lifecycle phases all work on one shared HTML container held by
' My.Component.ApplicationManager. PreInit builds the content URL from the animated base path and
' two resource strings, checks that the file exists and creates the container. Init then points
' that container at the same URL, Test reads a page variable to score the learner, and
' TestComplete closes the container. PreInit must therefore succeed before Init and Test can work.
' Each phase rethrows WindowsApplicationException unchanged and wraps any other exception with a
' phase-specific error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Friend Class AU2x588014
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Consecutive codes from 2214832 to 2214837, one per lifecycle phase, are set on the wrapping
    ''' exception so a caller can tell which phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588014_PreInit_Error = 2214832
        AU2x588014_Init_Error = 2214833
        AU2x588014_InitComplete_Error = 2214834
        AU2x588014_PreTest_Error = 2214835
        AU2x588014_Test_Error = 2214836
        AU2x588014_TestComplete_Error = 2214837
    End Enum
#Region "Properties"
    Public Overrides ReadOnly Property Type() As  AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim value As System.Guid
            Return value
        End Get
    End Property

    ''' <summary>
    ''' Path resources object
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member rather than overriding it, so a call made through an
            ' AssignedUnitModel reference does not reach these accessors.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value

        End Set
    End Property
#End Region

#Region "Lifecycle"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim access As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' The function's own return variable holds each intermediate state, so Exit Function
            ' hands that non-Ok state straight back and skips MyBase.PreInit.
            PreInit = My.Component.PreInit.initAU(Me.Resources)
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function
            Dim path As String
            ' The same three-part URL is rebuilt in Init, so any change to its parts must be made
            ' in both places.
            path = access.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            ' If the HTML file is missing, the non-Ok state is returned and the container is never
            ' created.
            PreInit = My.Component.PreInit.IsHtmlFileExist(path, Resources)
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Exit Function
            End If
            ' This creates the container, titled with the unit's resource title, that Init, Test
            ' and TestComplete rely on.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace, which rethrowing with Throw ex would
            ' reset.
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its details survive the
            ' wrapping.
            Dim lWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            lWinEx.ErrorNumber = enuexceptionnumber.AU2x588014_PreInit_Error
            Trace.TraceError("Error : " & lWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lWinEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success, the state returned is the base class result, not the Ok state from the file
        ' check.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' This phase load plugin content without interraction with user (set sound volume, load requested ressources...)
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim access As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' The inner Try lets the Finally clear access even when the catch blocks rethrow.
            Try

                'Init the HTML content path
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(access.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim lWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                lWinEx.ErrorNumber = enuexceptionnumber.AU2x588014_Init_Error
                Trace.TraceError("Error : " & lWinEx.ToString)
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw lWinEx
            End Try
        Finally
            access = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' The flag is cleared before FinalTasks runs, so FinalTasks always sees it as False
            ' here.
            My.Component.InitComplete.testSave = False
            '* Final Tasks
            InitComplete = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned as is, without consulting
            ' MyBase.InitComplete.
            If InitComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Exit Function
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim lWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            lWinEx.ErrorNumber = enuexceptionnumber.AU2x588014_InitComplete_Error
            Trace.TraceError("Error : " & lWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw lWinEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        ' The Try block is empty, so neither catch can fire, and PreTest simply returns the base
        ' result.
        Try
            'Do nothing

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim lWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            lWinEx.ErrorNumber = enuexceptionnumber.AU2x588014_PreTest_Error
            Trace.TraceError("Error : " & lWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lWinEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Because result is ByRef, the caller's reference is replaced with a fresh Result
            ' object, not filled in place.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' GetVariable is invoked on the page element "flash" with the argument "Bravo", and
            ' CBool converts the returned value. For example, a returned "true" becomes True and
            ' gives a score of 100, while False gives 0. A value CBool cannot convert throws and
            ' is wrapped with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' Score can only be 0 or 100 at this point, so this choice is binary.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim lWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            lWinEx.ErrorNumber = enuexceptionnumber.AU2x588014_Test_Error
            Trace.TraceError("Error : " & lWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw lWinEx
        End Try

        ' The extra "Ok" argument marks this trace as a successful test, unlike the other phases.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test reports Ok directly and never asks the base class, unlike the other phases.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' After the container is closed, Init and Test have nothing to act on until PreInit
            ' creates a new one.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim lWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            lWinEx.ErrorNumber = enuexceptionnumber.AU2x588014_TestComplete_Error
            Trace.TraceError("Error : " & lWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lWinEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
