Imports System.Runtime.Serialization

Namespace Runtime.Serialization
Friend Class WeakToStrongNameBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As System.Type
        Try
            Dim sAssemblyShortName As String = assemblyName.Split(","c)(0)
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(sAssemblyShortName)
            Dim oType As Type = oAssembly.GetType(typeName, True, True)
            Return oType
        Catch ex As Exception 'Ne pas lever d'erreur
            Return Nothing
        End Try
    End Function

End Class
End Namespace
