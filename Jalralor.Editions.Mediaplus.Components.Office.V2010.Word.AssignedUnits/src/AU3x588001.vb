' An HTML assigned unit whose lifecycle phases drive a shared HTML container held by the
' application manager. PreInit builds the page location from the base animated URI and two
' resource strings, checks that the page exists and sets up the container with the unit title.
' Init points the container at that same location, Test reads a pass flag from the embedded Flash
' element to score the unit, and TestComplete closes the container. Init and Test rely on the
' container PreInit set up, so the phases must run in order. Each phase traces its entry and exit,
' rethrows a WindowsApplicationException unchanged, and wraps any other exception with a
' phase-specific error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>
''' Commantaires AssignedUnit AU3x588001
''' </summary>
''' <remarks></remarks>
Friend Class AU3x588001
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

#Region "Propriétés"
    ''' <summary>
    ''' Retourne le type de l'UP
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Retourne le GUID de la classe, s'il est parametré
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Instance du gestionnaire de chemin
    ''' </summary>
    ''' <value></value>
    ''' <returns>Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths</returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths
        Get
            ' Shadows the base property and casts the shared pioPaths field to the Word component
            ' Paths type; CType throws InvalidCastException if that field holds some other Paths
            ' type. The setter writes the same field, so the base class sees the assigned value.
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Phase de pré-initialisation du composant 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Used only for CombineUrl, which joins the base URI with the segments that follow.
        Dim commun As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.Common
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim etat As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Base animated URI, then the reference folder, then the container file name, all read
            ' from resources. Init rebuilds the same location, so both must change together.
            Dim fileName As String = commun.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})
            ' The returned state decides whether setup goes on; only Ok lets the container be set
            ' up.
            etat = My.Component.PreInit.IsHtmlFileExist(fileName, Me.Resources)
            ' Any state other than Ok is handed back unchanged. That skips InitHtmlContainer
            ' and MyBase.PreInit, so the viewer is never created for a missing page.
            If etat.ReadyState <> ReadyState.EnuReadyState.Ok Then Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return etat
            ' This must run before Init, which calls SetContentPath on the HtmlContainer this sets
            ' up.
            Call My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception and tagged
            ' PreInit_Error, then logged before the exit trace.
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuexceptionnumber.AU3x588001_PreInit_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exApp
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the page was found and the container set up; the base PreInit state is
        ' what the caller receives.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Phase d'initialisation du composant 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commun As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.Common()
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Set la path pour le HTML
            Try
                ' Loads the page located by the same combination used in PreInit into the
                ' container, replacing whatever content path it had.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(commun.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch exWinApp As Common.Exceptions.WindowsApplicationException
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                exApp.ErrorNumber = enuexceptionnumber.AU3x588001_Init_Error
                Trace.TraceError("Error : " & exApp.ToString)
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw exApp
            End Try
        Finally
            ' Runs whether or not the inner block threw, so the helper reference is released on
            ' every path.
            commun = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init result is returned only after the content path was set without error.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Phase d'initialisation du composant 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuexceptionnumber.AU3x588001_InitComplete_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exApp
        End Try
        ' No work of its own happens in this phase; it only adds entry and exit traces around the
        ' base InitComplete result.
        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Phase de pré-test du composant 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuexceptionnumber.AU3x588001_PreTest_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exApp
        End Try
        ' As with InitComplete, the phase adds only tracing and returns the base PreTest state.
        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Phase du test du composant 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'On récupère le Score et le Message dans le composant Flash
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            ' Calls GetVariable on the element named flash with the argument Bravo and converts
            ' the answer with CBool. For example, a returned string true gives 100, while false or
            ' Nothing gives 0; a value CBool cannot convert throws InvalidCastException, which is
            ' wrapped below with Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' Only the two scores 0 and 100 are possible, so the message is the response text for
            ' a failure and the well-done text for a pass.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exApp = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuexceptionnumber.AU3x588001_Test_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exApp
        End Try
        ' Unlike the other phases, the exit trace here carries the extra Ok argument.
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The state is built directly from the value 1 instead of calling MyBase.Test, so the base
        ' Test is never run for this unit.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(1)
    End Function
    ''' <summary>
    ''' Phase du testcomplete du composant 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container set up in PreInit before the base TestComplete runs.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch exWinApp As Common.Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuexceptionnumber.AU3x588001_TestComplete_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exApp
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only if the container closed without throwing.
        Return MyBase.TestComplete

    End Function


#End Region

#Region "Propriétés privées"

    '''<summary>
    ''' Classe listant les différents numéro d'exception
    ''' Rappel : 4 chiffres pour les classes / UP (enu...)
    ''' 4 chiffres pour le numéro d'exception
    ''' Tout ceci sur 32 bits positifs, le premier chiffre ne peut pas dépassé 2
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuexceptionnumber

        ''' <summary>
        ''' The later members number themselves upward from this value: Init_Error is 2204545 and
        ''' TestComplete_Error is 2204549. Inserting a member in the middle shifts every later
        ''' number, so new entries belong at the end.
        ''' </summary>
        AU3x588001_PreInit_Error = 2204544
        AU3x588001_Init_Error
        AU3x588001_InitComplete_Error
        AU3x588001_PreTest_Error
        AU3x588001_Test_Error
        AU3x588001_TestComplete_Error

    End Enum

#End Region

End Class
