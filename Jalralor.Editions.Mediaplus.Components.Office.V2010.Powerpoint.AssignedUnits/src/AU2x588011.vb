' Runs one HTML-based assigned unit through the lifecycle phases its base model defines.
' Pre-initialization loads the unit's resources, checks that its HTML container page exists and
' creates the shared container. Initialization points that container at the page, and completion
' runs the component's final tasks. The test reads a flag from the hosted content to score the
' answer, and test completion closes the container. Each phase traces entry and exit, rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own phase error
' number; a phase that gets a non-Ok state returns it early, otherwise it defers to the base
' implementation.
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Microsoft.Office.Interop
Imports PowerPointApp = Microsoft.Office.Interop.PowerPoint.Application
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU2x588011


    Inherits AssignedUnitModel

#Region "Enumérations"

    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per lifecycle phase and consecutive from
    ''' 2214808 to 2214813, so a logged number identifies the phase that failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588011_PreInit_Error = 2214808
        AU2x588011_Init_Error = 2214809
        AU2x588011_InitComplete_Error = 2214810
        AU2x588011_PreTest_Error = 2214811
        AU2x588011_Test_Error = 2214812
        AU2x588011_TestComplete_Error = 2214813
    End Enum

#End Region

#Region "Implementation des propriétés"

    ''' <summary>
    ''' Always reports Html, whatever the unit's state.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives a Paths-typed view over the inherited pioPaths field. If the field holds another type,
    ''' CType throws InvalidCastException; if it holds Nothing, the later BaseAnimatedAusUri access
    ''' throws. Either way the PreInit or Init catch block wraps the error.
    ''' </summary>
    Protected Overloads Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Implémentation des méthodes"

#Region "PreInit"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim lclsCommun As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim strPath As String
            ' Resources must load first, because every key used to build the page URL below is
            ' read from them.
            Dim lenuReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If lenuReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' The page URL joins three parts: the animated-units base URI, the component
                ' reference and the container file name. Init rebuilds the same URL from the same
                ' keys, so the two must stay in step.
                strPath = lclsCommun.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                     Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                     Resources.GetStringValue("HtmlContainer_FileName"))


                ' Stops before any container is created when the page is missing, and hands back
                ' that check's own state.
                Dim lenuReadyState3 As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(strPath, Resources)
                If lenuReadyState3.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return lenuReadyState3
                End If
                ' Creates the shared container titled from the resources. Init, Test and
                ' TestComplete all work on this container, so it must exist before they run.
                ApplicationManager.InitHtmlContainer(Resources.Title)

            Else
                ' Returns the failed resource state unchanged so the caller sees why
                ' pre-initialization stopped.
                Return lenuReadyState
            End If
        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch exp As Exception
            Dim exWrapper As WindowsApplicationException

            ' Any exception that is not already a WindowsApplicationException is wrapped here so
            ' callers always receive one that carries the PreInit number. Those already of that
            ' type pass through above and keep their own number.
            exWrapper = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            exWrapper.ErrorNumber = enuexceptionnumber.AU2x588011_PreInit_Error
            Trace.TraceError("Error : " & exWrapper.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWrapper

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim lclsCommun As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                ' Loads into the container created by PreInit the same URL whose file PreInit
                ' checked, so this call depends on PreInit having succeeded.
                ApplicationManager.HtmlContainer.SetContentPath(lclsCommun.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                        Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                        Resources.GetStringValue("HtmlContainer_FileName")))

            Catch exApp As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch exp As Exception
                Dim exWrapper As WindowsApplicationException

                exWrapper = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
                exWrapper.ErrorNumber = enuexceptionnumber.AU2x588011_Init_Error
                Trace.TraceError("Error : " & exWrapper.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw exWrapper
            End Try
        Finally
            ' Releases the helper on both the normal and the exceptional path.
            lclsCommun = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Clears the shared testSave flag before FinalTasks runs. The flag is reached through
            ' the component type rather than this instance, so it would otherwise keep a value set
            ' earlier.
            My.Component.InitComplete.testSave = False

            ' Passes the typed Paths view; a non-Ok state from the final tasks is returned at once
            ' and skips the base InitComplete.
            Dim lenuReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            If lenuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lenuReadyState
            End If


        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exp As Exception
            Dim exWrapper As WindowsApplicationException

            exWrapper = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            exWrapper.ErrorNumber = enuexceptionnumber.AU2x588011_InitComplete_Error
            Trace.TraceError("Error : " & exWrapper.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWrapper
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"
    ''' <summary>
    ''' Adds nothing beyond tracing and error wrapping; the result comes from the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exp As Exception
            Dim exWrapper As WindowsApplicationException

            exWrapper = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            exWrapper.ErrorNumber = enuexceptionnumber.AU2x588011_PreTest_Error
            Trace.TraceError("Error : " & exWrapper.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWrapper
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Because result is ByRef, any object the caller passed in is replaced by a fresh one.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            ' Asks the hosted page for the Bravo variable of its flash member and converts the
            ' answer with CBool. True gives a score of 100 and False gives 0. A value that CBool
            ' cannot convert throws and is wrapped with the Test number.
            result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")) = True, 100, 0)

            ' The feedback message follows the score: 0 gets the response hint and 100 gets the
            ' well-done text, both read from base resources.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exp As Exception
            Dim exWrapper As WindowsApplicationException

            exWrapper = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            exWrapper.ErrorNumber = enuexceptionnumber.AU2x588011_Test_Error
            Trace.TraceError("Error : " & exWrapper.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWrapper
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok whether the answer was right or wrong; the outcome travels only in
        ' result.Score.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the shared container after Test has read its answer from it.
            ApplicationManager.CloseHtmlContainer()

        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exp As Exception
            Dim exWrapper As WindowsApplicationException

            exWrapper = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            exWrapper.ErrorNumber = enuexceptionnumber.AU2x588011_TestComplete_Error
            Trace.TraceError("Error : " & exWrapper.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWrapper
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
