' Runs an HTML-based assigned unit through the plugin lifecycle phases, each one bracketed by
' start and end trace calls. PreInit builds the container file URL from the animated units base
' URI and two resource strings, checks that the file exists and then initializes the shared HTML
' container with the resource title. Init loads that same URL into the container, Test reads a
' variable from the hosted content to score the learner, and TestComplete closes the container.
' Any other exception in a phase is wrapped in a WindowsApplicationException carrying that phase's
' error number, while an existing WindowsApplicationException passes through unchanged.
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions.BaseExceptions
Imports Jalralor.Editions.Common.Utility.ApplicationCall
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Imports component = Jalralor.Editions.Mediaplus.Components.Office.V2010.Word
Imports common = Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.Common
Imports htmlcontainermanager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.HtmlContainerManager


Friend Class AU3x588011
    Inherits AssignedUnitModel


    'Nom numero exception
    Private Enum enuexceptionnumber
        AU3x588011_PreInit_Error = 2204598
        AU3x588011_Init_Error = 2204599
        AU3x588011_InitComplete_Error = 2204600
        AU3x588011_PreTest_Error = 2204601
        AU3x588011_Test_Error = 2204602
        AU3x588011_TestComplete_Error = 2204603
    End Enum


#Region " Property "

    'Recuperation du GUID de l'AU


    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            ' Tells the host that this unit is shown through the HTML container rather than
            ' another kind of view.
            Return enuAuType.HTML
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    'zone access à la zone de parametrage
    Protected Property Paths() As component.Paths
        Get
            ' BaseAnimatedAusUri from these paths is the root of the container file URL that both
            ' PreInit and Init build.
            Return pioPaths
        End Get
        Set(ByVal value As component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Methode "


    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'initialisation de la classe commune
        Dim objectcommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ' The URL is the base URI combined with the reference and the container file name
            ' resources; Init rebuilds it the same way, so both places must change together or
            ' Init would load a file that PreInit never checked.
            Dim htmlfilename As String = objectcommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))


            'check the availability of the .html file
            Dim htmlFileExistState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(htmlfilename, Resources)
            ' On any state other than Ok, that state goes back to the caller as is, so the
            ' container is not initialized and the base PreInit is not called.
            If htmlFileExistState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return htmlFileExistState
            End If


            'Init of the htmlcontainer manager
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            ' An exception that is already a WindowsApplicationException is rethrown with its own
            ' error number and stack, after the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the original exception as inner
            ' exception, then logged before being thrown.
            Dim ieo As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ieo.ErrorNumber = enuexceptionnumber.AU3x588011_PreInit_Error
            Trace.TraceError("Error : " & ieo.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ieo
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when the file exists and the container was initialized without error.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'initialisation de la classe commune
        Dim objectcommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            'add the default container
            Try
                ' Points the container initialized in PreInit at the same container file URL that
                ' PreInit checked.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objectcommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim ieo As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                ieo.ErrorNumber = enuexceptionnumber.AU3x588011_Init_Error
                Trace.TraceError("Error : " & ieo.ToString)

                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw ieo
            End Try

        Finally
            ' Runs whether SetContentPath succeeds or throws, releasing the helper in both cases.
            objectcommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        ' The try block is empty, so this phase only traces and returns the base result; the
        ' handlers keep the same shape as the other phases.
        Try

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ieo As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ieo.ErrorNumber = enuexceptionnumber.AU3x588011_InitComplete_Error
            Trace.TraceError("Error : " & ieo.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ieo
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' No work of its own here either; the outcome is whatever the base PreTest returns.
        Try

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ieo As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ieo.ErrorNumber = enuexceptionnumber.AU3x588011_PreTest_Error
            Trace.TraceError("Error : " & ieo.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ieo
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function


    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try

            ' Because result is ByRef, the caller's reference is replaced by a new Result and any
            ' object it held before is dropped.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' Asks the element named flash for its Bravo variable and converts it with CBool, so
            ' the score is only ever 100 or 0; for example True or "true" gives 100, False or
            ' Nothing gives 0, and a value CBool cannot convert throws and is wrapped as a Test
            ' error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' The message key follows the score: a score of 0 gets the response message, 100 gets
            ' the well-done message.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ieo As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ieo.ErrorNumber = enuexceptionnumber.AU3x588011_Test_Error
            Trace.TraceError("Error : " & ieo.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw ieo
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Returns Ok directly without calling the base Test, so the readiness state does not
        ' depend on the score; the outcome travels only in result.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Closes the container set up in PreInit, ending its use by this unit before the base
            ' TestComplete runs.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ieo As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ieo.ErrorNumber = enuexceptionnumber.AU3x588011_TestComplete_Error
            Trace.TraceError("Error : " & ieo.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ieo
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
