' An assigned unit that shows an HTML page in a container window and scores the learner by reading
' a variable from the page's embedded flash content. PreInit builds the page URL from the
' component's base animated-units URI and two resource strings, checks that the file exists, and
' creates the container. Init then points the container at that same URL, so PreInit must run
' first. Test reads the "Bravo" variable to set the score and message, and TestComplete closes the
' container. Each phase records start and end traces and rethrows a WindowsApplicationException
' unchanged, while any other exception is wrapped with that phase's own error number.
Option Explicit On
Option Strict On

Imports System.Diagnostics
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports System.Runtime.InteropServices

Class AU1x588001
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers placed on wrapped exceptions, one per lifecycle phase, so a logged error shows
    ''' which phase of this unit failed.
    ''' </summary>
    Private Enum enuexceptionnumber

        au1x588001_preinit_error = 2247529
        au1x588001_init_error = 2247530
        au1x588001_initcomplete_error = 2247531
        au1x588001_pretest_error = 2247532
        au1x588001_test_error = 2247533
        au1x588001_testcomplete_error = 2247534

    End Enum

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Reports the Html kind, which matches the HTML container this unit drives.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Casts the base class's shared pioPaths field to this component's Paths type, and the setter
    ''' writes to that same field; CType throws InvalidCastException if pioPaths holds some other
    ''' type.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Helper used here only to join URL parts; the Finally block drops the reference whichever
        ' way the method exits.
        Dim oAUCommon As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.Common = New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.Common()

        'Start Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Check file Exists
            Dim sContainerPath As String = oAUCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            ' The existence check returns a ReadyState, and only an Ok state lets the container be
            ' created.
            Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(sContainerPath, Me.Resources)
            If oReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'create html container Form
                My.Component.ApplicationManager.InitHtmlContainer(MyBase.Resources.Title)
            Else
                ' A non-Ok state goes straight back to the caller, skipping container creation and
                ' the base PreInit; the Finally block still runs.
                Return oReady
            End If

        Catch oEx As WindowsApplicationException
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as it is, so an error number set deeper
            ' down is not replaced by this class's number.
            Throw
        Catch oEx As Exception
            ' Any other exception is wrapped with a French message naming this class, given the
            ' preinit number, and logged through Trace.TraceError before it is thrown.
            Dim ExWrapper As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, oEx)
            ExWrapper.ErrorNumber = CInt(enuexceptionnumber.au1x588001_preinit_error)
            Trace.TraceError("Error : " + ExWrapper.ToString)
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ExWrapper

        Finally
            oAUCommon = Nothing
        End Try
        'End Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The result comes from the base PreInit only once the file check passed and the container
        ' was created.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oAUCommon As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.Common = New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.Common()
        'Start Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Setting the content path uses the HtmlContainer created in PreInit; if it is not there,
        ' the failure is wrapped with the init number.
        Try
            'set Html file path 
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oAUCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
        Catch oEx As WindowsApplicationException
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oEx As Exception
            Dim ExWrapper As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oEx)
            ExWrapper.ErrorNumber = CInt(enuexceptionnumber.au1x588001_init_error)
            Trace.TraceError("Error : " + ExWrapper.ToString)
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ExWrapper
        Finally
            oAUCommon = Nothing
        End Try
        'End Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Start Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The Try block is empty, so InitComplete only adds tracing around the base result.
        Try
        Catch oEx As WindowsApplicationException
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oEx As Exception
            Dim ExWrapper As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oEx)
            ExWrapper.ErrorNumber = CInt(enuexceptionnumber.au1x588001_initcomplete_error)
            Trace.TraceError("Error : " + ExWrapper.ToString)
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ExWrapper
        End Try
        'End Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Start Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The Try block is empty, so PreTest only adds tracing around the base result.
        Try
        Catch oEx As WindowsApplicationException
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oEx As Exception
            Dim ExWrapper As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, oEx)
            ExWrapper.ErrorNumber = CInt(enuexceptionnumber.au1x588001_pretest_error)
            Trace.TraceError("Error : " + ExWrapper.ToString)
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ExWrapper
        End Try
        'End Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        'Start Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Because result is ByRef, any Result the caller passed in is replaced by this new
            ' object.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            With result

                ' Calls GetVariable("Bravo") on the page's "flash" element and converts the reply
                ' with CBool. For example, "true" gives True and a score of 100, while "false" or
                ' Nothing gives False and a score of 0. A reply that CBool cannot convert throws,
                ' and that exception is wrapped with the test error number.
                .Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

                ' Only the two scores 0 and 100 are possible, so this choice covers both: 0 takes
                ' the response message and 100 takes the well-done message, both from the base
                ' resources.
                If .Score = 0 Then
                    .Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
                Else

                    .Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")

                End If

            End With
        Catch oEx As WindowsApplicationException
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oEx As Exception
            Dim ExWrapper As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, oEx)
            ExWrapper.ErrorNumber = CInt(enuexceptionnumber.au1x588001_test_error)
            Trace.TraceError("Error : " + ExWrapper.ToString)
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ExWrapper
        End Try
        'End Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok whatever the score, without calling the base Test; a wrong answer shows only
        ' through Score and Message, not through the ready state.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Start Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        ' Closes the container window that PreInit opened and Init and Test used.
        Try
            '****************************
            ' Close html file Window
            '****************************
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch oEx As WindowsApplicationException
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oEx As Exception
            Dim ExWrapper As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, oEx)
            ExWrapper.ErrorNumber = CInt(enuexceptionnumber.au1x588001_testcomplete_error)
            Trace.TraceError("Error : " + ExWrapper.ToString)
            'End Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ExWrapper
        End Try
        'End Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After the window closes, the result comes from the base TestComplete.
        Return MyBase.TestComplete
    End Function

End Class
