' Runs one HTML-based assigned unit through the host's lifecycle of pre-initialisation,
' initialisation, completion, pre-test, test and test completion. PreInit builds the URL of the
' unit's HTML page from the animated-units base URI and two resource strings, checks that the file
' exists and opens the shared HTML container. Init loads that same URL into the container, Test
' reads a variable from the hosted page to score 0 or 100, and TestComplete closes the container.
' Each lifecycle step traces its start and end, rethrows WindowsApplicationException unchanged,
' and wraps any other exception with its own error number.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools


Class AU2x588006
	Inherits AssignedUnitModel
#Region "Methods"
    ''' <summary>
    ''' Error numbers for the wrapped exceptions. Only the first is explicit, and each later member
    ''' is one higher: Init_Error is 2214779, InitComplete_Error is 2214780, PreTest_Error is
    ''' 2214781, Test_Error is 2214782 and TestComplete_Error is 2214783.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588006_PreInit_Error = 2214778
        AU2x588006_Init_Error
        AU2x588006_InitComplete_Error
        AU2x588006_PreTest_Error
        AU2x588006_Test_Error
        AU2x588006_TestComplete_Error
    End Enum

#End Region


#Region "Override"

    ''' <summary>
    ''' Declares the unit as HTML-typed, which matches the HTML container this class opens and
    ''' queries.
    ''' </summary>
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
    ''' Shadows the base Paths to expose the component-specific type. Both accessors go through the
    ''' base field pioPaths, so the base class and this class share one value. CType throws
    ''' InvalidCastException if that field holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Helper whose CombineUrl builds the page URL from the base URI and the extra segments, in
        ' array order.
        Dim common As New Tools.Common()

        'A. Traces
        'ªªªªªªªªªª
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        'B. Appel des Methodes propres à l'unité
        'ªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªª
        Try
            ' Unit-level initialisation driven by the resources. Any non-Ok state is handed
            ' straight back to the caller, and the file check is skipped.
            Dim ready As ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ready
            End If

            'Car
            '***
            'L'unité comporte au minimum une extension html pour la diffusion de l'animation
            Dim fichier_html As String = _
                common.CombineUrl(CType(Me.Paths, Component.Paths).BaseAnimatedAusUri, New String() _
                {Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
                Me.Resources.GetStringValue("HtmlContainer_FileName")})

            ' The URL is base URI, then the Var_AnimComp_Reference segment, then
            ' HtmlContainer_FileName. If that file is absent, the non-Ok state is returned and no
            ' container is created.
            ready = My.Component.PreInit.IsHtmlFileExist(fichier_html, Me.Resources)
            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ready
            End If
            ' Creates the container that Init, Test and TestComplete reach through
            ' ApplicationManager.HtmlContainer, so PreInit must succeed before those run.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException
            'Test sur les erreurs prévues
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A bare Throw keeps the original stack trace of errors that are already typed.
            Throw
        Catch ex As Exception
            'Niveau 2 => erreurs bloquantes 
            Dim ex2 As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            ' Any unexpected failure in this phase is reported as 2214778, with the original
            ' exception kept as the inner exception.
            ex2.ErrorNumber = enuexceptionnumber.AU2x588006_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw ex2
        End Try

        'C. Trace de fin
        'ªªªªªªªªªªªªªª
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when the resource init and the file check both returned Ok. From here the
        ' base class decides the final state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim common As New Tools.Common()

        'A. Traces
        'ªªªªªªªªªª
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        'B. Appel des Methodes propres à l'unité
        'ªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªª
        Try
            Try
                ' Recomputes the same three-part URL that PreInit checked, so the container loads
                ' the page whose existence was verified.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(common.CombineUrl(CType(Me.Paths, Component.Paths).BaseAnimatedAusUri, New String() _
                {Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
                Me.Resources.GetStringValue("HtmlContainer_FileName")}))

            Catch ex As WindowsApplicationException
                'Test sur les erreurs prévues

                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw
            Catch ex As Exception
                'Niveau 2 => erreurs bloquantes 
                Dim ex2 As WindowsApplicationException = _
                    New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
                ex2.ErrorNumber = enuexceptionnumber.AU2x588006_Init_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw ex2
            End Try
        Finally
            ' Runs on success and on rethrow alike, clearing the helper reference before the
            ' method returns or propagates.
            common = Nothing
        End Try

        'C. Trace de fin
        'ªªªªªªªªªªªªªª
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'A. Traces
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' The flag is set to False on every InitComplete, before FinalTasks runs.
            My.Component.InitComplete.testSave = False

            ' FinalTasks receives the resources and the typed Paths. A non-Ok result ends the
            ' phase early, with its end trace, and the base InitComplete is not called.
            Dim ready As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return ready

            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Reuses the Init message text, but the error number, 2214780, tells the two phases
            ' apart.
            Dim e2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            e2.ErrorNumber = enuexceptionnumber.AU2x588006_InitComplete_Error
            Trace.TraceError("Error : " & e2.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw e2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'A. Traces 
        'ªªªªªªªªªª
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        ' The try block holds no work, so PreTest amounts to the two traces and the base result.
        Try
            'B.Appel des Methodes propres à l'unité
            'ªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªª
        Catch ex As WindowsApplicationException
            'Test sur les erreurs prévues
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            'Niveau 2 => erreurs bloquantes
            Dim ex2 As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuexceptionnumber.AU2x588006_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        'A. Traces 
        'ªªªªªªªªªª
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            'B.Appel des Methodes propres à l'unité
            'ªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªª
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
            ' Calls GetVariable("Bravo") on the page element "flash" and converts the reply with
            ' CBool. True gives 100. False or Nothing gives 0. A reply CBool cannot convert throws
            ' and is wrapped as 2214782.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' The message follows the score: the answer text for 0, the congratulation text for
            ' 100.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuexceptionnumber.AU2x588006_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Returns Ok directly rather than the base Test result, once the score and message are
        ' set.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'A. Traces 
        'ªªªªªªªªªª
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        ' Closes the container opened in PreInit, which ends the unit's use of the HTML page.
        Try
            'B.Appel des Methodes propres à l'unité
            'ªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªªª
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            'Test sur les erreurs prévues
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Niveau 2 => erreurs bloquantes
            Dim ex2 As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuexceptionnumber.AU2x588006_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only after the container closed without error. The base class then supplies the
        ' final state.
        Return MyBase.TestComplete
    End Function
#End Region


End Class
