Namespace V1.Component

    ''' <summary>
    ''' Arguments shared by the caller and the component: they travel as BinaryFormatter base64 text
    ''' into PreStart and come back with the results from GetResults and the Quit event.
    ''' </summary>
    <Serializable()>
    Public Class SharedArgs
        Public Property Timer As New Timer
        Public Property Paths As New Paths
        Public Property AuList As New AuList
        Public Property SiteInformation As New SiteInformation
        Public Property WebServices As New WebServices
    End Class

    <Serializable()>
    Public Class Timer

        Public Enum EnuTimerMode
            ''' <summary>No countdown.</summary>
            Manual
            ''' <summary>One countdown of GlobalTimeAllocated for the whole list.</summary>
            [Global]
            ''' <summary>One countdown of each unit's TimeAllocated.</summary>
            PerAU
        End Enum

        Public Property Mode As EnuTimerMode = EnuTimerMode.Manual

        ''' <summary>Seconds allotted to the whole list in Global mode.</summary>
        Public Property GlobalTimeAllocated As Integer

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return Me.Mode <> EnuTimerMode.Manual
            End Get
        End Property

    End Class

    ''' <summary>The assigned units to run, in order, and the one running now.</summary>
    <Serializable()>
    Public Class AuList
        Inherits List(Of Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit.SharedArgs)

        ''' <summary>-1 before the first GoNextAu; Count once the list is done.</summary>
        Public Property CurrentIndex As Integer = -1

        ''' <summary>Nothing before the first unit and after the last.</summary>
        Public ReadOnly Property CurrentAU As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit.SharedArgs
            Get
                If Me.CurrentIndex < 0 OrElse Me.CurrentIndex >= Me.Count Then Return Nothing
                Return Me.Item(Me.CurrentIndex)
            End Get
        End Property

        ''' <summary>Moves to the next unit and adds the state to its result.</summary>
        Public Sub GoNextAu(ByVal state As Interfaces.AssignedUnit.Result.EnuState)
            If Me.CurrentIndex < Me.Count Then Me.CurrentIndex += 1
            If Me.CurrentAU IsNot Nothing Then Me.CurrentAU.Result.SetState(state)
        End Sub

        ''' <summary>How many units scored at least minimumScore.</summary>
        Public Function TotalScoreAtLeast(ByVal minimumScore As Integer) As Integer
            Dim total As Integer = 0
            For Each au In Me
                If au.Result IsNot Nothing AndAlso au.Result.Score >= minimumScore Then total += 1
            Next
            Return total
        End Function

        ''' <summary>Gives every unit after the current one that result (the global time is over).</summary>
        Public Sub SetAllNextAuResults(ByVal result As Interfaces.AssignedUnit.Result)
            For index As Integer = Me.CurrentIndex + 1 To Me.Count - 1
                Me.Item(index).Result = result
            Next
        End Sub

    End Class

    <Serializable()>
    Public Class SiteInformation
        ''' <summary>Version of the calling site; "6.9.0" picks the newer forms.</summary>
        Public Property Version As String = ""
    End Class

    <Serializable()>
    Public Class WebServices
        Public Property URL As String = ""
        Public Property Login As String = ""
        Public Property Password As String = ""
    End Class

End Namespace
