Namespace Tools
    ''' <summary>
    ''' Type.GetTypeFromProgID where COM is to be had; where it is not (Mono), the loaded class whose
    ''' ProgId attribute names the application, with or without its version number.
    ''' </summary>
    Friend NotInheritable Class ProgIdType

        Private Sub New()
        End Sub

        Friend Shared Function [Get](ByVal progId As String) As Type
            Try
                Return Type.GetTypeFromProgID(progId)
            Catch ex As NotImplementedException
                For Each oAssembly As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies().Where(Function(a) Not a.IsDynamic)
                    For Each oType As Type In oAssembly.GetExportedTypes()
                        For Each oAttribute As System.Runtime.InteropServices.ProgIdAttribute In oType.GetCustomAttributes(GetType(System.Runtime.InteropServices.ProgIdAttribute), False)
                            If progId.Equals(oAttribute.Value, StringComparison.OrdinalIgnoreCase) OrElse progId.StartsWith(oAttribute.Value & ".", StringComparison.OrdinalIgnoreCase) Then Return oType
                        Next
                    Next
                Next
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
