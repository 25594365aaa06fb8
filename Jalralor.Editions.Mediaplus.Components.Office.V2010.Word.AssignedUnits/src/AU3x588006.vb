' Runs one assigned unit that shows an HTML container page and scores the learner from a variable
' read out of an embedded "flash" member. The phases override AssignedUnitModel and share the
' container held by My.Component.ApplicationManager. PreInit checks that the page file exists and
' calls InitHtmlContainer. Init points HtmlContainer at the same URL, Test reads the variable into
' a score and message, and TestComplete closes the container, so the phases depend on this order.
' In each phase a WindowsApplicationException is rethrown as is, and any other exception is
' wrapped with that phase's error number from the private enum, logged and thrown.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component

Friend Class AU3x588006
    Inherits AssignedUnitModel

#Region "Attributes - Properties"
#Region "Enum"
    ''' <summary>
    ''' Only the first member has an explicit value, and each later one adds one, so Init_Error is
    ''' 2204593 and TestComplete_Error is 2204597. Inserting or reordering members changes the
    ''' numbers reported for every phase after that point.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU3x588006_PreInit_Error = 2204592
        AU3x588006_Init_Error
        AU3x588006_InitComplete_Error
        AU3x588006_PreTest_Error
        AU3x588006_Test_Error
        AU3x588006_TestComplete_Error
    End Enum
#End Region
#End Region
#Region "Constructors"

#End Region
#Region "Functions - Private"

#End Region
#Region "Properties"
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Shadows hides any base member named Paths. A call made through an AssignedUnitModel
    ''' reference therefore does not reach this property. PreInit and Init read BaseAnimatedAusUri
    ''' from the value it keeps in pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "Methods - Friend"

#End Region
#Region "Functions - Public"
#Region "Methods - Public"
#End Region
#Region "Phases"

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim sPath As String
            Dim ret As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Joins the base animated URI, the component reference and the container file name
            ' from resources. Init rebuilds exactly this URL, so changing any of the three keys
            ' affects both phases.
            sPath = colTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            ret = My.Component.PreInit.IsHtmlFileExist(sPath, Resources)


            ' A failed file check returns its own ReadyState instead of throwing. This skips
            ' InitHtmlContainer and the base PreInit, so the unit reports not-ready with no
            ' container created.
            If ret.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ret
            End If

            ' The container is titled from the unit's Resources.Title.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            ' Anything else is wrapped with the original as the inner exception, so the cause
            ' stays available in the logged text.
            Dim wapex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wapex.ErrorNumber = enuexceptionnumber.AU3x588006_PreInit_Error
            Trace.TraceError("Error : " & wapex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wapex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the file check returned Ok and the container was initialised.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' The inner Try wraps errors, and the outer Finally drops the colTools reference
            ' whether or not an exception escapes.
            Try
                ' Loads the same URL that PreInit checked for existence into the container created
                ' there.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(colTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch ex As System.Exception
                Dim wapex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                wapex.ErrorNumber = enuexceptionnumber.AU3x588006_Init_Error
                Trace.TraceError("Error : " & wapex.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw wapex

            End Try
        Finally
            colTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Nothing here can raise, so this phase only traces and then defers to the base
        ' InitComplete.
        Try


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim wapex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wapex.ErrorNumber = enuexceptionnumber.AU3x588006_InitComplete_Error
            Trace.TraceError("Error : " & wapex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wapex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' As in InitComplete, only tracing and the base PreTest call take effect.
        Try


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim wapex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wapex.ErrorNumber = enuexceptionnumber.AU3x588006_PreTest_Error
            Trace.TraceError("Error : " & wapex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wapex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' A new Result always replaces whatever the caller passed by reference, so earlier
            ' contents are discarded.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' CBool converts the returned value. True, or a string such as "True", gives 100,
            ' while False, Nothing or "0" gives 0. A value that cannot convert throws an
            ' InvalidCastException, which becomes a Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' Only the two extreme scores exist, so a score of 0 selects the response message and
            ' anything else selects the well-done message. Both messages come from
            ' GetBaseStringValue, not GetStringValue.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim wapex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wapex.ErrorNumber = enuexceptionnumber.AU3x588006_Test_Error
            Trace.TraceError("Error : " & wapex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wapex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns Ok itself instead of calling MyBase.Test, and it traces with the extra "Ok"
        ' argument.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try


            ' Closes the container opened in PreInit. A failure here, other than a
            ' WindowsApplicationException, is reported as TestComplete_Error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim wapex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wapex.ErrorNumber = enuexceptionnumber.AU3x588006_TestComplete_Error
            Trace.TraceError("Error : " & wapex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wapex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
