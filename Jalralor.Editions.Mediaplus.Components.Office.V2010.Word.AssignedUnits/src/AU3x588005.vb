' Runs an assigned unit that shows an HTML page and scores the learner from a variable read back
' out of that page. The phases chain through the shared HtmlContainer on ApplicationManager.
' PreInit checks that the page file exists and sets up the container, and Init points the
' container at that same URL. Test reads the "Bravo" variable through InvokeMember to build the
' score and message, and TestComplete closes the container. Every phase lets
' WindowsApplicationException pass through unchanged, and it wraps any other exception with the
' phase's own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.My.Component
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU3x588005 : Inherits AssignedUnitModel

#Region " Constructor "

   Public Sub New()
   End Sub

#End Region

#Region " Enum "
   ''' <summary>
   ''' Error numbers 2204580 to 2204585, one per lifecycle phase, copied into ErrorNumber when a
   ''' phase wraps an unexpected exception so the log shows which phase failed.
   ''' </summary>
   Private Enum enuexceptionnumber
       AU3x588005_PreInit_Error = 2204580
       AU3x588005_Init_Error = 2204581
       AU3x588005_InitComplete_Error = 2204582
       AU3x588005_PreTest_Error = 2204583
       AU3x588005_Test_Error = 2204584
       AU3x588005_TestComplete_Error = 2204585
   End Enum
#End Region

   ''' <summary>
   ''' Reports this unit as an Html unit to whatever selects behaviour by unit type.
   ''' </summary>
   Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
       Get
           Return AssignedUnitModel.enuAuType.Html
       End Get
   End Property

   Public Overrides ReadOnly Property Guid() As System.Guid
       Get
           Dim toResult As System.Guid
           Return toResult
       End Get
   End Property

#Region " Properties "

   ''' <summary>
   ''' Gives typed access to the inherited pioPaths field as the Word component's Paths class. CType
   ''' throws InvalidCastException if the field holds another Paths type. The setter writes the same
   ''' field, so base code sees the new value.
   ''' </summary>
   Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths
       Get
           Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
       End Get
       Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
           pioPaths = value
       End Set
   End Property

#End Region

#Region " Methods "

   Public Overrides Function PreInit() As AssignedUnit.ReadyState
       Dim l_AssignedUnitCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.Common()
       TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
       Try
           ' Builds the page URL from the animated-units base URI plus two resource values, the
           ' component reference folder and the container file name. Init rebuilds the identical
           ' URL, so both must change together.
           Dim l_sPath As String = l_AssignedUnitCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})
           Dim l_ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(l_sPath, Resources)
           ' A missing file makes this return the check's non-Ok state straight away, skipping
           ' container setup and the base PreInit.
           If l_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
               Return l_ReadyState
           End If
           My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
       Catch oENIE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
           TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
           Throw
       Catch fooEx As Exception
           Dim toEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), fooEx)
           toEx.ErrorNumber = enuexceptionnumber.AU3x588005_PreInit_Error
           Trace.TraceError("Error : " & toEx.ToString())
           TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
           Throw toEx
       End Try
       ' Base PreInit runs only after the file check passed and the container was set up.
       TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
       Return MyBase.PreInit()
   End Function

   Public Overrides Function Init() As AssignedUnit.ReadyState
       Dim l_Common As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.Common()
       TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
       Try
           Try
               ' Loads the same page URL that PreInit checked into the shared HTML container.
               ApplicationManager.HtmlContainer.SetContentPath(l_Common.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
           Catch oENIE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType().ToString, "Init")
               Throw
           Catch fooEx As Exception
               Dim toEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), fooEx)
               toEx.ErrorNumber = enuexceptionnumber.AU3x588005_Init_Error
               Trace.TraceError("Error : " & toEx.ToString())
               TraceHelp.FinTrace(Me.GetType().ToString, "Init")
               Throw toEx
           End Try
       Finally
           ' The Finally runs on both the success and the rethrow paths, so the helper reference
           ' is released whichever way Init exits.
           l_Common = Nothing
       End Try
       TraceHelp.FinTrace(Me.GetType().ToString, "Init")
       Return MyBase.Init()
   End Function

   ''' <summary>
   ''' Adds only tracing and the standard error wrapping around the base InitComplete result.
   ''' </summary>
   Public Overrides Function InitComplete() As AssignedUnit.ReadyState
       TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
       Try
       Catch oENIE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
           TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
           Throw
       Catch fooEx As Exception
           Dim toEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), fooEx)
           toEx.ErrorNumber = enuexceptionnumber.AU3x588005_InitComplete_Error
           Trace.TraceError("Error : " & toEx.ToString())
           TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
           Throw toEx
       End Try
       TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
       Return MyBase.InitComplete()
   End Function

   ''' <summary>
   ''' Adds only tracing and the standard error wrapping around the base PreTest result.
   ''' </summary>
   Public Overrides Function PreTest() As AssignedUnit.ReadyState
       TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
       Try
       Catch oENIE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
           TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
           Throw
       Catch fooEx As Exception
           Dim toEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), fooEx)
           toEx.ErrorNumber = enuexceptionnumber.AU3x588005_PreTest_Error
           Trace.TraceError("Error : " & toEx.ToString())
           TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
           Throw toEx
       End Try
       TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
       Return MyBase.PreTest()
   End Function

   ''' <summary>
   ''' Replaces the caller's result with a new Result, scores it from the embedded object, and
   ''' returns Ok directly instead of the base Test result.
   ''' </summary>
   Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
       TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
       Try
           result = New AssignedUnit.Result()

           'Renseignement du score
           result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

           ' Score is only ever 0 or 100, so testing for 0 picks the "response" message for a
           ' failed attempt and the "well done" message otherwise.
           If result.Score = 0 Then
               'Renseignement du Message
               result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
           Else
               'Renseignement du Message
               result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
           End If
       Catch oENIE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
           TraceHelp.FinTrace(Me.GetType().ToString, "Test")
           Throw
       Catch fooEx As Exception
           Dim toEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), fooEx)
           toEx.ErrorNumber = enuexceptionnumber.AU3x588005_Test_Error
           Trace.TraceError("Error : " & toEx.ToString())
           TraceHelp.FinTrace(Me.GetType().ToString, "Test")
           Throw toEx
       End Try

       ' The extra "Ok" argument marks a successful exit in the trace, unlike the other phases.
       TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
   End Function

   Public Overrides Function TestComplete() As AssignedUnit.ReadyState
       TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
       Try
           ' Closes the HTML container that PreInit set up, so the base TestComplete runs only
           ' once the container has closed without error.
           My.Component.ApplicationManager.CloseHtmlContainer()
       Catch oENIE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
           TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
           Throw
       Catch fooEx As Exception
           Dim toEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), fooEx)
           toEx.ErrorNumber = enuexceptionnumber.AU3x588005_TestComplete_Error
           Trace.TraceError("Error : " & toEx.ToString())
           TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
           Throw toEx
       End Try
       TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
       Return MyBase.TestComplete()
   End Function
#End Region

End Class
