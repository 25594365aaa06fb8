' Implements one assigned unit that shows an HTML page in the application's shared HTML container
' and scores the learner by reading a variable from the embedded content. The lifecycle runs
' PreInit, Init, InitComplete, PreTest, Test and TestComplete in that order. PreInit checks that
' the page exists and calls InitHtmlContainer. Init points the container at the same URL, Test
' reads the "Bravo" variable to give a score of 100 or 0, and TestComplete closes the container.
' Each phase closes its trace before leaving. It rethrows a WindowsApplicationException unchanged
' and wraps any other exception with its own phase error number.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.My
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU3x588002
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers are consecutive, one per lifecycle phase, and are set on the wrapping
    ''' exception so that a logged failure shows which phase raised it.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU3x588002_PreInit_Error = 2204556
        AU3x588002_Init_Error = 2204557
        AU3x588002_InitComplete_Error = 2204558
        AU3x588002_PreTest_Error = 2204559
        AU3x588002_Test_Error = 2204560
        AU3x588002_TestComplete_Error = 2204561
    End Enum

#Region "Overriding Properties"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Shadows the base Paths and reads the inherited pioPaths field through DirectCast. Reading
    ''' throws InvalidCastException if the field holds any other type, and setting writes the same
    ''' field, so the base class sees the new value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Overrided Methods"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oCommonTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The URL joins the animated base URI, the component reference and the container file
            ' name. Init builds the identical URL, so both places must use the same three parts.
            Dim usHtmlFileFullPath As String = oCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                        Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                        Me.Resources.GetStringValue("HtmlContainer_FileName"))


            ' A non-Ok state from the existence check is returned as is. That skips
            ' InitHtmlContainer and the base PreInit, so the container is not set up for a missing
            ' page.
            Dim oRes As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(usHtmlFileFullPath, Me.Resources)
            If oRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The early return bypasses the closing trace at the end of the method, so the
                ' trace is closed here.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRes
            End If
            'REFACTORISATION 1 AU = 1 NAVIGATEUR
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is already numbered, so it is rethrown untouched and
            ' keeps its original error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException. It is written to the diagnostics trace before the
            ' rethrow.
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuexceptionnumber.AU3x588002_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is reached only when the file check is Ok and container
        ' initialisation did not throw.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oCommonTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                ' Relies on PreInit having called InitHtmlContainer. Otherwise the container
                ' reached through HtmlContainer may not be ready for the content path.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                                    Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                                    Me.Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim oWindowsApplicationException As WindowsApplicationException
                oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                oWindowsApplicationException.ErrorNumber = enuexceptionnumber.AU3x588002_Init_Error
                System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw oWindowsApplicationException
            End Try
        Finally
            ' Runs on both success and failure, after any catch block has closed the trace.
            oCommonTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' InitComplete adds only tracing and the error-wrapping pattern around the base result.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuexceptionnumber.AU3x588002_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' PreTest, like InitComplete, only traces and defers to the base implementation.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuexceptionnumber.AU3x588002_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' result is ByRef, so the caller's variable is replaced by a fresh Result even if it
            ' already held one.
            result = New Interfaces.AssignedUnit.Result
            ' Calls GetVariable("Bravo") on the "flash" element and converts the reply with CBool.
            ' For example, a reply of "True" gives a score of 100 and "False" gives 0. A reply
            ' CBool cannot convert throws, and that exception is wrapped with the Test error
            ' number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' Only the two possible scores exist, so zero selects the response message and
            ' anything else selects the well-done message. Both come from base string resources.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuexceptionnumber.AU3x588002_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsApplicationException
        End Try
        ' Unlike the other phases, the closing trace here carries "Ok". The method returns a fresh
        ' Ok state rather than the base Test result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closing the container ends this unit's use of it. The container should not be
            ' touched after this call without a new PreInit.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuexceptionnumber.AU3x588002_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only after the container closed without an
        ' exception.
        Return MyBase.TestComplete
    End Function
#End Region

End Class
