Imports System.Runtime.Serialization

Namespace Runtime.Serialization
Friend Class WeakToStrongNameBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As System.Type
        Dim oType As Type = Nothing
        Try
            Dim sAssemblyShortName As String = assemblyName.Split(","c)(0)
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(sAssemblyShortName)
            oType = oAssembly.GetType(typeName, True, True)
        Catch ex As Exception 'Ne pas lever d'erreur : le type est cherché par son nom complet
            oType = Type.GetType(typeName & ", " & assemblyName, False)
        End Try
        If oType Is Nothing OrElse Not IsAllowed(oType) Then Throw New SerializationException("Type non autorisé : " & typeName & ", " & assemblyName)
        Return oType
    End Function

    ''' <summary> Types que portent les messages du programme : ses propres classes (SharedArgs...), toute exception
    ''' (exceptions internes) avec les erreurs d'une SqlException, et de mscorlib les collections, énumérations, Guid,
    ''' Version et MemoryStream qu'ils contiennent. </summary>
    Private Shared Function IsAllowed(ByVal oType As Type) As Boolean
        If oType.IsArray Then Return IsAllowed(oType.GetElementType())
        For Each oArgument As Type In oType.GetGenericArguments()
            If Not IsAllowed(oArgument) Then Return False
        Next
        If GetType(Exception).IsAssignableFrom(oType) OrElse oType.Assembly.GetName().Name.StartsWith("Jalralor", StringComparison.OrdinalIgnoreCase) Then Return True
        If oType Is GetType(System.Data.SqlClient.SqlError) OrElse oType Is GetType(System.Data.SqlClient.SqlErrorCollection) Then Return True
        If oType.Assembly IsNot GetType(Object).Assembly Then Return False
        Return oType.IsPrimitive OrElse oType.IsEnum OrElse oType Is GetType(String) OrElse oType Is GetType(Guid) OrElse oType Is GetType(Version) OrElse oType Is GetType(System.IO.MemoryStream) _
            OrElse oType.Namespace = "System.Collections" OrElse oType.Namespace = "System.Collections.Generic" OrElse oType.Namespace = "System.Collections.ObjectModel"
    End Function

End Class
End Namespace
