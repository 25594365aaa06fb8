' Runs one HTML-type activity through the assigned-unit life cycle and scores it from a value read
' back from the page. PreInit readies the component, builds the activity address from the animated
' base path, the "Var_AnimComp_Reference" resource and the container file name, checks that the
' file exists and prepares the HTML container. Init points that container at the same address,
' InitComplete runs the component's final tasks, Test reads the page's "Bravo" variable into a
' score and message, and TestComplete closes the container. Each phase rethrows
' WindowsApplicationException unchanged, wraps any other exception with its own error number, and
' otherwise returns the base class result.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component


Friend Class AU2x588002
    Inherits AssignedUnitModel


#Region "Properties"

    ''' <summary>
    ''' Reports this unit as the Html kind, matching the HTML container that the phases below drive.
    ''' </summary>
    Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the inherited Paths member, and both accessors go through the inherited
    ''' pioPaths field. Every phase here reads BaseAnimatedAusUri through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Public function"


    ''' =================================================================================
    ''' <summary>
    ''' Traitements effectués avant le test.
    ''' ( base test ).
    ''' Pas d'accès à l'interface du client.
    ''' </summary>
    ''' <returns>Résultat de la pré-initialisation </returns>
    ''' =================================================================================

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Holds the file-existence check result, so that a non-Ok state can be passed back to the
        ' caller as it is.
        Dim rep As AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Absolute address of the activity page, built from three parts whose joining is left to
        ' CombineUrl.
        Dim LstrHtmlActivityAbsoluteUri As String
        Try
            'Initialisation du component
            Dim ret As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok component initialisation is returned at once, so no address is built, no
            ' file is checked and base PreInit is not reached.
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            Else
                'initialisation de l'ausUri
                LstrHtmlActivityAbsoluteUri = oCommon.CombineUrl(Paths.BaseAnimatedAusUri, CType(Resources.GetStringValue("Var_AnimComp_Reference"), String), CType(Resources.GetStringValue("HtmlContainer_FileName"), String))

                'Vérification que le fichier existe
                rep = My.Component.PreInit.IsHtmlFileExist(LstrHtmlActivityAbsoluteUri, Resources)
                ' When the page is not found, that state is returned before the container is
                ' prepared, and base PreInit is skipped.
                If rep.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return rep
                End If

                'Initialisation du conteneur html
                My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
            End If
        Catch ex As WindowsApplicationException
            ' Exceptions already of the application type pass through untouched, so they keep
            ' their own error number and stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception and tagged with
            ' the PreInit error number before being traced and thrown.
            Dim appexcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appexcept.ErrorNumber = enuexceptionnumber.AU2x588002_PreInit_Error
            Trace.TraceError("Error : " & appexcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appexcept
        End Try

        ' Reached only when initialisation and the file check both returned Ok and the container
        ' was prepared; the final state then comes from the base class.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' =================================================================================
    ''' <summary>
    ''' Traitements effectués avant le test.
    ''' Pas d'accès à l'interface du client.
    ''' </summary>
    ''' <returns>Résultat de l'initialisation</returns>
    ''' =================================================================================
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Rebuilds the same address that PreInit checked, from the same three parts, so the
            ' container loads the page whose existence was confirmed. Changing one construction
            ' without the other would load an unchecked file.
            Try
                'Définition du path du container html
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, CType(Resources.GetStringValue("Var_AnimComp_Reference"), String), CType(Resources.GetStringValue("HtmlContainer_FileName"), String)))
            Catch ex As WindowsApplicationException
                ' The trace is closed before every exit, including rethrows, so each DebutTrace
                ' has a matching FinTrace.
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim appexcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                appexcept.ErrorNumber = enuexceptionnumber.AU2x588002_Init_Error
                Trace.TraceError("Error : " & appexcept.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw appexcept
            End Try
        Finally
            ' Runs on success and on failure alike, dropping the helper reference after the
            ' address is built.
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' =================================================================================
    ''' <summary>
    ''' Traitements effectués avant le test.
    ''' Pas d'accès à l'interface du client.
    ''' </summary>
    ''' <returns>Résultat de l'initialisation</returns>
    ''' =================================================================================
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Cleared before FinalTasks runs, so the final tasks always start with testSave set to
            ' False.
            My.Component.InitComplete.testSave = False

            'Appel a la class de finalisation du component
            Dim ret As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok result from FinalTasks goes back to the caller, and base InitComplete is
            ' not called.
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appexcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appexcept.ErrorNumber = enuexceptionnumber.AU2x588002_InitComplete_Error
            Trace.TraceError("Error : " & appexcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appexcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' =================================================================================
    ''' <summary>
    ''' Traitements effectués avant le test.
    ''' Pas d'accès à l'interface du client.
    ''' </summary>
    ''' <returns>Résultat du pré-test</returns>
    ''' =================================================================================
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Only opens and closes the trace around the phase before handing back the base PreTest
        ' result.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appexcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appexcept.ErrorNumber = enuexceptionnumber.AU2x588002_PreTest_Error
            Trace.TraceError("Error : " & appexcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appexcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function


    ''' =================================================================================
    ''' <returns>Résultat du test</returns>
    ''' =================================================================================
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Scores the activity and returns the outcome through the ByRef result, not through the
        ' returned state.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Initialisation des variables locales 
            result = New AssignedUnit.Result
            ' Calls GetVariable("Bravo") on the page element named "flash" and converts the answer
            ' to Boolean. True gives a score of 100 and False gives 0; a value that cannot convert
            ' raises an exception that is wrapped below as the Test error.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), Boolean) = True, 100, 0)
            ' The message depends only on the score: 0 gets the response text and 100 gets the
            ' well-done text, both read from the base string resources.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appexcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appexcept.ErrorNumber = enuexceptionnumber.AU2x588002_Test_Error
            Trace.TraceError("Error : " & appexcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appexcept
        End Try
        ' Ok is returned whether the score is 0 or 100, since a failed answer is not an error
        ' here; base Test is not called.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' =================================================================================
    ''' <returns>Résutlat du post test</returns>
    ''' =================================================================================
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that PreInit prepared and Init and Test used, once the score
            ' has been taken.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appexcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appexcept.ErrorNumber = enuexceptionnumber.AU2x588002_TestComplete_Error
            Trace.TraceError("Error : " & appexcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appexcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The state returned is the base class result, after the container has been closed.
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Private functions"

#End Region

#Region "Private enumeration"
    ''' =================================================================================
    ''' <summary>
    ''' Enuméré des erreurs
    ''' </summary>
    ''' =================================================================================
    Private Enum enuexceptionnumber
        ''' <summary>
        ''' One consecutive code per phase, set on wrapped exceptions so that the failing phase can
        ''' be told from the error number alone.
        ''' </summary>
        AU2x588002_PreInit_Error = 2214754
        AU2x588002_Init_Error = 2214755
        AU2x588002_InitComplete_Error = 2214756
        AU2x588002_PreTest_Error = 2214757
        AU2x588002_Test_Error = 2214758
        AU2x588002_TestComplete_Error = 2214759
    End Enum
#End Region

End Class
