' This class is an assigned unit of HTML type, driven through the PreInit, Init, InitComplete,
' PreTest, Test and TestComplete phases that it overrides from AssignedUnitModel. PreInit checks
' that the container HTML file exists and then sets up the application manager's HTML container.
' Init loads that same file into the container, Test reads a variable from the loaded page to give
' a score of 100 or 0 with a message, and TestComplete closes the container. Because Init, Test
' and TestComplete all work on the container PreInit creates, the phases depend on that order.
' Every phase opens and closes a trace and handles exceptions in the same way, each with its own
' error number.
#Region " Imports "

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions

#End Region

Friend Class AU7x588004
    Inherits AssignedUnitModel


    ''' <summary>
    '''     AU Type.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member and views the inherited pioPaths field as Component.Paths.
    ''' DirectCast throws InvalidCastException if that field holds any other type. The setter writes
    ''' to the same field, so base-class code sees the value that was assigned here.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set

    End Property

    '   AU PreInit.
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        With New Tools.Common()
            'Démarrer la trace
            Call TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
            Try
                ' The URL joins the animated base URI with two resource strings. Init builds the
                ' identical URL, so a change to either place must be made in both.
                Dim sContainerHtmlPath As String = .CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))

                Dim readyStateResult = My.Component.PreInit.IsHtmlFileExist(sContainerHtmlPath, Resources)
                ' A state other than Ok ends the trace and is returned to the caller unchanged. In
                ' that case neither the container setup nor MyBase.PreInit runs.
                If readyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                    Return readyStateResult
                End If
                ' The container is initialised only after the file check has passed, and its title
                ' comes from the resources.
                My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

            Catch weExcep As WindowsApplicationException
                'Get back the Exception
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                ' A bare Throw rethrows a WindowsApplicationException that already carries its own
                ' number, and keeps its original stack trace.
                Throw
            Catch excp As Exception
                'Add details about the Exception that reraise
                Dim weExchg As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, excp)
                weExchg.ErrorNumber = enuexceptionnumber.AU7x588004_PreInit_Error
                Trace.TraceError("Error : " & weExchg.ToString)
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Throw weExchg
            End Try

            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        End With
        ' The base-class state is returned only after the file check and the container setup have
        ' both succeeded.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    '''     AU Init.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        With New Tools.Common()
            'Démarrer la trace
            Call TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
            Try
                ' This points the container created in PreInit at the same container file that
                ' PreInit checked for.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

            Catch weExcep As WindowsApplicationException
                'Get back the Exception
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw
            Catch excp As Exception
                'Add details about the Exception that reraise
                Dim weExchg As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, excp)
                weExchg.ErrorNumber = enuexceptionnumber.AU7x588004_Init_Error
                Trace.TraceError("Error : " & weExchg.ToString)
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw weExchg
            End Try
        End With
        Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    '''     Open and initializes the view.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Démarrer la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try


        Catch weExcep As WindowsApplicationException
            'Get back the Exception
            Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch excp As Exception
            'Add details about the Exception that reraise
            Dim weExchg As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, excp)
            weExchg.ErrorNumber = enuexceptionnumber.AU7x588004_InitComplete_Error
            Trace.TraceError("Error : " & weExchg.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw weExchg
        End Try
        ' This phase does no work of its own here, so on success it only closes its trace and
        ' returns the base-class result.
        Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    '''     AU PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Démarrer la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

        Catch weExcep As WindowsApplicationException
            'Get back the Exception
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch excp As Exception
            'Add details about the Exception that reraise
            Dim weExchg As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, excp)
            weExchg.ErrorNumber = enuexceptionnumber.AU7x588004_PreTest_Error
            Trace.TraceError("Error : " & weExchg.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw weExchg
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' As in InitComplete, success only traces and hands back the base-class PreTest state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    '''     Launch the test method
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        'Démarrer la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            ' VB names are case-insensitive, so Result is the ByRef parameter. A fresh object
            ' therefore replaces whatever the caller passed in. The score comes from the page's
            ' "Bravo" value, which is fetched through InvokeMember on "flash" with "GetVariable"
            ' and converted with CBool. For example, a returned "true" gives 100 and "false" gives
            ' 0. A value CBool cannot convert raises an exception, which is wrapped below with the
            ' Test error number.
            Result = New AssignedUnit.Result()
            'Call the score calculating method.
            Result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")) = True, 100, 0)
            'Prepare response message.
            If Result.Score = 0 Then
                ' Only the scores 0 and 100 are possible, so a score of 0 gets the response text
                ' and 100 gets the well-done text. Both strings come from the base resources.
                Result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                Result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch weExcep As WindowsApplicationException
            'Get back the Exception.
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch excp As Exception
            'Add details about the Exception that reraise.
            Dim weExchg As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, excp)
            weExchg.ErrorNumber = enuexceptionnumber.AU7x588004_Test_Error
            Trace.TraceError("Error : " & weExchg.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw weExchg
        End Try
        ' The trace closes with an "Ok" detail. The method then returns a new Ok state directly
        ' instead of calling MyBase.Test, so any base-class test logic is not run.
        Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    '''     AU TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Démarrer la trace

        Call TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' Closing the container ends the view that PreInit and Init set up. A failure here is
            ' handled like those of the other phases.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch weExcep As WindowsApplicationException
            'Get back the Exception
            Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch excp As Exception
            'Add details about the Exception that reraise
            Dim weExchg As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, excp)
            weExchg.ErrorNumber = enuexceptionnumber.AU7x588004_TestComplete_Error
            Trace.TraceError("Error : " & weExchg.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw weExchg
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region " Types "

    ''' <summary>
    ''' Enumération décrivant les numéros d'exceptions pour l'UA actuelle.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        ''' <summary>
        ''' Each phase's catch block assigns exactly one of these members to the ErrorNumber of the
        ''' wrapping exception. That way a logged error identifies both this class and the phase
        ''' that failed, so the values must stay distinct.
        ''' </summary>
        AU7x588004_PreInit_Error = 2224608
        AU7x588004_Init_Error = 2224609
        AU7x588004_InitComplete_Error = 2224610
        AU7x588004_PreTest_Error = 2224611
        AU7x588004_Test_Error = 2224612
        AU7x588004_TestComplete_Error = 2224613
    End Enum


#End Region

End Class
