Imports System.Diagnostics

''' <summary>
''' Every unit of the component through its six phases, and the PreTest branches that send the
''' learner back (the working workbook closed, Excel closed) or make him wait (Excel busy).
''' </summary>
Public Class LifecycleTests

    Friend Shared ReadOnly AllUnits As String() = (
        "AU4x5103 AU4x5106 AU4x5107 AU4x5108 AU4x5109 AU4x5111 AU4x5112 AU4x5113 AU4x5116 AU4x5117 AU4x5119 AU4x5120 AU4x5122 AU4x5124 " &
        "AU4x5201 AU4x5203 AU4x5206 AU4x5207 AU4x5213 AU4x5214 AU4x5310 AU4x5312 AU4x5313 AU4x5403 AU4x5404 AU4x5405 AU4x5406 " &
        "AU4x5408 AU4x5410 AU4x5412 AU4x5413 AU4x5414 AU4x5416 AU4x5417 AU4x5419 AU4x5420 AU4x5422 AU4x5423 AU4x5424 AU4x5425 AU4x5502 " &
        "AU4x5504 AU4x5507 AU4x5508 AU4x5601 AU4x5602 AU4x5604 AU4x5607 AU4x5610 AU4x5615 AU4x5617 AU4x5703 AU4x5704 AU4x5705 AU4x5708 " &
        "AU4x5709 AU4x5710 AU4x5711 AU4x5713 AU4x5714 AU4x5806 AU4x5807 AU4x5810 AU4x5812 AU4x5815 AU4x5818").Split(" "c)

    ''' <summary>The printing units, passed with a message where the machine has no printer.</summary>
    Private Shared ReadOnly PrintingUnits As String() = {"AU4x5122", "AU4x5310", "AU4x5412"}

    <Fact>
    Public Sub EveryUnitRunsItsSixPhasesAndTheListEndsWithQuit()
        Dim noPrinter As Boolean = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count = 0
        Using run As New ExcelRun
            run.Start(AllUnits)
            For i As Integer = 1 To AllUnits.Length
                If run.QuitMode <> -1 Then Exit For
                run.Click("cmdNext")
            Next
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Dim tested As Integer = AllUnits.Length - If(noPrinter, PrintingUnits.Length, 0)
            Assert.Equal(If(noPrinter, Enumerable.Repeat("Aucune imprimante n'est installée sur ce poste : l'exercice est passé.", PrintingUnits.Length), Enumerable.Empty(Of String)()), run.Dialogs)
            Assert.Equal(tested, run.Asked.Count)
            Assert.Equal(3, run.QuitMode)
            ' Nothing was done: every unit gives 0 with its first failing message.
            Assert.All(run.Results, Sub(r) Assert.Equal(0, r.Score))
            Assert.All(run.Results, Sub(r) Assert.NotEmpty(r.Message))
            ' Excel is closed with the component.
            Dim excel As Process = run.ExcelProcess
            run.Manager.Dispose()
            Assert.True(excel.HasExited)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWorkingWorkbookStartsTheUnitAgain()
        Using run As New ExcelRun
            run.Start("AU4x5107")
            run.Workbook.Close()
            run.Click("cmdNext")
            Assert.Equal({"Le classeur de travail a été fermé. L'exercice va recommencer."}, run.Dialogs)
            Assert.Empty(run.Asked)
            ' The unit started again on a new copy of its file.
            Assert.Equal("Exercice 4x5107.xlsx", run.Workbook.Name)
            run.Sheet(1).Range("A9").ColumnWidth = 24
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingExcelStartsTheUnitAgainInANewExcel()
        Using run As New ExcelRun
            run.Start("AU4x5815")
            Dim first As Microsoft.Office.Interop.Excel.Application = run.Excel
            first.Quit()
            run.Click("cmdNext")
            Assert.Equal({"Excel a été fermé. L'exercice va recommencer."}, run.Dialogs)
            Assert.NotSame(first, run.Excel)
            Assert.Contains(Process.GetProcessesByName("EXCEL"), Function(p) p.Id = run.ExcelProcess.Id)
            run.Workbook.Final = True
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelBusyMakesTheLearnerWait()
        Using run As New ExcelRun
            run.Start("AU4x5107")
            ' A cell is being edited: Excel is not ready.
            run.Excel.Ready = False
            run.Click("cmdNext")
            Assert.Equal({"Une boîte de dialogue est ouverte ou une cellule est en cours de saisie dans Excel. Terminez puis cliquez à nouveau."}, run.Dialogs)
            Assert.Empty(run.Asked)
            ' The same workbook is still there: the learner goes on where he was.
            run.Excel.Ready = True
            run.Sheet(1).Range("A9").ColumnWidth = 24
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

End Class
