' Runs an HTML-type assigned unit through its lifecycle phases. PreInit checks the unit's setup
' and that the HTML page exists at a URL built from the animated-units base URI, a reference and a
' file name, then opens the HTML container. Init loads that same URL, InitComplete runs the final
' tasks, Test reads a value from the page to score the learner, and TestComplete closes the
' container. The phases share state only through My.Component.ApplicationManager and the Paths
' property. Each phase lets a WindowsApplicationException pass unchanged and wraps any other
' exception with a phase-specific error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Assignedunit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common
Imports Component = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
Imports System.Windows.Forms


''' <summary>
''' AssignedUnit d'identifiant 588009
''' </summary>
Friend Class AU2x588009
    Inherits AssignedUnitModel

#Region "Constants"

    ''' <summary>
    ''' One error number per lifecycle phase, set on the WindowsApplicationException that wraps any
    ''' other exception raised in that phase; the six values run consecutively from PreInit to
    ''' TestComplete.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588009_PreInit_Error = 2214796
        AU2x588009_Init_Error = 2214797
        AU2x588009_InitComplete_Error = 2214798
        AU2x588009_PreTest_Error = 2214799
        AU2x588009_Test_Error = 2214800
        AU2x588009_TestComplete_Error = 2214801
    End Enum


#End Region

    ''' <summary>
    ''' Reports the unit as HTML type, matching the HTML container that the phases open, fill, read
    ''' and close.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' For a Guid structure, Nothing yields Guid.Empty, not a null reference.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#Region "Variables"

    ''' <summary>
    ''' Gestion et stockage des chemins ...
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Reads and writes the inherited pioPaths field, typed here as Component.Paths;
            ' Overloads makes this declaration shadow the base member with the same signature.
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property


#End Region

