' Holds no members and has a private constructor, so it cannot be instantiated.
Namespace My.Component

#Region "Class"

    Friend NotInheritable Class Test

        Private Sub New()
        End Sub

    End Class

#End Region

End Namespace
