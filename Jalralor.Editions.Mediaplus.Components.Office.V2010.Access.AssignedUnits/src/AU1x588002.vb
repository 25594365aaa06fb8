' Runs one HTML-based assigned unit through the phases PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit checks that the container file exists at a URL built from resources
' and then opens the HTML container. Init gives that container the same URL, Test reads a flash
' variable from it to score the unit, and TestComplete closes it. Every phase opens and closes a
' trace, including on its error paths. Errors are rethrown unchanged if they are already
' WindowsApplicationException; any other error is wrapped with a phase-specific number and logged.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU1x588002
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Holds one error number per phase, with consecutive values, so a logged exception shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        au1x588002_preinit_error = 2247535
        au1x588002_init_error = 2247536
        au1x588002_initcomplete_error = 2247537
        au1x588002_pretest_error = 2247538
        au1x588002_test_error = 2247539
        au1x588002_testcomplete_error = 2247540
    End Enum

#End Region


#Region "Propriétés"

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so this accessor is reached only through
    ''' this class's type; it reads and writes the base field pioPaths directly.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return MyBase.pioPaths
        End Get

        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region


    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim oTools As New Tools.Common

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The URL joins three parts: the animated units base URI, a reference folder from
            ' resources, and the container file name. Init rebuilds the same URL, so a change to
            ' these keys must stay in step there.
            Dim sHtmlContainerPath As String = oTools.CombineUrl(Paths.BaseAnimatedAusUri, _
                                     Resources.GetStringValue("Var_AnimComp_Reference"), _
                                     Resources.GetStringValue("HtmlContainer_FileName"))
            ' If the file check fails, that failed state is returned as is, so the container is
            ' never opened and the base PreInit is not called.
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(sHtmlContainerPath, Resources)
            If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'L'initialisation a réussit
                ApplicationManager.InitHtmlContainer(Resources.Title)
            Else
                'L'initialisation a échouée
                Return oReadyState
            End If

        Catch Ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Ex As System.Exception
            ' Any other failure, such as one in CombineUrl or InitHtmlContainer, is wrapped with
            ' the PreInit number and logged before it is thrown.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, Ex)
            oEx.ErrorNumber = enuexceptionnumber.au1x588002_preinit_error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        Finally
            ' The Finally block also runs on the early Return of a failed ready state, so the
            ' helper is released on every path.
            oTools = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success, the result of the phase comes from the base class.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oCommonTools As New Tools.Common

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Points the container at the file that PreInit confirmed exists, using the same three URL
        ' parts.
        Try
            'Initialisation de la variable de l'objet HtmlContainer ActiveX
            ApplicationManager.HtmlContainer.SetContentPath( _
                oCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_AnimComp_Reference"), _
                Resources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As System.Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, e)
            we.ErrorNumber = enuexceptionnumber.au1x588002_init_error
            Trace.TraceError("Error : " & we.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw we
        Finally
            oCommonTools = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The Try is empty, so this phase only traces and returns the base result.
        Try
        Catch Ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, Ex)
            oEx.ErrorNumber = enuexceptionnumber.au1x588002_initcomplete_error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' Like InitComplete, this phase only traces and returns the base result.
        Try
        Catch Ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, Ex)
            oEx.ErrorNumber = enuexceptionnumber.au1x588002_pretest_error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'L'autoévaluation est presentes en flash, il faut donc récupérer son résultat
            result = New Interfaces.AssignedUnit.Result()
            ' Asks the container's "flash" element for its "Bravo" variable. A value that converts
            ' to True gives 100 and anything False gives 0. A value CBool cannot convert raises
            ' InvalidCastException, which is wrapped with the Test number.
            result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' Score can only be 0 or 100 here, so 0 selects the message giving the expected
            ' response and 100 selects the well-done message.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch Ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, Ex)
            oEx.ErrorNumber = enuexceptionnumber.au1x588002_test_error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        End Try

        ' The closing trace records "Ok" only when scoring succeeded; the error paths above close
        ' it without a status.
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok whatever the score, because the outcome travels to the caller through the
        ' ByRef result and not through the ready state. The base Test is not called.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        ' Closes the container whatever score Test produced. A failure while closing is wrapped
        ' with the TestComplete number.
        Try
            'Fermer la fenetre d'edition dans tous les cas (MediaPlus .net solide)
            ApplicationManager.CloseHtmlContainer()

        Catch Ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, Ex)
            oEx.ErrorNumber = enuexceptionnumber.au1x588002_testcomplete_error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The ready state for this last phase comes from the base class once the container is
        ' closed.
        Return MyBase.TestComplete
    End Function

End Class
