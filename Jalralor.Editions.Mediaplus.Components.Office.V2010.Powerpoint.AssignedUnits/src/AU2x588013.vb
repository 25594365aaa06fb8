Imports System.Convert

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1

''' <summary>
''' Unité assignée de type Html
''' </summary>
Friend Class AU2x588013
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Enumération de toutes les exception possible de la classe 
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur inattendue non traitées durant la phase de pré - initialisation
        ''' </summary>
        AU2x588013_PreInit_Error = 2214820
        ''' <summary>
        ''' Erreur inattendue non traitées durant la phase d'initialisation
        ''' </summary>
        AU2x588013_Init_Error = 2214821
        ''' <summary>
        ''' Erreur inattendue non traitées durant la phase d'initialisation 
        ''' </summary>
        AU2x588013_InitComplete_Error = 2214822
        ''' <summary>
        ''' Erreur inattendue non traitées durant la phase de pré-test
        ''' </summary>
        AU2x588013_PreTest_Error = 2214823
        ''' <summary>
        ''' Erreur inattendue non traitées durant la phase du test
        ''' </summary>
        AU2x588013_Test_Error = 2214824
        ''' <summary>
        ''' Erreur inattendue non traitées durant la phase du testcomplete
        ''' </summary>
        AU2x588013_TestComplete_Error = 2214825
    End Enum

#Region "Variables privées"

#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Donne le type de l'Unité assignée
    ''' </summary>
    ''' <remarks>le type de AU</remarks>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Retourne le Guid de l'unité assignée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base Paths with the Component.Paths type. The getter uses DirectCast, so
    ''' it throws InvalidCastException if the base holds any other Paths type. The setter writes to
    ''' the base field, so the base sees the same object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region " méthodes surchargées visibilité public "

    ''' <summary>
    ''' pré - initialisation de l'unité assignée
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim oCommon As New Tools.Common()

        'Début log
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim oReadyState As AssignedUnit.ReadyState
        Dim sAuHtmlFile As String
        Try

            'Contrôle si les prérequis sont réunis pour pouvoir lancer l'unité assignée
            oReadyState = My.Component.PreInit.initAU(Resources)
            ' A failed prerequisite state is passed back unchanged, and MyBase.PreInit is skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log Fin 
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Initialisation du chemin de l'Html Principal
            sAuHtmlFile = oCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            'Contrôle si le fichier Html Principal est bien présent dans l'assigné
            oReadyState = My.Component.PreInit.IsHtmlFileExist(sAuHtmlFile, Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log Fin 
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            Else
                ' The HTML container is set up only after the file check passes. Init then uses
                ' HtmlContainer, so PreInit has to run first.
                My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
            End If

        Catch pexception As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is, so its own ErrorNumber survives.
            ' Any other exception is wrapped below with this class's phase number and keeps the
            ' original as inner exception.
            Throw
        Catch pexception As Exception
            ' The wrapped error is traced to the system trace before it is thrown, so it is logged
            ' even if the caller swallows it.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pexception)
            oException.ErrorNumber = enuExceptionNumber.AU2x588013_PreInit_Error
            'Tracer l'exception de façon système
            Trace.TraceError("Error : " & oException.ToString())
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
        End Try

        'Log Fin 
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is returned only when both checks above report Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation de l'unité assignée
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oCommon As New Tools.Common()

        'Début log
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Try

                ' The nested Try lets the outer Finally release oCommon whether the content path
                ' is set or an exception is thrown.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

            Catch pexception As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                'Log Fin 
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch pexception As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pexception)
                oException.ErrorNumber = enuExceptionNumber.AU2x588013_Init_Error
                'Tracer l'exception de façon système
                Trace.TraceError("Error : " & oException.ToString())
                'Log Fin 
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw oException
            End Try

        Finally
            oCommon = Nothing
        End Try

        'Log Fin 
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Post-traitement de l'initialisation
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Début log
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' testSave is set to False before FinalTasks runs, so every InitComplete starts from
            ' that value.
            My.Component.InitComplete.testSave = False

            ' A non-Ok state from FinalTasks is returned as is, and MyBase.InitComplete is then
            ' skipped.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            'Contrôle si les prérequis sont réunis pour pouvoir lancer l'unité assignée
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Log Fin 
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch pexception As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pexception As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pexception)
            oException.ErrorNumber = enuExceptionNumber.AU2x588013_InitComplete_Error
            'Tracer l'exception de façon système
            Trace.TraceError("Error : " & oException.ToString())
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        End Try

        'Log Fin 
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' les pré-calculs avant le test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'Début log
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


        Catch pexception As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch pexception As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pexception)
            oException.ErrorNumber = enuExceptionNumber.AU2x588013_PreTest_Error
            'Tracer l'exception de façon système
            Trace.TraceError("Error : " & oException.ToString())
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        End Try

        'Log Fin 
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' le test des données saisie par l'utilisateur
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Début log
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' result is ByRef, so the caller's variable is replaced here even when a later step
            ' throws.
            result = New Interfaces.AssignedUnit.Result()

            ' CBool turns whatever the animation returns for its "Bravo" variable into the score,
            ' so there is no partial credit: True gives 100, False or Nothing gives 0. A value
            ' CBool cannot convert raises InvalidCastException, which surfaces as
            ' AU2x588013_Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' This tests the score, not the flag, and relies on the score being only 0 or 100.
            If (result.Score = 0) Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch pexception As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pexception As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pexception)
            oException.ErrorNumber = enuExceptionNumber.AU2x588013_Test_Error
            'Tracer l'exception de façon système
            Trace.TraceError("Error : " & oException.ToString())
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException
        End Try

        'Log Fin 
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Unlike the other phases, MyBase.Test is never called; a completed test always reports
        ' Ok.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' post traitement après le test
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Début log
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' If closing the container fails, the error is rethrown and MyBase.TestComplete does
            ' not run.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch pexception As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pexception As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pexception)
            oException.ErrorNumber = enuExceptionNumber.AU2x588013_TestComplete_Error
            'Tracer l'exception de façon système
            Trace.TraceError("Error : " & oException.ToString())
            'Log Fin 
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException
        End Try

        'Log Fin 
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region " méthodes surchargées visibilité protected "

#End Region

#Region " Méthodes privées "

#End Region

End Class
