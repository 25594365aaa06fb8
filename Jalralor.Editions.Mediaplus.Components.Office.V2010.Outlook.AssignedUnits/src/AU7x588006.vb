' An assigned unit that shows an HTML page and scores the user from a value read out of an
' embedded element named "flash". PreInit checks that the container page exists and asks
' ApplicationManager to initialize its HTML container, Init points that container at the page,
' Test reads the "Bravo" variable to set a score of 100 or 0 with a matching message, and
' TestComplete closes the container. Every phase rethrows WindowsApplicationException unchanged
' and wraps any other exception in one carrying that phase's error number.
Imports System.Xml.Serialization
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Type.Enum
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common

Friend Class AU7x588006
    Inherits AssignedUnitModel

#Region "Enum "

    ''' <summary>
    ''' Each lifecycle phase has its own number, set on the exception it wraps, so a logged error
    ''' tells which phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU7x588006_PreInit_Error = 2224620
        AU7x588006_Init_Error = 2224621
        AU7x588006_InitComplete_Error = 2224622
        AU7x588006_PreTest_Error = 2224623
        AU7x588006_Test_Error = 2224624
        AU7x588006_TestComplete_Error = 2224625
    End Enum

#End Region

#Region "Properties "

    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' A new Guid is built with the parameterless constructor on every read; nothing is stored in a
    ''' field.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member rather than overriding it, so code holding an
    ''' AssignedUnitModel reference does not reach this property; here it reads and writes pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods "

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCmn As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'verifier que le fichier existe
            Dim strUriHtmlContainer As String = oCmn.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})

            Dim oRS As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A state other than Ok is handed straight back to the caller, and the container is
            ' then not initialized.
            oRS = My.Component.PreInit.IsHtmlFileExist(strUriHtmlContainer, Resources)
            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oRS
            End If

            'et initialiser le CMO
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace and avoids wrapping an already wrapped
            ' error a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number and logged before it is thrown;
            ' the trace is closed on each exit path.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x588006_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Once the file is found and the container is initialized, the readiness result comes from
        ' the base class.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCmn As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' The inner Try turns failures into WindowsApplicationException, and the outer Finally
            ' clears oCmn on both success and failure.
            Try
                ' On initialise le chemin du HTML qui contient notre flash
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCmn.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                ex2.ErrorNumber = enuexceptionnumber.AU7x588006_Init_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw ex2
            End Try
        Finally
            oCmn = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Init returns whatever readiness the base class reports once the content path is set.
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        ' No work of its own is done here before delegating to the base class.
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x588006_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' No work of its own is done here before delegating to the base class.
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x588006_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Because result is ByRef, the caller's variable already holds this fresh Result even
            ' if the invocation below throws.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' GetVariable("Bravo") is invoked on the "flash" element and its return is passed
            ' through CBool, so a returned "false" gives 0 and "true" gives 100; a value CBool
            ' cannot convert throws and is wrapped with the Test number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' Score can only be 0 or 100 here, so this test picks between the two messages.
            If result.Score = 0 Then
                'message 
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                'message
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch exw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x588006_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw ex2
        End Try

        ' Unlike the other phases, Test returns Ok itself instead of calling the base class.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' Closes the container that PreInit initialized and that Init and Test used.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x588006_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' The final readiness comes from the base class once the container is closed.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
'=========================================================================
' END OF FILE
'=========================================================================
