Namespace AssignedUnit

    ''' <summary>
    ''' Result of one assigned unit: the score (0 or 100) and the message its Test phase gives, the
    ''' progress flags and the dates. It travels inside the serialized SharedArgs.
    ''' </summary>
    <Serializable()>
    Public Class Result

        <Flags()>
        Public Enum EnuState
            None = 0
            Visited = 1
            Started = 2
            Complete = 4
            Result = 8
        End Enum

        Public Enum eScoreResult
            Failed = 0
            Successful = 100
        End Enum

        Public Property Score As Integer = 0

        Public Property Message As String = ""

        Public Property State As EnuState = EnuState.None

        Public Property DateBegin As Date

        Public Property DateEnd As Date

        ''' <summary>Adds the flag to the state; the other flags stay.</summary>
        Public Sub SetState(ByVal value As EnuState)
            Me.State = Me.State Or value
        End Sub

        Public Function IsState(ByVal value As EnuState) As Boolean
            Return (Me.State And value) = value
        End Function

    End Class

End Namespace
