' Drives one HTML-based assigned unit through its phases, all sharing the HTML container held by
' My.Component.ApplicationManager. PreInit checks that the unit's HTML file exists and only then
' creates the container; Init points it at that same file; Test reads a variable from the loaded
' page to score the learner; TestComplete closes the container. Test therefore relies on the
' container that PreInit created and Init loaded. Every phase traces its entry and exit, passes a
' WindowsApplicationException on unchanged, and wraps any other exception in one carrying that
' phase's error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports jalralor.editions.common.contentreading
Imports jalralor.editions.mediaplus.client.plugin.base.livingdocument
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x588010
    Inherits AssignedUnitModel


#Region "Enum"

    ''' <summary>
    ''' Error numbers copied into ErrorNumber on wrapped exceptions, one per phase (2214802 to
    ''' 2214807 in phase order), so a logged number tells which phase failed; keep them distinct.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU2x588010_PreInit_Error = 2214802
        AU2x588010_Init_Error = 2214803
        AU2x588010_InitComplete_Error = 2214804
        AU2x588010_PreTest_Error = 2214805
        AU2x588010_Test_Error = 2214806
        AU2x588010_TestComplete_Error = 2214807
    End Enum


#End Region

#Region "propriétés"
    ''' <summary>
    ''' Declares the unit as Html, the kind that matches the HTML container this class opens and
    ''' scores through.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the inherited Paths with one stored in pioPaths; PreInit and Init build the page URL
    ''' from its BaseAnimatedAusUri, and InitComplete passes it to FinalTasks.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes publiques"

    ''' <summary>
    ''' Runs two gates in order, resource initialisation and then the file-existence check, and
    ''' creates the HTML container only when both report Ok; otherwise the first non-Ok state is
    ''' returned instead of the base result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim tools As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim ready As AssignedUnit.ReadyState

            ready = My.Component.PreInit.initAU(Me.Resources)
            ' A failed resource initialisation is handed back as is, so the existence check never
            ' runs on resources that did not load.
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return ready
            End If

            Dim path As String

            ' New String(1) is a two-element array (indices 0 and 1), so CombineUrl appends the
            ' reference segment and then the container file name to the base URI, in that order.
            path = tools.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String(1) {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})
            ready = My.Component.PreInit.IsHtmlFileExist(path, Me.Resources)

            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ready
            End If

            ' Reached only once the file is known to exist, so no container is created for a
            ' missing page.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU2x588010_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim tools As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try

            Try
                ' Rebuilds exactly the URL checked in PreInit, so the container loads the file
                ' whose existence was confirmed; this needs the container that PreInit created.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(tools.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String(1) {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                ex2.ErrorNumber = enuexceptionnumber.AU2x588010_Init_Error
                Trace.TraceError("Error : " & ex2.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw ex2

            End Try

        Finally

            tools = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Clears the shared testSave flag before FinalTasks runs, so FinalTasks never sees a
            ' value left over from an earlier unit.
            My.Component.InitComplete.testSave = False

            Dim ready As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return ready
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU2x588010_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ex2

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function
    ''' <summary>
    ''' Adds only tracing and error wrapping around the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU2x588010_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Replaces the caller's result through ByRef with a fresh object whose score is
    ''' all-or-nothing.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            result = New AssignedUnit.Result
            ' Calls GetVariable("Bravo") on the page element named flash and converts the reply
            ' with CBool: a reply of "1" or "True" gives 100, while "0", "False" or Nothing gives
            ' 0; a reply CBool cannot convert throws and is reported as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object(0) {"Bravo"})), 100, 0)

            'On récupère les résultats devant donner la note (ici c'est au niveau de l'interactivité)
            If (result.Score = 0) Then
                ' The message is picked from the score alone, so any change to the scoring rule
                ' must keep 0 as the failing value.
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU2x588010_Test_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw ex2

        End Try
        ' Returns Ok directly rather than the base Test result; a failing answer still yields Ok,
        ' and the outcome is carried only by result.Score.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Closes the container opened in PreInit; afterwards HtmlContainer must not be used
            ' until PreInit creates a new one.
            My.Component.ApplicationManager.CloseHtmlContainer()


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU2x588010_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
