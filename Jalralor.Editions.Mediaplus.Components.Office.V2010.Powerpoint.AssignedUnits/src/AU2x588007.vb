' Runs one HTML-based exercise unit through a fixed lifecycle: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks the unit's resources and that the HTML container
' file exists, then opens the shared container. Init points that container at the same combined
' URL, Test reads a variable from the loaded content to score 100 or 0, and TestComplete closes
' the container. The container lives in My.Component.ApplicationManager, so these calls only work
' in this order. In every phase, WindowsApplicationException passes through unchanged and any
' other exception is wrapped with a phase-specific error number.
Option Strict On
Option Explicit On 
Option Infer Off
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU2x588007
    Inherits Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' One error number per lifecycle phase, consecutive in phase order. The matching catch block
    ''' puts it in ErrorNumber, so a logged failure shows which phase raised it.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588007_PreInit_Error = &H21CB80
        AU2x588007_Init_Error = &H21CB81
        AU2x588007_InitComplete_Error = &H21CB82
        AU2x588007_PreTest_Error = &H21CB83
        AU2x588007_Test_Error = &H21CB84
        AU2x588007_TestComplete_Error = &H21CB85
    End Enum

#End Region
    ''' <summary>
    ''' Reports this unit as HTML-based to code that works with it through the AssignedUnitModel
    ''' base.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AssignedUnitModel.enuAuType
        Get
            Return Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, which Visual Basic turns into the default value of the System.Guid
    ''' structure.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths. DirectCast throws InvalidCastException if the
    ''' stored object is not a Component.Paths. PreInit, Init and InitComplete all read their
    ''' locations through this property.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
        End Get

        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim common As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim readyStateValue As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' If resource initialisation is not Ok, its ready state goes straight back to the
            ' caller, and the file check and container creation are skipped.
            readyStateValue = My.Component.PreInit.initAU(Me.Resources)
            If readyStateValue.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyStateValue
            End If

            Dim path As String

            ' Joins the base animated-units URI, the unit's reference folder and the container
            ' file name. Init rebuilds this same URL, so both calls must keep the same resource
            ' keys.
            path = common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName"))

            ' Confirms the content file exists before any container is created, so a missing file
            ' gives a non-Ok state instead of an empty container.
            readyStateValue = My.Component.PreInit.IsHtmlFileExist(path, Resources)
            If readyStateValue.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateValue
            End If


            ' Creates the shared HTML container that Init, Test and TestComplete use later. It is
            ' only reached when both checks return Ok.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any error other than WindowsApplicationException is wrapped with the PreInit error
            ' number and logged through Trace.TraceError. The original is kept as the inner
            ' exception. Already-wrapped errors are rethrown as they are, so they are not wrapped
            ' twice.
            Dim exappli As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exappli.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AU2x588007.enuexceptionnumber.AU2x588007_PreInit_Error
            Trace.TraceError("Error : " & exappli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exappli
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Once every local step has succeeded, the base class decides the final PreInit ready
        ' state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim common As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' The outer Finally clears the local helper reference both on success and when either
            ' catch block rethrows.
            Try

                ' Relies on the container created in PreInit. If PreInit did not reach
                ' InitHtmlContainer, this call fails and is wrapped with the Init error number.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")))


            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As System.Exception
                Dim exappli As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                exappli.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AU2x588007.enuexceptionnumber.AU2x588007_Init_Error
                Trace.TraceError("Error : " & exappli.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw exappli
            End Try
        Finally
            common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Resets the shared testSave flag to False before FinalTasks receives the resources
            ' and paths.
            My.Component.InitComplete.testSave = False
            Dim readyStateValue As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            readyStateValue = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' A non-Ok result from FinalTasks is returned as it is, and the base InitComplete does
            ' not run.
            If readyStateValue.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyStateValue
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exappli As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exappli.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AU2x588007.enuexceptionnumber.AU2x588007_InitComplete_Error
            Trace.TraceError("Error : " & exappli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exappli
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' The Try block is empty, so neither catch can run. PreTest only writes its trace and
        ' hands off to the base class.
        Try
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim exappli As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exappli.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AU2x588007.enuexceptionnumber.AU2x588007_PreTest_Error
            Trace.TraceError("Error : " & exappli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exappli
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Because result is ByRef, the new Result object reaches the caller's variable even if
            ' a later line throws.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' Asks the loaded content for the variable "Bravo" and converts the answer with CBool.
            ' For example, an answer of True gives Score 100, and False gives 0. An answer that
            ' cannot be converted throws, and the error is wrapped with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})), 100, 0)
            ' The feedback text follows the score. It is read with GetBaseStringValue, unlike the
            ' path keys read elsewhere with GetStringValue.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim exappli As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exappli.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AU2x588007.enuexceptionnumber.AU2x588007_Test_Error
            Trace.TraceError("Error : " & exappli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exappli
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns a new Ok state instead of calling MyBase.Test, so the base class has no say in
        ' this phase's outcome.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Closes the container opened in PreInit. After this, Init and Test cannot reach it
            ' until PreInit runs again.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim exappli As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exappli.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.AU2x588007.enuexceptionnumber.AU2x588007_TestComplete_Error
            Trace.TraceError("Error : " & exappli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exappli
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


End Class