#Region "Methods : Status"

    ''' <summary>
    ''' Effectuer toutes les tâches de pré-initialisation.
    ''' </summary>
    ''' <returns>Renvoie le statut du composant.</returns>
    ''' <remarks>Etape n°3</remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim objCommon As New Tools.Common
        Dim strAnimatedPath As String
        Dim iraReadyState As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' initAU checks the unit's resources first; any state other than Ok is returned as it
            ' is, so the file check and container setup below are skipped.
            iraReadyState = My.Component.PreInit.initAU(MyBase.Resources)
            If iraReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' In this method FinTrace runs once on each exit path, so every DebutTrace is
                ' closed.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return iraReadyState
            End If

            ' Init rebuilds this same three-part URL, so a change to how it is combined here must
            ' be matched there.
            strAnimatedPath = objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))

            ' A non-Ok state from the file check is handed back to the caller, and the container
            ' is then never opened.
            iraReadyState = My.Component.PreInit.IsHtmlFileExist(strAnimatedPath, MyBase.Resources)
            If iraReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return iraReadyState
            End If

            ' The container is opened in PreInit, titled with the resource title, before Init sets
            ' its content and Test queries it.
            My.Component.ApplicationManager.InitHtmlContainer(MyBase.Resources.Title)

        Catch errExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            'laisse remonter, on souhaite conserver intact l'information remontée par ce composant.
            Throw
        Catch errExp As Exception
            ' Any other exception is wrapped with the original as its inner exception, given the
            ' PreInit number and logged through Trace before being thrown.
            Dim err As WindowsApplicationException
            err = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + MyClass.GetType().ToString, errExp)
            err.ErrorNumber = Me.enuexceptionnumber.AU2x588009_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when both checks returned Ok and the container is open; the final state
        ' comes from the base PreInit.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Effectuer toutes les tâches d'initialisation.
    ''' </summary>
    ''' <returns>Renvoie le statut du composant.</returns>
    ''' <remarks>Etape n°4</remarks>

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim objCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' The inner Try handles the errors, while the outer Finally only releases the
            ' Tools.Common reference, whichever way the method leaves.
            Try
                ' Loads the page into the container from the same URL that PreInit verified.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch errExp As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                'laisse remonter, on souhaite conserver intact l'information remontée par ce composant.
                Throw
            Catch errExp As Exception
                Dim err As WindowsApplicationException
                err = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + MyClass.GetType().ToString, errExp)
                err.ErrorNumber = Me.enuexceptionnumber.AU2x588009_Init_Error
                Trace.TraceError("Error : " & err.ToString)

                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw err
            End Try

        Finally
            objCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' Init produces no non-Ok state of its own; its status is whatever the base Init reports.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Effectuer toutes les tâches de post-initialisation.
    ''' </summary>
    ''' <returns>Renvoie le statut du composant.</returns>
    ''' <remarks>Etape n°5</remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim retReadyState As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' testSave is cleared before FinalTasks runs, on every call of this phase.
            My.Component.InitComplete.testSave = False
            ' A non-Ok result from FinalTasks is returned directly, and the base InitComplete is
            ' then not called.
            retReadyState = My.Component.InitComplete.FinalTasks(MyBase.Resources, Me.Paths)
            If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retReadyState
            End If

        Catch errExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            'laisse remonter, on souhaite conserver intact l'information remontée par ce composant.
            Throw
        Catch errExp As Exception
            Dim err As WindowsApplicationException
            ' The message repeats the initialisation wording, but the InitComplete error number
            ' tells this failure apart from an Init failure.
            err = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + MyClass.GetType().ToString, errExp)
            err.ErrorNumber = Me.enuexceptionnumber.AU2x588009_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Effectuer toutes les tâches de pré-test.
    ''' </summary>
    ''' <returns>Renvoie le statut du composant.</returns>
    ''' <remarks>Etape n°7</remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
        Catch errExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            'laisse remonter, on souhaite conserver intact l'information remontée par ce composant.
            Throw
        Catch errExp As Exception
            Dim err As WindowsApplicationException
            err = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + MyClass.GetType().ToString, errExp)
            err.ErrorNumber = Me.enuexceptionnumber.AU2x588009_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw err
        End Try
        ' PreTest adds only tracing around the base PreTest.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Effectuer toutes les tâches de récupération du résultat du test.
    ''' </summary>
    ''' <param name="result">Résultat du test à remplir.</param>
    ''' <returns>Renvoie le statut du composant.</returns>
    ''' <remarks>Etape n°8</remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' result is ByRef, so the caller's value is replaced by a new Result even if reading
            ' the page then throws.
            result = New AssignedUnit.Result
            ' Calls GetVariable with "Bravo" on the page element named flash; CBool turns the
            ' returned value into a pass flag, so "True" scores 100 and "False" or Nothing scores
            ' 0. A value CBool cannot convert throws, and that exception is wrapped with the Test
            ' error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' Only two scores are possible, so 0 selects the response text and 100 the well-done
            ' text.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch errExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            'laisse remonter, on souhaite conserver intact l'information remontée par ce composant.
            Throw
        Catch errExp As Exception
            Dim err As WindowsApplicationException
            err = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + MyClass.GetType().ToString, errExp)
            err.ErrorNumber = Me.enuexceptionnumber.AU2x588009_Test_Error
            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Success is returned directly instead of calling the base Test. A learner who fails
        ' still gets Ok here, because failure is carried only by the score and
        ' message.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Effectuer toutes les tâches de post-test.
    ''' </summary>
    ''' <returns>Renvoie le statut du composant.</returns>
    ''' <remarks>Etape n°9</remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' Closes the container that PreInit opened, after Test has read its result.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch errExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            'laisse remonter, on souhaite conserver intact l'information remontée par ce composant.
            Throw
        Catch errExp As Exception
            Dim err As WindowsApplicationException
            err = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + MyClass.GetType().ToString, errExp)
            err.ErrorNumber = Me.enuexceptionnumber.AU2x588009_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' As in the other phases, a successful close hands the final status to the base
        ' TestComplete.
        Return MyBase.TestComplete()

    End Function


#End Region

End Class
