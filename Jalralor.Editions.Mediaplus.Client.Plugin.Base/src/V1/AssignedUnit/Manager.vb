Namespace V1.AssignedUnit

    ''' <summary>
    ''' Base of every assigned unit (AU). V1.Component.Manager creates the unit named by the current
    ''' entry of SharedArgs.AuList, hands it the resource assembly, the configuration and the paths,
    ''' then runs PreInit, Init and InitComplete, and on Next PreTest, Test and TestComplete. Each
    ''' phase returns an AssignedUnit.ReadyState; Ok lets the sequence go on, the ShowDialog* values
    ''' make the component manager show the state's message box and act as the value names.
    ''' </summary>
    Public MustInherit Class Manager

        ''' <summary>
        ''' The unit's strings: its own table (named after its class) with the Base table behind it.
        ''' </summary>
        Protected pioResources As ResourceManager

        Protected pioPaths As V1.Component.Paths

        ''' <summary>
        ''' The component's config.xml, as read by the component manager.
        ''' </summary>
        Protected pioXmlConfig As Interfaces.Component.XmlConfig.Root

        Public MustOverride ReadOnly Property Guid() As System.Guid

        ''' <summary>
        ''' The unit's number: its class name without the leading "AU" (AU1x5109 gives 1x5109).
        ''' </summary>
        Public Overridable ReadOnly Property Id() As String
            Get
                Return Me.GetType.Name.Substring(2)
            End Get
        End Property

        Public Overridable ReadOnly Property Resources() As ResourceManager
            Get
                Return pioResources
            End Get
        End Property

        Public Overridable Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
            pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
        End Sub

        Public Overridable Sub SetXmlConfigFile(ByVal config As Interfaces.Component.XmlConfig.Root)
            pioXmlConfig = config
        End Sub

        Public Overridable Sub SetPaths(ByVal paths As V1.Component.Paths)
            pioPaths = paths
        End Sub

        Public Overridable Function PreInit() As Base.AssignedUnit.ReadyState
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function Init() As Base.AssignedUnit.ReadyState
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function InitComplete() As Base.AssignedUnit.ReadyState
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function PreTest() As Base.AssignedUnit.ReadyState
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

        ''' <summary>
        ''' A unit that checks nothing leaves an empty result: score 0, no message.
        ''' </summary>
        Public Overridable Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
            If result Is Nothing Then result = New Interfaces.AssignedUnit.Result
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function TestComplete() As Base.AssignedUnit.ReadyState
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End Function

        ''' <summary>
        ''' Show and hide the exercise's application; the component's unit model knows which window
        ''' that is, so the base does nothing.
        ''' </summary>
        Public Overridable Sub ShowApplication()
        End Sub

        Public Overridable Sub HideApplication()
        End Sub

    End Class

End Namespace
