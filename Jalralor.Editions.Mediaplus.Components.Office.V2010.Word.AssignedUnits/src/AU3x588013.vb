Option Strict On
Option Explicit On
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common

''' <summary>
''' This assigned unit runs an animated HTML exercise. PreInit checks the page and prepares the
''' viewer, Init loads the page, Test reads the outcome and TestComplete closes the viewer.
''' </summary>
Friend Class AU3x588013
    Inherits AssignedUnitModel

    ''' <summary>
    ''' There is one consecutive number per lifecycle phase, from 2204574 for PreInit to 2204579
    ''' for TestComplete.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU3x588013_PreInit_Error = 2204574
        AU3x588013_Init_Error = 2204575
        AU3x588013_InitComplete_Error = 2204576
        AU3x588013_PreTest_Error = 2204577
        AU3x588013_Test_Error = 2204578
        AU3x588013_TestComplete_Error = 2204579
    End Enum

#Region "Constructeur"

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get

            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base field is cast to Component.Paths. A field of another type makes the
            ' cast throw, and inside a phase that becomes the phase's numbered error.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes automatiques"

#End Region

#Region "Méthodes d'AssignedUnitModel"

    ''' <summary>
    ''' Pré-Initialisation de l'unité affectée.
    ''' </summary>
    ''' <returns>Indique la réussite ou l'erreur de l'exécution, et passe l'unité affectée à l'étape suivante.</returns>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim pReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' This URL must stay built the same way as the content path set in Init. Otherwise
            ' the file checked here is not the one that gets loaded.
            Dim containerUrl As String = oCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName"))
            pReadyState = My.Component.PreInit.IsHtmlFileExist(containerUrl, Resources)
            ' Any state other than Ok is handed back unchanged. The viewer is then never
            ' initialised and the base PreInit is skipped.
            If pReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Every exit path closes its trace so each DebutTrace has a matching FinTrace.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pReadyState
            End If
            'Appel de l’initialisation du composant pour charger l’HTML.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException

            ' Exceptions that are already WindowsApplicationException keep their own error
            ' number. Throw without an argument rethrows them with their original stack.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with this phase's number, so the trace shows
            ' which step failed.
            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuexceptionnumber.AU3x588013_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only after the file check passed and the HTML container
        ' was initialised.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialise l'unité affectée avant sa « réalisation. 
    ''' </summary>
    ''' <returns>Un ReadyState qui indique le succès ou l’échec de l’appel, et un Message éventuel.</returns>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Try
                'Charge l'APPLICATION dans le composant.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                oException.ErrorNumber = enuexceptionnumber.AU3x588013_Init_Error
                Trace.TraceError("Error : " & oException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw oException
            End Try



        Finally
            ' The Finally block runs on both success and rethrow, so the helper is released
            ' either way.
            oCommon = Nothing
        End Try

        ' This is reached only when loading the content raised no exception.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Informe l'unité affectée que le socle a complété ses propres opérations d'initialisation.
    ''' </summary>
    ''' <returns>Un ReadyState qui indique le succès ou l’échec de l’appel.</returns>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuexceptionnumber.AU3x588013_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Informe l’unité affectée que le socle est sur le point d’invoquer le » ssd composant d’unité affectée (heure actuelle) méthode test.
    ''' </summary>
    ''' <returns>Un ReadyState qui indique le succès ou l'échec de l’appel.</returns>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuexceptionnumber.AU3x588013_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Demande à l’unité affectée pour tester lui-même.
    ''' </summary>
    ''' <param name="result"> Un Result référence à travers laquelle l'unité assignée peut retourner des informations supplémentaires au socle. Le socle ne doit kepp cette référence et ignorer toutes les valeurs suivantes actions modifier sa valeur. Son contenu doit être utilisé par le socle pendant le. »Résultat procédure de chargement (synchrone ou asynchrone). Dans de nombreux cas, le socle peut ignorer cette référence. L’appel « Résultat créateur ne modifie pas la valeur de cette.  »Result, alors ignorer cette référence est sage pratique dans ces situations.</param>
    ''' <returns>Un ReadyState qui indique le succès ou l'échec de l’appel.</returns>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'récupération du score
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Score is all or nothing: 100 when the page's "flash" member returns a value that
            ' converts to True for "Bravo", otherwise 0. A Nothing result converts to False
            ' and scores 0. A value that cannot convert to Boolean throws and is wrapped as
            ' the Test error.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), Boolean), 100, 0)
            ' Score can only be 0 or 100 here, so testing for 0 is enough to pick the failure
            ' message.
            If result.Score = 0 Then

                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuexceptionnumber.AU3x588013_Test_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException

        End Try

        ' The extra "Ok" marks the end trace of a successful test only. The error paths end
        ' the trace without it.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns Ok itself instead of calling MyBase.Test, so the base test step never
        ' runs for this unit.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Indique à l’unité affectée que le socle « décharge ».
    ''' </summary>
    ''' <returns>Un ReadyState qui indique le succès ou l’échec de l’appel.</returns>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' This closes the viewer opened in PreInit, and it must run after Test has read
            ' the score. A failure here is reported with the TestComplete number.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuexceptionnumber.AU3x588013_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes internes"

#End Region

End Class
