' Stand-in set-up for Microsoft Office: not the real product. Writes into Mono's registry the per-user
' keys an installed, once-started Office leaves behind (see Microsoft.Office.Core.StandInRegistry).
Module StandInSetup

    Sub Main()
        Microsoft.Office.Core.StandInRegistry.EnsureWritten()
        Console.WriteLine("Office stand-in registry keys written.")
    End Sub

End Module
