' A component as small as the tests need, built on the plug-in base the way the Office components
' are: a Manager derived from V1.Component.Manager and its units, in "<its namespace>.AssignedUnits",
' derived from V1.AssignedUnit.Manager. Its strings are the tables under tests/Resources.
Namespace TestComponent

    Public Class Manager
        Inherits Base.V1.Component.Manager

        ''' <summary>
        ''' What the component and its units were asked to do, in order ("1.PreInit", "ShowApplication"...).
        ''' </summary>
        Public Shared ReadOnly Log As New List(Of String)

        Public AllowQuit As Boolean = True

        Protected Overrides Sub ShowApplication()
            Log.Add("ShowApplication")
        End Sub

        Protected Overrides Sub HideApplication()
            Log.Add("HideApplication")
        End Sub

        Protected Overrides Sub SuspendApplicationLayout()
        End Sub

        Protected Overrides Sub ResumeApplicationLayout()
        End Sub

        Protected Overrides Function BeforeQuit(ByRef msgboxContent As Base.V1.Forms.MessageBoxContent) As Boolean
            If AllowQuit Then Return True
            msgboxContent = New Base.V1.Forms.MessageBoxContent With {.Message = "The application is busy", .Title = "Warning"}
            Return False
        End Function

    End Class

End Namespace

Namespace TestComponent.AssignedUnits

    Public MustInherit Class Unit
        Inherits Base.V1.AssignedUnit.Manager

        Public Overrides ReadOnly Property Guid() As System.Guid
            Get
                Return New System.Guid()
            End Get
        End Property

        Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
            Manager.Log.Add(Me.Id & ".PreInit")
            Return MyBase.PreInit()
        End Function

        Public Overrides Function Init() As Base.AssignedUnit.ReadyState
            Manager.Log.Add(Me.Id & ".Init")
            Return MyBase.Init()
        End Function

        Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
            Manager.Log.Add(Me.Id & ".InitComplete")
            Return MyBase.InitComplete()
        End Function

        ''' <summary>
        ''' States PreTest returns, one a call, before it finds the unit ready (Nothing: it fails).
        ''' </summary>
        Public Shared ReadOnly PreTestStates As New Queue(Of Base.AssignedUnit.ReadyState)

        Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
            Manager.Log.Add(Me.Id & ".PreTest")
            If PreTestStates.Count > 0 Then
                Dim state = PreTestStates.Dequeue()
                If state Is Nothing Then Throw New InvalidOperationException("The workbook cannot be read")
                Return state
            End If
            Return MyBase.PreTest()
        End Function

        ''' <summary>
        ''' States TestComplete returns, one a call, before it finds the unit done.
        ''' </summary>
        Public Shared ReadOnly TestCompleteStates As New Queue(Of Base.AssignedUnit.ReadyState)

        Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
            Manager.Log.Add(Me.Id & ".TestComplete")
            If TestCompleteStates.Count > 0 Then Return TestCompleteStates.Dequeue()
            Return MyBase.TestComplete()
        End Function

    End Class

    ''' <summary>
    ''' Its exercise counts as done: full marks and the well-done message.
    ''' </summary>
    Public Class AU1
        Inherits Unit

        Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
            Manager.Log.Add(Me.Id & ".Test")
            result = New Interfaces.AssignedUnit.Result With {.Score = 100, .Message = Me.Resources.HtmlWellDone}
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

    End Class

    ''' <summary>
    ''' Its exercise counts as not done: 0 and the first failing message.
    ''' </summary>
    Public Class AU2
        Inherits Unit

        Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
            Manager.Log.Add(Me.Id & ".Test")
            result = New Interfaces.AssignedUnit.Result With {.Score = 0, .Message = Me.Resources.GetStringValue("Html_Response_A")}
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

    End Class

End Namespace
