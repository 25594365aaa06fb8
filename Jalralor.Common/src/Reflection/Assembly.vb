' Handler for AppDomain.AssemblyResolve that answers a failed load with an assembly already loaded
' in the current domain whose short name and public key token match the requested name, ignoring
' version and culture. Each search is traced with BEGIN and END lines around an indented block.
' Any exception during the search is traced and rethrown wrapped in a BaseException with error
' number -1.
Option Strict On

Imports Jalralor.Common.Devices

Namespace Reflection
    Public Class Assembly

#Region " AssemblyResolve "

        Public Shared Function AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
            Dim result As System.Reflection.Assembly = Nothing
            Dim assemblies() As System.Reflection.Assembly
            Dim assShortName As String
            Dim assPublicKeyToken As String

            ' A full name "Name, Version=..., Culture=..., PublicKeyToken=..." splits into four
            ' parts; part 3 keeps its leading space and is compared with the same text taken from
            ' loaded assemblies. A bare short name gives fewer parts and is declined with Nothing
            ' before any tracing.
            Dim nameParts() As String = args.Name.Split(New Char() {","c})
            If nameParts.Length < 4 Then Return Nothing
            assShortName = nameParts(0)
            assPublicKeyToken = nameParts(3)

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(Assembly).ToString(), System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "args.Name", args.Name))

            assemblies = AppDomain.CurrentDomain.GetAssemblies()

            Try
                For Each tmpAssembly As System.Reflection.Assembly In assemblies
                    ' First match wins; the comparison is exact and case-sensitive. Returning
                    ' Nothing lets the runtime report its usual load failure.
                    If assShortName = tmpAssembly.FullName.Split(New Char() {","c})(0) AndAlso _
                     assPublicKeyToken = tmpAssembly.FullName.Split(New Char() {","c})(3) Then

                        result = tmpAssembly
                        Exit For

                    End If
                Next

                If result Is Nothing = False Then
                    Trace.TraceInformation(String.Format("Returned value : {0}", result.FullName))
                Else
                    Trace.TraceWarning(String.Format("Returned value : {0}", "Nothing"))
                End If

                ' Each exit path unindents once to balance the Indent above and keep trace output
                ' aligned.
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(Assembly).ToString(), System.Reflection.MethodBase.GetCurrentMethod.ToString))

                Return result

            Catch ex As Exception
                ' Typed as BaseException, so the trace below gets its full report, including the
                ' inner exception's stack trace.
                Dim bsEx As New Jalralor.Common.Exceptions.BaseException("Une exception est survenue durant la résolution d'un assembly", ex)

                bsEx.ErrorNumber = -1

                Trace.TraceError("Error : " & bsEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(Assembly).ToString(), System.Reflection.MethodBase.GetCurrentMethod.ToString))

                Throw bsEx

            End Try

        End Function

#End Region

    End Class

End Namespace
