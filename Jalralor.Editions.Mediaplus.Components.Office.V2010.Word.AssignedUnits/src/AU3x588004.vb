' Runs an exercise hosted in an HTML container through the base model's lifecycle phases. PreInit
' builds the container file's URL from the animated units base URI and two resource strings,
' checks that the file exists, and creates the container with the resource title. Init points the
' container at that same URL. Test reads a value from the hosted content and scores it, and
' TestComplete closes the container, so the container lives from PreInit to TestComplete. Each
' phase traces its entry and exit, rethrows WindowsApplicationException unchanged, wraps any other
' exception with that phase's error number, and on success defers to the base implementation,
' except Test.
#Region "Imports"

Option Strict On
Option Explicit On

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

#End Region

Friend Class AU3x588004
    Inherits AssignedUnitModel

#Region "Enum"

    ''' <summary>
    ''' Error numbers, one per phase, are assigned to the ErrorNumber of wrapping exceptions so a
    ''' caller can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x588004_PreInit_Error = 2204568
        AU3x588004_Init_Error = 2204569
        AU3x588004_InitComplete_Error = 2204570
        AU3x588004_PreTest_Error = 2204571
        AU3x588004_Test_Error = 2204572
        AU3x588004_TestComplete_Error = 2204573
    End Enum

#End Region

#Region "Constructeur(s)"


#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and exposes pioPaths as Component.Paths. CType fails with
    ''' InvalidCastException if pioPaths holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes"

    Public Overrides Function PreInit() As ReadyState

        Dim PreInitReadyState As ReadyState
        Dim WrkPath As String
        Dim iocCommon As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' On vérifie si le fichier HTML existe
            WrkPath = iocCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            ' When the file check is not Ok, that state is returned at once, so neither the
            ' container nor the base PreInit runs.
            PreInitReadyState = My.Component.PreInit.IsHtmlFileExist(WrkPath, Resources)

            If PreInitReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return PreInitReadyState
            End If

            ' Creation du Control HtmlContainer
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch myex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with Throw,
            ' which keeps its stack and error number, and only the end trace is added.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' creation de l'exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x588004_PreInit_Error
            Trace.TraceError("Error : " + myex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw myex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the caller gets the base PreInit result, not the file check state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState

        Dim iocCommon As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            Try
                ' Rebuilds the URL with the same three parts PreInit checked, so a change to the
                ' resource keys must be made in both places. It uses the HtmlContainer that
                ' PreInit set up.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(iocCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch myex As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw
            Catch ex As Exception
                ' creation de l'exception
                Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
                myex.ErrorNumber = enuExceptionNumber.AU3x588004_Init_Error
                Trace.TraceError("Error : " + myex.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw myex
            End Try

        Finally

            ' The Finally runs on both the success and the rethrow paths.
            iocCommon = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Its Try is empty, so in practice it only traces and returns the base InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

        Catch myex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' creation de l'exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x588004_InitComplete_Error
            Trace.TraceError("Error : " + myex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw myex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Its Try is empty as well, so it traces and returns the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try


        Catch myex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' creation de l'exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x588004_PreTest_Error
            Trace.TraceError("Error : " + myex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw myex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The result passed by reference is always replaced with a new Result, whatever the caller
    ''' supplied.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            result = New Result

            ' Calls GetVariable with "Bravo" on the "flash" member of the hosted content and
            ' converts the answer with CBool. A value that converts to True, such as "true",
            ' scores 100, and False or Nothing scores 0. A value that cannot convert throws and is
            ' wrapped with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})) = True, 100, 0)
            ' The message follows the score. A score of 0 picks the response hint, and 100 picks
            ' the well-done text.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch myex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' creation de l'exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x588004_Test_Error
            Trace.TraceError("Error : " + myex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw myex
        End Try

        ' Test returns Ok directly and never calls the base Test, and its end trace carries "Ok".
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' Closing the container here ends the lifetime that PreInit started. Any error is
            ' reported under the TestComplete error number.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch myex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' creation de l'exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x588004_TestComplete_Error
            Trace.TraceError("Error : " + myex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw myex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

End Class
