' Runs an assigned unit whose exercise is an HTML page shown in the application's HTML container,
' through a fixed lifecycle of PreInit, Init, InitComplete, PreTest, Test and TestComplete.
' PreInit checks that the page exists and opens the container, Init loads the page, Test scores
' the attempt from a value read inside the page, and TestComplete closes the container. Each phase
' rethrows a WindowsApplicationException unchanged and wraps any other exception with its own
' error number, closing its trace first. A successful phase hands over to the base class, except
' Test, which builds its own result.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1

Friend Class AU7x588008
    Inherits AssignedUnitModel

#Region "Enum"

    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapping exception so a caller can tell
    ''' which phase failed. The values run consecutively in phase order, from 2224632 for PreInit to
    ''' 2224637 for TestComplete.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU7x588008_PreInit_Error = 2224632
        AU7x588008_Init_Error = 2224633
        AU7x588008_InitComplete_Error = 2224634
        AU7x588008_PreTest_Error = 2224635
        AU7x588008_Test_Error = 2224636
        AU7x588008_TestComplete_Error = 2224637
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' PreInit and Init build the page URL from BaseAnimatedAusUri, so this must be set before
    ''' either runs. A Nothing value fails there, and the failure is wrapped with that phase's error
    ''' number.
    ''' </summary>
    Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Procédure permettant de valider unités
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Dim clComTools = New Tools.Common()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Permet que la classe sache si les fichiers nécessaires à son fonctionnement sont présents
            Dim strHtmlPath As String = clComTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")})
            Dim oHtmlReadyState As ReadyState = My.Component.PreInit.IsHtmlFileExist(strHtmlPath, Me.Resources)

            ' If the page is missing or otherwise not Ok, that state is returned as it is: the
            ' container is not opened and the base PreInit is skipped.
            If oHtmlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oHtmlReadyState
            End If

            ' The container is opened, with the resource title, only after the page has been
            ' found.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack and error number, so a failure already
            ' classified deeper down is not relabelled as a PreInit error.
            Throw

        Catch ex As Exception

            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oAppEx.ErrorNumber = enuexceptionnumber.AU7x588008_PreInit_Error
            Trace.TraceError("Error : " & oAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The trace is closed before the base call, so time spent in the base PreInit falls
        ' outside this trace.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' initialisation 
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim clComTools = New Tools.Common()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try

            Try

                ' The page is loaded into the container that PreInit opened.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(clComTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")}))

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw

            Catch ex As Exception

                Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                oAppEx.ErrorNumber = enuexceptionnumber.AU7x588008_Init_Error
                Trace.TraceError("Error : " & oAppEx.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw oAppEx

            End Try

        Finally
            ' Runs whether the inner block succeeds or throws, after the inner handlers have
            ' already closed the trace.
            clComTools = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        'Retourne le code erreur
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oAppEx.ErrorNumber = enuexceptionnumber.AU7x588008_InitComplete_Error
            Trace.TraceError("Error : " & oAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' pretest de l'assigned unit 
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oAppEx.ErrorNumber = AU7x588008.enuexceptionnumber.AU7x588008_PreTest_Error
            Trace.TraceError("Error : " & oAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Permet de tester
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Because result is ByRef, the caller sees this new object at once. If the read below
            ' throws, the caller is left with this fresh result holding no score.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            ' The value read from the page's embedded element is converted with CBool: "True"
            ' gives a score of 100, "False" or Nothing gives 0. A value that cannot be converted
            ' throws and is reported with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' The message depends only on whether the score is 0. Since the score can only be 0 or
            ' 100, this chooses between the response hint and the well-done text.
            If 0 = result.Score Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oAppEx.ErrorNumber = AU7x588008.enuexceptionnumber.AU7x588008_Test_Error
            Trace.TraceError("Error : " & oAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oAppEx

        End Try

        ' The trace closes with "Ok" even when the score is 0, because the Ok state means the test
        ' ran, not that it was passed.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' The result always reaches this point as Ok, and pass or fail is carried only by
        ' result.Score. Unlike the other phases, the base Test is not called.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Fonction permettant de finaliser le test
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' Closes the container opened in PreInit, ending the exercise shown to the user.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oAppEx.ErrorNumber = enuexceptionnumber.AU7x588008_TestComplete_Error
            Trace.TraceError("Error : " & oAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base TestComplete runs only after the container has closed without error.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
