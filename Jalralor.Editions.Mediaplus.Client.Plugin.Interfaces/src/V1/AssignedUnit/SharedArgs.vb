Namespace V1.AssignedUnit

    ''' <summary>One assigned unit of the list: its class, reference, time, result and form states.</summary>
    <Serializable()>
    Public Class SharedArgs
        ''' <summary>Name of the class under the component's AssignedUnits namespace.</summary>
        Public Property ClasseName As String = ""
        Public Property Reference As String = ""
        ''' <summary>Seconds allotted to this unit in PerAU timer mode.</summary>
        Public Property TimeAllocated As Integer
        Public Property Result As New Interfaces.AssignedUnit.Result
        Public Property MainFormStates As New Interfaces.V1.Forms.Parameters.MainFormStates
    End Class

End Namespace
