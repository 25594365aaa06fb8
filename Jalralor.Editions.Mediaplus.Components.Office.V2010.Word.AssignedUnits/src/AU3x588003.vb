' Runs one HTML-hosted assessment unit through the host's lifecycle phases, sharing a single HTML
' container held by My.Component.ApplicationManager. PreInit checks that the unit's HTML file
' exists and creates the container, Init points the container at that same file, Test reads a flag
' from the page to score the attempt, and TestComplete closes the container. So PreInit must run
' before Init and Test, and TestComplete must come last. Every phase follows one error pattern: a
' WindowsApplicationException is rethrown unchanged, while any other exception is logged and
' wrapped with that phase's own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component

Friend Class AU3x588003
    Inherits AssignedUnitModel

#Region " Constantes "
    ''' <summary>
    ''' Gives each lifecycle phase its own error number, which is stamped on the exceptions that
    ''' phase wraps; the six values are consecutive, in phase order.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU3x588003_PreInit_Error = &H21A392
        AU3x588003_Init_Error = &H21A393
        AU3x588003_InitComplete_Error = &H21A394
        AU3x588003_PreTest_Error = &H21A395
        AU3x588003_Test_Error = &H21A396
        AU3x588003_TestComplete_Error = &H21A397
    End Enum
#End Region

    Public Sub New()
    End Sub

#Region "Public Properties"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property


#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Declared Shadows, so the accessor is used only when the caller holds an AU3x588003
    ''' reference; through an AssignedUnitModel reference the base member applies. Both accessors
    ''' work directly on pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>Phase de pre - initialisation. Dans cette méthode, aucun objet ne doit être crée ou instanciée car elle est invoquée lors de la recherche des différentes AUS dans l'assembly : Ne prendre que des décisions d'incompatibilités.</summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The helper object is created only to combine the URL parts below.
        Dim objTools As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The URL is built from the base animated-units URI, the resource value
            ' Var_AnimComp_Reference and the container file name, and Init rebuilds exactly the
            ' same URL, so both expressions must be changed together.
            Dim loResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(objTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            ' Any state other than Ok is returned as it is, before the container is created and
            ' without consulting the base class.
            If loResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loResult
            End If
            ' Creates the shared container titled with this unit's resources; Init, Test and
            ' TestComplete all depend on it existing.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch weEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp As Exception
            ' Any non-application error is wrapped with the PreInit error number and written to
            ' the trace before being rethrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuexceptionnumber.AU3x588003_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Once the file check passes, the base class decides the final ready state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Phase d'initialisation</summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objTools As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                ' Loads the file that PreInit checked into the container PreInit created; if
                ' PreInit was skipped, HtmlContainer may not exist, and the resulting error is
                ' wrapped with the Init error number.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch weEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch exp As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
                newEx.ErrorNumber = enuexceptionnumber.AU3x588003_Init_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw newEx
            End Try
        Finally
            ' Runs on both success and failure, after the catch blocks have already closed the
            ' trace on the failure paths.
            objTools = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>Phase de fin d'initialisation.</summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Nothing is done here before tracing ends, so the outcome comes from MyBase.InitComplete.
        Try

        Catch weEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuexceptionnumber.AU3x588003_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>Phase de pre - test.</summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Like InitComplete, this phase only traces and then returns the base class result.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch weEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuexceptionnumber.AU3x588003_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>Phase du test</summary>
    ''' <param name="result">Object de résultat de test</param>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Calls GetVariable("Bravo") on the page's flash member and converts the returned
            ' value with CBool. For example, a value of "True" gives a score of 100 and "False"
            ' gives 0; a value that cannot be converted throws and is reported with the Test error
            ' number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' The message keys are read with GetBaseStringValue, not the GetStringValue used in
            ' the other phases, so they come from the base resource set.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch weEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuexceptionnumber.AU3x588003_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The ready state is Ok whatever the score; success or failure is carried
        ' only by result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>Phase de fin du test</summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Ends the container's use for this unit; any later phase or unit that needs a
            ' container must recreate it the way PreInit does.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch weEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuexceptionnumber.AU3x588003_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' As in the other phases, tracing is closed before the base call, so any time spent inside
        ' MyBase.TestComplete falls outside the traced span.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
