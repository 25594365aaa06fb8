Imports Microsoft.Office.Interop.Excel

''' <summary>
''' One exercise of each group run twice in a row: the first time the learner's action is made on
''' the Excel stand-in and the unit gives 100 with its well-done message; the second time nothing is
''' done and it gives 0 with its first failing message.
''' </summary>
Public Class ExerciseTests

    ''' <summary>
    ''' Start gets the unit twice, so the run holds two passes of the same unit. The learner action
    ''' runs only before the first cmdNext, and the second pass is scored with nothing done.
    ''' </summary>
    Private Shared Sub DoneThenNotDone(unit As String, learnerAction As Action(Of ExcelRun), firstFailure As String)
        Using run As New ExcelRun
            run.Start(unit, unit)
            learnerAction(run)
            ' The first click scores the pass the action was made on. The second click scores the
            ' untouched pass.
            run.Click("cmdNext")
            run.Click("cmdNext")
            ' The captured exceptions are joined into the assertion message, so a failure shows
            ' each one on its own line.
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            ' No dialog is allowed here, so a PreTest branch that sends the learner back or makes
            ' him wait fails the test.
            Assert.Empty(run.Dialogs)
            ' Scores are compared in order: 100 for the pass with the action, then 0 for the pass
            ' without.
            Assert.Equal({100, 0}, run.Results.Select(Function(r) r.Score))
            Assert.StartsWith("Bravo", run.Results(0).Message)
            Assert.Equal(firstFailure, run.Results(1).Message)
            ' The lifecycle test treats a QuitMode other than -1 as the end of the list, and it
            ' expects the same 3 after its last unit.
            Assert.Equal(3, run.QuitMode)
        End Using
    End Sub

    ''' <summary>A wrong answer: the unit gives 0 with this message.</summary>
    Private Shared Sub WrongAnswer(unit As String, learnerAction As Action(Of ExcelRun), message As String)
        ' The unit is started once, so Assert.Single below requires exactly one result.
        Using run As New ExcelRun
            run.Start(unit)
            learnerAction(run)
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(0, Assert.Single(run.Results).Score)
            Assert.Equal(message, run.Results(0).Message)
        End Using
    End Sub

    <Fact>
    Public Sub WorkbookBasicsColumnWidenedAU4x5107()
        ' ColumnWidth set through the single cell A9 widens the whole of column A.
        DoneThenNotDone("AU4x5107", Sub(run) run.Sheet(1).Range("A9").ColumnWidth = 24,
                        "La colonne A n'est pas assez large pour afficher la cellule A9.")
    End Sub

    <Fact>
    Public Sub SheetsTabRenamedAndColouredAU4x5214()
        DoneThenNotDone("AU4x5214",
                        Sub(run)
                            ' Both the name and the tab colour are set, and the second pass fails
                            ' first on the name.
                            run.Sheet(1).Name = "Janvier"
                            run.Sheet(1).Tab.ColorIndex = 3
                        End Sub,
                        "La première feuille ne s'appelle pas « Janvier ».")
    End Sub

    <Fact>
    Public Sub PageSetupPrintAreaAU4x5313()
        DoneThenNotDone("AU4x5313", Sub(run) run.Sheet(1).PageSetup.PrintArea = "$A$1:$G$18",
                        "Aucune zone d'impression n'est définie.")
    End Sub

    <Fact>
    Public Sub ChartBarsOverlapAndGapAU4x5410()
        DoneThenNotDone("AU4x5410",
                        Sub(run)
                            ' ChartObjects and ChartGroups return Object through interop, so both
                            ' casts are needed to reach Overlap and GapWidth.
                            Dim group As ChartGroup = CType(CType(run.Sheet(1).ChartObjects(1), ChartObject).Chart.ChartGroups(1), ChartGroup)
                            ' A negative Overlap leaves space between the bars of a group.
                            group.Overlap = -20
                            group.GapWidth = 220
                        End Sub,
                        "Les séries du graphique ne se chevauchent pas.")
    End Sub

    <Fact>
    Public Sub ListsCustomListCreatedAU4x5502()
        ' The custom list is added on the Excel application, not on the workbook.
        DoneThenNotDone("AU4x5502", Sub(run) run.Excel.AddCustomList(New String() {"Nord", "Sud", "Est", "Ouest", "Centre"}),
                        "La liste personnalisée n'a pas été créée.")
    End Sub

    <Fact>
    Public Sub OutlineWithSummariesAboveIsWrongAU4x5504()
        WrongAnswer("AU4x5504",
                    Sub(run)
                        ' Summary rows are set above the detail before A4:A8 is grouped, and the
                        ' unit scores that layout 0 with message B.
                        run.Sheet(1).Outline.SummaryRow = XlSummaryRow.xlSummaryAbove
                        run.Sheet(1).Range("A4:A8").Group()
                    End Sub,
                    "La manipulation demandée n'est pas réalisée (B).")
    End Sub

    <Fact>
    Public Sub SubtotalsOutlineWithADetailRowTooHighIsWrongAU4x5601()
        WrongAnswer("AU4x5601",
                    Sub(run)
                        Dim sheet As Worksheet = run.Sheet(1)
                        sheet.Range("B4").Value = "Nord"
                        sheet.Range("B22").Value = "Sud"
                        sheet.Range("B24").Value = "Total"
                        ' Grand total on row 24, subtotals on rows 5, 8, 11 and 23, details at
                        ' level 3, but detail row 6 left at the subtotals' level.
                        sheet.Range("A2:A23").OutlineLevel = 3
                        For Each row As String In {"5", "6", "8", "11", "23"}
                            sheet.Range("A" & row).OutlineLevel = 2
                        Next
                    End Sub,
                    "La manipulation demandée n'est pas réalisée (B).")
    End Sub

    <Fact>
    Public Sub ConditionTestingOneTownTwiceIsWrongAU4x5704()
        WrongAnswer("AU4x5704",
                    Sub(run)
                        For row As Integer = 33 To 77
                            ' The doubled quotes become Excel string literals and {0} is the row
                            ' number, so row 33 gets =IF(OR(C33="Paris",C33="Paris"),"Nord","").
                            ' The OR tests the same town twice, and the unit scores that 0 with
                            ' message F.
                            run.Sheet(2).Range("F" & row).Formula = String.Format("=IF(OR(C{0}=""Paris"",C{0}=""Paris""),""Nord"","""")", row)
                        Next
                    End Sub,
                    "La manipulation demandée n'est pas réalisée (F).")
    End Sub

    <Fact>
    Public Sub TablesTotalRowAU4x5604()
        DoneThenNotDone("AU4x5604",
                        Sub(run)
                            ' The total row is turned on, and D91 gets SUBTOTAL 109, a sum that
                            ' skips hidden rows, over the table's Montant column.
                            run.Sheet(1).ListObjects(1).ShowTotals = True
                            run.Sheet(1).Range("D91").Formula = "=SUBTOTAL(109,[Montant])"
                        End Sub,
                        "La ligne des totaux du tableau n'affiche pas la somme des montants.")
    End Sub

    <Fact>
    Public Sub FunctionsDateFormulaAU4x5703()
        ' B2 gets a formula rather than a typed value. The second pass fails on B2 holding no
        ' function.
        DoneThenNotDone("AU4x5703", Sub(run) run.Sheet(1).Range("B2").Formula = "=DATE(2012,3,15)",
                        "La cellule B2 ne contient pas de fonction.")
    End Sub

    <Fact>
    Public Sub WorkbookMarkedAsFinalAU4x5815()
        ' Setting Final on the workbook marks it as final.
        DoneThenNotDone("AU4x5815", Sub(run) run.Workbook.Final = True,
                        "Le classeur n'est pas marqué comme final.")
    End Sub

End Class
