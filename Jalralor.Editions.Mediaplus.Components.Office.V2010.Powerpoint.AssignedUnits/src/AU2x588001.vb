' Runs one HTML-hosted exercise through the assigned-unit lifecycle of its base model. PreInit
' checks the resources and that the container page exists, then opens the HTML container, and Init
' points the container at that same page. InitComplete runs the final setup tasks, Test reads a
' variable from the embedded page to score the answer, and TestComplete closes the container. The
' container is shared state kept in My.Component.ApplicationManager, so Init and Test depend on
' PreInit having opened it. Every phase handles errors the same way: a WindowsApplicationException
' passes through unchanged, and any other exception is wrapped and tagged with that phase's number
' from the enum.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My

Class AU2x588001
    Inherits AssignedUnitModel

#Region "Enumeration des exceptions"
    ''' <summary>
    ''' Each value tags the wrapped exception thrown by one lifecycle phase, so ErrorNumber tells
    ''' which phase failed; the values run consecutively in phase order.
    ''' </summary>
    Private Enum enuexceptionnumber

        AU2x588001_PreInit_Error = 2214748
        AU2x588001_Init_Error = 2214749
        AU2x588001_InitComplete_Error = 2214750
        AU2x588001_PreTest_Error = 2214751
        AU2x588001_Test_Error = 2214752
        AU2x588001_TestComplete_Error = 2214753

    End Enum
#End Region
#Region "CONSTRUCTEURS"
    ''' <summary>
    ''' Constructeur par defaut
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        MyBase.New()

    End Sub
#End Region
#Region "PROPRIETES"

#Region "Public don't use - IMedia interface"
    ''' <summary>
    ''' Retourne uniquement AssignedUnitModel.enuAuType.Html
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            ' The unit is always reported as HTML, which matches the HTML container calls made in
            ' the phases below.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


#End Region

#Region "Protected don't use - IMedia interface"

    ''' <summary>
    ''' Retourne les chemins vers les dossiers d'architecture conventionnelle
    ''' </summary>
    Protected Overloads Property Paths() As Office.V2010.Powerpoint.Component.Paths
        Get
            ' Narrows the stored pioPaths value to the PowerPoint component's Paths type so that
            ' BaseAnimatedAusUri can be reached; CType throws InvalidCastException if the stored
            ' object is of an incompatible type.
            Return CType(pioPaths, Office.V2010.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#End Region

#Region "METHODES"

#Region "Public - AU0x002000a midlet"

    ''' <summary>
    ''' Phase de pré-initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim objTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim rsResult As ReadyState

            ' Resource initialisation must succeed first; a non-Ok state goes back to the caller
            ' as is, and the base PreInit is then not run.
            rsResult = My.Component.PreInit.initAU(Resources)
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsResult
            End If

            ' The page URL joins the base animated-units URI, the exercise folder reference and
            ' the container file name, both read from resources; Init rebuilds the same URL, so
            ' these keys must stay consistent in both places.
            Dim AniComp As String = objTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            ' A missing page ends PreInit with the returned state before the container is opened.
            rsResult = My.Component.PreInit.IsHtmlFileExist(AniComp, Resources)
            If (rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsResult
            End If
            ' The container is opened only after both checks pass; Init and Test rely on it
            ' existing.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original kept as the inner exception, then
            ' tagged with this phase's number.
            Dim objCmc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)

            objCmc.ErrorNumber = enuexceptionnumber.AU2x588001_PreInit_Error
#If TRACE Then
            Trace.TraceError([String].Concat("Error : ", objCmc.ToString()))
#End If
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw objCmc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only on the success path and supplies the returned state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Phase d'initialisation, cette phase peut servir à tranferer des données directement dans le pager.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function Init() As AssignedUnit.ReadyState
        Dim objTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            Try
                ' Points the container at the same URL that PreInit checked for existence.
                My.Component.ApplicationManager.HTMLContainer.SetContentPath(objTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception

                Dim objCmc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)

                objCmc.ErrorNumber = enuexceptionnumber.AU2x588001_Init_Error
#If TRACE Then
                Trace.TraceError([String].Concat("Error : ", objCmc.ToString()))
#End If
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw objCmc
            End Try
        Finally
            ' The helper is cleared whether the content path was set or an exception left the
            ' method.
            objTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overloads Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


            ' The flag is reset before the final tasks run; FinalTasks receives the resources and
            ' paths, and a non-Ok result replaces the base InitComplete result.
            My.Component.InitComplete.testSave = False

            Dim rsResult As ReadyState

            rsResult = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rsResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim objCmc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)

            objCmc.ErrorNumber = enuexceptionnumber.AU2x588001_InitComplete_Error
#If TRACE Then
            Trace.TraceError([String].Concat("Error : ", objCmc.ToString()))
#End If
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw objCmc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overloads Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' This phase does no work of its own; the result comes from the base PreTest.
        Try
            'nothing to do on this step

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim objCmc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)

            objCmc.ErrorNumber = enuexceptionnumber.AU2x588001_PreTest_Error
#If TRACE Then
            Trace.TraceError([String].Concat("Error : ", objCmc.ToString()))
#End If
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw objCmc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overloads Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' A new Result replaces whatever the caller passed by reference, so no earlier score
            ' is carried into this test.
            result = New AssignedUnit.Result()
            ' Asks the page's object named flash for its Bravo variable and converts it to
            ' Boolean: True scores 100 and False scores 0, so there is no partial credit. A value
            ' that CBool cannot convert raises an exception, which is wrapped as a Test error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' A score of 0 selects the response hint message and 100 selects the well-done
            ' message; both come from the base strings.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim objCmc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)

            objCmc.ErrorNumber = enuexceptionnumber.AU2x588001_Test_Error
#If TRACE Then
            Trace.TraceError([String].Concat("Error : ", objCmc.ToString()))
#End If
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw objCmc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Ok is returned directly instead of calling the base Test, so the outcome is carried in
        ' result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase de nettoyage.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that PreInit opened; any other failure here is wrapped as a
            ' TestComplete error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim objCmc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)

            objCmc.ErrorNumber = enuexceptionnumber.AU2x588001_TestComplete_Error
#If TRACE Then
            Trace.TraceError([String].Concat("Error : ", objCmc.ToString()))
#End If
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw objCmc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


#End Region

#End Region

End Class
