' An HTML-type assigned unit that runs through the phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit builds the HTML container file path under
' Paths.BaseAnimatedAusUri from two resource strings, checks that the file exists and opens the
' shared HTML container; Init loads that same path into it; Test reads a value from the loaded
' content to score the unit; TestComplete closes the container. Call order matters: PreInit calls
' InitHtmlContainer before Init and Test use HtmlContainer, which all live in
' My.Component.ApplicationManager. Every phase rethrows WindowsApplicationException unchanged and
' wraps any other exception in one carrying a phase-specific error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Friend Class AU7x588002
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Only the first member is given a value, so the rest count up by one: Init_Error is 2224590
    ''' and TestComplete_Error is 2224594.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU7x588002_PreInit_Error = 2224589
        AU7x588002_Init_Error
        AU7x588002_InitComplete_Error
        AU7x588002_PreTest_Error
        AU7x588002_Test_Error
        AU7x588002_TestComplete_Error
    End Enum

#End Region 'Enumerations

#Region "Variables & Constantes"

#End Region 'Variables & Constantes

#Region "Constructeurs"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region 'Constructeurs

#Region "Proprietés"

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member rather than overriding it, so code holding this object through
    ''' an AssignedUnitModel reference reaches the base Paths, not this accessor to pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region 'Proprietés

#Region "Méthodes Friend"

#End Region 'Méthodes Friend

#Region "Méthodes Public"
#End Region 'Méthodes Public

#Region "Méthodes Overridable"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim n_loClass As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The path joins the base URI, then the reference folder, then the container file
            ' name, in that order; Init rebuilds the identical path, so the two must be changed
            ' together.
            Dim lsHtmlFilePath As String = n_loClass.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})
            Dim loReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(lsHtmlFilePath, Resources)

            ' On any state other than Ok, the state is returned at once, so the container is not
            ' opened and the base PreInit is not called.
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            ' WindowsApplicationException is rethrown as is, so an error already numbered deeper
            ' down keeps its own number instead of being rewrapped.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure, such as a missing resource key, becomes a
            ' WindowsApplicationException tagged AU7x588002_PreInit_Error, with the original kept
            ' as the inner exception.
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x588002_PreInit_Error}
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex1
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is returned only after the file check passed and the container was
        ' initialised.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim n_loClass As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Try
                ' This points the container opened in PreInit at the HTML file whose existence
                ' PreInit checked.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(n_loClass.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x588002_Init_Error}
                Trace.TraceError("Error : " & ex1.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw ex1
            End Try
        Finally
            ' The Finally runs on both success and failure, so the helper reference is released
            ' even when the wrapped exception is thrown.
            n_loClass = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x588002_InitComplete_Error}
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex1
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x588002_PreTest_Error}
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex1
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' A new Result is assigned before scoring, so the caller's reference is replaced even
            ' if the read below fails.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' The value read from the "flash" element is converted with CBool: True gives a score
            ' of 100, False or Nothing gives 0. A value CBool cannot convert, such as a
            ' non-boolean string, throws and is reported as AU7x588002_Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' The message follows the score, so a score of 0 gets the response text and 100 gets
            ' the well-done text.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x588002_Test_Error}
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex1
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test does not call the base method and returns Ok whatever the
        ' score, so a failed answer is reported through result, not through the ready state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Closing the container here ends the HTML session that PreInit opened.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x588002_TestComplete_Error}
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex1
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

End Class
