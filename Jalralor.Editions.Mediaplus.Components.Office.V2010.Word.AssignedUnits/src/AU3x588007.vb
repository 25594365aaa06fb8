' Runs an HTML-type assigned unit through its lifecycle phases, each of which returns a
' ReadyState. PreInit checks that the HTML container file exists, then configures the container,
' and Init points that container at the same file through the shared ApplicationManager. Test asks
' the embedded element named "flash" for its "Bravo" variable and turns it into a score of 100 or
' 0 with a matching message, and TestComplete closes the container. Each phase pairs its start and
' end traces on every exit path. It rethrows WindowsApplicationException unchanged and wraps any
' other exception with a phase-specific error number.
Imports System
Imports system.Convert
Imports System.Windows.Forms
Imports System.io
Imports Microsoft.VisualBasic


Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Friend Class AU3x588007

    Inherits AssignedUnitModel


#Region "Members"
    ''' <summary>
    ''' Énumération des codes erreurs de la classe.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        ''' <summary>
        ''' One consecutive code per lifecycle phase; each catch block sets its own code as
        ''' ErrorNumber on the wrapping exception, so the number identifies the phase that failed.
        ''' </summary>
        AU3x588007_PreInit_Error = 2204604
        AU3x588007_Init_Error = 2204605
        AU3x588007_InitComplete_Error = 2204606
        AU3x588007_PreTest_Error = 2204607
        AU3x588007_Test_Error = 2204608
        AU3x588007_TestComplete_Error = 2204609
    End Enum
#End Region
#Region "Constructors & destructors"
    ''' <summary>
    ''' Le constructeur par défaut
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Le type de l'unité.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' The unit reports itself as HTML, matching its use of the HTML container in every
            ' phase below.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' L'identifiant de l'unité.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim lGuid As System.Guid
            Return lGuid
        End Get
    End Property

    ''' <summary>
    ''' Les chemins du composant.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' The value is kept in the inherited pioPaths field and cast on each read, so a value
            ' there that is not a Component.Paths makes this getter throw InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' La méthode d'initialisation du composant.
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité.</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Helper that joins the base animated URI, the reference and the file name read from
        ' resources into one URL.
        Dim lComStructTools As New Tools.Common

        ' Every exit from this method (early return, both catches, normal end) calls FinTrace, so
        ' start and end traces stay paired.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            'Vérification de la bonne présence du fichier html dans le répertoire destination.
            Dim lHtmlFileName As String = lComStructTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName"))
            ' The existence check returns a full ReadyState rather than a Boolean, so its own
            ' state and details can be passed straight back to the caller.
            Dim lParamInitLesson As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(lHtmlFileName, Me.Resources)
            ' When the file is missing or the check is otherwise not ok, the method returns early,
            ' skipping container configuration and the base PreInit.
            If Not lParamInitLesson.ReadyState = AssignedUnit.ReadyState.EnuReadyState.ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return lParamInitLesson
            End If
            'Configuration du conteneur html.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' An already-wrapped application exception is rethrown as is, keeping its stack trace
            ' and error number instead of wrapping it a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception, logged, and
            ' rethrown with the PreInit code.
            Dim lComponentExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            lComponentExc.ErrorNumber = enuexceptionnumber.AU3x588007_PreInit_Error
            Trace.TraceError("Error : " & lComponentExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lComponentExc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only after the file check passed and the container was configured; the final
        ' state comes from the base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' La méthode d'initialisation du composant.
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité.</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim lComStructTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' The content path is built from the same three parts as in PreInit, so the file loaded
        ' here is the one whose existence PreInit checked.
        Try
            'definition de l'url du conteneur
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(lComStructTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim lComponentExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            lComponentExc.ErrorNumber = enuexceptionnumber.AU3x588007_Init_Error
            Trace.TraceError("Error : " & lComponentExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw lComponentExc
        Finally
            ' Runs on success and on failure alike, after the catch blocks.
            lComStructTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' On success the state comes from the base Init.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' La méthode d'initialisation post adaptation des éléments d'interface.
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité.</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim lComponentExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            lComponentExc.ErrorNumber = enuexceptionnumber.AU3x588007_InitComplete_Error
            Trace.TraceError("Error : " & lComponentExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw lComponentExc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        ' This phase does no work of its own beyond tracing; its state comes from the base
        ' InitComplete.
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' La méthode appelée par l'interface graphique avant l'appel Test.
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité.</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            'Instruction Création du message de l'erreur et du log.
            Dim lComponentExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            lComponentExc.ErrorNumber = enuexceptionnumber.AU3x588007_PreTest_Error
            Trace.TraceError("Error : " & lComponentExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lComponentExc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' As with InitComplete, the state returned is the base PreTest result.
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Fonction appelée lors du clic sur le bouton évaluer
    ''' </summary>
    ''' <returns>retourne un ReadyState à OK</returns>
    Public Overrides Function Test(ByRef aResult As Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' aResult is ByRef, so the caller's variable is replaced by this new Result, not
            ' filled in.
            aResult = New Result
            ' CBool converts whatever the element returns: "true" gives 100 and "false" or Nothing
            ' gives 0. A string that cannot be converted throws and is wrapped with the Test code,
            ' so only the scores 100 and 0 can be set.
            aResult.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0) ' Affectation du score en fonction de la variable de l'animation
            ' The score alone picks the message: 0 gets the response text, any other score (here
            ' only 100) gets the well-done text.
            If aResult.Score = 0 Then aResult.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp") Else aResult.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp") 'Affectation du message de retour en fonction du score
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim lComponentExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            lComponentExc.ErrorNumber = enuexceptionnumber.AU3x588007_Test_Error
            Trace.TraceError("Error : " & lComponentExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw lComponentExc
        End Try
        ' Only the success path passes the extra "Ok" argument to the end trace.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Unlike the other phases, Test always returns a new ok state of its own and does not call
        ' the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ok)
    End Function
    ''' <summary>
    ''' La méthode appelée par l'interface graphique après l'appel de Test.
    ''' </summary>
    ''' <returns>L'état de préparation de l'unité.</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Appel de la méthode permettant de fermer le conteneur Html.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim lComponentExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            lComponentExc.ErrorNumber = enuexceptionnumber.AU3x588007_TestComplete_Error
            Trace.TraceError("Error : " & lComponentExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lComponentExc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' After the container is closed, the final state comes from the base TestComplete.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
