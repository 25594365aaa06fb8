' The shared ground of the Office stand-ins: the Office process the components find by name, and
' the Windows entry points they call, answered under Mono by the native stand-in (stubs/native).
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Public Class StandInTests

    Private Shared Function Running(ByVal name As String, ByVal id As Integer) As Boolean
        Return Process.GetProcessesByName(name).Any(Function(p) p.Id = id)
    End Function

    <Fact>
    Public Sub OfficeProcess_IsFoundByItsNameUntilStopped()
        For Each name As String In {"EXCEL", "WINWORD", "POWERPNT", "OUTLOOK", "MSACCESS"}
            Dim office As StandInProcess = StandInProcess.Start(name)
            Try
                Assert.True(Running(name, office.Process.Id), name & " not found by name")
                Assert.False(office.Process.HasExited)
            Finally
                office.Stop()
            End Try
            Assert.True(office.Process.HasExited)
            Assert.False(Running(name, office.Process.Id), name & " still running after Stop")
        Next
    End Sub

    <Fact>
    Public Sub User32_ThroughTheComponentCode_FindsNoOfficeDialog()
        Dim word As StandInProcess = StandInProcess.Start("WINWORD")
        Try
            Dim dialogs As New DialogBox()
            Assert.Empty(dialogs.getHwndWindowList("Rechercher et remplacer", "bosa_sdm_msword"))
            Assert.False(dialogs.hasChildWindowsOpened(word.Process.MainWindowHandle))
            Assert.Equal("", dialogs.GetText(IntPtr.Zero))
        Finally
            word.Stop()
        End Try
    End Sub

End Class
