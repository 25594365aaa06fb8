' Runs one HTML-hosted assigned unit through the base model's stages: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit builds the page URL from the animated base URI and two
' resource strings, checks that the file exists, and then creates the HTML container. Init gives
' that container the same URL, Test reads a Flash variable through it to score the unit, and
' TestComplete closes it. The stages share state only through My.Component, Resources and Paths.
' Each stage rethrows WindowsApplicationException unchanged and wraps any other exception with its
' own error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Com = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU2x588005 : Inherits AssignedUnitModel
#Region "Private Enum"
    ''' <summary>
    ''' The first member has a fixed value and each later member is one higher, in stage order, so
    ''' every stage's wrapped exception carries a distinct ErrorNumber.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588005_PreInit_Error = 2214772
        AU2x588005_Init_Error
        AU2x588005_InitComplete_Error
        AU2x588005_PreTest_Error
        AU2x588005_Test_Error
        AU2x588005_TestComplete_Error
    End Enum

#End Region

    ''' <summary>
    ''' Reports the Html unit kind to the base model whatever the instance state.
    ''' </summary>
    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base field pioPaths; CType throws InvalidCastException if that
    ''' field holds an object of another type, and Nothing passes through unchanged.
    ''' </summary>
    Protected Property Paths As Com.Paths
        Get
            Return CType(pioPaths, Com.Paths)
        End Get
        Set(value As Com.Paths)
            pioPaths = value
        End Set
    End Property

    '###########################################################################################
    ''' <summary>
    '''     Initialisation de la classe. </summary>
    Public Overrides Function PreInit() As ReadyState

#Region "Déclaration des variables"
        Dim objMsgr As New Tools.Common()
        Dim oReadyState As ReadyState
        Dim strHtmlPath As String
