' Runs one assigned unit through the lifecycle steps of its base model by hosting an HTML page and
' reading a single answer back from it. PreInit builds the page URL from the component's base
' animated path and two resource strings, stops early if the file check does not return Ok, and
' otherwise sets up the HTML host. Init loads the same URL into that host, Test reads the page's
' answer and turns it into a score and message, and TestComplete closes the host. Each step traces
' its entry and exit, lets WindowsApplicationException pass unchanged, and wraps any other failure
' with a step-specific error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnitComponent
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' AU7x588001 est une A-U 7 Animated-Composite
''' appelant une page HTML pour sons animations 
''' </summary>
Friend Class AU7x588001
    Inherits AssignedUnitModel

#Region "Propriétés"

#Region "Génériques"

    ''' <summary>
    ''' The value is fixed, so every instance reports the HTML unit type whatever its resources or
    ''' paths.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Type() As enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property Guid() As System.Guid
        Get
            'Déclaration des variables------------------------------------------------------
            Dim poResult As System.Guid 'Guid de l'assigned unit.
            '-------------------------------------------------------------------------------

            Return poResult
        End Get
    End Property

#End Region

#Region "Spécifiques"

    ''' <summary>
    ''' Shadows hides the base member of the same name instead of overriding it. Code holding this
    ''' object as AssignedUnitModel therefore sees the base Paths, while PreInit and Init here read
    ''' BaseAnimatedAusUri through this typed accessor.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#End Region

#Region "Méthodes"

#Region "Arbre d'exécution"

    ''' <summary>
    ''' PreInit : C'est l'étape du pré initialisation.
    ''' </summary>
    ''' <remarks>
    ''' Historique des modifications
    ''' ===========================================================================================
    ''' Version     Date        Raison
    ''' -------------------------------------------------------------------------------------------
    ''' 1.20.20     02/07/10    Création
    ''' ===========================================================================================
    ''' </remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        'Déclaration des variables------------------------------------------------------
        Dim reReadyState As Base.AssignedUnit.ReadyState 'Etat de retour de la fonction.
        Dim poCommon As New AssignedUnits.Tools.Common 'Classe des diverses fonctions communes.
        '-------------------------------------------------------------------------------

        'Début de la fonction->Trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' The URL is the base animated path, then the resource reference, then the container file
        ' name. Init rebuilds it from the same three parts, so changing a resource key or the
        ' order means changing both places.
        Try
            'Construction de l'Url des ressources de l'A-U
            Dim lsHtmlContainerPath As String = poCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                    Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                    Resources.GetStringValue("HtmlContainer_FileName"))

            ' The existence check also receives Resources, and its ReadyState alone decides
            ' whether this step carries on.
            reReadyState = My.Component.PreInit.IsHtmlFileExist(lsHtmlContainerPath, Resources)
            ' Any state other than Ok is returned as is after closing the trace. In that case the
            ' HTML host is not initialised and MyBase.PreInit is not called.
            If reReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie->Trace
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return reReadyState
            End If

            'Initialisation de l'hote à HTML
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch e As WindowsApplicationException
            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, so its stack and error number stay as they were. Only the trace is closed
            ' here.
            Throw
        Catch ex As Exception
            'Déclaration et levée de l'exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' Any other exception is wrapped, with the original kept as the inner exception, and
            ' tagged with this step's number so the logged error shows which phase failed.
            loEx.ErrorNumber = Enuexceptionnumber.AU7x588001_PreInit_Error
            Trace.TraceError("Error : " + loEx.ToString())

            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw loEx
        End Try

        'Sortie->Trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when the file check returned Ok and the host was initialised; the base
        ' result then becomes the result of this step.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Init : C'est l'étape d'initialisation.
    ''' </summary>
    ''' <remarks>
    ''' Historique des modifications
    ''' ===========================================================================================
    ''' Version     Date        Raison
    ''' -------------------------------------------------------------------------------------------
    ''' 1.20.20     02/07/10    Création
    ''' ===========================================================================================
    ''' </remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        'Déclaration des variables------------------------------------------------------
        Dim poCommon As New AssignedUnits.Tools.Common() 'Classe des diverses fonctions communes.
        '-------------------------------------------------------------------------------

        'Début de la fonction->Trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            ' The inner Try maps exceptions the same way as in PreInit. The outer Try exists only
            ' for its Finally, which clears poCommon on both the success path and the throwing
            ' path. The page is loaded into HtmlContainer, the host set up by InitHtmlContainer
            ' during PreInit.
            Try
                'Charger la page HTML
                My.Component.ApplicationManager.HtmlContainer.SetContentPath( _
                poCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                    Resources.GetStringValue("Var_AnimComp_Reference"), _
                                    Resources.GetStringValue("HtmlContainer_FileName")))
            Catch e As WindowsApplicationException
                'Sortie->Trace
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                ' Application exceptions from SetContentPath or from the URL building pass through
                ' unchanged after the trace is closed.
                Throw
            Catch ex As Exception
                'Déclaration et levée de l'exception
                Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
                ' Failures while loading the page are tagged with the Init number, one above the
                ' PreInit number.
                loEx.ErrorNumber = Enuexceptionnumber.AU7x588001_Init_Error
                Trace.TraceError("Error : " + loEx.ToString())

                'Sortie->Trace
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw loEx
            End Try
        Finally
            'Libération des ressources allouées
            poCommon = Nothing
        End Try

        'Sortie->Trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' The base Init runs only after the page path has been set without error.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete : C'est l'étape de fin d'initialisation.
    ''' </summary>
    ''' <remarks>
    ''' Historique des modifications
    ''' ===========================================================================================
    ''' Version     Date        Raison
    ''' -------------------------------------------------------------------------------------------
    ''' 1.20.20     02/07/10    Création
    ''' ===========================================================================================
    ''' </remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        'Début de la fonction->Trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        ' The Try body holds no work, so this step only traces its entry and exit and returns the
        ' base result.
        Try

        Catch e As WindowsApplicationException
            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            'Déclaration et levée de l'exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            loEx.ErrorNumber = Enuexceptionnumber.AU7x588001_InitComplete_Error
            Trace.TraceError("Error : " + loEx.ToString())

            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw loEx
        End Try

        'Sortie->Trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        ' The result of this step comes entirely from the base InitComplete.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest : C'est l'étape de pré test.
    ''' </summary>
    ''' <remarks>
    ''' Historique des modifications
    ''' ===========================================================================================
    ''' Version     Date        Raison
    ''' -------------------------------------------------------------------------------------------
    ''' 1.20.20     02/07/10    Création
    ''' ===========================================================================================
    ''' </remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        'Début de la fonction->Trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' The Try body holds no work here either, so PreTest only traces and defers to the base
        ' implementation.
        Try

        Catch e As WindowsApplicationException
            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            'Déclaration et levée de l'exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            loEx.ErrorNumber = Enuexceptionnumber.AU7x588001_PreTest_Error
            Trace.TraceError("Error : " + loEx.ToString())

            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw loEx
        End Try

        'Sortie->Trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' The result of this step comes entirely from the base PreTest.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test : C'est l'étape de test.
    ''' </summary>
    ''' <remarks>
    ''' Historique des modifications
    ''' ===========================================================================================
    ''' Version     Date        Raison
    ''' -------------------------------------------------------------------------------------------
    ''' 1.20.20     02/07/10    Création
    ''' ===========================================================================================
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        'Début de la fonction->Trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A new Result is assigned to the ByRef parameter, so the caller receives this object even
        ' though the function returns a ReadyState. The page element named "flash" is asked for
        ' its "Bravo" variable, and CBool converts the reply. True gives a score of 100 and False
        ' gives 0; for example, a reply of "true" scores 100. A reply that CBool cannot convert
        ' throws and is reported as a Test error.
        Try
            'Construction du résultat
            result = New Interfaces.AssignedUnit.Result()

            'Récupération de la réponse
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
                                                                                               "GetVariable", _
                                                                                               "Bravo")), _
                              100, 0)
            ' The score takes only the two values 0 and 100, so this single test chooses between
            ' the hint message and the well-done message. Both texts are read with
            ' GetBaseStringValue rather than GetStringValue.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch e As WindowsApplicationException
            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            ' Application exceptions raised while invoking the page member are passed on as they
            ' are, leaving result already assigned.
            Throw
        Catch ex As Exception
            'Déclaration et levée de l'exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            ' Conversion and invocation errors of any other kind are reported under the Test
            ' number.
            loEx.ErrorNumber = Enuexceptionnumber.AU7x588001_Test_Error
            Trace.TraceError("Error : " + loEx.ToString())

            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw loEx
        End Try

        'Sortie->Trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Ok is returned whatever the score, so a wrong answer is carried only by result.Score and
        ' result.Message, not by the ready state. The closing trace is also marked "Ok" here,
        ' which no other step does.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete : C'est l'étape de fin de test.
    ''' </summary>
    ''' <remarks>
    ''' Historique des modifications
    ''' ===========================================================================================
    ''' Version     Date        Raison
    ''' -------------------------------------------------------------------------------------------
    ''' 1.20.20     02/07/10    Création
    ''' ===========================================================================================
    ''' </remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        'Début de la fonction->Trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ' This closes the HTML host opened in PreInit. It happens before MyBase.TestComplete,
            ' and a failure here prevents the base step from running.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch e As WindowsApplicationException
            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            'Déclaration et levée de l'exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            loEx.ErrorNumber = Enuexceptionnumber.AU7x588001_TestComplete_Error
            Trace.TraceError("Error : " + loEx.ToString())

            'Sortie->Trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            ' A wrapped close failure carries the TestComplete number, the last one in the
            ' enumeration.
            Throw loEx
        End Try

        'Sortie->Trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Enumeration"

    ''' <summary>
    ''' This enumeration holds one error number per lifecycle step, with consecutive values in step
    ''' order from PreInit to TestComplete. It is Private, so these numbers are set only by the
    ''' catch blocks of this class.
    ''' </summary>
    Private Enum Enuexceptionnumber As Integer
        AU7x588001_PreInit_Error = 2224583
        AU7x588001_Init_Error = 2224584
        AU7x588001_InitComplete_Error = 2224585
        AU7x588001_PreTest_Error = 2224586
        AU7x588001_Test_Error = 2224587
        AU7x588001_TestComplete_Error = 2224588
    End Enum

#End Region

End Class
