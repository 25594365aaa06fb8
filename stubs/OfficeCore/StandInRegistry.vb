' Stand-in for Microsoft Office (Office shared library): not the real product.
' The per-user registry keys that an installed, once-started Office 2007/2010 leaves behind, written
' into Mono's registry (HKCU) by the stand-in's set-up (stubs/setup, run by the build) and on the
' first start of a stand-in application. Only what is missing is written: values the program or a
' learner changed stay as they are.
Imports Microsoft.Win32

Namespace Microsoft.Office.Core

    Public NotInheritable Class StandInRegistry

        Private Shared _written As Boolean

        Private Sub New()
        End Sub

        ''' <summary>Writes the missing keys once per process.</summary>
        Public Shared Sub EnsureWritten()
            If _written Then Return
            _written = True
            ' Office 2007 (12.0): Outlook; Office 2010 (14.0): the five applications.
            WriteMissing("Software\Microsoft\Office\12.0\Common\General", "Templates", "Templates")
            WriteMissing("Software\Microsoft\Office\12.0\Outlook")
            WriteMissing("Software\Microsoft\Office\14.0\Common\General", "Templates", "Templates")
            For Each application As String In {"Access", "Excel", "Outlook", "PowerPoint", "Word"}
                WriteMissing("Software\Microsoft\Office\14.0\" & application)
            Next
            WriteMissing("Software\Microsoft\Office\Common\UserInfo", "UserName", Environment.UserName)
            ' The mail profile Outlook makes at its first start, and its MRU subkey.
            Const profiles As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
            WriteMissing(profiles, "DefaultProfile", "Outlook")
            WriteMissing(profiles & "\Outlook\0a0d020000000000c000000000000046")
        End Sub

        Private Shared Sub WriteMissing(ByVal path As String, Optional ByVal name As String = Nothing, Optional ByVal value As String = Nothing)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(path)
                If name IsNot Nothing AndAlso key.GetValue(name) Is Nothing Then key.SetValue(name, value)
            End Using
        End Sub

    End Class

End Namespace