#End Region

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' A non-Ok state from the component setup is handed back as it is, so the caller
            ' learns why the unit is not ready and no URL is built.
            oReadyState = My.Component.PreInit.initAU(Resources)

            'Test de retour de PreInit 
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '#sortie anticipée
                Return oReadyState
            End If

            '#Initilisation de l'adresse depuis PreInit
            strHtmlPath = objMsgr.CombineUrl(Paths.BaseAnimatedAusUri, _
                                       Resources.GetStringValue("Var_AnimComp_Reference"), _
                                       Resources.GetStringValue("HtmlContainer_FileName"))

            '#Tester la présence des fichiers html requis.
            oReadyState = My.Component.PreInit.IsHtmlFileExist(strHtmlPath, Resources)
            ' If the page file is missing, the method returns before InitHtmlContainer runs, so no
            ' container exists for Init to use.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            '#initialpisation
            ' chargement du plugin flash
            '--------------------------------------------------------------------------------------
            ' Remarque : la classe de base gérant le plugin Flash exige que le chargement de la
            '            page html associée soit déclenchée pendant la phase InitComplete (rappel 
            '            du déclenchement des propriétés par défaut).
            '--------------------------------------------------------------------------------------

            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch jalralorEx As WindowsApplicationException
            ' Exceptions already of the application type keep their own error number and stack
            ' because they are rethrown with Throw rather than wrapped.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as its inner exception and tagged
            ' with the PreInit number, so logs can tell which stage failed.
            Dim enuerr As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            enuerr.ErrorNumber = enuexceptionnumber.AU2x588005_PreInit_Error
            Trace.TraceError("Error : " & enuerr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw enuerr
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Once every local check has passed, the base PreInit has the last word on the returned
        ' ready state.
        Return MyBase.PreInit()


    End Function

    '###########################################################################################
    ''' <summary>
    '''     Etape d'initialisation de la classe. </summary>
    Public Overrides Function Init() As ReadyState
        ' Builds the URL from the same three parts as PreInit, so the container loads exactly the
        ' page whose existence PreInit checked.
        Dim objMsgr As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' The inner block maps errors to the Init number, and the outer Finally drops the
            ' helper reference whether or not SetContentPath threw.
            Try
                '#Affectation de l'adresse du contenu de la page au container "jalralorHtmlContainer"
                '#Cette méthode est lancée depuis "Init" car elle exige l'existence d'un HWnd.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objMsgr.CombineUrl(Paths.BaseAnimatedAusUri, _
                                       Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                  Resources.GetStringValue("HtmlContainer_FileName")))

            Catch jalralorEx As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim enuerr As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                enuerr.ErrorNumber = enuexceptionnumber.AU2x588005_Init_Error
                Trace.TraceError("Error : " & enuerr.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw enuerr
            End Try

        Finally
            objMsgr = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' The base Init is reached only after the container has its content path.
        Return MyBase.Init()

    End Function

    '###########################################################################################
    ''' <summary>
    '''     Etape d'initialisation complète de la classe. </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' toutes les initialisations (validations et faire les action)
            My.Component.InitComplete.testSave = False
            ' The testSave flag on the shared component is cleared just before FinalTasks runs
            ' with the unit's Resources and Paths. A non-Ok result ends the stage there, and the
            ' base InitComplete is skipped.
            Dim oDr As ReadyState = My.Component.InitComplete.FinalTasks(Resources, _
                                                                         Paths)
            If oDr.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '#Sortie anticipée
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oDr
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim enuerr As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            enuerr.ErrorNumber = enuexceptionnumber.AU2x588005_InitComplete_Error
            Trace.TraceError("Error : " & enuerr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw enuerr
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' The base InitComplete runs only when FinalTasks reported Ok.
        Return MyBase.InitComplete()

    End Function

    '###########################################################################################
    ''' <summary>
    '''     Etape de pré-test de la classe. </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'La validation est désormais effectuée au déclenchement de l'évènement "OnQuit" du POD.
            'La propriété "DialogResult" de la feuille Web renvoie alors un des trois enuDialogResult:
            'enuDialogResult.OK   ou   enuDialogResult.No    ou enuDialogResult.Cancel
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim enuerr As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            enuerr.ErrorNumber = enuexceptionnumber.AU2x588005_PreTest_Error
            Trace.TraceError("Error : " & enuerr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw enuerr
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' PreTest does no work of its own beyond tracing, so its result is entirely the base
        ' PreTest's.
        Return MyBase.PreTest()

    End Function

    '###########################################################################################
    ''' <summary>
    '''     Etape de contrôle. </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' The ByRef argument is replaced with a fresh Result, so any object the caller passed
            ' in is left untouched.
            result = New AssignedUnit.Result()

            ' Calls GetVariable on the container element named flash, with Bravo as its argument,
            ' and converts the answer with CBool. For example, "true" gives a score of 100 and
            ' "false" gives 0. A value that CBool cannot convert raises an exception that is
            ' wrapped with the Test number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember( _
                                            "flash", _
                                            "GetVariable", _
                                             New Object() {"Bravo"})), 100, 0)

            ' The message follows the score alone: 0 picks the response string, and any other
            ' score (only 100 here) picks the well-done string.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch jalralorEx As WindowsApplicationException
            ' As in the other stages, the trace is closed before rethrowing, so every DebutTrace
            ' still has a matching FinTrace on failure.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim enuerr As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            enuerr.ErrorNumber = enuexceptionnumber.AU2x588005_Test_Error
            Trace.TraceError("Error : " & enuerr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw enuerr
        End Try
        ' The extra Ok argument marks in the trace that scoring finished without an exception.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok without calling the base Test. Pass or fail is carried by result.Score, not
        ' by the ready state.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    '###########################################################################################
    ''' <summary>
    '''     Etape complète de contrôle. </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Closes the container created in PreInit. This happens after Test, so the Flash
            ' variable can still be read during scoring.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim enuerr As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ' Failures while closing are tagged with the last error number in the enum.
            enuerr.ErrorNumber = enuexceptionnumber.AU2x588005_TestComplete_Error
            Trace.TraceError("Error : " & enuerr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw enuerr
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete runs only after the container has been closed.
        Return MyBase.TestComplete()

    End Function

End Class
