''' <summary>
''' Empty, non-inheritable type visible only within this assembly; it declares no members.
''' </summary>
Friend NotInheritable Class Types

End Class
