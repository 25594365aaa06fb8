' An assigned unit that shows an HTML container page and scores the user from a variable read back
' out of that page. Each override handles one lifecycle step and then hands over to the base
' implementation, except Test, which returns OK itself. PreInit checks that the page file exists
' and initialises the container window, Init loads the page into it, InitComplete runs the final
' checks on the user's saved files, Test reads the result, and TestComplete closes the container.
' Any exception other than WindowsApplicationException is wrapped with a per-step number from
' enuexceptionnumber, and a WindowsApplicationException is rethrown unchanged.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Friend Class AU2x588012
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Fixed at Html for this unit.
    ''' </summary>
    Public Overrides ReadOnly Property [Type]() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Returns System.Guid.Empty rather than a distinct identifier.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Backed by pioPaths. PreInit, Init and InitComplete all read it, so it must be set before
    ''' PreInit runs; if it is Nothing, reading BaseAnimatedAusUri throws and is wrapped as a
    ''' PreInit error.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Overrides"

#Region "PreInit"
    Public Overrides Function PreInit() As ReadyState
        ' Used only to join the URL parts below.
        Dim oCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim PreInitStatus As ReadyState
        Try
            'appel à la méthode d'initialisation du composant
            PreInitStatus = My.Component.PreInit.initAU(Resources)
            ' A non-OK status from initAU is returned as is, so the file check and container setup
            ' are skipped.
            If PreInitStatus.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return PreInitStatus
            End If


            'Vérifie si le fichier Html existe
            Dim sPath As String = oCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            ' sPath joins BaseAnimatedAusUri with the reference and file name resources. Init
            ' builds the same path to load the page, so the two must stay in step.
            PreInitStatus = My.Component.PreInit.IsHtmlFileExist(sPath, Resources)
            If PreInitStatus.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitStatus
            End If


            'Initialisation de la fenêtre du componet Html
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            ' Rethrown with Throw so the existing error number and stack trace are kept.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, given the
            ' PreInit error number, logged, and thrown.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuexceptionnumber.AU2x588012_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when both checks return OK and the container has been initialised.
        Return MyBase.PreInit()
    End Function
#End Region

    Public Overrides Function Init() As ReadyState
        Dim oCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                ' Loads into the container initialised in PreInit the same page whose existence
                ' PreInit checked.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                e.ErrorNumber = enuexceptionnumber.AU2x588012_Init_Error
                Trace.TraceError("Error : " & e.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw e
            End Try
        Finally
            ' The Finally block releases the helper on both the success and the error path.
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#Region "InitComplete"
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Temporise tant que l'utilisateur n'a pas cliqué sur le bouton sauver
            My.Component.InitComplete.testSave = False

            'vérifie si les fichiers enregistrés par l'utilisateur existent
            Dim retour As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-OK result from FinalTasks is returned directly, and the base InitComplete is
            ' not called.
            If retour.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return retour
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuexceptionnumber.AU2x588012_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region


#Region "PreTest"
    ''' <summary>
    ''' The Try block holds no code, so the outcome is the base PreTest's result.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Code spécifique à l'unité d'affectation ici, doit être invariable en fonction du contexte
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuexceptionnumber.AU2x588012_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Replaces whatever the caller passed in, so the ByRef result is always a new object
            ' on success.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' Calls GetVariable("Bravo") on the page's "flash" element and converts the reply with
            ' CBool. For example, "true" gives 100 and "false" gives 0. A reply that CBool cannot
            ' convert throws and is wrapped as a Test error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' Only two scores are possible, so any zero score gets the response message and 100
            ' gets the well-done message.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuexceptionnumber.AU2x588012_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns OK itself instead of the base Test result.
        Return New ReadyState(ReadyState.EnuReadyState.OK)
    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container window that PreInit initialised.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuexceptionnumber.AU2x588012_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

    ''' <summary>
    ''' One number per lifecycle step, with consecutive values, used as ErrorNumber on wrapped
    ''' exceptions so a logged error identifies the step that failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x588012_PreInit_Error = 2214814
        AU2x588012_Init_Error = 2214815
        AU2x588012_InitComplete_Error = 2214816
        AU2x588012_PreTest_Error = 2214817
        AU2x588012_Test_Error = 2214818
        AU2x588012_TestComplete_Error = 2214819
    End Enum

End Class
