' An HTML-based assigned unit: it checks that a container page exists, loads it into the
' application's HTML container, scores the player from a variable that page exposes, and then
' closes the container. The page URL is built the same way in PreInit and Init, from the base
' animated-units URI plus two resource strings. The calls must come in order: PreInit creates the
' container, Init points it at the page, Test queries it, and TestComplete closes it. Every phase
' uses the same error pattern, and all but Test finish by returning the base class's result.
Option Strict On
Option Explicit On

'Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits

#Region "Imports"
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.FileManager
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.Globalization.CultureInfo
Imports System.Windows.Forms
Imports Jalralor.Editions.Common.Diagnostics
#End Region

Friend Class AU7x588003 : Inherits AssignedUnitModel

#Region "Enumerations"

    'Liste des erreurs liées à l'unité assignées
    Private Enum enuexceptionnumber As Integer

        ''' <summary>
        ''' Each phase has its own number, set only when an unexpected exception is wrapped, so a
        ''' logged error shows which lifecycle step failed.
        ''' </summary>
        AU7x588003_PreInit_Error = 2224602
        AU7x588003_Init_Error = 2224603
        AU7x588003_InitComplete_Error = 2224604
        AU7x588003_PreTest_Error = 2224605
        AU7x588003_Test_Error = 2224606
        AU7x588003_TestComplete_Error = 2224607

    End Enum

#End Region

#Region "Declaration de variables"

#End Region

#Region "Propriétes"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Reporting the Html type tells the caller that this unit runs inside the HTML
            ' container.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' The stored value is held in the base-class field pioPaths. CType throws
            ' InvalidCastException if that value is not a Component.Paths, and inside a phase this
            ' is then wrapped with that phase's error number.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Constructeur"

#End Region

#Region "Méthodes Publics"

    Public Overrides Function PreInit() As ReadyState

        Dim objCommon As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Init rebuilds this exact URL, so both places must change together, or the page that
            ' was checked will not be the page that is loaded.
            Dim uriPath As String = objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            Dim readiness As ReadyState = My.Component.PreInit.IsHtmlFileExist(uriPath, Resources)

            ' On any result other than Ok, the readiness goes straight back to the caller. The
            ' container is not created and base PreInit is skipped. The trace is closed here
            ' because Return bypasses the closing trace below.
            If readiness.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readiness

            Else
                ' The container is created only once the page is known to exist. Init and Test
                ' rely on it being there.
                My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

            End If

        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with plain
            ' Throw. This keeps their stack trace and their own error number instead of replacing
            ' it with this class's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number and logged before it
            ' propagates, and the trace is closed first.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = CInt(enuexceptionnumber.AU7x588003_PreInit_Error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' This is reached only when the page exists and the container was created.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState

        Dim objCommon As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' The outer Finally clears objCommon whether the inner block succeeds, rethrows or wraps.
        ' The inner catches do the error translation.
        Try

            Try

                ' This fails if PreInit did not create the container first. Such a failure is
                ' wrapped with the Init number unless it is already a WindowsApplicationException.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
                wae.ErrorNumber = CInt(enuexceptionnumber.AU7x588003_Init_Error)
                Trace.TraceError("Error : " + wae.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw wae

            End Try

        Finally
            objCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = CInt(enuexceptionnumber.AU7x588003_InitComplete_Error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' This unit adds no work of its own at this phase, apart from tracing, before the base
        ' result is returned.
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = CInt(enuexceptionnumber.AU7x588003_PreTest_Error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' As with InitComplete, this phase only traces and then defers to the base class.
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Contrôle des réponses du joueur.

            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
            'Définition du score
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' The score can only be 100 or 0. It is 100 when the "flash" member's GetVariable call
            ' for "Bravo" converts to True through CBool, and 0 otherwise. A score of 0 selects
            ' the answer message, and 100 selects the well-done message. A returned value that
            ' CBool cannot convert throws, and it is wrapped with the Test number.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = CInt(enuexceptionnumber.AU7x588003_Test_Error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae

        End Try
        ' Unlike the other phases, Test returns Ok itself rather than calling the base Test. The
        ' caller gets the score and message through the ByRef result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' After this call the container is gone, so Test must already have read the score.
        Try
            'Fermeture du HtmlContainer.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = CInt(enuexceptionnumber.AU7x588003_TestComplete_Error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base result is returned only after the container has closed without error.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Methodes Privées"

#End Region

#Region "Notes"

    'pas d'evenement de classe

#End Region

End Class
