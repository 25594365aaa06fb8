' Empty class whose private constructor stops any instance being created.
Namespace My.Component
    Friend NotInheritable Class Test

        Private Sub New()
        End Sub

    End Class
End Namespace
