' Runs an HTML-based assigned unit through its lifecycle phases, driving a shared HTML container
' held by My.Component.ApplicationManager. PreInit checks that the container page exists and
' creates the container, Init loads that page into it, Test reads a variable back from the page to
' score the answer, and TestComplete closes the container, so the phases must run in that order.
' Each phase logs entry and exit through TraceHelp. Any failure that is not already a
' WindowsApplicationException is wrapped in one carrying a phase-specific error number, logged,
' then rethrown.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Friend Class AU3x588009
Inherits AssignedUnitModel

#Region "Constructor"

    Public Sub New()

    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            ' Marks this unit as HTML-typed, matching the container-based flow below.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the Word component's Paths type; the getter casts the
    ''' shared pioPaths field, so it fails with InvalidCastException if that field holds an
    ''' incompatible object.
    ''' </summary>
    Protected Shadows Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

''' <summary>
''' Error numbers run consecutively, one per lifecycle phase, and are stamped on wrapped exceptions
''' so a logged failure identifies its phase.
''' </summary>
Private enum enuexceptionnumber
  AU3x588009_PreInit_Error = 2204622
AU3x588009_Init_Error =  2204623
AU3x588009_InitComplete_Error = 2204624
AU3x588009_PreTest_Error = 2204625
AU3x588009_Test_Error = 2204626
AU3x588009_TestComplete_Error = 2204627
End Enum

#End Region

#Region "Methods"

''' <summary>
''' Override la méthode PreInit de la classe de base
''' </summary>
Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Dim objFile As New Tools.Common
Dim pathFichier As String
Dim result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

Try
' The page URL is the animated-units base URI joined with the reference and file-name resource
' values; Init rebuilds the same URL, so both must stay in step.
pathFichier = objFile.CombineUrl(Paths.BaseAnimatedAusUri,{Resources.GetStringValue("Var_AnimComp_Reference") , Resources.GetStringValue("HtmlContainer_FileName")})
result = My.Component.PreInit.IsHtmlFileExist(pathFichier, Resources)

' On any non-Ok state the method returns early, skipping container creation and the base PreInit.
If Not result.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
	Return result
End If

' The container is created only after the file check passes; Init, Test and TestComplete all use
' this instance.
My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

Catch exHebex As WindowsApplicationException
TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
Throw
Catch ex As Exception
Dim exFinale As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
exFinale.ErrorNumber = enuexceptionnumber.AU3x588009_PreInit_Error
Trace.TraceError("Error : " & exFinale.ToString)
TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
Throw exFinale
End Try

' end PreInit
TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
' On success the base PreInit result is returned, so the base class still decides the final ready
' state.
Return MyBase.PreInit()

End Function

Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Dim objFic As New Tools.Common
TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

Try
Try
	' Requires the container created in PreInit; without it the HtmlContainer access fails and is
	' reported as Init_Error.
	My.Component.ApplicationManager.HtmlContainer.SetContentPath(objFic.CombineUrl(Paths.BaseAnimatedAusUri,{Resources.GetStringValue("Var_AnimComp_Reference") , Resources.GetStringValue("HtmlContainer_FileName")}))
Catch exHebex As WindowsApplicationException
	TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
	Throw
Catch ex As Exception
	Dim exFinale As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
	exFinale.ErrorNumber = enuexceptionnumber.AU3x588009_Init_Error
	Trace.TraceError("Error : " & exFinale.ToString)
	TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
	Throw exFinale
End Try
Finally
' Runs whether or not loading succeeded, after the inner handlers have already ended the trace on
' failure.
objFic = Nothing
End Try

' end Init
TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
Return MyBase.Init()
End Function

Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

Try

Catch exHebex As WindowsApplicationException
TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
Throw
Catch ex As Exception
Dim exFinale As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
exFinale.ErrorNumber = enuexceptionnumber.AU3x588009_InitComplete_Error
Trace.TraceError("Error : " & exFinale.ToString)
TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
Throw exFinale
End Try

' end InitComplete
TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
Return MyBase.InitComplete()
End Function

Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

Try

Catch exHebex As WindowsApplicationException
TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
Throw
Catch ex As Exception
Dim exFinale As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
exFinale.ErrorNumber = enuexceptionnumber.AU3x588009_PreTest_Error
Trace.TraceError("Error : " & exFinale.ToString)
TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
Throw exFinale
End Try

' end PreTest
TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
Return MyBase.PreTest()
End Function

   	Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

Try
result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

' The score is all-or-nothing: the page's "Bravo" variable, read through the "flash" element,
' converts with CBool; a value like "true" gives 100, "false" gives 0, and a value CBool cannot
' convert throws and is reported as Test_Error.
result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

' The feedback text follows the score, so the two always agree.
If result.Score = 0 Then
	result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
Else
	result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
End If
Catch exHebex As WindowsApplicationException
TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
Throw
Catch ex As Exception
Dim exFinale As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
exFinale.ErrorNumber = enuexceptionnumber.AU3x588009_Test_Error
Trace.TraceError("Error : " & exFinale.ToString)
TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
Throw exFinale
End Try

' Unlike the other phases, Test returns its own fresh Ok state instead of the base result, and
' closes its trace with an "Ok" tag.
TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

End Function

Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

Try
' Releases the container opened in PreInit; after this, Test can no longer query the page.
My.Component.ApplicationManager.CloseHtmlContainer()
Catch exHebex As WindowsApplicationException
TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
Throw
Catch ex As Exception
Dim exFinale As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
exFinale.ErrorNumber = enuexceptionnumber.AU3x588009_TestComplete_Error
Trace.TraceError("Error : " & exFinale.ToString)
TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
Throw exFinale
End Try

' end TestComplete
TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
Return MyBase.TestComplete()
End Function

#End Region

End Class
