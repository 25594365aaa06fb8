' Runs an HTML-hosted assigned unit through the base model's lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit builds the page URL from
' Paths.BaseAnimatedAusUri and two resource strings, checks that the file exists and opens the
' shared HTML container. Init loads that same URL into the container, Test reads a page variable
' to score the learner, and TestComplete closes the container. The container is held by
' My.Component.ApplicationManager, so Init and Test need PreInit to have opened it and
' TestComplete to come after them. Every stage rethrows WindowsApplicationException unchanged and
' wraps any other error with a stage-specific number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Friend Class AU7x588007
    Inherits AssignedUnitModel

#Region "Enum"

    ''' <summary>
    ''' Each value becomes ErrorNumber on the wrapped exception of one stage, so a logged number
    ''' maps back to the stage that failed.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU7x588007_PreInit_Error = 2224626
        AU7x588007_Init_Error = 2224627
        AU7x588007_InitComplete_Error = 2224628
        AU7x588007_PreTest_Error = 2224629
        AU7x588007_Test_Error = 2224630
        AU7x588007_TestComplete_Error = 2224631
    End Enum
#End Region

#Region "Constructor"

    Public Sub New()
    End Sub

#End Region


#Region "Properties"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' Must be set before PreInit and Init run, because both read BaseAnimatedAusUri from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property
#End Region


#Region "Interface Method"

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ltoCommons As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ' Joins the base URI, the reference folder and the container file name in that order;
            ' Init rebuilds the same URL, so a change here must be mirrored there.
            Dim lsHtmlFile As String = ltoCommons.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})
            Dim lotrPreInit = My.Component.PreInit.IsHtmlFileExist(lsHtmlFile, Resources)
            ' Any state other than Ok is returned as is, without opening the container or calling
            ' the base PreInit.
            If lotrPreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lotrPreInit
            End If

            ' Opens the container that Init, Test and TestComplete later reach through
            ' ApplicationManager.HtmlContainer.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch be As Exception
            ' Other errors are wrapped so callers see one exception type, with the original kept
            ' as the inner exception.
            Dim new_e = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), be)
            new_e.ErrorNumber = enuexceptionnumber.AU7x588007_PreInit_Error
            Trace.TraceError("Error : " & new_e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw new_e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base state is returned only when the file check passed and the container opened.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ltoCommons = New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            Try
                With My.Component.ApplicationManager.HtmlContainer
                    ' Uses the container created in PreInit; the URL must match the file whose
                    ' existence PreInit checked.
                    .SetContentPath(ltoCommons.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
                End With

            Catch WindowsApplicationException As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch be As Exception
                Dim new_e = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), be)
                new_e.ErrorNumber = enuexceptionnumber.AU7x588007_Init_Error
                Trace.TraceError("Error : " & new_e.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw new_e
            End Try

        Finally
            ' Runs on both the success and the error paths, after the inner catch has rethrown.
            ltoCommons = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Does nothing beyond tracing; its state comes entirely from the base class.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch be As Exception
            Dim new_e = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), be)
            new_e.ErrorNumber = enuexceptionnumber.AU7x588007_InitComplete_Error
            Trace.TraceError("Error : " & new_e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw new_e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Like InitComplete, adds only tracing and returns the base state.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch be As Exception
            Dim new_e = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), be)
            new_e.ErrorNumber = enuexceptionnumber.AU7x588007_PreTest_Error
            Trace.TraceError("Error : " & new_e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw new_e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            'Result corresponding 
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' CBool converts whatever InvokeMember returns: a value such as True or "true" gives a
            ' score of 100, while False or Nothing gives 0. A value CBool cannot convert throws
            ' and is reported as the Test error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", _
                                "Bravo")), 100, 0)


            ' The message is picked only from the score, so it can be 0 or 100 and nothing in
            ' between.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch be As Exception
            Dim new_e = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), be)
            new_e.ErrorNumber = enuexceptionnumber.AU7x588007_Test_Error
            Trace.TraceError("Error : " & new_e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw new_e
        End Try
        ' Only the success path passes "Ok" to the closing trace.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Returns a new Ok state instead of calling the base Test, so any error comes out as an
        ' exception.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Once this closes the container, Test can no longer read the page, so TestComplete
            ' must run last.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch be As Exception
            Dim new_e = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), be)
            new_e.ErrorNumber = enuexceptionnumber.AU7x588007_TestComplete_Error
            Trace.TraceError("Error : " & new_e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw new_e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


End Class
